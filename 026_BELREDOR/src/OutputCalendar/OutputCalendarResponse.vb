' Response shapes for project data. ProjectsResponse holds lists of projects, project task types,
' task types and task statuses; ProjectsFullResponse adds tasks; ProjectsOnlyResponse reuses
' Projects unchanged.
Imports System.Collections.Generic

Namespace OutputCalendar
    Public Class ProjectsResponse
        ''' <summary>
        ''' Every list starts empty, and the derived constructor runs this one first, so no list on
        ''' a new object is Nothing.
        ''' </summary>
        Public Sub New()
            Me.projects = New List(Of Projects)
            Me.pro_task_type = New List(Of ProjectTaskTypes)
            Me.task_types = New List(Of TaskTypes)
            Me.task_status = New List(Of TaskStatus)
        End Sub

        Public Property projects As List(Of Projects)

        Public Property pro_task_type As List(Of ProjectTaskTypes)

        Public Property task_types As List(Of TaskTypes)

        Public Property task_status As List(Of TaskStatus)

    End Class


    Public Class ProjectsFullResponse
        Inherits ProjectsResponse
        Public Sub New()
            Me.tasks = New List(Of ProjectTasks)
        End Sub
        Public Property tasks As List(Of ProjectTasks)

    End Class

    Public Class ProjectsOnlyResponse
        Inherits Projects

    End Class
End Namespace

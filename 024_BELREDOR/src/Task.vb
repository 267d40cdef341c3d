' Declares three plain data holders with no logic or validation: a full task record, a smaller
' record for changing a task's status, and a notification message about a task.
Imports System.Web.Http
Imports System.Net.Http
Imports VelneLix
Imports Newtonsoft.Json
Imports BELREDOR

''' <summary>
''' Start and end dates, percentage complete and priority are kept as raw strings, so any parsing or
''' range checking must happen wherever these values are read.
''' </summary>
Public Class TaskArgs
    Public Property userid As String
    Public Property taskid As String
    Public Property taskname As String
    Public Property startdate As String
    Public Property enddate As String
    Public Property taskstatusid As Long
    Public Property assigneeid As String
    Public Property assigneename As String
    Public Property followers As String
    Public Property projectid As Long
    Public Property projectname As String
    Public Property chatroomkey As String
    Public Property percentagecomplete As String
    Public Property taskpriority As String
    Public Property description As String
    Public Property isclosed As Short
    Public Property source As String
    Public Property username As String
    Public Property password As String
End Class

Public Class TaskStatusArgs
    Public Property userid As String
    Public Property taskid As String
    Public Property source As String
    ''' <summary>
    ''' This is a String here but a Long in TaskArgs, so moving a status id between the two classes
    ''' needs an explicit conversion.
    ''' </summary>
    Public Property taskstatusid As String
    Public Property isclosed As Short
    Public Property projectid As Long
End Class

''' <summary>
''' Holds its values in public fields, not properties like the other two classes.
''' </summary>
Public Class TaskNotificationMessage
    Public TaskId As String
    Public Project As String
    Public Source As String
    Public Assignee As String
    Public DueDate As String
    Public Body As String
End Class

' Builds the semicolon-separated menu string that lists the user's chat rooms and projects with
' task counts, plus small helpers for the task web view. GetChatRoomsMenusWithCount merges project
' task counts with chat rooms into three groups: plain rooms, rooms backed by a project, and
' projects with a Source that no room covers. Each entry is formatted by one of the Combine
' helpers as fields split by "||". ShowTaskLoader switches the page's earlier-tasks loader from
' the size of a fetched batch, and the tab checks compare TaskKey.
Imports BELREDOR.Common
Imports BELREDOR.OMDB
Imports OM.Packet
Imports BELREDOR.Plugin
Imports BELREDOR.Common.HtmlHelper
Imports BELREDOR.Common.IO
Imports BELREDOR.User
Imports BELREDOR.Common.Func
Imports OM.Workflow
Partial Public Class TaskList
    Inherits Plugin.List
#Region "Private objects"

#End Region
#Region "Private methods"
    Private Function GetChatRoomsMenusWithCount() As String
        Try
            Dim projectList = (New OTProject()).GetProjectsWithTaskCount(ModCommon.OTDB, ModCommon.OT_USER_ID, "", #1/1/1900#)
            ' Ascending task-count order only sets the input order; each group below applies its
            ' own Order By.
            Dim sortedprojectList = projectList.OrderBy(Function(p) p.TaskCount).ToList()
            Dim chatRooms = UserServices.GetChatRooms()
            Dim tempActiveRoom = chatRooms
            Dim img = String.Format("<img src=""{0}"">", HtmlHelper.EmbedImageToSourcePath(My.Resources.ot_16_g, "ot_16_g.png"))
            Dim img_util = String.Format("<img src=""{0}"">", HtmlHelper.EmbedImageToSourcePath(My.Resources.ot_room_16_g, "ot_room_16_g.png"))
            Dim img_w = HtmlHelper.EmbedImageToSourcePath(My.Resources.ot_16_w, "ot_16_w.png")
            Dim img_util_w = HtmlHelper.EmbedImageToSourcePath(My.Resources.ot_room_16_w, "ot_room_16_w.png")

            Dim matchedRooms = (From p In sortedprojectList Join c In chatRooms On p.ProjectName.Trim().ToLower() Equals c.ChatRoomName.Trim().ToLower() Select c).ToArray()

            Dim result_util = (From c In matchedRooms Select c.ChatRoomKey).ToArray()
            Dim result_util_name = (From c In matchedRooms Select c.ChatRoomName.Trim().ToLower()).ToArray()

            ' Rooms whose key equals a project name and that CompareProjects accepts; the room's
            ' display name replaces the project name, so later name joins match on the room name.
            Dim roomSupportingOT = (From p In sortedprojectList Join c In chatRooms On p.ProjectName Equals c.ChatRoomKey Where CompareProjects(p.Source, p.ProjectName, c.ChatRoomName, c.ChatRoomKey) Select New OTProjectTaskCountArgs() With {.ProjectID = p.ProjectID, .ProjectName = c.ChatRoomName, .Source = p.Source, .TaskCount = p.TaskCount, .RoomKey = c.ChatRoomKey}).ToList()
            ' The name list is rebuilt from the project-backed rooms; it drives both the room
            ' removal in the next step and the exclusion in the last group.
            result_util_name = (From p In roomSupportingOT Select p.ProjectName.Trim().ToLower()).ToArray()
            chatRooms = (From c In chatRooms Where Not result_util_name.Contains(c.ChatRoomName.Trim().ToLower())).ToList() 'Removing the room supporting OT from chatRooms list.
            ' Left join: each remaining room, sorted by name, is paired with a project that has an
            ' empty Source and whose name equals the room key; rooms without a match pass Nothing
            ' and show no count.
            Dim result_uti = (From c In chatRooms
                              Group Join p In sortedprojectList.Where(Function(p) String.IsNullOrEmpty(p.Source)) On c.ChatRoomKey Equals p.ProjectName Into activeRooms = Group
                              From ar As OTProjectTaskCountArgs In activeRooms.DefaultIfEmpty()
                              Order By c.ChatRoomName
                              Select CombineChatroomNameWithCount(c, ar)).ToList()


            ' With a positive user id, project-backed rooms are listed as projects with a positive
            ' count, with both counts summed and the room image. Otherwise they are listed as chat
            ' room entries drawn from the unfiltered room list.
            If ModCommon.OT_USER_ID > 0 Then
                result_uti.AddRange((From p In sortedprojectList Join mp In roomSupportingOT On p.ProjectName.Trim().ToLower() Equals mp.ProjectName.Trim().ToLower() Where p.TaskCount > 0 AndAlso CompareProjectWithKey(mp.Source, mp.ProjectName, p.RoomKey) Order By p.ProjectName Select CombineOTProjectAndOUMProjectWithCount(p, mp, img_util)).ToList())
            Else
                result_uti.AddRange((From c In tempActiveRoom Join p In roomSupportingOT On c.ChatRoomName.Trim().ToLower() Equals p.ProjectName.Trim().ToLower() Order By c.ChatRoomName Select CombineChatroomNameWithCount(c, p)).ToList())
            End If

            ' Last group: projects with a Source whose name is not already covered by a
            ' project-backed room.
            result_uti.AddRange((From p In sortedprojectList Where Not String.IsNullOrEmpty(p.Source) AndAlso Not result_util_name.Contains(p.ProjectName.Trim().ToLower()) Order By p.ProjectName Select CombineOTProjectWithCount(p, img)).ToList())
            Return String.Join(";", result_uti)
        Catch ex As Exception
            LogData(ex)
        End Try
        ' Reached only after an exception, so callers get Nothing rather than an empty string.
        Return Nothing
    End Function
    Private Function CombineChatroomNameWithCount(c As BELREDOR.User.ChatRoomInfo, p As OTProjectTaskCountArgs) As String
        Try
            ' Example: room "Sales" with key "k1" and 2 tasks gives "#Sales (2)||k1||C"; zero
            ' tasks or no project gives "#Sales||k1||C".
            If p IsNot Nothing AndAlso p.TaskCount > 0 Then
                Return String.Format("#{0} ({1})||{2}||{3}", c.ChatRoomName, p.TaskCount, c.ChatRoomKey, "C")
            End If
            Return String.Format("#{0}||{1}||{2}", c.ChatRoomName, c.ChatRoomKey, "C")
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function


    Private Function CombineOTProjectWithCount(p As OTProjectTaskCountArgs, img As String) As String
        Try
            If p.TaskCount > 0 Then
                ' The image tag is prefixed to the label, and the project name doubles as the key
                ' field, followed by the "C" and "ot" markers.
                Return String.Format("{5}{0} ({1})||{2}||{3}||{4}", p.ProjectName, p.TaskCount, p.ProjectName, "C", "ot", img)
            End If
            Return String.Format("{4}{0}||{1}||{2}||{3}", p.ProjectName, p.ProjectName, "C", "ot", img)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    Private Function CombineOTProjectAndOUMProjectWithCount(otProject As OTProjectTaskCountArgs, oumProject As OTProjectTaskCountArgs, img As String) As String
        Try
            ' Only positive counts are added, so a project with 3 and a room with 4 give "(7)" and
            ' the "B" marker. The Int16 total caps the sum at 32767.
            Dim taskCount As Int16
            If otProject.TaskCount > 0 Then
                taskCount = otProject.TaskCount
            End If
            If oumProject.TaskCount > 0 Then
                taskCount += oumProject.TaskCount
            End If
            If taskCount > 0 Then
                Return String.Format("{5}{0} ({1})||{2}||{3}||{4}", otProject.ProjectName, taskCount, otProject.ProjectName, "B", "ot", img)
            End If
            Return String.Format("{4}{0}||{1}||{2}||{3}", otProject.ProjectName, otProject.ProjectName, "B", "ot", img)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    Private Sub ShowTaskLoader(oTasks As List(Of OTProjectTaskArgs))
        Try
            ' A batch that fills the page size suggests earlier tasks may remain, so the page
            ' shows its loader info; a shorter batch hides the loader.
            If oTasks.Count >= _pageCount Then
                webTask.Document.InvokeScript("showprevmsgloaderinfo")
            Else
                webTask.Document.InvokeScript("hideprevmsgloader")
            End If
            ' Lets pending window messages run so the script-driven change is drawn before work
            ' continues.
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Function IsMyTaskTab() As Boolean
        ' The tab checks match TaskKey exactly, so case and spacing must agree: "M" for my tasks,
        ' "A" for all tasks.
        Return TaskKey.Equals("M")
    End Function
    Private Function IsAllTaskTab() As Boolean
        Return TaskKey.Equals("A")
    End Function


#End Region
End Class

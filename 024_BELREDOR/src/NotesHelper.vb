Imports BELREDOR.CALTANIA
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports BELREDOR.Packet.protocol.client

''' <summary>
''' What the notes steps (NotesActions, TaskActions) ask of the server beside the database: who shares a note,
''' telling clients to synchronize (cmd 75, 011 NotesModule's "sync notes"), and the notes log.
''' </summary>
Public Class NotesHelper

    ''' <summary>Adds the users the note is shared with; for an existing note also those it was shared with before.</summary>
    Public Shared Sub CollectSharedUsers(userID As Long, note As DTO.Notes, usersShared As List(Of Long), isNew As Boolean)
        Dim users As IEnumerable(Of DTO.NotesUser) = If(note.NotesUserList, New List(Of DTO.NotesUser))
        If Not isNew Then
            Dim old = gLS.GetNote(userID, note.MessageID)
            If old IsNot Nothing Then
                usersShared.Add(old.UserID)
                If old.NotesUserList IsNot Nothing Then users = users.Concat(old.NotesUserList)
            End If
        End If
        For Each u In users
            If u.UserID > 0 AndAlso Not usersShared.Contains(u.UserID) Then usersShared.Add(u.UserID)
        Next
    End Sub

    Private Shared Function SyncMessage(userID As Long) As Message
        Dim m As New Message With {.Type = MessageType.headline, .Id = LSActions.GetUniqueAlphaNumericID(True)}
        m.To = CreateJID(String.Format("{0}@{1}", userID, gASKEY))
        m.SetAttribute("mt", PacketMessageType.notes)
        m.SetAttribute("cmd", PacketCommand.FetchNotesStep)
        m.SetAttribute("pluginid", GetPluginID("BELREDOR.Notes"))
        Return m
    End Function

    ''' <summary>Tells each of these users' connected clients to synchronize their notes.</summary>
    Public Shared Sub RequestSyncNotes(users As List(Of Long))
        For Each id In users.Distinct()
            Dim u = LSUserCollection.GetUserByID(id)
            If u IsNot Nothing Then u.Send(SyncMessage(id))
        Next
    End Sub

    ''' <summary>Tells the user's other connected clients (all but c) to synchronize their notes.</summary>
    Public Shared Sub NotesSyncToCurrentUser(user As User, Optional c As XmppConnection = Nothing)
        If user Is Nothing Then Return
        Dim m = SyncMessage(user.User_Id)
        If TypeOf user Is MUser Then DirectCast(user, MUser).Send(c, m) Else user.Send(m)
    End Sub

    ''' <summary>Keeps the shared note's new version in the company's notes log (title, text, who and when).</summary>
    Public Shared Sub LogNotes(companyID As Long, user As DTO.User, note As DTO.Notes)
        If Not CompanyLogCollection.IsSaveLog(companyID) Then Return
        CsvLog.WriteNotesLog(companyID, note.NoteID, New CsvNotesLogDetails With {.Title = note.Title, .Details = note.Description},
                             New RevisionNote With {.ModifiedBy = user.DisplayName, .ModifiedDate = ToStandardDateString(Now.ToUniversalTime)})
    End Sub
End Class

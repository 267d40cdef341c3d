''' <summary>
''' Shared wrappers around the host's meeting collection, looked up by string key. Add passes its
''' key straight through without checking for an existing entry. Delete and Get check that the key
''' exists first, and a null or empty key always counts as missing. Every method logs and swallows
''' its own exceptions, so a failing function returns False or Nothing. GetMeetingKeys returns a
''' snapshot array of the keys, so later changes to the collection do not show up in it.
''' </summary>
Public Class CollectionHelper
    Public Shared Sub AddMeeting(key As String, tDetail As AddMeeting)
        Try
            PHost.MeetingCollection().Add(key, tDetail)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub DeleteMeeting(key As String)
        Try
            If CheckMeetingExists(key) Then
                PHost.MeetingCollection().Remove(key)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Shared Function CheckMeetingExists(key As String) As Boolean
        Try
            If String.IsNullOrEmpty(key) Then
                Return False
            End If
            Return PHost.MeetingCollection().ContainsKey(key)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    Public Shared Function GetMeeting(key As String) As AddMeeting
        Try
            If CheckMeetingExists(key) Then
                Return PHost.MeetingCollection()(key)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    Public Shared Function GetMeetingKeys() As ICollection
        Try
            Dim MyArr(PHost.MeetingCollection().Count - 1) As String
            PHost.MeetingCollection().Keys.CopyTo(MyArr, 0)
            Return MyArr.ToArray
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    Public Shared Sub ClearAll()
        Try
            PHost.MeetingCollection().Clear()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
End Class

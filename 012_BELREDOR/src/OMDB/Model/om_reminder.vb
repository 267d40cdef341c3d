' Holds a reminder's details as properties only; rdate, repeat and clear are plain strings, while
' reminder_time and snooze_time are Nullable dates.
Namespace OMDB.Model
Public Class om_reminder
    Public Property reminder_id As Long
    ''' <summary>
    ''' The brackets let key, a Visual Basic keyword, serve as the property name.
    ''' </summary>
    Public Property [key] As String
    Public Property title As String
    Public Property details As String
    Public Property users As String
    Public Property application As String
    Public Property type As String
    Public Property hostIp As String
    Public Property repeat As String
    Public Property clear As String
    Public Property rdate As String
    Public Property repeat_option As String
    Public Property is_sent As Nullable(Of Boolean)
    Public Property reminder_time As Nullable(Of Date)
    Public Property snooze_time As Nullable(Of Date)
End Class
End Namespace

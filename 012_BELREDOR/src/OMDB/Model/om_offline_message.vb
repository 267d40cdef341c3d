' Holds one offline message record as plain auto-properties with no logic, so every value is
' whatever the caller assigns and no property checks another. The Boolean flags such as isunread,
' ischatroom, ismail and isfile are independent, so any combination can be set at once.
Namespace OMDB.Model
Public Class om_offline_message
    Public Property createdtime As System.DateTime
    Public Property fromid As Long
    Public Property userid As Long
    Public Property fromname As String
    Public Property toname As String
    Public Property ccusers As String
    Public Property messageid As String
    Public Property pluginid As Long
    Public Property mtype As Boolean
    Public Property format As String
    Public Property plugin As String
    Public Property serverkey As String
    Public Property message As String
    Public Property subject As String
    Public Property priority As String
    Public Property readusers As String
    ''' <summary>
    ''' Like every Boolean here it defaults to False, so a new instance counts as read until this is
    ''' set.
    ''' </summary>
    Public Property isunread As Boolean
    Public Property ischatroom As Boolean
    Public Property isedit As Boolean
    Public Property isannouncement As Boolean
    Public Property ismail As Boolean
    Public Property isfile As Boolean
    Public Property filesattached As String
    Public Property filename As String
    Public Property filepath As String
    Public Property filesize As String
    Public Property filemode As String
    Public Property autoclose As String
    Public Property sid As String
    Public Property isretryfile As Boolean
    Public Property reply_message_id As String
    Public Property is_acknowledgement As Boolean
    Public Property is_react_message As Boolean
    Public Property action_type As String

End Class
End Namespace

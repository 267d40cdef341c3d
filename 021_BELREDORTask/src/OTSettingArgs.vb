' Reads and writes key/value rows in the om_task_settings table through an OTDatabase, where the
' type column is the key. Each write first checks whether the key exists and then issues an INSERT
' or an UPDATE, so no key gets a second row through AddSetting. Values are placed directly into
' the SQL text after EscapeSql doubles their quotes. AddSettings reads every existing key in one
' query and sends all its statements in a single Execute call. TaskSettingsType lists the key
' strings.
Namespace Global.BELREDOR
Partial Public Class OTSettings

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Doubling quotes keeps the text inside the SQL literal, so O'Neil becomes 'O''Neil'. Nothing
    ''' is returned as is, and String.Format renders it as empty, which gives ''.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function

    Public Sub AddSetting(ByVal OTDB As OTDatabase, ByVal type As String, ByVal value As String)
        Dim sqlQuery As String = String.Format("select count(*) from om_task_settings where type='{0}'", EscapeSql(type))
        Dim count As Object = OTDB.ExecuteScalar(sqlQuery, DataType.[integer])

        ' The count is held as an Object, so this comparison relies on late binding, and zero
        ' means no row has that type yet.
        If count = 0 Then
            sqlQuery = String.Format("INSERT INTO om_task_settings (type, value) VALUES  ('{0}','{1}') ", EscapeSql(type), EscapeSql(value))
        Else
            sqlQuery = String.Format("update om_task_settings set value='{0}' where type='{1}'", EscapeSql(value), EscapeSql(type))
        End If

        OTDB.Execute(sqlQuery)
    End Sub

    Public Sub AddSettings(ByVal OTDB As OTDatabase, ByVal settings As List(Of OTSettingArgs))
        ' One query finds which of the requested types already exist, and each setting then picks
        ' INSERT or UPDATE from that result.
        Dim results As List(Of OTSettingArgs) = Me.GetSettingValues(OTDB, settings.Select(Function(s) s.Type).ToArray())
        Dim sb As New System.Text.StringBuilder()
        Dim newSettings As OTSettingArgs
        For Each setting As OTSettingArgs In settings
            ' The lambda below reads newSettings, and Count runs at once, so it always sees the
            ' current setting.
            newSettings = setting
            If results.Where(Function(s) s.Type = newSettings.Type).Count = 0 Then
                sb.AppendFormat("INSERT INTO om_task_settings (type, value) VALUES  ('{0}','{1}');", EscapeSql(newSettings.Type), EscapeSql(newSettings.Value))
            Else
                sb.AppendFormat("update om_task_settings set value='{0}' where type='{1}';", EscapeSql(newSettings.Value), EscapeSql(newSettings.Type))
            End If
        Next

        ' When the settings list is empty, no statement is built and nothing is executed.
        If sb.Length > 0 Then
            OTDB.Execute(sb.ToString())
        End If

    End Sub
    Public Sub DeleteSetting(ByVal OTDB As OTDatabase, ByVal type As String)

        ' Removes every row with this type, and a type with no rows leaves the table unchanged.
        Dim sqlQuery As String = String.Format("DELETE FROM om_task_settings where type='{0}'", EscapeSql(type))
        OTDB.Execute(sqlQuery)
    End Sub


    Public Function GetSettingValue(ByVal OTDB As OTDatabase, ByVal type As String, ByVal defaultValue As String) As String

        Dim value As String

        Dim sqlQuery As String = String.Format("select * from om_task_settings where type='{0}'", EscapeSql(type))
        Dim result As DataTable = OTDB.Select(sqlQuery)

        ' Only the first returned row is used, and a missing key or a Nothing result gives
        ' defaultValue.
        If Not result Is Nothing AndAlso result.Rows.Count > 0 Then
            value = CStr(result.Rows(0)("value"))
        Else
            value = defaultValue
        End If

        Return value
    End Function

    Public Function GetSettingValue(ByVal OTDB As OTDatabase, ByVal type As String) As String

        ' Treats an empty string as the default for a missing key.
        Return GetSettingValue(OTDB, type, "")

    End Function


    Public Function GetSettingValues(ByVal OTDB As OTDatabase, ByVal ParamArray types As String()) As List(Of OTSettingArgs)

        ' For example, "url" and "sync_date" become 'url','sync_date', and an empty array becomes
        ' '', so the query matches only rows whose type is empty.
        Dim typeValue As String = String.Format("'{0}'", String.Join("','", types.Select(Function(t) EscapeSql(t)).ToArray()))
        Dim sqlQuery As String = String.Format("select * from om_task_settings where type in ({0})", typeValue)
        Dim result As EnumerableRowCollection(Of DataRow) = OTDB.Select(sqlQuery).AsEnumerable()

        ' Keys with no stored row are simply absent, so callers have to look up results by Type
        ' and not by position.
        Return result.Select(Function(r) New OTSettingArgs() With {.Type = CStr(r("type")), .Value = CStr(r("value"))}).ToList()
    End Function

End Class

Public Class OTSettingArgs


    Public Type As String
    Public Value As String

End Class

''' <summary>
''' Key strings stored in the type column, which callers pass to the methods above.
''' </summary>
Public Class TaskSettingsType
    Public Const VALUE As String = "value"

    Public Const URL As String = "url"
    Public Const SYNC_DATE As String = "sync_date"
    Public Const DELETE_SYNC_DATE As String = "sync_delete_date"
    Public Const LAST_SELECTED_MENU_KEY As String = "last_selected_menu_key"
    Public Const LAST_SELECTED_MENU_MODE As String = "last_selected_menu_mode"
    Public Const OT_USER_ID As String = "ot_user_id"
    Public Const OT_OLD_USER_ID As String = "ot_old_user_id"
    Public Const OT_USER_NAME As String = "ot_user_name"
    Public Const OT_LOGIN_NAME As String = "ot_login_name"
    Public Const OT_OLD_URL As String = "ot_old_url"
    Public Const OT_TOKEN As String = "ot_token"

End Class
End Namespace

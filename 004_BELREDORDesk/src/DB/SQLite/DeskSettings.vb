Imports BELREDOR.Desk.DB
Imports BELREDOR.Packet

Namespace DB.SQLite

    ''' <summary>
    ''' Keys stored in the type column of om_desk_settings. VALUE matches the column name that
    ''' GetSettingValue reads.
    ''' </summary>
    Public Class DeskSettingsType
        Public Const VALUE As String = "value"
        Public Const SERVER_IP As String = "server_ip"
        Public Const SERVER_PORT As String = "server_port"
        Public Const APPEAR_OFFLINE As String = "appear_offline"
    End Class

    ''' <summary>
    ''' Both values are kept as the raw stored strings; the port is not parsed to a number.
    ''' </summary>
    Public Class DeskServerSettings
        Public Property Server_IP As String
        Public Property Server_Port As String
    End Class

    ''' <summary>
    ''' Treats om_desk_settings as a key/value store, with the type column as the key. All SQL goes
    ''' through DDB.
    ''' </summary>
    Public Class DeskSettings

        ''' <summary>
        ''' Works as an upsert: it counts the rows for the key, inserts when there are none and
        ''' otherwise updates. Single quotes are doubled first, so O'Neil becomes 'O''Neil' inside
        ''' the literal. If a key has several rows, every one of them is updated.
        ''' </summary>
        Public Sub AddSetting(ByVal type As String, ByVal value As String)
            type = Replace(type, "'", "''")
            value = Replace(value, "'", "''")

            Dim sql As String = String.Format("select count(*) from om_desk_settings where type='{0}'", type)

            ' The boxed count is compared with 0 through late binding; zero rows selects the
            ' INSERT branch.
            If DDB.ExecuteScalar(sql, DataType.integer) = 0 Then
                sql = String.Format("INSERT INTO om_desk_settings (type, value) VALUES  ('{0}','{1}') ", type, value)
            Else
                sql = String.Format("update om_desk_settings set value='{0}' where type='{1}'", value, type)
            End If

            DDB.Execute(sql)
        End Sub

        ''' <summary>
        ''' Deletes every row with this key; a key that is absent simply affects no rows.
        ''' </summary>
        Public Sub DeleteSetting(ByVal type As String)
            type = Replace(type, "'", "''")

            Dim sql As String = String.Format("DELETE FROM om_desk_settings where type='{0}'", type)

            DDB.Execute(sql)
        End Sub

        Public Function GetSettingValue(ByVal type As String) As String
            Return GetSettingValue(type, "")
        End Function

        ''' <summary>
        ''' Returns the value column of the first matching row. When the table is Nothing or has no
        ''' rows, defaultValue is returned.
        ''' </summary>
        Public Function GetSettingValue(ByVal type As String, ByVal defaultValue As String) As String
            type = Replace(type, "'", "''")

            Dim sql As String = String.Format("select * from om_desk_settings where type='{0}'", type)
            Dim dt As DataTable = DDB.Select(sql)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt.Rows(0)("value")
            End If

            Return defaultValue
        End Function

        ''' <summary>
        ''' Missing keys come back as empty strings, because the one-argument overload passes "" as
        ''' the default.
        ''' </summary>
        Public Function GetServerSettings() As DeskServerSettings
            Return New DeskServerSettings() With {.Server_IP = GetSettingValue(DeskSettingsType.SERVER_IP),
                                                  .Server_Port = GetSettingValue(DeskSettingsType.SERVER_PORT)}

        End Function

    End Class

End Namespace

' Shared helpers for copying every table from one database into another. MigrateData picks a
' source reader and a target writer by a one-letter type code and has the target create its
' schema. It then reads each source table into a DataTable and hands it to the target's
' InsertRecords. The provider classes build INSERT text with CollectColumns and CollectFields,
' which must skip the same columns so that names and values line up. The remaining functions turn
' single cell values into SQL literal text, and progress is reported through one shared event.
Imports BELREDOR.CALTANIA.Provider

Public Class MigrateCommon

    ''' <summary>
    ''' Tables left out of every GetAllTables listing, so they are neither copied nor counted by
    ''' CheckTablesExists; the match is an exact, case-sensitive string comparison.
    ''' </summary>
    Public Shared ExcludeTables As String() = New String() {"sqlite_sequence", "om_custom_message", "om_custom_message_user", "om_group_message", "om_group_message_user", "om_message", "om_rangeip", "om_sync", "om_files", "om_shared_files", "om_daily_report", "om_user_status_new"}
    Public Shared Event OnMigrateStatus(ByVal msg As String)
    ''' <summary>
    ''' VB lets only the declaring class raise an event, so other code reports progress through this
    ''' wrapper.
    ''' </summary>
    Public Shared Sub RaiseOnMigrateStatus(ByVal msg As String)
        RaiseEvent OnMigrateStatus(msg)
    End Sub

    ''' <summary>
    ''' Codes D, S and M pick the SQLite, SQL Server and MySQL classes. The SQLite class is used as
    ''' a target only when isUnknown is True. Any other code leaves a side as Nothing, and the
    ''' method then returns before touching either database or raising any status.
    ''' </summary>
    Public Shared Sub MigrateData(ByVal fDBType As String,
                                  ByVal tDBType As String,
                                  ByVal fDbname As String,
                                  ByVal fDBConnectionString As String,
                                  ByVal tDBConnectionString As String,
                           Optional isUnknown As Boolean = False)

        Dim fReader As IMigrateData = Nothing
        Dim tReader As IMigrateData = Nothing

        Select Case fDBType
            Case "D"
                fReader = New MigrateSQLiteData(fDBConnectionString)
            Case "S"
                fReader = New MigrateSQLServerData(fDBConnectionString)
            Case "M"
                fReader = New MigrateMySQLData(fDBConnectionString)
        End Select

        Select Case tDBType
            Case "S"
                tReader = New MigrateSQLServerData(tDBConnectionString)
            Case "M"
                tReader = New MigrateMySQLData(tDBConnectionString)
            Case "D"
                If isUnknown Then
                    tReader = New MigrateSQLiteData(tDBConnectionString)
                End If
        End Select

        If fReader Is Nothing OrElse tReader Is Nothing Then
            Return
        End If

        RaiseOnMigrateStatus("Creating tables...")

        ' The target schema is created before any row is read, so each InsertRecords call finds
        ' its table already in place.
        tReader.CreateTables()

        RaiseOnMigrateStatus("Tables Created")

        ' fDbname goes only to the source listing; each listed table is loaded whole into memory
        ' and written under the same name on the target.
        Dim fromTables() As String = fReader.GetAllTables(fDbname)

        For Each tb As String In fromTables

            Dim dt As DataTable = fReader.GetAllRecords(tb)

            RaiseOnMigrateStatus(String.Format("{0} - data copying...", tb))

            tReader.InsertRecords(tb, dt)

            RaiseOnMigrateStatus(String.Format("{0} - data copied", tb))

        Next

        RaiseOnMigrateStatus("Done")
    End Sub

    ''' <summary>
    ''' Builds the comma-separated column list for an INSERT; for example, columns id, name and
    ''' photo in om_user_photo give id,name. The per-table skips here must match those in
    ''' CollectFields exactly, or the value count will differ from the column count.
    ''' </summary>
    Public Shared Function CollectColumns(ByVal tablename As String, ByVal dt As DataTable) As String

        Dim sb As New System.Text.StringBuilder()

        For Each dc As DataColumn In dt.Columns


            Select Case tablename
                Case "om_user_photo"
                    Select Case dc.ColumnName
                        Case "photo"
                            Continue For
                    End Select

                Case "om_company_user"
                    Select Case dc.ColumnName
                        Case "last_seen_date"
                            Continue For
                    End Select
                Case "om_chat_room"
                    Select Case dc.ColumnName
                        Case "send_msg_admin_only"
                            Continue For
                    End Select
                Case "om_client_settings"
                    Select Case dc.ColumnName
                        Case "save_log", "disconnect_first_device", "disable_personalmessage"
                            Continue For
                    End Select
            End Select

            sb.AppendFormat("{0},", dc.ColumnName)

        Next

        ' Drops the final comma; this expects at least one column to have been appended.
        sb.Remove(sb.Length - 1, 1)

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Builds one row's value list in column order, reading only the first columnCount columns.
    ''' Numbers go in bare and everything else is quoted. With isMySQL, backslashes in strings are
    ''' doubled after quotes are, so O'B\x becomes 'O''B\\x'. Any exception inside makes the
    ''' function return Nothing.
    ''' </summary>
    Public Shared Function CollectFields(ByVal tablename As String, ByVal dc As DataColumnCollection, ByVal dr As DataRow, ByVal columnCount As Short, Optional isMySQL As Boolean = False) As String

        Try

            Dim sb As New System.Text.StringBuilder()

            Dim val As Object
            Dim tDateTime = GetType(DateTime)
            Dim tString = GetType(String)
            Dim tBoolean = GetType(Boolean)
            Dim tInt16 = GetType(Int16)
            Dim tInt32 = GetType(Int32)
            Dim tInt64 = GetType(Int64)
            Dim tDecimal = GetType(Decimal)

            For i = 0 To columnCount - 1

                Select Case tablename
                    Case "om_user_photo"
                        Select Case dc(i).ColumnName
                            Case "photo"
                                Continue For
                        End Select
                    Case "om_company_user"
                        Select Case dc(i).ColumnName
                            Case "last_seen_date"
                                Continue For
                        End Select
                    Case "om_chat_room"
                        Select Case dc(i).ColumnName
                            Case "send_msg_admin_only"
                                Continue For
                        End Select
                    Case "om_client_settings"
                        Select Case dc(i).ColumnName
                            Case "save_log", "disconnect_first_device", "disable_personalmessage"
                                Continue For
                        End Select
                End Select

                ' Matches on the exact type of the column, so types not listed here, such as Byte
                ' or Double, fall to Case Else.
                Select Case dc(i).DataType


                    Case tDateTime
                        val = ConvertFullDate(dr(i))

                    Case tString
                        val = ToSQL(dr(i))

                        Select Case tablename
                            Case "om_user_master"
                                Select Case dc(i).ColumnName
                                    Case "host_ip"
                                        ' Truncation happens before quote doubling, so the
                                        ' 20-character limit counts each quote as one
                                        ' character.
                                        val = ToSQL(Left(dr(i).ToString(), 20))
                                    Case "mobile_phone"
                                        val = ToSQL(Left(dr(i).ToString(), 20))
                                    Case "client_key"
                                        ' The length check runs on the quote-doubled text, so a
                                        ' 26-character key made only of quotes becomes 52
                                        ' characters and is replaced by an empty string.
                                        If val IsNot Nothing AndAlso val.ToString.Length > 50 Then
                                            val = String.Empty
                                        End If
                                End Select
                        End Select
                        If isMySQL Then
                            val = ReplaceEscapeCharacters(val)
                        End If

                    Case tBoolean
                        ' Booleans are written as a quoted 1 or 0, with null written as 0.
                        val = CBit(dr(i))

                    Case tInt64, tInt32, tInt16, tDecimal
                        ' Integer and decimal values are written unquoted with invariant
                        ' formatting, so 1.5 stays 1.5 under any culture; null becomes 0.
                        sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0},", CInteger(dr(i)))
                        Continue For

                    Case Else
                        ' Other types are written with their default text form inside quotes,
                        ' without quote doubling.
                        val = dr(i)

                End Select

                sb.AppendFormat("'{0}',", val)

            Next

            sb.Remove(sb.Length - 1, 1)
            Return sb.ToString()

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Turns a date cell into yyyy-MM-dd HH:mm:ss text, and a null cell becomes 1900-01-01
    ''' 00:00:00. The escaped separators and the invariant culture keep the dash and colon fixed.
    ''' </summary>
    Public Shared Function ConvertFullDate(ByVal dt As Object) As String

        If (IsDBNull(dt)) Then
            dt = New DateTime(1900, 1, 1)
        End If

        Return CDate(dt).ToString("yyyy\-MM\-dd HH\:mm\:ss", System.Globalization.CultureInfo.InvariantCulture)

    End Function

    Public Shared Function CBit(ByVal val As Object) As Int16

        If IsDBNull(val) Then
            val = False
        End If

        ' IIf returns an Object, so the boxed 1 or 0 is converted to Int16 on return.
        Return IIf(CBool(val), 1, 0)

    End Function

    ''' <summary>
    ''' Returns the text NULL for a missing value so it can go into SQL unquoted; otherwise it
    ''' returns 1 or 0.
    ''' </summary>
    Public Shared Function CBitNull(ByVal val As Object) As Object

        If IsDBNull(val) OrElse val Is Nothing Then
            Return "NULL"
        End If

        Return IIf(CBool(val), 1, 0)

    End Function

    ''' <summary>
    ''' Only 1 maps to True. Any other value gives False, and so does Nothing, since Nothing
    ''' converts to False for a Boolean.
    ''' </summary>
    Public Shared Function CBoolean(ByVal val As Int32?) As Boolean

        If val Is Nothing Then
            Return Nothing
        End If

        Return IIf((val = 1), True, False)

    End Function

    ''' <summary>
    ''' Replaces null with 0 and returns every other value unchanged.
    ''' </summary>
    Public Shared Function CInteger(ByVal val As Object) As Object

        If IsDBNull(val) Then
            val = 0
        End If

        Return val

    End Function

    ''' <summary>
    ''' Doubles single quotes so the text can sit inside a quoted SQL literal; null, or any value
    ''' that fails string conversion, yields an empty string.
    ''' </summary>
    Public Shared Function ToSQL(ByVal s As Object) As String
        Dim rString As String

        Try

            If IsDBNull(s) Then
                s = String.Empty
            End If

            rString = Replace(s, "'", "''")
        Catch ex As Exception
            rString = String.Empty
        End Try

        Return rString

    End Function

    ''' <summary>
    ''' MySQL reads backslash as an escape inside string literals by default, so each one is
    ''' doubled; null or a failing conversion yields an empty string.
    ''' </summary>
    Public Shared Function ReplaceEscapeCharacters(ByVal s As Object) As String
        Dim rString As String

        Try

            If IsDBNull(s) Then
                s = String.Empty
            End If

            rString = Replace(s, "\", "\\")
        Catch ex As Exception
            rString = String.Empty
        End Try

        Return rString

    End Function


End Class

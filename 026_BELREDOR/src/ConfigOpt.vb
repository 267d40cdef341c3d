' Holds name/value settings in one shared in-memory DataSet whose single table of string pairs is
' loaded from an XML file and written back to it. Initialize builds an empty table, then passes
' each element carrying a Name attribute to SetOption. If the XML read fails with a message saying
' the file is in use, it rescans the file line by line with a regular expression instead.
' GetOption and SetOption take the same lock because both filter the table's one DefaultView
' before reading it. Store writes the whole DataSet back to the last path given. The small
' constant classes above hold short string codes.
Imports System.Text.RegularExpressions

Public Class ServerDatabaseType
    Public Const SQLITE As String = "D"
    Public Const SQL_CE As String = "C"
    Public Const MYSQL As String = "M"
    Public Const SQL_SERVER As String = "S"
End Class

Public Class PluginType
    Public Const Notes As String = ""
    Public Const Reminder As String = "R"
End Class

Public Class ReminderMuduleType
    Public Const TASK_REMINDER As String = "TR"
    Public Const TASK_START_DATE As String = "TS"
    Public Const TASK_DUE_DATE As String = "TD"
End Class

Public Class TwoWayAuthentication
    Public Const ALL_USERS As String = "All"
    Public Const ADMIN_MANAGERS As String = "A"
End Class

Public Class UserRoles
    Public Const ADMIN As String = "A"
    Public Const MANAGER As String = "M"
    Public Const USER As String = "U"
End Class

Public Class DriveFileRoles
    Public Const READ As String = "R"
    Public Const WRITE As String = "W"
    Public Const OWNER As String = "O"
End Class

Public Class ExportUserDetails
    Public user As String
    Public displayname As String
    Public group As String
    Public role As String
    Public email As String
    Public phone As String
    Public title As String
    Public status As String
End Class

Public Class ConfigOpt

    ''' <summary>
    ''' Nothing until Initialize runs. GetOption survives that by catching and returning its
    ''' default, but SetOption, Store and WriteRows' row loop all need Initialize to have run first.
    ''' </summary>
    Private Shared DSoptions As Data.DataSet
    Private Shared mConfigFileName As String
    Public Shared ReadOnly Property ConfigFileName As String
        Get
            Return mConfigFileName
        End Get
    End Property

    ''' <summary>
    ''' Guards the filter-then-read sequence on the shared DefaultView, and Reload's swap of the
    ''' whole DataSet.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()
    Public Shared Sub Initialize(ByVal ConfigFile As String)
        Try
            ' The path is saved before any reading, so a later Store() or Reload reuses it even
            ' when the file does not exist yet.
            mConfigFileName = ConfigFile

            ' Set dataset
            DSoptions = New Data.DataSet("ConfigOpt")

            ' Generate ConfigValues table
            NewData()

            If IO.File.Exists(ConfigFile) Then
                Try
                    Using xmlConfig As New Xml.XmlTextReader(ConfigFile)
                        While xmlConfig.Read()
                            Select Case xmlConfig.NodeType
                                Case Xml.XmlNodeType.Element
                                    ' This skips the root element that WriteXml writes, since it
                                    ' has no Name attribute.
                                    If xmlConfig.GetAttribute("Name") Is Nothing Then
                                        Continue While
                                    End If

                                    ' A missing Value attribute passes Nothing. When a name
                                    ' repeats, the later element overwrites the earlier one.
                                    SetOption(xmlConfig.GetAttribute("Name"), xmlConfig.GetAttribute("Value"))

                            End Select
                        End While
                    End Using
                Catch e As Exception
                    DebugLog.Write(e)
                    ' Other read errors keep whatever rows were set before the failure.
                    If e.Message.Contains("it is being used by another process") Then
                        ReadConfigByRegularExpression(ConfigFile)
                    End If
                End Try

            Else
                DebugLog.Write("ConfigOpt-Initialize (file not exists): " & ConfigFile)
            End If

            If DSoptions.Tables.Count = 0 Then
                NewData()
            End If
        Catch e As Exception
            DebugLog.Write(e)
        End Try
    End Sub


    ''' <summary>
    ''' Reads the file as plain UTF-8 lines rather than as XML. Only a line holding a ConfigValues
    ''' element, with Name appearing before Value, yields an option.
    ''' </summary>
    Private Shared Sub ReadConfigByRegularExpression(ByVal configFile As String)
        'this will read the config file 
        Try
            Dim readedList As String() = System.IO.File.ReadAllLines(configFile, System.Text.UTF8Encoding.UTF8)


            ' Set dataset
            DSoptions = New Data.DataSet("ConfigOpt")

            ' Generate ConfigValues table
            NewData()

            Dim name, value As String

            For Each readLine As String In readedList

                name = String.Empty
                value = String.Empty
                If GetConfigNameValue(readLine, name, value) Then SetOption(name, value)

            Next

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Shared Function GetConfigNameValue(ByVal config As String, ByRef name As String, ByRef value As String) As Boolean
        ' For a line containing ConfigValues Name="Port" Value="80", the name is Port and the
        ' value is 80. The lazy groups stop at the first closing quote, and XML entities are kept
        ' as written.
        Dim match As Match = Regex.Match(config, "<ConfigValues\s*Name=""(?<name>.*?)""\s*Value=""(?<value>.*?)""", RegexOptions.IgnoreCase)
        If match.Success Then
            name = match.Groups("name").Value
            value = match.Groups("value").Value

        End If

        ' On no match the ByRef arguments are untouched, which is why the caller resets them for
        ' each line.
        Return match.Success
    End Function


    ''' <summary>
    ''' Rereads the path last given to Initialize or Store; options are read and set under the same
    ''' lock, so none is read half-loaded.
    ''' </summary>
    Public Shared Sub Reload()
        ' Initialize's SetOption calls take this same lock again on the same thread, which
        ' SyncLock allows, so this does not deadlock.
        SyncLock _lock

            DSoptions = Nothing
            Initialize(mConfigFileName)

        End SyncLock

    End Sub

    ''' <summary>
    ''' Mapping both columns as attributes makes WriteXml emit each row as a ConfigValues element
    ''' with Name and Value attributes, the form that both readers expect. The table has no key, so
    ''' one row per name depends on SetOption's update-or-insert.
    ''' </summary>
    Private Shared Sub NewData()
        Dim ConfigValues As New Data.DataTable("ConfigValues")
        ConfigValues.Columns.Add("Name", System.Type.GetType("System.String"))
        ConfigValues.Columns.Add("Value", System.Type.GetType("System.String"))
        ConfigValues.Columns("Name").ColumnMapping = Data.MappingType.Attribute
        ConfigValues.Columns("Value").ColumnMapping = Data.MappingType.Attribute
        DSoptions.Tables.Add(ConfigValues)
    End Sub

    Public Shared Sub Store()
        Store(mConfigFileName)
    End Sub

    ''' <summary>
    ''' The path is remembered even when nothing is written. An empty table leaves any existing file
    ''' unchanged. This runs outside the lock.
    ''' </summary>
    Public Shared Sub Store(ByVal ConfigFile As String)
        mConfigFileName = ConfigFile
        If DSoptions.Tables(0).Rows.Count = 0 Then
            DebugLog.Write("Store-No rows found: " & ConfigFile)
        Else
            DSoptions.WriteXml(ConfigFile)
        End If
    End Sub

    Public Shared Function GetOption(ByVal Name As String, Optional ByVal DefaultValue As String = "") As String
        Dim DV As Data.DataView
        ' Any failure, including a call before Initialize, falls back to DefaultValue.
        ' The one shared DefaultView is filtered and then read: one caller at a time.
        Try
            SyncLock _lock
                DV = DSoptions.Tables("ConfigValues").DefaultView
                ' The name is inserted into the filter text unescaped, so a name containing a
                ' single quote makes the expression invalid. In that case GetOption falls back to
                ' DefaultValue. DataTable matching is case-insensitive by default, so names
                ' differing only in case find the same row.
                DV.RowFilter = "Name='" & Name & "'"
                If DV.Count > 0 Then
                    Return DV(0)(1)
                Else
                    Return DefaultValue
                End If
            End SyncLock
        Catch ex As Exception

        End Try

        Return DefaultValue
    End Function

    Public Shared Sub SetOption(ByVal Name As String, ByVal Value As String)
        SyncLock _lock
            Dim DV As Data.DataView = DSoptions.Tables("ConfigValues").DefaultView
            DV.RowFilter = "Name='" & Name & "'"
            ' An existing row is updated in place, keeping at most one row per name.
            If DV.Count > 0 Then
                DV(0)(1) = Value

            Else
                Dim DR As Data.DataRow = DSoptions.Tables("ConfigValues").NewRow
                DR("Name") = Name
                DR("Value") = Value
                DSoptions.Tables("ConfigValues").Rows.Add(DR)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Dumps every option to the debug log without taking the lock.
    ''' </summary>
    Public Shared Sub WriteRows()
        Try
            DebugLog.Write("WriteRows-ConfigFile: " & mConfigFileName)
            If DSoptions Is Nothing Then
                Return
            End If

            DebugLog.Write("WriteRows-OptionsCount: " & DSoptions.Tables(0).Rows.Count)

            For Each row As Data.DataRow In DSoptions.Tables(0).Rows
                DebugLog.Write(row("Name") & " => " & row("Value"))
            Next

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

End Class

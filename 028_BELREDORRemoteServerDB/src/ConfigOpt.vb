' Keeps a process-wide set of name/value settings in a shared DataSet that is loaded from and
' saved to an XML file. Initialize must run before GetOption, SetOption or Store, because they all
' use DSoptions. Reload rebuilds the set from the last file name. Store writes it back, to that
' name or to a new one that it then remembers.
Imports System.IO
Imports BELREDOR.Plugin

Public Class ConfigOpt
    Private Shared DSoptions As DataSet

    Private Shared mConfigFileName As String
    Private Shared ReadOnly _lock As New Object


    Public Shared ReadOnly Property ConfigFileName() As String
        Get
            Return mConfigFileName
        End Get
    End Property

    Public Shared Sub Initialize(ConfigFile As String)
        mConfigFileName = ConfigFile
        ' Naming the DataSet "ConfigOpt" makes that the root element of the XML that WriteXml
        ' produces.
        DSoptions = New DataSet("ConfigOpt")

        If IO.File.Exists(ConfigFile) Then
            ' Any read error is ignored. If no table was loaded, the check below creates an empty
            ' ConfigValues table.
            Try
                DSoptions.ReadXml(ConfigFile)
            Catch
            End Try
        End If
        If DSoptions.Tables.Count = 0 Then NewData()
    End Sub

    Public Shared Sub Reload()
        SyncLock _lock
            DSoptions = Nothing
            Initialize(mConfigFileName)
        End SyncLock
    End Sub


    Private Shared Sub NewData()
        Dim TempValues As New DataTable("ConfigValues")
        TempValues.Columns.Add("Name", Type.GetType("System.String"))
        TempValues.Columns.Add("Value", Type.GetType("System.String"))
        ' Attribute mapping writes each row as one ConfigValues element with Name and Value
        ' attributes.
        TempValues.Columns("Name").ColumnMapping = MappingType.Attribute
        TempValues.Columns("Value").ColumnMapping = MappingType.Attribute

        DSoptions.Tables.Add(TempValues)
    End Sub

    Public Shared Sub Store()
        Store(mConfigFileName)
    End Sub

    Public Shared Sub Store(ConfigFile As String)
        mConfigFileName = ConfigFile
        ' An empty table is not written, so an existing file stays as it is. The new name is still
        ' remembered for later Store calls.
        If DSoptions.Tables(0).Rows.Count = 0 Then
            DebugLog.Write("BELREDOR.RemoteServer-Store-No rows found: " & ConfigFile)
            Return
        End If

        DSoptions.WriteXml(ConfigFile)
    End Sub

    Public Shared Function GetOption(Name As String, Optional DefaultValue As String = "") As String
        Try
            Dim Dv As DataView = DSoptions.Tables("ConfigValues").DefaultView
            ' The filter keeps rows whose Name matches. The first match wins, and Item(1) is the
            ' second column, Value.
            Dv.RowFilter = "Name='" & Name & "'"
            If Dv.Count > 0 Then
                Return CStr(Dv.Item(0).Item(1))
            Else
                Return DefaultValue
            End If
        Catch ex As Exception
        End Try
        Return DefaultValue
    End Function

    Public Shared Sub SetOption(Name As String, Value As String)
        Dim Dv As DataView = DSoptions.Tables("ConfigValues").DefaultView
        Dv.RowFilter = "Name='" & Name & "'"
        ' A matching row is updated in place; otherwise a new row is appended. Names set only
        ' through here therefore keep a single row.
        If Dv.Count > 0 Then
            Dv.Item(0).Item(1) = Value
        Else
            Dim Dr As DataRow = DSoptions.Tables("ConfigValues").NewRow
            Dr("Name") = Name
            Dr("Value") = Value
            DSoptions.Tables("ConfigValues").Rows.Add(Dr)
        End If

    End Sub


End Class

' Keeps a process-wide set of name/value string options in a shared DataSet that is backed by an
' XML file. Initialize must run before GetOption, SetOption or Store, because they all use the
' DataSet it creates. It either loads the file or builds an empty ConfigValues table. SetOption
' changes only memory until Store writes the whole set back, and Reload drops unsaved changes by
' reading the file again.
Imports System.IO

''' <summary>
''' Summary description for Config.
''' </summary>
Public Class ConfigOpt_
    Private Shared DSoptions As DataSet
    Private Shared mConfigFileName As String
    Public Shared ReadOnly Property ConfigFileName() As String
        Get
            Return mConfigFileName
        End Get
    End Property

    Public Shared Sub Initialize(ConfigFile As String)
        mConfigFileName = ConfigFile
        DSoptions = New DataSet("ConfigOpt")
        If File.Exists(ConfigFile) Then
            ' Read errors are swallowed, so a damaged file behaves like a missing one when it
            ' yields no tables.
            Try
                DSoptions.ReadXml(ConfigFile)
            Catch
            End Try

            If DSoptions.Tables.Count = 0 Then
                NewData()
            End If
        Else
            NewData()
        End If
    End Sub

    Public Shared Sub Reload()
        DSoptions = Nothing
        Initialize(mConfigFileName)
    End Sub

    Private Shared Sub NewData()
        Dim table As New DataTable("ConfigValues")
        table.Columns.Add("Name", Type.[GetType]("System.String"))
        table.Columns.Add("Value", Type.[GetType]("System.String"))
        ' Attribute mapping writes each row as one element carrying Name and Value attributes
        ' instead of child elements.
        table.Columns("Name").ColumnMapping = MappingType.Attribute
        table.Columns("Value").ColumnMapping = MappingType.Attribute
        DSoptions.Tables.Add(table)
    End Sub

    Public Shared Sub Store()
        Store(mConfigFileName)
    End Sub

    Public Shared Sub Store(ConfigFile As String)
        ' The path given here also becomes the file that later calls to Store() and Reload use.
        mConfigFileName = ConfigFile
        DSoptions.WriteXml(ConfigFile)
    End Sub

    Public Shared Function GetOption(Name As String, Optional DefaultValue As String = "") As String
        Dim ConfigTable As DataTable = DSoptions.Tables("ConfigValues")
        Dim config As DataView = ConfigTable.DefaultView
        ' Doubling single quotes keeps the name inside the filter literal, so a'b becomes
        ' Name='a''b'.
        config.RowFilter = "Name='" & Replace(Name, "'", "''") & "'"
        Dim result As String
        If config.Count > 0 Then
            ' Column 1 is Value. If several rows share a name, the first row in the view wins.
            result = CStr(config(0)(1))
        Else
            result = DefaultValue
        End If
        Return result
    End Function

    Public Shared Sub SetOption(Name As String, Value As String)
        Dim ConfigTable As DataTable = DSoptions.Tables("ConfigValues")
        Dim config As DataView = ConfigTable.DefaultView
        config.RowFilter = "Name='" & Replace(Name, "'", "''") & "'"
        ' An existing row is updated in place, so names added only through this method stay
        ' unique.
        If config.Count > 0 Then
            config(0)(1) = Value
        Else
            Dim newRow As DataRow = DSoptions.Tables("ConfigValues").NewRow()
            newRow("Name") = Name
            newRow("Value") = Value
            ConfigTable.Rows.Add(newRow)
        End If
    End Sub
End Class

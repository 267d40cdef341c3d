' Keeps per-company log settings parsed from a delimited message in a shared store keyed by
' company ID. ProcessCompanyLogPath splits the message into records on "|" and fields on "^", then
' builds a CompanyLog for each record. The CompanyLog path setters check that each folder exists
' and set the IsSaveLog and IsSaveFile flags. Each entry is stored by ID and replaces any earlier
' entry with the same ID. Init must run before any other shared member, because the store is
' created there.
Imports BELREDOR.ValvaTec

Friend NotInheritable Class CompanyLog
    Public CompanyID As Long
    Private _logPath As String = String.Empty
    Private _fileLogPath As String = String.Empty
    Private _ArchiveLogPath As String
    Private _ArchiveFileLogPath As String
    Private _ArchiveDays As Integer
    Public IsSaveLog As Boolean
    Public IsSaveFile As Boolean = False

    Public Property LogPath As String
        Get
            Return _logPath
        End Get
        Set(value As String)
            ' The getter can return a different value from the one assigned: an empty path or a
            ' missing folder is replaced by gOFFLINEPATH, and IsSaveLog is cleared.
            _logPath = value

            If String.IsNullOrEmpty(_logPath) OrElse
                Not System.IO.Directory.Exists(_logPath) Then

                _logPath = gOFFLINEPATH
                IsSaveLog = False
            Else
                IsSaveLog = True
            End If
        End Set
    End Property

    Public Property FileLogPath As String
        Get
            Return _fileLogPath
        End Get
        Set(value As String)
            ' The given value is kept even when the folder is missing; only IsSaveFile records
            ' whether it exists.
            _fileLogPath = value

            If String.IsNullOrEmpty(_fileLogPath) OrElse
                Not System.IO.Directory.Exists(_fileLogPath) Then

                IsSaveFile = False
            Else
                IsSaveFile = True
            End If
        End Set
    End Property

    Public Property ArchiveLogPath As String
        Get
            Return _ArchiveLogPath
        End Get
        Set(value As String)
            _ArchiveLogPath = value
        End Set
    End Property

    Public Property ArchiveFileLogPath As String
        Get
            Return _ArchiveFileLogPath
        End Get
        Set(value As String)
            _ArchiveFileLogPath = value
        End Set
    End Property

    Public Property ArchiveDays As Integer
        Get
            Return _ArchiveDays
        End Get
        Set(value As Integer)
            _ArchiveDays = value
        End Set
    End Property
End Class

Friend Class CompanyLogCollection
    Private Shared _companyLogs As SafeDictionary(Of Long, CompanyLog)

    Public Shared Sub Init()
        _companyLogs = New SafeDictionary(Of Long, CompanyLog)
    End Sub

    Public Shared Sub Add(key As Long, cLog As CompanyLog)
        ' Removing first means a repeated ID never clashes with an existing key, so the last
        ' record for an ID wins.
        Remove(key)
        _companyLogs.Add(key, cLog)
    End Sub

    Public Shared Sub Remove(key As Long)
        If _companyLogs.ContainsKey(key) Then _companyLogs.Remove(key)
    End Sub

    Public Shared Function CheckCompanyLogExists(key As Long) As Boolean
        Return _companyLogs.ContainsKey(key)
    End Function

    Public Shared Function GetCompanyLog(key As Long) As CompanyLog
        Dim log As CompanyLog = Nothing

        ' Any lookup failure is swallowed, so an unknown key or a failed read gives Nothing.
        Try
            If (CheckCompanyLogExists(key)) Then log = _companyLogs(key)
        Catch ex As Exception
        End Try

        Return log
    End Function

    Public Shared Function GetCompanyFileLog(key As Long) As String
        Dim cLog = GetCompanyLog(key)
        Dim bret As String = String.Empty

        ' Returns an empty string for an unknown company or one without a file path, and never
        ' Nothing.
        If cLog IsNot Nothing AndAlso Not String.IsNullOrEmpty(cLog.FileLogPath) Then
            bret = cLog.FileLogPath
        End If

        Return bret
    End Function

    Public Shared Function GetCompanyLogs() As CompanyLog()
        Return _companyLogs.Copy
    End Function

    Public Shared Function GetCompanyLogsCount() As Integer
        Return _companyLogs.Count
    End Function

    Public Shared Sub Dispose()
        _companyLogs.Clear()
    End Sub

    Public Shared Sub ProcessCompanyLogPath(msg As String)
        Try
            ' The flag is reset first, so an empty message or an exception during parsing leaves
            ' it False.
            gIsSaveFileLog = False
            If String.IsNullOrEmpty(msg) Then
                Call OfflineMessageCron.Init()
                Return
            End If

            ' A record such as "5^C:\logs^^^^30" gives company 5, log path C:\logs, empty file and
            ' archive paths, and 30 archive days.
            Dim strAry() As String = msg.Split("|"c)
            Dim strAry1() As String
            Dim clog As CompanyLog

            For Each s As String In strAry
                ' Each record needs at least six fields and a numeric ID and day count. Otherwise
                ' the exception is caught below: records added before it stay stored, and
                ' OfflineMessageCron.Init is not called.
                strAry1 = s.Split("^"c)
                clog = New CompanyLog With {.CompanyID = CLng(strAry1(0)),
                                        .LogPath = strAry1(1),
                                        .FileLogPath = strAry1(2),
                                        .ArchiveLogPath = strAry1(3),
                                        .ArchiveFileLogPath = strAry1(4),
                                        .ArchiveDays = CInt(strAry1(5))}
                Add(clog.CompanyID, clog)
            Next

            ' If the store is still empty, an entry for company 0 is added. Its empty LogPath
            ' resolves to the offline path, and both save flags are False.
            If GetCompanyLogsCount() = 0 Then
                clog = New CompanyLog With {.CompanyID = 0, .LogPath = String.Empty, .FileLogPath = String.Empty, .ArchiveLogPath = String.Empty, .ArchiveFileLogPath = String.Empty, .ArchiveDays = 0}
                Add(clog.CompanyID, clog)
            End If

            ' The global flag follows the current company's entry, and is False if that company
            ' has no entry.
            gIsSaveFileLog = IsSaveFile(gCOMPANYID)

            Call OfflineMessageCron.Init()
        Catch ex As Exception
            Func.AppendFile("ProcessCompanyLogPath", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both flag lookups return False for a company that has no entry.
    ''' </summary>
    Shared Function IsSaveFile(companyID As Long) As Boolean
        Dim companyLog = GetCompanyLog(companyID)
        Dim retV As Boolean = False

        If companyLog IsNot Nothing Then
            retV = companyLog.IsSaveFile
        End If

        Return retV
    End Function

    Shared Function IsSaveLog(companyID As Long) As Boolean
        Dim companyLog = GetCompanyLog(companyID)
        Dim retV As Boolean = False

        If companyLog IsNot Nothing Then
            retV = companyLog.IsSaveLog
        End If

        Return retV
    End Function
End Class

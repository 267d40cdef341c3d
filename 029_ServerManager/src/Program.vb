Imports BELREDOR.CALTANIA

''' <summary>What the dialog takes from the server's administration: its database and company.</summary>
Public Module Program
    Public gLS As LSDb
    Public COMPANY_ID As Long

    ''' <summary>Opens the client-settings dialog on the server's database (ls.cfg in the working folder, as the server reads it).</summary>
    Public Sub Main()
        ConfigOpt.Initialize(IO.Path.Combine(Environment.CurrentDirectory, "ls.cfg"))
        Data.Entity.Database.SetInitializer(Of Entity.JalriVia)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.JalriVia))
        gLS = New LSDb(LSDb.SQLiteConnectionString(Config.GetSQLitePath()))
        COMPANY_ID = gLS.GetFirstCompanyID()
        Dim frm As New frmClientSettings
        frm.LoadData()
        Application.Run(frm)
    End Sub
End Module

''' <summary>The server's web API cache of client settings.</summary>
Public NotInheritable Class WebAPIClient
    ''' <summary>Drops the company's cached client settings (024 CatchFile), so the server reads the saved ones from gLS.</summary>
    Public Shared Sub DeleteClientSettings()
        Dim f As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Output Messenger Tools", CStr(COMPANY_ID), "clientsettings")
        If IO.File.Exists(f) Then IO.File.Delete(f)
    End Sub
End Class

''' <summary>Voice chat advanced settings ("Advanced Settings" link); its controls are not in the repo.</summary>
Public Class frmSoundSettings
    Inherits Form
End Class

''' <summary>Declared by the dialog (_HideOfflineUsers), used by nothing.</summary>
Public Class HideOfflineUsers
End Class

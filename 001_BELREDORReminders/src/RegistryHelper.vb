' Stores and reads per-user settings through Visual Basic's SaveSetting and GetSetting, using the
' executable's name as the application name. It also offers helpers for the reminder
' notification's screen position. Failures inside GetValue and SetValue are swallowed, so callers
' get Nothing or a skipped write instead of an exception.
Imports BELREDOR.Common

Friend NotInheritable Class RegistryHelper
    ''' <summary>
    ''' These are fixed registry paths; _outputmessengerRegKey points at the per-application key
    ''' that SaveSetting writes under the VB program settings root for this executable.
    ''' </summary>
    Private Shared _currentUserRegKey As String = "SOFTWARE\vb and vba program settings"
    Private Shared _outputmessengerRegKey As String = String.Format("SOFTWARE\vb and vba program settings\{0}", Func.GetExeName())
    Private Shared _currentVersionRegKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"

    Public Shared Function GetValue(regSection As String, name As String, defaultValue As Object) As Object
        Try
            ' The stored value comes back as a string and callers convert it; on failure the
            ' function returns Nothing.
            GetValue = GetSetting(RegistryKeyword.OUTPUTMESSENGER, regSection, name, defaultValue).ToString()
        Catch ex As Exception

        End Try
    End Function
    Public Shared Sub SetValue(regSection As String, name As String, value As Object)
        Try
            SaveSetting(RegistryKeyword.OUTPUTMESSENGER, regSection, name, value)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Maps a RegistryEnum to a key path: CurrentVersion gives the Windows Run key, and any other
    ''' value gives the application's own settings key.
    ''' </summary>
    Private Shared Function GetRegistryKey(registryEnum As RegistryEnum) As String
        Select Case registryEnum
            Case RegistryEnum.CurrentVersion
                Return _currentVersionRegKey
            Case Else
                Return _outputmessengerRegKey
        End Select
    End Function

    Public Shared Sub SetReminderNotificationLocationX(x As Integer)
        Try
            SetValue(RegistrySection.Security, RegistryKeyword.ReminderNotificationLocationX, x)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Function GetReminderNotificationLocationX() As Integer
        Try
            ' CInt parses the stored string. A missing value gives 0 through the default, and a
            ' non-numeric value throws, is logged, and leaves the function returning 0.
            Return CInt(GetValue(RegistrySection.Security, RegistryKeyword.ReminderNotificationLocationX, 0))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Public Shared Sub SetReminderNotificationLocationY(y As Integer)
        Try
            SetValue(RegistrySection.Security, RegistryKeyword.ReminderNotificationLocationY, y)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Function GetReminderNotificationLocationY() As Integer
        Try
            Return CInt(GetValue(RegistrySection.Security, RegistryKeyword.ReminderNotificationLocationY, 0))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

End Class

''' <summary>
''' Section names passed to GetValue and SetValue; in this file the notification position is kept
''' under Security.
''' </summary>
Friend NotInheritable Class RegistrySection
    Public Const Security As String = "Security"
    Public Const Previous As String = "Previous"
    Public Const Screen As String = "Screen"
    Public Const Settings As String = "Settings"
End Class

Friend NotInheritable Class RegistryKeyword
    ''' <summary>
    ''' The application name handed to GetSetting and SaveSetting comes from the executable name, so
    ''' renaming the executable moves the settings to a different key.
    ''' </summary>
    Public Shared Property OUTPUTMESSENGER As String = Func.GetExeName()
    Public Shared Property ReminderNotificationLocationX As String = "RNLOCATIONX"
    Public Shared Property ReminderNotificationLocationY As String = "RNLOCATIONY"
End Class

' Stores and reads per-user settings through VB's GetSetting/SaveSetting, under an application
' name taken from the executable's name. Values are saved as strings and converted by the typed
' accessors. Every accessor swallows errors, and the typed getters fall back to 0.
Imports BELREDOR.Common

Friend NotInheritable Class RegistryHelper
  Private Shared _currentUserRegKey As String = "SOFTWARE\vb and vba program settings"
  ''' <summary>
  ''' Key path that GetRegistryKey returns for every enum value except CurrentVersion.
  ''' </summary>
  Private Shared _outputmessengerRegKey As String = "SOFTWARE\vb and vba program settings\" & GetExeName()
  Private Shared _currentVersionRegKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
  ''' <summary>
  ''' Returns the stored string, or the default converted to a string. If GetSetting throws, value
  ''' stays Nothing.
  ''' </summary>
  Public Shared Function GetValue(ByVal regSection As String, ByVal name As String, ByVal defaultValue As Object) As Object
    Dim value
    Try
      value = GetSetting(RegistryKeyword.OUTPUTMESSENGER, regSection, name, CStr(defaultValue)).ToString()
    Catch ex As Exception
    End Try
    Return value
  End Function
  Public Shared Sub SetValue(ByVal regSection As String, ByVal name As String, ByVal value As Object)
    Try
      SaveSetting(RegistryKeyword.OUTPUTMESSENGER, regSection, name, CStr(value))
    Catch ex As Exception
    End Try
  End Sub

  Private Shared Function GetRegistryKey(ByVal registryEnum As RegistryEnum) As String
    Select Case registryEnum
      Case RegistryEnum.CurrentVersion
        Return _currentVersionRegKey
      Case Else
        Return _outputmessengerRegKey
    End Select
  End Function
  '/////////////////////////// TASK NOTIFICATIONS ///////////////////////////////////

  Public Shared Sub SetTaskNotificationLocationX(ByVal x As Integer)
    Try
      SetValue(RegistrySection.Security, RegistryKeyword.TaskNotificationLocationX, x)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Reads the saved X position as a string and converts it implicitly; "120" becomes 120. A
  ''' missing key gives "0", and a conversion failure is logged and leaves 0.
  ''' </summary>
  Public Shared Function GetTaskNotificationLocationX() As Integer
    Dim ret As Integer
    Try
      ret = GetValue(RegistrySection.Security, RegistryKeyword.TaskNotificationLocationX, 0)
    Catch ex As Exception
      LogData(ex)
    End Try
    Return ret
  End Function
  Public Shared Sub SetTaskNotificationLocationY(ByVal y As Integer)
    Try
      SetValue(RegistrySection.Security, RegistryKeyword.TaskNotificationLocationY, y)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
  Public Shared Function GetTaskNotificationLocationY() As Integer
    Dim ret As Integer
    Try
      ret = GetValue(RegistrySection.Security, RegistryKeyword.TaskNotificationLocationY, 0)
    Catch ex As Exception
      LogData(ex)
    End Try
    Return ret
  End Function
End Class

Friend NotInheritable Class RegistrySection
  Public Const Security = "Security"
  Public Const Previous = "Previous"
  Public Const Screen = "Screen"
  Public Const Settings = "Settings"
End Class
Friend NotInheritable Class RegistryKeyword
  ''' <summary>
  ''' Used as the application name for every GetSetting/SaveSetting call, so settings are kept
  ''' separately for each executable name.
  ''' </summary>
  Public Shared Property OUTPUTMESSENGER As String = GetExeName()
  Public Shared Property TaskNotificationLocationX As String = "TNLOCATIONX"
  Public Shared Property TaskNotificationLocationY As String = "TNLOCATIONY"
End Class

''' <summary>
''' Exposes popup actions to the page script. It is COM-visible so that the WebBrowser can call its
''' public methods through window.external once CannedResponsePopup sets it as ObjectForScripting.
''' Each method forwards to the popup given at construction and logs any exception instead of
''' letting it reach the script.
''' </summary>
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust"), System.Runtime.InteropServices.ComVisible(True)> _
Public Class CannedResponseScriptHelper

#Region "Variables"

  Private _cPopup As CannedResponsePopup

#End Region

#Region "Constructor"

  Public Sub New(ByVal cPopup As CannedResponsePopup)
    _cPopup = cPopup
  End Sub

#End Region

#Region "Methods"

  Public Sub LoadCRDetail(ByVal key As String)

    Try
      _cPopup.LoadCannedResponseDetail(key)
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub

  Public Sub CloseForm()

    Try
      _cPopup.CloseForm()
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub

  Public Sub InsertReply(ByVal key As String)

    Try
      _cPopup.InsertReply(key)
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub

  Public Sub SearchCannedResponse(ByVal val As String)

    Try
      _cPopup.SearchCannedResponse(val)
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub

  Public Sub OpenURL(ByVal url As String)

    Try
      Dim target As System.Uri = Nothing
      If System.Uri.TryCreate(url, System.UriKind.Absolute, target) AndAlso (target.Scheme = System.Uri.UriSchemeHttp OrElse target.Scheme = System.Uri.UriSchemeHttps) Then
        Diagnostics.Process.Start(target.AbsoluteUri)
      End If
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub

#End Region

End Class

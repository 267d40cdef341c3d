Imports BELREDOR.ValvaTec.Commands

''' <summary>
''' Asks the update server (OnlineServerClientVersion) for the latest versions once a day and tells
''' the administrators of a newer server version within its notification date, as command 77
''' ("A^Text^Version") to the contact server (written from its callers: the daily timer and the
''' contact-server connect).
''' </summary>
Public Class NewVersionNotification
    Public Shared Sub CheckVersions()
        Try
            Dim company = gLS.GetCompany(gCOMPANYID)
            If company Is Nothing Then Exit Sub
            Dim res = OnlineServerClientVersion.GetVersions(company.CompanyName, company.LinkserverRegistrationID, 0, Date.MinValue,
                                                            gLS.GetUserList(gCOMPANYID).LongLength, 0, gIsExpired)
            If res Is Nothing OrElse String.IsNullOrEmpty(res.ServerVersion) Then Exit Sub
            If OnlineServerClientVersion.IsLatestVersion(New Version(res.ServerVersion), My.Application.Info.Version) AndAlso
               OnlineServerClientVersion.IsWithinNotificationDate(res.NotificationServerDate) Then
                ASActions.SendToCS(XmppPack(MESSAGE_TYPE.NOTIFICATION, CType(77, CAD),
                                            String.Format("A^A new server version {0} is available.^{0}", res.ServerVersion)))
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("CheckVersions", ex)
        End Try
    End Sub
End Class

' Holds two shared helpers of the partial CSActions class. One flattens per-company log path
' settings from gLS into a single delimited string, and the other relays an expiry notice carried
' in a message body to either admin users or all users of the current company. Both catch every
' exception and log it through AppendFile.
Imports System.Data.SqlClient
Imports System.Web.Http
Imports System.Web.UI.WebControls
Imports Microsoft.AspNet.SignalR
Imports Microsoft.Owin.FileSystems
Imports Microsoft.Owin.Hosting
Imports Microsoft.Owin.StaticFiles
Imports Newtonsoft.Json
Imports BELREDOR
Imports OM.Managers
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMLS.LSActions
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.OMUser
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports Owin

Partial Public Class CSActions

    ''' <summary>
    ''' Builds one record per "LP" setting in the form
    ''' CompanyID^Value^SP^ArchiveLogPath^ArchiveFileLogPath^ArchiveDays and joins the records with
    ''' "|". For example, company 5 with LP "C:\L", SP "C:\S" and no archive settings gives
    ''' "5^C:\L^C:\S^^^0".
    ''' </summary>
    Private Shared Function GetCompanyLogPath() As String

        Try
            Dim lgp As List(Of Settings) = gLS.GetAllCompanyLogPath()
            If lgp Is Nothing Then Return ""
            Dim strLCP As New Text.StringBuilder
            ' LP and SP entries are picked by Type, while the archive entries are picked by
            ' BigType.
            Dim lgpLS = lgp.Where(Function(f) f.Type = "LP").ToList
            Dim lgpSP = lgp.Where(Function(f) f.Type = "SP").ToList
            Dim lgpAP = lgp.Where(Function(f) f.BigType = "ArchiveLogPath").ToList
            Dim lgpAFP = lgp.Where(Function(f) f.BigType = "ArchiveFileLogPath").ToList
            Dim lgpAD = lgp.Where(Function(f) f.BigType = "ArchiveDays").ToList
            For Each item In lgpLS
                Dim LSP As String = String.Empty
                Dim SP As String = String.Empty
                Dim AP As String = String.Empty
                Dim AD As Integer = 0
                If lgpSP IsNot Nothing Then
                    ' Only the first matching setting per company is used, so any duplicates are
                    ' ignored.
                    Dim LSPLog = lgpSP.Where(Function(f) f.CompanyID = item.CompanyID).FirstOrDefault
                    If LSPLog IsNot Nothing Then LSP = LSPLog.Value
                End If
                If lgpAP IsNot Nothing AndAlso lgpAP.Count > 0 Then
                    Dim LSPLog = lgpAP.Where(Function(f) f.CompanyID = item.CompanyID).FirstOrDefault
                    If LSPLog IsNot Nothing Then SP = LSPLog.Value
                End If
                If lgpAFP IsNot Nothing AndAlso lgpAFP.Count > 0 Then
                    Dim LSPLog = lgpAFP.Where(Function(f) f.CompanyID = item.CompanyID).FirstOrDefault
                    If LSPLog IsNot Nothing Then AP = LSPLog.Value
                End If
                If lgpAD IsNot Nothing AndAlso lgpAD.Count > 0 Then
                    Dim LSPLog = lgpAD.Where(Function(f) f.CompanyID = item.CompanyID).FirstOrDefault
                    ' When ArchiveDays is not numeric, TryParse sets AD to 0.
                    If LSPLog IsNot Nothing Then Integer.TryParse(LSPLog.Value, AD)
                End If
                strLCP.Append(item.CompanyID & "^" & item.Value & "^" & LSP & "^" & SP & "^" & AP & "^" & AD & "|")
            Next
            ' Drops the trailing "|" separator; the result is empty when there are no LP rows.
            If strLCP.Length > 0 Then
                strLCP.Remove(strLCP.Length - 1, 1)
            End If
            Return strLCP.ToString
        Catch ex As Exception
            ' After logging, the function returns Nothing instead of "".
            AppendFile("SendCompanyLogPath", ex)
        End Try
    End Function

    ''' <summary>
    ''' Splits the body on "^": field 0 picks the audience ("A" sends to admins, anything else to
    ''' all users), field 1 becomes the text, and an optional field 2 goes into "nversion". A body
    ''' with fewer than two fields throws an index error, which is caught and logged.
    ''' </summary>
    Private Shared Sub SendExpireNotification(user As BELREDOR.OMUser.User, m As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim cid As Int64 = gCOMPANYID
            Dim rm As New BELREDOR.Packet.protocol.client.Message
            Dim s As String() = Split(m.Body, "^")
            rm.Type = CType(4, MessageType)
            rm.SetAttribute("dname", "Output Messenger")
            rm.SetAttribute("messageid", LSActions.GetUniqueAlphaNumericID(True, True))
            rm.SetAttribute("mt", 13)
            rm.SetAttribute("cmd", 8)
            rm.SetAttribute("mail", "A")
            rm.SetAttribute("pluginid", GetPluginID("OM.Mail"))
            rm.SetAttribute("cid", cid)
            If s.Length > 2 Then
                rm.SetAttribute("nversion", s(2))
            End If
            If s(0) = "A" Then
                rm.Body = s(1)
                ' The admin path also receives the originating user, while the all-users path gets
                ' only the company id.
                SendToAdminUsers(user, cid, rm)
            Else
                rm.Body = s(1)
                SendToAllUsers(cid, rm)
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub


End Class

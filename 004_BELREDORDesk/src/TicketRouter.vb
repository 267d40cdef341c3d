''' <summary>
''' Dispatches messages and connection-status events from the shared desk client to the open ticket
''' desks. Init subscribes the shared handlers to ModCommon.DCLIENT. OnMessageReceived works out
''' which ticket a message concerns from its type field, then passes it on only when that desk is
''' registered in CollectionHelper and marked Created. Status changes go to the active ticket's desk
''' together with a display mode. Some message types are broadcast to every desk, the
''' contact-details type updates its desk directly during lookup, and DisposeAll detaches the
''' message handler.
''' </summary>
Public Class TicketRouter

#Region "Public Methods"
    ''' <summary>
    ''' Can be called more than once, because AddHandlers detaches before it attaches, so repeated
    ''' calls still leave one subscription per event.
    ''' </summary>
    Public Shared Sub Init()
        Try

            TicketRouter.AddHandlers()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub AddHandlers()
        Try

            ' Without a client there is nothing to subscribe to, and the router stays inactive
            ' until Init runs again.
            If ModCommon.DCLIENT Is Nothing Then
                Exit Sub
            End If

            ' Detaching first keeps repeated Init calls from stacking a second MessageReceived
            ' handler, which would deliver each message twice.
            TicketRouter.RemoveHanlders()

            AddHandler ModCommon.DCLIENT.MessageReceived, AddressOf OnMessageReceived

            ' The same detach-then-attach pairing is done inline for status changes, because
            ' RemoveHanlders only handles MessageReceived.
            RemoveHandler ModCommon.DCLIENT.ServerStatusChange, AddressOf OnServerStatusChange
            AddHandler ModCommon.DCLIENT.ServerStatusChange, AddressOf OnServerStatusChange

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub RemoveHanlders()
        Try

            If ModCommon.DCLIENT Is Nothing Then
                Exit Sub
            End If

            RemoveHandler ModCommon.DCLIENT.MessageReceived, AddressOf OnMessageReceived

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A message for a desk that is not registered or not yet Created is dropped without any
    ''' notice, and exceptions are only logged.
    ''' </summary>
    Public Shared Sub OnMessageReceived(response As Object)
        Try

            Dim ticketid As String = GetTicketID(response)
            If Not CollectionHelper.CheckDeskExists(ticketid) Then
                Exit Sub
            End If

            Dim desk As TicketDetail = CollectionHelper.GetDesk(ticketid)
            If desk Is Nothing Then
                Exit Sub
            End If

            ' Messages that arrive before the desk finishes creation are discarded, not queued.
            If Not desk.Created Then Exit Sub

            desk.OnThreadMessageReceived(response)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the currently active ticket is told about connection changes, and other open desks get
    ''' nothing.
    ''' </summary>
    Public Shared Sub OnServerStatusChange(sender As DeskClient, socket As WinClientSocket, s As ConnectionState, details As String)
        Try

            Dim ticketid As String = DeskActions.GetActiveTicketID()
            If String.IsNullOrEmpty(ticketid) Then
                Exit Sub
            End If

            ' The mode maps the state for display: Connecting gives waiting, Broken gives alert,
            ' Open gives success, and any other state keeps the default waiting.
            Dim newMode As String = "waiting"
            Select Case s
                Case ConnectionState.Connecting
                    newMode = "waiting"
                Case ConnectionState.Broken
                    newMode = "alert"
                    ' Only a broken connection gets fallback text. For other states, empty details
                    ' end the call at the check below, so nothing is shown.
                    If String.IsNullOrEmpty(details) Then
                        details = "Connection Failed"
                    End If
                Case ConnectionState.Open
                    newMode = "success"
                Case Else
            End Select

            Dim desk As TicketDetail = CollectionHelper.GetDesk(ticketid)
            If desk Is Nothing Then
                Exit Sub
            End If

            If Not desk.Created Then Exit Sub

            If String.IsNullOrEmpty(details) Then
                Exit Sub
            End If

            desk.OnThreadServerStatusChange(details, newMode)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' The id source depends on the message type, which is compared upper-cased. The result is an
    ''' empty string when the type is unrecognised or when parsing throws.
    ''' </summary>
    Private Shared Function GetTicketID(response As Object) As String
        Dim ticketid As String = String.Empty
        Try

            Dim type As String = ModCommon.GetVal(response, "type").ToUpper()
            Select Case type
                Case "SNOTT"
                    ticketid = ModCommon.GetVal(response, "ticketid")
                Case "SNOTS"
                    ticketid = ModCommon.GetVal(response, "ticketid")
                Case "GTD", "GCONTLREP"
                    ' These replies carry an array, and the ticket id is the _id of its first
                    ' element.
                    Dim data = ModCommon.GetVals(response, "data")
                    If data Is Nothing Then Return ticketid
                    data = data(0)
                    ticketid = ModCommon.GetVal(data, "_id")
                Case "SAVREP"
                    ticketid = ModCommon.GetVal(ModCommon.GetVals(response, "data"), "ticket_id")
                Case "STD"
                    Dim data = ModCommon.GetVals(response, "data")
                    ' STD is read only when its payload is a JArray, and any other shape leaves
                    ' the id empty.
                    If Not data.GetType().Equals(GetType(Newtonsoft.Json.Linq.JArray)) Then Return ticketid

                    ticketid = ModCommon.GetVal(data, "ticket_id")
                Case "GREP", "RMSN", "RTN", "TN", "ASN", "CCN", "RSEN", "DVD", "BE", "TSN", "SAVMER", "CL", "CHKASSISTA"
                    ticketid = ModCommon.GetVal(response, "ticketid")
                ' The next four types carry no usable ticket id directly, so the helpers match a
                ' payload value against fields of the open desks.
                Case "GCRD"
                    ticketid = GetTicketIDForCannedResponseDetail(response)
                Case "GCONT"
                    ticketid = GetTicketIDForContactRecentTickets(response)
                Case "CONDET"
                    ticketid = GetTicketIDForContactTags(response)
                Case "GMTL"
                    ticketid = GetTicketIDFromTicketCode(response)
                Case "OL", "OT"
                    ' Broadcast types are delivered to the desks here, and the returned id stays
                    ' empty.
                    SendToAllTickets(response)

            End Select
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
        Return ticketid
    End Function

    ''' <summary>
    ''' Only contact users receive broadcasts, and each Created desk gets the same response object.
    ''' </summary>
    Private Shared Sub SendToAllTickets(response As Object)
        Dim desk As TicketDetail
        Try

            If Not ModCommon.DCLIENT.IsContactUser Then
                Exit Sub
            End If

            For Each ticketid In CollectionHelper.GetDeskKeys()
                desk = CollectionHelper.GetDesk(ticketid)

                If Not desk.Created Then Continue For

                desk.OnThreadMessageReceived(response)
            Next

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the open desks in key order and returns the first whose TicketCode equals tcode, or
    ''' Nothing if none match.
    ''' </summary>
    Private Shared Function GetTicketIDFromTicketCode(response As Object) As String
        Try

            Dim ticketCode As String = ModCommon.GetVal(response, "tcode")
            For Each ticketid As String In CollectionHelper.GetDeskKeys()
                If CollectionHelper.GetDesk(ticketid).TicketCode = ticketCode Then
                    Return ticketid
                End If
            Next
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The first desk whose CannedResponseID equals the payload's _id wins, and the result is
    ''' Nothing when no desk matches.
    ''' </summary>
    Private Shared Function GetTicketIDForCannedResponseDetail(response As Object) As String
        Try

            Dim cannedResponseID As String = ModCommon.GetVal(ModCommon.GetVals(response, "data"), "_id")
            For Each ticketid As String In CollectionHelper.GetDeskKeys()
                If CollectionHelper.GetDesk(ticketid).CannedResponseID = cannedResponseID Then
                    Return ticketid
                End If
            Next
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    Private Shared Function GetTicketIDForContactRecentTickets(response As Object) As String
        Dim ticketID As String
        Try

            ticketID = ModCommon.GetVal(response, "ticketid")
            Dim visitorID As String = ModCommon.GetVal(response, "cid")
            ' An explicit ticketid takes priority. Only when it is missing is the first desk
            ' showing the same visitor (cid) chosen.
            If String.IsNullOrEmpty(ticketID) Then

                For Each deskKey As String In CollectionHelper.GetDeskKeys()
                    If CollectionHelper.GetDesk(deskKey).VisitorID = visitorID Then
                        ticketID = deskKey
                        Exit For
                    End If
                Next

            End If

            Return ticketID

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Besides finding the id, this pushes the contact's tags, phone, country and local time
    ''' straight to the desk, so the desk has them before OnMessageReceived forwards the raw
    ''' response.
    ''' </summary>
    Private Shared Function GetTicketIDForContactTags(response As Object) As String
        Try

            Dim ticketid As String = ModCommon.GetVal(response, "ticketid")
            Dim contact As Object = ModCommon.GetVals(response, "data")
            Dim tags As New System.Collections.Generic.List(Of String)
            Dim phone As String = String.Empty
            Dim country As String = String.Empty
            Dim offset As String = String.Empty
            Dim _localTime As String = String.Empty

            If contact Is Nothing Then
                ' Even with no contact data the desk is still updated, with an empty tag list and
                ' blank fields.
                GoTo NEXT_STEP
            End If
            contact = contact(0)

            Dim label = ModCommon.GetVals(contact, "label")
            phone = ModCommon.GetVal(contact, "phone")
            country = ModCommon.GetVal(contact, "country_name")
            offset = ModCommon.GetVal(contact, "offset")

            If label IsNot Nothing Then
                For Each item In label
                    tags.Add(item.ToString())
                Next
            End If

            If Not String.IsNullOrEmpty(offset) Then
                Dim countryTime As DateTime = ConvertToCountryTime(offset)
                ' ConvertToCountryTime yields the default DateTime (year 1) when it throws, so the
                ' year test keeps a failed conversion from being displayed.
                If countryTime.Year > 1900 Then
                    _localTime = String.Format("Local Time {0}", countryTime.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
                End If
            End If

NEXT_STEP:
            Dim desk As TicketDetail = CollectionHelper.GetDesk(ticketid)
            desk.OnContactTagsReceived(tags)
            desk.DisplayContactMoreField(phone, country, _localTime)
            Return ticketid

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Offsets look like +05:30. The sign is stripped, hours and minutes are parsed, and both are
    ''' added to the current UTC time; for example, -03:15 gives UTC minus 3 h 15 min. An offset
    ''' without a leading + is treated as negative, and parts that fail to parse count as zero.
    ''' </summary>
    Private Shared Function ConvertToCountryTime(offset As String) As DateTime
        Try

            Dim hour As Int16
            Dim min As Int16
            Dim isPositive As Boolean

            If offset.StartsWith("+") Then
                isPositive = True
            End If

            If offset.StartsWith("+") OrElse offset.StartsWith("-") Then
                offset = offset.Substring(1)
            End If

            Dim splitoffset() As String = Split(offset, ":")
            Int16.TryParse(splitoffset(0), hour)
            Int16.TryParse(splitoffset(1), min)

            If Not isPositive Then
                hour = hour * -1
                min = min * -1
            End If

            Dim UTCDate As DateTime = Now().ToUniversalTime()
            UTCDate = DateAdd(DateInterval.Hour, hour, UTCDate)
            UTCDate = DateAdd(DateInterval.Minute, min, UTCDate)

            Return UTCDate

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

#End Region

#Region "Dispose"
    ''' <summary>
    ''' Detaches only the message handler, and the status-change handler stays attached to the
    ''' client.
    ''' </summary>
    Public Shared Sub DisposeAll()
        Try

            TicketRouter.RemoveHanlders()

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub

#End Region

End Class

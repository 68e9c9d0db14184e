Option Strict Off
Option Explicit On

Imports System.Net
Imports Microsoft.Rtc.Signaling

Imports UCClient

''' <summary>
''' Module-level state here is shared by the SIP event handlers, the keep-alive worker and
''' thread-pool callbacks, so those callers can run on different threads at once.
''' </summary>
Module Signalling

    ''' <summary>
    ''' Session table indexed from 1; slot 0 is never filled, and an index of 0 in
    ''' ep_SessionReceived means "no free slot found".
    ''' </summary>
    Public ocsSessions(0) As ocsSession

    ''' <summary>
    ''' TCP and TLS each get their own connection manager and endpoint; every handler below is wired
    ''' to both via Handles.
    ''' </summary>
    Private WithEvents cmTcp As RealTimeServerConnectionManager
    Private WithEvents cmTls As RealTimeServerConnectionManager
    Private WithEvents epTcp As SipPeerToPeerEndpoint
    Private WithEvents epTls As SipPeerToPeerEndpoint
    ''' <summary>
    ''' Set True by UninitializeGateway so a running keep-alive worker leaves its loop;
    ''' InitializeGateway clears it again after its own reset call.
    ''' </summary>
    Private m_Quit As Boolean = False
    ''' <summary>
    ''' Generation counter: each InitializeGateway bumps it and hands the new value to a fresh
    ''' worker, so a worker from an earlier start sees a mismatch and stops.
    ''' </summary>
    Private m_KeepAlive As Integer = 0

    ''' <summary>
    ''' Guards ocsSessions while slots are cleared in UninitializeGateway and allocated in
    ''' ep_SessionReceived.
    ''' </summary>
    Private mrSync As Object = New Object

    ''' <summary>
    ''' Tears down any earlier listeners, then starts TCP and TLS listening and a fresh keep-alive
    ''' worker; safe to call again to restart the gateway.
    ''' </summary>
    Public Sub InitializeGateway()

        ' With Resume Next in the handler, a failing step is logged and the rest still runs, so a
        ' TCP port clash does not stop the TLS listener from starting.
        On Error GoTo eh

        Dim lTcpPort As Integer
        Dim lTlsPort As Integer

        ' The certificate is fetched before the reset; its issuer and serial number select the
        ' server certificate for the TLS connection manager.
        Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate = _
           GetLocalCertificate(gConfig("CertificateId", Nothing))

100:    UninitializeGateway()

110:    m_Quit = False
115:    m_KeepAlive += 1

120:    lTcpPort = 0
125:    If Not gConfig Is Nothing Then lTcpPort = gConfig("TcpPort", 0)
130:    If lTcpPort = 0 Then lTcpPort = 5070

140:    SendText("Starting TCP gateway: " & lTcpPort)
150:    cmTcp = New RealTimeServerTcpConnectionManager()
160:    epTcp = New SipPeerToPeerEndpoint("sip:rcc@localhost", cmTcp, SipTransportType.Tcp)
180:    cmTcp.StartListening(New IPEndPoint(IPAddress.Any, lTcpPort))

190:    lTlsPort = 0
195:    If Not gConfig Is Nothing Then lTlsPort = gConfig("TlsPort", 0)
200:    If lTlsPort = 0 Then lTlsPort = 5071

210:    SendText("Starting TLS gateway: " & lTlsPort)
220:    cmTls = New RealTimeServerTlsConnectionManager(cert.Issuer, cert.GetSerialNumber())
240:    epTls = New SipPeerToPeerEndpoint("sip:rcc@localhost", cmTls, SipTransportType.Tls)
250:    cmTls.StartListening(New IPEndPoint(IPAddress.Any, lTlsPort))

260:    System.Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf KeepAlive_Worker), m_KeepAlive)

999:    Exit Sub
' Reports the error with the procedure name and continues at the statement after the one that
' failed.
eh:
1000:   DealError(Err().Description & "  @  InitializeGateway")
1010:   Resume Next
    End Sub

    ''' <summary>
    ''' Runs on a pool thread, receiving the generation number from InitializeGateway as state. It
    ''' builds one CSTA keep-alive PrivateEvent and resends it roughly every 60 seconds until quit
    ''' or a newer generation starts. Example: after a restart m_KeepAlive goes from 1 to 2, so the
    ''' old worker with state 1 exits after its next send.
    ''' </summary>
    Public Sub KeepAlive_Worker(ByVal state As Object)

        ' The packet carries no monitorCrossRefID, so RaiseConnEvent treats it as "#" and sends it
        ' to every live session.
        Dim xPacket As Object

        On Error GoTo eh

100:    xPacket = New dbPacket("PrivateEvent")
001:    xPacket.Attribute("xmlns") = "http://www.ecma-international.org/standards/ecma-323/csta/ed3"
002:    xPacket("cause") = "keepalive"

        '<?xml version="1.0" encoding="UTF-8" ?><PrivateEvent 
        ' xmlns="http://www.ecma-international.org/standards/ecma-323/csta/ed3"><cause>keepalive</cause></PrivateEvent>

007:    ListAdd("KeepAlive start", Nothing)
008:    While Not m_Quit And state = m_KeepAlive
009:        System.Threading.Thread.Sleep(60000)
010:        ListAdd("KeepAlive", Nothing)
018:        RaiseConnEvent(xPacket)
019:    End While

013:    ListAdd("KeepAlive end", Nothing)
999:    Exit Sub
eh:
1000:   DealError(Err().Description & "  @  KeepAlive_Worker")
1010:   Resume Next
    End Sub

    ''' <summary>
    ''' Terminates and clears every stored session, stops both listeners and drops the managers and
    ''' endpoints. Setting m_Quit last makes the keep-alive worker exit after its current sleep.
    ''' </summary>
    Public Sub UninitializeGateway()

        On Error GoTo eh

        ' Slot clearing happens under the lock so ep_SessionReceived cannot hand out a slot that
        ' is being emptied.
        SyncLock mrSync
100:        For ff = 1 To UBound(ocsSessions)
110:            If ocsSessions(ff) IsNot Nothing Then
120:                ocsSessions(ff).Terminate()
130:                ocsSessions(ff) = Nothing
140:            End If
150:        Next
        End SyncLock

160:    If Not cmTcp Is Nothing Then
170:        SendText("Resetting gateway")
180:        cmTcp.StopListening()
190:    End If
195:    If Not cmTls Is Nothing Then cmTls.StopListening()

200:    epTcp = Nothing
210:    epTls = Nothing
220:    cmTcp = Nothing
225:    cmTls = Nothing

230:    m_Quit = True

999:    Exit Sub
eh:
1000:   DealError(Err().Description & "  @  UninitializeGateway")
1010:   Resume Next
    End Sub

    ''' <summary>
    ''' Handles standalone SIP messages on either transport: the body goes to ProcessSipMessage, and
    ''' only a non-empty result is answered.
    ''' </summary>
    Private Sub ep_MessageReceived(ByVal sender As System.Object, ByVal e As MessageReceivedEventArgs) Handles epTcp.MessageReceived, epTls.MessageReceived

        Dim sResponse As String

        On Error GoTo eh

100:    ListAdd("ep.MessageReceived: " & e.RequestData.GetMessageBodyString(), Nothing)

        DealError("MessageReceived: " & e.RequestData.GetMessageBodyString())

        sResponse = ProcessSipMessage(e.RequestData.GetMessageBodyString(), Nothing)

200:    If Len(sResponse) > 0 Then
210:        ListAdd("MessageResponse: " & sResponse, Nothing)
            ' The reply is a 200 with a CSTA XML body; the XML declaration is prepended here, so
            ' ProcessSipMessage returns the bare element.
            e.SendResponse(200, New Net.Mime.ContentType("application/csta+xml"), "<?xml version='1.0' encoding='UTF-8' ?>" & sResponse, Nothing)
        End If
999:    Exit Sub
eh:
1000:   DealError(Err().Description & "  @  ep_MessageReceived")
1010:   Resume Next
    End Sub

    ''' <summary>
    ''' Accepts an incoming session, stores it in the first free or disconnected slot (growing the
    ''' array if none), attaches the offer/answer handler and starts participation.
    ''' </summary>
    Private Sub ep_SessionReceived(ByVal sender As System.Object, ByVal e As Microsoft.Rtc.Signaling.SessionReceivedEventArgs) Handles epTcp.SessionReceived, epTls.SessionReceived

        Dim empty_slot As Integer
        Dim session As SignalingSession

        On Error GoTo eh

        ' create session
100:    session = e.Session

110:    ListAdd("EndPoint.SessionReceived: " & e.Session.CallId & ", " & e.Session.State.ToString, Nothing)

        ' A session that is already active has been set up, so it is not added again.
        If e.Session.State = SignalingState.Active Then Exit Sub

        ' Slot search and allocation stay under one lock so two concurrent sessions cannot take
        ' the same slot. Example: UBound 2 with both slots live gives empty_slot 0, so the array
        ' is grown to index 3 and the session goes there.
        SyncLock mrSync
120:        ListAdd("EndPoint.SessionReceived:: " & e.MediaDescription.ToString(), Nothing)

130:        For ff = 1 To UBound(ocsSessions)
140:            If ocsSessions(ff) Is Nothing OrElse ocsSessions(ff).Disconnected Then
150:                empty_slot = ff
160:                Exit For
170:            End If
180:        Next

190:        If empty_slot = 0 Then
200:            empty_slot = UBound(ocsSessions) + 1
210:            ReDim Preserve ocsSessions(empty_slot)
220:        End If

230:        ocsSessions(empty_slot) = New ocsSession(e.Session)

240:        ocsSessions(empty_slot).DebugOutput("Init: " & e.Session.CallId, 0)

            ' Get the arriving SIP Message
310:        ocsSessions(empty_slot).DebugOutput("Init2: " & e.RequestData.GetMessageBodyString(), 0)
400:        e.Session.OfferAnswerNegotiation = New OfferAnswer(ocsSessions(empty_slot))

        End SyncLock

815:    e.Session.BeginParticipate(New AsyncCallback(AddressOf ParticipateCallback), e.Session)

999:    Exit Sub
eh:
1000:   DealError(Err().Description & "  @  ep_SessionReceived")
1010:   Resume Next
    End Sub

    ''' <summary>
    ''' Completion for BeginParticipate; AsyncState is the SignalingSession passed in
    ''' ep_SessionReceived, and EndParticipate finishes the call so any failure reaches the error
    ''' handler.
    ''' </summary>
    Public Sub ParticipateCallback(ByVal ar As IAsyncResult)
        Dim mySes As SignalingSession
        Dim sdResponse As SipMessageData

        On Error GoTo eh

100:    mySes = ar.AsyncState
110:    sdResponse = Nothing
120:    sdResponse = mySes.EndParticipate(ar)

999:    Exit Sub
eh:
1000:   DealError(Err().Description & "  @  ParticipateCallback")
1010:   Resume Next
    End Sub


    ''' <summary>
    ''' Logs endpoint state and, for Running, Starting and Failed, writes it to the SYSTEMPAGE row
    ''' with Id "OCS".
    ''' </summary>
    Private Sub ep_StateChanged(ByVal sender As System.Object, ByVal e As Microsoft.Rtc.Signaling.EndpointStateChangedEventArgs) _
    Handles epTcp.StateChanged, epTls.StateChanged

        Dim sState As String

        On Error GoTo eh

100:    ListAdd("EndPoint.StateChanged: " & e.State.ToString(), Nothing)
        ' Without configuration the state is only logged, not stored.
        If gConfig Is Nothing Then Exit Sub

110:    If e.State = EndpointState.Running Then
120:        sState = "RUNNING"
125:        SendText("Listening for connections")
130:    ElseIf e.State = EndpointState.Starting Then
140:        sState = "STARTING"
150:    ElseIf e.State = EndpointState.Failed Then
160:        sState = "FAILED"
170:    ElseIf e.State = EndpointState.Stopped Then
180:        Exit Sub
190:    Else
200:        Exit Sub
210:    End If

220:    scSession.dbSet("SYSTEMPAGE", _
            New dbFilter("Id", "OCS"), _
            New dbValues("State=" & sState))

999:    Exit Sub
eh:
1000:   DealError(Err().Description & "  @  ep_StateChanged")
1010:   Resume Next
    End Sub


    ''' <summary>
    ''' Sends a CSTA event to the sessions that monitor its device. A missing monitorCrossRefID
    ''' reads as "#" and means all sessions. Otherwise the id is matched with commas on both sides
    ''' against the session's Devices list, so "202" matches ",201,202," but "20" does not.
    ''' </summary>
    Public Sub RaiseConnEvent(ByVal xPacket As dbPacket)

        Dim blFound As Boolean
        Dim lDevice As String
        Dim sError As String

        On Error GoTo eh

100:    blFound = False
110:    lDevice = xPacket("monitorCrossRefID", "#")

120:    For ff = 1 To UBound(ocsSessions)
140:        If ocsSessions(ff) Is Nothing Then Continue For
150:        If lDevice = "#" OrElse InStr(ocsSessions(ff).Devices, "," & lDevice & ",") > 0 Then
170:            ocsSessions(ff).SendInfoMessage(xPacket.OuterXml)
180:            blFound = True
190:        End If
200:    Next

210:    If Not blFound And lDevice <> "#" Then
220:        If UCase(xPacket.Name) <> "FORWARDINGEVENT" Then
230:            ListAdd("Not fired: " & xPacket.OuterXml, Nothing)
240:        End If
250:    End If

999:    Exit Sub
' Errors here go to both the on-screen list and DealError before continuing.
eh:
1000:   sError = Err().Description
1005:   ListAdd(sError & "  @  RaiseConnEvent", Nothing)
1008:   DealError(sError & "  @  RaiseConnEvent")
1010:   Resume Next
    End Sub

    ''' <summary>
    ''' Returns at once; the event is raised about one second later on a pool thread via
    ''' RaiseAsyncEvent2.
    ''' </summary>
    Public Sub RaiseAsyncEvent(ByVal xPacket As dbPacket)
        On Error GoTo eh
        System.Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf RaiseAsyncEvent2), xPacket)
999:    Exit Sub
eh:
        DealError(Err().Description & "  @  RaiseAsyncEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' The one-second sleep delays delivery relative to the caller's current work before the packet
    ''' is dispatched.
    ''' </summary>
    Public Sub RaiseAsyncEvent2(ByVal state As Object)
        On Error GoTo eh
100:    System.Threading.Thread.Sleep(1000)
110:    RaiseConnEvent(CType(state, dbPacket))

999:    Exit Sub
eh:
1000:   DealError(Err().Description & "  @  RaiseAsyncEvent2")
1010:   Resume Next
    End Sub

    ''' <summary>
    ''' The connection-manager handlers from here on only log the event; none change gateway state.
    ''' </summary>
    Private Sub cmTcp_ConnectionPoolAdded(ByVal sender As Object, ByVal e As Microsoft.Rtc.Signaling.CollectionChangedEventArgs(Of Microsoft.Rtc.Signaling.ConnectionPool)) Handles cmTcp.ConnectionPoolAdded, cmTls.ConnectionPoolAdded
        On Error GoTo eh
        ListAdd("cm_ConnectionPoolAdded", Nothing)
        Exit Sub
eh:
        DealError(Err().Description & "  @  cm_ConnectionPoolAdded")
        Resume Next
    End Sub

    Private Sub cmTcp_ConnectionPoolRemoved(ByVal sender As Object, ByVal e As Microsoft.Rtc.Signaling.CollectionChangedEventArgs(Of Microsoft.Rtc.Signaling.ConnectionPool)) Handles cmTcp.ConnectionPoolRemoved, cmTls.ConnectionPoolRemoved
        On Error GoTo eh
        ListAdd("cm_ConnectionPoolRemoved", Nothing)
        Exit Sub
eh:
        DealError(Err().Description & "  @  cm_ConnectionPoolRemoved")
        Resume Next
    End Sub

    Private Sub cmTcp_IncomingConnectionAdded(ByVal sender As Object, ByVal e As Microsoft.Rtc.Signaling.IncomingConnectionAddedEventArgs) Handles cmTcp.IncomingConnectionAdded, cmTls.IncomingConnectionAdded
        On Error GoTo eh
        ListAdd("cm_IncomingConnectionAdded", Nothing)
        Exit Sub
eh:
        DealError(Err().Description & "  @  cm_IncomingConnectionAdded")
        Resume Next
    End Sub

    Private Sub cmTcp_IncomingConnectionRemoved(ByVal sender As Object, ByVal e As Microsoft.Rtc.Signaling.IncomingConnectionRemovedEventArgs) Handles cmTcp.IncomingConnectionRemoved, cmTls.IncomingConnectionRemoved
        On Error GoTo eh
        ListAdd("cm_IncomingConnectionRemoved", Nothing)
        Exit Sub
eh:
        DealError(Err().Description & "  @  cm_IncomingConnectionRemoved")
        Resume Next
    End Sub

    Private Sub cmTcp_IncomingTlsNegotiationFailed(ByVal sender As Object, ByVal e As System.IO.ErrorEventArgs) Handles cmTcp.IncomingTlsNegotiationFailed, cmTls.IncomingTlsNegotiationFailed
        On Error GoTo eh
        ListAdd("cm_IncomingTlsNegotiationFailed", Nothing)
        Exit Sub
eh:
        DealError(Err().Description & "  @  cm_IncomingTlsNegotiationFailed")
        Resume Next
    End Sub

    Private Sub cmTcp_ListeningAborted(ByVal sender As Object, ByVal e As System.IO.ErrorEventArgs) Handles cmTcp.ListeningAborted, cmTls.ListeningAborted
        On Error GoTo eh
        ListAdd("cm_ListeningAborted", Nothing)
        Exit Sub
eh:
        DealError(Err().Description & "  @  cm_ListeningAborted")
        Resume Next
    End Sub

    ''' <summary>
    ''' Address changes are received but ignored.
    ''' </summary>
    Private Sub cmTcp_ListeningAddressesChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmTcp.ListeningAddressesChanged, cmTls.ListeningAddressesChanged
        On Error GoTo eh
        Exit Sub
eh:
        DealError(Err().Description & "  @  cm_ListeningAddressesChanged")
        Resume Next
    End Sub

    ''' <summary>
    ''' Offer/answer handler bound to one stored session. It supplies an empty CSTA offer and
    ''' decides in GetAnswer whether the peer's device is accepted.
    ''' </summary>
    Public Class OfferAnswer
        Implements IOfferAnswer

        Private ocsSess As ocsSession

        Public Sub New(ByVal _ocsSess As ocsSession)
            ocsSess = _ocsSess
        End Sub

        ''' <summary>
        ''' Offer body is empty; only the content type application/csta+xml is advertised.
        ''' </summary>
        Public Function GetOffer(ByVal sender As Object) As ContentDescription Implements IOfferAnswer.GetOffer
            Return New ContentDescription(New Net.Mime.ContentType("application/csta+xml"), "")
        End Function

        ''' <summary>
        ''' Offers in responses and re-invites, and the peer's answer, are accepted without any
        ''' action.
        ''' </summary>
        Public Sub HandleOfferInInviteResponse(ByVal sender As Object, ByVal e As OfferInInviteResponseEventArgs) Implements IOfferAnswer.HandleOfferInInviteResponse
        End Sub

        Public Sub HandleOfferInReInvite(ByVal sender As Object, ByVal e As OfferInReInviteEventArgs) Implements IOfferAnswer.HandleOfferInReInvite
        End Sub

        Public Sub SetAnswer(ByVal sender As Object, ByVal answer As ContentDescription) Implements IOfferAnswer.SetAnswer
        End Sub

        ''' <summary>
        ''' Reads the offer body as ASCII XML, takes the telephone number from
        ''' Extensions\privateData\private and looks it up as a DEVICE ShortName. The call is
        ''' accepted only when a device with a non-empty Id exists and the gateway is licensed. The
        ''' answer is a RequestSystemStatusResponse whose systemStatus is "normal" when accepted and
        ''' "disabled" otherwise.
        ''' </summary>
        Public Function GetAnswer(ByVal sender As Object, ByVal offer As ContentDescription) As ContentDescription Implements IOfferAnswer.GetAnswer
            Dim xPacket As dbPacket
            Dim lPort As String
            Dim rs As dbResult
            Dim lAns As String
            Dim blAccept As Boolean

            On Error GoTo eh

100:        xPacket = UCDatabase.StringToPacket(System.Text.Encoding.ASCII.GetString(offer.GetBody))
110:        lPort = GetTel(xPacket("Extensions\privateData\private", Nothing))
130:        rs = scSession.dbGet("DEVICE", New dbFilter("ShortName", lPort))

150:        ListAdd(xPacket.DebugOutput(""), Nothing)
155:        blAccept = False
158:        blAccept = (Len(rs.FirstEntity.Id) > 0 And gLicensed)
160:        If blAccept Then
170:            SendText("Accepted: " & lPort)
                ' Accepted: the peer is told the system status is normal.
                lAns = "<?xml version='1.0' encoding='UTF-8' ?>" & _
                "<RequestSystemStatusResponse xmlns='http://www.ecma-international.org/standards/ecma-323/csta/ed3'>" & _
                    "<systemStatus>normal</systemStatus>" & _
                "</RequestSystemStatusResponse>"

            Else
190:            SendText("Rejected: " & lPort)
                ' Rejected, whether unknown device or no licence: the same response reports status
                ' disabled.
                lAns = "<?xml version='1.0' encoding='UTF-8' ?>" & _
                "<RequestSystemStatusResponse xmlns='http://www.ecma-international.org/standards/ecma-323/csta/ed3'>" & _
                    "<systemStatus>disabled</systemStatus>" & _
                "</RequestSystemStatusResponse>"

            End If


230:        ocsSess.DebugOutput("Answ: " & lAns, 0)
240:        Return New ContentDescription(New Net.Mime.ContentType("application/csta+xml"), lAns)

999:        Exit Function
' Errors are logged, and execution continues at the statement after the failing one.
eh:
1000:       DealError(Err().Description & "  @  GetAnswer")
1010:       Resume Next
        End Function

    End Class

End Module

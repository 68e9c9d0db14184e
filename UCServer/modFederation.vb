Option Strict Off
Option Explicit On

Imports System.Threading

''' <summary>
''' Holds the federation sessions and the single background worker that keeps them alive.
''' ReloadFederations reads the stored configuration into the Federations array and queues
''' FederationWorker the first time either mode turns on. The worker reconnects and pings sessions,
''' and passes queued peer ids to the session whose Domain matches. The worker loop ends, and closes
''' connections, once both gOnlineActive and gFederationActive are false.
''' </summary>
Friend Module modFederation

    ''' <summary>
    ''' Set only by ReloadFederations from the ONLINE system page's Active value, and read by the
    ''' worker loop as one of its two run conditions.
    ''' </summary>
    Public gOnlineActive As Boolean = False
    ''' <summary>
    ''' Set only by ReloadFederations from the FEDERATION system page's Active value; the worker
    ''' keeps running while this or gOnlineActive is true.
    ''' </summary>
    Public gFederationActive As Boolean = False
    ''' <summary>
    ''' Created in Connected_Async when the HQ gateway connects, and closed through OnClose when
    ''' that gateway's connection is lost.
    ''' </summary>
    Public HqSession As ServerTcpSession = Nothing
    ''' <summary>
    ''' Slot 0 is reserved for the online HQ gateway and slots 1 and up hold configured federations;
    ''' Nothing slots, or slots whose socket is Nothing, are reused before the array grows.
    ''' </summary>
    Public Federations(0) As Federation
    ' Federations is locked through this object, as ReDim Preserve replaces the array itself.
    Private FederationsLock As New Object
    ''' <summary>
    ''' Prevents ReloadFederations from queuing a second worker; it is cleared once the worker loop
    ''' ends, so a later reload can start a new one.
    ''' </summary>
    Private bThreadActive As Boolean = False
    ''' <summary>
    ''' Time of the last connection sweep; the worker sweeps again once more than 15 seconds have
    ''' passed.
    ''' </summary>
    Private LastCheck As Date = Now

    ''' <summary>
    ''' Signalled while qPeerAction holds ids; the worker waits on it, and it is reset when the
    ''' queue empties.
    ''' </summary>
    Private mrPeerAction As New ManualResetEvent(False)
    ''' <summary>
    ''' Peer ids waiting to be federated, filled by MonitorPeer and drained one per worker pass;
    ''' guarded by locking the queue itself.
    ''' </summary>
    Private qPeerAction As New System.Collections.Generic.Queue(Of String)

    ''' <summary>
    ''' Loaded on each reload; later used for status writes and for the Domain sent in the Validate2
    ''' create request.
    ''' </summary>
    Private entFederation As dbEntity = Nothing
    ''' <summary>
    ''' Loaded on each reload; its Id is the target of the CONNECTED, DISCONNECTED and OFFLINE state
    ''' writes for the HQ link.
    ''' </summary>
    Private entOnline As dbEntity = Nothing
    ''' <summary>
    ''' Default only; each reload replaces it with the Machine\OnlineServer setting when that
    ''' setting exists.
    ''' </summary>
    Private gOnlineServer As String = "online.server.example"
    Private gOnlinePort As String = "443"

    ''' <summary>
    ''' Each stored FD entry is matched by Id against the existing slots: it is kept, updated in
    ''' place, or used to fill a new slot. Slots with no matching entry are closed. Slot 0 is
    ''' created or dropped according to gOnlineActive, and state changes are written to the system
    ''' pages. New sessions get no socket here; the worker connects them on its next sweep.
    ''' </summary>
    Public Sub ReloadFederations()

        ' ********************************************************************************************
        ' Description: This routine will reload the network connections
        '
        ' Parameters: none
        '
        ' Returns: nothing
        ' ********************************************************************************************

        Static bReloading As Boolean
        Dim entPacket As dbPacket
        Dim nBase As Integer
        Dim nFree As Integer
        Dim bFederationWasActive As Boolean
        Dim bOnlineWasActive As Boolean

        On Error GoTo ErrorHandler

        ' A Static flag inside a module routine is shared by all callers, so a call made while a
        ' reload is running returns at once and changes nothing.
        If bReloading Then Exit Sub
        bReloading = True

        ' Get all the federators and host
        With gDefGeneral
            ' Every ExtraData entity of type FD is a candidate federation; entries matched to
            ' existing slots are removed from conns below, so whatever remains is new.
            Dim Response As Response = .ProcessGet(New QueueMessage("<Packet><Entity>ExtraData</Entity><Filter><EntityType>FD</EntityType></Filter></Packet>"))
            Dim conns As dbPacket = Response.Packet("Entities", False)

            ' Switch to the federation page
            entFederation = QuickEntity("SYSTEMPAGE", "FEDERATION")

            ' Switch to the online page
            entOnline = QuickEntity("SYSTEMPAGE", "ONLINE")
            ' The current value is passed as the fallback, so a missing setting keeps the previous
            ' server and port.
            gOnlineServer = GetSetting("Machine\OnlineServer", gOnlineServer)
            gOnlinePort = GetSetting("Machine\OnlinePort", gOnlinePort)

            ' Get status
            bFederationWasActive = gFederationActive
            bOnlineWasActive = gOnlineActive

            ' A page that is missing or has an empty Id counts as inactive.
            If entFederation IsNot Nothing AndAlso Len(entFederation.Id) > 0 Then
                gFederationActive = IsTrue(entFederation("Active", Nothing))
            Else
                gFederationActive = False
            End If
            If entOnline IsNot Nothing AndAlso Len(entOnline.Id) > 0 Then
                gOnlineActive = IsTrue(entOnline("Active", Nothing))
            Else
                gOnlineActive = False
            End If

            ' Add the server
            SyncLock FederationsLock
                ' Get the hq
                If gOnlineActive Then
                    ' The gateway is built only when slot 0 is empty; while online stays active,
                    ' later reloads leave an existing gateway and its server unchanged.
                    If Federations(0) Is Nothing Then
                        ' Open the dbl connection
                        Federations(0) = New Federation
                        ' Marks this session so OnReceive hands every packet to ProcessHQ and
                        ' Connected_Async creates HqSession.
                        Federations(0).HqGateway = True

                        ' Fill in the federation configuration
                        Federations(0).Packet = New dbPacket
                        Federations(0).Packet("Server") = gOnlineServer & ":" & gOnlinePort
                        ' FederatePeer only searches slots 1 and up, so this Domain is never
                        ' compared with a peer's domain.
                        Federations(0).Domain = "*"

                        ' Connect
                        Federations(0).Connect(gOnlineServer & ":" & gOnlinePort)
                    End If
                Else
                    If Federations(0) IsNot Nothing Then
                        ' Turning online off closes the gateway socket and empties slot 0, so the
                        ' next activation builds a fresh gateway.
                        Federations(0).m_Socket.Close()
                        Federations(0) = Nothing
                    End If
                End If

                ' Add the rest
                For nBase = 1 To UBound(Federations)
                    ' A slot with no object, or with no socket yet, is treated as free. Only the
                    ' first such index is kept, and it receives the first new entry below.
                    If Federations(nBase) Is Nothing OrElse Federations(nBase).m_Socket Is Nothing Then
                        ' Save the new index
                        If nFree = 0 Then nFree = nBase
                    Else
                        ' Is it deleted?
                        entPacket = conns("!" & Federations(nBase).Id, False)
                        If entPacket Is Nothing OrElse Not entPacket.Valid Then
                            Federations(nBase).m_Socket.Close()
                            Federations(nBase) = Nothing
                        Else
                            ' Has it changed?
                            If Federations(nBase).Packet.OuterXml <> entPacket.OuterXml Then
                                ' Yes - did the server change?
                                If Federations(nBase).Packet("Server") <> entPacket("Server") AndAlso Federations(nBase).m_Socket IsNot Nothing Then
                                    Federations(nBase).m_Socket.Close()
                                End If

                                Federations(nBase).Packet = entPacket
                                ' Domain is upper-cased in both the packet and the field, because
                                ' FederatePeer compares it with an upper-cased peer domain.
                                Federations(nBase).Packet("Domain") = UCase(Federations(nBase).Packet("Domain"))
                                Federations(nBase).Domain = UCase(Federations(nBase).Packet("Domain"))
                                Federations(nBase).Changed = True
                            End If

                            ' Remove it
                            conns.Remove(entPacket)
                        End If
                    End If
                Next

                ' Create whatever is left over
                For Each entPacket In conns.SubPackets
                    ' Only DIRECT mode entries get a session here; other modes are skipped and
                    ' never occupy a slot.
                    If UCase(entPacket("Mode")) <> "DIRECT" Then Continue For
                    ' When no free slot was found, the array grows by one; for example, UBound 3
                    ' gives nFree = 4 and indices 0 to 4.
                    If nFree = 0 Then
                        ' Get the next free spot
                        nFree = UBound(Federations) + 1
                        ' ReDim Preserve replaces the array object, which is why all access goes
                        ' through FederationsLock and not the array.
                        ReDim Preserve Federations(nFree)
                    End If

                    Federations(nFree) = New Federation
                    ' The new session has no socket, so the worker's next sweep takes the start
                    ' branch and connects it to Packet("Server").
                    Federations(nFree).Id = entPacket.Id
                    Federations(nFree).Packet = entPacket
                    Federations(nFree).Domain = UCase(Federations(nFree).Packet("Domain"))
                    Federations(nFree).Changed = True

                    ' The free-slot search is not repeated, so every later new entry is appended
                    ' at a fresh index.
                    nFree = 0
                Next
            End SyncLock
        End With

        ' Update the status
        If bFederationWasActive <> gFederationActive Then
            If gFederationActive Then
                QuickSet("SYSTEMPAGE", entFederation.Id, New dbValues("State=READY"))
            ElseIf entFederation IsNot Nothing Then
                QuickSet("SYSTEMPAGE", entFederation.Id, New dbValues("State=OFFLINE"))
            End If
        End If
        If bOnlineWasActive <> gOnlineActive Then
            If gOnlineActive Then
                QuickSet("SYSTEMPAGE", entOnline.Id, New dbValues("State=CONNECTING"))
            ElseIf entOnline IsNot Nothing Then
                QuickSet("SYSTEMPAGE", entOnline.Id, New dbValues("State=OFFLINE"))
            End If
        End If

        ' Start the timers
        If gFederationActive Or gOnlineActive Then
            If Not bThreadActive Then
                bThreadActive = True
                ThreadPool.QueueUserWorkItem(AddressOf FederationWorker, Nothing)
            End If
        End If

        ' Clearing the flag lets the next call reload again.
        bReloading = False
        Exit Sub

ErrorHandler:
        ' Resume Next logs the error and continues with the following statement, so a failed step
        ' does not abort the reload.
        DealError(Err.Description & "  @  ReloadFederations")
        Resume Next
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. Each pass may sweep the sessions, then waits up to ten seconds
    ''' for a queued peer id, which also paces the loop. When idle, sweeps happen about every 20
    ''' seconds: after a sweep at t, the waits end at t+10 (not over 15) and t+20 (over 15). On exit
    ''' it closes the sockets in slots 1 and up and marks all peers and both pages OFFLINE.
    ''' </summary>
    Public Sub FederationWorker(state As Object)

        ' ********************************************************************************************
        ' Description: This routine ensures the enterprises are online and working
        '
        ' Parameters: state - thread state object
        '
        ' Returns: nothing
        ' ********************************************************************************************

        Dim bStart As Boolean
        Dim cnt As Integer
        Dim sId As String
        Dim entPeer As dbEntity

        On Error GoTo ErrorHandler

        ' The five-second delay comes before the first sweep, so sessions created by the reload
        ' are connected only after it.
        Thread.Sleep(5 * 1000)

        LastCheck = Now
        ' Once a reload clears both flags, the loop ends after the current wait of up to ten
        ' seconds.
        While gOnlineActive Or gFederationActive

            ' If more than 15 seconds has passed since the last check, try the connections
            If DateDiff(DateInterval.Second, LastCheck, Now) > 15 Then
                SyncLock FederationsLock
                    For cnt = 0 To UBound(Federations)
                        If Federations(cnt) Is Nothing Then Continue For

                        ' Is this a socket or chance for the real thing?
                        bStart = False
                        ' A session is restarted when it has no socket, when its socket is no
                        ' longer connected, or when its KeepAlive has run down to zero.
                        If Federations(cnt).m_Socket Is Nothing Then
                            ' Start it
                            bStart = True
                        ElseIf Not Federations(cnt).m_Socket.Connected Then
                            ' Close it and start it
                            Federations(cnt).m_Socket.Close()
                            bStart = True
                            Federations(cnt).m_Socket = Nothing
                        ElseIf Federations(cnt).KeepAlive <= 0 Then
                            Federations(cnt).m_Socket.Close()
                            bStart = True
                            Federations(cnt).m_Socket = Nothing
                        End If
                        If bStart Then
                            ' Is there something different?
                            Select Case UCase(Federations(cnt).Packet("Mode"))
                                ' Sessions in these modes are never dialled from here; their
                                ' socket stays Nothing and they pass through this branch on each
                                ' sweep.
                                Case "BLOCK", "ANONYMOUS", "SUSPICIOUS", "REQUEST"
                                    ' Nothing - block/anonymous/suspicious/request inbound requests are handled by the host

                                Case Else
                                    ' Start it
                                    Federations(cnt).Connect(Federations(cnt).Packet("Server"))
                                    ' Changed is cleared once a reconnect has been started for the
                                    ' current settings.
                                    Federations(cnt).Changed = False
                            End Select
                            ' A session just started is not counted down or pinged in the same
                            ' sweep.
                            Continue For
                        End If

                        ' Ping the enterprise
                        Federations(cnt).KeepAlive -= 1
                        If Federations(cnt).KeepAlive < 5 Then
                            ' Sort out direct connections that cannot reconnect
                            If cnt >= 1 And UCase(Federations(cnt).Packet("Mode")) = "DIRECT" And Not Federations(cnt).Ready Then
                                Federations(cnt).m_Socket.Close()
                                Federations(cnt).m_Socket = Nothing
                            Else
                                ' The reply carries this RequestId, which matches no case in
                                ' ProcessResponse. Its only effect is the KeepAlive refresh in
                                ' OnReceive when Ready.
                                Federations(cnt).Send("<Packet><Command>Ping</Command><RequestId>AREYOUTHERE</RequestId></Packet>")
                            End If
                        End If
                    Next
                End SyncLock

                ' Taken after the sweep, so the 15-second interval counts from the end of the
                ' sweep.
                LastCheck = Now
            End If


            ' See if there is anything for the peers watch
            If mrPeerAction.WaitOne(10 * 1000, False) Then
                SyncLock qPeerAction
                    ' Get the next one
                    sId = qPeerAction.Dequeue
                    If qPeerAction.Count = 0 Then mrPeerAction.Reset()
                End SyncLock

                ' Get the entity
                entPeer = gDefPeer.GetEntity(sId)

                ' See if it is safe to connect
                If entPeer IsNot Nothing AndAlso (entPeer("State", "OFFLINE") = "OFFLINE" Or entPeer("State", Nothing) = "UNKNOWN") Then
                    FederatePeer(sId, entPeer)
                End If
            End If
        End While

        ' Close everything down - close all network connections and shut down
        bThreadActive = False
        ' Starts at 1, so the HQ gateway socket in slot 0 is not closed here.
        For cnt = 1 To UBound(Federations)
            If Federations(cnt) Is Nothing Then Continue For
            If Federations(cnt).m_Socket Is Nothing Then Continue For

            Federations(cnt).m_Socket.Close()
        Next

        ' Reset the system
        QuickCommand("Set", "<Entity>Peer</Entity><Filter><All/></Filter><Values><State>OFFLINE</State></Values>", Nothing)
        If entFederation IsNot Nothing Then QuickSet("SYSTEMPAGE", entFederation.Id, New dbValues("State=OFFLINE"))
        If entOnline IsNot Nothing Then QuickSet("SYSTEMPAGE", entOnline.Id, New dbValues("State=OFFLINE"))
        Exit Sub

ErrorHandler:
        ' Errors are logged and the loop continues with the next statement.
        DealError(Err.Description & "  @  FederationWorker")
        Resume Next
    End Sub

    ''' <summary>
    ''' Only queues the id. The work happens in FederationWorker, so ids queued while no worker runs
    ''' wait until one starts.
    ''' </summary>
    Public Sub MonitorPeer(ByVal sId As String)

        ' ********************************************************************************************
        ' Description: This routine will start monitoring a peer
        '
        ' Parameters: sId - id of the peer
        '
        ' Returns: nothing
        ' ********************************************************************************************

        On Error GoTo ErrorHandler

        ' Add it to the queue
        SyncLock qPeerAction
            qPeerAction.Enqueue(sId)
            ' Set inside the same lock as the enqueue, so the worker cannot reset the event
            ' between these two steps.
            mrPeerAction.Set()
        End SyncLock

        Exit Sub

ErrorHandler:
        DealError(Err.Description & "  @  Federation.MonitorPeer")
        Resume Next

    End Sub

    ''' <summary>
    ''' Splits the peer's ShortName into a name and an upper-cased domain, and marks the peer
    ''' OFFLINE. It then asks the first session in slots 1 and up whose Domain matches to monitor
    ''' it. With no matching session nothing is sent and the peer stays OFFLINE.
    ''' </summary>
    Private Sub FederatePeer(ByVal sId As String, ByVal Entity As dbEntity)

        ' ********************************************************************************************
        ' Description: This routine will ensure the peer is federated
        '
        ' Parameters: sId - id of the peer
        '             Entity - peer entity
        '
        ' Returns: nothing
        ' ********************************************************************************************

        Dim nBase As Integer
        Dim sDomain As String
        Dim sShortName As String

        On Error GoTo ErrorHandler

        ' Get the federation domain
        sShortName = Entity("ShortName")
        ' The Domain value is read with the text after the first @ of ShortName as fallback. For
        ' "abc@xyz", InStr("abc@xyz@", "@") is 4, so Mid from 5 gives "xyz" and the domain is
        ' "XYZ". Without an @, the appended @ makes InStr point past the end and the fallback is
        ' empty.
        sDomain = UCase(Entity("Domain", Mid$(sShortName, InStr(sShortName & "@", "@") + 1)))
        ' The appended @ means a name without one is kept whole: "abc" gives InStr 4 and Left 3
        ' returns "abc".
        sShortName = Left$(sShortName, InStr(sShortName & "@", "@") - 1)

        ' Set the peer to be offline and ready() to reconnect
        QuickSet("PEER", sId, New dbValues("State=OFFLINE"))

        ' Connect from the right dbl session
        For nBase = 1 To UBound(Federations)
            If Federations(nBase) Is Nothing Then Continue For
            If Federations(nBase).Packet Is Nothing Then Continue For
            If Federations(nBase).Domain = sDomain Then
                Federations(nBase).MonitorPeer(sId, sShortName)
                Exit Sub
            End If
        Next
        Exit Sub

ErrorHandler:
        DealError(Err.Description & "  @  Federation.FederatePeer")
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds one XML element as text. Appending "" to sValue turns Nothing into an empty string,
    ''' so Nothing counts as blank and yields "" unless bForce is True.
    ''' </summary>
    Public Function xParam(ByVal sNode As String, ByVal sValue As Object, Optional ByVal bForce As Boolean = False) As String

        ' ********************************************************************************************
        ' Description: Add a node to a response packet
        '
        ' Parameters: sNode - name of the node to add
        '             sValue - value of the node
        '             bForce - True to always add even when blank
        '
        ' Returns: xml for new node
        ' ********************************************************************************************

        Dim xmlElement As System.Xml.XmlElement

        On Error GoTo ErrorHandler

        If Len(sValue & "") = 0 And bForce = False Then
            xParam = ""
        Else
            xmlElement = CreateElement(sNode)
            ' Setting InnerText makes markup characters such as < and & come out escaped in
            ' OuterXml.
            xmlElement.InnerText = sValue
            xParam = xmlElement.OuterXml
        End If
        Exit Function

ErrorHandler:
        DealError(Err.Description & "  @  Federation.xParam")
        Resume Next
    End Function


    Partial Public Class Federation
        Inherits TcpSession

        ''' <summary>
        ''' Filled from the GetSessionId response and used only to build the LoginService password
        ''' hash.
        ''' </summary>
        Private m_SessionId As String = ""

        ''' <summary>
        ''' Matches the configuration entry's Id; also used as the FEDERATION record key for status
        ''' writes and as EnterpriseId on imported records.
        ''' </summary>
        Public Id As String = ""
        Public Packet As dbPacket = Nothing
        Public Changed As Boolean = False
        ''' <summary>
        ''' Set only by the MESSAGES response at the end of the handshake; cleared by Connect.
        ''' </summary>
        Public Ready As Boolean = False
        ''' <summary>
        ''' Counted down once per worker sweep; pings start below 5 and the session restarts when it
        ''' reaches 0.
        ''' </summary>
        Public KeepAlive As Integer = 5
        Public HqGateway As Boolean = False
        ''' <summary>
        ''' Stored upper-case so FederatePeer can compare it directly with the upper-cased peer
        ''' domain.
        ''' </summary>
        Public Domain As String

        ''' <summary>
        ''' The text after the first colon becomes the port. For example, "host:443" connects to
        ''' "host" on 443, and a string without a colon uses port 21050. Val returns 0 for a
        ''' non-numeric port. The connect is asynchronous and finishes in Connected_Async.
        ''' </summary>
        Public Sub Connect(ByVal sServer As String)

            ' ********************************************************************************************
            ' Description: Connect the dbl to the host
            '
            ' Parameters: sServer - server to connect to
            '
            ' Returns: nothing
            ' ********************************************************************************************
            Dim tclEnterprise As System.Net.Sockets.TcpClient
            Dim lPort As Integer

            On Error GoTo ErrorHandler

            tclEnterprise = New System.Net.Sockets.TcpClient

            lPort = 21050
            If InStr(sServer, ":") > 0 Then
                lPort = Val(Mid(sServer, InStr(sServer, ":") + 1))
                sServer = Left$(sServer, InStr(sServer, ":") - 1)
            End If

            ' Clean up the listening socket
            m_Type = ClientSessionType.Packet
            ' The socket is stored before the connect completes; if it is still not connected at
            ' the next sweep, the worker closes it and dials again.
            m_Socket = tclEnterprise.Client
            ' Cleared so KeepAlive is not refreshed until the new handshake reaches the MESSAGES
            ' step.
            Ready = False

            ' Connect
            QuickSet("FEDERATION", Id, New dbValues("Information=Starting"))
            ' The TcpClient is passed as the async state and Connected_Async is the completion
            ' callback.
            tclEnterprise.BeginConnect(sServer, lPort, AddressOf Connected_Async, tclEnterprise)
            Exit Sub

ErrorHandler:
            DealError(Err.Description & "  @  Federation.Connect")
            Resume Next
        End Sub

        ''' <summary>
        ''' Runs on the connect callback. If the connect failed it exits without doing anything, and
        ''' the worker replaces the socket on a later sweep. Otherwise it starts receiving, primes
        ''' KeepAlive and opens the handshake.
        ''' </summary>
        Public Sub Connected_Async(ByVal state As Object)

            ' ********************************************************************************************
            ' Description: This function completes the async connection
            '
            ' Parameters: state - from the async process - the mtSetup tcl object
            '
            ' Returns: nothing
            ' ********************************************************************************************

            On Error GoTo ErrorHandler

            ' Complete the process and start listening
            If Not m_Socket.Connected Then Exit Sub
            ' Reads up to 8192 bytes at a time into m_ByteBlock, with DoReceive as the completion
            ' callback.
            m_Socket.BeginReceive(m_ByteBlock, 0, 8192, System.Net.Sockets.SocketFlags.None, AddressOf DoReceive, m_Socket)

            ' Always push a ping to the enterprise!
            KeepAlive = 8

            ' Any special connections?
            If HqGateway Then
                ' Create a server session object for the hq
                HqSession = New ServerTcpSession(Federations(0).m_Socket, False)
                HqSession.m_Session("Application") = "Online services"
                QuickSet("SYSTEMPAGE", entOnline.Id, New dbValues("State=CONNECTED"))
            Else
                QuickSet("FEDERATION", Id, New dbValues("Information=Connected"))
            End If

            ' Initialize the session
            Send("<Packet><Command>GetId</Command><Entity>Session</Entity><RequestId>GetSessionId</RequestId></Packet>")

            Exit Sub

ErrorHandler:
            DealError(Err.Description & "  @  Federation.Connected_Async")
            Resume Next
        End Sub

        ''' <summary>
        ''' HQ gateway packets all go to ProcessHQ. Other packets are responses when they carry a
        ''' RequestId, and monitor events otherwise.
        ''' </summary>
        Friend Overrides Sub OnReceive(ByVal Packet As dbPacket)

            ' ********************************************************************************************
            ' Description: Process the response to the connect command
            '
            ' Parameters: Packet - the response/event etc...
            '
            ' Returns: nothing
            ' ********************************************************************************************

            Dim sRequestId As String

            On Error GoTo ErrorHandler

            ' Give the federation a chance
            If Ready Then KeepAlive = 10

            ' Is it a special gateway?
            If HqGateway Then
                ProcessHQ(Packet)
                Exit Sub
            End If

            ' Is this a request or a response?
            sRequestId = Packet("RequestId", "")
            If Len(sRequestId) > 0 Then
                ProcessResponse(sRequestId, Packet)
            Else
                ProcessEvent(Packet)
            End If

            Exit Sub

ErrorHandler:
            DealError(Err.Description & "  @  Federation.OnReceive")
            Resume Next
        End Sub

        ''' <summary>
        ''' Each response sends the request for the next step, or writes a Failed or Pending note to
        ''' the FEDERATION record and stops. Case matching is upper-case, so RequestIds match
        ''' regardless of case.
        ''' </summary>
        Public Sub ProcessResponse(sResponseId As String, ByVal Packet As dbPacket)

            ' ********************************************************************************************
            ' Description: Look after the processing of a response to a connection
            '
            ' Parameters: sResponseId - request
            '             Packet - packet that holds the response
            '
            ' Returns: nothing
            ' ********************************************************************************************
            Dim sId As String
            Dim sHash As String
            Dim entResult As dbResult

            On Error GoTo ErrorHandler

            entResult = New dbResult(Packet)
            Select Case UCase$(sResponseId)
                Case "GETSESSIONID"
                    ' Authenticate the connection
                    m_SessionId = Packet("SessionId")
                    ' The hash input is upper-cased, so the session id's case does not change the
                    ' password sent.
                    sHash = EncodeHash(UCase$("Federation:SVC:" & m_SessionId))
                    Send("<Packet><Command>LoginService</Command><Application>Federation</Application>" &
                         "<RequestId>LoginService</RequestId>" &
                         "<Password>" & sHash & "</Password><Transport>Federation 2.2</Transport></Packet>")

                Case "LOGINSERVICE"
                    If entResult.Success Then
                        ' When the configuration lacks ForeignId or Domain, the remote FEDERATION
                        ' page is fetched first and its GETDOMAIN response then sends the same
                        ' Validate request.
                        If Len(Me.Packet("ForeignId")) = 0 OrElse Len(Me.Packet("Domain")) = 0 Then
                            ' Get the domain
                            Send("<Packet><Entity>SystemPage</Entity><Command>Get</Command><RequestId>GetDomain</RequestId><Filter><Id>FEDERATION</Id></Filter></Packet>")
                        Else
                            Send("<Packet><Entity>Federation</Entity><Command>Get</Command><RequestId>Validate</RequestId><Filter><ForeignId>" & gEnterpriseId & "</ForeignId></Filter></Packet>")
                        End If
                    Else
                        QuickSet("FEDERATION", Id, New dbValues("Information=Failed: " & entResult.ErrorText))
                    End If

                Case "GETDOMAIN"
                    ' An empty Id on the first entity means the remote page was not found.
                    sId = entResult.FirstEntity.Id
                    If Len(sId) = 0 Then
                        ' Update the federation
                        QuickSet("FEDERATION", Id, New dbValues("Information=Failed: Not ready"))
                    ElseIf Not IsTrue(entResult.FirstEntity("Active", Nothing)) Then
                        ' Update the federation
                        QuickSet("FEDERATION", Id, New dbValues("Information=Failed: Not active"))
                    Else
                        ' Update the federation
                        QuickSet("FEDERATION", Id, New dbValues(
                                 "ForeignId=" & entResult.FirstEntity("EnterpriseId") & ",Domain=" &
                                 Replace$(entResult.FirstEntity("Domain", Nothing), ",", "")))
                        Send("<Packet><Entity>Federation</Entity><Command>Get</Command><RequestId>Validate</RequestId><Filter><ForeignId>" & gEnterpriseId & "</ForeignId></Filter></Packet>")
                    End If

                Case "VALIDATE"
                    ' Three outcomes: no record for this enterprise yet, a record not yet trusted,
                    ' or a trusted record, which starts the monitors.
                    sId = entResult.FirstEntity.Id
                    If Len(sId) = 0 Then
                        QuickSet("FEDERATION", Id, New dbValues("Information=Pending: Waiting for other party"))
                        ' Creates a Request-mode federation on the remote side carrying this
                        ' enterprise's id, domain and base TCP port, then waits for the other
                        ' party.
                        Send("<Packet><Entity>Federation</Entity><Command>Create</Command><RequestId>Validate2</RequestId>" &
                             "<Values><Mode>Request</Mode><ForeignId>" & gEnterpriseId & "</ForeignId>" &
                             "<Domain>" & entFederation("Domain", Nothing) & "</Domain><Port>" & gBaseTcp & "</Port></Values></Packet>")
                    ElseIf IsFalse(entResult.FirstEntity("Trusted", Nothing)) Then
                        QuickSet("FEDERATION", Id, New dbValues("Information=Pending: Waiting for other party"))
                    Else
                        ' Monitor the equipments and devices
                        Send("<Packet><Entity>Equipment</Entity><Command>Monitor</Command>" &
                             "<MonitorId>FedEquipments</MonitorId><RequestId>Equipments</RequestId><SendValues />" &
                             "<Filter><ClassType>EP</ClassType></Filter></Packet>")
                        Send("<Packet><Entity>Device</Entity><Command>Monitor</Command>" &
                             "<MonitorId>FedDevices</MonitorId><RequestId>Devices</RequestId><SendValues />" &
                             "<Filter><ClassType>DE</ClassType><ClassType>DA</ClassType></Filter></Packet>")
                        Send("<Packet><Entity>Message</Entity><Command>Monitor</Command>" &
                             "<MonitorId>FedMessages</MonitorId><RequestId>Messages</RequestId><Filter>" &
                             "<UserId>" & gEnterpriseId & "</UserId></Filter></Packet>")
                    End If

                Case "VALIDATE2"
                    If Not entResult.Success Then
                        QuickSet("FEDERATION", Id, New dbValues("Information=Failed: " & entResult.DebugOutput))
                    End If

                Case "EQUIPMENTS", "DEVICES"
                    ' One QueueMessage is reused for every entity, with Filter\Id and Values
                    ' replaced each time. Entries flagged Remote are skipped, so records the
                    ' remote side itself imported are not copied again.
                    Dim defEntity As defBase = IIf(UCase$(sResponseId) = "EQUIPMENTS", gDefEquipment, gDefDevice)
                    Dim Msg As New QueueMessage
                    For Each entPacket As dbPacket In Packet("Entities", False).SubPackets
                        If IsTrue(entPacket("Remote", Nothing)) Then Continue For

                        Msg.Packet("CanCreate") = "1"
                        Msg.Packet("Filter\Id") = entPacket.Id
                        Msg.SubPacket("Values", False) = entPacket
                        ' Imported records are flagged Remote and tagged with this session's Id.
                        Msg.Packet("Values\Remote") = "1"
                        Msg.Packet("Values\EnterpriseId") = Id
                        defEntity.ProcessSet(Msg)
                    Next

                Case "MESSAGES"
                    ' Ready follows the Result of the message monitor request.
                    Ready = (UCase(Packet("Result")) = "SUCCESS")
                    QuickSet("FEDERATION", Id, New dbValues("Information=Ready"))
            End Select

            Exit Sub

ErrorHandler:
            DealError(Err.Description & "  @  Federation.ProcessResponse")
            Resume Next
        End Sub

        ''' <summary>
        ''' Handles monitor events. Message events are forwarded to local recipients, and equipment
        ''' and device events are mirrored into local records.
        ''' </summary>
        Public Sub ProcessEvent(ByVal Packet As dbPacket)

            ' ********************************************************************************************
            ' Description: Look after the process of an event from a connection
            '
            ' Parameters: Packet - packet that holds the event
            '
            ' Returns: nothing
            ' ********************************************************************************************

            Dim sEvent As String
            Dim sDestination As String
            Dim entValues As dbPacket
            Dim defEntity As defBase
            Dim Msg As QueueMessage

            On Error GoTo ErrorHandler

            Select Case UCase(Packet("MonitorId"))
                Case "FEDMESSAGES"
                    ' Send the message on
                    entValues = Packet("Values", True)
                    sDestination = entValues("Destination")
                    sEvent = Packet("Event")

                    ' Only INITIAL and ADD message events are forwarded; any other event for this
                    ' monitor is ignored.
                    If sEvent = "INITIAL" Or sEvent = "ADD" Then
                        ' Ensure this is a peer address
                        sDestination = Left$(sDestination, InStr(sDestination & "@", "@") - 1)
                        entValues("Destination") = sDestination
                        entValues("UserId") = ""
                        entValues("CreateUserId") = Id
                        ' The sender's domain is added to the reply address; for example, "abc"
                        ' with Domain "XYZ" becomes "abc@XYZ".
                        entValues("ReplyAddress") = entValues("ReplyAddress") & "@" & Domain
                        gDefMessage.SendMessage(sDestination, entValues)
                    End If

                Case "FEDEQUIPMENTS", "FEDDEVICES"
                    ' Equipment and device events share one path; the MonitorId picks which
                    ' definition receives the update or delete.
                    defEntity = IIf(UCase(Packet("MonitorId")) = "FEDEQUIPMENTS", gDefEquipment, gDefDevice)
                    Msg = New QueueMessage

                    ' Is this a local or remote event
                    If IsTrue(Packet("Values\Remote")) Then Exit Sub

                    Select Case UCase(Packet("Event"))
                        ' ADD and UPDATE both upsert by Id with CanCreate. REMOVE deletes by Id,
                        ' and other events do nothing.
                        Case "ADD", "UPDATE"
                            Msg.Packet("CanCreate") = "1"
                            Msg.Packet("Filter\Id") = Packet.Id
                            Msg.SubPacket("Values", False) = Packet("Values", False)
                            Msg.Packet("Values\Remote") = "1"
                            Msg.Packet("Values\EnterpriseId") = Id
                            defEntity.ProcessSet(Msg)

                        Case "REMOVE"
                            Msg.Packet("Filter\Id") = Packet.Id
                            defEntity.ProcessDelete(Msg)
                    End Select

            End Select

            Exit Sub

ErrorHandler:
            DealError(Err.Description & "  @  Federation.ProcessEvent")
            Resume Next
        End Sub

        ''' <summary>
        ''' For the HQ gateway it also marks the ONLINE page DISCONNECTED and closes HqSession.
        ''' Every session writes Disconnected to its FEDERATION record.
        ''' </summary>
        Friend Overrides Sub OnClose()

            ' ********************************************************************************************
            ' Description: A process has been lost
            '
            ' Parameters: none
            ' 
            ' Returns: nothing
            ' ********************************************************************************************

            On Error GoTo ErrorHandler

            If HqGateway Then
                ' Update the federation
                QuickSet("SYSTEMPAGE", entOnline.Id, New dbValues("State=DISCONNECTED"))

                ' Shut down the connection
                HqSession.OnClose()
            End If

            ' Update the federation
            QuickSet("FEDERATION", Id, New dbValues("Information=Disconnected"))

            Exit Sub

ErrorHandler:
            DealError(Err.Description & "  @  Federation.OnClose")
            Resume Next
        End Sub

        ''' <summary>
        ''' Asks the remote side to monitor one peer. MonitorId carries the local peer id after
        ''' "Peer:". ShortName is cut at the first @, which leaves a name already split by
        ''' FederatePeer unchanged.
        ''' </summary>
        Public Sub MonitorPeer(ByVal sId As String, ByVal sShortName As String)

            ' ********************************************************************************************
            ' Description: This routine will start monitoring a peer
            '
            ' Parameters: sId - id of the peer
            '             sShortName - short name of the peer
            '
            ' Returns: nothing
            ' ********************************************************************************************
            Dim entPacket As dbPacket

            On Error GoTo ErrorHandler

            ' Start the monitor
            entPacket = StringToPacket("<Packet><Entity>Peer</Entity><Command>Monitor</Command></Packet>")
            entPacket("MonitorId") = "Peer:" & sId
            entPacket("ShortName") = Left$(sShortName, InStr(sShortName & "@", "@") - 1)
            Send(entPacket.OuterXml)
            Exit Sub

ErrorHandler:
            DealError(Err.Description & "  @  Federation.MonitorPeer")
            Resume Next

        End Sub

    End Class
End Module

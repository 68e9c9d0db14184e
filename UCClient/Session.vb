''' <summary>
''' A client session with UCServer over the packet port (base 21050).
''' - Each db* call and GetSchema sends a request with a new RequestId and blocks until the reply
'''   with that id arrives (TIMEOUT after 30 seconds, NOSESSION when not connected). When the caller
'''   passes its own request id the call returns PENDING at once, and each reply to it is raised
'''   as AsyncMonitor(id, Result, reply).
''' - Monitor events are raised as AsyncMonitor(MonitorId, Event, packet), except those of the
'''   monitors behind live Entities lists, which go to their list.
''' - Host commands (Type="Command") are raised as AsyncEvent(General, "", packet); the host answers
'''   with Send(result, HostRequestId, Command).
''' - AutoConnectService logs in, raises CONNECTED, CONNECTIONFAILED or DISCONNECTED, and while
'''   not connected tries again every 5 seconds. After a new login the live lists are monitored
'''   again and brought up to date.
''' Replies and events are raised on the link's receive thread, so a handler must not wait for a
''' reply itself: services hand them to an EventQueue, windows to BeginInvoke.
''' </summary>
Public Class Session

	Public Event AsyncEvent As Delegate_Event
	Public Event AsyncMonitor As Delegate_Monitor

	Private Class Waiter
		Public Done As New System.Threading.ManualResetEvent(False)
		Public Result As dbResult
	End Class

	Private WithEvents m_Tcp As ClientTcpSession
	Private m_Connecting As New System.Threading.ManualResetEvent(False)
	Private m_Waiting As New Dictionary(Of String, Waiter)
	Private m_Lists As New Dictionary(Of String, Entities)
	Private m_LastId As Integer
	Private m_SendLock As New Object

	Private m_Server As String = ""
	Private m_Application As String = ""
	Private m_User As String = ""
	Private m_Resource As String = ""
	Private m_Retry As System.Threading.Timer
	Private m_LoggingIn As Integer

	Private Const RequestTimeout As Integer = 30000
	Private Const RetryInterval As Integer = 5000

	Public ReadOnly Property Connected() As Boolean
		Get
			Dim oTcp As ClientTcpSession = m_Tcp
			Return oTcp IsNot Nothing AndAlso CBool(oTcp.Connected)
		End Get
	End Property

	''' <summary>
	''' Connects to "host[:port]" (port 21050 by default) and waits for the outcome. No login.
	''' </summary>
	Public Function Connect(ByVal sServer As String) As dbResult
		On Error GoTo ErrorHandler

		Dim iPort As Integer = 21050
		If InStr(sServer, ":") > 0 Then
			iPort = CInt(Val(Mid(sServer, InStr(sServer, ":") + 1)))
			sServer = Left(sServer, InStr(sServer, ":") - 1)
		End If

		CloseLink()
		m_Connecting.Reset()
		m_Tcp = New ClientTcpSession(sServer, iPort, "", TcpSession.ClientSessionType.Packet)
		m_Connecting.WaitOne(RequestTimeout)
		If Connected Then Return New dbResult("SUCCESS")
		CloseLink()
		Return New dbResult("FAILURE", "NOTAVAILABLE")

ErrorHandler:
		Common.DealError(Err.Description & "  @  Session.Connect")
		Return New dbResult("FAILURE", "NOTAVAILABLE")
	End Function

	''' <summary>
	''' Closes the session for good: no reconnect follows.
	''' </summary>
	Public Sub Disconnect()
		Dim bWasConnected As Boolean = Connected
		m_Server = ""
		If m_Retry IsNot Nothing Then m_Retry.Dispose()
		m_Retry = Nothing
		CloseLink()
		If bWasConnected Then RaiseEvent AsyncEvent(EventCategory.System, EventName.Disconnected, New dbPacket("Packet"))
	End Sub

	''' <summary>
	''' Connects to sServer ("host[:port]"; host 255.255.255.255 finds the server by a UDP datagram
	''' to port+9), logs in as sApplication with the service password, and asks for sResource when
	''' one is named. Returns the first failure (e.g. NOPERMISSION for an unlicensed resource) or
	''' SUCCESS. A session that logged in stays connected, and CONNECTED is raised, even when the
	''' resource was refused; otherwise CONNECTIONFAILED is raised and the login is tried again.
	''' </summary>
	Public Function AutoConnectService(ByVal sServer As String, ByVal sApplication As String, ByVal sUser As String, ByVal sResource As String) As dbResult
		m_Server = sServer
		m_Application = sApplication
		m_User = sUser
		m_Resource = sResource
		Return Login()
	End Function

	Private Function Login() As dbResult
		On Error GoTo ErrorHandler

		Dim Result As dbResult
		Dim sHost As String = m_Server
		Dim sPort As String = "21050"
		Dim xPacket As dbPacket

		If System.Threading.Interlocked.Exchange(m_LoggingIn, 1) = 1 Then Return New dbResult("FAILURE", "NOTREADY")

		If InStr(sHost, ":") > 0 Then
			sPort = Mid(sHost, InStr(sHost, ":") + 1)
			sHost = Left(sHost, InStr(sHost, ":") - 1)
		End If
		If sHost = Defaults.FindServer Then sHost = FindServer(CInt(Val(sPort)))

		Result = New dbResult("FAILURE", "NOTAVAILABLE")
		If Len(sHost) > 0 Then Result = Connect(sHost & ":" & sPort)

		If Result.Success Then
			xPacket = NewRequest("GetId", "Session")
			Result = Request(xPacket, "")
		End If
		If Result.Success Then
			xPacket = NewRequest("LoginService", "Session")
			xPacket.Value("Application") = m_Application
			xPacket.Value("Password") = EncodeHash(UCase(m_Application & ":" & m_User & ":" & Result.Packet.Value("SessionId", "")))
			Result = Request(xPacket, "")
		End If

		If Not Result.Success Then
			CloseLink()
			RaiseEvent AsyncEvent(EventCategory.System, EventName.ConnectionFailed, New dbPacket("Packet"))
			StartRetry()
			m_LoggingIn = 0
			Return Result
		End If

		If Len(m_Resource) > 0 Then
			xPacket = NewRequest("RequestResource", "Session")
			xPacket.Value("Resource") = m_Resource
			Result = Request(xPacket, "")
		End If

		' The server forgot the monitors of the lost session: monitor the live lists again and
		' bring them up to date.
		Dim aLists() As Entities
		SyncLock m_Lists
			aLists = New List(Of Entities)(m_Lists.Values).ToArray()
		End SyncLock
		For Each oList As Entities In aLists
			Dim ListResult As dbResult = Request(oList.Request, "")
			If ListResult.Success Then oList.Resync(ListResult.Packet.XmlElement("Entities"))
		Next

		m_LoggingIn = 0
		RaiseEvent AsyncEvent(EventCategory.System, EventName.Connected, New dbPacket("Packet"))
		Return Result

ErrorHandler:
		Common.DealError(Err.Description & "  @  Session.Login")
		Resume Next
	End Function

	''' <summary>
	''' Sends a datagram to UDP iPort+9 and returns the address of the first server that answers
	''' ServerIsHere, or "" after 3 seconds.
	''' </summary>
	Private Function FindServer(ByVal iPort As Integer) As String
		Dim udp As New System.Net.Sockets.UdpClient()
		Dim ep As New System.Net.IPEndPoint(System.Net.IPAddress.Any, 0)
		Dim bData() As Byte = System.Text.Encoding.Unicode.GetBytes("<packet><command>FindServer</command></packet>")
		Dim dEnd As Date = Now.AddSeconds(3)

		On Error GoTo ErrorHandler

		udp.EnableBroadcast = True
		udp.Client.ReceiveTimeout = 3000
		udp.Send(bData, bData.Length, New System.Net.IPEndPoint(System.Net.IPAddress.Broadcast, iPort + 9))
		Do While Now < dEnd
			bData = udp.Receive(ep)
			If InStr(System.Text.Encoding.Unicode.GetString(bData), "ServerIsHere", CompareMethod.Text) > 0 Then
				udp.Close()
				Return ep.Address.ToString
			End If
		Loop
		udp.Close()
		Return ""

ErrorHandler:
		udp.Close()
		Return ""
	End Function

	Private Sub StartRetry()
		If Len(m_Server) = 0 Or m_Retry IsNot Nothing Then Exit Sub
		m_Retry = New System.Threading.Timer(AddressOf Retry_Timer, Nothing, RetryInterval, System.Threading.Timeout.Infinite)
	End Sub

	Private Sub Retry_Timer(ByVal state As Object)
		m_Retry = Nothing
		If Len(m_Server) > 0 And Not Connected Then Login()
	End Sub

	Private Sub CloseLink()
		Dim oTcp As ClientTcpSession = m_Tcp
		m_Tcp = Nothing
		If oTcp IsNot Nothing Then oTcp.Close()
		FailWaiting()
	End Sub

	' Every blocking call still waiting gets NOSESSION.
	Private Sub FailWaiting()
		SyncLock m_Waiting
			For Each oWait As Waiter In m_Waiting.Values
				If oWait.Result Is Nothing Then oWait.Result = New dbResult("FAILURE", "NOSESSION")
				oWait.Done.Set()
			Next
			m_Waiting.Clear()
		End SyncLock
	End Sub

	Private Function NewRequest(ByVal sCommand As String, ByVal sEntity As String) As dbPacket
		Dim xPacket As New dbPacket("Packet")
		xPacket.Value("Command") = sCommand
		xPacket.Value("Entity") = sEntity
		Return xPacket
	End Function

	' Appends each child of Packet to the request (options and command parameters sit at its top).
	Private Sub AppendChildren(ByVal xPacket As dbPacket, ByVal Packet As dbPacket)
		If Packet Is Nothing Then Exit Sub
		If Packet.XmlElement("") Is Nothing Then Exit Sub
		For Each xNode As XmlNode In Packet.XmlElement("").ChildNodes
			If TypeOf xNode Is XmlElement Then xPacket.Append(CType(xNode, XmlElement))
		Next
	End Sub

	Private Function Request(ByVal xPacket As dbPacket, ByVal sRequestId As String) As dbResult
		On Error GoTo ErrorHandler

		Dim oWait As Waiter
		Dim oTcp As ClientTcpSession = m_Tcp

		If Not Connected Then Return New dbResult("FAILURE", "NOSESSION")

		If Len(sRequestId) > 0 Then
			xPacket.Value("RequestId") = sRequestId
			SyncLock m_SendLock
				oTcp.Send(xPacket.OuterXml)
			End SyncLock
			Return New dbResult("PENDING")
		End If

		sRequestId = "SR-" & System.Threading.Interlocked.Increment(m_LastId)
		oWait = New Waiter
		SyncLock m_Waiting
			m_Waiting.Add(sRequestId, oWait)
		End SyncLock
		xPacket.Value("RequestId") = sRequestId
		SyncLock m_SendLock
			oTcp.Send(xPacket.OuterXml)
		End SyncLock

		If Not oWait.Done.WaitOne(RequestTimeout) Then
			SyncLock m_Waiting
				m_Waiting.Remove(sRequestId)
			End SyncLock
			Return New dbResult("FAILURE", "TIMEOUT")
		End If
		Return oWait.Result

ErrorHandler:
		Common.DealError(Err.Description & "  @  Session.Request")
		Return New dbResult("FAILURE", "UNKNOWN")
	End Function

	Public Function dbGet(ByVal sEntity As String, Optional ByVal Filter As dbFilter = Nothing, Optional ByVal Fields As dbFields = Nothing, Optional ByVal Sort As dbPacket = Nothing, Optional ByVal Options As dbOptions = Nothing, Optional ByVal sRequestId As String = "") As dbResult
		Dim xPacket As dbPacket = NewRequest("Get", sEntity)
		xPacket.Append(Filter)
		xPacket.Append(Fields)
		xPacket.Append(Sort)
		AppendChildren(xPacket, Options)
		Return Request(xPacket, sRequestId)
	End Function

	Public Function dbCreate(ByVal sEntity As String, ByVal Values As dbPacket) As dbResult
		Dim xValues As New dbPacket("Values")
		Dim xPacket As dbPacket = NewRequest("Create", sEntity)
		AppendChildren(xValues, Values)
		xPacket.Append(xValues)
		Return Request(xPacket, "")
	End Function

	Public Function dbCreate(ByVal sEntity As String, ByVal Values As XmlElement) As dbResult
		Return dbCreate(sEntity, New dbPacket(Values))
	End Function

	Public Function dbSet(ByVal sEntity As String, ByVal Filter As dbFilter, ByVal Values As dbValues) As dbResult
		Dim xPacket As dbPacket = NewRequest("Set", sEntity)
		xPacket.Append(Filter)
		xPacket.Append(Values)
		Return Request(xPacket, "")
	End Function

	''' <summary>
	''' Any other command; the children of Packet become the request's parameters.
	''' </summary>
	Public Function dbCommand(ByVal sEntity As String, ByVal sCommand As String, ByVal Packet As dbPacket, Optional ByVal sRequestId As String = "") As dbResult
		Dim xPacket As dbPacket = NewRequest(sCommand, sEntity)
		AppendChildren(xPacket, Packet)
		Return Request(xPacket, sRequestId)
	End Function

	''' <summary>
	''' Asks to host the entities in Hosts; the server then sends their commands to this session.
	''' </summary>
	Public Function dbHost(ByVal sEntity As String, ByVal sHostId As String, ByVal Hosts As dbHosts, Optional ByVal Options As dbOptions = Nothing, Optional ByVal sRequestId As String = "") As dbResult
		Dim xPacket As dbPacket = NewRequest("Host", sEntity)
		xPacket.Value("HostId") = sHostId
		xPacket.Append(Hosts)
		AppendChildren(xPacket, Options)
		Return Request(xPacket, sRequestId)
	End Function

	Public Function dbMonitor(ByVal sEntity As String, ByVal sMonitorId As String, ByVal Filter As dbFilter, ByVal Events As dbEvents, Optional ByVal Fields As dbFields = Nothing, Optional ByVal Options As dbOptions = Nothing) As dbResult
		Return Request(MonitorRequest(sEntity, sMonitorId, Filter, Events, Fields, Options), "")
	End Function

	Private Function MonitorRequest(ByVal sEntity As String, ByVal sMonitorId As String, ByVal Filter As dbFilter, ByVal Events As dbEvents, ByVal Fields As dbFields, ByVal Options As dbOptions) As dbPacket
		Dim xPacket As dbPacket = NewRequest("Monitor", sEntity)
		xPacket.Value("MonitorId") = sMonitorId
		xPacket.Append(Filter)
		xPacket.Append(Events)
		xPacket.Append(Fields)
		AppendChildren(xPacket, Options)
		Return xPacket
	End Function

	''' <summary>
	''' The entity with this Id, or Nothing. With bMonitor it follows the server's changes.
	''' </summary>
	Public Function dbGetEntity(ByVal sEntity As String, ByVal sId As String, ByVal Fields As dbFields, ByVal bMonitor As Boolean) As Entity
		Dim oList As Entities = dbGetEntities(sEntity, New dbFilter("Id", sId), Fields, bMonitor)
		Dim oEntity As Entity = oList.Item(sId)
		If oEntity Is Nothing Then oList.Dispose()
		Return oEntity
	End Function

	''' <summary>
	''' The matching rows. With bMonitor they come from a monitor with SendValues, and the list
	''' follows that monitor's events until Dispose.
	''' </summary>
	Public Function dbGetEntities(ByVal sEntity As String, ByVal Filter As dbFilter, ByVal Fields As dbFields, ByVal bMonitor As Boolean) As Entities
		Dim Result As dbResult
		Dim sMonitorId As String = ""
		Dim xRows As XmlElement
		Dim oList As Entities
		Dim xRequest As dbPacket = Nothing

		If bMonitor Then
			sMonitorId = "SE-" & System.Threading.Interlocked.Increment(m_LastId)
			xRequest = MonitorRequest(sEntity, sMonitorId, Filter, Nothing, Fields, New dbOptions("SendValues"))
			Result = Request(xRequest, "")
		Else
			Result = dbGet(sEntity, Filter, Fields)
		End If

		xRows = Result.Packet.XmlElement("Entities")
		If xRows Is Nothing Then xRows = New dbPacket("Entities").XmlElement("")
		If Not (bMonitor And Result.Success) Then Return New Entities(xRows, sEntity, Nothing, "")

		oList = New Entities(xRows, sEntity, Me, sMonitorId)
		oList.Request = xRequest
		SyncLock m_Lists
			m_Lists(sMonitorId) = oList
		End SyncLock
		Return oList
	End Function

	Friend Sub RemoveList(ByVal sMonitorId As String)
		SyncLock m_Lists
			m_Lists.Remove(sMonitorId)
		End SyncLock
	End Sub

	''' <summary>
	''' The columns of a table: the reply's Schema holds one child per column.
	''' </summary>
	Public Function GetSchema(ByVal sDatabase As String, ByVal sTable As String) As dbResult
		Dim xPacket As dbPacket = NewRequest("GetSchema", sTable)
		xPacket.Value("Database") = sDatabase
		Return Request(xPacket, "")
	End Function

	''' <summary>
	''' Sends a raw packet; its replies come back as AsyncMonitor(RequestId, ...).
	''' </summary>
	Public Sub Send(ByVal sXml As String)
		Dim oTcp As ClientTcpSession = m_Tcp
		If oTcp Is Nothing Then Exit Sub
		SyncLock m_SendLock
			oTcp.Send(sXml)
		End SyncLock
	End Sub

	''' <summary>
	''' The host's answer to a host command: the result's values and payload, with Command,
	''' HostRequestId, Result and ErrorCode.
	''' </summary>
	Public Sub Send(ByVal Result As dbResult, ByVal sHostRequestId As String, ByVal sCommand As String)
		On Error GoTo ErrorHandler

		Dim xPacket As dbPacket = Result.Packet.Clone("Packet")
		xPacket.Value("Command") = sCommand
		xPacket.Value("HostRequestId") = sHostRequestId
		xPacket.Value("Result") = IIf(Result.Success, "SUCCESS", IIf(Result.Pending, "PENDING", "FAILURE"))
		xPacket.Value("ErrorCode") = Result.ErrorCode
		Send(xPacket.OuterXml)
		Exit Sub

ErrorHandler:
		Common.DealError(Err.Description & "  @  Session.Send")
		Resume Next
	End Sub

	Private Sub m_Tcp_AsyncResponse(ByVal sRequestId As String, ByVal Result As dbResult) Handles m_Tcp.AsyncResponse
		On Error GoTo ErrorHandler

		Dim oWait As Waiter = Nothing
		SyncLock m_Waiting
			If m_Waiting.TryGetValue(sRequestId, oWait) Then m_Waiting.Remove(sRequestId)
		End SyncLock
		If oWait IsNot Nothing Then
			oWait.Result = Result
			oWait.Done.Set()
		Else
			RaiseEvent AsyncMonitor(sRequestId, Result.Packet.Value("Result", ""), Result.Packet)
		End If
		Exit Sub

ErrorHandler:
		Common.DealError(Err.Description & "  @  Session.AsyncResponse")
		Resume Next
	End Sub

	Private Sub m_Tcp_AsyncEvent(ByVal sEventCategory As String, ByVal sEventName As String, ByVal xPacket As dbPacket) Handles m_Tcp.AsyncEvent
		On Error GoTo ErrorHandler

		Dim oList As Entities = Nothing
		Dim sMonitorId As String

		If sEventCategory = EventCategory.System Then
			Select Case sEventName
				Case EventName.Connected, EventName.ConnectionFailed
					m_Connecting.Set()
				Case EventName.Disconnected
					m_Tcp = Nothing
					FailWaiting()
					RaiseEvent AsyncEvent(EventCategory.System, EventName.Disconnected, New dbPacket("Packet"))
					StartRetry()
			End Select
			Exit Sub
		End If

		If StrComp(xPacket.Attribute("Type", ""), "Command", CompareMethod.Text) = 0 Then
			RaiseEvent AsyncEvent(sEventCategory, "", xPacket)
			Exit Sub
		End If

		sMonitorId = xPacket.Value("MonitorId", "")
		If Len(sMonitorId) = 0 Then
			RaiseEvent AsyncEvent(sEventCategory, sEventName, xPacket)
			Exit Sub
		End If

		SyncLock m_Lists
			m_Lists.TryGetValue(sMonitorId, oList)
		End SyncLock
		If oList IsNot Nothing Then
			oList.ApplyEvent(xPacket)
		Else
			RaiseEvent AsyncMonitor(sMonitorId, sEventName, xPacket)
		End If
		Exit Sub

ErrorHandler:
		Common.DealError(Err.Description & "  @  Session.AsyncEvent")
		Resume Next
	End Sub

End Class

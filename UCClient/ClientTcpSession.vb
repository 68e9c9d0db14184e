''' <summary>
''' An outgoing TCP link: equPanasonic2's link to its PBX (Binary) and the packet link under Session.
''' The connect runs in the background; its outcome arrives as AsyncEvent CONNECTED or
''' CONNECTIONFAILED, and as AsyncResponse for the connect request id when one was given.
''' </summary>
Public Class ClientTcpSession
	Inherits TcpSession

	Public Event AsyncEvent As Delegate_Event
	Public Event AsyncResponse As Delegate_Response
	Public Event AsyncData(ByVal Bytes() As Byte)

	Public Sub New(ByVal sServer As String, ByVal iPort As Integer, ByVal sConnectRequestId As String, ByVal SessionType As TcpSession.ClientSessionType)
		On Error GoTo ErrorHandler

		Dim tcl As New System.Net.Sockets.TcpClient
		m_Type = SessionType
		m_ConnReqId = sConnectRequestId
		m_Socket = tcl.Client
		tcl.BeginConnect(sServer, iPort, AddressOf Connected_Async, tcl)
		Exit Sub

ErrorHandler:
		Common.DealError(Err.Description & "  @  ClientTcpSession.New")
		m_Socket = Nothing
		System.Threading.ThreadPool.QueueUserWorkItem(AddressOf Connected_Async, Nothing)
	End Sub

	Public Sub Close()
		On Error Resume Next

		' Once m_Socket is Nothing, DoReceive stops without raising DISCONNECTED.
		Dim s As System.Net.Sockets.Socket = m_Socket
		m_Socket = Nothing
		If s IsNot Nothing Then s.Close()
	End Sub

	Private Sub Connected_Async(ByVal ar As Object)
		On Error Resume Next

		If TypeOf ar Is IAsyncResult Then CType(CType(ar, IAsyncResult).AsyncState, System.Net.Sockets.TcpClient).EndConnect(ar)

		On Error GoTo ErrorHandler

		' The caller attaches its handlers only after New returns, and a local connect can finish
		' before that. Wait up to two seconds for the first of them.
		Dim i As Integer
		Do While AsyncEventEvent Is Nothing And AsyncResponseEvent Is Nothing And AsyncDataEvent Is Nothing And i < 200
			System.Threading.Thread.Sleep(10)
			i += 1
		Loop

		If m_Socket Is Nothing OrElse Not m_Socket.Connected Then
			m_Socket = Nothing
			RaiseEvent AsyncEvent(EventCategory.System, EventName.ConnectionFailed, New dbPacket("Packet"))
			If Len(m_ConnReqId) > 0 Then RaiseEvent AsyncResponse(m_ConnReqId, New dbResult("FAILURE", "NOTAVAILABLE"))
			Exit Sub
		End If

		m_Socket.BeginReceive(m_ByteBlock, 0, 8192, System.Net.Sockets.SocketFlags.None, AddressOf DoReceive, m_Socket)
		RaiseEvent AsyncEvent(EventCategory.System, EventName.Connected, New dbPacket("Packet"))
		If Len(m_ConnReqId) > 0 Then RaiseEvent AsyncResponse(m_ConnReqId, New dbResult("SUCCESS"))
		Exit Sub

ErrorHandler:
		Common.DealError(Err.Description & "  @  ClientTcpSession.Connected_Async")
		Resume Next
	End Sub

	Friend Overrides Sub OnReceive(ByVal Bytes() As Byte, ByVal iLength As Integer)
		' The receive buffer is reused, so only a copy of the bytes received goes out.
		Dim bData(iLength - 1) As Byte
		Array.Copy(Bytes, bData, iLength)
		RaiseEvent AsyncData(bData)
	End Sub

	Friend Overrides Sub OnReceive(ByVal Packet As dbPacket)
		' A reply carries the id of its request; anything else is an event.
		Dim sRequestId As String = Packet.Value("RequestId", "")
		If Len(sRequestId) > 0 Then
			RaiseEvent AsyncResponse(sRequestId, New dbResult(Packet))
		Else
			RaiseEvent AsyncEvent(EventCategory.General, Packet.Value("Event", ""), Packet)
		End If
	End Sub

	Friend Overrides Sub OnClose()
		RaiseEvent AsyncEvent(EventCategory.System, EventName.Disconnected, New dbPacket("Packet"))
	End Sub

End Class

' The shared server fixture (tests/ServerFixture.vb), with TCP clients that talk XML packets to it.
Public Class ServerProcess
	Inherits ServerFixture

	Public Function Connect(Optional iOffset As Integer = 0) As PacketClient
		Return New PacketClient(Port + iOffset)
	End Function
End Class

<CollectionDefinition("Server")>
Public Class ServerCollection
	Implements ICollectionFixture(Of ServerProcess)
End Class

Public Class PacketClient
	Implements IDisposable

	Public ReadOnly Tcp As Net.Sockets.TcpClient
	Public ReadOnly Events As New List(Of dbPacket)
	Private m_Buffer As String = ""

	Public Sub New(iPort As Integer)
		Me.New(New Net.Sockets.TcpClient("127.0.0.1", iPort))
	End Sub

	Public Sub New(oTcp As Net.Sockets.TcpClient)
		Tcp = oTcp
	End Sub

	Public Sub Send(sXml As String)
		Dim aBytes() As Byte = Text.Encoding.UTF8.GetBytes(sXml)
		Tcp.GetStream().Write(aBytes, 0, aBytes.Length)
	End Sub

	' The next packet, or Nothing after the timeout.
	Public Function Receive(Optional iTimeout As Integer = 5000) As dbPacket
		Dim aBytes(65535) As Byte
		Dim dEnd As Date = Now.AddMilliseconds(iTimeout)
		Do
			Dim iStart As Integer = m_Buffer.IndexOf("<Packet", StringComparison.OrdinalIgnoreCase)
			Dim iEnd As Integer = m_Buffer.IndexOf("</Packet>", StringComparison.OrdinalIgnoreCase)
			If iStart >= 0 And iEnd > iStart Then
				Dim sXml As String = m_Buffer.Substring(iStart, iEnd + 9 - iStart)
				m_Buffer = m_Buffer.Substring(iEnd + 9)
				Return UCDatabase.StringToPacket(sXml)
			End If
			If Now > dEnd Then Return Nothing
			Tcp.ReceiveTimeout = Math.Max(1, CInt((dEnd - Now).TotalMilliseconds))
			Try
				Dim iRead As Integer = Tcp.GetStream().Read(aBytes, 0, aBytes.Length)
				If iRead = 0 Then Return Nothing
				m_Buffer &= Text.Encoding.UTF8.GetString(aBytes, 0, iRead)
			Catch
				Return Nothing
			End Try
		Loop
	End Function

	' Sends a request and returns its reply (the packet with its RequestId); events that come
	' first are kept in Events.
	Public Function Request(sXml As String) As dbPacket
		Dim sRequestId As String = UCDatabase.StringToPacket(sXml).Value("RequestId", "")
		Send(sXml)
		Do
			Dim xPacket As dbPacket = Receive()
			If xPacket Is Nothing Then Return New dbPacket("Packet")
			If xPacket.Value("RequestId", "") = sRequestId And Not xPacket.HasValue("Event") Then Return xPacket
			Events.Add(xPacket)
		Loop
	End Function

	' The next event (kept or new) of a monitor.
	Public Function NextEvent(sMonitorId As String) As dbPacket
		Do
			For Each xEvent As dbPacket In Events
				If xEvent.Value("MonitorId", "") = sMonitorId Then
					Events.Remove(xEvent)
					Return xEvent
				End If
			Next
			Dim xPacket As dbPacket = Receive()
			If xPacket Is Nothing Then Return New dbPacket("Packet")
			Events.Add(xPacket)
		Loop
	End Function

	Public Function Login(sApplication As String) As dbPacket
		Dim sSessionId As String = Request("<Packet><Command>GetId</Command><RequestId>id</RequestId></Packet>").Value("SessionId", "")
		Return Request("<Packet><Command>LoginService</Command><Application>" & sApplication & "</Application><Password>" & Common.EncodeHash(UCase(sApplication & ":SVC:" & sSessionId)) & "</Password><RequestId>login</RequestId></Packet>")
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		Tcp.Close()
	End Sub
End Class

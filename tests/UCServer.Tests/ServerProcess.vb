' Starts UCServer.exe (-debug) as its own process on a free port with its own database folder,
' and talks to it as a client does: XML packets over TCP.
Public Class ServerProcess
	Implements IDisposable

	Public ReadOnly Port As Integer
	Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "ucserver" & Guid.NewGuid().ToString("N"))
	Private ReadOnly m_Process As Process

	Public Sub New()
		IO.Directory.CreateDirectory(Folder)
		Dim oRandom As New Random()
		Do
			Port = 30000 + oRandom.Next(0, 3000) * 10
		Loop Until PortsFree(Port)
		Dim oStart As New ProcessStartInfo("mono", "UCServer.exe -debug -Port=" & Port & " -DbInstance=" & Folder)
		oStart.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
		oStart.UseShellExecute = False
		oStart.EnvironmentVariables("MONO_IOMAP") = "all"
		oStart.EnvironmentVariables("MONO_REGISTRY_PATH") = IO.Path.Combine(Folder, "registry")
		m_Process = Process.Start(oStart)
		For i As Integer = 1 To 120
			Threading.Thread.Sleep(250)
			If Not PortsFree(Port + 8) Then Exit For
		Next
	End Sub

	Private Shared Function PortsFree(iPort As Integer) As Boolean
		Try
			Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Any, iPort)
			oListener.Start()
			oListener.Stop()
			Return True
		Catch
			Return False
		End Try
	End Function

	Public Function Connect(Optional iOffset As Integer = 0) As PacketClient
		Return New PacketClient(Port + iOffset)
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		If Not m_Process.HasExited Then m_Process.Kill()
		m_Process.WaitForExit(5000)
		Try
			IO.Directory.Delete(Folder, True)
		Catch
		End Try
	End Sub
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
		Tcp = New Net.Sockets.TcpClient("127.0.0.1", iPort)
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

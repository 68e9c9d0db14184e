' The text links as a plain TCP client opens them on a started server: telnet,
' the API and OAI licence refusals, and an SMDR record.
<Collection("Server")>
Public Class TextLinksTests
	Private ReadOnly m_Server As ServerProcess

	Public Sub New(oServer As ServerProcess)
		m_Server = oServer
	End Sub

	' A link's output up to and including sEnd, or up to its close (or 5 s).
	Friend Shared Function ReadTo(oTcp As Net.Sockets.TcpClient, sEnd As String) As String
		Dim sText As String = ""
		oTcp.ReceiveTimeout = 5000
		Try
			Do Until sText.EndsWith(sEnd)
				Dim iByte As Integer = oTcp.GetStream().ReadByte()
				If iByte < 0 Then Exit Do
				sText &= ChrW(iByte)
			Loop
		Catch
		End Try
		Return sText
	End Function

	Private Shared Sub SendLine(oTcp As Net.Sockets.TcpClient, sLine As String)
		Dim aBytes() As Byte = Text.Encoding.UTF8.GetBytes(sLine & vbCrLf)
		oTcp.GetStream().Write(aBytes, 0, aBytes.Length)
	End Sub

	<Fact>
	Public Sub TelnetRunsDeviceGetHelpAndExit()
		Using t As New Net.Sockets.TcpClient("127.0.0.1", m_Server.Port + 3)
			Assert.EndsWith("command prompt" & vbCrLf & vbCrLf & "> ", ReadTo(t, "> "))
			SendLine(t, "HELP")
			Assert.Contains("Entity.Command [ValueName[=Value],]", ReadTo(t, "> "))
			SendLine(t, "Device.Create Values.ShortName=310,Values.ClassType=DE")
			Assert.StartsWith("SUCCESS" & vbCrLf & "Id=", ReadTo(t, "> "))
			SendLine(t, "Device.Get Filter.ShortName=310,Fields.ShortName")
			Dim sReply As String = ReadTo(t, "> ")
			Assert.StartsWith("SUCCESS", sReply)
			Assert.Contains("ShortName=310, RowsAffected=1", sReply)
			SendLine(t, "EXIT")
			Assert.Equal("Bye" & vbCrLf & vbCrLf, ReadTo(t, "(closed)"))
		End Using
	End Sub

	<Fact>
	Public Sub ApiLinkWithoutLicenceIsRejected()
		Using a As New Net.Sockets.TcpClient("127.0.0.1", m_Server.Port + 5)
			Assert.Equal("0001" & vbTab & "REJE" & vbTab & "No license" & vbCrLf, ReadTo(a, vbCrLf))
			Assert.Equal(-1, a.GetStream().ReadByte())
		End Using
	End Sub

	<Fact>
	Public Sub ApiLinesSentWithTheConnectGetOnlyTheRefusal()
		' Each try writes its lines a little later after the connect, so that some land while the server sets the link up.
		For i As Integer = 1 To 300
			Using a As New Net.Sockets.TcpClient("127.0.0.1", m_Server.Port + 5)
				Threading.Thread.SpinWait((i Mod 50) * 300)
				SendLine(a, "1" & vbTab & "DIR" & vbTab & "A" & vbCrLf & "2" & vbTab & "DIR" & vbTab & "A")
				Assert.Equal("0001" & vbTab & "REJE" & vbTab & "No license" & vbCrLf, ReadTo(a, "(closed)"))
			End Using
		Next
	End Sub

	<Fact>
	Public Sub OaiLinkWithoutLicenceIsClosed()
		Using o As New Net.Sockets.TcpClient("127.0.0.1", m_Server.Port + 4)
			o.ReceiveTimeout = 5000
			Assert.Equal(-1, o.GetStream().ReadByte())
		End Using
	End Sub

	<Fact>
	Public Sub SmdrWritesRecordWhenConnectionIsRemoved()
		Using s As New Net.Sockets.TcpClient("127.0.0.1", m_Server.Port + 8), c = m_Server.Connect()
			Assert.Equal("Unified Communications SMDR output" & vbCrLf, ReadTo(s, vbCrLf))
			Dim sEquip As String = c.Request("<Packet><Command>Create</Command><Entity>Equipment</Entity><RequestId>2</RequestId><Values><Name>Smdr</Name><ClassType>EP</ClassType></Values></Packet>").Value("Id", "")
			Dim sConn As String = c.Request("<Packet><Command>Create</Command><Entity>Connection</Entity><RequestId>1</RequestId><Values><ContactTel>320</ContactTel><EquipmentId>" & sEquip & "</EquipmentId><Direction>O</Direction><Start Type=""Date"">2026/12/15 09:30:00</Start><State>CONNECTED</State></Values></Packet>").Value("Id", "")
			c.Send("<Packet><Event>Remove</Event><Entity>Connection</Entity><Id>" & sConn & "</Id></Packet>")
			Dim aRecord() As String = ReadTo(s, vbCrLf).Split(vbTab)
			Assert.Equal({"2026/12/15 09:30:00", "320", "O", sConn & vbCrLf}, {aRecord(1), aRecord(3), aRecord(4), aRecord(5)})
		End Using
	End Sub
End Class

' What lies behind the API and OAI licence check, called directly on a session over a loopback
' socket (no licence is granted).
Public Class TextLinksBehindLicenceTests
	Shared Sub New()
		gDefSession.Init("Session")
		gDefConnection.Init("Connection")
		gDefDevice.Init("Device")
	End Sub

	Private Shared Function OpenSession(ByRef oClient As Net.Sockets.TcpClient) As ServerTcpSession
		Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
		oListener.Start()
		oClient = New Net.Sockets.TcpClient("127.0.0.1", CType(oListener.LocalEndpoint, Net.IPEndPoint).Port)
		OpenSession = New ServerTcpSession(oListener.AcceptSocket(), False)
		oListener.Stop()
	End Function

	<Fact>
	Public Sub ApiRunsDirAndSendsCallEvent()
		Dim c As Net.Sockets.TcpClient = Nothing
		Dim s As ServerTcpSession = OpenSession(c)
		gDefDevice.Cache.AddNew("", UCDatabase.StringToPacket("<Values><ShortName>410</ShortName><Name>Desk</Name><ClassType>DA</ClassType></Values>"))
		TextCommands.ProcessAPI(s, "7" & vbTab & "DIR" & vbTab & "A")
		Assert.Equal("0001" & vbTab & "RESP" & vbTab & "7" & vbTab & "SUCCESS" & vbTab & "1" & vbTab & "410" & vbTab & "Desk" & vbTab & vbCrLf, TextLinksTests.ReadTo(c, vbCrLf))

		Dim m As New QueueMessage("<Packet><MonitorId>$#APICONNS-ALL</MonitorId><Fields><All/></Fields></Packet>")
		m.m_TcpSession = s
		gDefConnection.ProcessMonitor(m)
		Dim sConn As String = gDefConnection.ProcessCreate(New QueueMessage("<Packet><Values><Contact><Tel>410</Tel></Contact><CallId>c1</CallId><Direction>I</Direction><State>RINGING</State></Values></Packet>")).Packet.Value("Id", "")
		Assert.Equal(Join({"0002", "RING", "410", sConn, "c1", "I", "", "", "", vbCrLf}, vbTab), TextLinksTests.ReadTo(c, vbCrLf))
	End Sub

	<Fact>
	Public Sub OaiQueryDirectoryListsExtensions()
		Dim c As Net.Sockets.TcpClient = Nothing
		Dim s As ServerTcpSession = OpenSession(c)
		s.m_Type = TcpSession.ClientSessionType.Binary
		gDefDevice.Cache.AddNew("", UCDatabase.StringToPacket("<Values><ShortName>420</ShortName><Name>Hall</Name><ClassType>DE</ClassType></Values>"))
		TextCommands.ProcessOAI(s, "_QX,005,,1")
		Dim sBody As String = "001,CF,_QX,005,0,1,3,1,1,1:420,|Hall|,," & vbCrLf
		Assert.Equal(ChrW(sBody.Length) & ChrW(0) & ChrW(0) & ChrW(0) & sBody, TextLinksTests.ReadTo(c, vbCrLf))
	End Sub
End Class

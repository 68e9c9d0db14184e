' One test per job of the server, each through the started server and a TCP
' client, plus the licence refusal.
<Collection("Server")>
Public Class ServerJobsTests
	Private ReadOnly m_Server As ServerProcess

	Public Sub New(oServer As ServerProcess)
		m_Server = oServer
	End Sub

	Private Shared Function Entities(xReply As dbPacket) As dbPacketList
		Return xReply.SubPacket("Entities").SubPackets
	End Function

	<Fact>
	Public Sub DiscoveryAnswersServerIsHere()
		Using oUdp As New Net.Sockets.UdpClient()
			oUdp.Client.ReceiveTimeout = 5000
			oUdp.Send(New Byte() {1}, 1, "127.0.0.1", m_Server.Port + 9)
			Dim oFrom As New Net.IPEndPoint(Net.IPAddress.Any, 0)
			Assert.Contains("ServerIsHere", Text.Encoding.Unicode.GetString(oUdp.Receive(oFrom)))
		End Using
	End Sub

	<Fact>
	Public Sub RestartsKeepOneSystemUser()
		Using oServer As New ServerProcess()
			oServer.Stop()
			oServer.Start()
			Using c = oServer.Connect()
				Assert.Equal(1, Entities(c.Request("<Packet><Command>Get</Command><Entity>User</Entity><RequestId>1</RequestId><Filter><ShortName>SYSTEM</ShortName></Filter></Packet>")).Count)
			End Using
		End Using
	End Sub

	' Empty Settings (the missing ARCHIVE page, NULL columns) parse to an empty packet: nothing is
	' logged at the start, and the first ARCHIVE write reaches gArchive
	<Fact>
	Public Sub EmptySettingsLogNoErrorAndTheFirstArchiveWriteIsKept()
		Using c = m_Server.Connect()
			Assert.Equal("SUCCESS", c.Request("<Packet><Command>Set</Command><Entity>SystemPage</Entity><RequestId>a</RequestId><CanCreate>1</CanCreate><Filter><Id>ARCHIVE</Id></Filter><Values><Name>Archive</Name></Values></Packet>").Value("Result"))
		End Using
		Assert.DoesNotContain("Root element is missing", m_Server.EventLog())
		Assert.DoesNotContain("@  ProcessCustom", m_Server.EventLog())
	End Sub

	' The SYSTEM account's password comes from the SystemPassword setting at the first start
	<Fact>
	Public Sub SystemPasswordIsASetting()
		Using oServer As New ServerProcess()
			oServer.Stop()
			oServer.Run(ServerFixture.Exe("UCServer", "UCServer.exe"), "-debug -Port=" & oServer.Port & " -DbInstance=" & IO.Path.Combine(oServer.Folder, "db2") & " -SystemPassword=Gr4nite")
			ServerFixture.WaitFor(Function() Array.Exists(Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners(), Function(e) e.Port = oServer.Port + 8), 60)
			Using c = oServer.Connect()
				Assert.Equal(Common.EncodeHash("system:UnifiedCommunications:Gr4nite"), Entities(c.Request("<Packet><Command>Get</Command><Entity>User</Entity><RequestId>1</RequestId><Filter><ShortName>SYSTEM</ShortName></Filter><Fields><Password/></Fields></Packet>"))(0).Value("Password"))
			End Using
		End Using
	End Sub

	<Fact>
	Public Sub LoginServiceChecksItsHash()
		Using c = m_Server.Connect()
			Assert.Equal("SUCCESS", c.Login("Tester").Value("Result"))
			Assert.Equal("SUCCESS", c.Request("<Packet><Command>Ping</Command><RequestId>p</RequestId></Packet>").Value("Result"))
			Assert.Equal("INVALIDUSER", c.Request("<Packet><Command>LoginService</Command><Application>Tester</Application><Password>x</Password><RequestId>b</RequestId></Packet>").Value("ErrorCode"))
		End Using
	End Sub

	<Fact>
	Public Sub UnlicensedResourceIsRefused()
		Using c = m_Server.Connect()
			Dim xReply As dbPacket = c.Request("<Packet><Command>RequestResource</Command><Resource>SDK</Resource><RequestId>r</RequestId></Packet>")
			Assert.Equal("FAILURE", xReply.Value("Result"))
			Assert.Equal("NOPERMISSION", xReply.Value("ErrorCode"))
			Dim sSessionId As String = c.Request("<Packet><Command>GetId</Command><RequestId>id</RequestId></Packet>").Value("SessionId", "")
			Assert.Equal("NOPERMISSION", c.Request("<Packet><Command>LoginService</Command><Application>OCS</Application><Resource>OCS</Resource><Password>" & Common.EncodeHash("OCS:SVC:" & UCase(sSessionId)) & "</Password><RequestId>l</RequestId></Packet>").Value("ErrorCode"))
		End Using
	End Sub

	<Fact>
	Public Sub UserAndCompanyCreateGetSetDelete()
		Using c = m_Server.Connect()
			Dim sUser As String = c.Request("<Packet><Command>Create</Command><Entity>User</Entity><RequestId>1</RequestId><Values><ShortName>crud</ShortName><Name>Crud One</Name><Department>Support</Department></Values></Packet>").Value("Id", "")
			c.Request("<Packet><Command>Set</Command><Entity>User</Entity><RequestId>2</RequestId><Id>" & sUser & "</Id><Values><Name>Crud Two</Name></Values></Packet>")
			Dim xUser As dbPacket = Entities(c.Request("<Packet><Command>Get</Command><Entity>User</Entity><RequestId>3</RequestId><Filter><ShortName>crud</ShortName></Filter><Fields><Name/><Department/></Fields></Packet>"))(0)
			Assert.Equal("Crud Two", xUser.Value("Name"))
			Assert.Equal("Support", xUser.Value("Department"))
			Assert.Equal(1, Entities(c.Request("<Packet><Command>Get</Command><Entity>Group</Entity><RequestId>4</RequestId><Filter><Name>Support</Name></Filter></Packet>")).Count)
			Assert.Equal(1.0, c.Request("<Packet><Command>Delete</Command><Entity>User</Entity><RequestId>5</RequestId><Id>" & sUser & "</Id></Packet>").Value("RowsAffected"))
			Assert.Equal(0, Entities(c.Request("<Packet><Command>Get</Command><Entity>User</Entity><RequestId>6</RequestId><Id>" & sUser & "</Id></Packet>")).Count)

			Dim sCompany As String = c.Request("<Packet><Command>Create</Command><Entity>Company</Entity><RequestId>7</RequestId><Values><Company>Zebra Tools</Company><Contact>Ida Quill</Contact></Values></Packet>").Value("Id", "")
			c.Request("<Packet><Command>Set</Command><Entity>Company</Entity><RequestId>8</RequestId><Id>" & sCompany & "</Id><Values><Company>Zebra Tools</Company><Contact>Max Quill</Contact></Values></Packet>")
			Dim xFound As dbPacketList = Entities(c.Request("<Packet><Command>Get</Command><Entity>Company</Entity><RequestId>9</RequestId><Filter><CompanyWord><Who>zebr</Who></CompanyWord></Filter><Fields><DisplayName/></Fields></Packet>"))
			Assert.Equal(1, xFound.Count)
			' Served from SQL, it carries its Id although Fields does not name it
			Assert.Equal(sCompany, xFound(0).Id)
			Assert.Equal("Max Quill, Zebra Tools", xFound(0).Value("DisplayName"))
			c.Request("<Packet><Command>Delete</Command><Entity>Company</Entity><RequestId>10</RequestId><Id>" & sCompany & "</Id></Packet>")
			Assert.Equal(0, Entities(c.Request("<Packet><Command>Get</Command><Entity>Company</Entity><RequestId>11</RequestId><Filter><CompanyWord><Who>zebr</Who></CompanyWord></Filter></Packet>")).Count)
		End Using
	End Sub

	' A Delete or Get runs the select built from its Filter, not a client's own Sql
	<Fact>
	Public Sub DeleteAndGetKeepToTheirFilter()
		Using c = m_Server.Connect()
			For Each sName As String In {"Kestrel", "Osprey"}
				c.Request("<Packet><Command>Create</Command><Entity>Company</Entity><RequestId>1</RequestId><Values><Company>" & sName & "</Company></Values></Packet>")
			Next
			Assert.Equal(1, Entities(c.Request("<Packet><Command>Get</Command><Entity>Company</Entity><RequestId>2</RequestId><Filter><Company>Kestrel</Company></Filter><Sql>select * from [Company]</Sql></Packet>")).Count)
			Assert.Equal(1.0, c.Request("<Packet><Command>Delete</Command><Entity>Company</Entity><RequestId>3</RequestId><Filter><Company>Kestrel</Company></Filter><Sql>select * from [Company]</Sql></Packet>").Value("RowsAffected"))
			Assert.Equal(1, Entities(c.Request("<Packet><Command>Get</Command><Entity>Company</Entity><RequestId>4</RequestId><Filter><Company>Osprey</Company></Filter></Packet>")).Count)
		End Using
	End Sub

	<Fact>
	Public Sub MonitorGetsAddUpdateRemove()
		Using m = m_Server.Connect(), c = m_Server.Connect()
			Assert.Equal("SUCCESS", m.Request("<Packet><Command>Monitor</Command><Entity>Device</Entity><MonitorId>dev</MonitorId><RequestId>m</RequestId><Filter><ClassType>DM</ClassType></Filter><Fields><ShortName/></Fields></Packet>").Value("Result"))
			Dim sId As String = c.Request("<Packet><Command>Create</Command><Entity>Device</Entity><RequestId>1</RequestId><Values><ShortName>700</ShortName><ClassType>DM</ClassType></Values></Packet>").Value("Id", "")
			c.Request("<Packet><Command>Set</Command><Entity>Device</Entity><RequestId>2</RequestId><Id>" & sId & "</Id><Values><ShortName>701</ShortName></Values></Packet>")
			c.Request("<Packet><Command>Delete</Command><Entity>Device</Entity><RequestId>3</RequestId><Id>" & sId & "</Id></Packet>")
			Assert.Equal("ADD", m.NextEvent("dev").Value("Event"))
			Dim xUpdate As dbPacket = m.NextEvent("dev")
			Assert.Equal("UPDATE", xUpdate.Value("Event"))
			Assert.Equal("701", xUpdate.Value("Values\ShortName"))
			Assert.Equal("REMOVE", m.NextEvent("dev").Value("Event"))
		End Using
	End Sub

	<Fact>
	Public Sub HostedMakeCallReachesHostAndReplyReturns()
		Using h = m_Server.Connect(), r = m_Server.Connect()
			Dim sDevice As String = h.Request("<Packet><Command>Create</Command><Entity>Device</Entity><RequestId>1</RequestId><Values><ShortName>800</ShortName><ClassType>DE</ClassType></Values></Packet>").Value("Id", "")
			h.Request("<Packet><Command>Host</Command><Entity>Device</Entity><RequestId>2</RequestId><Hosts><Host><Id>" & sDevice & "</Id><HostId>800</HostId></Host></Hosts></Packet>")
			Assert.Equal("PENDING", r.Request("<Packet><Command>MakeCall</Command><Entity>Device</Entity><Id>" & sDevice & "</Id><Destination>801</Destination><RequestId>mk</RequestId></Packet>").Value("Result"))
			Dim xCommand As dbPacket = h.Receive()
			Assert.Equal("MakeCall", xCommand.Value("Command"))
			Assert.Equal("801", xCommand.Value("Destination"))
			h.Send("<Packet><Command>MakeCall</Command><HostRequestId>" & xCommand.Value("HostRequestId", "") & "</HostRequestId><Result>SUCCESS</Result></Packet>")
			Dim xReply As dbPacket = r.Receive()
			Assert.Equal("mk", xReply.Value("RequestId"))
			Assert.Equal("SUCCESS", xReply.Value("Result"))
		End Using
	End Sub

	' Requests on a missing entity, or on a device that is not hosted, fail; a number that is a device's
	' DDI on the connection's equipment gives that device's user; a removed connection without call or device logs no error
	<Fact>
	Public Sub MissingOrUnhostedTargetsFailAndConnectionsFindTheirDevice()
		Using h = m_Server.Connect(), c = m_Server.Connect()
			Assert.Equal("NOENTITY", c.Request("<Packet><Command>Duplicate</Command><Entity>Media</Entity><RequestId>1</RequestId><Id>" & Guid.NewGuid().ToString() & "</Id></Packet>").Value("ErrorCode"))
			Dim sE1 As String = c.Request("<Packet><Command>Create</Command><Entity>Equipment</Entity><RequestId>2</RequestId><Values><Name>E1</Name></Values></Packet>").Value("Id", "")
			Dim sE2 As String = c.Request("<Packet><Command>Create</Command><Entity>Equipment</Entity><RequestId>3</RequestId><Values><Name>E2</Name></Values></Packet>").Value("Id", "")
			c.Request("<Packet><Command>Create</Command><Entity>Device</Entity><RequestId>4</RequestId><Values><ShortName>7777</ShortName><DDI>4201</DDI><ClassType>DE</ClassType><EquipmentId>" & sE2 & "</EquipmentId></Values></Packet>")
			Dim sD1 As String = c.Request("<Packet><Command>Create</Command><Entity>Device</Entity><RequestId>5</RequestId><Values><ShortName>4201</ShortName><DDI>5554201</DDI><ClassType>DE</ClassType><EquipmentId>" & sE1 & "</EquipmentId></Values></Packet>").Value("Id", "")
			Dim sUser As String = c.Request("<Packet><Command>Create</Command><Entity>User</Entity><RequestId>6</RequestId><Values><ShortName>u4201</ShortName></Values></Packet>").Value("Id", "")
			c.Request("<Packet><Command>DeviceLogin</Command><Entity>User</Entity><Id>" & sUser & "</Id><DeviceId>" & sD1 & "</DeviceId><RequestId>7</RequestId></Packet>")
			Dim sConn As String = c.Request("<Packet><Command>Create</Command><Entity>Connection</Entity><RequestId>8</RequestId><Values><ContactTel>5554201</ContactTel><EquipmentId>" & sE1 & "</EquipmentId></Values></Packet>").Value("Id", "")
			Assert.Equal(sUser, Entities(c.Request("<Packet><Command>Get</Command><Entity>Connection</Entity><RequestId>9</RequestId><Id>" & sConn & "</Id></Packet>"))(0).Value("UserId"))
			h.Request("<Packet><Command>Host</Command><Entity>Device</Entity><RequestId>10</RequestId><Hosts><Host><Id>" & sD1 & "</Id><HostId>4201</HostId></Host></Hosts></Packet>")
			Assert.Equal("NOTHOSTED", c.Request("<Packet><Command>Pickup</Command><Entity>Device</Entity><Id>" & sD1 & "</Id><Destination>7777</Destination><RequestId>11</RequestId></Packet>").Value("ErrorCode"))
			c.Send("<Packet><Command>Remove</Command><Entity>Connection</Entity><Id>" & sConn & "</Id></Packet>")
			c.Request("<Packet><Command>Ping</Command><RequestId>13</RequestId></Packet>")
		End Using
		Assert.DoesNotContain("@  EventRemove", m_Server.EventLog())
	End Sub

	<Fact>
	Public Sub DeviceLoginBindsUserToDevice()
		Using c = m_Server.Connect()
			Dim sDevice As String = c.Request("<Packet><Command>Create</Command><Entity>Device</Entity><RequestId>1</RequestId><Values><ShortName>900</ShortName><ClassType>DE</ClassType></Values></Packet>").Value("Id", "")
			Dim sUser As String = c.Request("<Packet><Command>Create</Command><Entity>User</Entity><RequestId>2</RequestId><Values><ShortName>dl</ShortName></Values></Packet>").Value("Id", "")
			Assert.Equal("SUCCESS", c.Request("<Packet><Command>DeviceLogin</Command><Entity>User</Entity><Id>" & sUser & "</Id><DeviceId>" & sDevice & "</DeviceId><RequestId>3</RequestId></Packet>").Value("Result"))
			Dim xUser As dbPacket = Entities(c.Request("<Packet><Command>Get</Command><Entity>User</Entity><RequestId>4</RequestId><Id>" & sUser & "</Id></Packet>"))(0)
			Assert.Equal("900", xUser.Value("CurrentTel"))
			Assert.Equal(sDevice, xUser.Value("DeviceId"))
			' From SQL: live fields are filled from the cache, a joined entity's under that entity, and no xx_ key is left
			Dim xJoined As dbPacket = Entities(c.Request("<Packet><Command>Get</Command><Entity>User</Entity><RequestId>5</RequestId><Id>" & sUser & "</Id><Fields><CurrentTel/><Device><State/></Device></Fields></Packet>"))(0)
			Assert.Equal("900", xJoined.Value("CurrentTel"))
			Assert.Equal("UNKNOWN", xJoined.Value("Device\State"))
			Assert.DoesNotContain("xx_", xJoined.OuterXml)
		End Using
		Assert.DoesNotContain("dbPacketEnumerator", m_Server.EventLog())
	End Sub

	<Fact>
	Public Sub MessageReachesInbox()
		Using c = m_Server.Connect()
			c.Login("Mailer")
			Dim sUser As String = c.Request("<Packet><Command>Create</Command><Entity>User</Entity><RequestId>1</RequestId><Values><ShortName>inbox</ShortName></Values></Packet>").Value("Id", "")
			Assert.Equal("SUCCESS", c.Request("<Packet><Command>CreateAndSend</Command><Entity>Message</Entity><RequestId>2</RequestId><Values><Subject>Hello</Subject><Destination>inbox</Destination></Values></Packet>").Value("Result"))
			Dim xMessage As dbPacket = Entities(c.Request("<Packet><Command>Get</Command><Entity>Message</Entity><RequestId>3</RequestId><Filter><UserId>" & sUser & "</UserId></Filter></Packet>"))(0)
			Assert.Equal("Hello", xMessage.Value("Subject"))
			Dim sInbox As String = Entities(c.Request("<Packet><Command>Get</Command><Entity>Folder</Entity><RequestId>4</RequestId><Filter><UserId>" & sUser & "</UserId><ClassType>FI</ClassType></Filter></Packet>"))(0).Id
			Assert.Equal(sInbox, xMessage.Value("FolderId"))
		End Using
	End Sub

	<Fact>
	Public Sub StatisticCountsAndUpdates()
		Using c = m_Server.Connect()
			Dim sStat As String = c.Request("<Packet><Command>Create</Command><Entity>Statistic</Entity><RequestId>1</RequestId><Values><Name>Media</Name><Entity>Media</Entity><Calculation>COUNT</Calculation></Values></Packet>").Value("Id", "")
			Assert.Equal(0.0, c.Request("<Packet><Command>MonitorValue</Command><Entity>Statistic</Entity><Id>" & sStat & "</Id><MonitorId>st</MonitorId><RequestId>2</RequestId></Packet>").Value("Value"))
			c.Request("<Packet><Command>Create</Command><Entity>Media</Entity><RequestId>3</RequestId><Values><Name>One</Name></Values></Packet>")
			Dim xEvent As dbPacket = c.NextEvent("st")
			Assert.Equal("UPDATEVALUE", xEvent.Value("Event"))
			Assert.Equal(1.0, xEvent.Value("Value"))
		End Using
	End Sub

	<Fact>
	Public Sub CompressedPortFramesGzip()
		Using oTcp As New Net.Sockets.TcpClient("127.0.0.1", m_Server.Port + 2)
			Dim oSession As New TcpSession
			Dim aRequest() As Byte = oSession.EncryptData("<Packet><Command>GetId</Command><RequestId>z</RequestId></Packet>")
			oTcp.GetStream().Write(aRequest, 0, aRequest.Length)
			Dim aReply(65535) As Byte
			Threading.Thread.Sleep(500)
			Dim iRead As Integer = oTcp.GetStream().Read(aReply, 0, aReply.Length)
			Assert.Equal(CByte(2), aReply(0))
			Assert.Equal(CByte(3), aReply(iRead - 1))
			Assert.Contains("<RequestId>z</RequestId>", oSession.DecryptData(aReply, 0, iRead))
		End Using
	End Sub

	<Fact>
	Public Sub SessionTraceSendsSentAndReceived()
		Using w = m_Server.Connect(), t = m_Server.Connect()
			Dim sTraced As String = t.Request("<Packet><Command>GetId</Command><RequestId>id</RequestId></Packet>").Value("SessionId", "")
			Assert.Equal("SUCCESS", w.Request("<Packet><Entity>Session</Entity><Command>Debug</Command><Filter><SessionId>" & sTraced & "</SessionId></Filter><MonitorId>trace</MonitorId><RequestId>d</RequestId></Packet>").Value("Result"))
			Assert.Equal("UPDATE", w.NextEvent("trace").Value("Event"))
			t.Request("<Packet><Command>Ping</Command><RequestId>traced</RequestId></Packet>")
			' The two trace events may come in either order.
			Dim xFirst As dbPacket = w.NextEvent("trace"), xSecond As dbPacket = w.NextEvent("trace")
			Dim xReceived As dbPacket = IIf(xFirst.Value("Event") = "Received", xFirst, xSecond)
			Assert.Equal("Received", xReceived.Value("Event"))
			Assert.Contains("traced", xReceived.Value("Data"))
			Assert.Equal("Sent", IIf(xReceived Is xFirst, xSecond, xFirst).Value("Event"))
		End Using
	End Sub
End Class

' Federation, service provisioning (and the equipment's location area), each through
' started servers and TCP clients.
Public Class CatalogueFederationTests
	Private Shared Function Entities(xReply As dbPacket) As dbPacketList
		Return xReply.SubPacket("Entities").SubPackets
	End Function

	' Repeats a Get until it finds a row (or the time is up).
	Private Shared Function WaitFor(c As PacketClient, sGet As String, iSeconds As Integer) As dbPacketList
		Dim dEnd As Date = Now.AddSeconds(iSeconds)
		Do
			Dim xFound As dbPacketList = Entities(c.Request(sGet))
			If xFound.Count > 0 Or Now > dEnd Then Return xFound
			Threading.Thread.Sleep(1000)
		Loop
	End Function

	<Fact>
	Public Sub PeerEquipmentIsMirroredAsRemote()
		Using oA As New ServerProcess(), oB As New ServerProcess(), a = oA.Connect(), b = oB.Connect()
			Dim sEnterpriseA As String = Entities(a.Request("<Packet><Command>Get</Command><Entity>Enterprise</Entity><RequestId>e</RequestId></Packet>"))(0).Id
			Dim sEnterpriseB As String = Entities(b.Request("<Packet><Command>Get</Command><Entity>Enterprise</Entity><RequestId>e</RequestId></Packet>"))(0).Id
			b.Request("<Packet><Command>Create</Command><Entity>SystemPage</Entity><RequestId>1</RequestId><Values><Id>FEDERATION</Id><Active>1</Active><Domain>B.TEST</Domain><EnterpriseId>" & sEnterpriseB & "</EnterpriseId></Values></Packet>")
			b.Request("<Packet><Command>Create</Command><Entity>Federation</Entity><RequestId>2</RequestId><Values><Mode>Request</Mode><Domain>A.TEST</Domain><ForeignId>" & sEnterpriseA & "</ForeignId><Trusted>1</Trusted></Values></Packet>")
			Dim sEquipment As String = b.Request("<Packet><Command>Create</Command><Entity>Equipment</Entity><RequestId>3</RequestId><Values><Name>PBX B</Name><ClassType>EP</ClassType></Values></Packet>").Value("Id", "")

			a.Request("<Packet><Command>Create</Command><Entity>SystemPage</Entity><RequestId>1</RequestId><Values><Id>FEDERATION</Id><Active>1</Active><Domain>A.TEST</Domain></Values></Packet>")
			Dim sFederation As String = a.Request("<Packet><Command>Create</Command><Entity>Federation</Entity><RequestId>2</RequestId><Values><Name>B</Name><Mode>Direct</Mode><Server>127.0.0.1:" & oB.Port & "</Server></Values></Packet>").Value("Id", "")

			Dim xMirror As dbPacketList = WaitFor(a, "<Packet><Command>Get</Command><Entity>Equipment</Entity><RequestId>4</RequestId><Id>" & sEquipment & "</Id></Packet>", 60)
			Assert.Equal(1, xMirror.Count)
			Assert.Equal("PBX B", xMirror(0).Value("Name"))
			Assert.True(Common.IsTrue(xMirror(0).Value("Remote")))
			Assert.Equal(sFederation, xMirror(0).Value("EnterpriseId"))
		End Using
	End Sub

	<Fact>
	Public Sub EquipmentCreateProvisionsItsTelephonyService()
		Using oServer As New ServerProcess(), c = oServer.Connect()
			' A service of another instance (database UCserver2), which this one leaves alone
			Dim sServices As String = IO.Path.Combine(oServer.Folder, "registry/LocalMachine/system/currentcontrolset/services")
			IO.Directory.CreateDirectory(IO.Path.Combine(sServices, "uctelephony9"))
			IO.File.WriteAllText(IO.Path.Combine(sServices, "uctelephony9/values.xml"), "<values><value name=""ImagePath"" type=""string"">&quot;UCTelephony.exe&quot; -id=x -instance=UCserver2</value></values>")
			Dim sId As String = c.Request("<Packet><Command>Create</Command><Entity>Equipment</Entity><RequestId>1</RequestId><Values><Name>PBX</Name><ClassType>EP</ClassType><LocationAreaId>1</LocationAreaId></Values></Packet>").Value("Id", "")
			' Its location area (Areas.lib) joins its fields, as UCTelephony monitors them
			c.Request("<Packet><Command>Monitor</Command><Entity>Equipment</Entity><MonitorId>eq</MonitorId><RequestId>m</RequestId><Fields><All/><LocationArea><All/></LocationArea></Fields></Packet>")
			Assert.Equal("London", c.NextEvent("eq").Value("Values\LocationArea\Area\Name"))
			Dim xEquipment As dbPacketList = WaitFor(c, "<Packet><Command>Get</Command><Entity>Equipment</Entity><RequestId>2</RequestId><Filter><Id>" & sId & "</Id><Service>UCTelephony1</Service></Filter></Packet>", 20)
			Assert.Equal(1, xEquipment.Count)
			' The Service Control Manager's record: HKLM\SYSTEM\CurrentControlSet\Services\UCTelephony1 in Mono's registry store
			Dim sKey As String = IO.Path.Combine(oServer.Folder, "registry/LocalMachine/system/currentcontrolset/services/uctelephony1")
			Assert.Contains("UCTelephony.exe&quot; -id=" & sId & " -server=127.0.0.1:" & oServer.Port, IO.File.ReadAllText(IO.Path.Combine(sKey, "values.xml")))

			c.Request("<Packet><Command>Delete</Command><Entity>Equipment</Entity><RequestId>3</RequestId><Id>" & sId & "</Id></Packet>")
			For i As Integer = 1 To 40
				If Not IO.Directory.Exists(sKey) Then Exit For
				Threading.Thread.Sleep(250)
			Next
			Assert.False(IO.Directory.Exists(sKey))
			Assert.True(IO.Directory.Exists(IO.Path.Combine(sServices, "uctelephony9")))

			' The matcher's service is written on the MATCHING page
			c.Request("<Packet><Command>Create</Command><Entity>SystemPage</Entity><RequestId>4</RequestId><Values><Id>MATCHING</Id><Active>1</Active></Values></Packet>")
			Assert.Equal(1, WaitFor(c, "<Packet><Command>Get</Command><Entity>SystemPage</Entity><RequestId>5</RequestId><Filter><Id>MATCHING</Id><Service>UCCallMatcher1</Service></Filter></Packet>", 20).Count)
		End Using
	End Sub
End Class

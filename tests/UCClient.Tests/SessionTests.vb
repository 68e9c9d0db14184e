Public Class SessionTests
	Implements IClassFixture(Of ServerFixture)

	Private ReadOnly Server As ServerFixture

	Public Sub New(ByVal oServer As ServerFixture)
		Server = oServer
	End Sub

	Private Function Login() As Session
		Dim scSession As New Session
		scSession.AutoConnectService("127.0.0.1:" & Server.Port, "UCClient Tests", "SVC", "")
		Return scSession
	End Function

	Private Function CreateCompany(ByVal scSession As Session, ByVal sName As String) As String
		Dim Result As dbResult = scSession.dbCreate("COMPANY", New dbValues("DisplayName=" & sName))
		Assert.True(Result.Success, Result.ErrorCode)
		Return Result.Packet.Value("Id", "")
	End Function

	<Fact>
	Public Sub AutoConnectServiceFindsTheServerAndLogsIn()
		Dim scSession As New Session
		Dim sEvents As String = ""
		AddHandler scSession.AsyncEvent, Sub(sCategory, sName, xPacket) sEvents &= sName & ","

		Dim Result As dbResult = scSession.AutoConnectService("127.0.0.1:" & Server.Port, "UCClient Tests", "SVC", "")

		Assert.True(Result.Success, Result.ErrorCode)
		Assert.True(scSession.Connected)
		Assert.Equal("CONNECTED,", sEvents)
		scSession.Disconnect()
	End Sub

	<Fact>
	Public Sub AnUnlicensedResourceIsRefusedButTheSessionStays()
		Dim scSession As New Session
		Dim Result As dbResult = scSession.AutoConnectService("127.0.0.1:" & Server.Port, "UCClient Tests", "SVC", "OCS")

		Assert.Equal("NOPERMISSION", Result.ErrorCode)
		Assert.True(scSession.dbGet("COMPANY").Success)
		scSession.Disconnect()
	End Sub

	<Fact>
	Public Sub GetBlocksUntilItsReply()
		Dim scSession As Session = Login()
		Dim sId As String = CreateCompany(scSession, "Blocking Ltd")

		Dim Result As dbResult = scSession.dbGet("COMPANY", New dbFilter("Id", sId), New dbFields("Id,DisplayName"))

		Assert.True(Result.Success, Result.ErrorCode)
		Assert.Equal("Blocking Ltd", Result.FirstEntity.Value("DisplayName", ""))
		scSession.Disconnect()
	End Sub

	<Fact>
	Public Sub GetSchemaListsTheColumnsOfASqlAndALiveTable()
		Dim scSession As Session = Login()

		Dim Result As dbResult = scSession.GetSchema("", "Device")

		Assert.True(Result.Success, Result.ErrorCode)
		Assert.Equal("Id", Result.Packet.SubPacket("Schema\#0").InnerText)
		Assert.Contains("<Column>ShortName</Column>", Result.Packet.SubPacket("Schema").OuterXml)
		Assert.Contains("<Column>CallerContactId</Column>", scSession.GetSchema("", "Call").Packet.SubPacket("Schema").OuterXml)
		scSession.Disconnect()
	End Sub

	<Fact>
	Public Sub GetWithARequestIdRepliesThroughAsyncMonitor()
		Dim scSession As Session = Login()
		Dim sId As String = CreateCompany(scSession, "Async Ltd")
		Dim xReply As dbPacket = Nothing
		Dim mrReply As New Threading.ManualResetEvent(False)
		AddHandler scSession.AsyncMonitor, Sub(sMonitorId, sEvent, xPacket)
											   If sMonitorId = "r1" And sEvent = "SUCCESS" Then xReply = xPacket : mrReply.Set()
										   End Sub

		Assert.True(scSession.dbGet("COMPANY", New dbFilter("Id", sId), Nothing, Nothing, Nothing, "r1").Pending)

		Assert.True(mrReply.WaitOne(20000))
		Assert.Equal("Async Ltd", xReply.SubPacket("Entities\#0").Value("DisplayName", ""))
		scSession.Disconnect()
	End Sub

	<Fact>
	Public Sub AMonitorRaisesTheChange()
		Dim scSession As Session = Login()
		Dim sId As String = CreateCompany(scSession, "Monitor Ltd")
		Dim sName As String = ""
		Dim mrEvent As New Threading.ManualResetEvent(False)
		AddHandler scSession.AsyncMonitor, Sub(sMonitorId, sEvent, xPacket)
											   If sMonitorId = "m1" And sEvent = "UPDATE" Then sName = xPacket.Value("Values\DisplayName", "") : mrEvent.Set()
										   End Sub
		Assert.True(scSession.dbMonitor("COMPANY", "m1", New dbFilter("Id", sId), Nothing).Success)

		scSession.dbSet("COMPANY", New dbFilter("Id", sId), New dbValues("DisplayName=Monitor Two Ltd"))

		Assert.True(mrEvent.WaitOne(20000))
		Assert.Equal("Monitor Two Ltd", sName)
		scSession.Disconnect()
	End Sub

	<Fact>
	Public Sub EntitiesFollowASetAndADelete()
		Dim scSession As Session = Login()
		Dim sId As String = CreateCompany(scSession, "Live Ltd")
		Dim sChanges As String = ""
		Dim mrUpdated As New Threading.ManualResetEvent(False)
		Dim mrRemoved As New Threading.ManualResetEvent(False)
		Dim oList As Entities = scSession.dbGetEntities("COMPANY", New dbFilter("Id", sId), New dbFields("Id,DisplayName"), True)
		AddHandler oList.Updated, Sub(sEntityId, _Entity, sChanged)
									  sChanges = sChanged
									  mrUpdated.Set()
								  End Sub
		AddHandler oList.Removed, Sub(sEntityId) mrRemoved.Set()
		Assert.Equal(1, oList.Count)

		scSession.dbSet("COMPANY", New dbFilter("Id", sId), New dbValues("DisplayName=Live Two Ltd"))
		Assert.True(mrUpdated.WaitOne(20000))
		Assert.Equal("DisplayName", sChanges)
		Assert.Equal("Live Two Ltd", oList(sId).Value("DisplayName", ""))

		scSession.dbCommand("COMPANY", "Delete", New dbPacket("Packet", "Id=" & sId))
		Assert.True(mrRemoved.WaitOne(20000))
		Assert.Equal(0, oList.Count)
		scSession.Disconnect()
	End Sub

	<Fact>
	Public Sub AHostCommandReachesTheHostAndItsReplyTheRequester()
		Dim scHost As Session = Login()
		Dim scRequester As Session = Login()
		Dim sId As String = scHost.dbCreate("ADDRESSBOOK", New dbValues("Name=Test book")).Packet.Value("Id", "")
		Dim sAnswer As String = ""
		Dim mrReply As New Threading.ManualResetEvent(False)
		AddHandler scHost.AsyncEvent, Sub(sCategory, sName, xPacket)
										  If sName = "" Then scHost.Send(New dbResult("SUCCESS", New dbPacket("Packet", "Answer=42")), xPacket.Value("HostRequestId", ""), xPacket.Value("Command", ""))
									  End Sub
		AddHandler scRequester.AsyncMonitor, Sub(sMonitorId, sEvent, xPacket)
												 If sMonitorId = "h1" And sEvent = "SUCCESS" Then sAnswer = xPacket.Value("Answer", "") : mrReply.Set()
											 End Sub
		Assert.True(scHost.dbHost("ADDRESSBOOK", "", New dbHosts(sId & "=")).Success)

		Assert.True(scRequester.dbCommand("ADDRESSBOOK", "Search", New dbPacket("Packet", "Id=" & sId), "h1").Pending)

		Assert.True(mrReply.WaitOne(20000))
		Assert.Equal("42", sAnswer)
		scHost.Disconnect()
		scRequester.Disconnect()
	End Sub

	<Fact>
	Public Sub ASessionReconnectsAfterTheServerRestarts()
		Using oServer As New ServerFixture
			Dim scSession As New Session
			Dim mrDisconnected As New Threading.ManualResetEvent(False)
			Dim mrConnected As New Threading.ManualResetEvent(False)
			Dim mrUpdated As New Threading.ManualResetEvent(False)
			scSession.AutoConnectService("127.0.0.1:" & oServer.Port, "UCClient Tests", "SVC", "")
			Dim sId As String = CreateCompany(scSession, "Restart Ltd")
			Dim oList As Entities = scSession.dbGetEntities("COMPANY", New dbFilter("Id", sId), Nothing, True)
			AddHandler oList.Updated, Sub(sEntityId, _Entity, sChanges) mrUpdated.Set()
			AddHandler scSession.AsyncEvent, Sub(sCategory, sName, xPacket)
												 If sName = "DISCONNECTED" Then mrDisconnected.Set()
												 If sName = "CONNECTED" Then mrConnected.Set()
											 End Sub
			Assert.True(scSession.Connected)

			oServer.Stop()
			Assert.True(mrDisconnected.WaitOne(20000))
			oServer.Start()

			Assert.True(mrConnected.WaitOne(60000))
			Assert.True(scSession.Connected)
			scSession.dbSet("COMPANY", New dbFilter("Id", sId), New dbValues("DisplayName=Restart Two Ltd"))
			Assert.True(mrUpdated.WaitOne(20000))
			scSession.Disconnect()
		End Using
	End Sub

End Class

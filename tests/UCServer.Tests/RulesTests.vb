' The rules the server rests on, called in this process: the SQL where-clause built from a Filter,
' the cache's filtered, sorted and paged snapshot, an entity's clone, the LICENSE page's delete,
' the HQ link's login and the translator's window.
Public Class RulesTests

	<Fact>
	Public Sub FilterBuildsWhereClause()
		Dim sWhere As String = Database.BuildSqlFilter(UCDatabase.StringToPacket("<Filter><ClassType>DE</ClassType><ClassType>DT</ClassType><Name Operator=""LIKE"">ab</Name><EquipmentId>e1</EquipmentId></Filter>"), "DEVICE")
		Assert.Equal(" where  ([DEVICE].ClassType = 'DE' or [DEVICE].ClassType = 'DT') AND  ([DEVICE].Name LIKE '%ab%') AND  ([DEVICE].EquipmentId = cast('e1' as uniqueidentifier))", sWhere)
		Assert.Equal(" where (1=0)", Database.BuildSqlFilter(UCDatabase.StringToPacket("<Filter><Id></Id></Filter>"), "USER"))
		Assert.Equal("", Database.BuildSqlFilter(UCDatabase.StringToPacket("<Filter><All/></Filter>"), "USER"))
	End Sub

	<Fact>
	Public Sub CacheSnapshotFiltersSortsAndPages()
		Dim oCache As New dbEntityArray("Device", Nothing)
		For Each sName As String In {"b", "c", "a", "x"}
			oCache.AddNew("", UCDatabase.StringToPacket("<Values><Name>" & sName & "</Name><ClassType>" & IIf(sName = "x", "DT", "DE") & "</ClassType></Values>"))
		Next
		Dim xPage As dbPacket = oCache.GetEntities(New dbFilter("ClassType=DE"), "Name", "Name Desc", 2, 5)
		Assert.Equal(2, xPage.Count)
		Assert.Equal("b", xPage.SubPacket(0).Value("Name"))
		Assert.Equal("a", xPage.SubPacket(1).Value("Name"))
		Assert.False(xPage.SubPacket(0).HasValue("ClassType"))
	End Sub

	<Fact>
	Public Sub EntityCloneKeepsStateAndHost()
		Dim oClone As dbEntity = New dbEntity("Device") With {.State = "ONLINE", .HostId = "201"}.Clone()
		Assert.Equal("ONLINE", oClone.State)
		Assert.Equal("201", oClone.HostId)
	End Sub

	<Fact>
	Public Sub DeletingTheLicensePageClearsItsLicences()
		Dim xLicenses As dbPacket = gLicenses
		Dim oDef As New defBase With {.Name = "SYSTEMPAGE"}
		oDef.ProcessCustom("DELETE", New QueueMessage("<Packet><Entity>SystemPage</Entity><Id>LICENSE</Id></Packet>"))
		Assert.NotSame(xLicenses, gLicenses)
	End Sub

	' An HQ that answers GetId and LoginService: the link is then Ready, so that the HQ's answers keep it up
	<Fact>
	Public Sub HqLinkIsReadyOnceItsLoginIsAccepted()
		Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
		oListener.Start()
		Dim oLink As New Federation With {.HqGateway = True}
		oLink.Connect("127.0.0.1:" & CType(oListener.LocalEndpoint, Net.IPEndPoint).Port)
		Using oHq As New PacketClient(oListener.AcceptTcpClient())
			Assert.Equal("GetId", oHq.Receive().Value("Command"))
			oHq.Send("<Packet><RequestId>GetSessionId</RequestId><Result>SUCCESS</Result><SessionId>hq</SessionId></Packet>")
			Assert.Equal("LoginService", oHq.Receive().Value("Command"))
			Assert.False(oLink.Ready)
			oHq.Send("<Packet><RequestId>LoginService</RequestId><Result>SUCCESS</Result></Packet>")
			Assert.True(ServerFixture.WaitFor(Function() oLink.Ready, 5))
		End Using
		oListener.Stop()
	End Sub

	' The window runs a message loop of its own: a phrase translated on another thread after it opened is listed
	<Fact>
	Public Sub TranslatorWindowListsAPhraseTranslatedAfterItOpened()
		Dim oTranslation As New Translation("Tests", "TEST")
		Dim frm As frmTranslation = GetType(Translation).GetField("m_dbgForm", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oTranslation)
		Dim oThread As New Threading.Thread(Sub() oTranslation.Translate("Hello"))
		oThread.Start()
		Assert.True(ServerFixture.WaitFor(Function() frm.Invoke(New Func(Of Boolean)(Function() frm.lstPhrases.Items.Count > 0 AndAlso frm.lstPhrases.Items(0).SubItems(2).Text = "olleH#")), 10))
		frm.Invoke(New Action(AddressOf frm.Close))
	End Sub
End Class

Public Class PacketTests

	<Fact> Public Sub PathsIgnoreCaseAndCreate()
		Dim p As dbPacket = StringToPacket("<Packet><Values><State>IDLE</State><Call><Id>c1</Id></Call><Call><Id>c2</Id></Call></Values></Packet>")
		Assert.Equal("IDLE", p.Value("values\STATE"))
		Assert.Equal("c2", p.Value("Values\#2\id"))
		Assert.Equal("c1", p("VALUES\!C1").Id)
		Assert.False(p.HasSubPacket("Values\#3"))
		p.Value("Values\New\Leaf") = "x"
		Assert.Equal("<New><Leaf>x</Leaf></New>", p("values\new").OuterXml)
	End Sub

	<Fact> Public Sub MergeReplacesOrKeeps()
		Dim p As New dbPacket("Connection", "Id=1,State=IDLE")
		p.Merge(New dbPacket("Vars", "State=CONNECTED,Device=200"), False)
		Assert.Equal("<Connection><Id>1</Id><State>CONNECTED</State><Device>200</Device></Connection>", p.OuterXml)
		p.Merge(New dbPacket("Vars", "State=HELD,Tel=9"), True)
		Assert.Equal("CONNECTED", p("State", ""))
		Assert.Equal("9", p("Tel", ""))
	End Sub

	<Fact> Public Sub StringToPacketRoundTrip()
		Dim sXml As String = "<Packet><Command>Get</Command><Filter Type=""x""><Id>1</Id><Id>2</Id></Filter></Packet>"
		Assert.Equal(sXml, StringToPacket(StringToPacket(sXml).OuterXml).OuterXml)
		Assert.Equal(2, StringToPacket(sXml)("Filter").SubPackets.Count)
	End Sub

	<Fact> Public Sub ResultFromReply()
		Dim r As New dbResult(StringToPacket("<Packet><Result>SUCCESS</Result><Entities><Device><Id>d1</Id></Device><Device><Id>d2</Id></Device></Entities></Packet>"))
		Assert.True(r.Success)
		Assert.Equal("d1", r.FirstEntity.Id)
		Dim sIds As String = ""
		For Each xRow As dbRow In r.Rows("Entities")
			sIds &= xRow("Id")
		Next
		Assert.Equal("d1d2", sIds)
		Dim f As New dbResult(StringToPacket("<Packet><Result>FAILURE</Result><ErrorCode>NOROWS</ErrorCode></Packet>"))
		Assert.False(f.Success Or f.Pending)
		Assert.Equal("NOROWS", f.ErrorCode)
		Assert.Equal("No matching items were found.", f.ErrorText)
		Assert.Equal("", f.FirstEntity.Id)
	End Sub

	<Fact> Public Sub ListIndexAndRemoveKeepToTheirPackets()
		Dim p As dbPacket = StringToPacket("<Packet><!-- note --><Name>x</Name><Call><Id>c1</Id></Call><Call><Id>c2</Id></Call></Packet>")
		Dim xCalls As dbPacketList = p.SubPackets("Call")
		Assert.Equal("c1c2", xCalls(0).Id & xCalls(xCalls.Count - 1).Id)
		p = StringToPacket("<Packet><Name>x</Name><Call><Id>c1</Id></Call></Packet>")
		Assert.False(p.SubPackets.Remove("c2"))
		Assert.True(p.SubPackets.Remove("c1"))
		Assert.Equal("<Packet><Name>x</Name></Packet>", p.OuterXml)
	End Sub

End Class

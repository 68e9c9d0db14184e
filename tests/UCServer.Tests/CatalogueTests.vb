' The report catalogue and number location, read from the shipped Reports.lib and
' Areas.lib through the Jet stand-in (stubs/Jet).
<Collection("Server")>
Public Class CatalogueTests
	Private ReadOnly m_Server As ServerProcess

	Public Sub New(oServer As ServerProcess)
		m_Server = oServer
	End Sub

	<Fact>
	Public Sub ReportTreeAndDefinition()
		Using c = m_Server.Connect()
			c.Login("Tester")
			Dim xTab As dbPacket = c.Request("<Packet><Command>GetReportDefinitions</Command><Entity>Session</Entity><RequestId>r1</RequestId></Packet>").SubPacket("Tabs\Tab")
			Assert.Equal("Calls", xTab.Attribute("Title"))
			Assert.Equal(1, xTab.SubPackets.Count)
			Assert.Equal("Calls by start time", xTab.SubPacket("Section\Report").Attribute("Title"))
			Dim xDefinition As dbPacket = c.Request("<Packet><Command>GetReportDefinition</Command><Entity>Session</Entity><ReportDefinitionId>" & xTab.SubPacket("Section\Report").Attribute("Id") & "</ReportDefinitionId><RequestId>r2</RequestId></Packet>").SubPacket("ReportDefinition")
			Assert.Equal("CALLHISTORY", xDefinition.Value("Entity"))
			Assert.Equal("Call history", xDefinition.Value("SectionTitle"))
		End Using
	End Sub

	<Fact>
	Public Sub NumberResolvesToItsLocation()
		' An equipment in London (Area 1) adds its location, which GetLocations hands out
		Using c = m_Server.Connect()
			c.Login("Tester")
			c.Request("<Packet><Command>Create</Command><Entity>Equipment</Entity><RequestId>e</RequestId><Values><Name>London</Name><ClassType>ER</ClassType><LocationAreaId>1</LocationAreaId></Values></Packet>")
			Assert.Equal("London", c.Request("<Packet><Command>GetLocations</Command><Entity>Session</Entity><RequestId>l</RequestId></Packet>").Value("Locations\Loc1\Area\Name"))
		End Using

		' A New York number called from London: its area, country, time zone and display form
		gCurrPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & IO.Path.DirectorySeparatorChar
		Dim sTel As String = "+1 212 555 0100"
		Dim xLocation As dbPacket = Areas.GetLocation(sTel, 1, True)
		Assert.Equal("0012125550100", sTel)
		Assert.Equal("New York, United States", xLocation.Value("DisplayName"))
		Assert.Equal("+1 (212) 5550 100", xLocation.Value("DisplayTel"))
		Assert.Equal("-5", xLocation.Value("TimeZone\Difference"))
		' A London number in the home time zone
		sTel = "020 7946 0000"
		Assert.Equal("(020) 7946 0000", Areas.GetLocation(sTel, 1, True).Value("DisplayTel"))
		' A country with a second time zone gives both, for a number of none of its areas
		Dim oUpdate As Object = Activator.CreateInstance(GetType(Areas).Assembly.GetType("System.Data.OleDb.OleDbCommand"), "UPDATE Country SET TimeZoneId2=3 WHERE Id=2", Areas.gLocConn)
		oUpdate.ExecuteNonQuery()
		sTel = "+1 999 555 0100"
		xLocation = Areas.GetLocation(sTel, 1, True)
		Assert.Equal("Eastern Standard Time", xLocation.Value("TimeZone\Name"))
		Assert.Equal("Central Standard Time", xLocation.Value("TimeZone2\Name"))
	End Sub

	<Fact>
	Public Sub ReportRequestsShareOneConnection()
		gCurrPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & IO.Path.DirectorySeparatorChar
		Assert.Equal("SUCCESS", Reports.GetReportDefinitions(New QueueMessage).Result)
		Dim oFirst As Object = Reports.gRepConn
		Reports.GetReportDefinitions(New QueueMessage)
		Assert.Same(oFirst, Reports.gRepConn)
	End Sub
End Class

' The rules the server rests on: the SQL where-clause built from a Filter, the cache's filtered,
' sorted and paged snapshot.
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
End Class

''' <summary>
''' Start of a statistic: its first value from the entities that meet its filter, and the
''' "$#STAT-" subscription through which Monitor.CheckMatch keeps it up to date.
''' </summary>
Partial Module Statistics
	Partial Friend Class StatisticMonitor
		Public Sub Initialize(ByVal entStat As dbEntity)
			Dim oResponse As Response
			Dim oMonitor As Monitor

			On Error GoTo ErrorHandler
			oMonitor = New Monitor("$#STAT-" & StatisticId, Nothing, EntityType, Filter.Clone("Filter"), New dbPacket("Fields"))
			oResponse = GetEntityDef(EntityType).ProcessGet(New QueueMessage("<Packet><Entity>" & EntityType & "</Entity>" & oMonitor.Filter.OuterXml & "<Fields><Id/></Fields></Packet>"))
			m_Ids = ""
			For Each xEntity As dbPacket In oResponse.Packet.SubPacket("Entities").SubPackets
				m_Ids = m_Ids & xEntity.Id & ","
				oMonitor.Ids.Add(xEntity.Id)
			Next
			Value = Occur(m_Ids, ",")
			Monitor.Add(oMonitor)
			Exit Sub

ErrorHandler:
			DealError(Err.Description & "  @  StatisticMonitor.Initialize")
			Resume Next
		End Sub
	End Class
End Module

''' <summary>
''' A session's subscription to changes of one entity type (a Monitor command, a Session Debug
''' trace, a text link's "$#" monitor or a statistic's "$#STAT-" counter). CheckMatch turns each
''' change into ADD, UPDATE or REMOVE events for the subscriptions whose filter it meets.
''' </summary>
Friend Class Monitor
	Public MonitorId As String
	Public Session As ServerTcpSession
	Public EntityType As String
	Public Filter As dbPacket
	Public Fields As dbPacket
	Public Trace As Boolean = False
	' Ids of the entities inside the subscription
	Public Ids As New Generic.HashSet(Of String)

	Public Sub New(ByVal sMonitorId As String, ByVal oSession As ServerTcpSession, ByVal sEntityType As String, ByVal xFilter As dbPacket, ByVal xFields As dbPacket)
		MonitorId = sMonitorId
		Session = oSession
		EntityType = UCase(sEntityType)
		Filter = xFilter
		Fields = xFields
	End Sub

	' Adds a subscription, replacing one of the same session and MonitorId.
	Public Shared Sub Add(ByVal oMonitor As Monitor)
		SyncLock Monitors
			For i As Integer = Monitors.Count - 1 To 0 Step -1
				If Monitors(i).MonitorId = oMonitor.MonitorId AndAlso Monitors(i).Session Is oMonitor.Session Then Monitors.RemoveAt(i)
			Next
			Monitors.Add(oMonitor)
		End SyncLock
	End Sub

	Public Shared Sub CheckMatch(ByVal sEvent As String, ByVal sType As String, ByVal oEntity As dbEntity, Optional ByVal sChanges As String = "", Optional ByVal oExclude As ServerTcpSession = Nothing)
		Dim aMonitors() As Monitor

		On Error GoTo CheckMatch_error
		If oEntity Is Nothing Then Exit Sub
		sType = UCase(Replace(Replace(sType, "[", ""), "]", ""))
		SyncLock Monitors
			aMonitors = Monitors.ToArray()
		End SyncLock
		For Each oMonitor As Monitor In aMonitors
			If oMonitor.EntityType <> sType Then Continue For
			If (Not oExclude Is Nothing) AndAlso oMonitor.Session Is oExclude Then Continue For
			oMonitor.Match(UCase(sEvent), sType, oEntity, sChanges)
		Next
		Exit Sub

CheckMatch_error:
		DealError(Err.Description & "  @  Monitor.CheckMatch")
		Resume Next
	End Sub

	' Drops the subscriptions (and statistic listeners) of closed sessions.
	Public Shared Sub RemoveInvalidSessions()
		On Error GoTo RemoveInvalidSessions_error
		SyncLock Monitors
			For i As Integer = Monitors.Count - 1 To 0 Step -1
				If (Not Monitors(i).Session Is Nothing) AndAlso Not Monitors(i).Session.Valid Then Monitors.RemoveAt(i)
			Next
		End SyncLock
		SyncLock Statistics.StatisticMonitors
			For Each oStat As Statistics.StatisticMonitor In Statistics.StatisticMonitors.Values
				Dim aGone As New List(Of dbPacket)
				For Each xListener As dbPacket In oStat.SessionMonitors.SubPackets
					Dim oSession As dbEntity = gDefSession.GetEntity(Mid(xListener.Name, 4))
					If oSession Is Nothing OrElse oSession.HostSession Is Nothing OrElse Not oSession.HostSession.Valid Then aGone.Add(xListener)
				Next
				For Each xListener As dbPacket In aGone
					oStat.SessionMonitors.Remove(xListener)
				Next
			Next
		End SyncLock
		Exit Sub

RemoveInvalidSessions_error:
		DealError(Err.Description & "  @  Monitor.RemoveInvalidSessions")
		Resume Next
	End Sub

	Private Sub Match(ByVal sEvent As String, ByVal sType As String, ByVal oEntity As dbEntity, ByVal sChanges As String)
		Dim bIn, bMatch As Boolean

		bMatch = oEntity.TestFilter(Filter, False) Or Filter.Count = 0
		SyncLock Ids
			bIn = Ids.Contains(oEntity.Id)
			Select Case sEvent
				Case "REMOVE"
					If Not bIn And Not bMatch Then Exit Sub
					Ids.Remove(oEntity.Id)
				Case "ADD"
					If Not bMatch Then Exit Sub
					Ids.Add(oEntity.Id)
				Case Else
					If bMatch And Not bIn Then
						sEvent = "ADD"
						Ids.Add(oEntity.Id)
					ElseIf bIn And Not bMatch Then
						sEvent = "REMOVE"
						Ids.Remove(oEntity.Id)
					ElseIf Not bMatch Then
						Exit Sub
					End If
			End Select
		End SyncLock

		If Left(MonitorId, 7) = "$#STAT-" Then
			Dim oStat As Statistics.StatisticMonitor = Nothing
			If Statistics.StatisticMonitors.TryGetValue(Mid(MonitorId, 8), oStat) Then oStat.ProcessEvent(sEvent, oEntity, sChanges)
			Exit Sub
		End If
		SendEvent(sEvent, sType, oEntity.Id, EntityValues(oEntity, Fields), sChanges)
	End Sub

	' Sends one event: a <Packet type="Event"> to packet sessions, or through the OAI, API and
	' SMDR writers for the text links' "$#" monitors.
	Public Sub SendEvent(ByVal sEvent As String, ByVal sType As String, ByVal sId As String, ByVal xValues As dbPacket, ByVal sChanges As String)
		Dim xEvent As dbPacket

		On Error GoTo SendEvent_error
		If Session Is Nothing OrElse Not Session.Valid Then Exit Sub
		xEvent = New dbPacket("Packet")
		xEvent.Attribute("type") = "Event"
		xEvent.Value("MonitorId") = MonitorId
		xEvent.Value("Event") = sEvent
		xEvent.Value("Entity") = sType
		xEvent.Value("Id") = sId
		xEvent.Value("Changes") = sChanges
		xValues = xValues.Clone("Values")
		xEvent.Append(xValues)
		If Trace Then
			' The session viewer reads the session's fields from the event itself
			For Each xValue As dbPacket In xValues.SubPackets
				If Not xEvent.HasSubPacket(xValue.Name) Then xEvent.Append(xValue)
			Next
		End If

		Select Case True
			Case Left(MonitorId, 5) = "$#OAI"
				SendOAIEvent(Session, xEvent)
			Case Left(MonitorId, 5) = "$#API"
				SendAPIEvent(Session, xEvent, sChanges)
			Case Left(MonitorId, 6) = "$#SMDR"
				SendSMDREvent(Session, xEvent)
			Case Else
				Queue.SendPacket(Session, xEvent.OuterXml)
		End Select
		Exit Sub

SendEvent_error:
		DealError(Err.Description & "  @  Monitor.SendEvent")
		Resume Next
	End Sub

	' The values of an entity named by Fields: everything (with its live State and HostId) for
	' none or All, else the listed fields; a field with children joins that sub-entity by its Id.
	Public Shared Function EntityValues(ByVal oEntity As dbEntity, ByVal xFields As dbPacket) As dbPacket
		Dim xValues As New dbPacket("Values")
		Dim bAll As Boolean
		Dim oSub As dbEntity

		bAll = (xFields Is Nothing) OrElse (xFields.Count = 0) OrElse xFields.HasSubPacket("All")
		If bAll Then
			For Each xField As dbPacket In oEntity.SubPackets
				xValues.Append(xField)
			Next
			xValues.Value("State") = oEntity.State
			xValues.Value("HostId") = oEntity.HostId
		Else
			xValues.Value("Id") = oEntity.Id
		End If
		If xFields Is Nothing Then Return xValues
		For Each xField As dbPacket In xFields.SubPackets
			If UCase(xField.Name) = "ALL" Or UCase(xField.Name) = "ID" Then Continue For
			If xField.Count > 0 Then
				oSub = QuickEntity(xField.Name, CStr(oEntity(xField.Name & "Id", "")))
				If oSub Is Nothing Then Continue For
				Dim xSub As dbPacket = EntityValues(oSub, xField)
				xSub.Rename(xField.Name)
				xValues.Remove(xField.Name)
				xValues.Append(xSub)
			ElseIf Not bAll Then
				If oEntity.HasSubPacket(xField.Name) Then
					xValues.Append(oEntity.SubPacket(xField.Name))
				Else
					xValues.Value(xField.Name) = oEntity(xField.Name, Nothing)
				End If
			End If
		Next
		Return xValues
	End Function
End Class

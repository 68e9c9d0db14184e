''' <summary>
''' The dispatcher: start-up and shut-down of the server's queues, the entry points that queue
''' packets and commands, and the worker step that runs one message and writes its reply.
''' </summary>
Friend Module Queue
	' Internal commands (QuickCommand, QuickSet, EnqueuePacket without a session)
	Public qiMaster As QueueInfo = Nothing

	Public Sub InitQueues()
		On Error GoTo InitQueues_error
		qiMaster = New QueueInfo("Master", New Generic.Queue(Of QueueMessage), New Threading.ManualResetEvent(False))

		InitDb()
		InitDbVars()

		gDefSession.Init("Session")
		gDefCall.Init("Call")
		gDefConnection.Init("Connection")
		gDefAcdSession.Init("AcdSession")
		gDefMessage.Init("Message")
		gDefMonitor.Init("Monitor")
		gDefLicenseAllocation.Init("LicenseAllocation")
		gDefCertificate.Init("Certificate")
		gDefCallHistory.Init("CallHistory")
		gDefConnectionHistory.Init("ConnectionHistory")
		gDefSessionHistory.Init("SessionHistory")
		gDefContact.Init("Contact")
		gDefDevice.Init("Device")
		gDefEquipment.Init("Equipment")
		gDefAddressBook.Init("AddressBook")
		gDefExtraData.Init("ExtraData")
		gDefSystemPage.Init("SystemPage")
		gDefFolder.Init("Folder")
		gDefGroup.Init("Group")
		gDefPeer.Init("Peer")
		gDefService.Init("Service")
		gDefCampaign.Init("Campaign")
		gDefEnterprise.Init("Enterprise")
		gDefMedia.Init("Media")
		gDefPolicy.Init("Policy")
		gDefSkill.Init("Skill")
		gDefStatistic.Init("Statistic")
		gDefUser.Init("User")
		gDefCompany.Init("Company")
		gDefCompanyWord.Init("CompanyWord")
		gDefGeneral.Init("General")

		gDefExtraData.Reload("RU")
		ReloadFederations()
		InitNetwork()
		Exit Sub

InitQueues_error:
		DealError(Err.Description & "  @  InitQueues")
		Resume Next
	End Sub

	Public Sub DestroyQueues()
		On Error Resume Next
		QuickCommand("CloseQueue", "")
		If Not udpBroadcast Is Nothing Then
			Dim oUdp As System.Net.Sockets.UdpClient = udpBroadcast
			udpBroadcast = Nothing
			oUdp.Close()
		End If
		If Not dbConn Is Nothing Then dbConn.Close()
	End Sub

	Public Sub EnqueuePacket(ByVal xPacket As dbPacket, Optional ByVal oSession As ServerTcpSession = Nothing, Optional ByVal qi As QueueInfo = Nothing)
		Dim Msg As New QueueMessage

		On Error GoTo EnqueuePacket_error
		If xPacket Is Nothing OrElse Not xPacket.Valid Then Exit Sub
		Msg.Packet = xPacket
		Msg.m_TcpSession = oSession
		If Not oSession Is Nothing Then
			TraceSession(oSession, "Received", xPacket.OuterXml)
			If qi Is Nothing Then qi = oSession.m_qiCommand
		End If
		If qi Is Nothing Then qi = qiMaster
		qi.Enqueue(Msg)
		Exit Sub

EnqueuePacket_error:
		DealError(Err.Description & "  @  EnqueuePacket")
		Resume Next
	End Sub

	Public Sub QuickCommand(ByVal sCommand As String, ByVal sInnerXml As String, Optional ByVal qi As QueueInfo = Nothing)
		Dim Msg As QueueMessage

		On Error GoTo QuickCommand_error
		Msg = New QueueMessage("<Packet><Command>" & sCommand & "</Command>" & sInnerXml & "</Packet>")
		If qi Is Nothing Then qi = qiMaster
		qi.Enqueue(Msg)
		Exit Sub

QuickCommand_error:
		DealError(Err.Description & "  @  QuickCommand")
		Resume Next
	End Sub

	Public Sub QuickSet(ByVal sEntity As String, ByVal sId As String, ByVal xValues As dbValues)
		QuickCommand("Set", "<Entity>" & sEntity & "</Entity><Id>" & System.Security.SecurityElement.Escape(sId) & "</Id>" & xValues.OuterXml)
	End Sub

	' Runs one message on its queue's worker and writes the reply to the sender.
	Public Sub ProcessQueueMessage(ByVal Msg As QueueMessage)
		Dim sCommand, sEntity As String
		Dim oResponse As Response = Nothing

		On Error GoTo ProcessQueueMessage_error
		sCommand = UCase(Msg.Item("Command", "") & "")

		' A host's reply to a command it was handed goes back to the requester
		If Left(Msg.Item("HostRequestId", "") & "", 7) = "HOSTED:" AndAlso Msg.HasValue("Result") Then
			ReturnHostReply(Msg)
			Exit Sub
		End If

		Select Case sCommand
			Case "TEXTINIT", "TEXTCOMMAND"
				oResponse = ProcessTextCommand(Msg)
			Case "PURGECALLS"
				PurgeCalls()
				Exit Sub
			Case Else
				sEntity = Msg.Item("Entity", "") & ""
				If Len(sEntity) = 0 Then sEntity = "Session"
				oResponse = GetEntityDef(sEntity).ProcessMessage(Msg)
		End Select

		WriteResponse(Msg, oResponse)
		Exit Sub

ProcessQueueMessage_error:
		DealError(Err.Description & "  @  ProcessQueueMessage: " & Msg.Packet.OuterXml)
		Resume Next
	End Sub

	' Packet sessions get <Packet> with RequestId, Result, ErrorCode and the payload; the telnet
	' console gets the result as text and a new prompt.
	Private Sub WriteResponse(ByVal Msg As QueueMessage, ByVal oResponse As Response)
		Dim oSession As ServerTcpSession
		Dim xReply As dbPacket

		On Error GoTo WriteResponse_error
		oSession = Msg.m_TcpSession
		If oResponse Is Nothing OrElse oSession Is Nothing Then Exit Sub
		If Not oSession.Valid Then Exit Sub

		If oSession.m_Type = TcpSession.ClientSessionType.Packet Then
			If (oResponse.Packet Is Nothing) OrElse Not oResponse.Packet.Valid Then
				xReply = New dbPacket("Packet")
			Else
				xReply = oResponse.Packet.Clone("Packet")
			End If
			xReply.Value("RequestId") = Msg.Item("RequestId", "")
			xReply.Value("Result") = oResponse.Result
			xReply.Value("ErrorCode") = oResponse.ErrorCode
			SendPacket(oSession, xReply.OuterXml)
		ElseIf UCase(Msg.Item("Command", "")) <> "TEXTINIT" And UCase(Msg.Item("Tag", "")) = "TELNET" Then
			xReply = oResponse.Packet
			oSession.Send(Trim(oResponse.Result & " " & oResponse.ErrorCode) & vbCrLf & IIf(xReply Is Nothing, "", xReply.DebugOutput & vbCrLf) & vbCrLf & "> ")
		End If
		Exit Sub

WriteResponse_error:
		DealError(Err.Description & "  @  WriteResponse")
		Resume Next
	End Sub

	' Writes a packet to a session, and to the session traces (Session Debug) that watch it.
	Public Sub SendPacket(ByVal oSession As ServerTcpSession, ByVal sXml As String)
		oSession.Send(sXml)
		TraceSession(oSession, "Sent", sXml)
	End Sub

	Private Sub TraceSession(ByVal oSession As ServerTcpSession, ByVal sEvent As String, ByVal sXml As String)
		Dim aMonitors() As Monitor
		Dim xEvent As dbPacket

		On Error GoTo TraceSession_error
		If oSession.m_Session Is Nothing Then Exit Sub
		SyncLock Monitors
			aMonitors = Monitors.ToArray()
		End SyncLock
		For Each oMonitor As Monitor In aMonitors
			If Not oMonitor.Trace OrElse InStr(oMonitor.Filter.Value("Id", ""), oSession.m_Session.Id, CompareMethod.Text) = 0 Then Continue For
			If oMonitor.Session Is oSession OrElse Not oMonitor.Session.Valid Then Continue For
			xEvent = New dbPacket("Packet")
			xEvent.Attribute("type") = "Event"
			xEvent.Value("MonitorId") = oMonitor.MonitorId
			xEvent.Value("Event") = sEvent
			xEvent.Value("Entity") = "SESSION"
			xEvent.Value("Id") = oSession.m_Session.Id
			xEvent.Value("Data") = sXml
			oMonitor.Session.Send(xEvent.OuterXml)
		Next
		Exit Sub

TraceSession_error:
		DealError(Err.Description & "  @  TraceSession")
		Resume Next
	End Sub

	' HostRequestId is "HOSTED:<requester session>:<requester's RequestId>".
	Private Sub ReturnHostReply(ByVal Msg As QueueMessage)
		Dim sHosted, sSessionId As String
		Dim oRequester As dbEntity
		Dim xReply As dbPacket

		On Error GoTo ReturnHostReply_error
		sHosted = Mid(Msg.Item("HostRequestId", "") & "", 8)
		sSessionId = Left(sHosted, InStr(sHosted & ":", ":") - 1)
		oRequester = gDefSession.Cache.GetItem(sSessionId)
		If oRequester Is Nothing OrElse oRequester.HostSession Is Nothing OrElse Not oRequester.HostSession.Valid Then Exit Sub

		xReply = Msg.Packet.Clone("Packet")
		xReply.Remove("HostRequestId")
		xReply.Value("RequestId") = Mid(sHosted, InStr(sHosted & ":", ":") + 1)
		SendPacket(oRequester.HostSession, xReply.OuterXml)
		Exit Sub

ReturnHostReply_error:
		DealError(Err.Description & "  @  ReturnHostReply")
		Resume Next
	End Sub

	' Calls left without connections are committed and removed, one timer tick after they were
	' first seen empty.
	Private Sub PurgeCalls()
		Dim aPurge As New List(Of dbEntity)
		Dim Msg As QueueMessage

		On Error GoTo PurgeCalls_error
		SyncLock gDefCall.Cache.m_Dictionary
			For Each oCall As dbEntity In gDefCall.Cache.m_Dictionary.Values
				If Not gDefConnection.Cache.GetItem(New dbFilter("CallId", oCall.Id)) Is Nothing Then
					oCall.Remove("_Orphan")
				ElseIf oCall.HasValue("_Orphan") Then
					aPurge.Add(oCall)
				Else
					oCall.Value("_Orphan") = "1"
				End If
			Next
		End SyncLock
		For Each oCall As dbEntity In aPurge
			gDefCall.Commit(oCall)
			Msg = New QueueMessage
			Msg.Packet = New dbPacket("Packet", "NoChildren=1")
			Msg.SubPacket("Filter") = New dbFilter("Id", oCall.Id)
			gDefCall.ProcessDelete(Msg)
		Next
		Exit Sub

PurgeCalls_error:
		DealError(Err.Description & "  @  PurgeCalls")
		Resume Next
	End Sub
End Module

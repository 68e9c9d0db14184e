''' <summary>
''' The Session entity (one per connection, kept live) and the session commands: GetId,
''' LoginService, Ping, RequestResource/ReleaseResource (licences), Debug (session trace),
''' JoinCalls, GetLocations and the report catalogue.
''' </summary>
Friend Class defSession
	Inherits defBase

	Private Shared m_LicenseLock As New Object

	Public Overrides Function ProcessOther(ByRef Msg As QueueMessage) As Response
		Dim xResponse As dbPacket
		Dim sSessionId As String

		On Error GoTo ProcessOther_error
		sSessionId = Msg.SessionId
		xResponse = New dbPacket("Packet")

		Select Case Msg.Item("Command", "", True)
			Case "GETID"
				xResponse.Value("SessionId") = sSessionId
				Return New Response("SUCCESS", xResponse)

			Case "LOGINSERVICE"
				Return LoginService(Msg)

			Case "PING"
				Return New Response("SUCCESS")

			Case "REQUESTRESOURCE"
				If Not RequestResource(sSessionId, Msg.Item("Resource", "") & "") Then
					Return New Response("FAILURE", "NOPERMISSION")
				End If
				Return New Response("SUCCESS")

			Case "RELEASERESOURCE"
				ReleaseResource(sSessionId, Msg.Item("Resource", "*") & "")
				Return New Response("SUCCESS")

			Case "DEBUG"
				Return DebugSession(Msg)

			Case "JOINCALLS"
				Return JoinCalls(Msg.Item("CallId1", "") & "", Msg.Item("CallId2", "") & "")

			Case "GETLOCATIONS"
				xResponse.Append(Areas.gLocations.Clone("Locations"))
				Return New Response("SUCCESS", xResponse)

			Case "GETREPORTDEFINITIONS"
				Return Reports.GetReportDefinitions(Msg)

			Case "GETREPORTDEFINITION"
				Return Reports.GetReportDefinition(Msg)
		End Select
		Return MyBase.ProcessOther(Msg)
		Exit Function

ProcessOther_error:
		DealError(Err.Description & "  @  defSession.ProcessOther")
		Resume Next
	End Function

	' A service proves itself with EncodeHash(UCase(Application & ":SVC:" & SessionId)); it then
	' acts as the SYSTEM user. A Resource named with the login must be licensed.
	Private Function LoginService(ByVal Msg As QueueMessage) As Response
		Dim sApplication, sResource As String
		Dim xResponse As dbPacket
		Dim oSet As QueueMessage

		sApplication = Msg.Item("Application", "") & ""
		If Len(sApplication) = 0 Or Len(Msg.SessionId) = 0 Then Return New Response("FAILURE", "MISSINGPARAMETER")
		If Msg.Item("Password", "") & "" <> EncodeHash(UCase(sApplication & ":SVC:" & Msg.SessionId)) Then
			Return New Response("FAILURE", "INVALIDUSER")
		End If

		sResource = Msg.Item("Resource", "") & ""
		If Len(sResource) > 0 AndAlso Not RequestResource(Msg.SessionId, sResource) Then
			Return New Response("FAILURE", "NOPERMISSION")
		End If

		oSet = New QueueMessage("<Packet><NoSendToHost/></Packet>")
		oSet.Packet.Value("Id") = Msg.SessionId
		oSet.Packet.Value("Values\Application") = sApplication
		oSet.Packet.Value("Values\Transport") = Msg.Item("Transport", "")
		oSet.Packet.Value("Values\UserId") = gSystemUserId
		ProcessSet(oSet)

		xResponse = New dbPacket("Packet")
		xResponse.Value("SessionId") = Msg.SessionId
		Return New Response("SUCCESS", xResponse)
	End Function

	' Grants a licensed resource (SDK, OCS, MATCHING…) while the LICENSE page's Licenses hold
	' more seats of it than are allocated.
	Public Function RequestResource(ByVal sSessionId As String, ByVal sResource As String) As Boolean
		Dim dwLicensed, dwUsed, dwThis As Integer

		If Len(sResource) = 0 Then Return False
		dwLicensed = Val(gLicenses.Value(sResource, "0"))
		If dwLicensed <= 0 Then Return False

		SyncLock m_LicenseLock
			For dwThis = 1 To UBound(gLicenseAllocation)
				If UCase(gLicenseAllocation(dwThis).Code) = UCase(sResource) Then
					If gLicenseAllocation(dwThis).SessionId = sSessionId Then Return True
					dwUsed += gLicenseAllocation(dwThis).Count
				End If
			Next
			If dwUsed >= dwLicensed Then Return False
			dwThis = UBound(gLicenseAllocation) + 1
			ReDim Preserve gLicenseAllocation(dwThis)
			gLicenseAllocation(dwThis) = New LicenseAllocation
			gLicenseAllocation(dwThis).Id = GetGuid(False)
			gLicenseAllocation(dwThis).Code = UCase(sResource)
			gLicenseAllocation(dwThis).SessionId = sSessionId
			gLicenseAllocation(dwThis).Count = 1
		End SyncLock
		Return True
	End Function

	' Frees a session's allocation of one resource, or of all of them with "*".
	Public Sub ReleaseResource(ByVal sSessionId As String, ByVal sResource As String)
		Dim aKeep As New List(Of LicenseAllocation)

		SyncLock m_LicenseLock
			aKeep.Add(Nothing)
			For dwThis As Integer = 1 To UBound(gLicenseAllocation)
				With gLicenseAllocation(dwThis)
					If .SessionId = sSessionId And (sResource = "*" Or UCase(.Code) = UCase(sResource)) Then Continue For
				End With
				aKeep.Add(gLicenseAllocation(dwThis))
			Next
			gLicenseAllocation = aKeep.ToArray()
		End SyncLock
	End Sub

	' Session trace: the watched session's packets come to the caller as Sent/Received events
	' (Data = the packet), and changes to the session as UPDATE events.
	Private Function DebugSession(ByVal Msg As QueueMessage) As Response
		Dim sTarget As String
		Dim oMonitor As Monitor
		Dim oTarget As dbEntity

		sTarget = Msg.Item("Filter\SessionId", Msg.Item("Filter\Id", Msg.Item("Id", ""))) & ""
		oTarget = Cache.GetItem(sTarget)
		If oTarget Is Nothing Then Return New Response("FAILURE", "NOENTITY")
		If Len(Msg.Item("MonitorId", "")) = 0 Or Msg.m_TcpSession Is Nothing Then Return New Response("FAILURE", "MISSINGPARAMETER")

		oMonitor = New Monitor(Msg.Item("MonitorId", ""), Msg.m_TcpSession, "SESSION", New dbFilter("Id", sTarget), New dbPacket("Fields"))
		oMonitor.Trace = True
		oMonitor.Ids.Add(sTarget)
		Monitor.Add(oMonitor)
		oMonitor.SendEvent("UPDATE", "SESSION", sTarget, Monitor.EntityValues(oTarget, Nothing), "")
		Return New Response("SUCCESS")
	End Function

	' The matcher found two calls to be one: the second call's connections join the first.
	Private Function JoinCalls(ByVal sCallId1 As String, ByVal sCallId2 As String) As Response
		Dim Msg As QueueMessage

		If Len(sCallId1) = 0 Or Len(sCallId2) = 0 Then Return New Response("FAILURE", "MISSINGPARAMETER")
		If Not gMergeCalls Then Return New Response("FAILURE", "NOTAVAILABLE")
		If gDefCall.Cache.GetItem(sCallId1) Is Nothing Or gDefCall.Cache.GetItem(sCallId2) Is Nothing Then
			Return New Response("FAILURE", "NOENTITY")
		End If
		If sCallId1 = sCallId2 Then Return New Response("SUCCESS")

		Msg = New QueueMessage("<Packet><NoSendToHost/></Packet>")
		Msg.Packet.Value("Filter\CallId") = sCallId2
		Msg.Packet.Value("Values\CallId") = sCallId1
		gDefConnection.ProcessSet(Msg)

		Msg = New QueueMessage
		Msg.Packet = New dbPacket("Packet", "NoChildren=1")
		Msg.SubPacket("Filter") = New dbFilter("Id", sCallId2)
		gDefCall.ProcessDelete(Msg)
		Return New Response("SUCCESS")
	End Function
End Class

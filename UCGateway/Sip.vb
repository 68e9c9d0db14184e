Module Sip

    Private Const CstaNs As String = "http://www.ecma-international.org/standards/ecma-323/csta/ed3"

    ' The CSTA device identifier per device short name, as "Dev<short name>" (the debug window drops the first
    ' three characters). MonitorStart stores the identifier the communications server used for the device.
    Public xDeviceContext As dbPacket = New dbPacket("DeviceContext")

    ' Last state of each connection seen on an "OCG-" monitor, by connection Id.
    Private m_ConnStates As New Dictionary(Of String, String)

    Public Function ProcessSipMessage(ByVal sBody As String, ByVal session As ocsSession) As String
        On Error GoTo err_

        GoTo se_

err_:
        DealError(Err.Description & "  @  Sip.ProcessSipMessage")
        Return CstaError("generic")
se_:

        ' Without a licence no request is carried out on the server.
        If Not gLicensed Then Return CstaError("generic")

        Dim xPacket As dbPacket = UCDatabase.StringToPacket(sBody)
        Dim sDevice As String
        Dim oDevice As Entity
        Dim xValues As dbPacket
        Dim rs As dbResult
        Dim sConnId As String

        Select Case UCase(xPacket.Name)
            Case "MONITORSTART"
                sDevice = FromOcs(GetTel(xPacket, "monitorObject\deviceObject"))
                oDevice = GetDevice(sDevice)
                If oDevice Is Nothing Then Return CstaError("invalidDeviceID")

                xDeviceContext.Value("Dev" & sDevice) = xPacket.Value("monitorObject\deviceObject")
                If Not session Is Nothing Then
                    If InStr(session.Devices, "," & sDevice & ",") = 0 Then session.Devices = session.Devices & sDevice & ","
                    session.DebugOutput("Monitoring: " & sDevice, 1)
                End If

                rs = scSession.dbMonitor("CONNECTION", "OCG-" & sDevice, New dbFilter("DeviceId", oDevice.Id), Nothing, New dbFields("All,Call\All"))
                If Not rs.Success Then Return CstaError("generic")
                Return Response("MonitorStartResponse", "<monitorCrossRefID>" & Xml(sDevice) & "</monitorCrossRefID>")

            Case "MONITORSTOP"
                sDevice = xPacket.Value("monitorCrossRefID")
                If Not session Is Nothing Then session.Devices = Replace(session.Devices, "," & sDevice & ",", ",")
                Return Response("MonitorStopResponse", "")

            Case "MAKECALL"
                sDevice = FromOcs(GetTel(xPacket, "callingDevice"))
                oDevice = GetDevice(sDevice)
                If oDevice Is Nothing Then Return CstaError("invalidCallingDevice")

                ' The new connection gets its Id from here, so the answer can name it before the call exists.
                sConnId = Guid.NewGuid.ToString
                xValues = New dbPacket("Values")
                xValues.Value("Id") = oDevice.Id
                xValues.Value("Destination") = FromOcs(GetTel(xPacket, "calledDirectoryNumber"))
                xValues.Value("NewConnectionId") = sConnId
                xValues.Value("NewCallId") = Guid.NewGuid.ToString
                rs = scSession.dbCommand("DEVICE", "MakeCall", xValues)
                If Not (rs.Success Or rs.Pending) Then Return CstaError("generic")
                Return Response("MakeCallResponse", "<callingDevice><callID>" & sConnId & "</callID><deviceID>" & Xml(GetDeviceContext(sDevice)) & "</deviceID></callingDevice>")

            Case "ANSWERCALL"
                Return ConnectionCommand("Answer", GetConnection(xPacket, "callToBeAnswered"), "", "AnswerCallResponse")

            Case "CLEARCONNECTION"
                Return ConnectionCommand("Hangup", GetConnection(xPacket, "connectionToBeCleared"), "", "ClearConnectionResponse")

            Case "HOLDCALL"
                Return ConnectionCommand("Hold", GetConnection(xPacket, "callToBeHeld"), "", "HoldCallResponse")

            Case "RETRIEVECALL"
                Return ConnectionCommand("Unhold", GetConnection(xPacket, "callToBeRetrieved"), "", "RetrieveCallResponse")

            Case "DEFLECTCALL"
                Return ConnectionCommand("Deflect", GetConnection(xPacket, "callToBeDiverted"), FromOcs(GetTel(xPacket, "newDestination")), "DeflectCallResponse")

            Case "SETFORWARDING"
                sDevice = FromOcs(GetTel(xPacket, "device"))
                oDevice = GetDevice(sDevice)
                If oDevice Is Nothing Then Return CstaError("invalidDeviceID")

                xValues = New dbPacket("Values")
                xValues.Value("Id") = oDevice.Id
                xValues.Value("Feature") = "FORWARD"
                If IsTrue(xPacket.Value("activateForward")) Then
                    xValues.Value("State") = FromOcs(GetTel(xPacket, "forwardDN"))
                Else
                    xValues.Value("State") = "OFF"
                End If
                rs = scSession.dbCommand("DEVICE", "Feature", xValues)
                If Not (rs.Success Or rs.Pending) Then Return CstaError("generic")
                Return Response("SetForwardingResponse", "")

            Case "GETFORWARDING"
                sDevice = FromOcs(GetTel(xPacket, "device"))
                oDevice = GetDevice(sDevice)
                If oDevice Is Nothing Then Return CstaError("invalidDeviceID")

                ' The device list follows the server, so its ForwardState is the current one.
                Dim sTel As String = oDevice.Value("ForwardState")
                If Len(sTel) = 0 Or sTel = "OFF" Then
                    Return Response("GetForwardingResponse", "<forwardingList><forwardListItem><forwardingType>forwardImmediate</forwardingType><forwardStatus>false</forwardStatus></forwardListItem></forwardingList>")
                End If
                Return Response("GetForwardingResponse", "<forwardingList><forwardListItem><forwardingType>forwardImmediate</forwardingType><forwardStatus>true</forwardStatus><forwardDN>" & Xml(GetDeviceContext(sTel)) & "</forwardDN></forwardListItem></forwardingList>")

        End Select

        Return CstaError("requestIncompatibleWithObject")
    End Function

    ' Sends a connection command to the server; the Id is the server's connection Id, which is the CSTA callID.
    Private Function ConnectionCommand(ByVal sCommand As String, ByVal sConnId As String, ByVal sDestination As String, ByVal sResponse As String) As String
        Dim xValues As New dbPacket("Values")
        Dim rs As dbResult

        xValues.Value("Id") = sConnId
        If Len(sDestination) > 0 Then xValues.Value("Destination") = sDestination
        rs = scSession.dbCommand("CONNECTION", sCommand, xValues)
        If Not (rs.Success Or rs.Pending) Then Return CstaError("invalidConnectionID")
        Return Response(sResponse, "")
    End Function

    Private Function Response(ByVal sName As String, ByVal sContent As String) As String
        Return "<" & sName & " xmlns='" & CstaNs & "'>" & sContent & "</" & sName & ">"
    End Function

    Private Function CstaError(ByVal sOperation As String) As String
        Return Response("CSTAErrorCode", "<operation>" & sOperation & "</operation>")
    End Function

    Private Function Xml(ByVal sText As String) As String
        Return System.Security.SecurityElement.Escape(sText)
    End Function

    ' Applies the first "from=to" rule (comma separated) whose "from" starts the number, e.g. "+4420712345=" turns
    ' "+442071234501" into "01".
    Private Function Transform(ByVal sTel As String, ByVal sRules As String) As String
        For Each sRule As String In Split(sRules & "", ",")
            If InStr(sRule, "=") > 1 Then
                If Left(sTel, InStr(sRule, "=") - 1) = Left(sRule, InStr(sRule, "=") - 1) Then Return Mid(sRule, InStr(sRule, "=") + 1) & Mid(sTel, InStr(sRule, "="))
            End If
        Next
        Return sTel
    End Function

    ' A number from the communications server as the server knows it (Transform1).
    Private Function FromOcs(ByVal sTel As String) As String
        Return Transform(sTel, gTransform1)
    End Function

    ' The CSTA device identifier for a device short name or a number: the one given at MonitorStart, or "tel:"
    ' and the number, made E.164 ("+" and country code, from the first location's access codes) when gE164 is
    ' set and transformed by Transform2.
    Public Function GetDeviceContext(ByVal sDevice As String) As String
        On Error GoTo err_

        GoTo se_

err_:
        DealError(Err.Description & "  @  Sip.GetDeviceContext")
        Resume Next
se_:

        Dim sTel As String = sDevice
        Dim sAccess As String

        If GetDevice(sDevice) IsNot Nothing Then
            If Len(xDeviceContext.Value("Dev" & sDevice)) > 0 Then Return xDeviceContext.Value("Dev" & sDevice)
        End If

        If gE164 And Left(sTel, 1) <> "+" Then
            For Each xLoc As dbPacket In gLocations.SubPackets
                sAccess = xLoc.Value("Country\InternationalAccess")
                If Len(sAccess) > 0 And Left(sTel, Len(sAccess)) = sAccess Then
                    sTel = "+" & Mid(sTel, Len(sAccess) + 1)
                Else
                    sAccess = xLoc.Value("Country\StdAccess")
                    If Len(sAccess) > 0 And Left(sTel, Len(sAccess)) = sAccess Then sTel = "+" & xLoc.Value("Country\Code") & Mid(sTel, Len(sAccess) + 1)
                End If
                Exit For
            Next
        End If

        Return "tel:" & Transform(sTel, gTransform2)
    End Function

    ' A change of a connection on an "OCG-<device>" monitor, sent as the matching CSTA event to the sessions that
    ' monitor the device.
    Public Sub ConnectionEvent(ByVal pEvent As dbPacket)
        On Error GoTo err_

        GoTo se_

err_:
        DealError(Err.Description & "  @  Sip.ConnectionEvent")
        Resume Next
se_:

        Dim sDevice As String = Mid(pEvent.Value("MonitorId"), 5)
        Dim sConnId As String = pEvent.Value("Id")
        Dim sState As String = UCase(pEvent.Value("Values\State"))
        Dim sLast As String = ""
        Dim sConn As String
        Dim sDev As String = "<deviceIdentifier>" & Xml(GetDeviceContext(sDevice)) & "</deviceIdentifier>"
        Dim sCalling As String = "<deviceIdentifier>" & Xml(GetDeviceContext(pEvent.Value("Values\Call\CallerContact\Tel"))) & "</deviceIdentifier>"
        Dim sCalled As String = "<deviceIdentifier>" & Xml(GetDeviceContext(pEvent.Value("Values\Call\CalledContact\Tel"))) & "</deviceIdentifier>"
        Dim sEvent As String

        If Len(sConnId) = 0 Then Exit Sub
        sConn = "<callID>" & Xml(sConnId) & "</callID><deviceID>" & Xml(GetDeviceContext(sDevice)) & "</deviceID>"

        SyncLock m_ConnStates
            m_ConnStates.TryGetValue(sConnId, sLast)
            If UCase(pEvent.Value("Command")) = "REMOVE" Or sState = "CLEARED" Then
                m_ConnStates.Remove(sConnId)
                sState = "CLEARED"
            ElseIf Len(sState) > 0 Then
                m_ConnStates(sConnId) = sState
            End If
        End SyncLock

        ' Only a change of state makes an event.
        If Len(sState) = 0 Or sState = sLast Then Exit Sub

        Select Case sState
            Case "DIALING"
                sEvent = "<OriginatedEvent><connection>" & sConn & "</connection><callingDevice>" & sDev & "</callingDevice><calledDevice>" & sCalled & "</calledDevice><localConnectionInfo>connected</localConnectionInfo><cause>newCall</cause></OriginatedEvent>"
            Case "RINGBACK"
                sEvent = "<DeliveredEvent><connection>" & sConn & "</connection><alertingDevice>" & sCalled & "</alertingDevice><callingDevice>" & sDev & "</callingDevice><calledDevice>" & sCalled & "</calledDevice><lastRedirectionDevice><notKnown/></lastRedirectionDevice><localConnectionInfo>connected</localConnectionInfo><cause>normal</cause></DeliveredEvent>"
            Case "RINGING"
                sEvent = "<DeliveredEvent><connection>" & sConn & "</connection><alertingDevice>" & sDev & "</alertingDevice><callingDevice>" & sCalling & "</callingDevice><calledDevice>" & sDev & "</calledDevice><lastRedirectionDevice><notKnown/></lastRedirectionDevice><localConnectionInfo>alerting</localConnectionInfo><cause>newCall</cause></DeliveredEvent>"
            Case "CONNECTED"
                If sLast = "HELD" Then
                    sEvent = "<RetrievedEvent><retrievedConnection>" & sConn & "</retrievedConnection><retrievingDevice>" & sDev & "</retrievingDevice><localConnectionInfo>connected</localConnectionInfo><cause>normal</cause></RetrievedEvent>"
                Else
                    sEvent = "<EstablishedEvent><establishedConnection>" & sConn & "</establishedConnection><answeringDevice>" & sCalled & "</answeringDevice><callingDevice>" & sCalling & "</callingDevice><calledDevice>" & sCalled & "</calledDevice><lastRedirectionDevice><notKnown/></lastRedirectionDevice><localConnectionInfo>connected</localConnectionInfo><cause>normal</cause></EstablishedEvent>"
                End If
            Case "HELD"
                sEvent = "<HeldEvent><heldConnection>" & sConn & "</heldConnection><holdingDevice>" & sDev & "</holdingDevice><localConnectionInfo>hold</localConnectionInfo><cause>normal</cause></HeldEvent>"
            Case "CLEARED"
                sEvent = "<ConnectionClearedEvent><droppedConnection>" & sConn & "</droppedConnection><releasingDevice>" & sDev & "</releasingDevice><localConnectionInfo>null</localConnectionInfo><cause>normalClearing</cause></ConnectionClearedEvent>"
            Case Else
                Exit Sub
        End Select

        ' The cross reference is the device short name, as MonitorStart answered and the sessions list it.
        sEvent = Replace(sEvent, "Event><", "Event xmlns='" & CstaNs & "'><monitorCrossRefID>" & Xml(sDevice) & "</monitorCrossRefID><", 1, 1)
        Signalling.RaiseConnEvent(UCDatabase.StringToPacket(sEvent))
    End Sub

End Module

''' <summary>
''' Hosts one PBX driver (IEquipment): loads it, drives it and relays its events to the server.
''' </summary>
Public Class EquipmentHost

    Public Config As New dbPacket
    Public WithEvents Devices As Entities = Nothing
    Public WithEvents Equipment As Interfaces.IEquipment = Nothing
    Public Connected As Boolean = False

    Public TrunkAccess As String = ""
    Public InternationalAccess As String = ""
    Public CountryCode As String = ""
    Public StdAccess As String = ""

    ' The driver's call ids mapped to the server's call ids
    Private Calls As New Dictionary(Of String, String)

    ' Load the Driver, Initialize and Connect it
    Public Sub Initalize(ByVal Packet As dbPacket)
        On Error GoTo PROC_ERR

        Dim sPbxType As String

        If Not Config.Valid Then Config = Packet

        ' Dialling codes come from the equipment, else from its location's country
        TrunkAccess = CStr(Config.Value("TrunkAccess"))
        InternationalAccess = CStr(Config.Value("InternationalAccess"))
        If Len(InternationalAccess) = 0 Then InternationalAccess = CStr(Config.Value("LocationArea\Country\InternationalAccess"))
        CountryCode = CStr(Config.Value("CountryCode"))
        If Len(CountryCode) = 0 Then CountryCode = CStr(Config.Value("LocationArea\Country\Code"))
        StdAccess = CStr(Config.Value("StdAccess"))
        If Len(StdAccess) = 0 Then StdAccess = CStr(Config.Value("LocationArea\Country\StdAccess"))

        ' Drop the old Driver
        If Equipment IsNot Nothing Then
            Equipment.Disconnect()
            Equipment = Nothing
        End If

        ' The driver <PbxType>.dll sits next to the exe and holds the class <PbxType>.Equipment
        sPbxType = CStr(Config.Value("PbxType"))
        Equipment = CreateNetObjectFrom(System.IO.Path.Combine(My.Application.Info.DirectoryPath, sPbxType & ".dll"), sPbxType & ".Equipment")
        If Equipment Is Nothing Then
            SendText("Driver not found: " & sPbxType)
            Exit Sub
        End If

        Equipment.Initialize(Config)
        Connect()

        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentHost.Initalize")
        Resume Next

    End Sub

    Public Sub Connect()
        On Error GoTo PROC_ERR

        If Equipment IsNot Nothing Then Equipment.Connect()

        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentHost.Connect")
        Resume Next

    End Sub

    Public Sub Disconnect()
        On Error GoTo PROC_ERR

        Connected = False
        If Equipment IsNot Nothing Then Equipment.Disconnect()

        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentHost.Disconnect")
        Resume Next

    End Sub

    Public Function GetDirectory() As dbResult
        On Error GoTo PROC_ERR

        If Equipment Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Equipment.GetDirectory()

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentHost.GetDirectory")
        Resume Next

    End Function

    ' Host the device on the server and monitor it on the PBX
    Public Sub MonitorDevice(ByVal Row As dbPacket)
        On Error GoTo PROC_ERR

        scSession.dbHost("DEVICE", "", New dbHosts(Row.Id & "=" & CStr(Row.Value("ShortName"))), Nothing, "Ignore")
        Equipment.Monitor(CStr(Row.Value("ShortName")), CStr(Row.Value("ClassType")))

        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentHost.MonitorDevice")
        Resume Next

    End Sub

    Public Sub UnmonitorDevice(ByVal Row As dbPacket)
        On Error GoTo PROC_ERR

        Equipment.Unmonitor(CStr(Row.Value("ShortName")))

        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentHost.UnmonitorDevice")
        Resume Next

    End Sub

    ' A command on an agent goes to the extension the agent is logged in on
    Public Sub AgentCheck(ByVal Packet As dbPacket)
        On Error GoTo PROC_ERR

        Dim Row As Entity = Devices("ShortName", CStr(Packet.Value("Device")))
        If Row Is Nothing Then Exit Sub
        If Len(Row.Value("_LoggedOn")) > 0 Then Packet.Value("Device") = Row.Value("_LoggedOn")

        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentHost.AgentCheck")
        Resume Next

    End Sub

    ' Driver Events (raised on pool threads)
    Public Sub EquipmentEvent(ByVal Packet As dbPacket) Handles Equipment.EquipmentEvent
        On Error GoTo PROC_ERR

        Dim Row As Entity
        Dim xValues As dbValues
        Dim sField As String

        SyncLock Me
            Select Case UCase(Packet.Value("Entity"))
                Case "EQUIPMENT"
                    Select Case UCase(Packet.Value("Event"))
                        Case "UPDATE"
                            Config.Value("State") = Packet.Value("Values\State")
                            Connected = (UCase(Packet.Value("Values\State")) = "CONNECTED")
                            scSession.dbSet("EQUIPMENT", New dbFilter("Id", Config.Id), New dbValues("State=" & CStr(Packet.Value("Values\State"))))

                            ' Monitor the devices once connected
                            If Connected Then
                                For Each xDevice As dbPacket In Devices
                                    If Not IsTrue(CStr(xDevice.Value("DontMonitor", "0"))) Then MonitorDevice(xDevice)
                                Next
                            End If

                        Case "INFORMATION"
                            SendText(CStr(Packet.Value("Values\Text")))

                        Case "ERROR"
                            SendText(CStr(Packet.Value("Text")))

                        Case "DIRECTORY"
                            If IsTrue(CStr(Config.Value("AutoCreate"))) Then CreateDevices(Packet)

                    End Select

                Case "DEVICE"
                    Row = Devices("ShortName", CStr(Packet.Value("Device")))
                    If Row Is Nothing Then Exit Sub

                    Select Case UCase(Packet.Value("Event"))
                        Case "UPDATE"
                            xValues = New dbValues
                            For Each sField In New String() {"State", "DndState", "ForwardState", "MessageState", "AgentState"}
                                If Len(Packet.Value(sField)) > 0 Then xValues.Value(sField) = Packet.Value(sField)
                            Next
                            scSession.dbSet("DEVICE", New dbFilter("Id", Row.Id), xValues)

                        Case "AGENTLOGIN", "AGENTLOGOUT"
                            ' The agent's own device remembers the extension it is on
                            Dim AgentRow As Entity = Devices("ShortName", CStr(Packet.Value("Agent")))
                            Dim sState As String = IIf(UCase(Packet.Value("Event")) = "AGENTLOGIN", "LOGGEDIN", "LOGGEDOUT")
                            If AgentRow IsNot Nothing Then
                                AgentRow.Value("_LoggedOn") = IIf(sState = "LOGGEDIN", Packet.Value("Device"), "")
                                scSession.dbSet("DEVICE", New dbFilter("Id", AgentRow.Id), New dbValues("AgentState=" & sState))
                            End If
                            scSession.dbSet("DEVICE", New dbFilter("Id", Row.Id), New dbValues("AgentState=" & sState & ",Agent=" & CStr(Packet.Value("Agent")) & ",AcdGroup=" & CStr(Packet.Value("AcdGroup"))))

                    End Select

                Case "CONNECTION"
                    Select Case UCase(Packet.Value("Event"))
                        Case "UPDATE", "REMOVE"
                            ConnectionEvent(Packet)
                    End Select

            End Select
        End SyncLock

        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentHost.EquipmentEvent")
        Resume Next

    End Sub

    ' Relay a driver connection as host events for the Connection and its Call
    Private Sub ConnectionEvent(ByVal Packet As dbPacket)
        On Error GoTo PROC_ERR

        Dim sKey As String = Config.Id & ":" & CStr(Packet.Value("Connection"))
        Dim sCall As String
        Dim sEvent As String = "UPDATE"
        Dim sCallEvent As String = "UPDATE"
        Dim con As Connection = Nothing
        Dim Row As Entity
        Dim xValues As New dbValues
        Dim xCall As New dbValues

        SyncLock Connections_Lock
            Connections.TryGetValue(sKey, con)
        End SyncLock

        If UCase(Packet.Value("Event")) = "REMOVE" Then
            ' The server removes the call with its last connection
            If con Is Nothing Then Exit Sub
            SyncLock Connections_Lock
                Connections.Remove(sKey)
            End SyncLock
            SendEvent("REMOVE", "CONNECTION", con.Id, Nothing)
            If Not CallInUse(CStr(con.Value("Call"))) Then Calls.Remove(CStr(con.Value("Call")))
            Exit Sub
        End If

        ' The driver raises its events on pool threads: EventNo keeps a connection's order
        If con IsNot Nothing AndAlso Val(Packet.Value("EventNo")) < Val(con.Value("_EventNo")) Then Exit Sub

        If con Is Nothing Then
            ' New Connection: a MakeCall from the server names the ids to use
            sEvent = "ADD"
            con = New Connection
            con.Created = Now
            con.Value("Id") = GetGuid()
            con.Value("Connection") = Packet.Value("Connection")
            con.Value("Device") = Packet.Value("Device")
            con.Value("EquipmentId") = Config.Id
            con.Value("Direction") = IIf(UCase(Packet.Value("State")) = "RINGING", "I", "O")
            Row = Devices("ShortName", CStr(Packet.Value("Device")))
            If Row IsNot Nothing Then
                con.Value("DeviceId") = Row.Id
                If Len(Row.Value("_NextConnectionId")) > 0 Then con.Value("Id") = GuidText(Row.Value("_NextConnectionId"))
                Row.Value("_NextConnectionId") = ""
            End If

            sCall = CStr(Packet.Value("Call"))
            If Len(sCall) = 0 Then sCall = CStr(Packet.Value("Connection"))
            con.Value("Call") = sCall
            If Not Calls.ContainsKey(sCall) Then
                sCallEvent = "ADD"
                Calls(sCall) = GetGuid()
                If Row IsNot Nothing AndAlso Len(Row.Value("_NextCallId")) > 0 Then Calls(sCall) = GuidText(Row.Value("_NextCallId"))
                If Row IsNot Nothing Then Row.Value("_NextCallId") = ""
                xCall.Value("HostId") = sCall
                xCall.Value("EquipmentId") = Config.Id
                xCall.Value("Direction") = con.Value("Direction")
                xCall.Value("State") = Packet.Value("State")
                xCall.Value("Start") = Now
            End If
            con.Value("CallId") = Calls(sCall)

            xValues.Value("HostId") = con.Value("Connection")
            xValues.Value("HostCallId") = sCall
            For Each sField As String In New String() {"CallId", "DeviceId", "EquipmentId", "Direction"}
                xValues.Value(sField) = con.Value(sField)
            Next
            xValues.Value("Start") = Now
            ' The connection's own number: the server builds its Contact from it
            xValues.Value("ContactTel") = con.Value("Device")

            SyncLock Connections_Lock
                Connections(sKey) = con
            End SyncLock
        End If
        con.Value("_EventNo") = Packet.Value("EventNo")

        ' Changed values go to the connection; numbers and trunk also to its call
        For Each sField As String In New String() {"State", "CallerTel", "CallerName", "CalledTel", "CalledName", "Trunk"}
            If Len(Packet.Value(sField)) > 0 AndAlso CStr(Packet.Value(sField)) <> CStr(con.Value(sField)) Then
                con.Value(sField) = Packet.Value(sField)
                xValues.Value(sField) = Packet.Value(sField)
                If sField <> "State" Then xCall.Value(Replace(Replace(sField, "Caller", "CallerContact\"), "Called", "CalledContact\")) = Packet.Value(sField)
            End If
        Next
        If xCall.Count > 0 Then
            xCall.Value("External") = IIf(Len(con.Value("Trunk")) > 0 Or Len(con.Value("CallerTel")) > MaxExtLength Or Len(con.Value("CalledTel")) > MaxExtLength, "1", "0")
            SendEvent(sCallEvent, "CALL", con.Value("CallId"), xCall)
        End If
        If xValues.Count > 0 Then SendEvent(sEvent, "CONNECTION", con.Id, xValues)

        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentHost.ConnectionEvent")
        Resume Next

    End Sub

    Private Function CallInUse(ByVal sCall As String) As Boolean
        SyncLock Connections_Lock
            For Each con As Connection In Connections.Values
                If con.Value("EquipmentId") = Config.Id AndAlso con.Value("Call") = sCall Then Return True
            Next
        End SyncLock
        Return False
    End Function

    ' "{AB...}" as the server keeps ids: "ab..."
    Private Function GuidText(ByVal sId As String) As String
        Return LCase(Replace(Replace(sId, "{", ""), "}", ""))
    End Function

    ' A host event: ADD and UPDATE set (or create) the entity, REMOVE deletes it
    Private Sub SendEvent(ByVal sEvent As String, ByVal sEntity As String, ByVal sId As String, ByVal xValues As dbPacket)
        On Error GoTo PROC_ERR

        Dim xPacket As New dbPacket("Packet")
        xPacket.Value("Event") = sEvent
        xPacket.Value("Entity") = sEntity
        xPacket.Value("Id") = sId
        xPacket.Value("Filter\Id") = sId
        If xValues IsNot Nothing Then xPacket.Append(xValues)
        scSession.Send(xPacket.OuterXml)

        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentHost.SendEvent")
        Resume Next

    End Sub

    ' Create the PBX's devices that the server does not have yet
    Private Sub CreateDevices(ByVal Packet As dbPacket)
        On Error GoTo PROC_ERR

        Dim xItem As dbPacket
        Dim sCategory As String
        Dim sClassType As String

        For Each sCategory In New String() {"Extensions=DE", "Groups=DG", "Trunks=DT", "Agents=DA"}
            sClassType = Mid(sCategory, InStr(sCategory, "=") + 1)
            sCategory = Left(sCategory, InStr(sCategory, "=") - 1)
            If Not Packet.SubPacket(sCategory).Valid Then Continue For

            For Each xItem In Packet.SubPacket(sCategory).SubPackets
                If Devices("ShortName", CStr(xItem.Value("ShortName"))) Is Nothing Then
                    Dim xValues As New dbValues
                    xValues.Value("ShortName") = xItem.Value("ShortName")
                    xValues.Value("Name") = xItem.Value("Name")
                    xValues.Value("ClassType") = sClassType
                    xValues.Value("EquipmentId") = Config.Id
                    scSession.dbCreate("DEVICE", xValues)
                End If
            Next
        Next

        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentHost.CreateDevices")
        Resume Next

    End Sub

    ' New devices are monitored at once
    Private Sub Devices_Added(ByVal sEntityId As String, ByVal _Entity As Entity) Handles Devices.Added
        On Error GoTo PROC_ERR

        If Connected Then MonitorDevice(_Entity)

        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentHost.Devices_Added")
        Resume Next

    End Sub

    Public Sub SendText(ByVal sText As String)
        On Error GoTo PROC_ERR

        Dim xValues As New dbValues
        xValues.Value("Text") = sText
        scSession.dbSet("EQUIPMENT", New dbFilter("Id", Config.Id), xValues)

        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentHost.SendText")
        Resume Next

    End Sub

End Class

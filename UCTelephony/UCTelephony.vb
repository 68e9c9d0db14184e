' Runs a telephony service that attaches to a service host session, keeps one EquipmentHost per
' switch record the host reports, and turns host requests on devices and connections into commands
' for the matching switch. Session callbacks tag each packet with Source, Category, Command or
' MonitorId and put it on qMaster, whose NextEvent handler sends it to SessionEvent, HostEvent,
' MonitorEvent or the Initialize and Quit commands, and returns HostEvent's result on the session
' for most host requests. Initialize must run first: it creates scSession, reads settings and
' starts the retry timer. The timer's callbacks share Equipments with the queue handler through
' locks on that dictionary, while Connections has its own lock object. Most routines trap errors
' with On Error, log them through DealError and carry on with Resume Next, so a failing statement
' is skipped instead of ending the routine.
Option Explicit On

Imports System.ServiceProcess
Imports UCClient

Module UCTelephony
    ' Globals
    Public WithEvents scSession As Session
    ''' <summary>
    ''' Every session, host and monitor event, and the Initialize command in debug mode, goes
    ''' through this queue, so qMaster_NextEvent is the one dispatch point for them.
    ''' </summary>
    Public WithEvents qMaster As New EventQueue(False)
    ''' <summary>
    ''' Keyed by the equipment record's Id. Adds, removes and the disconnect-all on DISCONNECTED
    ''' take SyncLock on this dictionary, and the retry timer uses Monitor.TryEnter on it, so all of
    ''' them contend for the same lock.
    ''' </summary>
    Public Equipments As New Dictionary(Of String, EquipmentHost)
    ''' <summary>
    ''' HostEvent only reads this map, looking up connections by Id and DeviceId; on DISCONNECTED it
    ''' is swapped for a new empty dictionary instead of being cleared.
    ''' </summary>
    Public Connections As New Dictionary(Of String, Connection)
    ''' <summary>
    ''' A separate object rather than the dictionary itself, so the lock stays the same even when
    ''' Connections is replaced with a new instance.
    ''' </summary>
    Public Connections_Lock As New Object
    ''' <summary>
    ''' Set by Initialize to the application folder with a trailing backslash.
    ''' </summary>
    Public CurrPath As String = ""
    Public gfrmDebug As frmDebug = Nothing
    ''' <summary>
    ''' Numbers this long or shorter count as internal extensions: ExternalNo and the FORWARD
    ''' feature leave them without any access prefix. Initialize replaces it with the
    ''' Machine\MaxExtLength setting.
    ''' </summary>
    Public MaxExtLength As Integer = 5

    ''' <summary>
    ''' Starts at load time, so the first automatic directory fetch comes on the first timer tick at
    ''' least 24 hours after start.
    ''' </summary>
    Private LastDirTime As DateTime = Now()
    ''' <summary>
    ''' Despite the name, its period comes from the Machine\RetryTimer setting, which defaults to
    ''' 60000 ms.
    ''' </summary>
    Private WithEvents Timer30 As Threading.Timer

    ' Starter (Main Module / Main Thread)
    <MTAThread()>
    Public Sub Main()
        ' Only the first argument is checked. With -debug, no service starts, so the form is
        ' opened and Initialize is queued here directly.
        On Error GoTo PROC_ERR

        ' Parameter has been processed, set running flag
        If My.Application.CommandLineArgs.Count > 0 AndAlso _
            My.Application.CommandLineArgs.Item(0) = "-debug" Then

            ' Startup debug mode
            ShowDebug()
            qMaster.EnqueueCommand("Initialize", "")

        Else

            ' Start Service 
            ServiceBase.Run(New BaseService)

        End If

        ' End of Sub
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  Main")
        ' Resume Next carries on after the failing statement, so a failure in the debug branch
        ' does not stop the process.
        Resume Next

    End Sub

    ' Show the Debug Screen
    Public Sub ShowDebug()
        ' ShowDialog blocks its thread until the form closes. The new thread is a foreground
        ' thread, so the process keeps running while the form is open even after Main returns.
        Dim thr As New Threading.Thread(AddressOf ShowDebugThread)
        thr.Start()
    End Sub
    Public Sub ShowDebugThread()
        Dim frmDebugNew As New frmDebug

        ' Show Debug Form
        frmDebugNew.ShowDialog()

    End Sub

    ' Exit the Control Set
    Public Sub Quit()
        On Error GoTo PROC_ERR

        ' No lock on Equipments is taken here, unlike the other loops over it.
        Dim eq As EquipmentHost

        ' Disconnect Equipments
        For Each eq In Equipments.Values
            eq.Disconnect()
        Next
        eq = Nothing

        ' Clear Exclusive Access Entry from Registry
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\UC\Exclusive", "Id", "")
        ' The Exclusive key's Id and Time values are overwritten with empty strings instead of
        ' being deleted.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\UC\Exclusive", "Time", "")

        ' Wait for the other Thread to Terminate
        Threading.Thread.Sleep(2000)

        ' End of Application
        End

        ' End of Sub
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  Quit")
        Resume Next

    End Sub

    ' Master Event Routine
    Private Sub qMaster_NextEvent(ByVal pEvent As dbPacket) Handles qMaster.NextEvent
        On Error GoTo PROC_ERR

        Dim xResult As dbResult

        ' The session handlers set Source to Host, Session or Monitor. Anything else, such as a
        ' command queued by EnqueueCommand, falls to Case Else and is chosen by its Command. UCase
        ' makes the match case-insensitive.
        Select Case UCase(pEvent.Value("Source"))

            Case "SESSION"
                SessionEvent(CStr(pEvent.Value("Category")), CStr(pEvent.Value("Command")), pEvent)

            Case "HOST"
                xResult = HostEvent(CStr(pEvent.Value("Category")), CStr(pEvent.Value("Command")), pEvent)

                ' SET, CREATE and DELETE get no reply. Every other host request is answered with
                ' HostEvent's result, tagged with the request's HostRequestId so the host can
                ' match it.
                Select Case UCase(pEvent.Value("Command"))
                    Case "SET", "CREATE", "DELETE"

                    Case Else
                        scSession.Send(xResult, CStr(pEvent.Value("HostRequestId")), CStr(pEvent.Value("Command")))
                End Select


            Case "MONITOR"
                MonitorEvent(CStr(pEvent.Value("MonitorId")), CStr(pEvent.Value("Command")), pEvent)

            Case Else
                Select Case UCase(pEvent.Value("Command"))
                    Case "INITIALIZE"
                        Initialize()

                    ' PING is accepted and needs no action.
                    Case "PING"

                    Case "QUIT"
                        Quit()

                End Select

        End Select

        ' End of Sub
        '
PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  qMaster_NextEvent")
        Resume Next

    End Sub

    ' Initialize Telephony Service
    Public Sub Initialize()
        On Error GoTo PROC_ERR

        Dim lPort As Integer
        Dim sArg As String
        Dim lTimer As Integer

        ' Load Registry Settings
        LoadSettings("")

        ' Load Command Line Arguments
        For Each sArg In My.Application.CommandLineArgs
            ' Each argument becomes a key and value. For -Port=21051, InStr finds "=" at 6, the
            ' key "-Port" loses its hyphen to become "Port", and the value is "21051". An argument
            ' without "=", such as -debug, matches the appended "=" and gets an empty value.
            ' Replace removes every hyphen in the key, not only the leading one. The values are
            ' written into xMachineSettings after LoadSettings has run.
            xMachineSettings.Value(Replace(Left(sArg, InStr(sArg & "=", "=") - 1), "-", "")) = Mid(sArg, InStr(sArg & "=", "=") + 1)
        Next

        ' Start working directory
        CurrPath = My.Application.Info.DirectoryPath & "\"

        ' Connect to Service Host
        scSession = New UCClient.Session

        ' Connect to Service Host
        lPort = CInt(Val(GetSetting("Machine\Port", "21050")))
        ' The address is built as "server:port". Val gives 0 for a port setting that is not a
        ' number.
        scSession.AutoConnectService(GetSetting("Machine\Server", "255.255.255.255") & ":" & lPort, "UC Telephony", "SVC", "")

        ' Get Number of Digits in an EXT
        MaxExtLength = CInt(Val(GetSetting("Machine\MaxExtLength", "5")))

        ' Start Timers
        lTimer = CInt(Val(GetSetting("Machine\RetryTimer", "60000")))
        ' The first callback comes one period after start, then one every period, on thread-pool
        ' threads. The callbacks can therefore run at the same time as the queue handler, which is
        ' why Timer30_Timer only tries for the lock.
        Timer30 = New Threading.Timer(AddressOf Timer30_Timer, Nothing, lTimer, lTimer)

        ' End of Sub
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  Initialize")
        Resume Next

    End Sub

    ' Equipment Retry Timer
    Public Sub Timer30_Timer(ByVal state As Object)
        On Error GoTo PROC_ERR

        Dim Equipment As EquipmentHost
        Dim bDirDone As Boolean = False

        ' A callback that finds the list busy (an earlier one still running, or the master routine
        ' changing it) skips this tick.
        If Not Threading.Monitor.TryEnter(Equipments) Then Exit Sub
        For Each Equipment In Equipments.Values
            ' Empty entries in the dictionary are skipped.
            If Equipment Is Nothing Then Continue For

            If Not Equipment.Connected Then

                ' Recycle Equipment Connection
                Equipment.Disconnect()
                ' A disconnected switch is dropped and reopened after three seconds. The lock on
                ' Equipments is held throughout, so each switch that needs recycling holds the
                ' lock for at least three seconds.
                Threading.Thread.Sleep(3000)
                Equipment.Connect()

            ElseIf DateDiff(DateInterval.Hour, LastDirTime, Now) >= 24 Then

                ' Get Equipment Directory
                If IsTrue(CStr(Equipment.Config.Value("AutoCreate"))) Then
                    ' One timestamp covers all switches; it is reset once every switch due has
                    ' fetched.
                    bDirDone = True
                    Equipment.GetDirectory()
                End If

            End If
        Next
        If bDirDone Then LastDirTime = Now()
        Threading.Monitor.Exit(Equipments)

        ' End of Sub
        '
PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  Timer30_Timer")
        Resume Next

    End Sub

    ' Service Event Routines
    Private Sub scSession_AsyncEvent(ByVal sEventCategory As String, ByVal sEventName As String, ByVal xPacket As UCClient.dbPacket) Handles scSession.AsyncEvent
        On Error GoTo PROC_ERR

        If xPacket Is Nothing Then
            Exit Sub
        End If

        ' An empty event name marks a host request, whose packet already carries its own Command.
        ' A named event, such as CONNECTED or DISCONNECTED, is a session state change and its name
        ' becomes the Command.
        If Len(sEventName) = 0 Then
            xPacket.Value("Source") = "Host"
        Else
            xPacket.Value("Source") = "Session"
            xPacket.Value("Command") = sEventName
        End If
        xPacket.Value("Category") = sEventCategory

        ' Queued rather than handled here, so the work happens through qMaster_NextEvent together
        ' with all other events.
        qMaster.EnqueuePacket(xPacket)

        ' End of Sub
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  scSession_AsyncEvent")
        Resume Next

    End Sub

    Private Sub scSession_AsyncMonitor(ByVal sMonitorId As String, ByVal sEventName As String, ByVal xPacket As UCClient.dbPacket) Handles scSession.AsyncMonitor
        On Error GoTo PROC_ERR

        If xPacket Is Nothing Then Exit Sub

        ' MonitorEvent acts only on the EquipList monitor, which SessionEvent registers on
        ' CONNECTED.
        xPacket.Value("Source") = "Monitor"
        xPacket.Value("MonitorId") = sMonitorId
        xPacket.Value("Command") = sEventName

        qMaster.EnqueuePacket(xPacket)

        ' End of Sub
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  scSession_AsyncMonitor")
        Resume Next

    End Sub

    Private Sub SessionEvent(ByVal sEventCategory As String, ByVal sCmd As String, ByVal xPacket As UCClient.dbPacket)
        On Error GoTo PROC_ERR

        ' Only equipment with ClassType EP is requested; an exclusive id narrows this further.
        Dim xFilter As New dbFilter("ClassType=EP")
        Dim xResult As dbResult

        Select Case sCmd
            Case "CONNECTED"
                Dim sId As String
                Dim sIdFilter As String

                ' Get Process Name
                sId = UCase(FileEnd(Windows.Forms.Application.ExecutablePath))
                sId = Left(sId, InStr(sId & ".", ".") - 1)

                ' Check for Exclusive Id
                sIdFilter = Mid(Command(), InStr(Command() & "-id=", "-id=", CompareMethod.Text) + 4)
                sIdFilter = Left(sIdFilter, InStr(sIdFilter & " ", " ") - 1)

                If Len(sIdFilter) > 0 Then xFilter.Add("Id", sIdFilter)
                ' Registers the monitor named EquipList. Its later ADD, UPDATE and REMOVE events
                ' come back through scSession_AsyncMonitor, while the current records come back
                ' now in the result's Entities rows.
                xResult = scSession.dbMonitor("EQUIPMENT", "EquipList", xFilter, _
                                        New dbEvents("All,LocationArea\All"), _
                                        New dbFields("All,LocationArea\All"), _
                                        New dbOptions("SendValues"))


                ' When the equipment list cannot be obtained, the session is closed instead of
                ' running with no switches.
                If Not xResult.Success Then
                    scSession.Disconnect()
                Else
                    Dim Row As dbRow

                    ' Launch All Equipments
                    For Each Row In xResult.Rows("Entities")
                        EquipmentUpdate(Row)
                    Next
                End If

            Case "DISCONNECTED"
                ' On disconnect every switch is disconnected and all switch and connection tracking
                ' is dropped; the next CONNECTED rebuilds the switch list from the monitor result.
                SyncLock Equipments
                    For Each eq As EquipmentHost In Equipments.Values
                        eq.Disconnect()
                    Next
                    Equipments.Clear()
                End SyncLock
                ' Replaced without taking Connections_Lock. A reader already inside the lock keeps
                ' walking the old dictionary, and later readers see the empty one.
                Connections = New Dictionary(Of String, Connection)

        End Select

        ' End of Sub
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  SessionEvent")
        Resume Next

    End Sub

    ''' <summary>
    ''' The result is what qMaster_NextEvent sends back. It is Nothing for a missing packet and for
    ''' SET, which leaves through Exit Function.
    ''' </summary>
    Private Function HostEvent(ByVal sEventCategory As String, ByVal sCmd As String, ByVal xPacket As UCClient.dbPacket) As UCClient.dbResult
        On Error GoTo PROC_ERR

        Dim Equipment As EquipmentHost = Nothing
        Dim Row As Entity
        Dim con As Connection
        Dim oConn As Connection
        Dim oConsult As Connection
        Dim xPacket2 As dbPacket
        Dim xResult As dbResult = Nothing
        Dim sDeviceId As String = ""
        Dim sConnId As String = ""
        Dim sConsultId As String = ""
        Dim sDest As String = ""
        Dim sDestName As String = ""


        ' The packet sent to the switch is built separately from the host request, so that device
        ' and connection ids can be swapped for the switch's own names and numbers.
        xPacket2 = New dbPacket

        ' Check for No Parameters
        If xPacket Is Nothing Then
            Return Nothing
        End If

        Select Case UCase(xPacket.Value("Entity"))
            Case "EQUIPMENT"
                Select Case UCase(xPacket.Value("Command"))
                    Case "DIRECTORY"
                        ' The dictionary indexer throws for an unknown Id. Resume Next then
                        ' continues at the next line with Equipment still Nothing, so the reply is
                        ' NOENTITY.
                        Equipment = Equipments(xPacket.Value("Id"))
                        If Equipment Is Nothing Then
                            xResult = New dbResult("FAILURE", "NOENTITY")
                        Else
                            ' A successful directory is passed to the switch's own EquipmentEvent
                            ' as a Directory event. The reply is SUCCESS whether or not the fetch
                            ' worked.
                            xResult = Equipment.GetDirectory()
                            If xResult.Success Then
                                xResult.Packet.Value("Entity") = "EQUIPMENT"
                                xResult.Packet.Value("Event") = "Directory"
                                Equipment.EquipmentEvent(xResult.Packet)
                            End If
                            xResult = New dbResult("SUCCESS")
                        End If

                End Select

            Case "DEVICE"
                Row = Nothing
                sDeviceId = xPacket.Value("Id")

                ' Find Device
                For Each Equipment In Equipments.Values
                    Row = Equipment.Devices.Item(sDeviceId)
                    If Row IsNot Nothing Then
                        Exit For
                    End If
                Next

                ' Check for No Parameters
                If Row Is Nothing Then
                    Return New dbResult("FAILURE", "NOENTITY")
                End If

                xPacket2.Value("Command") = xPacket.Value("Command")
                ' The switch is addressed by the device's ShortName, not its host Id, and the
                ' destination is made diallable by ExternalNo.
                xPacket2.Value("Device") = Row.Value("ShortName")
                xPacket2.Value("Connection") = xPacket.Value("ConnectionId")
                sDest = CStr(xPacket.Value("Destination"))
                xPacket2.Value("Destination") = ExternalNo(sDest, Equipment)


                Select Case UCase(xPacket.Value("Command"))
                    Case "SET"
                        ' Changes lists the names of the changed fields. DontMonitor switches
                        ' monitoring according to the device's current value, and UserState or
                        ' AbsenceText changes become one UserState feature command.
                        If InStr(CStr(xPacket.Value("Changes")), "DontMonitor", CompareMethod.Text) > 0 Then
                            If IsTrue(CStr(Row.Value("DontMonitor", "0"))) Then
                                Equipment.UnmonitorDevice(Row)
                            Else
                                Equipment.MonitorDevice(Row)
                            End If
                        End If

                        If InStr(CStr(xPacket.Value("Changes")), "UserState", CompareMethod.Text) > 0 Or InStr(CStr(xPacket.Value("Changes")), "AbsenceText", CompareMethod.Text) > 0 Then
                            xPacket2.Value("Feature") = "UserState"
                            xPacket2.Value("UserState") = xPacket.Value("Values\UserState")
                            xPacket2.Value("AbsenceText") = xPacket.Value("Values\AbsenceText")

                            Equipment.Equipment.FeatureCommand(xPacket2)
                        End If

                        Exit Function

                    Case "MAKECALL"
                        ' The ids the host chose for the new call, and the time they were set, are
                        ' stored on the device row before the switch is told to dial.
                        Row.Value("_NextConnectionId") = xPacket.Value("NewConnectionId")
                        Row.Value("_NextCallId") = xPacket.Value("NewCallId")
                        Row.Value("_NextConnectionTime") = Now()
                        Equipment.AgentCheck(xPacket2)
                        xResult = Equipment.Equipment.ConnectionCommand(xPacket2)

                    Case "AGENTLOGIN", "AGENTLOGOUT", "AGENTSTATE"
                        xPacket2.Value("Agent") = xPacket.Value("Agent")
                        xPacket2.Value("AgentState") = xPacket.Value("AgentState")
                        xPacket2.Value("Reason") = xPacket.Value("Reason")
                        xPacket2.Value("AcdGroup") = xPacket.Value("AcdGroup")
                        xPacket2.Value("PIN") = xPacket.Value("PIN")
                        xResult = Equipment.Equipment.AgentCommand(xPacket2)


                    Case "FEATURE"
                        xPacket2.Value("Feature") = xPacket.Value("Feature")
                        xPacket2.Value("State") = xPacket.Value("State")
                        Equipment.AgentCheck(xPacket2)

                        Select Case UCase(xPacket2.Value("Feature"))
                            ' Forward targets longer than an extension get the trunk prefix unless
                            ' they already have it or start with "*". With MaxExtLength 5 and
                            ' TrunkAccess 9, "5551234" becomes "95551234", while "92345" and "*72"
                            ' stay as they are. ExternalNo is not used here.
                            Case "FORWARD"
                                sDest = CStr(xPacket.Value("State"))
                                If Len(sDest) > MaxExtLength _
                                                    AndAlso Left(sDest, Len(Equipment.TrunkAccess)) <> Equipment.TrunkAccess _
                                                    AndAlso Left(sDest, 1) <> "*" Then
                                    sDest = Equipment.TrunkAccess & sDest
                                End If
                                xPacket2.Value("State") = sDest

                            Case "USERSTATE"
                                xPacket2.Value("AbsenceText") = xPacket.Value("AbsenceText")

                        End Select
                        xResult = Equipment.Equipment.FeatureCommand(xPacket2)

                    Case Else
                        Equipment.AgentCheck(xPacket2)
                        xResult = Equipment.Equipment.ConnectionCommand(xPacket2)

                End Select

                ' Check if operation is not supported
                If xResult.ErrorCode = "COMMANDNOTSUPPORTED" Then

                    Select Case UCase(xPacket.Value("Command"))

                        Case "PICKUP"

                            ' Add the other party as Monitored Party
                            sDestName = CStr(Row.Value("ShortName"))
                            If Len(xPacket.Value("NewDestination")) > 0 Then
                                sDestName = ExternalNo(CStr(xPacket.Value("NewDestination")), Equipment)
                            End If

                            ' Find the Pick Up Connection
                            sDest = CStr(xPacket.Value("Destination"))
                            ' Destination is the ShortName of the ringing device. The first
                            ' tracked connection whose DeviceId matches that device's Id is the
                            ' one deflected.
                            Row = Equipment.Devices("ShortName", sDest)
                            xPacket2 = Nothing
                            sDeviceId = Row.Id
                            SyncLock Connections_Lock

                                For Each con In Connections.Values

                                    If con.Value("DeviceId") = sDeviceId Then

                                        xPacket2 = New dbPacket
                                        xPacket2.Value("Command") = "DEFLECT"
                                        xPacket2.Value("Destination") = sDestName           ' Required
                                        xPacket2.Value("Connection") = con.Value("Connection")
                                        xPacket2.Value("Device") = sDest

                                        Exit For
                                    End If
                                Next

                            End SyncLock

                            ' Ok, if found
                            If xPacket2 IsNot Nothing Then
                                ' When no connection is ringing at the target device, the original
                                ' COMMANDNOTSUPPORTED result is returned unchanged.
                                xResult = Equipment.Equipment.ConnectionCommand(xPacket2)
                            Else
                                ' No PickUp Device
                                Return xResult
                            End If

                    End Select

                End If

            Case "CONNECTION"
                con = Nothing
                oConn = Nothing
                oConsult = Nothing
                sConnId = xPacket.Value("Id")
                sConsultId = xPacket.Value("ConsultId")
                ' A 38-character id, such as a braced GUID, loses its braces and is lowercased,
                ' giving the 36-character form that Connection.Id is compared against.
                If Len(sConnId) = 38 Then sConnId = LCase(Mid(sConnId, 2, 36))
                If Len(sConsultId) = 38 Then sConsultId = LCase(Mid(sConsultId, 2, 36))

                ' Find Channel
                SyncLock Connections_Lock
                    ' One pass finds both the connection and its consultation connection. If
                    ' several entries share an Id, the last one found is used.
                    For Each oItem As Connection In Connections.Values
                        If oItem.Id = sConnId Then oConn = oItem
                        If Len(sConsultId) > 0 And oItem.Id = sConsultId Then oConsult = oItem
                    Next
                End SyncLock

                ' Check for No Parameters
                If oConn Is Nothing Then
                    Return New dbResult("FAILURE", "NOENTITY")
                Else
                    ' The connection's EquipmentId chooses the switch. If that switch has since
                    ' been removed, the reply is NOTAVAILABLE.
                    If Equipments.TryGetValue(oConn.Value("EquipmentId"), Equipment) = False Then
                        Return New dbResult("FAILURE", "NOTAVAILABLE")
                    End If

                End If

                xPacket2.Value("Command") = xPacket.Value("Command")
                xPacket2.Value("Device") = oConn.Value("Device")
                xPacket2.Value("Connection") = oConn.Value("Connection")
                If oConsult IsNot Nothing Then
                    xPacket2.Value("Consultation") = oConsult.Value("Connection")
                End If
                sDest = CStr(xPacket.Value("Destination"))
                xPacket2.Value("Destination") = ExternalNo(sDest, Equipment)
                xPacket2.Value("DTMF") = xPacket.Value("DTMF")

                ' When the command starts a new connection, the device owning the current
                ' connection gets the new ids the same way MAKECALL stores them.
                If Len(xPacket.Value("NewConnectionId")) > 0 Then
                    Row = Nothing
                    For Each eq As EquipmentHost In Equipments.Values
                        Row = eq.Devices.Item(oConn.Value("DeviceId"))
                        If Row IsNot Nothing Then
                            Row.Value("_NextConnectionId") = xPacket.Value("NewConnectionId")
                            Row.Value("_NextCallId") = xPacket.Value("NewCallId")
                            Row.Value("_NextConnectionTime") = Now()
                            Exit For
                        End If
                    Next
                End If

                Equipment.AgentCheck(xPacket2)
                xResult = Equipment.Equipment.ConnectionCommand(xPacket2)

        End Select

        ' Exit with Results
        Return xResult

        ' End of Function
        '
PROC_EXIT:
        Exit Function

PROC_ERR:
        DealError(Err.Description & "  @  SessionEvent")
        Resume Next

    End Function

    ' Returns an External TrunkAccess Diallable Telephone Number
    Public Function ExternalNo(ByVal sDest As String, ByVal eq As EquipmentHost) As String
        On Error GoTo PROC_ERR

        ' Extensions and star codes go through unchanged, for example "1234" or "*72".
        If Len(sDest) <= MaxExtLength OrElse Left(sDest, 1) = "*" Then
            Return sDest

        ElseIf Left(sDest, 1) = "+" Then
            sDest = eq.InternationalAccess & Mid(sDest, 2)
        End If
        sDest = DigitsOnly(sDest, False)
        ' A number in the switch's own country loses the international prefix and country code and
        ' gets the long-distance prefix instead. With InternationalAccess 011, CountryCode 1 and
        ' StdAccess 1, "01112125550100" becomes "12125550100".
        If Left(sDest, Len(eq.InternationalAccess & eq.CountryCode)) = eq.InternationalAccess & eq.CountryCode Then
            sDest = Mid(sDest, Len(eq.InternationalAccess & eq.CountryCode) + 1)
            If Left(sDest, Len(eq.StdAccess)) <> eq.StdAccess Then
                sDest = eq.StdAccess & sDest
            End If
        End If

        ' sDestType records which prefix the number now starts with. It stays StdAccess unless the
        ' number begins with InternationalAccess.
        Dim sDestType As String = eq.StdAccess
        If Left(sDest, Len(eq.InternationalAccess)) = eq.InternationalAccess Then sDestType = eq.InternationalAccess

        ' An empty sDestType is treated as a local call. For CountryCode 1, any trunk prefix is
        ' removed and a 10-digit number gets a leading 1. With TrunkAccess 9, "2125550100" becomes
        ' "912125550100".
        If Len(sDestType) = 0 Then
            ' Local Call

            If eq.CountryCode = "1" Then
                ' Convert Local Numbers to 10 Digits on Monitors
                If (Len(eq.TrunkAccess) > 0) AndAlso (Left(sDest, Len(eq.TrunkAccess)) = eq.TrunkAccess) Then
                    sDest = Mid(sDest, Len(eq.TrunkAccess) + 1)
                End If
                If Len(sDest) = 10 Then
                    sDest = "1" & sDest
                End If
            End If

            sDest = eq.TrunkAccess & sDest

        ElseIf eq.TrunkAccess = Left(sDestType, Len(eq.TrunkAccess)) Then
            ' Already has a TrunkAccess plus Int'l or Std

            If Left(sDest, Len(eq.TrunkAccess & eq.InternationalAccess)) <> eq.TrunkAccess & eq.InternationalAccess Then
                sDest = eq.TrunkAccess & sDest
            End If

        ElseIf Left(sDest, Len(eq.TrunkAccess)) <> eq.TrunkAccess Then
            ' Add TrunkAccess to Int'l or LD Call
            sDest = eq.TrunkAccess & sDest

        ElseIf eq.TrunkAccess = "0" And eq.CountryCode = "39" Then
            ' Italy only - redial Ints as Int'l calls
            sDest = eq.TrunkAccess & sDest

        End If

        Return sDest

PROC_EXIT:
        Exit Function

PROC_ERR:
        DealError(Err.Description & "  @  ExternalNo")
        Resume Next

    End Function

    Private Sub MonitorEvent(ByVal sMonitorId As String, ByVal sEventName As String, ByVal xPacket As UCClient.dbPacket)
        On Error GoTo PROC_ERR

        ' Process Monitor Outcomes
        If sMonitorId = "EquipList" Then
            If sEventName = "ADD" Then
                ' Add the Equipment Driver
                EquipmentUpdate(xPacket.SubPacket("Values", False))
            ElseIf sEventName = "UPDATE" Then
                ' Update the Equipment Driver
                EquipmentUpdate(xPacket.SubPacket("Values", False))
            ElseIf sEventName = "REMOVE" Then
                ' Remove the Equipment Driver
                EquipmentRemove(CStr(xPacket.Value("Id")))
            End If
        End If

        ' End of Sub
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  MonitorEvent")
        Resume Next

    End Sub

    Private Sub EquipmentUpdate(ByVal Packet As dbPacket)
        On Error GoTo PROC_ERR

        Dim bReconnect As Boolean = False
        Dim Equipment As EquipmentHost

        ' Equipment already exists?
        If Equipments.ContainsKey(Packet.Id) Then
            Equipment = Equipments(Packet.Id)

            ' Check for Major Changes
            If Equipment.Config.Value("PbxType") <> Packet.Value("PbxType") Then bReconnect = True
            If Equipment.Config.Value("Ip") <> Packet.Value("Ip") Then bReconnect = True

            ' Update Configuration
            Equipment.Config.Merge(Packet, False)

            ' Reconnect Equipment
            If bReconnect Then Equipment.Initalize(Packet)

            ' End of Subroutine
            Exit Sub
        End If

        ' New Equipment

        ' Create Equipment Entity Driver
        Equipment = New EquipmentHost


        ' Request Exclusive Ownership of Equipment
        scSession.dbHost("EQUIPMENT", "", New dbHosts(Packet.Value("Id") & "="), Nothing, "Ignore")

        ' Load database with Equipment Devices
        Equipment.Devices = scSession.dbGetEntities("DEVICE", New dbFilter("EquipmentId", Packet.Value("Id")), New dbFields("All,State"), True)
        Equipment.Devices.Packet.Sort("ShortName", True)

        ' Add the Driver
        SyncLock (Equipments)
            Equipments.Add(Packet.Id, Equipment)
        End SyncLock

        ' Connect Equipment Device
        Equipment.Initalize(Packet)

        ' End of Sub
        '
PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentChange")
        Resume Next

    End Sub

    Private Sub EquipmentRemove(ByVal sId As String)
        On Error GoTo PROC_ERR

        ' Equipment already exists?
        If Equipments.ContainsKey(sId) Then
            ' An unknown Id does nothing. The device list is disposed and cleared before the
            ' switch is removed under the same lock the timer and DISCONNECTED use.
            Dim Equipment As EquipmentHost = Equipments(sId)

            ' Remove and Dispose of Equipment
            If Equipment.Devices IsNot Nothing Then
                Equipment.Devices.Dispose()
                Equipment.Devices = Nothing
            End If

            ' Remove the Driver
            SyncLock Equipments
                Equipments.Remove(sId)
            End SyncLock
        End If

        ' End of Sub
        '
PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  EquipmentRemove")
        Resume Next

    End Sub
    
End Module

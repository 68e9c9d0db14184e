' Drives a telephone switch over a TCP session by building tagged binary requests with csPack,
' length-prefixing them in S5Send and reading framed replies back in m_Session_AsyncData. Incoming
' frames go through CstaReceived and ParseCsta into ProcessCsta, which turns them into device,
' connection and equipment events posted on the thread pool. Commands record an invoke id in
' Requests as "Kind:Device" so ProcessResponse can match each reply to the request that caused it.
' After login, the directory queue ("ETG") is worked through one request at a time, and only then
' are the Monitor and Snapshot calls that were queued in the meantime sent. Calls are tracked in
' the Connections array, which PostConnectionEvent keeps in step with the events it raises.
Imports System.Text
Public Class Equipment
    Implements UCClient.Interfaces.IEquipment


    ''' <summary>
    ''' Maps the monitor id the switch returns for a MonitorStart to the device it watches.
    ''' ProcessResponse fills and clears it, and ProcessCsta and Unmonitor read it, always under
    ''' SyncLock on the dictionary.
    ''' </summary>
    Private Monitors As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Maps each registered invoke id to "Kind:Device" text, for example 17 -&gt; "Monitor:201".
    ''' NextInvokeId adds entries, and ProcessResponse removes the entry when it consumes the
    ''' matching reply.
    ''' </summary>
    Public Requests As New Dictionary(Of Integer, String)
    Private WithEvents m_Session As UCClient.ClientTcpSession
    Private m_UseMux As Boolean = False
    Private m_Ip As String = ""
    Private m_Dir As New UCClient.dbPacket
    Private m_Port As Integer
    Private m_Quit As Boolean = False
    Private m_KeepAlive As Integer = 0

    ''' <summary>
    ''' Receive buffer for partial frames. m_BufferLen, not the array size, gives the count of valid
    ''' bytes, because the array can be one element longer than the data it holds.
    ''' </summary>
    Dim m_Buffer(0) As Byte
    Dim m_BufferLen As Integer = 0

    ''' <summary>
    ''' Lock object that makes ProcessCsta handle one parsed message at a time when data arrives on
    ''' several threads.
    ''' </summary>
    Dim EventSynch As New Object
    ''' <summary>
    ''' Caller number that ProcessCsta blanks out of connection events, read from the TrunkAccess
    ''' configuration value in Initialize.
    ''' </summary>
    Dim TrunkAccess As String = ""


    Dim m_ConsultCalls As New UCClient.dbPacket


    ''' <summary>
    ''' Default absence texts that FeatureCommand USERSTATE uses when the request gives no
    ''' AbsenceText for BUSY or AWAY.
    ''' </summary>
    Private m_UserBusy As String = "In a meeting", m_UserAway As String = "Out of office"
    ''' <summary>
    ''' Target sent with RECORDSTART and RECORDSTOP. GetProperty reports Recording=1 whenever this
    ''' is not empty.
    ''' </summary>
    Private m_VM As String = "500"

    ''' <summary>
    ''' Selector values for escape directory requests. GetDirectoryCustom uses dirWhoAmi for "I" and
    ''' dirVersion for "V".
    ''' </summary>
    Private Const dirExtension = 2
    Private Const dirTrunkGroup = 4
    Private Const dirGroup = 5
    Private Const dirDoorphone = 10
    Private Const dirVmGroup = 11
    Private Const dirVersion = 14
    Private Const dirWhoAmi = 20
    Private Const dirVm = 24
    Private mrSend As New Object 'used to synchronize the sending of messages

    ' for the interface
    Public Connections(0) As Connection

    ''' <summary>
    ''' Shared sequence number for every posted event. It counts up to 100000 and then wraps back to
    ''' 1.
    ''' </summary>
    Private EventNo As Integer = 0
    Protected m_Id As String = ""
    Public m_Debug As Integer = 0
    Public m_DebugDir As String = ""
    Friend m_Config As New UCClient.dbPacket
    ''' <summary>
    ''' True while a monitor request or the directory fetch is outstanding. Monitor calls made then
    ''' are appended to MonitorTodo as "device,class;" and are sent one by one through
    ''' Monitor("#Next").
    ''' </summary>
    Private MonitorWait As Boolean = False
    Private MonitorTodo As String = ""

    ''' <summary>
    ''' Works like MonitorWait for Snapshot, queuing devices as "device;" in SnapshotTodo. While it
    ''' is True, SendStatusMessage also sends nothing.
    ''' </summary>
    Private SnapshotWait As Boolean = False
    Private SnapshotTodo As String = ""

    ''' <summary>
    ''' Hands the packet to the config form through ConfigTemp, shows the form modally, and returns
    ''' whatever ConfigTemp holds once the form closes.
    ''' </summary>
    Public Function Configure(ByVal Config As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IEquipment.Configure
        On Error GoTo ErrorHandler

        Dim frmConfig As New frmConfig
        ConfigTemp = Config

        frmConfig.ShowDialog()

        Return New UCClient.dbResult("SUCCESS", ConfigTemp)

ErrorHandler:
        DealError(Err.Description & " @ Configure")
        Resume Next

    End Function

    ''' <summary>
    ''' Reads the host, port and mux setting from m_Config, which Initialize must have set, and
    ''' opens the TCP session. It returns PENDING because the outcome arrives later as a CONNECTED
    ''' or CONNECTIONFAILED AsyncEvent.
    ''' </summary>
    Public Function Connect() As UCClient.dbResult Implements UCClient.Interfaces.IEquipment.Connect
        On Error GoTo ErrorHandler

        Dim pActions As New UCClient.dbPacket

        m_UseMux = IsTrue(m_Config.Value("UseMUX", "0"))
        m_Ip = Trim(m_Config.Value("Ip", ""))
        ' PanaPort defaults to 33332 when UseMUX is true and to 33333 otherwise.
        m_Port = Val(m_Config.Value("PanaPort", IIf(m_UseMux, "33332", "33333")))
        ' A port given inside Ip takes precedence over PanaPort: "host:4000" gives m_Ip "host" and
        ' m_Port 4000.
        If InStr(m_Ip, ":") > 0 Then
            m_Port = Val(Mid(m_Ip, InStr(m_Ip, ":") + 1))
            m_Ip = Left(m_Ip, InStr(m_Ip, ":") - 1)
        End If

        m_Session = New UCClient.ClientTcpSession(m_Ip, m_Port, "Connect", UCClient.TcpSession.ClientSessionType.Binary)

        PostEquipmentInformation("Connecting to " & m_Ip & ":" & m_Port)
        Return New UCClient.dbResult("PENDING")
ErrorHandler:
        DealError(Err.Description & " @ Connect")
        Resume Next

    End Function

    ''' <summary>
    ''' Keep-alive loop run on a pool thread. It sends a status message every 30 seconds. state
    ''' carries the login generation number taken from m_KeepAlive, so incrementing that counter, or
    ''' setting m_Quit, stops the worker after its current sleep.
    ''' </summary>
    Public Sub KeepAlive_Worker(ByVal state As [Object])

        On Error GoTo ErrorHandler

        Dim sText As String = Space(100)


        ' A worker ends once the session is down, or once a later login has started its own.
        While Not m_Quit And CInt(state) = m_KeepAlive
            SendStatusMessage()

            System.Threading.Thread.Sleep(30000)
        End While

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ KeepAlive_Worker")
        Resume Next

    End Sub

    ''' <summary>
    ''' Sends the stop message before closing the socket, so the switch is told while the link is
    ''' still open. Setting m_Quit ends the keep-alive worker.
    ''' </summary>
    Public Function Disconnect() As UCClient.dbResult Implements UCClient.Interfaces.IEquipment.Disconnect
        On Error GoTo ErrorHandler

        S5Stop()
        PostEquipmentInformation("Disconnecting")
        m_Quit = True
        m_Session.Close()

        Return New UCClient.dbResult("SUCCESS")
ErrorHandler:
        DealError(Err.Description & " @ Disconnect")
        Resume Next

    End Function

    ''' <summary>
    ''' Builds feature requests from the packet's Feature, Device and State values. Every request
    ''' registers RequestId through NextInvokeId, so the switch's reply can be matched in
    ''' ProcessResponse. Unknown features fail at once with COMMANDNOTSUPPORTED. Otherwise the
    ''' result is PENDING.
    ''' </summary>
    Public Function FeatureCommand(ByVal Packet As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IEquipment.FeatureCommand
        On Error GoTo ErrorHandler

        Dim sRequestId As String = Packet.Value("RequestId", "")
        Dim sDevice As String
        Dim sOnOff As String

        Select Case UCase(Packet.Value("Feature"))
            ' DND is set twice with the same Device and on/off flag, once under the forwardDndInt
            ' type and once under forwardDndExt. True gives the value 255 and anything else gives
            ' 0.
            Case "DND"
                sDevice = Packet.Value("Device")
                sOnOff = Packet.Value("State")

                Dim sHeader As String = csPack(2, NextInvokeId(sRequestId))
                sHeader &= csPack(2, fnSetForward)
                Dim sMessage As String = csPack(48, csPack(&H80, Packet.Value("Device")))

                Dim sSetting As String = csPack(typASN1_ENUMERATED, forwardDndInt) & csPack(1, IIf(IsTrue(sOnOff), 255, 0), 1)

                sMessage = csPack(48, sMessage & sSetting)

                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)

                sDevice = Packet.Value("Device")
                sOnOff = Packet.Value("State")

                sHeader = csPack(2, NextInvokeId(sRequestId))
                sHeader &= csPack(2, fnSetForward)
                sMessage = csPack(48, csPack(&H80, Packet.Value("Device")))

                sSetting = csPack(typASN1_ENUMERATED, forwardDndExt) & csPack(1, IIf(IsTrue(sOnOff), 255, 0), 1)

                sMessage = csPack(48, sMessage & sSetting)

                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)


            ' FORWARD follows the same double pattern, with forwardImmInt and then forwardImmExt.
            ' Here State is the forward destination, not a flag.
            Case "FORWARD"
                sDevice = Packet.Value("Device")
                sOnOff = Packet.Value("State")

                Dim sHeader As String = csPack(2, NextInvokeId(sRequestId))
                sHeader &= csPack(2, fnSetForward)
                Dim sSetting As String

                Dim sMessage As String = csPack(48, csPack(&H80, Packet.Value("Device")))


                sSetting = csPack(typASN1_ENUMERATED, forwardImmInt)
                ' An empty State or "OFF" clears forwarding with flag 0. Any other State, for
                ' example "305", sets flag 255 and adds 305 as the destination element.
                If Len(sOnOff) = 0 Or UCase(sOnOff) = "OFF" Then
                    sSetting &= csPack(1, 0, 1)
                Else
                    sSetting &= csPack(1, 255, 1)
                    sSetting &= csPack(48, csPack(&H80, sOnOff))
                End If

                sMessage = csPack(48, sMessage & sSetting)

                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)

                sDevice = Packet.Value("Device")
                sOnOff = Packet.Value("State")

                sHeader = csPack(2, NextInvokeId(sRequestId))
                sHeader &= csPack(2, fnSetForward)

                sMessage = csPack(48, csPack(&H80, Packet.Value("Device")))

                sSetting = csPack(typASN1_ENUMERATED, forwardImmExt)
                If Len(sOnOff) = 0 Or UCase(sOnOff) = "OFF" Then
                    sSetting &= csPack(1, 0, 1)
                Else
                    sSetting &= csPack(1, 255, 1)
                    sSetting &= csPack(48, csPack(&H80, sOnOff))
                End If

                sMessage = csPack(48, sMessage & sSetting)

                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)
            ' USERSTATE sends an escape request that carries absence text for Device. An explicit
            ' AbsenceText wins; otherwise BUSY and AWAY take the defaults and any other state
            ' sends empty text.
            Case "USERSTATE"
                sDevice = Packet.Value("Device")
                sOnOff = Packet.Value("UserState")

                Dim sText As String = Packet.Value("AbsenceText")
                If Len(sText) = 0 Then
                    Select Case UCase(sOnOff)
                        Case "BUSY"
                            sText = m_UserBusy
                        Case "AWAY"
                            sText = m_UserAway
                        Case Else
                            sText = ""
                    End Select
                End If

                Dim sHeader As String = csPack(2, NextInvokeId(sRequestId))
                sHeader &= csPack(2, fnEscape)
                Dim sTarget As String = csPack(&HA1, csPack(48, csPack(&H80, sDevice)))
                ' Only the first 16 characters of the text are sent, so "Out of office until noon"
                ' goes out as "Out of office un".
                sText = csPack(&HA2, csPack(&HA3, csPack(&HA0, csPack(4, Left(sText, 16)))))
                Dim sMessage As String = csPack(48, csPack(&HA4, csPack(&HA1, csPack(&HA1, csPack(48, sTarget & sText)))))

                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)
            Case Else
                Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")

        End Select

        Return New UCClient.dbResult("PENDING")

ErrorHandler:
        DealError(Err.Description & " @ FeatureCommand")
        Resume Next
    End Function

    ''' <summary>
    ''' Answers only CONFIGURATION, which returns m_Config, and CAPABILITIES. Any other name returns
    ''' Nothing.
    ''' </summary>
    Public Function GetProperty(ByVal sProperty As String) As Object Implements UCClient.Interfaces.IEquipment.GetProperty
        On Error GoTo ErrorHandler

        Select Case UCase(sProperty)
            Case "CONFIGURATION"
                Return m_Config
            Case "CAPABILITIES"
                ' Recording is derived: m_VM "500" gives Recording=1, and an empty m_VM gives
                ' Recording=0.
                Return New UCClient.dbPacket("Capabilities", "Agent=No,AgentLogin=AgentId,AgentLogout=,BlindTransfer=Yes,ClearHold=Yes,Conference=Yes,Deflect=Yes,Pickup=Yes,VoiceMail=Yes,Volume=No,Recording=" & IIf(Len(m_VM) <> 0, "1", "0"))
        End Select

        Return Nothing

ErrorHandler:
        DealError(Err.Description & " @ GetProperty")
        Resume Next
    End Function

    Public Sub SetProperty(ByVal sProperty As String, ByVal oValue As Object) Implements UCClient.Interfaces.IEquipment.SetProperty
        On Error GoTo ErrorHandler

        Exit Sub

ErrorHandler:
        DealError(Err.Description & " @ GetProperty")
        Resume Next
    End Sub

    ''' <summary>
    ''' Must run before Connect, because Connect reads the IP, port and mux settings from the
    ''' m_Config stored here.
    ''' </summary>
    Public Function Initialize(ByVal Config As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IEquipment.Initialize
        On Error GoTo ErrorHandler

        m_Config = Config

        TrunkAccess = m_Config.Value("TrunkAccess")

        Return New UCClient.dbResult("SUCCESS")

ErrorHandler:
        DealError(Err.Description & " @ Initialize")
        Resume Next
    End Function

    ''' <summary>
    ''' Starts the directory fetch. Both wait flags are raised first, so Monitor and Snapshot calls
    ''' made during the fetch are queued and not sent.
    ''' </summary>
    Public Function GetDirectory() As UCClient.dbResult Implements UCClient.Interfaces.IEquipment.GetDirectory
        On Error GoTo ErrorHandler

        ' GetDirectoryCustom clears these queues through the "#Next" calls once the last directory
        ' letter is done.
        MonitorWait = True
        SnapshotWait = True
        m_Dir = New UCClient.dbPacket("Directory")
        m_Dir.Value("ToDo") = "ETG"
        GetDirectoryCustom("")
        Return New UCClient.dbResult("PENDING")

ErrorHandler:
        DealError(Err.Description & " @ GetDirectory")
        Resume Next
    End Function

    ''' <summary>
    ''' Asks for switching-function devices of one numeric type. The request is registered as
    ''' "Directory", and the reply reaches ProcessDirectory through the SYSTEMDIRECTORY event.
    ''' </summary>
    Public Sub GetDirectory(ByVal iType As Integer)
        On Error GoTo ErrorHandler

        Select Case iType
            Case 8 'Type.TypeExtension
                PostEquipmentInformation("Fetching directory: Extensions")
            Case 5 'Type.TypeTrunk
                PostEquipmentInformation("Fetching directory: Trunks")
            Case 1 'Type.TypeAcd
                PostEquipmentInformation("Fetching directory: UCD Groups")
            Case 2 'Type.TypeHuntGroup
                PostEquipmentInformation("Fetching directory: Hunt Groups")
            Case 4 'Type.TypeGroup
                PostEquipmentInformation("Fetching directory: Groups")
            Case 9 'Type.TypeVM
                PostEquipmentInformation("Fetching directory: VM Ports")
        End Select


        Dim sHeader As String = csPack(2, NextInvokeId("Directory"))
        sHeader &= csPack(2, fnGetSwitchingFunctionDevices)

        Dim sArgs As String = csPack(48, csPack(typASN1_ENUMERATED, iType))

        Dim sMessage As String = csPack(&HA1, sHeader & sArgs)

        S5Send(sMessage)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ GetDirectory2")
        Resume Next
    End Sub

    Public Sub GetDirectoryCustom(ByVal sType As String)
        On Error GoTo ErrorHandler
        Dim sMessage As String


        ' When the letter queue is empty, m_Dir is reset and the queued monitors and snapshots are
        ' released, which is how the directory fetch hands over to device monitoring.
        If Len(sType) = 0 Then
            sType = m_Dir.Value("Todo")
            m_Dir = New UCClient.dbPacket("Directory")
            If Len(sType) = 0 Then
                Monitor("#Next", "")

                Snapshot("#Next")
                Exit Sub
            End If
            m_Dir.Value("Todo") = Mid(sType, 2)
            sType = Left(sType, 1)
        End If

        ' The invoke id here is the letter's character code, for example "I" gives 73. Nothing is
        ' added to Requests, and the replies come back as ESCAPE events.
        Dim sHeader As String = csPack(2, Asc(sType))
        sHeader &= csPack(2, fnEscape)

        Select Case sType
            Case "I"
                sMessage = csPack(&HA0, csPack(typASN1_ENUMERATED, dirWhoAmi))

            Case "V"
                sMessage = csPack(&HA0, csPack(typASN1_ENUMERATED, dirVersion))

            Case "E"
                sMessage = csPack(&HA2, csPack(2, 255) & csPack(typASN1_ENUMERATED, 1))

            Case "T"
                sMessage = csPack(&HA2, csPack(2, 255) & csPack(typASN1_ENUMERATED, 0))

            Case "G"
                sMessage = csPack(&HA0, csPack(typASN1_ENUMERATED, 8))

            Case Else
                Exit Sub
        End Select

        sMessage = csPack(&H30, csPack(&HA4, csPack(&HA0, sMessage)))

        sMessage = csPack(&HA1, sHeader & sMessage)


        S5Send(sMessage)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ GetDirectoryCustom")
        Resume Next
    End Sub

    ''' <summary>
    ''' Starts monitoring one device. While another monitor or the directory fetch is pending, the
    ''' call is queued and PENDING is returned. Each MONITORSTART reply, or a failure, calls
    ''' Monitor("#Next"), so queued devices go out strictly one at a time.
    ''' </summary>
    Public Function Monitor(ByVal sDevice As String, ByVal sClassType As String) As UCClient.dbResult Implements UCClient.Interfaces.IEquipment.Monitor
        On Error GoTo ErrorHandler
        Dim sPacket As String
        Dim sMonitor As String
        Dim iLine As Integer


        ' A "DA" class returns SUCCESS without contacting the switch.
        If sClassType = "DA" Then ' for now
            Return New UCClient.dbResult("SUCCESS")

        End If

        ' Pops the head of MonitorTodo. With "201,DE;202,;" it takes device "201" with class "DE"
        ' and leaves "202,;". An empty head ends the chain by clearing MonitorWait.
        If sDevice = "#Next" Then
            sDevice = Left(MonitorTodo, InStr(MonitorTodo & ";", ";") - 1)
            MonitorTodo = Mid(MonitorTodo, InStr(MonitorTodo & ";", ";") + 1)
            sClassType = Mid(sDevice, InStr(sDevice & ",", ",") + 1)
            sDevice = Left(sDevice, InStr(sDevice & ",", ",") - 1)

            If Len(sDevice) = 0 Then
                MonitorWait = False
                Return Nothing
            End If
        Else
            ' Entries are stored as "device,class;", matching the parsing in the "#Next" branch
            ' above.
            If MonitorWait Then
                MonitorTodo &= sDevice & "," & sClassType & ";"
                Return New UCClient.dbResult("PENDING")
            End If
        End If

        MonitorWait = True
        PostEquipmentInformation("Monitoring: " & sDevice)


        sPacket = csPack(2, NextInvokeId("Monitor:" & sDevice), 0)
        sPacket &= csPack(2, fnMonitorStart, 0)

        ' An "L" device is a line number, not a dial number. "L300" gives 300, which is encoded as
        ' the four characters Chr(1), "1", Chr(1), Chr(44) under tag &H81 instead of the &H80 used
        ' for plain numbers.
        If UCase(Left(sDevice, 1)) = "L" Then
            iLine = Val(Mid(sDevice, 2))
            sDevice = Chr(1) & "1" & Chr(Int(iLine / 256)) & Chr(iLine Mod 256)
            sMonitor = csPack(&H81, sDevice, 0)
        Else
            sMonitor = csPack(&H80, sDevice, 0)
        End If


        sMonitor = csPack(48, csPack(48, sMonitor, 0), 0)
        sMonitor = csPack(&HA1, sPacket & sMonitor, 0)

        S5Send(sMonitor)

        ' For a "DE" class, forward and message status are also requested, so the device's initial
        ' state is reported without waiting for an event.
        If sClassType = "DE" Then
            GetStatus(fnGetFwd, sDevice)
            GetStatus(fnGetMsg, sDevice)
        End If

        Return New UCClient.dbResult("PENDING")

ErrorHandler:
        DealError(Err.Description & " @ Monitor")
        Resume Next
    End Function

    ''' <summary>
    ''' Requests the current call state of one device, with the same queuing as Monitor.
    ''' ProcessResponse calls Snapshot("#Next") after each reply or failure, so queued snapshots
    ''' also go out one at a time.
    ''' </summary>
    Public Function Snapshot(ByVal sDevice As String) As UCClient.dbResult Implements UCClient.Interfaces.IEquipment.Snapshot
        On Error GoTo ErrorHandler
        Dim sPacket As String
        Dim sMonitor As String
        Dim iLine As Integer


        If sDevice = "#Next" Then
            sDevice = Left(SnapshotTodo, InStr(SnapshotTodo & ";", ";") - 1)
            SnapshotTodo = Mid(SnapshotTodo, InStr(SnapshotTodo & ";", ";") + 1)

            If Len(sDevice) = 0 Then
                SnapshotWait = False
                Return Nothing
            End If
        Else
            If SnapshotWait = True Then
                SnapshotTodo &= sDevice & ";"

                Return New UCClient.dbResult("PENDING")
            End If
        End If


        sPacket = csPack(2, NextInvokeId("Snapshot:" & sDevice), 0)
        sPacket &= csPack(2, fnSnapshot, 0)

        If UCase(Left(sDevice, 1)) = "L" Then
            iLine = Val(Mid(sDevice, 2))
            sDevice = Chr(1) & "1" & Chr(Int(iLine / 256)) & Chr(iLine Mod 256)
            sMonitor = csPack(&H81, sDevice, 0)
        Else
            sMonitor = csPack(&H80, sDevice, 0)
        End If


        sMonitor = csPack(48, csPack(48, sMonitor, 0), 0)
        sMonitor = csPack(&HA1, sPacket & sMonitor, 0)

        S5Send(sMonitor)


        Return New UCClient.dbResult("PENDING")
ErrorHandler:
        DealError(Err.Description & " @ Snapshot")
        Resume Next
    End Function

    ''' <summary>
    ''' Sends a status query for one device. The request id names the query kind, such as
    ''' "GetForward:201", so ProcessResponse can route the reply. An iType outside the four known
    ''' functions registers ":device" with an empty kind.
    ''' </summary>
    Private Sub GetStatus(ByVal iType As Integer, ByVal sDevice As String)
        On Error GoTo ErrorHandler
        Dim sHeader As String
        Dim sMessage As String
        Dim sRequestId As String = ""

        If iType = fnGetDnd Then
            sRequestId = "GetDND"
        ElseIf iType = fnGetAgent Then
            sRequestId = "GetAgent"
        ElseIf iType = fnGetFwd Then
            sRequestId = "GetForward"
        ElseIf iType = fnGetMsg Then
            sRequestId = "GetMessage"
        End If

        sHeader = csPack(2, NextInvokeId(sRequestId & ":" & sDevice))
        sHeader &= csPack(2, iType)

        sMessage = csPack(&H80, sDevice)

        sMessage = csPack(48, csPack(48, sMessage))

        sMessage = csPack(&HA1, sHeader & sMessage)

        S5Send(sMessage)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ GetStatus")
        Resume Next
    End Sub

    ''' <summary>
    ''' Finds the monitor id for the device by a reverse search of Monitors. A device without a
    ''' monitor fails with NODESTINATION; otherwise a MonitorStop is sent with the id packed into
    ''' two bytes.
    ''' </summary>
    Public Function Unmonitor(ByVal sDevice As String) As UCClient.dbResult Implements UCClient.Interfaces.IEquipment.Unmonitor
        On Error GoTo ErrorHandler
        Dim iMon As Integer = -1

        SyncLock Monitors
            For Each Entry In Monitors
                If Entry.Value = sDevice Then
                    iMon = Entry.Key
                    Exit For
                End If
            Next
        End SyncLock

        If iMon = -1 Then
            Return New UCClient.dbResult("FAILURE", "NODESTINATION")
        End If

        Dim sHeader As String = csPack(2, NextInvokeId("Unmonitor:" & sDevice))
        sHeader &= csPack(2, fnMonitorStop)

        Dim sMessage As String = csPack(48, csPack(&H55, iMon, 2))

        sMessage = csPack(&HA1, sHeader & sMessage)
        S5Send(sMessage)

        ' OFFLINE is posted at once, without waiting for the reply; the MONITORSTOP reply later
        ' removes the id from Monitors.
        PostDeviceEvent("Update", sDevice, New UCClient.dbValues("State=OFFLINE"))

        Return New UCClient.dbResult("PENDING")

ErrorHandler:
        DealError(Err.Description & " @ Unmonitor")
        Resume Next
    End Function

    ''' <summary>
    ''' Logs an agent in or out on Device through a set-agent-state request. Login needs an Agent
    ''' value and fails with MISSINGPARAMETER without one. Commands other than login and logout fail
    ''' with COMMANDNOTSUPPORTED.
    ''' </summary>
    Public Function AgentCommand(ByVal Packet As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IEquipment.AgentCommand
        On Error GoTo ErrorHandler
        Dim sHeader As String
        Dim sMessage As String
        Dim sDevice As String = Packet.Value("Device")
        Dim sAgent As String

        sAgent = Packet.Value("Agent")

        Dim sAcgGroup As String = Packet.Value("AcdGroup")

        Dim sRequestId As String = Packet.Value("RequestId", "")

        Dim sTarget As String
        Dim Packet1 As New UCClient.dbPacket


        Select Case UCase(Packet.Value("Command"))
            Case "AGENTLOGIN"

                If Len(sAgent) = 0 Then
                    Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
                End If

                ' Every "A" is removed, so "A105" becomes "105". Agent ids reported in events get
                ' the "A" prefix added back.
                sAgent = Replace(sAgent, "A", "")

                sDevice = Packet.Value("Device")

                sHeader = csPack(2, NextInvokeId(sRequestId))
                sHeader &= csPack(2, fnSetAgentState)

                sTarget = csPack(48, csPack(&H80, Packet.Value("Device")))

                sMessage = csPack(typASN1_ENUMERATED, 0) & csPack(&H82, sAgent)

                sMessage = csPack(&H30, sTarget & sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)


            Case "AGENTLOGOUT"
                sDevice = Packet.Value("Device")

                sHeader = csPack(2, NextInvokeId(sRequestId))
                sHeader &= csPack(2, fnSetAgentState)

                sTarget = csPack(48, csPack(&H80, Packet.Value("Device")))

                sMessage = csPack(typASN1_ENUMERATED, 1)

                sMessage = csPack(&H30, sTarget & sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)

            Case Else
                Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")

        End Select

        Return New UCClient.dbResult("PENDING")

ErrorHandler:
        DealError(Err.Description & " @ AgentCommand")
        Resume Next
    End Function


    ''' <summary>
    ''' Carries out call-control commands. Connection and Consultation have the form
    ''' "device-callid", and each command is packed against that device and call id. The result is
    ''' PENDING, or FAILURE for PICKUP.
    ''' </summary>
    Public Function ConnectionCommand(ByVal Packet As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IEquipment.ConnectionCommand
        On Error GoTo ErrorHandler
        Dim sHeader As String
        Dim connectedDevice As String
        Dim consultationCall As Integer
        Dim nConnId As Integer
        Dim consultationDevice As String
        Dim sTarget As String
        Dim sMessage As String

        Dim sDestination As String = DigitsOnly(Packet.Value("Destination"))

        Dim sRequestId As String = Packet.Value("RequestId", "")
        Dim sConnId As String
        Dim sConsult As String

        ' not really necessary, but DEFLECT on consultation connection has happened to me

        sConnId = Packet.Value("Connection", "")
        ' "201-17" gives connectedDevice "201" and nConnId 17. A value without a dash becomes the
        ' device, and the call id becomes 0.
        nConnId = Val(Mid(sConnId, InStr(sConnId & "-", "-") + 1))
        connectedDevice = Left(sConnId, InStr(sConnId & "-", "-") - 1)

        sConsult = Packet.Value("Consultation", "")
        consultationCall = Val(Mid(sConsult, InStr(sConsult & "-", "-") + 1))
        consultationDevice = Left(sConsult, InStr(sConsult & "-", "-") - 1)


        Select Case UCase(Packet.Value("Command"))
            Case "RESET"
                ' RESET does not contact the switch. Clearing "*" removes every tracked connection
                ' of Device, and each removed connection raises a Remove event.
                PostConnectionEvent(Packet.Value("Device"), "*", "CLEARED")

            Case "ANSWER"
                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                sHeader &= csPack(&H2, fnAnswer)

                sMessage = csPackConnection(&H6B, nConnId, connectedDevice)

                sMessage = csPack(48, sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)


            Case "CONFERENCECOMPLETE"
                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                sHeader &= csPack(&H2, fnConference)

                sTarget = csPackConnection(&H6B, nConnId, connectedDevice)

                sMessage = csPackConnection(&H6B, consultationCall, consultationDevice)

                sMessage = csPack(48, sTarget & sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)

            Case "DEFLECT"
                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                sHeader &= csPack(&H2, fnDeflect, 2)

                sTarget = csPackConnection(&H6B, nConnId, connectedDevice)

                sMessage = csPack(48, csPack(&H80, sDestination))

                sMessage = csPack(48, sTarget & sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)
            Case "HANGUP"
                ' hang up the designated connection

                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                sHeader &= csPack(&H2, fnClearConn)

                sMessage = csPackConnection(&H6B, nConnId, connectedDevice)

                sMessage = csPack(48, sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)

            Case "HOLD"
                ' put the designated call on hold

                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                sHeader &= csPack(&H2, fnHold)

                sMessage = csPackConnection(&H6B, nConnId, connectedDevice)

                sMessage = csPack(48, sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)

            Case "MAKECALL", "FEATURE"
                ' Make a call from the designated extension
                ' FEATURE is used for pickup
                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                sHeader &= csPack(&H2, fnMakecall)

                sTarget = csPack(48, csPack(&H80, Packet.Value("Device")))

                sMessage = csPack(&H80, sDestination)

                sMessage = csPack(&H30, sMessage)

                sMessage = csPack(48, sTarget & sMessage)

                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)

            Case "PICKUP"
                ' Pickup the specified call from the specified device

                Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
            ' PICKUP2 deflects the call to Destination. It registers "PICKUP", whose failure
            ' ProcessResponse accepts without posting anything.
            Case "PICKUP2"
                ' Pickup the specified call from the specified device

                sHeader = csPack(&H2, NextInvokeId("PICKUP"))
                sHeader &= csPack(&H2, fnDeflect, 2)

                sTarget = csPackConnection(&H6B, nConnId, connectedDevice)

                sMessage = csPack(48, csPack(&H80, sDestination))


                sMessage = csPack(48, sTarget & sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)

            ' Start and stop build the same escape request, tying the connection to the m_VM
            ' target. Nothing in the message itself tells start from stop.
            Case "RECORDSTART", "RECORDSTOP"
                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                sHeader &= csPack(&H2, fnEscape)

                sTarget = csPackConnection(&H6B, nConnId, connectedDevice)

                sMessage = csPack(48, sTarget & csPack(&H16, m_VM))

                sMessage = sHeader & csPack(48, csPack(&HA1, csPack(&HA5, sMessage)))
                sMessage = csPack(&HA1, sMessage)
                S5Send(sMessage)

            Case "TRANSFERVM"

            ' Three requests are sent in order: clear the consultation call, retrieve the held
            ' call, then answer it. The retrieve must come before the answer, and both use the
            ' held call id.
            Case "TRANSFERCANCEL"
                ' release the consultation call

                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                sHeader &= csPack(&H2, fnClearConn)

                sMessage = csPackConnection(&H6B, consultationCall, connectedDevice)

                sMessage = csPack(48, sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)

                ' takeback the held call

                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                sHeader &= csPack(&H2, fnRetrieve)

                sMessage = csPackConnection(&H6B, nConnId, connectedDevice)

                sMessage = csPack(48, sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)

                ' Answer the call just picked up to release the call on the switch

                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                sHeader &= csPack(&H2, fnAnswer)

                sMessage = csPackConnection(&H6B, nConnId, connectedDevice)

                sMessage = csPack(48, sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)

            ' Before retrieving, any DIALTONE connection on the same device is cleared, so the
            ' held call can be taken back.
            Case "UNHOLD"
                ' takeback the held call
                Dim nTest As Integer
                Dim cbTemp As String
                For nTest = 1 To UBound(Connections)
                    If Not Connections(nTest) Is Nothing Then
                        If Len(Connections(nTest).Id) <> 0 Then
                            If Connections(nTest).Value("Device") = connectedDevice Then
                                Select Case UCase(Connections(nTest).Value("State"))
                                    Case "DIALTONE"
                                        cbTemp = Connections(nTest).Id
                                        consultationCall = Val(Mid(cbTemp, InStr(cbTemp & "-", "-") + 1))

                                        ' Get rid of the dialtone caller on the held call
                                        sHeader = csPack(&H2, NextInvokeId(sRequestId))
                                        sHeader &= csPack(&H2, fnClearConn)

                                        sMessage = csPackConnection(&H6B, consultationCall, connectedDevice)

                                        sMessage = csPack(48, sMessage)
                                        sMessage = csPack(&HA1, sHeader & sMessage)
                                        S5Send(sMessage)



                                End Select

                            End If
                        End If

                    End If
                Next
                ' takeback the held call

                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                sHeader &= csPack(&H2, fnRetrieve)

                sMessage = csPackConnection(&H6B, nConnId, connectedDevice)

                sMessage = csPack(48, sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)


            Case "SENDMESSAGE"

                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                sHeader &= csPack(&H2, fnSetDisplay)

                sMessage = csPack(&H80, Packet.Value("Device")) & csPack(4, Packet.Value("Text"))

                sMessage = csPack(48, sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)


            ' Sends DTMF on every tracked connection whose call-id part equals the requested id,
            ' using the device stored in that connection's own Id.
            Case "SENDDTMF"
                Dim nTest As Integer
                Dim sName As String
                Dim cbTemp As String
                For nTest = 1 To UBound(Connections)
                    If Not Connections(nTest) Is Nothing Then
                        If Len(Connections(nTest).Id) <> 0 Then
                            cbTemp = Connections(nTest).Id
                            sName = Left(cbTemp, InStr(cbTemp & "-", "-") - 1)
                            If Mid(cbTemp, InStr(cbTemp & "-", "-") + 1) = nConnId Then
                                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                                sHeader &= csPack(&H2, fnGenerateDigits, 2)

                                sTarget = csPackConnection(&H6B, nConnId, sName)

                                sMessage = csPack(&H16, Packet.Value("DTMF"))

                                sMessage = csPack(48, sTarget & sMessage)
                                sMessage = csPack(&HA1, sHeader & sMessage)
                                S5Send(sMessage)

                            End If
                        End If

                    End If


                Next

            ' Builds the same consultation message as TRANSFERBLIND; only the request text stored
            ' in Requests differs.
            Case "SETUPTRANSFER"
                ' make a consultation call and then puts the current call on 
                ' hold.  When the conslulation connection is answered completing the
                ' transfer is forced but the consultation call will not have to
                ' be first answered

                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                sHeader &= csPack(&H2, fnConsult)

                sTarget = csPackConnection(&HA0, nConnId, connectedDevice)

                sMessage = csPack(&HA1, csPack(48, csPack(&H80, sDestination))) & csPack(&H8A, 2)


                sMessage = csPack(48, sTarget & sMessage)

                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)

            ' Registers "BLIND:device-callid". When the CONSULT reply arrives, ProcessResponse
            ' issues TransferComplete with "device-callid" as Connection and the new call as
            ' Consultation, which completes the blind transfer without waiting for an answer.
            Case "TRANSFERBLIND"
                ' Hold the call and make a call from the device on which the call was
                ' initiated (answered)

                sRequestId = NextInvokeId("BLIND:" & connectedDevice & "-" & nConnId)

                sHeader = csPack(&H2, CInt(sRequestId))
                sHeader &= csPack(&H2, fnConsult)

                ' make the call
                sTarget = csPackConnection(&HA0, nConnId, connectedDevice)

                sMessage = csPack(&HA1, csPack(48, csPack(&H80, sDestination))) & csPack(&H8A, 2)


                sMessage = csPack(48, sTarget & sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)


            ' Sends one transfer request that joins the held connection and the consultation
            ' connection.
            Case "TRANSFERCOMPLETE"


                'to complete the transfer, the active call is first cleared and then the held call is answered

                sHeader = csPack(&H2, NextInvokeId(sRequestId))
                sHeader &= csPack(&H2, fnTransfer)


                sTarget = csPackConnection(&H6B, nConnId, connectedDevice)

                sMessage = csPackConnection(&H6B, consultationCall, consultationDevice)

                sMessage = csPack(48, sTarget & sMessage)
                sMessage = csPack(&HA1, sHeader & sMessage)
                S5Send(sMessage)


        End Select

        Return New UCClient.dbResult("PENDING")

ErrorHandler:
        DealError(Err.Description & " @ ConnectionCommand")
        Resume Next
    End Function

    ''' <summary>
    ''' Reacts to session state. On CONNECTED the association request goes first, followed by the
    ''' who-am-I and version escapes. A failure or a disconnect posts DISCONNECTED and stops the
    ''' keep-alive worker.
    ''' </summary>
    Private Sub m_Session_AsyncEvent(ByVal sEventCategory As String, ByVal sEvent As String, ByVal xPacket As UCClient.dbPacket) Handles m_Session.AsyncEvent
        On Error GoTo ErrorHandler

        Select Case UCase(sEvent)
            Case "CONNECTED"
                S5Start()
                GetDirectoryCustom("I")
                GetDirectoryCustom("V")

            Case "CONNECTIONFAILED"
                PostEquipmentInformation("Connection failed")
                Call PostEquipmentState("DISCONNECTED")
                m_Quit = True
            Case "DISCONNECTED"
                PostEquipmentInformation("Disconnected")
                Call PostEquipmentState("DISCONNECTED")
                m_Quit = True
        End Select

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ m_Session_AsyncEvent")
        Resume Next
    End Sub


    Private Sub m_Session_AsyncResponse(ByVal sRequestId As String, ByVal xResult As UCClient.dbResult) Handles m_Session.AsyncResponse
        On Error GoTo ErrorHandler

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ m_Session_AsyncResponse")
        Resume Next

    End Sub

    ''' <summary>
    ''' Reassembles frames from the byte stream. Each frame is a two-byte length followed by the
    ''' body. New bytes are appended after the m_BufferLen bytes already held, and up to 10 complete
    ''' frames are taken off per call and passed to CstaReceived. Any remainder stays buffered until
    ''' more data arrives.
    ''' </summary>
    Private Sub m_Session_AsyncData(ByVal Bytes() As Byte) Handles m_Session.AsyncData
        On Error GoTo ErrorHandler
        Dim sEvent As String = ""
        Dim iLen As Integer
        Dim iIndex As Integer

        Dim iMsgSub() As Byte

        Dim Rest() As Byte


        ' Grows the buffer to exactly the old length plus the new chunk, because UBound is one
        ' less than Bytes.Length.
        ReDim Preserve m_Buffer(UBound(Bytes) + m_BufferLen)

        Bytes.CopyTo(m_Buffer, m_BufferLen)

        m_BufferLen += Bytes.Length

        For iIndex = 1 To 10
            ' A first byte that is not zero is taken as lost framing, and everything buffered is
            ' dropped.
            If m_Buffer(0) <> 0 Then
                ReDim m_Buffer(0)
                m_BufferLen = 0
                Exit Sub
            End If

            If m_BufferLen <= 2 Then Exit Sub

            ' Header bytes 00 1A give iLen 26, so the frame is complete once 28 bytes are
            ' buffered.
            iLen = ((m_Buffer(0) And &HF) * 256) + m_Buffer(1)

            ReDim iMsgSub(iLen - 1)

            Array.Copy(m_Buffer, 2, iMsgSub, 0, Math.Min(m_Buffer.Length - 2, iLen))

            ' An incomplete frame leaves the buffer untouched, so the next chunk completes it.
            If m_BufferLen - iLen - 2 < 0 Then
                Exit Sub
            End If

            ' A frame with length zero resets the buffer, dropping any bytes after it. Otherwise
            ' the bytes after the frame are moved to the front.
            If m_BufferLen <= 0 Or iLen = 0 Then
                ReDim Rest(0)
                m_BufferLen = 0
            Else
                m_BufferLen -= iLen + 2 ' 2 byte input message length
                ReDim Rest(Math.Max(0, m_BufferLen))
                Array.Copy(m_Buffer, iLen + 2, Rest, 0, m_BufferLen)
            End If


            m_Buffer = Rest

            CstaReceived(iMsgSub)

        Next

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ m_Session_AsyncData")
        Resume Next
    End Sub

    ''' <summary>
    ''' Prefixes the message with its length as two characters, high byte first, and sends it under
    ''' mrSend, so a prefix and its body cannot be interleaved with another thread's send.
    ''' </summary>
    Public Sub S5Send(ByVal sMessage As String)
        On Error GoTo ErrorHandler

        Dim iLen As Integer = Len(sMessage)


        ' A 300-character message gets the prefix Chr(1) & Chr(44), because 1 * 256 + 44 = 300.
        sMessage = Chr(Int(iLen / 256)) & Chr(iLen Mod 256) & sMessage

        SyncLock mrSend
            m_Session.Send(sMessage)
        End SyncLock
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ S5Send")
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds the fixed association request sent right after the socket connects. None of its bytes
    ''' depend on configuration. The SYSTEMLOGIN reply to it is what marks the equipment CONNECTED.
    ''' </summary>
    Public Sub S5Start()
        On Error GoTo ErrorHandler
        Dim sUserInfo As String = ""
        Dim sRequest As String


        Dim sContext As String = csPack(&H6, "+" & vbFormFeed & vbNullChar & Chr(&H81) & "Z", 0)

        sContext = csPack(&H80, &H780, 0) & csPack(&HA1, sContext, 0)

        sUserInfo = csPack(&HBE, csPack(&H28, csPack(&H6, "+" _
                & vbFormFeed & vbNullChar & Chr(&H82) & Chr(&H1D) & Chr(&H81) & "H", 0) _
                & csPack(&HA0, csPack(&HA0, csPack(&H3, vbNullChar & vbBack & vbNullChar, 0), 0), 0), 0), 0)

        sRequest = csPack(&H60, sContext & sUserInfo)


        S5Send(sRequest)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  S5Start")
        Resume Next

    End Sub

    ''' <summary>
    ''' Sends a fixed three-character message; Disconnect calls it before closing the session.
    ''' </summary>
    Public Sub S5Stop()
        On Error GoTo ErrorHandler
        S5Send(" " & Chr(2) & Chr(0))
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  S5Stop")
        Resume Next
    End Sub

    ''' <summary>
    ''' Turns one frame into a string, one character per byte, and hands the first byte to ParseCsta
    ''' as the message kind. Processing then runs under EventSynch. An empty frame is ignored.
    ''' </summary>
    Public Sub CstaReceived(ByVal Bytes() As Byte)
        On Error GoTo ErrorHandler
        Dim sText As New System.Text.StringBuilder
        Dim iCmd As Integer
        Dim pPacket As UCClient.dbPacket
        Dim iIndex As Integer

        If Bytes.Length = 0 Then Exit Sub

        For iIndex = 0 To Bytes.Length - 1
            sText.Append(Chr(Bytes(iIndex)))
        Next

        iCmd = Bytes(0)

        pPacket = ParseCsta(iCmd, sText.ToString)

        SyncLock EventSynch
            ProcessCsta(pPacket)
        End SyncLock

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  Bytes")
        Resume Next
    End Sub

    ''' <summary>
    ''' Central event dispatcher. It maps the parsed message's monitor id to a device, handles
    ''' system, directory, response and status messages directly, and renames or filters call
    ''' events. Whatever is left is posted as a connection event keyed "device-connectionid", or
    ''' else as a plain device event.
    ''' </summary>
    Public Sub ProcessCsta(ByVal Packet As UCClient.dbPacket)
        On Error GoTo ErrorHandler
        Dim Packet1 As New UCClient.dbPacket("Packet")

        Dim bResubmit As Boolean = False
        Dim iMon As Integer
        Dim sConnectionId As String = Packet.Value("ConnectionId")
        Dim sDevice As String = ""
        ' Event is tried first, and replies without one use their Response value instead.
        Dim eventName As String = UCase(Packet.Value("Event", Packet.Value("Response")))
        Dim eventDevice As String


        Packet1.Value("CallerTel") = Packet.Value("CallerTel")
        eventDevice = Packet.Value("CalledTel")
        Packet1.Value("CalledTel") = eventDevice
        eventDevice = DigitsOnly(Packet.Value("LiteralTel2"))
        ' Only digits before the first "<" of LiteralTel2 are kept, so "201<Name>" gives "201".
        Packet1.Value("CalledTelLiteral") = DigitsOnly(Left(eventDevice, InStr(eventDevice & "<", "<") - 1))

        ' A message without a monitor id, or with an unknown one, leaves sDevice empty. Device and
        ' connection events for it are then dropped by the posting methods.
        iMon = Packet.Value("Monitor", -1)
        SyncLock Monitors
            If Monitors.ContainsKey(iMon) Then
                sDevice = Monitors(iMon)
            End If
        End SyncLock

        Select Case eventName
            Case "EVENTREPORT"
                Select Case UCase(Packet.Value("EventReportEnum"))
                    Case "DND"
                        PostDeviceEvent("Update", sDevice, New UCClient.dbValues("DndState=" & UCase(Packet.Value("State"))))
                        Exit Sub
                    Case "MESSAGE"
                        PostDeviceEvent("Update", sDevice, New UCClient.dbValues("MessageState=" & UCase(Packet.Value("State"))))
                        Exit Sub
                    ' ON with a Device posts ForwardState set to the destination. OFF clears both
                    ' ForwardState and DndState.
                    Case "FORWARD"
                        Dim pre As String = UCase(Packet.Value("EventReportEnum"))
                        Select Case UCase(Packet.Value("State"))
                            Case "ON"
                                If Len(Packet.Value("Device")) > 0 Then
                                    PostDeviceEvent("Update", sDevice, New UCClient.dbValues(pre & "State=" & Packet.Value("Device")))
                                Else
                                    PostDeviceEvent("Update", sDevice, New UCClient.dbValues(pre & "State=ON"))
                                End If
                            Case "OFF"
                                PostDeviceEvent("Update", sDevice, New UCClient.dbValues("ForwardState=OFF"))
                                PostDeviceEvent("Update", sDevice, New UCClient.dbValues("DndState=OFF"))
                        End Select
                        Exit Sub
                    Case Else
                        Exit Sub
                End Select

            Case "RESPONSE"
                ProcessResponse(Packet)
            Case "SYSTEMLOGIN"
                If IsTrue(Packet.Value("p0")) Then
                    PostEquipmentInformation("Rejected - Already connected")
                    PostEquipmentState("DISCONNECTED")
                Else
                    PostEquipmentInformation("Connected")
                    PostEquipmentState("CONNECTED")
                End If
                ' Each login queues a keep-alive worker, which sends a status message every 30
                ' seconds; the worker of an earlier login ends.
                m_Quit = False
                m_KeepAlive += 1
                Threading.ThreadPool.QueueUserWorkItem(AddressOf KeepAlive_Worker, m_KeepAlive)
                Exit Sub
            Case "SYSTEMLOGOUT"
                PostEquipmentInformation("Disconnected")
                PostEquipmentState("DISCONNECTED")
                PostEquipmentEvent("Update", Packet1)
                m_Quit = True
                Exit Sub
            Case "SYSTEMSTATUS"
                SendStatusMessage()
            Case "SYSTEMDIRECTORY"
                ProcessDirectory(Packet)
            Case "ESCAPE"
                ' already reported / consumed by the software
                Select Case Packet.Value("CustomFormat")
                    Case "BB" ' no other input
                    Case "B5"
                        PostEquipmentInformation("Version: " & Trim(Packet.Value("B5")))
                    Case Else
                        ProcessDirectoryCustom(Packet.Value("CustomFormat"), Packet)
                End Select

            Case "CLEARED"
                ' connectionId1 cleared connectionId2
            Case "RINGING"
                ' connectionId1 was rung by connectionId2
                If sDevice <> Packet.Value("SubjectTel", sDevice) Then
                    eventName = "RINGBACK"
                    bResubmit = True
                End If
                eventDevice = DigitsOnly(Packet.Value("AdditionalData"))
                If Len(eventDevice) > 0 Then
                    Packet1.Value("CallerTel") = Packet.Value("CallerTel", eventDevice)
                End If


            Case "DIVERTED"
                ' call has been redirected
                eventName = "CLEARED"

            Case "CONNECTED"
                ' connectionId1 was answered by connectionId2
                eventDevice = DigitsOnly(Packet.Value("P02"))
                Packet1.Value("CalledTelLiteral") = DigitsOnly(Left(eventDevice, InStr(eventDevice & "<", "<") - 1))
                bResubmit = True
            Case "DISCONNECTED"
                ' connectionId1 is no longer connected
            Case "HELD"

                Select Case UCase(Packet.Value("Cause"))
                    Case "CONSULTATION"
                        eventName = "HELDXFER"
                End Select
            Case "NETWORK"
                ' connectionId1 was rung by connectionId2
                Packet.Value("SubjectTel") = sDevice
            Case "DIALING"
                ' Tel1 has dialed tel2
                ' not of interest
            Case "QUEUED"
                ' for now

                Select Case UCase(Packet.Value("Cause"))

                    Case "PARK"
                        eventName = "CLEARED"

                    Case Else
                        eventName = "RINGING"
                        Packet1.Value("Cause") = "Queued"
                End Select
            Case "RETRIEVED"
                eventName = "CONNECTED"
                Packet1.Value("Cause") = "Retrieved"

            Case "DIALTONE"
                Packet1.Value("CallerTel") = Packet.Value("SubjectTel")

            Case "TRANSFERRED"

                ' connectionId1 and connectionId2 were transferred
                '      connectionId1 is associated with sTel1 and is presumed to be the user's connection
                '      connectionId2 is associated with sTel2 is transferred 

                ' can't clear connectionId2 until connectionId1's association with sTel1 is removed

                Packet.Value("SubjectTel2") = DigitsOnly(Packet.Value("SubjectTel2"))

                ' Three cases: this device did the transfer (both of its calls are removed), this
                ' device is the second party (the common path below applies), or this device was
                ' not in the call (its new connection is posted as CONNECTED).
                If sDevice = Packet.Value("SubjectTel", "x") Then
                    If Packet.Value("SubjectTel2", "x") <> "x" Then
                        ' disconnecting from the xfer party
                        Packet1.Value("Call") = Packet.Value("ConnectionId2")
                        PostConnectionEvent(sDevice, sDevice & "-" & Packet.Value("ConnectionId2"), "CLEARED", Packet1)
                        PostConnectionEvent(sDevice, sDevice & "-" & sConnectionId, "CLEARED")

                        Exit Sub
                    End If

                ElseIf sDevice = Packet.Value("SubjectTel2", "x") Then
                    ' we did the transfer from the xfer party
                Else
                    ' transfer happend while we we were not part of the call
                    Packet1.Value("Call") = Packet.Value("List.List1.ConnectionId")
                    ' PreviousConnection links the new call id to the one it replaced when the two
                    ' ids differ.
                    If Packet1.Value("Call") <> sConnectionId Then
                        Packet1.Value("PreviousConnection") = sDevice & "-" & sConnectionId
                    End If
                    PostConnectionEvent(sDevice, sDevice & "-" & Packet.Value("List.List1.ConnectionId"), "CONNECTED", Packet1)
                    Exit Sub
                End If


                ' The connection state in the transfer list decides between RINGING and CONNECTED
                ' for the surviving call.
                Select Case UCase(Packet.Value("ConnectionState"))
                    Case "RINGING"
                        eventName = "RINGING"
                    Case Else
                        eventName = "CONNECTED"
                End Select
                Packet1.Value("CallerTel") = Packet.Value("List.List1.ConnectionTel")
                Packet1.Value("Call") = Packet.Value("List.List1.ConnectionId")

                ' if we are the other call party, this is a connection we may not know about

                If Packet1.Value("Call") <> sConnectionId Then
                    ' but we may know of the disconnected, we'll make sure
                    PostConnectionEvent(sDevice, sDevice & "-" & sConnectionId, "CLEARED")
                End If

                PostConnectionEvent(sDevice, sDevice & "-" & Packet1.Value("Call"), eventName, Packet1)
                Exit Sub

            Case "CONFERENCED"

                Packet.Value("SubjectTel2") = DigitsOnly(Packet.Value("SubjectTel2"))

                ' A device that started a conference removes its consultation call. A device that
                ' was added drops its old call and carries on under the new connection id.
                If sDevice = Packet.Value("SubjectTel", "x") Then
                    ' I transferred the call - so the call from sTel2 is connectionId2 and it may not 
                    ' get a disconnect event so I'll clear it and its connection
                    PostConnectionEvent(sDevice, sDevice & "-" & Packet.Value("ConnectionId2"), "CLEARED")
                ElseIf sDevice = Packet.Value("SubjectTel2", "x") Then
                    ' We got transferred to - meaning we get rid of our original call and add a new one
                    PostConnectionEvent(sDevice, sDevice & "-" & sConnectionId, "CLEARED")

                    sConnectionId = Packet.Value("ConnectionConnectionId")

                    bResubmit = True

                Else
                    bResubmit = True
                End If


            Case "AGENTSTATE"

                ' Agent updates are posted on the agent id, not on the monitored device. A
                ' LoggedOn reason reports AgentLogin with the id in the form "A" plus the number.
                sConnectionId = Packet.Value("Agent")

                Dim Packet2 As New UCClient.dbPacket
                Packet2.Value("Agent") = "A" & Packet.Value("SubjectTel")


                Select Case UCase(Packet.Value("State"))
                    Case "AVAILABLE"
                        If Packet.Value("Reason") = "LoggedOn" Then PostDeviceEvent("AgentLogin", sDevice, Packet2) : Exit Sub
                        Packet1.Value("AgentState") = "AVAILABLE"
                        PostDeviceEvent("Update", sConnectionId, Packet1)
                    Case "LOGGEDOUT"
                        PostDeviceEvent("AgentLogout", sDevice, Packet2)

                    Case Else
                        Packet1.Value("AgentState") = Packet.Value("State")
                        PostDeviceEvent("Update", sConnectionId, Packet1)
                End Select
                Exit Sub

            Case "INSERVICE"
                PostDeviceEvent("Update", sDevice, New UCClient.dbValues("State=ONLINE"))
                Exit Sub
            Case "OUTSERVICE"
                PostDeviceEvent("Update", sDevice, New UCClient.dbValues("State=OFFLINE"))
                Exit Sub

            Case "CALLINFO"
                ' for now
                ' post a call info event
                Exit Sub
        End Select

        ' Without a resubmit flag, only events whose subject is the monitored device pass on.
        If sDevice <> Packet.Value("SubjectTel", sDevice) And bResubmit = False Then
            ' this was not to us so ignore it'
            Exit Sub
        End If

        ' if we monitored something, post a packet event
        If Len(sDevice) > 0 And Len(sConnectionId) > 0 And Len(eventName) > 0 Then
            ' A caller equal to the trunk access code is cleared, so the event carries no number
            ' instead of the code.
            Packet1.Value("Call") = sConnectionId
            If Packet1.Value("CallerTel") = TrunkAccess Then
                Packet1.Value("CallerTel", True) = ""
            End If

            PostConnectionEvent(sDevice, sDevice & "-" & sConnectionId, eventName, Packet1)
            Exit Sub
        End If

        ' if we monitored something, post a packet event
        If Len(sDevice) > 0 Then
            ' Fallback for events without a connection id: the raw parsed packet goes out as a
            ' device event.
            PostDeviceEvent(Packet.Value("Event"), sDevice, Packet)
        End If


        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  ProcessCsta")
        Resume Next
    End Sub

    ''' <summary>
    ''' Sends a system status message whose invoke id is not registered in Requests. It is skipped
    ''' while snapshots are being collected, which also pauses keep-alive traffic.
    ''' </summary>
    Public Sub SendStatusMessage()
        On Error GoTo ErrorHandler
        Dim sMessage As String
        If SnapshotWait Then Exit Sub

        sMessage = csPack(&HA2, csPack(2, NextInvokeId) & csPack(&H30, csPack(2, evtSystemStatus, 2) & csPack(5, "")))

        S5Send(sMessage)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  SendStatusMessage")
        Resume Next

    End Sub

    Public Sub ProcessDirectory(ByVal Packet As UCClient.dbPacket)
        On Error GoTo ErrorHandler

        Dim iLine As Integer = 1
        Dim iType As Integer
        Dim bOnOff As Boolean
        Dim Packet1, pDir As UCClient.dbPacket

        Dim sDevice As String
        Dim sXref As String, sType As String


        sDevice = Packet.Value("p0")
        iType = Val(Packet.Value("p1"))
        bOnOff = IsTrue(Packet.Value("State"))
        pDir = Nothing
        sType = ""

        While iLine < 500

            ' A Monitor value becomes a line name: 12 gives "L0012", and 70000 gives "L4464"
            ' because 70000 Mod 65536 = 4464.
            sXref = Packet.Value("Monitor" & IIf(iLine = 1, "", iLine))
            If Len(sXref) > 0 Then
                sXref = "L" & Right("0000" & Val(sXref) Mod 65536, 4)
            Else
                sXref = (Packet.Value("Device" & IIf(iLine = 1, "", iLine)))
            End If


            If Len(sXref) = 0 Then
                Exit While
            End If

            ' The first character code of the Device value picks the list. The appended space
            ' makes an empty value code 32, which falls to Extension.
            Select Case Asc(Packet.Value("Device" & IIf(iLine = 1, "", iLine)) & " ")
                Case 1 ' uni-named group
                    sType = "Group"
                Case 2 'Type.TypeTrunk
                    sType = "Trunk"
                Case 5 'Type.TypeExtension
                    sType = "Extension"
                Case 6 'Type.TypeVoiceMail
                    sType = "Extension"
                Case Else
                    sType = "Extension"
            End Select


            pDir = m_Dir.SubPacket(sType & "s", True)

            Packet1 = New UCClient.dbPacket(sType)

            Packet1.Value("ShortName") = sXref & ""
            Packet1.Value("Tentative") = "1"
            pDir.Append(Packet1)

            iLine = iLine + 1
        End While

        If bOnOff Then
            PostEquipmentEvent("Directory", m_Dir)
            sDevice = m_Dir.Value("Todo")
            If Val(sDevice) > 0 Then
                iType = Val(sDevice)
                sDevice = Mid(sDevice, InStr(sDevice & ",", ",") + 1)
                m_Dir = New UCClient.dbPacket("Directory")
                m_Dir.Value("Todo") = sDevice
                GetDirectory(iType)
            End If
        End If


        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  ProcessDirectory")
        Resume Next
    End Sub

    ''' <summary>
    ''' Adds the entries of one escape directory reply to the Trunks, Groups or Extensions list.
    ''' When State is true it posts the directory and moves on to the next queued letter through
    ''' GetDirectoryCustom.
    ''' </summary>
    Public Sub ProcessDirectoryCustom(ByVal sCustom As String, ByVal Packet As UCClient.dbPacket)
        On Error GoTo ErrorHandler

        Dim iLine As Integer = 1
        Dim bOnOff As Boolean
        Dim Packet1, pDir As UCClient.dbPacket

        Dim sDevice As String
        Dim sName As String


        sDevice = Packet.Value("p0")
        Dim iType As Integer = Val(Packet.Value("p1"))
        bOnOff = IsTrue(Packet.Value("State"))

        ' The sub-packet path that holds the entries depends on the reply format. "AE" uses
        ' "AE\P30\A1", and "A7" uses one level less.
        Dim sExit As String = sCustom & "\P30\A1"

        Select Case sCustom
            Case "AE"
                pDir = m_Dir.SubPacket("Trunks", True)
            Case "A7"
                pDir = m_Dir.SubPacket("Groups", True)
                sExit = sCustom & "\P30"
            Case Else
                pDir = m_Dir.SubPacket("Extensions", True)
        End Select
        For Each Packet1 In Packet.SubPacket(sExit, False).SubPackets
            Select Case sCustom
                Case "AE"
                    ' Trunk numbers are masked to 16 bits and padded: A0 = 7 gives "L0007".
                    ' Entries without a device are skipped.
                    sDevice = "L" & Right("0000" & (Val(Packet1.Value("A0")) And 65535), 4)
                    sName = Packet1.Value("A1")
                Case "A7"
                    sDevice = Packet1.Value("A3")
                    sName = Packet1.Value("A2")
                Case Else
                    sDevice = Packet1.Value("A0")
                    sName = Packet1.Value("A1")
            End Select


            If Len(sDevice) = 0 Then Continue For


            Packet1 = New UCClient.dbPacket("Device")

            Packet1.Value("ShortName") = sDevice
            Packet1.Value("Name") = sName

            Packet1.Value("Tentative") = "1"
            pDir.Append(Packet1)
        Next

        If bOnOff Then
            PostEquipmentEvent("Directory", m_Dir)
            GetDirectoryCustom("")
        End If


        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  ProcessDirectoryCustom")
        Resume Next
    End Sub

    ''' <summary>
    ''' Matches a reply to its request through Requests and routes it by the reply's Function, or by
    ''' Outcome when Function is absent. Replies whose invoke id is not registered are ignored.
    ''' Failures are reported per request kind, and replies with data become device or connection
    ''' events.
    ''' </summary>
    Public Sub ProcessResponse(ByVal Packet As UCClient.dbPacket)
        On Error GoTo ErrorHandler
        Dim sDevice As String
        Dim sForwardTo As String
        Dim sStat As String
        Dim Packet1 As UCClient.dbPacket
        Dim sSuffix As String
        Dim iMon As Integer
        Dim sValue As String

        Dim iId As Integer = Packet.Value("InvokeId")
        Dim sRequestId As String = ""
        SyncLock Requests
            If Requests.ContainsKey(iId) Then
                sRequestId = Requests(iId)
                Requests.Remove(iId)
            End If
        End SyncLock

        If Len(sRequestId) = 0 Then

            Exit Sub
        End If

        ' "Monitor:201" splits into kind "Monitor" and device "201". "BLIND:201-17" gives device
        ' "201-17". Text without a colon gives an empty device.
        sDevice = Mid(sRequestId, InStr(sRequestId & ":", ":") + 1)
        sRequestId = Left(sRequestId, InStr(sRequestId & ":", ":") - 1)

        Select Case UCase(Packet.Value("Function", Packet.Value("Outcome")))
            Case "FAILURE"
                Select Case UCase(sRequestId)
                    Case "MONITOR"

                        PostEquipmentInformation("Monitor failed: " & sDevice)
                        PostDeviceEvent("Update", sDevice, New UCClient.dbValues("State=OFFLINE"))
                        If MonitorWait = True Then Monitor("#Next", "")

                    Case "SNAPSHOT"
                        PostDeviceEvent("Update", sDevice, New UCClient.dbValues("State=OFFLINE"))
                        If SnapshotWait = True Then Snapshot("#Next")

                    Case "UNMONITOR"

                    Case "GETDND"
                        PostDeviceEvent("Update", sDevice, New UCClient.dbValues("DndState=OFF"))

                    Case "GETFORWARD"
                        PostDeviceEvent("Update", sDevice, New UCClient.dbValues("ForwardState=OFF"))

                    Case "GETMESSAGE"
                        PostDeviceEvent("Update", sDevice, New UCClient.dbValues("MessageState=OFF"))
                    Case "PICKUP"

                    Case Else
                End Select

            ' Any consultation reply that reaches here completes the transfer at once. The part
            ' after the colon in the request text becomes the held connection.
            Case "CONSULT"
                Dim Packet2 As New UCClient.dbPacket
                Packet2.Value("Command") = "TransferComplete"
                Packet2.Value("Connection") = sDevice
                Packet2.Value("Consultation") = Packet.Value("ConnectionTel") & "-" & Packet.Value("ConnectionId")
                ConnectionCommand(Packet2)
            ' A new monitor id replaces any older mapping for the same id. Success or not, the
            ' next queued monitor is sent.
            Case "MONITORSTART"
                If UCase(Packet.Value("Outcome")) = "SUCCESS" Then
                    iMon = Packet.Value("Monitor", -1)
                    If iMon = -1 Then Exit Sub
                    SyncLock Monitors
                        If Monitors.ContainsKey(iMon) Then Monitors.Remove(iMon)
                        Monitors.Add(iMon, sDevice)
                    End SyncLock
                    PostDeviceEvent("Update", sDevice, New UCClient.dbValues("State=ONLINE"))
                Else
                    PostDeviceEvent("Update", sDevice, New UCClient.dbValues("State=OFFLINE"))
                End If
                If MonitorWait = True Then Monitor("#Next", "")
                Exit Sub

            Case "MONITORSTOP"
                iMon = Packet.Value("Monitor", -1)
                If iMon = -1 Then Exit Sub
                SyncLock Monitors
                    If Monitors.ContainsKey(iMon) Then Monitors.Remove(iMon)
                End SyncLock
                PostDeviceEvent("Update", sDevice, New UCClient.dbValues("State=OFFLINE"))

                Exit Sub

            ' An IDLE or missing connection state means ONHOOK. Otherwise the device is OFFHOOK,
            ' and its call is posted as RINGING or CONNECTED.
            Case "SNAPSHOT"
                ' this is either an active connection or summary 
                If UCase(Packet.Value("ConnectionState", "IDLE")) = "IDLE" Then

                    PostDeviceEvent("Update", sDevice, New UCClient.dbValues("State=ONHOOK"))

                Else
                    PostDeviceEvent("Update", sDevice, New UCClient.dbValues("State=OFFHOOK"))
                    sStat = "CONNECTED"
                    If UCase(Packet.Value("ConnectionState")) = "RINGING" Then
                        sStat = "RINGING"
                    End If
                    PostConnectionEvent(sDevice, sDevice & "-" & Packet.Value("ConnectionId"), sStat, New UCClient.dbPacket("Packet", "Call=" & Packet.Value("ConnectionId")))
                End If
                If SnapshotWait = True Then Snapshot("#Next")

            Case "GETAGENT"
                sValue = Packet.Value("p0", "")
                If Len(sValue) > 0 Then
                    Packet1 = New UCClient.dbPacket
                    Packet1.Value("Agent") = "A" & sValue
                    PostDeviceEvent("AgentLogin", sDevice, Packet1)
                    Packet1 = New UCClient.dbPacket
                    Packet1.Value("State") = GetCstaText("AgentState", Val(Packet.Value("CauseNo")))
                    Packet1.Value("AgentState") = "AVAILABLE"
                    PostDeviceEvent("Update", sValue, Packet1)
                End If
                Exit Sub
            Case "GETDND"
                PostDeviceEvent("Update", sDevice, New UCClient.dbValues("DndState=" & UCase(Packet.Value("State"))))
                Exit Sub

            ' Reads up to eight ResponseEnum entries and stops at the first one that is 0 or
            ' missing. The DND entry sets the DND state, and an active immediate-forward entry
            ' sets the forward destination.
            Case "GETFORWARD"
                sStat = "OFF"
                sForwardTo = "OFF"
                iMon = 1
                Do
                    sSuffix = IIf(iMon = 1, "", iMon)
                    Select Case Val(Packet.Value("ResponseEnum" & sSuffix))
                        Case 0
                            Exit Do
                        Case forwardDndExt ' StatusDND
                            sStat = UCase(Packet.Value("State" & sSuffix))

                        Case forwardImmExt
                            If IsTrue(Packet.Value("State" & sSuffix)) Then
                                sForwardTo = Packet.Value("Device" & sSuffix)
                            End If

                    End Select
                    iMon = iMon + 1
                Loop While iMon <= 8
                PostDeviceEvent("Update", sDevice, New UCClient.dbValues("DndState=" & sStat))
                PostDeviceEvent("Update", sDevice, New UCClient.dbValues("ForwardState=" & sForwardTo))
                Exit Sub

            Case "GETMESSAGE"
                Exit Sub

        End Select

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  ProcessResponse")
        Resume Next
    End Sub

    ''' <summary>
    ''' Hands out invoke ids from a static counter: 2, 3, up to 1000, then back to 1. A non-empty
    ''' request text is recorded under the id for ProcessResponse.
    ''' </summary>
    Public Function NextInvokeId(Optional ByVal sRequestId As String = "") As Integer
        On Error GoTo ErrorHandler
        Static i As Integer = 1

        i = i + 1
        If i > &H3E8 Then i = 1

        If Len(sRequestId) > 0 Then
            SyncLock Requests
                Requests.Add(i, sRequestId)
            End SyncLock
        End If

        NextInvokeId = i

        Exit Function
ErrorHandler:
        DealError(Err.Description & "  @  NextInvokeId")
        Resume Next
    End Function

    ''' <summary>
    ''' Packs a call id and device into a connection element under the given outer tag. An "L" line
    ''' device is encoded the same way as in Monitor, with tag &amp;H81 instead of &amp;H80.
    ''' </summary>
    Public Function csPackConnection(ByVal iSequence As Integer, ByVal iConnId As Integer, ByVal sDevice As String) As String
        On Error GoTo ErrorHandler
        Dim iIndex As Integer, iLine As Integer
        iIndex = Len(sDevice)
        If Left(sDevice, 1) = "L" Then
            iLine = Val(Mid(sDevice, 2))
            sDevice = Chr(1) & "1" & Chr(Int(iLine / 256)) & Chr(iLine Mod 256)
            Return csPack(iSequence, csPack(48, csPack(&H80, iConnId, 2) & csPack(&HA1, csPack(48, csPack(&H81, sDevice)))))
        End If

        Return csPack(iSequence, csPack(48, csPack(&H80, iConnId, 2) & csPack(&HA1, csPack(48, csPack(&H80, sDevice)))))

ErrorHandler:
        DealError(Err.Description & "  @  csPackConnection")
        Resume Next
    End Function


    Public Event EquipmentEvent(ByVal xPacket As UCClient.dbPacket) Implements UCClient.Interfaces.IEquipment.EquipmentEvent

    ''' <summary>
    ''' Posts an Information event with the text under Values\Text, and writes it to the log and
    ''' diagnostics when debugging is on.
    ''' </summary>
    Public Sub PostEquipmentInformation(ByVal sText As String)

        On Error GoTo ErrorHandler
        Dim Vars As New UCClient.dbPacket
        Vars.Value("Values\Text") = sText

        If m_Debug > 0 Then DiagnosticsOutput(sText, "", "", "")
        DebugOutput("All", "Info: " & sText)
        PostEquipmentEvent("Information", Vars)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ PostEquipmentInformation")
        Resume Next
    End Sub


    ''' <summary>
    ''' Posts an Error event with the text under Text and writes it to the "Error" log.
    ''' </summary>
    Public Sub PostEquipmentError(ByVal sText As String)

        On Error GoTo ErrorHandler
        Dim Vars As New UCClient.dbPacket
        Vars.Value("Text") = sText
        DebugOutput("Error", sText)
        PostEquipmentEvent("Error", Vars)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ PostEquipmentError")
        Resume Next
    End Sub


    ''' <summary>
    ''' Posts an equipment Update carrying Values\State. CONNECTED and DISCONNECTED are set this
    ''' way.
    ''' </summary>
    Public Sub PostEquipmentState(ByVal sState As String)
        On Error GoTo ErrorHandler
        Dim Vars As New UCClient.dbPacket
        Vars.Value("Values\State") = sState
        DebugOutput("All", "State: " & sState)
        PostEquipmentEvent("Update", Vars)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ PostEquipmentState")
        Resume Next
    End Sub

    ''' <summary>
    ''' Stamps the packet with the event number, event name and entity EQUIPMENT, then raises it on
    ''' a pool thread. Listeners therefore run off the caller's thread, and ordering between events
    ''' is not guaranteed.
    ''' </summary>
    Public Sub PostEquipmentEvent(ByVal sEvent As String, Optional ByVal Vars As UCClient.dbPacket = Nothing)
        On Error GoTo ErrorHandler
        If Vars Is Nothing Then
            Vars = New UCClient.dbPacket
        End If

        ' EventNo is shared by all three posting methods, so equipment, device and connection
        ' events form one numbering sequence.
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = sEvent
        Vars.Value("Entity") = "EQUIPMENT"
        DebugOutput("Event", sEvent & ": " & Vars.OuterXml)
        Threading.ThreadPool.QueueUserWorkItem(AddressOf RaisePoolEvent, Vars)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ PostEquipmentEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same as PostEquipmentEvent but with entity DEVICE and the device name. An empty device posts
    ''' nothing.
    ''' </summary>
    Public Sub PostDeviceEvent(ByVal sEvent As String, ByVal sDevice As String, Optional ByVal Vars As UCClient.dbPacket = Nothing)
        On Error GoTo ErrorHandler

        If Vars Is Nothing Then
            Vars = New UCClient.dbPacket
        End If

        If Len(sDevice) = 0 Then Exit Sub

        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = sEvent
        Vars.Value("Entity") = "DEVICE"
        Vars.Value("Device") = sDevice
        DebugOutput(sDevice, sEvent & ": " & Vars.OuterXml)

        Threading.ThreadPool.QueueUserWorkItem(AddressOf RaisePoolEvent, Vars)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ PostDeviceEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Keeps Connections in step with call events and raises a CONNECTION event. It finds the slot
    ''' whose Id matches, or takes a free slot or a new one, then merges the event values into the
    ''' slot and sets its state. CLEARED empties the slot and is sent as Remove. A "_" prefix makes
    ''' a Private event.
    ''' </summary>
    Public Sub PostConnectionEvent(ByVal sDevice As String, ByVal ConnId As String, ByVal sState As String, Optional ByVal Vars As UCClient.dbPacket = Nothing)
        Dim i As Integer
        Dim iX As Integer
        Dim sDigits As String
        On Error GoTo ErrorHandler

        If Len(sDevice) = 0 Or Len(ConnId) = 0 Then Exit Sub

        If (Vars Is Nothing) OrElse (Vars.Valid = False) Then
            Vars = New UCClient.dbPacket
        Else
            Vars = Vars.Clone("")
        End If

        ' "_HOLD" is sent as a Private event with Private\State "HOLD", and CLEARED as Remove. An
        ' UPDATE event leaves State out of the packet.
        If UCase(sState) = "CLEARED" Then
            Vars.Value("Event") = "Remove"
        ElseIf Left(sState, 1) = "_" Then
            Vars.Value("Event") = "Private"
            Vars.Value("Private\State") = Mid(sState, 2)
        Else
            Vars.Value("Event") = "Update"
            If UCase(sState) <> "UPDATE" Then
                Vars.Value("State") = sState
            End If

        End If

        If Len(ConnId) > 0 Then
            i = 0

            ' The scan stops at the matching Id and notes the first free slot in i. For CLEARED
            ' with ConnId "*", each slot of the device is cleared by a recursive call (every
            ' device when sDevice is "*"), and i = -1 ends this call.
            For iX = 1 To UBound(Connections)
                If Connections(iX).Id = ConnId Then Exit For
                If UCase(sState) = "CLEARED" Then
                    If (ConnId = "*") And (Len(Connections(iX).Id) > 0) Then
                        If sDevice = "*" Or Connections(iX).Value("Device") = sDevice Then
                            PostConnectionEvent(Connections(iX).Value("Device"), Connections(iX).Id, "CLEARED")
                            i = -1
                        End If
                    End If
                End If

                If i = 0 Then
                    If Len(Connections(iX).Id) = 0 Then
                        i = iX
                    End If
                End If
            Next
            If i = -1 Then Exit Sub
            ' An unknown call is never created by UPDATE. Otherwise a free slot is reused, or the
            ' array grows by one.
            If iX > UBound(Connections) Then

                If UCase(sState) = "UPDATE" Then Exit Sub

                If i > 0 Then
                    iX = i
                Else
                    ReDim Preserve Connections(iX)
                    Connections(iX) = New Connection
                End If
                Connections(iX).Value("Id") = ConnId
                Connections(iX).Value("Start") = Now
                Connections(iX).Value("Device") = sDevice
                Connections(iX).Created = Now
            End If
        End If

        ' Digits build up on calls that are not yet connected. A delayed worker then reports them
        ' as CalledTel once dialing pauses, and no event is posted here.
        If UCase(sState) = "DIALEDDIGIT" Then

            Select Case UCase(Connections(iX).Value("State"))

                Case "CONNECTED"
                Case Else
                    Connections(iX).Value("DialedDigits") &= Vars.Value("Digit")
                    Connections(iX).Value("_DigitXfer") = "1"

            End Select
            Threading.ThreadPool.QueueUserWorkItem(AddressOf SendDialedDigit, Connections(iX))
            Exit Sub
        End If

        ' An ACTIVE call puts the device's other CONNECTED calls into HELDXFER and is itself
        ' treated as an update.
        If UCase(sState) = "ACTIVE" Then
            sState = "UPDATE"
            Vars.Value("State") = sState
            For Each Entry In Connections
                If Entry Is Nothing Then Continue For
                If (Entry.Value("Device") = sDevice) And (Entry.Value("State") = "CONNECTED") And (Entry.Id <> ConnId) Then

                    PostConnectionEvent(sDevice, Entry.Id, "HELDXFER")
                End If
            Next


        ElseIf UCase(sState) = "CONNECTED" Then

            ' Digits dialed before the answer become the connected event's CalledTel and are then
            ' cleared from the slot.
            sDigits = Connections(iX).Value("DialedDigits")
            If Len(sDigits) > 0 Then
                Vars.Value("CalledTel") = sDigits
                Connections(iX).Value("DialedDigits") = ""
            End If
        End If


        ' Id is blanked in the event packet before the merge into the slot.
        Vars.Value("Id") = ""
        Vars.Value("Device") = sDevice


        Connections(iX).Merge(Vars, False)

        If Len(sState) > 0 And (UCase(sState) <> "UPDATE") Then
            Connections(iX).Value("State") = sState
        Else
            Vars.Value("State") = Connections(iX).Value("State")
        End If

        ' A fresh Connection has an empty Id, which makes the slot free for reuse by the scan
        ' above.
        If UCase(sState) = "CLEARED" Then
            Connections(iX) = New Connection
        End If


        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo

        Vars.Value("Entity") = "CONNECTION"
        Vars.Value("Connection") = ConnId


        ' At debug level 2 and above, each call gets its own log file, with "/", ":" and "*" in
        ' the id replaced by "_".
        If m_Debug > 1 And ConnId <> "*" Then
            My.Computer.FileSystem.WriteAllText(m_DebugDir & "Conn" & Replace(Replace(Replace(ConnId, "/", "_"), ":", "_"), "*", "_") & ".txt", Now.ToLongTimeString & "." & Now.Millisecond & ": " & Vars.OuterXml & vbCrLf, True)

        End If


        If IsTrue(Vars.Value("DontSend")) Then Exit Sub


        ' A Delay value is in milliseconds, and the event is raised after that wait on a pool
        ' thread. DontSend stops the event after the slot has been updated.
        If Val(Vars.Value("Delay")) > 0 Then
            Threading.ThreadPool.QueueUserWorkItem(AddressOf RaiseDelayEvent, Vars)
        Else
            Threading.ThreadPool.QueueUserWorkItem(AddressOf RaisePoolEvent, Vars)
        End If

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ PostConnectionEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Finds a tracked connection of a device. A ConnId such as "#RINGING" matches on state and not
    ''' on id, unless the device itself begins with "#". Empty arguments, or no match, return
    ''' Nothing.
    ''' </summary>
    Public Function GetConnection(ByVal sDevice As String, ByVal ConnId As String) As Connection
        On Error GoTo ErrorHandler


        Dim nIndex As Integer

        If Len(sDevice) = 0 OrElse Len(ConnId) = 0 Then Return Nothing

        For nIndex = 1 To UBound(Connections)
            If (Not Connections(nIndex) Is Nothing) AndAlso Len(Connections(nIndex).Id) <> 0 Then

                If Connections(nIndex).Value("Device") <> sDevice Then
                    Continue For
                End If
                If Left(ConnId, 1) = "#" And Left(sDevice, 1) <> "#" Then
                    ' this is to connect, not get the connectionId
                    If Connections(nIndex).Value("State") = Mid(ConnId, 2) Then Return Connections(nIndex)
                Else
                    If Connections(nIndex).Id = ConnId Then Return Connections(nIndex)

                End If
            End If
        Next
        Return Nothing

ErrorHandler:
        DealError(Err.Description & " @ GetConnection")
        Resume Next
    End Function

    ''' <summary>
    ''' Pool callback that raises EquipmentEvent with the queued packet.
    ''' </summary>
    Public Sub RaisePoolEvent(ByVal state As Object)
        On Error GoTo ErrorHandler
        Dim xPacket As UCClient.dbPacket = state
        RaiseEvent EquipmentEvent(xPacket)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  RaisePoolEvent")
        Resume Next
    End Sub


    ''' <summary>
    ''' Pool callback that sleeps for the packet's Delay in milliseconds before raising it.
    ''' </summary>
    Public Sub RaiseDelayEvent(ByVal state As Object)
        On Error GoTo ErrorHandler
        Dim xPacket As UCClient.dbPacket = state
        System.Threading.Thread.Sleep(xPacket.Value("Delay"))
        RaiseEvent EquipmentEvent(xPacket)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  RaisePoolEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Reports dialed digits once dialing has paused for three seconds. Each digit starts a worker.
    ''' For example, "20" followed a second later by "201" makes the first worker see a changed
    ''' length and return, so only the second one posts CalledTel "201".
    ''' </summary>
    Public Sub SendDialedDigit(ByVal state As Object)
        On Error GoTo ErrorHandler
        Dim Conn As Connection = state
        Dim mEvent As Threading.ManualResetEvent
        Dim sDigits As String = Conn.Value("DialedDigits")


        If Len(sDigits) = 0 Then Exit Sub

        mEvent = New Threading.ManualResetEvent(False)
        ' The event is never signalled, so this waits the full three seconds.
        mEvent.WaitOne(3000, False)

        If UCase(Conn.Value("Values\State")) = "CONNECTED" Then Exit Sub
        ' A call that was answered, or that got more digits during the wait, is left to the later
        ' event.
        If Len(sDigits) <> Len(Conn.Value("DialedDigits")) Then Exit Sub

        PostConnectionEvent(Conn.Value("Device"), Conn.Id, Conn.Value("State"), New UCClient.dbValues("CalledTel=" & sDigits))


        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  SendDialedDigit")
        Resume Next
    End Sub

    ''' <summary>
    ''' Keeps digits, "*" and "#". With AllowSpace it also keeps ".", "(", ")" and "+" when a digit
    ''' follows, and folds runs of spaces into one. "+12  34" gives "+12 34", and without AllowSpace
    ''' "Tel 201" gives "201".
    ''' </summary>
    Protected Function DigitsOnly(ByVal Txt As String, Optional ByVal AllowSpace As Boolean = False) As String
        On Error GoTo ErrorHandler

        DigitsOnly = ""
        While Len(Txt)
            If InStr("0123456789*#", Left(Txt, 1)) Then DigitsOnly &= Left(Txt, 1)
            If (AllowSpace) And (InStr(".()+", Left(Txt, 1))) And (InStr("0123456789", Left(Trim(Mid(Txt, 2, 10)) & "x", 1)) > 0) Then DigitsOnly &= Left(Txt, 1)
            If AllowSpace And (Left(Txt, 1) = " ") And (Right(" " & DigitsOnly, 1) <> " ") Then DigitsOnly &= " "
            Txt = Mid(Txt, 2)
        End While

        Exit Function
ErrorHandler:
        DealError(Err.Description & "  @  basGlobal.DigitsOnly")
        Resume Next
    End Function

    ''' <summary>
    ''' Applies Monitor's queue rules without sending anything. It returns True when the caller
    ''' should stop, either because the request was queued or because the queue is empty. When it
    ''' returns False, the next queued device and class are left in the ByRef arguments and
    ''' MonitorWait is set.
    ''' </summary>
    Public Function MonitorWaitCheck(ByRef sDevice As String, ByRef sClassType As String) As Boolean
        On Error GoTo ErrorHandler

        If sDevice = "#Next" Then
            sDevice = Left(MonitorTodo, InStr(MonitorTodo & ";", ";") - 1)
            MonitorTodo = Mid(MonitorTodo, InStr(MonitorTodo & ";", ";") + 1)
            sClassType = Mid(sDevice, InStr(sDevice & ",", ",") + 1)
            sDevice = Left(sDevice, InStr(sDevice & ",", ",") - 1)

            If Len(sDevice) = 0 Then
                MonitorWait = False
                Return True
            End If
        Else
            If MonitorWait Then
                MonitorTodo &= sDevice & "," & sClassType & ";"
                Return True
            End If
        End If
        MonitorWait = True
        Return False

ErrorHandler:
        DealError(Err.Description & " @ Equipment.MonitorWait")
        Resume Next
    End Function

    ''' <summary>
    ''' Appends a timestamped line to "Dev&lt;device&gt;.txt" in the debug directory, with "/" in
    ''' the name replaced by "_". It does nothing when m_Debug is 0.
    ''' </summary>
    Public Sub DebugOutput(ByVal sDevice As String, ByVal sText As String)
        On Error GoTo ErrorHandler

        If m_Debug = 0 Then Exit Sub

        My.Computer.FileSystem.WriteAllText(Me.m_DebugDir & "Dev" & Replace(sDevice, "/", "_") & ".txt", Now.ToString & "  " & sText & vbCrLf, True)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ Equipment.DebugOutput")
        Resume Next
    End Sub
    ''' <summary>
    ''' Setting the debug level also points the log directory at "Log" under the application folder.
    ''' </summary>
    Public Property [DebugMode]() As Integer Implements UCClient.Interfaces.IEquipment.DebugMode
        Get
            Return m_Debug
        End Get
        Set(ByVal value As Integer)
            m_Debug = value
            m_DebugDir = My.Application.Info.DirectoryPath & "\Log\"
        End Set
    End Property
End Class

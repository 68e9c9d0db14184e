' Simulates a telephone switch behind the IEquipment interface. Commands arrive through
' ConnectionCommand, FeatureCommand, AgentCommand, Monitor and Snapshot, and become equipment,
' device and connection events that are numbered and raised as EquipmentEvent on thread-pool
' threads. Call state lives in the Connections table, which together with the shared event counter
' is guarded by EventLock; PostConnectionEvent is the one place that creates, updates and clears
' its slots. Legs of one call share a Call value, which LinkedConnectionEvent uses to carry
' answers and hang-ups to the other party. A one-second timer ages calls and, when the generator
' is enabled, places and ends random calls; commands only act on devices passed to Monitor, and
' Initialize must run before Connect for the generator settings to apply.
Imports System.Threading
Imports UCClient
Imports UCClient.Interfaces

Public Class Equipment
    Implements IEquipment

    ''' <summary>
    ''' Slot 0 is never filled by PostConnectionEvent, whose searches start at 1. The array grows by
    ''' one slot only when no free slot exists, and a cleared slot is replaced by a fresh Connection
    ''' whose empty Id marks it for reuse.
    ''' </summary>
    Public Connections(0) As Connection
    ''' <summary>
    ''' One counter numbers equipment, device and connection events alike; it runs from 1 to 100000,
    ''' then wraps back to 1, and is changed only while EventLock is held.
    ''' </summary>
    Private EventNo As Integer = 0
    Private EventLock As New Object

    Protected m_Id As String = ""
    ''' <summary>
    ''' Zero turns file logging off, above zero writes per-device log files through DebugOutput, and
    ''' above one also writes one log file per connection.
    ''' </summary>
    Public m_Debug As Integer = 0
    Public m_DebugDir As String = ""
    ''' <summary>
    ''' Holds the settings that Connect reads (UseGenerator, DemoExts, Step, DemoNumbers);
    ''' Initialize replaces it and GetProperty hands it out.
    ''' </summary>
    Friend m_Config As New dbPacket

    Public Event EquipmentEvent(ByVal Packet As UCClient.dbPacket) Implements Interfaces.IEquipment.EquipmentEvent

    Public Sub PostEquipmentInformation(ByVal sText As String)
        ' Each method here reports an error through DealError and then resumes at the statement
        ' after the failing one, so a failure does not stop the rest of the method.
        On Error GoTo ErrorHandler

        Dim Packet As New dbPacket

        ' The text goes under Values\Text and is posted as an Information event; it is also
        ' written to the All log, and to DiagnosticsOutput when debugging is on.
        Packet.Value("Values\Text") = sText

        If m_Debug > 0 Then DiagnosticsOutput(sText)
        DebugOutput("All", "Info: " & sText)
        PostEquipmentEvent("Information", Packet)
        Exit Sub
ErrorHandler:
        DealError(Err.Description + " @ PostEquipmentInformation")
        Resume Next
    End Sub

    Public Sub PostEquipmentError(ByVal sText As String)
        On Error GoTo ErrorHandler

        Dim Packet As New dbPacket

        ' Unlike information and state, the error text is stored under Text rather than Values,
        ' and it is written to the Error log before it is posted.
        Packet.Value("Text") = sText
        DebugOutput("Error", sText)
        PostEquipmentEvent("Error", Packet)
        Exit Sub
ErrorHandler:
        DealError(Err.Description + " @ PostEquipmentError")
        Resume Next
    End Sub

    Public Sub PostEquipmentState(ByVal sState As String)
        On Error GoTo ErrorHandler

        Dim Packet As New dbPacket

        ' Connect and Disconnect use this to report CONNECTED and DISCONNECTED as an Update
        ' equipment event.
        Packet.Value("Values\State") = sState

        DebugOutput("All", "State: " & sState)
        PostEquipmentEvent("Update", Packet)
        Exit Sub
ErrorHandler:
        DealError(Err.Description + " @ PostEquipmentState")
        Resume Next
    End Sub


    Public Sub PostEquipmentEvent(ByVal sEvent As String, Optional ByVal Vars As dbPacket = Nothing)
        On Error GoTo ErrorHandler

        If Vars Is Nothing Then Vars = New dbPacket
        SyncLock EventLock
            ' The increment and the write into the packet happen under the same lock, so two
            ' threads never get the same number; after 100000 the next number is 1.
            EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
            Vars.Value("EventNo") = EventNo
        End SyncLock
        Vars.Value("Event") = sEvent
        Vars.Value("Entity") = "EQUIPMENT"
        DebugOutput("Event", sEvent & ": " & Vars.OuterXml)
        ' Handlers run on a pool thread, so this returns before they finish, and two events may
        ' reach handlers out of posting order; EventNo records the posting order.
        ThreadPool.QueueUserWorkItem(AddressOf RaisePoolEvent, Vars)
        Exit Sub
ErrorHandler:
        DealError(Err.Description + " @ PostEquipmentEvent")
        Resume Next
    End Sub

    Public Sub PostDeviceEvent(ByVal sEvent As String, ByVal sDevice As String, Optional ByVal Vars As dbPacket = Nothing)
        On Error GoTo ErrorHandler

        If Vars Is Nothing Then Vars = New dbPacket
        ' An empty device name drops the event before it uses an event number; the event is logged
        ' to that device's own file rather than a shared one.
        If Len(sDevice) = 0 Then Exit Sub

        SyncLock EventLock
            EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
            Vars.Value("EventNo") = EventNo
        End SyncLock
        Vars.Value("Event") = sEvent
        Vars.Value("Entity") = "DEVICE"
        Vars.Value("Device") = sDevice
        DebugOutput(sDevice, sEvent & ": " & Vars.OuterXml)
        ThreadPool.QueueUserWorkItem(AddressOf RaisePoolEvent, Vars)
        Exit Sub
ErrorHandler:
        DealError(Err.Description + " @ PostDeviceEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Finds or creates the table slot for ConnId, merges Vars into it, records the new state and
    ''' posts a CONNECTION event. CLEARED empties the slot, a leading underscore posts a Private
    ''' event, UPDATE keeps the stored state, DIALEDDIGIT collects digits without posting, and
    ''' ACTIVE is turned into UPDATE. Clearing with "*" and ACTIVE call this method again while the
    ''' lock is held; SyncLock is re-entrant for the same thread, so those nested calls do not
    ''' block.
    ''' </summary>
    Public Sub PostConnectionEvent(ByVal sDevice As String, ByVal ConnId As String, ByVal sState As String, Optional ByVal Vars As dbPacket = Nothing)
        Dim i As Integer
        On Error GoTo ErrorHandler

        ' Both names are required; ConnId "*" with CLEARED means every connection of sDevice, or
        ' of every device when sDevice is "*" too.
        If Len(sDevice) = 0 Or Len(ConnId) = 0 Then Exit Sub

        '  useful variables

        If (Vars Is Nothing) OrElse Not Vars.Valid() Then
            ' A packet that is missing or fails Valid() is replaced by an empty one; otherwise the
            ' method works on Vars.Clone("") rather than on the caller's packet object.
            Vars = New dbPacket
        Else
            Vars = Vars.Clone("")
        End If

        ' The state picks the event name: CLEARED in any case gives Remove, "_X" gives Private
        ' with Private\State X, and anything else gives Update, with State set unless the state is
        ' UPDATE.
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

        ' The connection table and the event counter are shared by the timer, command and digit
        ' threads, so the search, the slot's update and the numbering run under one lock.
        SyncLock EventLock
            If Len(ConnId) > 0 Then

                Dim iEmpty As Integer = 0

                ' The loop stops at the slot whose Id equals ConnId, so afterwards i is that slot,
                ' or UBound+1 when there is none; meanwhile iEmpty remembers the first slot with
                ' an empty Id.
                For i = 1 To UBound(Connections)
                    If Connections(i).Id = ConnId Then Exit For
                    If UCase(sState) = "CLEARED" Then
                        ' For a wildcard clear, each matching live connection is cleared by a
                        ' nested call that replaces its slot; iEmpty = -1 then ends this call
                        ' after the loop, so "*" itself gets no event.
                        If ConnId = "*" And Len(Connections(i).Id) > 0 Then
                            If sDevice = "*" Or (Connections(i).Value("Device") = sDevice) Then
                                PostConnectionEvent(Connections(i).Value("Device"), Connections(i).Id, "CLEARED")
                                iEmpty = -1
                            End If
                        End If
                    End If
                    If iEmpty = 0 AndAlso Len(Connections(i).Id) = 0 Then iEmpty = i
                Next

                If iEmpty = -1 Then Exit Sub
                'New Connection 
                If i > UBound(Connections) Then

                    ' An UPDATE for an unknown connection is dropped rather than creating a slot.
                    If (UCase(sState) = "UPDATE") Then Exit Sub

                    ' Example: with slots 1 to 3 and slot 2 free, a new connection takes slot 2;
                    ' with all three in use the array grows to index 4.
                    If iEmpty > 0 Then
                        i = iEmpty
                    Else
                        ReDim Preserve Connections(i)
                        Connections(i) = New Connection
                    End If

                    Connections(i).Value("Id") = ConnId
                    Connections(i).Value("Start") = Now
                    Connections(i).Value("Device") = sDevice
                    ' Created starts the ten-second age that Timer_Tick checks.
                    Connections(i).Created = Now

                End If

            End If


            ' Digits are appended only while the connection is not CONNECTED, so "12" plus Digit
            ' "3" gives "123". No event is posted; SendDialedDigit later decides whether dialling
            ' has finished.
            If UCase(sState) = "DIALEDDIGIT" Then
                If UCase(Connections(i).Value("State")) <> "CONNECTED" Then
                    Connections(i).Value("DialedDigits") = Connections(i).Value("DialedDigits") & Vars.Value("Digit")
                    Connections(i).Value("_DigitXfer") = "1"
                End If
                ThreadPool.QueueUserWorkItem(AddressOf SendDialedDigit, Connections(i))
                Exit Sub
            ElseIf UCase(sState) = "ACTIVE" Then
                ' Changes ACTIVE to UPDATE to avoid other devices following the resync
                ' instead of receiving update event.
                sState = "UPDATE"
                Vars.Value("State") = sState

                ' Every other CONNECTED connection on the same device is moved to HELDXFER by a
                ' nested call, so only the newly active connection stays connected.
                For Each oConn As Connection In Connections
                    If oConn Is Nothing Then

                    ElseIf oConn.Value("Device") = sDevice And oConn.Value("State") = "CONNECTED" And Not (oConn.Id = ConnId) Then
                        ' Simulate Loop Transfer
                        PostConnectionEvent(sDevice, oConn.Id, "HELDXFER")
                    End If
                Next
            ElseIf UCase(sState) = "CONNECTED" Then
                ' Digits collected before the call connected are reported as CalledTel with this
                ' event and then cleared from the connection.
                Dim sDigits As String = Connections(i).Value("DialedDigits")
                If Len(sDigits) > 0 Then
                    Vars.Value("CalledTel") = sDigits
                    Connections(i).Value("DialedDigits") = ""
                End If
            End If

            '  update connection variables
            Vars.Value("Id") = ""
            Vars.Value("Device") = sDevice
            ' Before the merge the packet's Id is blanked and its Device is forced to sDevice.
            Connections(i).Merge(Vars, False)

            '  clear, set and save the state
            If Len(sState) > 0 And Not (UCase(sState) = "UPDATE") Then
                Connections(i).Value("State") = sState
            Else
                Vars.Value("State") = Connections(i).Value("State")
            End If


            ' The fresh Connection has an empty Id, which the search above treats as a free slot.
            If UCase(sState) = "CLEARED" Then Connections(i) = New Connection

            '  generate connection update event
            EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
            Vars.Value("EventNo") = EventNo
        End SyncLock
        Vars.Value("Entity") = "CONNECTION"
        Vars.Value("Connection") = ConnId

        '  add connection update to debug file
        If m_Debug > 1 And Not (ConnId = "*") Then
            ' Each connection gets its own log file; /, : and * in the id become _ so the id can
            ' be used as a file name, and wildcard clears are not logged.
            My.Computer.FileSystem.WriteAllText(m_DebugDir & "Conn" & Replace(Replace(Replace(ConnId, "/", "_"), ":", "_"), "*", "_") & ".txt", Now.ToLongTimeString & "." & Now.Millisecond & ": " & Vars.OuterXml & vbCrLf, True)
        End If

        ' DontSend keeps the table change but suppresses the event.
        If Common.IsTrue(Vars.Value("DontSend")) Then Exit Sub

        ' A positive Delay sends the event through RaiseDelayEvent, which waits that long before
        ' raising it.
        If Val(Vars.Value("Delay")) > 0 Then
            ThreadPool.QueueUserWorkItem(AddressOf RaiseDelayEvent, Vars)
        Else
            ThreadPool.QueueUserWorkItem(AddressOf RaisePoolEvent, Vars)
        End If
        Exit Sub
ErrorHandler:
        DealError(Err.Description + " @ PostConnectionEvent")
        Resume Next
    End Sub


    ''' <summary>
    ''' Finds a connection of sDevice by exact id or, when ConnId starts with "#" and sDevice does
    ''' not, by state: "#RINGING" returns the first connection of that device whose State is
    ''' RINGING. Returns Nothing when either argument is empty or nothing matches.
    ''' </summary>
    Public Function GetConnection(ByVal sDevice As String, ByVal ConnId As String) As Connection
        On Error GoTo ErrorHandler

        Dim i As Integer

        If Len(sDevice) = 0 Or Len(ConnId) = 0 Then Return Nothing

        For i = 1 To UBound(Connections)
            If Not (Connections(i) Is Nothing) AndAlso Len(Connections(i).Id) Then
                If Connections(i).Value("Device") <> sDevice Then
                    'Do nothing
                ElseIf Left(ConnId, 1) = "#" AndAlso (Not (Left(sDevice, 1) = "#")) Then
                    If Connections(i).Value("State") = Mid(ConnId, 2) Then Return Connections(i)
                ElseIf Connections(i).Id = ConnId Then
                    Return Connections(i)
                End If
            End If
        Next

        Return Nothing

        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ GetConnection")
        Resume Next
    End Function


    ' This routine runs on a separate thread to make sure that we
    ' always send the event even if the calling thread returns
    ' before the event is fully processed.
    Public Sub RaisePoolEvent(ByVal state As Object)
        On Error GoTo ErrorHandler

        ' state is the packet that one of the Post methods queued.
        Dim Vars As dbPacket = state
        RaiseEvent EquipmentEvent(Vars)

        Exit Sub
ErrorHandler:
        DealError(Err.Description + "  @  RaisePoolEvent")
        Resume Next
    End Sub

    ' This routine runs on a separate thread to make sure that we
    ' always send the event even if the calling thread returns
    ' before the event is fully processed.
    Public Sub RaiseDelayEvent(ByVal state As Object)
        On Error GoTo ErrorHandler

        Dim Vars As dbPacket = state

        ' Delay is passed to Thread.Sleep as milliseconds, so Delay=500 holds the event on the
        ' pool thread for half a second.
        Threading.Thread.Sleep(Vars.Value("Delay"))

        RaiseEvent EquipmentEvent(Vars)

        Exit Sub
ErrorHandler:
        DealError(Err.Description + "  @  RaisePoolEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Runs on a pool thread after each collected digit. The local event is never signalled, so
    ''' WaitOne simply waits three seconds. The digits are then reported as CalledTel only if the
    ''' connection has not connected and no further digit arrived, which shows as an unchanged digit
    ''' length. Example: if "12" is followed by "123" within three seconds, the first wait sees
    ''' length 3 instead of 2 and quits, and the second one reports "123".
    ''' </summary>
    Sub SendDialedDigit(ByVal state As Object)
        On Error GoTo ErrorHandler

        Dim Conn As Connection = state
        Dim hEvent As Threading.ManualResetEvent
        Dim sDigits As String


        sDigits = Conn.Value("DialedDigits")

        If Len(sDigits) = 0 Then Exit Sub

        hEvent = New ManualResetEvent(False)
        hEvent.WaitOne(3000, False)

        If UCase(Conn.Value("Values\State")) = "CONNECTED" Then Exit Sub

        If Len(sDigits) <> Len(Conn.Value("DialedDigits")) Then Exit Sub

        ' The report passes the stored state back through PostConnectionEvent, so the state stays
        ' the same and only CalledTel is added.
        Me.PostConnectionEvent(Conn.Value("Device"), Conn.Id, Conn.Value("State"), New dbValues("CalledTel=" + sDigits))

        Exit Sub
ErrorHandler:
        DealError(Err.Description + "  @  SendDialedDigit")
        Resume Next
    End Sub

    'Remove unwanted non-digits from string keeping space, +, (, ) and .
    'as Commonly used in telephone numbers.
    Protected Function DigitsOnly(ByVal Txt As String, Optional ByVal AllowSpace As Boolean = False) As String
        ' Keeps 0-9, * and # only. With AllowSpace it also keeps . ( ) + when the next non-space
        ' character within the following ten is a digit, and it collapses spaces. Example: "+44
        ' (0)20-7" gives "440207", or "+44 (0)207" with AllowSpace.
        On Error GoTo ErrorHandler

        Dim Res As String

        Res = ""
        While Len(Txt)
            If InStr("0123456789*#", Left(Txt, 1)) Then Res = Res & Left(Txt, 1)
            ' The appended "x" covers the end of the string: with nothing left the first character
            ' is x, which is not a digit, so trailing punctuation is dropped.
            If AllowSpace And InStr(".()+", Left(Txt, 1)) And InStr("0123456789", Left(Trim(Mid(Txt, 2, 10)) & "x", 1)) > 0 Then Res = Res & Left(Txt, 1)
            ' Right(" " & Res, 1) is a space both when Res is empty and when Res already ends in a
            ' space, which blocks leading and repeated spaces.
            If AllowSpace And Left(Txt, 1) = " " And Not (Right(" " & Res, 1) = " ") Then Res = Res & " "
            Txt = Mid(Txt, 2)
        End While

        Return Res
        Exit Function
ErrorHandler:
        DealError(Err.Description + "  @  basGlobal.DigitsOnly")
        Resume Next
    End Function


    ''' <summary>
    ''' MonitorWait is set while one monitor request is being handled; MonitorTodo queues later
    ''' requests as "device,classtype;" entries.
    ''' </summary>
    Private MonitorWait As Boolean = False
    Private MonitorTodo As String = ""

    ''' <summary>
    ''' Returns False when the caller should handle the request now, and True when there is nothing
    ''' to do. A plain call sets MonitorWait if it was clear, or otherwise queues the request and
    ''' returns True. "#Next" pops the oldest entry into sDevice and sClassType and returns False;
    ''' when the queue is empty it clears MonitorWait and returns True.
    ''' </summary>
    Public Function MonitorWaitCheck(ByRef sDevice As String, ByRef sClassType As String) As Boolean
        On Error GoTo ErrorHandler

        If sDevice = "#Next" Then
            ' Take and remove the next one
            sDevice = Left(MonitorTodo, InStr(MonitorTodo & ";", ";") - 1)
            MonitorTodo = Mid(MonitorTodo, InStr(MonitorTodo & ";", ";") + 1)

            sClassType = Mid(sDevice, InStr(sDevice & ",", ",") + 1)
            sDevice = Left(sDevice, InStr(sDevice & ",", ",") - 1)

            If Len(sDevice) = 0 Then
                MonitorWait = False
                Return True
            End If
        ElseIf MonitorWait Then
            ' Add this one.
            MonitorTodo = MonitorTodo & sDevice & "," & sClassType & ";"
            Return True
        End If

        MonitorWait = True
        Return False

        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ Equipment.MonitorWait")
        Resume Next
    End Function

    Private SnapshotWait As Boolean = False
    Private SnapshotTodo As String = ""

    Public Sub DebugOutput(ByVal sDevice As String, ByVal sText As String)
        On Error GoTo ErrorHandler

        ' Appends a timestamped line to Dev<device>.txt in m_DebugDir, with slashes in the device
        ' name turned into underscores. Callers also pass names such as All, Error and Event to
        ' get equipment-wide logs.
        If m_Debug = 0 Then Exit Sub
        My.Computer.FileSystem.WriteAllText(m_DebugDir & "Dev" & Replace(sDevice, "/", "_") & ".txt", (Now.ToString() & "  " & sText & vbCrLf), True)

        Exit Sub
ErrorHandler:
        DealError(Err.Description + " @ Equipment.DebugOutput")
        Resume Next
    End Sub

    Public Property DebugMode() As Integer Implements Interfaces.IEquipment.DebugMode
        Get
            Return m_Debug
        End Get
        Set(ByVal value As Integer)
            m_Debug = value
            ' Setting any level also points m_DebugDir at the Log folder under the application
            ' directory.
            m_DebugDir = My.Application.Info.DirectoryPath & "\Log\"
        End Set
    End Property
    ' The stateobject object is a dummy we don't need and don't use.
    Private WithEvents gTimer As New Threading.Timer(AddressOf Timer_Tick, True, 1000, 1000)



    ''' <summary>
    ''' Set from UseGenerator; when set, Timer_Tick places random calls, answers ringing calls and
    ''' hangs up connected ones.
    ''' </summary>
    Private m_Auto As Boolean
    ''' <summary>
    ''' Comma list of devices the generator calls from and hangs up on; Connect may set it empty,
    ''' and then the monitored devices are used instead.
    ''' </summary>
    Private m_AutoExts As String = "*"
    Private m_Numbers() As String
    ''' <summary>
    ''' Scales the generator's per-tick chances; a Step of 0 or a non-numeric Step gives 10.
    ''' </summary>
    Private m_Step As Integer = 10

    Public Function Configure(ByVal Config As dbPacket) As dbResult Implements Interfaces.IEquipment.Configure
        On Error GoTo ErrorHandler

        ' Always answers FAILURE with the given configuration and changes nothing; settings are
        ' stored by Initialize.
        Return New dbResult("FAILURE", Config)

        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ Configure")
        Resume Next
    End Function


    Public Function Connect() As dbResult Implements Interfaces.IEquipment.Connect
        On Error GoTo ErrorHandler

        ' The connection is announced first; the generator settings are then read from m_Config,
        ' so they reflect whatever Initialize stored.
        PostEquipmentInformation("Connected")
        PostEquipmentState("CONNECTED")

        m_Auto = Common.IsTrue(m_Config.Value("UseGenerator"))
        m_AutoExts = Trim(m_Config.Value("DemoExts"))
        m_Step = Val(Trim(m_Config.Value("Step")))
        If m_Step = 0 Then m_Step = 10


        Dim sList As String = ""
        Dim sNumber As String

        ' Example: DemoNumbers "9 0123, ,+44-20" becomes {"90123", "4420"}. Entries that clean to
        ' nothing are skipped, and if none remain the built-in list is used, so m_Numbers is never
        ' empty after Connect.
        For Each sNumber In Trim(m_Config.Value("DemoNumbers")).Split(",")
            sNumber = DigitsOnly(sNumber)
            If Len(sNumber) > 0 Then sList = sList & "," & sNumber
        Next

        If Len(sList) > 0 Then
            m_Numbers = Mid(sList, 2).Split(",")
        Else
            m_Numbers = New String() {"01234556677", "02044445555", "0033122334455", "0049223334440"}
        End If

        Return New dbResult("SUCCESS")
        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ Connect")
        Resume Next
    End Function

    Public Function Disconnect() As dbResult Implements Interfaces.IEquipment.Disconnect
        On Error GoTo ErrorHandler

        ' Only reports the new state; the connection table, the generator settings and the timer
        ' are left as they are.
        PostEquipmentInformation("Disconnected")
        PostEquipmentState("DISCONNECTED")

        Return New dbResult("SUCCESS")
        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ Disconnect")
        Resume Next
    End Function

    Public Function GetDirectory() As dbResult Implements Interfaces.IEquipment.GetDirectory
        On Error GoTo ErrorHandler

        ' Publishes a fixed directory of extensions, a group, trunks and agents as a Directory
        ' event. Trunk short names start with L, which Timer_Tick uses to keep trunks out of
        ' generated calls.
        Dim Packet As New dbPacket("Packet")

        Packet.Value("Extensions\Extension1\ShortName") = "201"
        Packet.Value("Extensions\Extension1\Name") = "Tom Fielding"
        Packet.Value("Extensions\Extension2\ShortName") = "202"
        Packet.Value("Extensions\Extension2\Name") = "Sara Lindqvist"
        Packet.Value("Extensions\Extension3\ShortName") = "203"
        Packet.Value("Extensions\Extension3\Name") = "Omar Haddad"
        Packet.Value("Extensions\Extension4\ShortName") = "204"
        Packet.Value("Extensions\Extension4\Name") = "Nina Kowalski"

        Packet.Value("Groups\Group1\ShortName") = "100"
        Packet.Value("Groups\Group1\Name") = "Administration"

        Packet.Value("Trunks\Trunk1\ShortName") = "L101"
        Packet.Value("Trunks\Trunk1\Name") = "Trunk 101"
        Packet.Value("Trunks\Trunk2\ShortName") = "L102"
        Packet.Value("Trunks\Trunk2\Name") = "Trunk 102"

        Packet.Value("Agents\Agent1\ShortName") = "101"
        Packet.Value("Agents\Agent1\Name") = "Tom Fielding (Agent)"
        Packet.Value("Agents\Agent2\ShortName") = "102"
        Packet.Value("Agents\Agent2\Name") = "Sara Lindqvist (Agent)"

        PostEquipmentEvent("Directory", Packet)

        Return New dbResult("SUCCESS")
        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ GetDirectory")
        Resume Next
    End Function
    Public Function FeatureCommand(ByVal Packet As dbPacket) As dbResult Implements Interfaces.IEquipment.FeatureCommand
        On Error GoTo ErrorHandler

        Dim Device As String

        ' DND, FORWARD and MESSAGE become a device Update whose key is the feature name as given
        ' plus "State", so Feature "Dnd" with State "on" gives DndState=ON. USERSTATE is accepted
        ' with no effect, and any other feature is dialled as a MakeCall with the feature text as
        ' destination.
        Select Case UCase(Packet.Value("Feature"))
            Case "DND", "FORWARD", "MESSAGE"
                Device = Packet.Value("Device")
                PostDeviceEvent("Update", Device, New dbValues(Packet.Value("Feature") & "State=" & UCase(Packet.Value("State"))))
                Return New dbResult("SUCCESS")
            Case Else
                Select Case UCase(Packet.Value("Feature"))
                    Case "USERSTATE"
                        Return New dbResult("SUCCESS")
                    Case Else
                        Packet.Value("Command") = "MakeCall"
                        Packet.Value("Destination") = Packet.Value("Feature")
                        Me.ConnectionCommand(Packet)
                        Return New dbResult("SUCCESS")
                End Select
        End Select
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ FeatureCommand")
        Resume Next
    End Function

    Public Function GetProperty(ByVal sProperty As String) As Object Implements Interfaces.IEquipment.GetProperty
        On Error GoTo ErrorHandler

        ' Three property names give fixed answers; any other name returns Nothing.
        Select Case UCase(sProperty)
            Case "EXCLUSIVESTART"
                Return False
            Case "CONFIGURATION"
                Return (m_Config)
            Case "CAPABILITIES"
                Return New dbPacket("Capabilities", "CallFeature=No,Agent=Yes,AgentLogin=AgentId,AgentLogout=AgentId,BlindTransfer=Yes,ClearHold=Yes,Conference=No,Deflect=Yes,Pickup=Yes,VoiceMail=Yes,Volume=Yes,Recording=True")
            Case Else
                Return Nothing
        End Select

        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ GetProperty")
        Resume Next
    End Function

    Public Sub SetProperty(ByVal sProperty As String, ByVal oValue As Object) Implements Interfaces.IEquipment.SetProperty
        On Error GoTo ErrorHandler

        ' Any property is accepted and ignored.
        Exit Sub
ErrorHandler:
        DealError(Err.Description + " @ GetProperty")
        Resume Next
    End Sub

    Public Function Initialize(ByVal Config As dbPacket) As dbResult Implements Interfaces.IEquipment.Initialize
        On Error GoTo ErrorHandler

        ' Connect and GetProperty read the stored configuration later.
        m_Config = Config
        Return New dbResult("SUCCESS")
        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ Initialize")
        Resume Next
    End Function

    Public Function Monitor(ByVal sDevice As String, ByVal sClassType As String) As dbResult Implements Interfaces.IEquipment.Monitor
        On Error GoTo ErrorHandler

        ' Monitors is a string of "(device)" entries that ConnectionEvent, Snapshot and
        ' AgentCommand search. Monitoring a device twice adds it twice, and Unmonitor's Replace
        ' removes every copy.
        Monitors = Monitors & "(" & sDevice & ")"
        PostEquipmentInformation("Monitoring: " & sDevice)
        ' New devices start idle: online, logged out, with every feature off.
        PostDeviceEvent("Update", sDevice, New dbValues("State=ONLINE,MessageState=OFF,DndState=OFF,ForwardState=OFF,AgentState=LOGGEDOUT"))

        Return New dbResult("SUCCESS")
        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ Monitor")
        Resume Next
    End Function

    Private Monitors As String = ""

    Public Function Snapshot(ByVal sDevice As String) As dbResult Implements Interfaces.IEquipment.Snapshot
        On Error GoTo ErrorHandler

        Dim sState As String = "ONHOOK"
        Dim oConn As Connection

        ' RINGING wins at once, HELD beats OFFHOOK whatever the order, any other connection gives
        ' OFFHOOK, and no connection gives ONHOOK, or UNKNOWN for an unmonitored device. Example:
        ' a CONNECTED then a HELD connection give HELD.
        If InStr(Monitors, "(" & sDevice & ")") = 0 Then sState = "UNKNOWN"

        For Each oConn In Connections

            If oConn Is Nothing Then
            ElseIf sDevice = oConn.Value("Device") Then
                If oConn.Value("State") = "RINGING" Then
                    sState = "RINGING"
                    Exit For
                ElseIf oConn.Value("State") = "HELD" Then
                    sState = "HELD"
                ElseIf Not (sState = "HELD") Then
                    sState = "OFFHOOK"
                End If
            End If
        Next

        PostDeviceEvent("Update", sDevice, New dbValues("State=" & sState))

        Return New dbResult("SUCCESS")
        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ Snapshot")
        Resume Next
    End Function

    Public Function Unmonitor(ByVal sDevice As String) As dbResult Implements Interfaces.IEquipment.Unmonitor
        On Error GoTo ErrorHandler

        Monitors = Replace(Monitors, "(" & sDevice & ")", "")
        Return New dbResult("SUCCESS")
        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ Unmonitor")
        Resume Next
    End Function

    Public Function AgentCommand(ByVal Packet As dbPacket) As dbResult Implements Interfaces.IEquipment.AgentCommand
        On Error GoTo ErrorHandler

        Dim sDevice As String
        Dim sAgent As String
        sDevice = Packet.Value("Device")
        sAgent = Packet.Value("Agent")
        Dim sAcdGroup As String = Packet.Value("AcdGroup")

        ' Both the device and the agent id must appear in Monitors; login and logout are echoed
        ' back as device events that carry Agent and AcdGroup.
        If InStr(Monitors, "(" & sDevice & ")") = 0 Then Return New dbResult("FAILURE", "NOENTITY")
        If InStr(Monitors, "(" & sAgent & ")") = 0 Then Return New dbResult("FAILURE", "INVALIDUSER")

        Dim PacketOut As New dbPacket

        Select Case UCase(Packet.Value("Command"))
            Case "AGENTLOGIN"
                PacketOut = New dbPacket
                PacketOut.Value("Agent") = sAgent
                PacketOut.Value("AcdGroup") = sAcdGroup
                PostDeviceEvent("AgentLogin", sDevice, PacketOut)
                Return New dbResult("SUCCESS")
            Case "AGENTLOGOUT"
                PacketOut = New dbPacket
                PacketOut.Value("Agent") = sAgent
                PacketOut.Value("AcdGroup") = sAcdGroup
                PostDeviceEvent("AgentLogout", sDevice, PacketOut)
                Return New dbResult("SUCCESS")
        End Select

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ AgentCommand")
        Resume Next
    End Function

    Public Function ConnectionCommand(ByVal Packet As dbPacket) As dbResult Implements Interfaces.IEquipment.ConnectionCommand
        On Error GoTo ErrorHandler

        Dim sDevice As String
        Dim sConn As String
        Dim sConsult As String
        sDevice = Packet.Value("Device")
        sConn = Packet.Value("Connection")
        sConsult = Packet.Value("Consultation")

        Dim sCommand As String = UCase(Packet.Value("Command"))


        Dim sDest As String
        ' Destination is reduced to digits, * and #, so it holds no comma or equals sign when it
        ' is later put into a dbValues text.
        sDest = DigitsOnly(Packet.Value("Destination"))
        Dim sState As String = ""

        Dim Vars As New dbPacket("Packet")
        Dim oConn As New Connection
        Dim oConsult As New Connection
        Dim isExternal As Boolean = False

        ' Connection ids are "N" plus Call_Serial padded to six digits, so 7 gives N000007. Each
        ' leg gets its own id, while Call_Count gives the "C" id that all legs of one call share
        ' and that LinkedConnectionEvent matches on.
        Static Call_Serial As Object = 0
        ' Static variable used to generate unique connection ids of this demo equipment.
        Static Call_Count As Object = 0
        ' Static variable used to generate unique call ids of this demo equipment.

        If Len(sDevice) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")

        ' Commands outside this list need a Connection. oConn becomes the connection with that id.
        ' oConsult becomes the one named in Consultation or, for "*", the first connection of the
        ' device whose state does not contain "Held", and sConsult is rewritten to its id. If no
        ' match is found, the fresh Connection created at declaration is kept.
        If InStr(",MAKECALL,PICKUP,RESET", sCommand, CompareMethod.Text) = 0 Then

            If Len(sConn) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
            For Each oConnx As Connection In Connections
                If oConnx Is Nothing Then
                ElseIf oConnx.Id = sConn Then
                    oConn = oConnx
                ElseIf oConnx.Id = sConsult Or ((sConsult = "*" And oConnx.Value("Device") = sDevice And ((InStr(oConnx.Value("State", ""), "Held", CompareMethod.Text)) = 0))) Then
                    sConsult = oConnx.Id
                    oConsult = oConnx
                End If
            Next

        End If

        ' Select command
        Select Case sCommand

            Case "RESET"
                ' A single wildcard call clears every connection of the device.
                ConnectionEvent(sDevice, "*", "CLEARED", Nothing)

            Case "MAKECALL"
                ' A leading "*" simulates an incoming call: the number becomes the caller, and
                ' only a RINGING leg is created on the device.
                If Left(sDest, 1) = "*" Then
                    sDest = Mid(sDest, 2)
                    If sDevice = sDest Then Return New dbResult("FAILURE", "NODESTINATION")
                    Call_Serial += 1
                    sConn = "N" + Right("000000" & Call_Serial, 6)
                    Call_Count += 1
                    Vars.Value("Call") = "C" + Right("000000" & Call_Count, 6)
                    ' A leading 9 marks an outside number and is stripped, so "*90123" rings the
                    ' device with CallerTel "0123".
                    If Left(sDest, 1) = "9" Then
                        sDest = Mid(sDest, 2)
                        isExternal = True
                    End If
                    Vars.Value("CalledTel") = sDevice
                    Vars.Value("CallerTel") = sDest
                    ConnectionEvent(sDevice, sConn, "RINGING", Vars)

                Else

                    If sDevice = sDest Then Return New dbResult("FAILURE", "NODESTINATION")
                    ' A connected call on the device is put on hold first; if there is none,
                    ' ConnectionEvent returns False and the new call still goes ahead.
                    ConnectionEvent(sDevice, "*", "HELD", Vars, "CONNECTED")

                    Call_Serial += 1
                    sConn = "N" + Right("000000" & Call_Serial, 6)
                    Call_Count += 1
                    Vars.Value("Call") = "C" + Right("000000" & Call_Count, 6)
                    If Left(sDest, 1) = "9" Then
                        sDest = Mid(sDest, 2)
                        isExternal = True
                    End If
                    Vars.Value("CallerTel") = sDevice
                    Vars.Value("CalledTel") = sDest
                    ' The caller's leg goes through DIALTONE, DIALING and RINGBACK; an outside
                    ' call also gets a trunk, "1" plus the last two digits of the call count, so
                    ' call 12 gives 112.
                    ConnectionEvent(sDevice, sConn, "DIALTONE", Vars)
                    ConnectionEvent(sDevice, sConn, "DIALING", Vars)
                    If isExternal Then Vars.Value("Trunk") = "1" & Right("000000" & Call_Count, 2)
                    ConnectionEvent(sDevice, sConn, "RINGBACK", Vars)


                    Call_Serial += 1
                    sConn = "N" + Right("000000" & Call_Serial, 6)
                    Vars.Value("Device") = ""
                    ' The called device gets a second leg with its own id but the same Call value;
                    ' it rings only if that device is monitored, and ANSWER or the timer later
                    ' connects both legs.
                    ConnectionEvent(sDest, sConn, "RINGING", Vars)

                End If

            Case "PICKUP"
                Dim oDestConn As Connection

                oConn = Nothing
                ' Pickup takes the first ringing call of the device named in Destination and moves
                ' it to the requesting device as a new ringing leg with the same call data; the
                ' original leg is then cleared.
                For Each oDestConn In Connections
                    If Not (oDestConn Is Nothing) AndAlso oDestConn.Value("Device") = sDest AndAlso oDestConn.Value("State") = "RINGING" Then
                        oConn = oDestConn
                        Exit For
                    End If
                Next

                If oConn Is Nothing Then Return New dbResult("FAILURE", "WRONGSTATE")

                Call_Serial += 1
                sConn = "N" + Right("000000" & Call_Serial, 6)
                ConnectionEvent(sDevice, sConn, "RINGING", oConn.Clone(""))
                ConnectionEvent(sDest, oConn.Id, "CLEARED", Vars)

            Case "HOLD"

                ' Hold applies only to a CONNECTED connection and Unhold only to a held one;
                ' otherwise nothing is posted, but the command still returns SUCCESS.
                ConnectionEvent(sDevice, sConn, "HELD", Vars, "CONNECTED")

            Case "UNHOLD"

                ConnectionEvent(sDevice, sConn, "CONNECTED", Vars, "Held,HeldXfer")

            Case "ANSWER"

                ' Answer works only on a RINGING connection; the call's other legs are then
                ' connected as well.
                If ConnectionEvent(sDevice, sConn, "CONNECTED", Vars, "RINGING") Then
                    LinkedConnectionEvent(oConn, "CONNECTED", "", "")
                End If

            Case "HANGUP"

                ' The other legs are cleared before this one.
                LinkedConnectionEvent(oConn, "CLEARED", "", "")
                ConnectionEvent(sDevice, sConn, "CLEARED", Vars)

            Case "DEFLECT"

                ' Deflect and blind transfer ring the destination with oConn.Clone(""), so the new
                ' leg keeps the same Call value, and then clear the original leg. Deflect needs
                ' the leg RINGING, and blind transfer needs it CONNECTED.
                If oConn.Value("State") <> "RINGING" Then Return New dbResult("FAILURE", "WRONGSTATE")
                Call_Serial += 1
                sConn = "N" + Right("000000" & Call_Serial, 6)
                ConnectionEvent(sDest, sConn, "RINGING", oConn.Clone(""))
                ConnectionEvent(sDevice, oConn.Id, "CLEARED", Vars)

            Case "SETUPTRANSFER", "SETUPCONFERENCE"

                ' The device is taken from the connection itself. The call goes to HELDXFER and a
                ' new MakeCall dials the destination; that MakeCall's hold step does not touch
                ' this call, because it is no longer CONNECTED.
                sDevice = oConn.Value("Device")
                If ConnectionEvent(sDevice, sConn, "HELDXFER", Vars, "CONNECTED") Then
                    Me.ConnectionCommand(New dbValues("Device=" & sDevice & ",Destination=" & sDest & ",Command=MakeCall"))
                End If

            Case "TRANSFERBLIND"

                If oConn.Value("State") <> "CONNECTED" Then Return New dbResult("FAILURE", "WRONGSTATE")
                Call_Serial += 1
                sConn = "N" + Right("000000" & Call_Serial, 6)
                ConnectionEvent(sDest, sConn, "RINGING", oConn.Clone(""))
                ConnectionEvent(sDevice, oConn.Id, "CLEARED", Vars)

            Case "TRANSFERCOMPLETE"

                ' The consultation's other leg is cleared first, and its device and former state
                ' come back in sDest and sState. The consultation is then cleared, a new leg on
                ' that device in that state carries the held call's data, and finally the held
                ' call is cleared. Example: consulting 202 while CONNECTED ends with a new
                ' CONNECTED leg on 202 that is in the original call.
                LinkedConnectionEvent(oConsult, "CLEARED", sDest, sState)
                ConnectionEvent(sDevice, sConsult, "CLEARED", Vars)
                Vars = oConn.Clone("Packet")
                ' Id and State are blanked so the held call's own id and state are not merged into
                ' the new leg.
                Vars.Value("Id") = ""
                Vars.Value("State") = ""

                Call_Serial += 1
                sConsult = "N" + Right("000000" & Call_Serial, 6)

                ConnectionEvent(sDest, sConsult, sState, Vars)
                ConnectionEvent(sDevice, sConn, "CLEARED", Nothing)

            Case "TRANSFERCANCEL"

                ' Cancel clears every leg of the consultation and returns the held call to
                ' CONNECTED, but only if it is in HELDXFER.
                LinkedConnectionEvent(oConsult, "CLEARED")
                ConnectionEvent(sDevice, sConsult, "CLEARED", Vars)
                ConnectionEvent(sDevice, sConn, "CONNECTED", Vars, "HELDXFER")

            ' SENDDTMF is accepted and does nothing.
            Case "SENDDTMF"


            Case Else

                Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

        End Select

        Return New dbResult("SUCCESS")
        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ ConnectionCommand")
        Resume Next
    End Function


    Private Function ConnectionEvent(ByVal sDevice As String, ByVal sConn As String, ByVal sState As String, ByVal Packet As dbPacket, Optional ByVal StatesNeeded As String = "") As Boolean
        On Error GoTo ErrorHandler

        Dim Conn As Connection

        ' Every simulated change passes through here, so an unmonitored device gets no event and
        ' False comes back.
        If InStr(Monitors, "(" & sDevice & ")") = 0 Then Return False

        ' StatesNeeded is searched for the connection's state, ignoring case, and "*" resolves to
        ' the first qualifying connection of the device; "*" with "CONNECTED" finds the device's
        ' connected call.
        If Len(StatesNeeded) > 0 Then
            Dim bFound As Boolean = False
            For Each Conn In Connections
                If Conn Is Nothing Then
                ElseIf Conn.Id = sConn Or (sConn = "*" And Len(Conn.Id) > 0 AndAlso Conn.Value("Device") = sDevice) Then
                    If InStr(StatesNeeded, Conn.Value("State"), CompareMethod.Text) Then
                        sConn = Conn.Id
                        bFound = True
                        Exit For
                    End If
                End If
            Next
            If Not bFound Then Return False
        End If
        PostConnectionEvent(sDevice, sConn, sState, Packet)
        Return True
        Exit Function
ErrorHandler:
        DealError(Err.Description + " @ ConnectionEvent")
        Resume Next
    End Function

    ''' <summary>
    ''' Posts sState to every other connection that has Conn's Call value and a monitored device. On
    ''' return sDevice holds the device of the last other leg found, and sLastState holds the prior
    ''' state of the last leg that was posted to; TRANSFERCOMPLETE uses both.
    ''' </summary>
    Private Sub LinkedConnectionEvent(ByVal Conn As Connection, ByRef sState As String, Optional ByRef sDevice As String = "", Optional ByRef sLastState As String = "")
        On Error GoTo ErrorHandler

        Dim ConnDest As Connection
        Dim sConnId As String = Conn.Id
        Dim sCall As String = Conn.Value("Call")

        For Each ConnDest In Connections
            If ConnDest Is Nothing Then
            ElseIf ConnDest.Id = sConnId Then
            ElseIf sCall = ConnDest.Value("Call") Then
                sDevice = ConnDest.Value("Device")
                If InStr(Monitors, "(" & sDevice & ")") > 0 Then
                    sLastState = ConnDest.Value("State")
                    PostConnectionEvent(sDevice, ConnDest.Id, sState)
                End If
            End If
        Next

        Exit Sub
ErrorHandler:
        DealError(Err.Description + " @ LinkedConnectionEvent")
        Resume Next
    End Sub

    Sub Timer_Tick(ByVal state As Object)
        On Error GoTo ErrorHandler

        ' Runs once a second on a pool thread. It may pick a device for a new call, then ages the
        ' connections: after ten seconds RINGBACK becomes CONNECTED, and with the generator on
        ' RINGING is answered and CONNECTED calls may be hung up.
        Static iBusy As Short

        Dim i As Integer
        Dim sDev As String = ""
        Dim cnt As Integer

        ' The timer does not wait for a running handler, so iBusy makes a tick that starts during
        ' the previous one return at once.
        If iBusy <> 0 Then Exit Sub
        iBusy = -1

        If m_Auto Then
            ' The chance of a new call per tick is 0.001 × m_Step × the Occur count over Monitors;
            ' Step 10 with a count of 4 gives 0.04.
            If Rnd() < (0.001 * m_Step * Occur(Monitors, "\)")) Then
                If Len(m_AutoExts) > 0 Then
                    sDev = m_AutoExts & ","
                Else
                    ' Without DemoExts the monitored list "(201)(202)" becomes "201,202,".
                    sDev = Replace(Replace(Monitors, "(", ""), ")", ",")
                End If
                cnt = Occur(sDev, ",")
                ' Int(Rnd() * cnt) gives an index from 0 to cnt-1 in the split list, whose last
                ' item is empty because of the trailing comma.
                sDev = sDev.Split(",")(Int(Rnd() * cnt))
                If Left(sDev, 1) = "L" Then sDev = "" ' Remove Trunks from array
            End If
        End If


        For i = 0 To UBound(Connections)
            If Connections(i) Is Nothing Then
                'Do Nothing
            Else
                ' A device that already has a connection is not used for a new call.
                If Connections(i).Value("Device") = sDev Then sDev = ""
                If Now.Subtract(Connections(i).Created).TotalSeconds > 10 Then
                    Select Case UCase(Connections(i).Value("State"))
                        Case "RINGBACK"
                            If ConnectionEvent(Connections(i).Value("Device"), Connections(i).Id, "CONNECTED", Nothing) Then
                                LinkedConnectionEvent(Connections(i), "CONNECTED")
                            End If
                        Case "RINGING"
                            If m_Auto Then
                                If ConnectionEvent(Connections(i).Value("Device"), Connections(i).Id, "CONNECTED", Nothing) Then
                                    LinkedConnectionEvent(Connections(i), "CONNECTED")
                                End If
                            End If
                        Case "CONNECTED"
                            If m_Auto Then
                                ' A CONNECTED call on a generator device ends with chance 0.01 ×
                                ' m_Step per tick, which is 10% a second with the default Step.
                                If Rnd() < (0.01 * m_Step) Then
                                    If InStr("," & m_AutoExts & ",", "," & Connections(i).Value("Device") & ",") > 0 Then
                                        ' The other legs are cleared first, while the slot still holds this call.
                                        LinkedConnectionEvent(Connections(i), "CLEARED")
                                        ConnectionEvent(Connections(i).Value("Device"), Connections(i).Id, "CLEARED", Nothing)
                                    End If
                                End If
                            End If
                    End Select
                End If
            End If
        Next

        If Len(sDev) > 0 Then
            Dim Packet As New dbPacket
            Packet.Value("Device") = sDev
            Packet.Value("Command") = "Makecall"
            ' Half of the generated calls get a "*" prefix and so arrive as incoming calls.
            ' m_Numbers is set here, because sDev can be chosen only while m_Auto is on, and only
            ' Connect sets m_Auto, after filling m_Numbers.
            Packet.Value("Destination") = IIf(Rnd() < 0.5, "*", "") & Trim(m_Numbers(Int(Rnd() * (m_Numbers.Length))))
            ConnectionCommand(Packet)
        End If

        ' Clearing iBusy on the normal path lets the next tick run.
        iBusy = 0
        Exit Sub
ErrorHandler:
        DealError(Err.Description + " @ Timer_Tick")
        Resume Next
    End Sub

End Class

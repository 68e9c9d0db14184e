' Pairs up external calls that look like the same conversation and asks the server to join them.
' Server events arrive through scSession, are tagged with their source and queued on qMaster. The
' queue handler runs start-up, starts the call monitor and keeps the shared Calls table current
' under CallsLock. A one-second timer clears completed calls and checks each changed, unmatched
' call against every other call. It scores with CompareCallsChannel when channel definitions are
' loaded and with CompareCallsFuzzy otherwise, then sends JoinCalls for the best candidate above
' gMinimumMatch. Channel trunk and channel ranges are parsed into numbers whenever the channel
' list changes.
Imports UCClient

Module UCCallMatcher

    ''' <summary>
    ''' Seconds a call is kept after its Completed time before the timer clears its slot; matched
    ''' calls use the shorter gKeepMatchedCalls instead.
    ''' </summary>
    Public gKeepCompletedCalls As Integer = 10
    ''' <summary>
    ''' Seconds a matched call is kept after completion; checked only for calls whose Matched flag
    ''' is set.
    ''' </summary>
    Public gKeepMatchedCalls As Integer = 3
    ''' <summary>
    ''' Score threshold in percent, which a candidate must exceed strictly. Initialize replaces it
    ''' with the MinimumMatch setting and falls back to 60 when that is missing, zero or negative.
    ''' </summary>
    Public gMinimumMatch As Integer = 60
    ''' <summary>
    ''' Configuration record read by Initialize; supplies Debug and MinimumMatch.
    ''' </summary>
    Public gConfig As New dbPacket

    ''' <summary>
    ''' DiagOutput writes a message only when its level is at most this value, so 0 suppresses
    ''' levels 1 to 4, all the levels used here.
    ''' </summary>
    Public gDebug As Integer = 0

    ''' <summary>
    ''' One call as last reported by the MonCalls monitor, plus its matching state; MonitorEvent
    ''' creates and updates instances and the timer compares them, both while holding CallsLock.
    ''' </summary>
    Public Class clsCall
        Public Id As String
        ''' <summary>
        ''' Latest Values sub-packet from the monitor, replaced whole on every update, so the
        ''' properties below read the newest data.
        ''' </summary>
        Public Packet As dbPacket
        ''' <summary>
        ''' Holds MatchPerc and MatchId for the best candidate found by Compare; an absent MatchPerc
        ''' reads as 0 through Val.
        ''' </summary>
        Public Comparisons As New dbPacket
        ''' <summary>
        ''' Time the object was created, i.e. when MonitorEvent first saw this Id, not a time from
        ''' the telephone system; the fuzzy score compares these times.
        ''' </summary>
        Public Start As Date = Now
        ''' <summary>
        ''' Far-future placeholder until a REMOVE event sets it to Now, so the timer's age checks
        ''' stay negative while the call is live.
        ''' </summary>
        Public Completed As Date = #1/1/2099#
        ''' <summary>
        ''' Set on both calls of a pair by Compare; a matched call is no longer scanned as the
        ''' left-hand call and is dropped gKeepMatchedCalls seconds after completion.
        ''' </summary>
        Public Matched As Boolean = False
        ''' <summary>
        ''' Shared colour of a matched pair; White marks an unmatched call.
        ''' </summary>
        Public BackColor As System.Drawing.Color = Color.White
        ''' <summary>
        ''' Set by MonitorEvent on each update; the timer scores only unmatched calls with this flag
        ''' set.
        ''' </summary>
        Public Changed As Boolean = True
        Public State As String = ""
        ''' <summary>
        ''' Default indexer, so Me("Trunk") reads field Trunk of Packet.
        ''' </summary>
        Default Public Property Value(ByVal sName As String)
            Get
                Return Packet.Value(sName)
            End Get
            Set(ByVal Value)
                Packet.Value(sName) = Value
            End Set
        End Property
        ''' <summary>
        ''' True when the packet names a channel or trunk, or when ExternalTel finds a number of at
        ''' least 8 characters; Compare scores only pairs where both calls are External.
        ''' </summary>
        Public ReadOnly Property External() As Boolean
            Get
                If Len(Me("Channel")) > 0 Then Return True
                If Len(Me("Trunk")) > 0 Then Return True
                Dim sTel As String = Me.ExternalTel
                If Len(sTel) >= 8 Then Return True
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Takes the caller number when it has 8 or more characters, else the called number under
        ''' the same rule, else empty. For caller 201 and called 0123456789 it returns 0123456789.
        ''' </summary>
        Public ReadOnly Property ExternalTel() As String
            Get
                On Error GoTo Err_Handler

                Dim sTel As String = Packet.Value("CallerContact\Tel")
                If Len(sTel) < 8 Then sTel = Packet.Value("CalledContact\Tel")
                If Len(sTel) < 8 Then sTel = ""
                Return sTel

Err_Handler:
                DealError(Err.Description & "  @  ExternalTel")
                Resume Next
            End Get
        End Property
        ''' <summary>
        ''' Scores cCall as a match for this call and makes it the new best candidate if the score
        ''' beats both the threshold and this call's current best. For a pair that is not external
        ''' on both sides, iPerc stays 0 and cannot pass. The timer runs this while holding
        ''' CallsLock, which the loop over Calls relies on.
        ''' </summary>
        Public Sub Compare(ByVal cCall As clsCall)
            On Error GoTo Err_Handler

            Dim iPerc As Integer
            If Me.External And cCall.External Then
                ' With no channel definitions loaded, the score rests on numbers and timing only;
                ' otherwise the trunk and channel ranges decide first.
                If Channels.Count = 0 Then
                    iPerc = CompareCallsFuzzy(Me, cCall)
                    DiagOutput(2, "FuzzyResult:  = " & iPerc & Me.DebugOutput() & "; " & cCall.DebugOutput())
                Else
                    iPerc = CompareCallsChannel(Me, cCall)
                    DiagOutput(2, "FuzzyChannel: " & iPerc & " = " & Me.DebugOutput() & "; " & cCall.DebugOutput())
                End If
            End If
            ' The score must be strictly greater than the threshold and than this call's best
            ' candidate so far. A call already matched to another is no candidate.
            If iPerc > gMinimumMatch And iPerc > Val(CStr(Me.Comparisons.Value("MatchPerc"))) And Not cCall.Matched Then

                ' Moves the shared colour one step through a fixed cycle so each new pair gets the
                ' next colour. Any colour not listed, GreenYellow included, restarts at Red, so
                ' the first pair after start-up gets Orange.
                Select Case gLastColor
                    Case Color.Red : gLastColor = Color.Orange
                    Case Color.Orange : gLastColor = Color.Yellow
                    Case Color.Yellow : gLastColor = Color.Green
                    Case Color.Green : gLastColor = Color.Blue
                    Case Color.Blue : gLastColor = Color.Indigo
                    Case Color.Indigo : gLastColor = Color.Pink
                    Case Color.Pink : gLastColor = Color.Brown
                    Case Color.Brown : gLastColor = Color.Maroon
                    Case Color.Maroon : gLastColor = Color.GreenYellow
                    Case Else : gLastColor = Color.Red
                End Select

                ' The earlier candidate, now beaten, goes back to unmatched.
                For Each cPrev As clsCall In Calls
                    If cPrev IsNot Nothing AndAlso cPrev.Id = CStr(Me.Comparisons.Value("MatchId")) Then cPrev.Matched = False : cPrev.BackColor = Color.White
                Next
                ' Flagging cCall makes other calls refuse it as a candidate; flagging Me stops the
                ' timer from scanning this call again on later ticks.
                cCall.Matched = True
                cCall.BackColor = gLastColor

                Me.Matched = True
                Me.BackColor = gLastColor

                ' The best candidate so far; the timer joins the one left after the scan.
                Me.Comparisons.Value("MatchPerc") = iPerc
                Me.Comparisons.Value("MatchId") = cCall.Id

            End If

            Exit Sub
Err_Handler:
            DealError(Err.Description & "  @  clsCall.Compare")
            Resume Next
        End Sub
        ''' <summary>
        ''' One-line summary of start time, numbers, direction, external flag, state, trunk and
        ''' channel, used in diagnostic messages.
        ''' </summary>
        Public Function DebugOutput() As String
            On Error GoTo Err_Handler

            Return CStr(Start) & " " & CallerTel & "->" & CalledTel & " " & Direction & " " & External & " " & State & " " & Me("Trunk") & "/" & Me("Channel")

Err_Handler:
            DealError(Err.Description & "  @  clsCall.DebugOutput")
            Resume Next
        End Function
        Public ReadOnly Property Direction() As String
            Get
                Return CStr(Packet.Value("Direction"))
            End Get
        End Property
        Public ReadOnly Property CallerTel() As String
            Get
                Return CStr(Packet.Value("CallerContact\Tel"))
            End Get
        End Property
        Public ReadOnly Property CalledTel() As String
            Get
                Return CStr(Packet.Value("CalledContact\Tel"))
            End Get
        End Property
        Public ReadOnly Property OriginalCallerTel() As String
            Get
                Return CStr(Packet.Value("CallerContact\OriginalTel"))
            End Get
        End Property
        Public ReadOnly Property OriginalCalledTel() As String
            Get
                Return CStr(Packet.Value("CalledContact\OriginalTel"))
            End Get
        End Property

        ''' <summary>
        ''' Total duration from the packet, 0 when absent; a positive value on the first call adds
        ''' the duration term to the fuzzy score.
        ''' </summary>
        Public ReadOnly Property Duration() As Integer
            Get
                Return CInt(Packet.Value("DurationTotal", 0))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Server connection; its AsyncEvent and AsyncMonitor handlers only tag packets and push them
    ''' onto qMaster.
    ''' </summary>
    Public WithEvents scSession As Session
    ''' <summary>
    ''' Packets queued here come back through NextEvent to qMaster_NextEvent for processing.
    ''' </summary>
    Public WithEvents qMaster As New EventQueue(False)

    ''' <summary>
    ''' Slot table of live calls, starting with one empty slot. Cleared slots are Nothing, and
    ''' MonitorEvent reuses them before growing the array.
    ''' </summary>
    Public Calls(0) As clsCall
    ' The lock over Calls, which ReDim replaces when the table grows.
    Public CallsLock As New Object

    ''' <summary>
    ''' Channel definitions with Trunks and Channels ranges; Nothing until the session connects. Its
    ''' Added, Removed and Updated events re-parse every range.
    ''' </summary>
    Public WithEvents Channels As Entities = Nothing
    ''' <summary>
    ''' Service record for this matcher; reset to an empty entity when the session disconnects or
    ''' the record shows no license.
    ''' </summary>
    Public WithEvents xService As New Entity(New dbPacket, Nothing)

    Public CurrPath As String = ""
    ''' <summary>
    ''' Signalled by a QUIT command to release Main when running with -debug.
    ''' </summary>
    Public mrQuit As New System.Threading.ManualResetEvent(False)

    Public MatchColors As New dbPacket
    Public gLastColor As System.Drawing.Color = Color.Red

    ''' <summary>
    ''' Drives Timer1_Timer once a second after a successful connection.
    ''' </summary>
    Private WithEvents Timer1 As System.Threading.Timer

    ''' <summary>
    ''' If -debug appears anywhere in the command line (any case), the process runs on the desktop:
    ''' it opens the debug window on its own thread, queues Initialize and blocks until QUIT.
    ''' Otherwise it hands control to the Windows service host with BaseService.
    ''' </summary>
    Public Sub Main()
        On Error GoTo Err_Handler

        If My.Application.CommandLineArgs.Count > 0 Then
            If InStr(Command(), "-debug", vbTextCompare) > 0 Then ' running as a desktop application

                ShowDebug()

                ' Start-up goes through the same queue and handler as commands from the server.
                qMaster.EnqueueCommand("Initialize", "")

                mrQuit.WaitOne()

                Quit()

                System.Threading.Thread.Sleep(2000)

                End
                Exit Sub
            End If
        End If

        System.ServiceProcess.ServiceBase.Run(New BaseService)

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  Main")
        Resume Next
    End Sub
    Public Sub ShowDebug()
        Dim thr As New System.Threading.Thread(AddressOf ShowDebugThread)
        thr.Start()

    End Sub
    ''' <summary>
    ''' Shows the debug form modally, so this thread lives as long as the window is open.
    ''' </summary>
    Public Sub ShowDebugThread()

        Dim frm As New frmDebug
        frm.ShowDialog()

    End Sub

    ''' <summary>
    ''' Waits two seconds, then ends the process.
    ''' </summary>
    Public Sub Quit()
        On Error GoTo Err_Handler

        System.Threading.Thread.Sleep(2000)

        End

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  Quit")
        Resume Next
    End Sub

    ''' <summary>
    ''' Dispatches queued packets: Session packets go to SessionEvent, Monitor packets go to
    ''' MonitorEvent, and anything else is read as a command. Source is upper-cased, so the
    ''' mixed-case tags set by the async handlers still match.
    ''' </summary>
    Private Sub qMaster_NextEvent(ByVal pEvent As UCClient.dbPacket) Handles qMaster.NextEvent
        On Error GoTo Err_Handler

        Select Case UCase(pEvent.Value("Source"))

            Case "SESSION"
                SessionEvent(pEvent.Value("Category"), pEvent.Value("Command"), pEvent)
                Exit Sub

            Case "MONITOR"
                MonitorEvent(pEvent.Value("MonitorId"), pEvent.Value("Event"), pEvent)
                Exit Sub

        End Select

        Select Case UCase(pEvent.Value("Command"))

            Case "INITIALIZE"
                Initialize()

            Case "PING"

            ' Releases Main's wait before ending the process.
            Case "QUIT"
                mrQuit.Set()
                Quit()

        End Select

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  qMaster_NextEvent")
        Resume Next
    End Sub
    ''' <summary>
    ''' Loads settings, connects as the matching service and, on success, starts the timer, reads
    ''' the MATCHING configuration and publishes ONLINE. Channel loading and call monitoring start
    ''' later, when the CONNECTED session event arrives.
    ''' </summary>
    Public Sub Initialize()
        On Error GoTo Err_Handler

        Dim rResult As dbResult

        Call LoadSettings("")

        ' Load settings from the command line
        For Each sValue As String In My.Application.CommandLineArgs
            ' Each argument becomes a machine setting: the name is the text before the first '='
            ' with every '-' removed, and the value is the rest. -Level=3 sets Level to 3; -debug
            ' sets debug to an empty string.
            xMachineSettings.Value(Replace(Left(sValue, InStr(sValue & "=", "=") - 1), "-", "")) = Mid(sValue, InStr(sValue & "=", "=") + 1)
        Next

        CurrPath = My.Application.Info.DirectoryPath & "\"

        scSession = New UCClient.Session

        rResult = scSession.AutoConnectService(GetSetting("Machine\Server", "255.255.255.255"), "UC Call Matcher", "SVC", "MATCHING")
        If rResult.Success = True Then

            ' First tick after one second, then every second; the callbacks run on thread-pool
            ' threads, hence CallsLock.
            Timer1 = New System.Threading.Timer(AddressOf Timer1_Timer, Nothing, 1000, 1000)

            SendText("Loading configuration")

            rResult = scSession.dbGet("SYSTEMPAGE", New dbFilter("Id", "MATCHING"))
            gConfig = rResult.FirstEntity
            gDebug = CInt(Val(gConfig.Value("Debug")))
            ' Val of a missing or non-numeric value gives 0, which the next line turns into 60.
            gMinimumMatch = CInt(Val(gConfig.Value("MinimumMatch", "")))
            If gMinimumMatch <= 0 Then gMinimumMatch = 60

            scSession.dbHost("SYSTEMPAGE", "MATCHING-HOST", New dbHosts("MATCHING"))
            scSession.dbSet("SYSTEMPAGE", New dbFilter("Id", "MATCHING"), New dbValues("State=ONLINE"))

            SendText("Loading devices")
        ElseIf rResult.ErrorCode = "NOPERMISSION" Then
            SendText("No license found")
            scSession.dbSet("SYSTEMPAGE", New dbFilter("Id", "MATCHING"), New dbValues("State=NOLICENSE"))
        End If

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  Initialize")
        Resume Next
    End Sub

    ''' <summary>
    ''' Publishes a status text on the MATCHING system page.
    ''' </summary>
    Public Sub SendText(ByVal sText As String)
        On Error GoTo Err_Handler

        Dim vValues As New dbValues
        vValues.Value("Text") = sText
        scSession.dbSet("SYSTEMPAGE", New dbFilter("Id", "MATCHING"), vValues)

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  SendText")
        Resume Next
    End Sub
    ''' <summary>
    ''' Runs each second under CallsLock. It clears slots whose calls completed more than
    ''' gKeepCompletedCalls seconds ago, or more than gKeepMatchedCalls seconds ago for matched
    ''' calls. Each unmatched call with Changed set is compared against every other slot, and a join
    ''' is requested with the best candidate found.
    ''' </summary>
    Public Sub Timer1_Timer(ByVal state As Object)
        On Error GoTo Err_Handler

        Dim iC1 As Integer, iC2 As Integer
        Dim sMatchId As String
        SyncLock CallsLock
            For iC1 = 0 To UBound(Calls)
                If Not Calls(iC1) Is Nothing Then
                    ' DateDiff is negative while Completed still holds its far-future default, so
                    ' a call is cleared here only after a REMOVE.
                    If DateDiff(DateInterval.Second, Calls(iC1).Completed, Now) > gKeepCompletedCalls Then
                        Calls(iC1) = Nothing : Continue For
                    End If
                    If Calls(iC1).Matched Then
                        If DateDiff(DateInterval.Second, Calls(iC1).Completed, Now) > gKeepMatchedCalls Then
                            Calls(iC1) = Nothing : Continue For
                        End If
                    Else
                        If Calls(iC1).Changed Then
                            For iC2 = 0 To UBound(Calls)
                                ' A call is not compared with itself, and empty slots are skipped.
                                If iC1 <> iC2 Then
                                    If Not Calls(iC2) Is Nothing Then
                                        Calls(iC1).Compare(Calls(iC2))
                                    End If
                                End If
                            Next
                            ' Only Compare sets MatchId, so a non-empty value means some candidate
                            ' passed the threshold; the candidate's Id goes first in the JoinCalls
                            ' packet and this call's Id second.
                            sMatchId = CStr(Calls(iC1).Comparisons.Value("MatchId"))
                            If Len(sMatchId) > 0 Then
                                scSession.dbCommand("SESSION", "JoinCalls", New dbPacket("Packet", "CallId1=" & sMatchId & ",CallId2=" & Calls(iC1).Id), "Tmp")
                            End If

                        End If
                    End If
                End If
            Next
        End SyncLock

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  Timer1_Timer")
        Resume Next
    End Sub

    ''' <summary>
    ''' Tags each asynchronous packet with its origin and session category, then queues it. Packets
    ''' without an event name are marked Host, so qMaster_NextEvent reads their own Command field.
    ''' </summary>
    Private Sub scSession_AsyncEvent(ByVal sEventCategory As String, ByVal sEventName As String, ByVal xPacket As dbPacket) Handles scSession.AsyncEvent
        On Error GoTo Err_Handler

        If xPacket Is Nothing Then Exit Sub
        If Len(sEventName) = 0 Then
            xPacket.Value("Source") = "Host"            ' Remember where the event has come from
        Else
            xPacket.Value("Source") = "Session"
            xPacket.Value("Command") = sEventName
        End If

        xPacket.Value("Category") = sEventCategory              ' Remember which session the event has come from
        qMaster.EnqueuePacket(xPacket)
        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  scSession_AsyncEvent")
        Resume Next
    End Sub
    ''' <summary>
    ''' Queues monitor packets tagged Monitor, storing the monitor id as MonitorId and the event
    ''' name as Command.
    ''' </summary>
    Private Sub scSession_AsyncMonitor(ByVal sMonitorId As String, ByVal sEventName As String, ByVal xPacket As dbPacket) Handles scSession.AsyncMonitor
        On Error GoTo Err_Handler

        If xPacket Is Nothing Then Exit Sub
        xPacket.Value("Source") = "Monitor"             ' Remember where the event has come from
        xPacket.Value("MonitorId") = sMonitorId    ' Remember which monitor the event has come from
        xPacket.Value("Command") = sEventName      ' The original event been set back as the new event
        qMaster.EnqueuePacket(xPacket)
        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  scSession_AsyncMonitor")
        Resume Next
    End Sub
    ''' <summary>
    ''' Applies one MonCalls event to Calls under CallsLock. A known Id is updated in place, or just
    ''' stamped as completed on REMOVE. A new Id takes the first empty slot, or a slot appended with
    ''' ReDim Preserve when none is free. A REMOVE for an unknown Id changes nothing, and events
    ''' without a Values sub-packet are dropped.
    ''' </summary>
    Private Sub MonitorEvent(ByVal sMonitorId As String, ByVal sCmd As String, ByVal xPacket As dbPacket)
        On Error GoTo Err_Handler

        Dim iC1 As Integer, iIndex As Integer
        Dim sId As String = xPacket.Value("Id")
        Dim pPacket As dbPacket = xPacket.SubPacket("Values", False)
        Select Case sMonitorId
            Case "MonCalls"
                If pPacket Is Nothing Then Exit Sub
                SyncLock CallsLock
                    iIndex = -1
                    For iC1 = 0 To UBound(Calls)
                        If Calls(iC1) Is Nothing Then
                            ' Remembers the first free slot while the scan continues looking for
                            ' an existing call with this Id.
                            If iIndex = -1 Then iIndex = iC1
                        Else
                            If Calls(iC1).Id = sId Then
                                If sCmd = "REMOVE" Then
                                    ' The scan goes on after a REMOVE match; the timer frees the
                                    ' slot once the keep time has passed.
                                    Calls(iC1).Completed = Now
                                Else
                                    iIndex = iC1 : GoTo Update_Call
                                End If
                            End If
                        End If
                    Next
                    If sCmd = "REMOVE" Then
                        Exit Sub
                    Else
                        If iIndex = -1 Then
                            iIndex = UBound(Calls) + 1
                            ' ReDim Preserve builds a new, longer array, which is why this code
                            ' and the timer lock on CallsLock rather than on Calls itself.
                            ReDim Preserve Calls(iIndex)
                        End If
                    End If
                    Calls(iIndex) = New clsCall
                    Calls(iIndex).Id = sId
' Fresh and updated calls both land here; setting Changed makes the timer rescore the call on its
' next tick.
Update_Call:
                    Calls(iIndex).Packet = pPacket
                    Calls(iIndex).State = pPacket.Value("State")
                    Calls(iIndex).Changed = True
                End SyncLock
        End Select
        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  MonitorEvent")
        Resume Next
    End Sub
    ''' <summary>
    ''' On CONNECTED, loads the service record and, unless it is missing or marked NOLICENSE, loads
    ''' the channel list, parses its ranges and starts the MonCalls monitor that MonitorEvent
    ''' handles.
    ''' </summary>
    Private Sub SessionEvent(ByVal sEventCategory As String, ByVal sCmd As String, ByVal xPacket As dbPacket)
        On Error GoTo Err_Handler

        Select Case sCmd
            Case "CONNECTED"
                xService = scSession.dbGetEntity("SYSTEMPAGE", "MATCHING", Nothing, True)
                If xService Is Nothing OrElse xService.Value("State") = "NOLICENSE" Then
                    xService = New Entity(New dbPacket, Nothing)
                    Exit Sub
                End If
                Channels = scSession.dbGetEntities("CHANNEL", Nothing, Nothing, True)

                DiagOutput(1, "Channels: " & Channels.Count)

                ' Parses the newly loaded ranges before any call is scored against them.
                Channels_Updated("", Nothing, "")

                scSession.dbMonitor("CALL", "MonCalls", Nothing, Nothing)

            Case "DISCONNECTED"
                xService = New Entity(New dbPacket, Nothing)

        End Select
        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  SessionEvent")
        Resume Next
    End Sub
    Public Sub DiagOutput(ByVal iLevel As Integer, ByVal sText As String)
        On Error GoTo Err_Handler

        If iLevel > gDebug Then Exit Sub
        DiagnosticsOutput(sText, "", "", "")

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  DiagOutput")
        Resume Next
    End Sub
    ''' <summary>
    ''' Scores, as a percentage of the available points, how likely two calls are the same
    ''' conversation. Points come from direction, caller number, called number, duration (only when
    ''' Call1 has one) and start gap. The maximum is 29 for an inbound Call1 and 28 otherwise, plus
    ''' 6 with duration. Example: both inbound with equal numbers, an extension as called number,
    ''' durations 2 apart and starts 1 second apart give 5+9+9+6+6 = 35 of 35, so 100.
    ''' </summary>
    Public Function CompareCallsFuzzy(ByVal Call1 As clsCall, ByVal Call2 As clsCall) As Integer
        Dim iMAXPERC As Integer                                             ' total weight of the matching segments
        On Error GoTo Err_Handler

        ' Compares calls

        DiagOutput(3, "FuzzyMatch: " & Call1.DebugOutput() & "; " & Call2.DebugOutput())

        Dim iU As Integer = 1, iCC As Integer = 0, iCT As Integer = 0, iDur As Integer = 0, iStart As Integer = 1

        If Call1.Direction = "I" Then
            ' Call 1 is an inbound call, call 2 needs to be inbound as well
            iMAXPERC += 5
            If Call2.Direction = "I" Then      ' Call two is inbound
                iU = 5
            ElseIf Call2.Direction = "O" Then     ' Call two is outbound
            Else
                iU = 2                                              ' Call two is internal or unknown (e.g. call monitoring call) - still might be correct!
            End If

            iMAXPERC += 9
            If Call1.CallerTel = Call2.CallerTel Then
                iCC = 9
            ElseIf Len(Call1.CallerTel) > 9 And Len(Call2.CallerTel) > 0 And Right(Call1.CallerTel, Len(Call2.CallerTel)) = Call2.CallerTel Then
                iCC = 6
            ElseIf Len(Call1.CallerTel) > 9 And Right(Call1.CallerTel, 6) = Right(Call2.CallerTel, 6) Then
                iCC = 4
            ElseIf Len(Call1.CallerTel) = 0 Or Len(Call2.CallerTel) = 0 Then
                iCC = 2
            End If
            ' outbound check for called party

            iMAXPERC += 9
            ' Called numbers match directly or through Call2's original called number.
            If Call1.CalledTel = Call2.CalledTel Or Call1.CalledTel = Call2.OriginalCalledTel Then
                iCT = 9
            ElseIf Len(Call1.OriginalCalledTel) > 0 And (Call1.OriginalCalledTel = Call2.CalledTel Or Call1.OriginalCalledTel = Call2.OriginalCalledTel) Then
                iCT = 9
            ElseIf Len(Call1.CalledTel) = 0 Or Len(Call2.CalledTel) = 0 Then
                iCT = 3
            Else
                iCT = 1
            End If

        Else        ' Call1.Direction = "O"
            ' Call 1 is an outbound call, Call2 needs to be outbound as well
            iMAXPERC += 4
            If Call2.Direction = "O" Then
                iU = 4
            ElseIf Call2.Direction = "I" Then
            Else
                iU = 2
            End If
            iMAXPERC += 9
            If Call1.CallerTel = Call2.CallerTel Or Call1.CallerTel = Call2.OriginalCallerTel Then
                iCC = 9
            ElseIf Len(Call1.OriginalCallerTel) > 0 And (Call1.OriginalCallerTel = Call2.CallerTel Or Call1.OriginalCallerTel = Call2.OriginalCallerTel) Then
                iCC = 9
            ElseIf Right("xyz" & Call1.CallerTel, 2) = Right("abc" & Call2.CallerTel, 2) Then
                ' Check that the last 2 characters match
                iCC = 6
            ElseIf Len(Call1.CallerTel) = 0 Or Len(Call2.CallerTel) = 0 Then
                iCC = 2
            Else                ' As at least the category has been the same - give them some points for trying ...
                iCC = 1
            End If

            ' inbound check for called party
            iMAXPERC += 9
            ' When both called numbers are present, differ and neither contains the other, no
            ' branch applies, so iCT stays 0 and the result is 10.
            If Len(Call1.CalledTel) = 0 Or Len(Call2.CalledTel) = 0 Then
                iCT = 2
            ElseIf Call1.CalledTel = Call2.CalledTel Then
                iCT = 9
            ElseIf InStr(Call1.CalledTel, Call2.CalledTel) Or InStr(Call2.CalledTel, Call1.CalledTel) Then
                If Math.Min(Len(Call1.CalledTel), Len(Call2.CalledTel)) > 5 Then
                    iCT = 7
                Else
                    iCT = 2
                End If
            End If
        End If

        'Cross matches in case the direction has been reported wrong by the telephone system - happens very often in low level integrations 

        If Len(Call1.CallerTel) > 8 And Len(Call2.CalledTel) > 8 Then
            If Call1.CalledTel = Call2.CalledTel Then
                iCC = 9 : iCT = 4
            ElseIf Call1.CallerTel = Call2.CalledTel Then     ' A calls B and B calls A - how can I have the same number when calling in and out unless the call needs to be charged
                iCC = 9 : iCT = 4
            ElseIf Right(Call1.CallerTel, 6) = Right(Call2.CalledTel, 6) Then
                iCC = 5 : iCT = 4
            ElseIf (Len(Call1.CalledTel) > 0 And Len(Call1.CalledTel) < 8) Then
                iCC = 0     ' if local extension inbound, then outbound it must be missing after it has been transferred from this system 
            End If
        ElseIf Len(Call1.CalledTel) > 8 And Len(Call2.CallerTel) > 8 Then
            If Call1.CalledTel = Call2.CallerTel Then
                iCT = 9 : iCC = 4
            ElseIf Right(Call1.CalledTel, 6) = Right(Call2.CallerTel, 6) Then
                iCT = 5 : iCC = 4
            ElseIf (Len(Call1.CallerTel) > 0 And Len(Call1.CallerTel) < 8) Then
                iCT = 0 ' extension will have been lost in a transfer from this system
            End If
        End If

        ' Duration counts only when Call1 reports one: a gap under 5 scores 6, under 9 scores 4,
        ' otherwise 2.
        If Call1.Duration > 0 Then
            iMAXPERC += 6
            Dim lDiff As Long = Math.Abs(Call1.Duration - Call2.Duration)
            iDur = IIf(lDiff < 5, 6, IIf(lDiff < 9, 4, 2))
        End If

        iMAXPERC += 6
        Dim lDiffStart As Long = Math.Abs(DateDiff("s", Call1.Start, Call2.Start))
        ' The start gap is in seconds: under 5 scores 6, under 9 scores 3, otherwise 1.
        iStart = IIf(lDiffStart < 5, 6, IIf(lDiffStart < 9, 3, 1))

        ' A zero caller or called score returns 10, below the default threshold of 60.
        If iU = 0 Or iCC = 0 Or iCT = 0 Then
            ' External call but no telephone numbers matched 
            Return 10
        Else
            ' Example: an outbound Call1 with no duration, a Call2 of unknown direction, equal
            ' caller numbers, no called numbers and starts 6 seconds apart give 2+9+2+0+3 = 16 of
            ' 28; CInt(57.1) = 57, under the default 60.
            Return CInt(((iU + iCC + iCT + iDur + iStart) * 100) / iMAXPERC)
        End If

Err_Handler:
        DealError(Err.Description & "  @  CompareCallsFuzzy")
        Resume Next
    End Function

    ''' <summary>
    ''' Scores a pair by trunk and channel: the trunk of one call and the channel of the other are
    ''' looked up in the parsed channel ranges. The first channel whose trunk range holds the trunk
    ''' decides. A channel outside its channel range gives 0; an Exact channel gives 100 when both
    ''' sit at the same offset, else 0; otherwise CompareCallsFuzzy decides. A missing trunk or
    ''' channel, or no trunk range hit, gives 10.
    ''' </summary>
    Public Function CompareCallsChannel(ByVal Call1 As clsCall, ByVal Call2 As clsCall) As Integer
        On Error GoTo Err_Handler

        Dim sChannel1 As String
        Dim sTrunk1 As String = Call1("Trunk")
        sChannel1 = Call2("Channel")
        ' The trunk of one call is held against the channel of the other: Call1's trunk and
        ' Call2's channel, or else Call2's trunk and Call1's channel.
        If Len(sTrunk1) = 0 Or Len(sChannel1) = 0 Then
            sTrunk1 = Call2("Trunk")
            sChannel1 = Call1("Channel")
        End If

        ' An empty value stays empty because InStr with an empty search string returns 1, and the
        ' length check below then catches it.
        If InStr("0123456789", Left(sTrunk1, 1)) = 0 Then sTrunk1 = Mid(sTrunk1, 2)     ' remove port identifier; like "C"
        If InStr("0123456789", Left(sChannel1, 1)) = 0 Then sChannel1 = Mid(sChannel1, 2)       ' remove port identifier; like "C"

        If Len(sTrunk1) = 0 Or Len(sChannel1) = 0 Then Return 10      ' make certain the channel and trunk are present

        Dim pChannel As dbPacket
        Dim iT1TrunkPos As Integer, iT1ChanPos As Integer
        For Each pChannel In Channels
            DiagOutput(4, pChannel.DebugOutput(""))

            If pChannel.Value("LoTrunk") <= Val(sTrunk1) And Val(sTrunk1) <= pChannel.Value("HiTrunk") Then
                DiagOutput(4, "TrunkMatch")
                If pChannel.Value("LoChannel") <= Val(sChannel1) And Val(sChannel1) <= pChannel.Value("HiChannel") Then
                    DiagOutput(4, "ChannelMatch")
                    If IsTrue(CStr(pChannel.Value("Exact"))) Then
                        ' Example: LoTrunk 1 and LoChannel 101 with trunk C5 and channel 105 give
                        ' offsets 4 and 4, so 100; channel 106 would give 0.
                        iT1ChanPos = Val(sChannel1) - pChannel.Value("LoChannel")
                        iT1TrunkPos = Val(sTrunk1) - pChannel.Value("LoTrunk")
                        If iT1ChanPos = iT1TrunkPos Then
                            DiagOutput(3, "ExactMatch") : Return 100
                        Else : Return 0
                        End If
                    Else : Return CompareCallsFuzzy(Call1, Call2)
                    End If
                Else
                    Return 0
                End If
            End If
        Next

        Return 10
Err_Handler:
        DealError(Err.Description & "  @  CompareCallsChannel")
        Resume Next
    End Function

    ''' <summary>
    ''' A new channel re-parses every channel's ranges.
    ''' </summary>
    Private Sub Channels_Added(ByVal sEntityId As String, ByVal _Entity As UCClient.Entity) Handles Channels.Added
        On Error GoTo Err_Handler

        Channels_Updated("", Nothing, "")

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  Channels_Added")
        Resume Next
    End Sub

    ''' <summary>
    ''' Removing a channel re-parses the ranges of those that remain.
    ''' </summary>
    Private Sub Channels_Removed(ByVal sEntityId As String) Handles Channels.Removed
        On Error GoTo Err_Handler

        Channels_Updated("", Nothing, "")

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  Channels_Removed")
        Resume Next
    End Sub

    ''' <summary>
    ''' Turns each channel's Trunks and Channels text into the LoTrunk/HiTrunk and
    ''' LoChannel/HiChannel numbers read by CompareCallsChannel. Text before the first '-' is the
    ''' low end and text after it the high end, each losing a leading non-digit; a missing or zero
    ''' high end takes the low value. C1-C30 gives 1 and 30, and 5 gives 5 and 5. The arguments are
    ''' ignored, so it can be called with dummy values.
    ''' </summary>
    Private Sub Channels_Updated(ByVal sEntityId As String, ByVal _Entity As UCClient.Entity, ByVal sChanges As String) Handles Channels.Updated
        On Error GoTo Err_Handler

        Dim iHigh As Integer, iLow As Integer
        Dim sHigh As String, sLow As String
        Dim pChannel As dbPacket
        For Each pChannel In Channels
            sLow = Trim(pChannel.Value("Trunks"))
            sHigh = Mid(sLow, InStr(sLow & "-", "-") + 1)
            sLow = Left(sLow, InStr(sLow & "-", "-") - 1)
            If InStr("0123456789", Left(sLow, 1)) = 0 Then sLow = Mid(sLow, 2)     ' remove port identifier; like "C"
            If InStr("0123456789", Left(sHigh, 1)) = 0 Then sHigh = Mid(sHigh, 2)     ' remove port identifier; like "C"
            iLow = Val(sLow)
            iHigh = Val(sHigh)
            If iHigh = 0 Then iHigh = iLow
            pChannel.Value("LoTrunk") = iLow
            pChannel.Value("HiTrunk") = iHigh

            sLow = Trim(pChannel.Value("Channels"))
            sHigh = Mid(sLow, InStr(sLow & "-", "-") + 1)
            sLow = Left(sLow, InStr(sLow & "-", "-") - 1)
            If InStr("0123456789", Left(sLow, 1)) = 0 Then sLow = Mid(sLow, 2)     ' remove port identifier; like "C"
            If InStr("0123456789", Left(sHigh, 1)) = 0 Then sHigh = Mid(sHigh, 2)     ' remove port identifier; like "C"
            iLow = Val(sLow)
            iHigh = Val(sHigh)
            If iHigh = 0 Then iHigh = iLow
            pChannel.Value("LoChannel") = iLow
            pChannel.Value("HiChannel") = iHigh
            DiagOutput(2, "Channel: " & pChannel.DebugOutput(""))

        Next

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  Channels_Updated")
        Resume Next
    End Sub

End Module

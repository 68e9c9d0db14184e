Module UCDirectory
    ' Globals
    Public WithEvents scSession As Session
    Public WithEvents qMaster As New EventQueue(False)
    ''' <summary>
    ''' One host per ADDRESSBOOK row, keyed by the row's Id. Lock it while changing or walking it.
    ''' </summary>
    Public Directories As New Dictionary(Of String, DirectoryHost)
    Public gfrmDebug As frmDebug = Nothing

    ' Starter (Main Module / Main Thread)
    <MTAThread()>
    Public Sub Main()
        ' Any error is logged through DealError and execution resumes at the statement after the
        ' one that failed.
        On Error GoTo PROC_ERR

        ' Parameter has been processed, set running flag
        If My.Application.CommandLineArgs.Count > 0 AndAlso _
            My.Application.CommandLineArgs.Item(0) = "-debug" Then

            ' Startup debug mode
            ShowDebug()
            ' Initialize is queued rather than called, so it runs inside the master event routine
            ' like every other command.
            qMaster.EnqueueCommand("Initialize", "")

        Else

            ' Start Service 
            ServiceBase.Run(New BaseService)

        End If

        ' End of Sub
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  Main")
        Resume Next

    End Sub

    ' Show the Debug Screen
    Public Sub ShowDebug()
        ' The debug form runs on its own thread; ShowDialog blocks only that thread.
        Dim thr As New Threading.Thread(AddressOf ShowDebugThread)
        thr.Start()
    End Sub
    Public Sub ShowDebugThread()
        ' Kept in gfrmDebug so that searches can be added to its history.
        gfrmDebug = New frmDebug

        ' Show Debug Form
        gfrmDebug.ShowDialog()

    End Sub

    ' Exit the Directory Service
    Public Sub Quit()
        On Error GoTo PROC_ERR

        Dim oHost As DirectoryHost

        ' Unload the address books; each row is left UNLOADED
        SyncLock Directories
            For Each oHost In Directories.Values
                oHost.Unload()
            Next
        End SyncLock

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

        ' Source is set by the session and monitor handlers. Packets queued through EnqueueCommand
        ' have none and fall to Case Else.
        Select Case UCase(pEvent.Value("Source"))

            Case "SESSION"
                SessionEvent(CStr(pEvent.Value("Command")), pEvent)

            Case "HOST"
                xResult = HostEvent(CStr(pEvent.Value("Command")), pEvent)

                ' Only the commands the host runs are answered, keyed by the caller's HostRequestId.
                ' The server also passes each Get, Set, Create, Delete and Monitor of the rows on to
                ' their hosts (PREGET, PRESET, SET, ...); these are notices, and an answer would
                ' take the place of the server's own reply to the caller.
                If xResult IsNot Nothing Then
                    scSession.Send(xResult, CStr(pEvent.Value("HostRequestId")), CStr(pEvent.Value("Command")))
                End If

            Case "MONITOR"
                MonitorEvent(CStr(pEvent.Value("MonitorId")), CStr(pEvent.Value("Command")), pEvent)

            Case Else
                Select Case UCase(pEvent.Value("Command"))
                    Case "INITIALIZE"
                        Initialize()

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

    ' Initialize Directory Service
    Public Sub Initialize()
        On Error GoTo PROC_ERR

        Dim lPort As Integer
        Dim sArg As String

        ' Load Registry Settings
        LoadSettings("")

        ' Load Command Line Arguments
        For Each sArg In My.Application.CommandLineArgs
            ' Each argument of the form -key=value overrides a machine setting. Every "-" is
            ' removed from the key. Example: "-Port=21060" sets Port to "21060".
            xMachineSettings.Value(Replace(Left(sArg, InStr(sArg & "=", "=") - 1), "-", "")) = Mid(sArg, InStr(sArg & "=", "=") + 1)
        Next

        ' Connect to Service Host
        scSession = New UCClient.Session

        ' Connect to Service Host
        lPort = CInt(Val(GetSetting("Machine\Port", "21050")))
        scSession.AutoConnectService(GetSetting("Machine\Server", "255.255.255.255") & ":" & lPort, "UC Directory", "SVC", "")

        ' End of Sub
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  Initialize")
        Resume Next

    End Sub

    ' Service Event Routines
    Private Sub scSession_AsyncEvent(ByVal sEventCategory As String, ByVal sEventName As String, ByVal xPacket As UCClient.dbPacket) Handles scSession.AsyncEvent
        On Error GoTo PROC_ERR

        If xPacket Is Nothing Then
            Exit Sub
        End If

        ' An empty event name marks a host request, which keeps its own Command. Otherwise it is a
        ' session event and its name becomes the Command.
        If Len(sEventName) = 0 Then
            xPacket.Value("Source") = "Host"
        Else
            xPacket.Value("Source") = "Session"
            xPacket.Value("Command") = sEventName
        End If
        xPacket.Value("Category") = sEventCategory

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

    Private Sub SessionEvent(ByVal sCmd As String, ByVal xPacket As UCClient.dbPacket)
        On Error GoTo PROC_ERR

        Dim xResult As dbResult
        Dim oHost As DirectoryHost

        Select Case sCmd
            Case "CONNECTED"
                ' The monitor id "AddressBooks" must match the id tested in MonitorEvent, or later
                ' ADD, UPDATE and REMOVE events are ignored.
                xResult = scSession.dbMonitor("ADDRESSBOOK", "AddressBooks", New dbFilter(), _
                                        New dbEvents("All"), _
                                        New dbFields("All"), _
                                        New dbOptions("SendValues"))

                ' Without the address book list the service cannot work, so the session is dropped.
                If Not xResult.Success Then
                    scSession.Disconnect()
                Else
                    Dim Row As dbRow

                    ' Load All Address Books
                    For Each Row In xResult.Rows("Entities")
                        DirectoryUpdate(Row)
                    Next
                End If

            Case "DISCONNECTED"
                ' The plug-ins are unloaded and dropped; the next CONNECTED loads the rows again.
                SyncLock Directories
                    For Each oHost In Directories.Values
                        If oHost.oDevice IsNot Nothing Then oHost.oDevice.Unload()
                    Next
                    Directories.Clear()
                End SyncLock

        End Select

        ' End of Sub
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  SessionEvent")
        Resume Next

    End Sub

    ''' <summary>
    ''' Runs a command that the server passes on to the host of an ADDRESSBOOK row. SEARCHTEL
    ''' searches the row's address book for the packet's Tel and shows the search in the window.
    ''' Any other command gives Nothing, and so no answer.
    ''' </summary>
    Private Function HostEvent(ByVal sCmd As String, ByVal xPacket As UCClient.dbPacket) As UCClient.dbResult
        On Error GoTo PROC_ERR

        Dim oHost As DirectoryHost = Nothing
        Dim xResult As dbResult = Nothing

        ' Check for No Parameters
        If xPacket Is Nothing Then
            Return Nothing
        End If

        Select Case UCase(xPacket.Value("Entity"))
            Case "ADDRESSBOOK"
                Select Case UCase(sCmd)
                    Case "SEARCHTEL"
                        If Not Directories.TryGetValue(CStr(xPacket.Value("Id")), oHost) Then
                            Return New dbResult("FAILURE", "NOENTITY")
                        End If

                        xResult = oHost.Search(xPacket)
                        If gfrmDebug IsNot Nothing Then gfrmDebug.AddSearch(xPacket, xResult)

                End Select

        End Select

        ' Exit with Results
        Return xResult

PROC_ERR:
        DealError(Err.Description & "  @  HostEvent")
        Resume Next

    End Function

    Private Sub MonitorEvent(ByVal sMonitorId As String, ByVal sEventName As String, ByVal xPacket As UCClient.dbPacket)
        On Error GoTo PROC_ERR

        ' Process Monitor Outcomes
        If sMonitorId = "AddressBooks" Then
            If sEventName = "ADD" Or sEventName = "UPDATE" Then
                ' Add or Update the Address Book
                DirectoryUpdate(xPacket.SubPacket("Values", False))
            ElseIf sEventName = "REMOVE" Then
                ' Remove the Address Book
                DirectoryRemove(CStr(xPacket.Value("Id")))
            End If
        End If

        ' End of Sub
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  MonitorEvent")
        Resume Next

    End Sub

    ''' <summary>
    ''' Hosts a new row and loads its plug-in, or merges a known row's changes into its host. A
    ''' changed Filename or ShortName (the plug-in's file and class) loads the plug-in again.
    ''' </summary>
    Private Sub DirectoryUpdate(ByVal Packet As dbPacket)
        On Error GoTo PROC_ERR

        Dim bReload As Boolean = False
        Dim oHost As DirectoryHost
        Dim sField As String

        ' Address Book already exists?
        If Directories.ContainsKey(Packet.Id) Then
            oHost = Directories(Packet.Id)

            ' Check for Major Changes
            For Each sField In New String() {"Filename", "ShortName"}
                If Len(Packet.Value(sField)) > 0 AndAlso oHost.Config.Value(sField) <> Packet.Value(sField) Then bReload = True
            Next

            ' Update Configuration
            oHost.Config.Merge(Packet, False)

            ' Reload Address Book
            If bReload Then LoadDirectory(oHost, oHost.Config)

            ' End of Subroutine
            Exit Sub
        End If

        ' New Address Book
        oHost = New DirectoryHost

        ' Request Exclusive Ownership of Address Book
        scSession.dbHost("ADDRESSBOOK", "", New dbHosts(Packet.Value("Id") & "="), Nothing, "Ignore")

        ' Add the Host
        SyncLock Directories
            Directories.Add(Packet.Id, oHost)
        End SyncLock

        LoadDirectory(oHost, Packet)

        ' End of Sub
        '
PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  DirectoryUpdate")
        Resume Next

    End Sub

    ''' <summary>
    ''' The host writes LOADED, LOADING or FAILED once its plug-in is there; a plug-in that cannot
    ''' be created from its file is reported FAILED here.
    ''' </summary>
    Private Sub LoadDirectory(ByVal oHost As DirectoryHost, ByVal Config As dbPacket)
        On Error GoTo PROC_ERR

        oHost.Initalize(Config)

        If oHost.oDevice Is Nothing Then
            oHost.SendText("Could not load: " & Config.Value("ShortName") & " from " & Config.Value("Filename"))
            scSession.dbSet("ADDRESSBOOK", New dbFilter("Id", Config.Id), New dbValues("State=FAILED"))
        End If

        ' End of Sub
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  LoadDirectory")
        Resume Next

    End Sub

    Private Sub DirectoryRemove(ByVal sId As String)
        On Error GoTo PROC_ERR

        ' Address Book already exists?
        If Directories.ContainsKey(sId) Then
            Dim oHost As DirectoryHost = Directories(sId)

            ' Unload the plug-in; the row is gone, so no state is written
            If oHost.oDevice IsNot Nothing Then oHost.oDevice.Unload()

            ' Remove the Host
            SyncLock Directories
                Directories.Remove(sId)
            End SyncLock
        End If

        ' End of Sub
        '
PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  DirectoryRemove")
        Resume Next

    End Sub

End Module

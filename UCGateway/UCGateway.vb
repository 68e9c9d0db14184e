' Hosts a gateway that runs either as a Windows service or, when started with -debug, as a process
' with a debug window. Both paths push their work through the qMaster event queue. Service start
' and stop, or Main in debug mode, enqueue Initialize and Quit commands. Session and monitor
' callbacks tag their packets with a Source and enqueue them as well, so qMaster_NextEvent
' dispatches all of it. Initialize must run first: it creates scSession, which SendText relies on,
' and it loads the shared configuration, location and device globals. mrQuit is the shared signal
' that ends a debug-mode run.
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates
Imports UCClient

Public Class BaseInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    Private Sub ServiceProcessInstaller1_AfterInstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles ServiceProcessInstaller1.AfterInstall

    End Sub
End Class

''' <summary>
''' Maps service start and stop onto queued Initialize and Quit commands, so the real work runs in
''' qMaster_NextEvent rather than inside the service callbacks.
''' </summary>
Public Class BaseService

    Protected Overrides Sub OnStart(ByVal args() As String)
        MyBase.OnStart(args)
        qMaster.EnqueueCommand("Initialize", "")
    End Sub

    Protected Overrides Sub OnStop()
        qMaster.EnqueueCommand("Quit", "")
    End Sub

End Class

Module UCGateway

    Public CurrPath As String = ""
    ''' <summary>
    ''' Set by the QUIT command and by closing the debug window; only the debug-mode path of Main
    ''' waits on it.
    ''' </summary>
    Public mrQuit As New ManualResetEvent(False)

    ''' <summary>
    ''' Every command and tagged callback packet passes through this queue and comes out in
    ''' qMaster_NextEvent.
    ''' </summary>
    Public WithEvents qMaster As New EventQueue(False)
    Public WithEvents scSession As Session
    Public WithEvents gDevices As Entities = Nothing

    Public gfrmDebug As frmDebug = New frmDebug
    ''' <summary>
    ''' Turned on by ShowDebug; while it is False, ListAdd discards its text.
    ''' </summary>
    Public bDebug As Boolean = False

    Public gConfig As dbPacket = Nothing
    Public gE164 As Boolean
    Public gLocations As dbPacket = New dbPacket
    Public gTransform1 As String
    Public gTransform2 As String

    ''' <summary>
    ''' Set True only when AutoConnectService succeeds in Initialize.
    ''' </summary>
    Public gLicensed As Boolean = False

    Public Sub Main()
        ' On any error the err_ block logs the description through DealError, and Resume Next
        ' continues with the statement after the one that failed; the GoTo below skips that block
        ' on the normal path. The other routines repeat this pattern.
        On Error GoTo err_

        GoTo se_

err_:
        DealError(Err.Description & "  @  Main")
        Resume Next
se_:

        ' Only a first argument of exactly -debug selects the interactive path; any other
        ' arguments fall through to the service path and are still read by Initialize as settings.
        If My.Application.CommandLineArgs.Count > 0 Then
            If My.Application.CommandLineArgs.Item(0) = "-debug" Then
                ShowDebug()
                qMaster.EnqueueCommand("Initialize", "")
                ' Blocks until a QUIT command is dispatched or the debug window is closed.
                mrQuit.WaitOne()
                Quit()
                Thread.Sleep(2000)
                End
            End If
        End If

        ' Service path: the service control manager drives OnStart and OnStop on BaseService.
        ServiceBase.Run(New BaseService)

    End Sub

    Public Sub ShowDebug()
        ' The debug form runs its modal loop on its own thread, so Main's thread stays free to
        ' wait on mrQuit; ListAdd marshals back onto the form's thread with Invoke.
        Dim thrLaunchDebug As New Thread(AddressOf ShowDebugThread)

        bDebug = True
        thrLaunchDebug.Start()
    End Sub

    Public Sub ShowDebugThread()
        gfrmDebug.ShowDialog()
    End Sub

    Public Sub Quit()
        On Error GoTo err_

        Exit Sub

err_:
        DealError(Err.Description & "  @  Quit")
        Resume Next
    End Sub

    Private Sub qMaster_NextEvent(ByVal pEvent As dbPacket) Handles qMaster.NextEvent
        On Error GoTo err_
        GoTo se_

err_:
        DealError(Err.Description & "  @  qMaster_NextEvent")
        Resume Next
se_:

        ' Source is compared case-insensitively. Anything that is not a Session or Connection
        ' packet, including Host and Monitor packets, is routed by its Command value instead.
        Select Case UCase(pEvent.Value("Source"))
            Case "SESSION"
                SessionEvent(pEvent.Value("Category"), pEvent.Value("Command"), pEvent)

            Case "CONNECTION"
                Sip.ConnectionEvent(pEvent)

            Case Else
                Select Case UCase(pEvent.Value("Command"))
                    Case "INITIALIZE"
                        Initialize()

                    Case "PING"

                    ' QUIT reports the unload through SendText, then releases the wait in Main's
                    ' debug path.
                    Case "QUIT"
                        SendText("Unloading")
                        mrQuit.Set()

                End Select

        End Select
    End Sub

    Public Sub Initialize()
        On Error GoTo err_

        GoTo se_

err_:
        DealError(Err.Description & "  @  Initialize")
        Resume Next
se_:

        LoadSettings("")

        For Each sArg As String In My.Application.CommandLineArgs()
            xMachineSettings.Value(Replace(Left(sArg, InStr(sArg & "=", "=") - 1), "-", "")) = Mid(sArg, InStr(sArg & "=", "=") + 1)
        Next

        CurrPath = My.Application.Info.DirectoryPath & "\"

        scSession = New Session
        ' The server address comes from the Machine\Server setting, with the literal as its
        ' default. Only success sets gLicensed and loads data. A NOPERMISSION error records
        ' NOLICENSE, and any other failure leaves the globals untouched.
        With scSession.AutoConnectService(GetSetting("Machine\Server", "255.255.255.255"), "UCGateway", "SVC", "OCS")
            If .Success Then
                gLicensed = True

                SendText("Loading configuration")
                ' gLocations is replaced with the Locations subpacket of the GetLocations reply.
                With scSession.dbCommand("SESSION", "GetLocations", Nothing)
                    gLocations = .Packet.SubPacket("Locations", False)
                End With
                With scSession.dbGet("SYSTEMPAGE", New dbFilter("Id", "OCS"))
                    gConfig = .FirstEntity

                    ' Each transform reads its value from the OCS system page and passes as the
                    ' second argument the Machine setting, which in turn is given the current
                    ' value.
                    gTransform1 = gConfig.Value("Transform1", GetSetting("Machine\Transform1", gTransform1))
                    gTransform2 = gConfig.Value("Transform2", GetSetting("Machine\Transform2", gTransform2))
                    gE164 = IsTrue(gConfig.Value("E164"))
                End With

                ListAdd("Hosting service")
                ' Registers this process as host of the OCS system page before marking it ONLINE.
                scSession.dbHost("SYSTEMPAGE", "OCS-HOST", New dbHosts("OCS"))
                scSession.dbSet("SYSTEMPAGE", New dbFilter("Id", "OCS"), New dbValues("State=ONLINE"))

                SendText("Loading devices")
                ' Loads devices with only the fields used here: ShortName for GetDevice and
                ' ForwardState for gDevices_Updated. Assigning the WithEvents variable attaches
                ' the Removed and Updated handlers.
                gDevices = scSession.dbGetEntities("DEVICE", Nothing, New dbFields("Id,ShortName,Name,ForwardState,Equipment\LocationAreaId"), True)

            ElseIf .ErrorCode = "NOPERMISSION" Then
                SendText("No license found")
                scSession.dbSet("SYSTEMPAGE", New dbFilter("Id", "OCS"), New dbValues("State=NOLICENSE"))

            End If
        End With
    End Sub

    ''' <summary>
    ''' Packets with an empty event name are tagged Host and keep whatever Command they already
    ''' carry. Named events become Session packets whose Command is the event name, which
    ''' SessionEvent matches. Category is always stamped before the packet is queued.
    ''' </summary>
    Private Sub scSession_AsyncEvent(ByVal sEventCategory As String, ByVal sEventName As String, ByVal xPacket As dbPacket) Handles scSession.AsyncEvent
        On Error GoTo err_
        GoTo se_

err_:
        DealError(Err.Description & "  @  scSession_AsyncEvent")
        Resume Next
se_:

        If xPacket Is Nothing Then Exit Sub

        If Len(sEventName) = 0 Then
            xPacket.Value("Source") = "Host"
        Else
            xPacket.Value("Source") = "Session"
            xPacket.Value("Command") = sEventName
        End If
        xPacket.Value("Category") = sEventCategory

        qMaster.EnqueuePacket(xPacket)
    End Sub

    Private Sub scSession_AsyncMonitor(ByVal sMonitorId As String, ByVal sEventName As String, ByVal xPacket As dbPacket) Handles scSession.AsyncMonitor
        On Error GoTo err_
        GoTo se_

err_:
        DealError(Err.Description & "  @  scSession_AsyncMonitor")
        Resume Next
se_:

        If xPacket Is Nothing Then Exit Sub

        ' Monitor ids with the OCG- prefix reach Sip.ConnectionEvent through Source Connection;
        ' all others go to the Command switch in qMaster_NextEvent.
        If Left(sMonitorId, 4) = "OCG-" Then
            xPacket.Value("Source") = "Connection"
        Else
            xPacket.Value("Source") = "Monitor"
        End If
        xPacket.Value("MonitorId") = sMonitorId
        xPacket.Value("Command") = sEventName

        qMaster.EnqueuePacket(xPacket)
    End Sub

    Private Sub SessionEvent(ByVal sEventCategory As String, ByVal sCmd As String, ByVal xPacket As dbPacket)
        On Error GoTo Err_

        GoTo se_
Err_:
        DealError(Err.Description & "  @  SessionEvent")
        Resume Next
se_:

        ' Unlike the Source test, this match is case-sensitive, so the event name must arrive in
        ' upper case.
        Select Case sCmd
            Case "CONNECTED"
                Signalling.InitializeGateway()

            Case "DISCONNECTED", "CONNECTIONFAILED"
                Signalling.UninitializeGateway()

        End Select
    End Sub

    ''' <summary>
    ''' Reads the named value from the packet and normalises it with the string overload.
    ''' </summary>
    Public Function GetTel(ByVal xPacket As dbPacket, ByVal sTelName As String) As String
        On Error GoTo err_

        GoTo se_

err_:
        DealError(Err.Description & "  @  Sip.GetTel")
        Resume Next
se_:

        Return GetTel(xPacket.Value(sTelName))
    End Function

    Public Function GetTel(ByVal sTel As String) As String
        On Error GoTo err_

        GoTo se_

err_:
        DealError(Err.Description & "  @  Sip.GetTel2")
        Resume Next
se_:

        ' Drops everything from the first semicolon, then a leading tel: prefix in any case:
        ' tel:+4930123;phone-context=x gives +4930123. A value with no semicolon is kept whole
        ' because a semicolon is appended before the search.
        sTel = Left(sTel, InStr(sTel & ";", ";") - 1)

        If UCase(Left(sTel, 4)) = "TEL:" Then Return Mid(sTel, 5)
        Return sTel
    End Function

    Public Function GetConnection(ByVal xPacket As dbPacket, ByVal sName As String) As String
        On Error GoTo err_

        GoTo se_

err_:
        DealError(Err.Description & "  @  Sip.GetConnection")
        Resume Next
se_:

        ' The connection id is read from the sName\callId value of the packet.
        Return GetConnection(xPacket.Value(sName & "\callId"))
    End Function

    Public Function GetConnection(ByVal sConn As String) As String
        On Error GoTo err_

        GoTo se_

err_:
        DealError(Err.Description & "  @  Sip.GetConnection2")
        Resume Next
se_:

        ' Keeps the text before the first semicolon, or all of it if there is none: abc;tag=1
        ' gives abc.
        Return Left(sConn, InStr(sConn & ";", ";") - 1)
    End Function

    Public Delegate Sub Delegate_ListAdd(ByVal sText As String, ByVal lst As ListBox)

    ''' <summary>
    ''' Adds a timestamped line to lstSip, or to the list passed in. It does nothing outside debug
    ''' mode. When called from another thread, it re-invokes itself on the form's thread and
    ''' returns, so only the form's thread touches the list.
    ''' </summary>
    Public Sub ListAdd(ByVal sText As String, Optional ByVal lst As ListBox = Nothing)
        On Error GoTo err_
        GoTo se_

err_:
        DealError(Err.Description & "  @  ListAdd")
        Resume Next
se_:

        If bDebug = False Then Exit Sub

        If gfrmDebug.InvokeRequired Then
            gfrmDebug.Invoke(New Delegate_ListAdd(AddressOf ListAdd), sText, lst)
            Exit Sub
        End If

        If lst Is Nothing Then lst = gfrmDebug.lstSip

        WriteLog(sText)
        lst.Items.Add(Now & "  " & sText)
    End Sub

    ''' <summary>
    ''' Publishes a status by writing the Text field of the OCS system page, then echoes it to the
    ''' debug list. It needs scSession, so it only works after Initialize has created the session.
    ''' </summary>
    Public Sub SendText(ByVal sText As String)
        On Error GoTo err_
        GoTo se_

err_:
        DealError(Err.Description & "  @  SendText")
        Resume Next
se_:

        Dim xValues As New dbValues

        xValues.Value("Text") = sText
        scSession.dbSet("SYSTEMPAGE", New dbFilter("Id", "OCS"), xValues)

        ListAdd(sText)
    End Sub

    Public Sub WriteLog(ByVal sText As String)
        Exit Sub

        On Error Resume Next
        If IO.File.Exists("c:\ucma.log") Then
            If FileLen("c:\ucma.log") > 1000000 Then Kill("c:\ucma.log")
        End If
        Dim sw As New StreamWriter("c:\ucma.log", True)

        sw.WriteLine(Now & "  " & sText)
        sw.Close()
        sText = sText
    End Sub

    Public Function GetDevice(ByVal sDevice As String) As Entity
        On Error GoTo err_

        GoTo se_

err_:
        DealError(Err.Description & "  @  GetDevice")
        Resume Next
se_:

        ' Lookups lock the shared device collection and match on ShortName.
        SyncLock gDevices
            GetDevice = gDevices("ShortName", sDevice)
        End SyncLock
    End Function

    Private Sub gDevices_Removed(ByVal sEntityId As String) Handles gDevices.Removed
        On Error GoTo err_

        GoTo se_

err_:
        DealError(Err.Description & "  @  gDevices_Removed")
        Resume Next
se_:

        ListAdd("gDevices_Removed")
    End Sub

    Private Sub gDevices_Updated(ByVal sEntityId As String, ByVal _Entity As Entity, ByVal sChanges As String) Handles gDevices.Updated
        On Error GoTo err_

        GoTo se_

err_:
        DealError(Err.Description & "  @  gDevices_Updated")
        Resume Next
se_:

        Dim sDevice As String = _Entity.Value("ShortName")
        Dim sTel As String

        ' Only changes whose list mentions ForwardState, compared case-insensitively, raise an
        ' event. An empty value or exactly OFF reports forwarding off; any other value, even
        ' lowercase off, reports forwarding on. For example, 2001 gives forwardTo from
        ' GetDeviceContext("2001"). Both cases send a CSTA ForwardingEvent with the ShortName as
        ' monitorCrossRefID.
        If InStr(sChanges, "ForwardState", CompareMethod.Text) Then
            sTel = _Entity.Value("ForwardState")
            If Len(sTel) = 0 Or sTel = "OFF" Then
                Signalling.RaiseAsyncEvent(UCDatabase.StringToPacket("<ForwardingEvent xmlns='http://www.ecma-international.org/standards/ecma-323/csta/ed3'>" _
                    & "<monitorCrossRefID>" & sDevice & "</monitorCrossRefID>" _
                    & "<device>" _
                    & "<deviceIdentifier>" & Sip.GetDeviceContext(sDevice) & "</deviceIdentifier>" _
                    & "</device>" _
                    & "<forwardingType>forwardImmediate</forwardingType>" _
                    & "<forwardStatus>false</forwardStatus>" _
                    & "</ForwardingEvent>"))
            Else
                Signalling.RaiseAsyncEvent(UCDatabase.StringToPacket("<ForwardingEvent xmlns='http://www.ecma-international.org/standards/ecma-323/csta/ed3'>" _
                    & "<monitorCrossRefID>" & sDevice & "</monitorCrossRefID>" _
                    & "<device>" _
                    & "<deviceIdentifier>" & Sip.GetDeviceContext(sDevice) & "</deviceIdentifier>" _
                    & "</device>" _
                    & "<forwardingType>forwardImmediate</forwardingType>" _
                    & "<forwardStatus>true</forwardStatus>" _
                    & "<forwardTo>" & Sip.GetDeviceContext(sTel) & "</forwardTo>" _
                    & "</ForwardingEvent>"))
            End If
        End If
    End Sub

    Public Function GetLocalCertificate(ByVal sCertificateId As String) As X509Certificate2
        On Error GoTo err_

        GoTo se_

err_:
        DealError(Err.Description & "  @  GetLocalCertificate")
        Resume Next
se_:

        ' Opens the local machine's personal store read-only.
        Dim store As New X509Store(StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadOnly)
        Dim certCol As X509Certificate2Collection = store.Certificates
        Dim cert As X509Certificate2 = Nothing

        sCertificateId = UCase(sCertificateId)

        ListAdd("Dns: " & LCase(Dns.GetHostEntry("localhost").HostName))
        For Each cert In certCol
            ListAdd("Checking: " & cert.SubjectName.Name)
            ' Because And binds tighter than Or, a certificate matches by serial number alone,
            ' ignoring case. When no id is given, it matches instead by having a private key and a
            ' subject containing the host name that localhost resolves to. The first match is
            ' returned; without a match the function returns Nothing.
            If UCase(cert.SerialNumber.ToString) = sCertificateId _
                Or Len(sCertificateId) = 0 And (LCase(cert.SubjectName.Name).Contains(LCase(Dns.GetHostEntry("localhost").HostName))) And cert.HasPrivateKey Then
                SendText("Using certificate: " & cert.SubjectName.Name)
                ListAdd("Certificate: " & cert.SubjectName.Name)
                Return cert
            End If
        Next
    End Function

End Module

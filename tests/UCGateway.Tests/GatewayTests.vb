' The shared server fixture, devices 101 and 102 hosted by Admin, and the gateway's session logged in
' without a licence (NOPERMISSION), which starts its SIP listener on SipPort. The device list, which
' Initialize loads only when licensed, is loaded here for the tests behind the licence check; they set
' the gateway's gLicensed for their own call.
Public Class GatewayFixture
    Inherits ServerFixture

    Public Const Ns As String = "http://www.ecma-international.org/standards/ecma-323/csta/ed3"
    Public SipPort As Integer
    Public Admin As New Session
    Public Device101 As String
    Public Device102 As String
    Public LoginResult As dbResult

    Public Sub New()
        ' frmDebug is built when the gateway's module loads, so this runs under xvfb-run (as test.sh does).
        SipPort = Port + 6
        Admin.AutoConnectService("127.0.0.1:" & Port, "Test", "SVC", "")
        Device101 = Admin.dbCreate("DEVICE", New dbValues("ShortName=101,Name=Ext 101,ClassType=DE")).Packet("Id")
        Device102 = Admin.dbCreate("DEVICE", New dbValues("ShortName=102,Name=Ext 102,ClassType=DE")).Packet("Id")
        Admin.dbHost("DEVICE", "", New dbHosts(Device101 & "=H101," & Device102 & "=H102"))
        Admin.dbCreate("SYSTEMPAGE", New dbValues("Id=OCS,Name=OCS"))

        gConfig = New dbPacket("SystemPage")
        gConfig("TcpPort") = SipPort
        scSession = New Session
        LoginResult = scSession.AutoConnectService("127.0.0.1:" & Port, "UCGateway", "SVC", "OCS")
        gDevices = scSession.dbGetEntities("DEVICE", Nothing, New dbFields("Id,ShortName,Name,ForwardState,Equipment\LocationAreaId"), True)
        ' CONNECTED starts the SIP listener through the gateway's queue.
        For i As Integer = 1 To 50
            Try
                Using c As New Net.Sockets.TcpClient("127.0.0.1", SipPort)
                End Using
                Exit For
            Catch
                Threading.Thread.Sleep(200)
            End Try
        Next
    End Sub

    Public Overrides Sub Dispose()
        Signalling.UninitializeGateway()
        MyBase.Dispose()
    End Sub

    ' Writes a SIP request of dialog sCallId (from tag "t1") with a CSTA body.
    Public Shared Sub SendSip(ByVal c As Net.Sockets.TcpClient, ByVal sCallId As String, ByVal sMethod As String, ByVal sBody As String, ByVal iCSeq As Integer, Optional ByVal sToTag As String = "")
        Dim b As Byte() = Text.Encoding.UTF8.GetBytes(sBody)
        Dim s As String = sMethod & " sip:rcc@localhost SIP/2.0" & vbCrLf & "Via: SIP/2.0/TCP 127.0.0.1;branch=z9hG4bK" & iCSeq & vbCrLf &
            "From: <sip:ocs@test>;tag=t1" & vbCrLf & "To: <sip:rcc@localhost>" & sToTag & vbCrLf & "Call-ID: " & sCallId & vbCrLf &
            "CSeq: " & iCSeq & " " & sMethod & vbCrLf & "Content-Type: application/csta+xml" & vbCrLf & "Content-Length: " & b.Length & vbCrLf & vbCrLf
        c.GetStream.Write(Text.Encoding.UTF8.GetBytes(s), 0, Len(s))
        c.GetStream.Write(b, 0, b.Length)
    End Sub

    ' What arrives until sUntil is seen (or 10 s pass).
    Public Shared Function ReadSip(ByVal c As Net.Sockets.TcpClient, ByVal sUntil As String) As String
        Dim sText As String = ""
        Dim b(65535) As Byte
        c.ReceiveTimeout = 10000
        Do While InStr(sText, sUntil) = 0
            sText &= Text.Encoding.UTF8.GetString(b, 0, c.GetStream.Read(b, 0, b.Length))
        Loop
        Return sText
    End Function
End Class

Public Class GatewayTests
    Implements IClassFixture(Of GatewayFixture)

    Private F As GatewayFixture

    Public Sub New(ByVal fixture As GatewayFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub InviteForKnownDeviceIsDisabledWithoutLicence()
        Assert.Equal("NOPERMISSION", F.LoginResult.ErrorCode)
        Using c As New Net.Sockets.TcpClient("127.0.0.1", F.SipPort)
            GatewayFixture.SendSip(c, "c1", "INVITE", "<RequestSystemStatus xmlns='" & GatewayFixture.Ns & "'><extensions><privateData><private>tel:101</private></privateData></extensions></RequestSystemStatus>", 1)
            Dim r As String = GatewayFixture.ReadSip(c, "</RequestSystemStatusResponse>")
            Assert.Contains("SIP/2.0 200 OK", r)
            Assert.Contains("<systemStatus>disabled</systemStatus>", r)
            Assert.Equal("Rejected: 101", CStr(F.Admin.dbGet("SYSTEMPAGE", New dbFilter("Id", "OCS")).FirstEntity("Text")))
        End Using
    End Sub

    <Fact>
    Public Sub StartedWithoutLicenceMarksOcsNoLicense()
        Dim Gateway As Process = F.Run(ServerFixture.Exe("UCGateway", "UCGateway.exe"), "-debug -Server=127.0.0.1:" & F.Port)
        Assert.True(ServerFixture.WaitFor(Function() F.Admin.dbGet("SYSTEMPAGE", New dbFilter("Id", "OCS")).FirstEntity.Value("State") = "NOLICENSE"))
        Gateway.Kill()
    End Sub

    ' The debug window, shown as -debug shows it, lists a device that a MonitorStart put in xDeviceContext
    <Fact>
    Public Sub DebugWindowListsAMonitoredDevice()
        gLicensed = True
        ProcessSipMessage("<MonitorStart xmlns='" & GatewayFixture.Ns & "'><monitorObject><deviceObject>tel:101</deviceObject></monitorObject></MonitorStart>", New ocsSession(Nothing))
        gLicensed = False
        ShowDebug()
        Assert.True(ServerFixture.WaitFor(Function() gfrmDebug.IsHandleCreated AndAlso gfrmDebug.Invoke(New Func(Of Boolean)(Function() gfrmDebug.lstSessions.Items.Contains("101=tel:101"))), 10))
        gfrmDebug.Invoke(New Action(AddressOf gfrmDebug.Close))
        bDebug = False
    End Sub

    <Fact>
    Public Sub MonitorStartFillsSessionDevices()
        Dim s As New ocsSession(Nothing)
        gLicensed = True
        Dim r As String = ProcessSipMessage("<MonitorStart xmlns='" & GatewayFixture.Ns & "'><monitorObject><deviceObject>tel:101;ext=101</deviceObject></monitorObject></MonitorStart>", s)
        Dim r999 As String = ProcessSipMessage("<MonitorStart><monitorObject><deviceObject>tel:999</deviceObject></monitorObject></MonitorStart>", s)
        gLicensed = False
        Assert.Contains("<monitorCrossRefID>101</monitorCrossRefID>", r)
        Assert.Equal(",101,", s.Devices)
        Assert.Equal("tel:101;ext=101", GetDeviceContext("101"))
        Assert.Contains("CSTAErrorCode", r999)
    End Sub

    <Fact>
    Public Sub UnknownRequestGetsCstaError()
        gLicensed = True
        Dim r As String = ProcessSipMessage("<SingleStepTransferCall xmlns='" & GatewayFixture.Ns & "'/>", Nothing)
        gLicensed = False
        Assert.Contains("<operation>requestIncompatibleWithObject</operation>", r)
    End Sub

    <Fact>
    Public Sub MakeCallWithoutLicenceGetsCstaErrorAndReachesNoHost()
        Dim ev As New Threading.ManualResetEvent(False)
        AddHandler F.Admin.AsyncEvent, Sub(c As String, n As String, p As dbPacket)
                                           If p("Command") = "MakeCall" Then ev.Set()
                                       End Sub
        Assert.Contains("<CSTAErrorCode", ProcessSipMessage("<MakeCall xmlns='" & GatewayFixture.Ns & "'><callingDevice>tel:101</callingDevice><calledDirectoryNumber>tel:102</calledDirectoryNumber></MakeCall>", Nothing))
        Assert.False(ev.WaitOne(3000))
    End Sub

    <Fact>
    Public Sub MakeCallReachesServerAndHost()
        Dim got As dbPacket = Nothing
        Dim ev As New Threading.ManualResetEvent(False)
        AddHandler F.Admin.AsyncEvent, Sub(c As String, n As String, p As dbPacket)
                                           If p("Command") = "MakeCall" Then got = p : ev.Set()
                                       End Sub
        gLicensed = True
        Dim r As String = ProcessSipMessage("<MakeCall xmlns='" & GatewayFixture.Ns & "'><callingDevice>tel:101</callingDevice><calledDirectoryNumber>tel:102</calledDirectoryNumber></MakeCall>", Nothing)
        gLicensed = False
        Assert.Contains("<MakeCallResponse", r)
        Assert.True(ev.WaitOne(10000))
        Assert.Equal("102", CStr(got("Destination")))
        Assert.Contains("<callID>" & CStr(got("NewConnectionId")) & "</callID>", r)
    End Sub

    ' A send that fails (the dialog has no ACK yet, so it is not active) ends the session, as the
    ' TLS error 5 does
    <Fact>
    Public Sub FailedInfoSendTerminatesTheSession()
        Using c As New Net.Sockets.TcpClient("127.0.0.1", F.SipPort)
            GatewayFixture.SendSip(c, "c3", "INVITE", "<RequestSystemStatus xmlns='" & GatewayFixture.Ns & "'/>", 1)
            GatewayFixture.ReadSip(c, "</RequestSystemStatusResponse>")
            Dim s As ocsSession = Array.Find(ocsSessions, Function(o) o IsNot Nothing AndAlso o.Signaling IsNot Nothing AndAlso o.Signaling.CallId = "c3")
            s.SendInfoMessage("<PrivateEvent/>")
            Assert.True(s.Disconnected)
        End Using
    End Sub

    ' RemoveSetting reads a name as GetSetting and SaveSetting do: Machine\ names the machine's, no prefix the user's
    <Fact>
    Public Sub RemoveSettingRemovesWhatGetSettingReads()
        Dim sUserFile As String = gUserFile, sMachineFile As String = gMachineFile
        gUserFile = IO.Path.GetTempFileName() : gMachineFile = IO.Path.GetTempFileName()
        SaveSetting("User\Colour", "red") : SaveSetting("Machine\Port", "5070")
        RemoveSetting("Colour") : RemoveSetting("Machine\Port")
        Assert.Equal("", CStr(GetSetting("Colour")))
        Assert.Equal("", CStr(GetSetting("Machine\Port")))
        Assert.DoesNotContain("5070", IO.File.ReadAllText(gMachineFile))
        IO.File.Delete(gUserFile) : IO.File.Delete(gMachineFile)
        gUserFile = sUserFile : gMachineFile = sMachineFile
    End Sub

    <Fact>
    Public Sub ConnectionStateChangeAndForwardingReachTheWire()
        Using c As New Net.Sockets.TcpClient("127.0.0.1", F.SipPort)
            GatewayFixture.SendSip(c, "c2", "INVITE", "<RequestSystemStatus xmlns='" & GatewayFixture.Ns & "'/>", 1)
            Dim sTag As String = Text.RegularExpressions.Regex.Match(GatewayFixture.ReadSip(c, "</RequestSystemStatusResponse>"), "To: <sip:rcc@localhost>(;tag=\w+)").Groups(1).Value
            GatewayFixture.SendSip(c, "c2", "ACK", "", 1, sTag)
            gLicensed = True
            Try
                GatewayFixture.SendSip(c, "c2", "INFO", "<MonitorStart xmlns='" & GatewayFixture.Ns & "'><monitorObject><deviceObject>tel:102</deviceObject></monitorObject></MonitorStart>", 2, sTag)
                Assert.Contains("<monitorCrossRefID>102</monitorCrossRefID>", GatewayFixture.ReadSip(c, "</MonitorStartResponse>"))
            Finally
                gLicensed = False
            End Try

            ' The host reports a ringing connection on 102: the session gets a DeliveredEvent as INFO.
            F.Admin.Send("<Packet><Event>UPDATE</Event><Entity>CONNECTION</Entity><HostId>N102</HostId><Values><DeviceId>" & F.Device102 & "</DeviceId><State>RINGING</State></Values></Packet>")
            Dim r As String = GatewayFixture.ReadSip(c, "</DeliveredEvent>")
            Assert.Contains("INFO sip:", r)
            Assert.Contains("<monitorCrossRefID>102</monitorCrossRefID>", r)
            F.Admin.Send("<Packet><Event>UPDATE</Event><Entity>CONNECTION</Entity><HostId>N102</HostId><Values><DeviceId>" & F.Device102 & "</DeviceId><State>HELD</State></Values></Packet>")
            Assert.Contains("<HeldEvent", GatewayFixture.ReadSip(c, "</HeldEvent>"))
            F.Admin.Send("<Packet><Event>UPDATE</Event><Entity>CONNECTION</Entity><HostId>N102</HostId><Values><DeviceId>" & F.Device102 & "</DeviceId><State>CONNECTED</State></Values></Packet>")
            Assert.Contains("<RetrievedEvent", GatewayFixture.ReadSip(c, "</RetrievedEvent>"))
            F.Admin.Send("<Packet><Event>REMOVE</Event><Entity>CONNECTION</Entity><Id>" & Text.RegularExpressions.Regex.Match(r, "<callID>([^<]+)").Groups(1).Value & "</Id></Packet>")
            Assert.Contains("<ConnectionClearedEvent", GatewayFixture.ReadSip(c, "</ConnectionClearedEvent>"))

            F.Admin.dbSet("DEVICE", New dbFilter("Id", F.Device102), New dbValues("ForwardState=205"))
            Assert.Contains("<forwardTo>tel:205</forwardTo>", GatewayFixture.ReadSip(c, "</ForwardingEvent>"))
        End Using
    End Sub
End Class

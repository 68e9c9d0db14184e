' The driver (equPanasonic2.Equipment) against the stand-in PBX, started in-process on a free port.
Public Class PanasonicLinkTests
    Implements IDisposable

    Private Pbx As New PanasonicPbx.Switch(0)
    Private WithEvents Equ As New equPanasonic2.Equipment
    Private Events As New List(Of UCClient.dbPacket)

    Public Sub New()
        Pbx.AddDefaults()
        Pbx.Start()
        Dim Config As New UCClient.dbPacket("Config")
        Config.Value("Ip") = "127.0.0.1:" & Pbx.Port
        Equ.Initialize(Config)
        Assert.True(Equ.Connect().Pending)
        WaitFor("EQUIPMENT", "Values\State", "CONNECTED")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Equ.Disconnect()
        Pbx.Stop()
    End Sub

    Private Sub Equ_EquipmentEvent(ByVal Packet As UCClient.dbPacket) Handles Equ.EquipmentEvent
        SyncLock Events
            Events.Add(Packet)
        End SyncLock
    End Sub

    ' The first event of the entity (and device or connection, if given) whose field has the value.
    Private Function WaitFor(ByVal sEntity As String, ByVal sField As String, ByVal sValue As String, Optional ByVal sWho As String = "") As UCClient.dbPacket
        For i As Integer = 1 To 100
            SyncLock Events
                For Each p As UCClient.dbPacket In Events
                    If p.Value("Entity") = sEntity And p.Value(sField) = sValue And (sWho = "" Or p.Value("Device") = sWho Or p.Value("Connection") = sWho) Then Return p
                Next
            End SyncLock
            Thread.Sleep(50)
        Next
        Throw New Xunit.Sdk.XunitException("no " & sEntity & " " & sWho & " " & sField & "=" & sValue)
    End Function

    Private Sub Forget()
        SyncLock Events
            Events.Clear()
        End SyncLock
    End Sub

    Private Sub MonitorBoth()
        Equ.Monitor("201", "DE")
        Equ.Monitor("202", "DE")
        WaitFor("DEVICE", "State", "ONLINE", "202")
    End Sub

    Private Function Command(ByVal sCommand As String, ByVal sValues As String) As UCClient.dbResult
        Dim p As New UCClient.dbPacket("Packet", sValues)
        p.Value("Command") = sCommand
        Return Equ.ConnectionCommand(p)
    End Function

    ' Makes a call from 201 to 202 and returns the call id, once 202 rings.
    Private Function Ring() As String
        MonitorBoth()
        Assert.True(Command("MAKECALL", "Device=201,Destination=202").Pending)
        Dim p As UCClient.dbPacket = WaitFor("CONNECTION", "State", "RINGING", "202")
        Return Mid(p.Value("Connection"), 5)
    End Function

    <Fact>
    Public Sub LoginAndMonitorBringDeviceOnline()
        Equ.Monitor("201", "DE")
        WaitFor("DEVICE", "State", "ONLINE", "201")
        ' The forward/DND query sent with a DE monitor reports both off.
        WaitFor("DEVICE", "DndState", "OFF", "201")
        WaitFor("DEVICE", "ForwardState", "OFF", "201")
    End Sub

    <Fact>
    Public Sub MonitorOfUnknownDeviceIsOfflineAndNextMonitorStillRuns()
        Equ.Monitor("299", "DE")
        Equ.Monitor("203", "DE")
        WaitFor("DEVICE", "State", "OFFLINE", "299")
        WaitFor("DEVICE", "State", "ONLINE", "203")
    End Sub

    <Fact>
    Public Sub MakeCallAnsweredAtOtherExtension()
        Dim sCall As String = Ring()
        WaitFor("CONNECTION", "State", "DIALING", "201-" & sCall)
        WaitFor("CONNECTION", "State", "RINGBACK", "201-" & sCall)
        Assert.Equal("201", WaitFor("CONNECTION", "State", "RINGING", "202-" & sCall).Value("CallerTel"))
        Command("ANSWER", "Connection=202-" & sCall)
        WaitFor("CONNECTION", "State", "CONNECTED", "202-" & sCall)
        Assert.Equal("202", WaitFor("CONNECTION", "State", "CONNECTED", "201-" & sCall).Value("CalledTel"))
    End Sub

    <Fact>
    Public Sub SnapshotOfRingingDeviceReportsItsConnection()
        Dim sCall As String = Ring()
        Equ.Snapshot("202")
        WaitFor("DEVICE", "State", "OFFHOOK", "202")
        Equ.Snapshot("203")
        WaitFor("DEVICE", "State", "ONHOOK", "203")
    End Sub

    <Fact>
    Public Sub HangupClearsBothEnds()
        Dim sCall As String = Ring()
        Command("HANGUP", "Connection=201-" & sCall)
        WaitFor("CONNECTION", "Event", "Remove", "201-" & sCall)
        WaitFor("CONNECTION", "Event", "Remove", "202-" & sCall)
    End Sub

    <Fact>
    Public Sub HoldAndUnhold()
        Dim sCall As String = Ring()
        Command("ANSWER", "Connection=202-" & sCall)
        Command("HOLD", "Connection=201-" & sCall)
        WaitFor("CONNECTION", "State", "HELD", "201-" & sCall)
        Forget()
        Command("UNHOLD", "Connection=201-" & sCall)
        WaitFor("CONNECTION", "State", "CONNECTED", "201-" & sCall)
    End Sub

    <Fact>
    Public Sub DndOnAndOff()
        Equ.Monitor("201", "DE")
        WaitFor("DEVICE", "DndState", "OFF", "201")
        Forget()
        Dim p As New UCClient.dbPacket("Packet", "Feature=DND,Device=201,State=ON")
        Assert.True(Equ.FeatureCommand(p).Pending)
        WaitFor("DEVICE", "DndState", "ON", "201")
        p.Value("State") = "OFF"
        Equ.FeatureCommand(p)
        WaitFor("DEVICE", "DndState", "OFF", "201")
        p.Value("Feature") = "PARK"
        Assert.Equal("COMMANDNOTSUPPORTED", Equ.FeatureCommand(p).ErrorCode)
    End Sub

    <Fact>
    Public Sub ReconnectLeavesOneKeepAlive()
        ' The first login's keep-alive would next send 30 s after it; after a reconnect at 10 s only
        ' the new login's one stays, so the switch hears nothing until 40 s.
        Thread.Sleep(10000)
        Equ.Disconnect()
        Forget()
        Assert.True(Equ.Connect().Pending)
        WaitFor("EQUIPMENT", "Values\State", "CONNECTED")
        Thread.Sleep(2000)
        Dim oLink As PanasonicPbx.Link = Pbx.Links(Pbx.Links.Count - 1)
        Dim dHeard As Date = oLink.LastHeard
        Thread.Sleep(23000)
        Assert.Equal(dHeard, oLink.LastHeard)
    End Sub

    <Fact>
    Public Sub DirectoryListsExtensionsTrunksAndGroups()
        Assert.True(Equ.GetDirectory().Pending)
        ' A monitor asked for meanwhile waits until the directory is complete.
        Equ.Monitor("204", "DE")
        Dim p As UCClient.dbPacket = WaitFor("EQUIPMENT", "Extensions\#5\ShortName", "206")
        Assert.Equal("Reception", p.Value("Extensions\#0\Name"))
        WaitFor("EQUIPMENT", "Trunks\#1\ShortName", "L0002")
        WaitFor("EQUIPMENT", "Groups\#0\Name", "Operators")
        WaitFor("DEVICE", "State", "ONLINE", "204")
    End Sub
End Class

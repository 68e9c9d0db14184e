' equDemo's own rules, through IEquipment as UCTelephony drives it
Public Class EquDemoTests

    Private Events As New List(Of dbPacket)

    Private Function Demo(ByVal Config As dbPacket) As Interfaces.IEquipment
        Dim eq As Interfaces.IEquipment = New equDemo.Equipment
        AddHandler eq.EquipmentEvent, Sub(p As dbPacket)
                                          SyncLock Events
                                              Events.Add(p)
                                          End SyncLock
                                      End Sub
        eq.Initialize(Config)
        eq.Connect()
        Return eq
    End Function

    ' The first event of this entity on this device with this field set (to sValue, if given), waiting up to 20 s
    Private Function WaitEvent(ByVal sEntity As String, ByVal sDevice As String, ByVal sField As String, Optional ByVal sValue As String = "") As dbPacket
        For i As Integer = 1 To 200
            SyncLock Events
                For Each p As dbPacket In Events
                    If p.Value("Entity") = sEntity AndAlso p.Value("Device") = sDevice AndAlso Len(p.Value(sField)) > 0 AndAlso (sValue = "" OrElse p.Value(sField) = sValue) Then Return p
                Next
            End SyncLock
            Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub CommandsOnUnmonitoredDevicesAreRefused()
        Dim eq = Demo(New dbPacket("Config"))
        Dim r = eq.AgentCommand(New dbPacket("Packet", "Command=AgentLogin,Device=201,Agent=101"))
        Assert.Equal("NOENTITY", r.ErrorCode)
        eq.Monitor("201", "DE")
        Assert.Equal("INVALIDUSER", eq.AgentCommand(New dbPacket("Packet", "Command=AgentLogin,Device=201,Agent=101")).ErrorCode)

        ' A call from an unmonitored device makes no connection; from a monitored one it rings the other
        eq.ConnectionCommand(New dbPacket("Packet", "Command=MakeCall,Device=202,Destination=201"))
        eq.Snapshot("202")
        Assert.Equal("UNKNOWN", WaitEvent("DEVICE", "202", "State").Value("State"))
        eq.Monitor("202", "DE")
        eq.ConnectionCommand(New dbPacket("Packet", "Command=MakeCall,Device=202,Destination=201"))
        Assert.Equal("RINGING", WaitEvent("CONNECTION", "201", "State").Value("State"))
        Assert.Equal("COMMANDNOTSUPPORTED", eq.ConnectionCommand(New dbPacket("Packet", "Command=Park,Device=202,Connection=N1")).ErrorCode)
    End Sub

    <Fact>
    Public Sub FeatureStates()
        Dim eq = Demo(New dbPacket("Config"))
        eq.Monitor("201", "DE")
        Assert.Equal("OFF", WaitEvent("DEVICE", "201", "DndState").Value("DndState"))
        Events.Clear()
        Assert.True(eq.FeatureCommand(New dbPacket("Packet", "Device=201,Feature=Dnd,State=on")).Success)
        Assert.Equal("ON", WaitEvent("DEVICE", "201", "DndState").Value("DndState"))
        ' UserState is accepted and changes nothing
        Events.Clear()
        Assert.True(eq.FeatureCommand(New dbPacket("Packet", "Device=201,Feature=UserState")).Success)
        Thread.Sleep(300)
        Assert.Empty(Events)
    End Sub

    <Fact>
    Public Sub GeneratorCallsTheLastDemoExtension()
        ' Step 1000 makes a call on every tick; DemoExts' last entry must be reached too
        Dim Config As New dbPacket("Config", "UseGenerator=1,Step=1000")
        Config.Value("DemoExts") = "298,299"
        Dim eq = Demo(Config)
        eq.Monitor("299", "DE")
        Dim p = WaitEvent("CONNECTION", "299", "Call")
        Assert.NotNull(p)
        Assert.Matches("^C\d{6}$", p.Value("Call"))
    End Sub

    <Fact>
    Public Sub GeneratorClearsBothLegsOfACall()
        ' Step 100 clears a connected call on a DemoExts device at the first tick after 10 s
        Dim eq = Demo(New dbPacket("Config", "UseGenerator=1,Step=100,DemoExts=201"))
        eq.Monitor("201", "DE")
        eq.Monitor("202", "DE")
        eq.ConnectionCommand(New dbPacket("Packet", "Command=MakeCall,Device=201,Destination=202"))
        Dim sConn As String = WaitEvent("CONNECTION", "202", "State", "RINGING").Value("Connection")
        eq.ConnectionCommand(New dbPacket("Packet", "Command=Answer,Device=202,Connection=" & sConn))
        Assert.NotNull(WaitEvent("CONNECTION", "201", "Event", "Remove"))
        Assert.NotNull(WaitEvent("CONNECTION", "202", "Event", "Remove"))
    End Sub

End Class

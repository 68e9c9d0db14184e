' The shared server fixture, and UCTelephony (-debug, its window) hosting an equDemo equipment with
' extensions 201 and 202
Public Class TelephonyFixture
    Inherits ServerFixture

    Public Client As New Session
    Public EquipmentId As String

    Public Sub New()
        Client.AutoConnectService("127.0.0.1:" & Port, "Tests", "SVC", "")
        EquipmentId = Client.dbCreate("EQUIPMENT", New dbValues("Name=Demo,ClassType=EP,PbxType=equDemo,AutoCreate=1")).Packet.Value("Id")
        For Each sExt As String In New String() {"201", "202"}
            Client.dbCreate("DEVICE", New dbValues("ClassType=DE,ShortName=" & sExt & ",Name=Ext " & sExt & ",EquipmentId=" & EquipmentId))
        Next
        Run(Exe("UCTelephony", "UCTelephony.exe"), "-debug -server=127.0.0.1:" & Port & " -id=" & EquipmentId)
    End Sub

    Public Function Rows(ByVal sEntity As String, ByVal Filter As dbFilter) As List(Of dbPacket)
        Dim l As New List(Of dbPacket)
        For Each p As dbPacket In Client.dbGet(sEntity, Filter).Rows("Entities")
            l.Add(p)
        Next
        Return l
    End Function

    Public Function Device(ByVal sShortName As String) As dbPacket
        Return Rows("DEVICE", New dbFilter("ShortName", sShortName)).FirstOrDefault()
    End Function

End Class

Public Class TelephonyTests
    Implements IClassFixture(Of TelephonyFixture)

    Private F As TelephonyFixture

    Public Sub New(ByVal Fixture As TelephonyFixture)
        F = Fixture
    End Sub

    Private Function Online(ByVal sShortName As String) As Boolean
        Dim d = F.Device(sShortName)
        Return d IsNot Nothing AndAlso d.Value("State") = "ONLINE"
    End Function

    <Fact>
    Public Sub DevicesComeOnline()
        Assert.True(ServerFixture.WaitFor(Function() Online("201") And Online("202"), 40))
    End Sub

    <Fact>
    Public Sub MakeCallAndHangup()
        Assert.True(ServerFixture.WaitFor(Function() Online("201") And Online("202"), 40))
        Dim sDevice As String = F.Device("201").Id
        ' The server answers PENDING, then relays UCTelephony's reply
        Dim sReply As String = ""
        AddHandler F.Client.AsyncMonitor, Sub(sId As String, sResult As String, p As dbPacket)
                                              If sId = "mk" Then sReply = sResult
                                          End Sub
        F.Client.dbCommand("DEVICE", "MakeCall", New dbPacket("Packet", "Id=" & sDevice & ",Destination=202"), "mk")
        Assert.True(ServerFixture.WaitFor(Function() sReply = "SUCCESS"))

        ' The caller and the called extension each get a connection of one call
        Dim Conns As List(Of dbPacket) = Nothing
        Assert.True(ServerFixture.WaitFor(Function()
                                Conns = F.Rows("CONNECTION", New dbFilter("EquipmentId", F.EquipmentId))
                                Return Conns.Count = 2
                            End Function))
        Dim sCall As String = Conns(0).Value("CallId")
        Assert.Equal(sCall, Conns(1).Value("CallId"))
        Assert.Single(F.Rows("CALL", New dbFilter("Id", sCall)))

        Dim sConn As String = Conns.First(Function(c) c.Value("DeviceId") = sDevice).Id
        F.Client.dbCommand("CONNECTION", "Hangup", New dbPacket("Packet", "Id=" & sConn))
        Assert.True(ServerFixture.WaitFor(Function() F.Rows("CONNECTION", New dbFilter("CallId", sCall)).Count = 0 And F.Rows("CALL", New dbFilter("Id", sCall)).Count = 0))
        Assert.Single(F.Rows("CALLHISTORY", New dbFilter("Id", sCall)))
        Assert.Equal(2, F.Rows("CONNECTIONHISTORY", New dbFilter("CallHistoryId", sCall)).Count)
    End Sub

    <Fact>
    Public Sub GetDirectoryCreatesTheDemoExtensions()
        Assert.True(ServerFixture.WaitFor(Function() Online("201"), 40))
        F.Client.dbCommand("EQUIPMENT", "Directory", New dbPacket("Packet", "Id=" & F.EquipmentId))
        Assert.True(ServerFixture.WaitFor(Function() F.Device("204") IsNot Nothing))
        Assert.Equal("Nina Kowalski", F.Device("204").Value("Name"))
        ' New devices are monitored
        Assert.True(ServerFixture.WaitFor(Function() Online("203")))
    End Sub

End Class

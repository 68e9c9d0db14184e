' UCServer and UCTelephony (-debug, its window), started as their users start them, host an
' equPanasonic2 equipment pointed at the stand-in PBX: a call between two of its extensions shows
' on the server as one call with two connections.
Public Class TelephonyCallTests

    <Fact>
    Public Sub CallBetweenStandInExtensionsShowsOnServer()
        Dim Pbx As New PanasonicPbx.Switch(0)
        Pbx.AddDefaults()
        Pbx.Start()
        Using F As New ServerFixture
            Dim Client As New UCClient.Session
            Client.AutoConnectService("127.0.0.1:" & F.Port, "Tests", "SVC", "")
            Dim sEquipment As String = Client.dbCreate("EQUIPMENT", New UCClient.dbValues("Name=Pana,ClassType=EP,PbxType=equPanasonic2,Ip=127.0.0.1:" & Pbx.Port)).Packet.Value("Id")
            Dim sCaller As String = Client.dbCreate("DEVICE", New UCClient.dbValues("ClassType=DE,ShortName=201,EquipmentId=" & sEquipment)).Packet.Value("Id")
            Client.dbCreate("DEVICE", New UCClient.dbValues("ClassType=DE,ShortName=202,EquipmentId=" & sEquipment))
            F.Run(ServerFixture.Exe("UCTelephony", "UCTelephony.exe"), "-debug -server=127.0.0.1:" & F.Port & " -id=" & sEquipment)

            Dim Rows = Function(sEntity As String, sField As String, sValue As String)
                           Dim l As New List(Of UCClient.dbPacket)
                           For Each p As UCClient.dbPacket In Client.dbGet(sEntity, New UCClient.dbFilter(sField, sValue)).Rows("Entities")
                               l.Add(p)
                           Next
                           Return l
                       End Function
            Assert.True(ServerFixture.WaitFor(Function() Rows("DEVICE", "State", "ONLINE").Count = 2, 40))
            ' The driver answers PENDING: the outcome comes as events.
            Assert.True(Client.dbCommand("DEVICE", "MakeCall", New UCClient.dbPacket("Packet", "Id=" & sCaller & ",Destination=202")).Pending)
            Assert.True(ServerFixture.WaitFor(Function() Rows("CONNECTION", "State", "RINGING").Count = 1))
            ' Someone picks up the phone at 202.
            SyncLock Pbx.Lock
                Assert.Equal(0, Pbx.Phone("answer", "202", ""))
                Pbx.FlushEvents()
            End SyncLock
            Assert.True(ServerFixture.WaitFor(Function() Rows("CONNECTION", "State", "CONNECTED").Count = 2))
            Dim Conns As List(Of UCClient.dbPacket) = Rows("CONNECTION", "EquipmentId", sEquipment)
            Assert.Equal(CStr(Conns(0).Value("CallId")), CStr(Conns(1).Value("CallId")))
            Assert.Single(Rows("CALL", "Id", CStr(Conns(0).Value("CallId"))))
        End Using
        Pbx.Stop()
    End Sub

    <Fact>
    Public Sub ServerRestartLeavesOneLinkToThePbx()
        Dim Pbx As New PanasonicPbx.Switch(0)
        Pbx.AddDefaults()
        Pbx.Start()
        Dim Links = Function()
                        SyncLock Pbx.Lock
                            Return New List(Of PanasonicPbx.Link)(Pbx.Links)
                        End SyncLock
                    End Function
        Using F As New ServerFixture
            Dim Client As New UCClient.Session
            Client.AutoConnectService("127.0.0.1:" & F.Port, "Tests", "SVC", "")
            Dim sEquipment As String = Client.dbCreate("EQUIPMENT", New UCClient.dbValues("Name=Pana,ClassType=EP,PbxType=equPanasonic2,Ip=127.0.0.1:" & Pbx.Port)).Packet.Value("Id")
            F.Run(ServerFixture.Exe("UCTelephony", "UCTelephony.exe"), "-debug -server=127.0.0.1:" & F.Port & " -id=" & sEquipment)
            Assert.True(ServerFixture.WaitFor(Function() Links().Count = 1, 40))
            Dim oFirst As PanasonicPbx.Link = Links()(0)
            ' UCTelephony loses the server and logs in again: its old driver's link is closed and
            ' the new driver's link is the only one.
            F.Stop()
            F.Start()
            Assert.True(ServerFixture.WaitFor(Function() Links().Count = 1 AndAlso Links()(0) IsNot oFirst, 60))
        End Using
        Pbx.Stop()
    End Sub
End Class

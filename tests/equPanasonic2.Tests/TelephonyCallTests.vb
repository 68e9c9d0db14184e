' UCServer and UCTelephony (-debug, its window), started as their users start them, host an
' equPanasonic2 equipment pointed at the stand-in PBX: a call between two of its extensions shows
' on the server as one call with two connections.
Public Class TelephonyCallTests

    ' <root>/<part>/src/bin/<configuration of this run>/net48/<name>
    Private Shared Function Start(ByVal sPart As String, ByVal sName As String, ByVal sArgs As String) As Process
        Dim sHere As String = IO.Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory).TrimEnd("/"c)
        Dim sRoot As String = sHere
        Do Until IO.File.Exists(IO.Path.Combine(sRoot, "Directory.Build.props"))
            sRoot = IO.Path.GetDirectoryName(sRoot)
        Loop
        Dim sExe As String = IO.Path.Combine(sRoot, sPart, "src", "bin", IO.Path.GetFileName(IO.Path.GetDirectoryName(sHere)), "net48", sName)
        Dim si As New ProcessStartInfo("mono", """" & sExe & """ " & sArgs)
        si.UseShellExecute = False
        si.WorkingDirectory = IO.Path.GetDirectoryName(sExe)
        si.EnvironmentVariables("MONO_IOMAP") = "all"
        ' The server records the services it provisions in a registry store of the run's own
        si.EnvironmentVariables("MONO_REGISTRY_PATH") = IO.Path.Combine(IO.Path.GetTempPath(), "ucreg-" & Process.GetCurrentProcess().Id)
        Return Process.Start(si)
    End Function

    Private Shared Function WaitFor(ByVal f As Func(Of Boolean), Optional ByVal iSeconds As Integer = 20) As Boolean
        For i As Integer = 1 To iSeconds * 4
            If f() Then Return True
            Thread.Sleep(250)
        Next
        Return False
    End Function

    <Fact>
    Public Sub CallBetweenStandInExtensionsShowsOnServer()
        Dim Pbx As New PanasonicPbx.Switch(0)
        Pbx.AddDefaults()
        Pbx.Start()
        Dim Port As Integer = 30000 + New Random().Next(0, 3000) * 10
        Dim sDb As String = IO.Path.Combine(IO.Path.GetTempPath(), "ucdbpana" & Port)
        Dim Server As Process = Start("009_UCServer", "UCServer.exe", "-debug -Port=" & Port & " -DbInstance=" & sDb)
        Dim Telephony As Process = Nothing
        Try
            Dim Client As New UCClient.Session
            Assert.True(WaitFor(Function() Client.AutoConnectService("127.0.0.1:" & Port, "Tests", "SVC", "").Success, 30))
            Dim sEquipment As String = Client.dbCreate("EQUIPMENT", New UCClient.dbValues("Name=Pana,ClassType=EP,PbxType=equPanasonic2,Ip=127.0.0.1:" & Pbx.Port)).Packet.Value("Id")
            Dim sCaller As String = Client.dbCreate("DEVICE", New UCClient.dbValues("ClassType=DE,ShortName=201,EquipmentId=" & sEquipment)).Packet.Value("Id")
            Client.dbCreate("DEVICE", New UCClient.dbValues("ClassType=DE,ShortName=202,EquipmentId=" & sEquipment))
            Telephony = Start("007_UCTelephony", "UCTelephony.exe", "-debug -server=127.0.0.1:" & Port & " -id=" & sEquipment)

            Dim Rows = Function(sEntity As String, sField As String, sValue As String)
                           Dim l As New List(Of UCClient.dbPacket)
                           For Each p As UCClient.dbPacket In Client.dbGet(sEntity, New UCClient.dbFilter(sField, sValue)).Rows("Entities")
                               l.Add(p)
                           Next
                           Return l
                       End Function
            Assert.True(WaitFor(Function() Rows("DEVICE", "State", "ONLINE").Count = 2, 40))
            ' The driver answers PENDING: the outcome comes as events.
            Assert.True(Client.dbCommand("DEVICE", "MakeCall", New UCClient.dbPacket("Packet", "Id=" & sCaller & ",Destination=202")).Pending)
            Assert.True(WaitFor(Function() Rows("CONNECTION", "State", "RINGING").Count = 1))
            ' Someone picks up the phone at 202.
            SyncLock Pbx.Lock
                Assert.Equal(0, Pbx.Phone("answer", "202", ""))
                Pbx.FlushEvents()
            End SyncLock
            Assert.True(WaitFor(Function() Rows("CONNECTION", "State", "CONNECTED").Count = 2))
            Dim Conns As List(Of UCClient.dbPacket) = Rows("CONNECTION", "EquipmentId", sEquipment)
            Assert.Equal(CStr(Conns(0).Value("CallId")), CStr(Conns(1).Value("CallId")))
            Assert.Single(Rows("CALL", "Id", CStr(Conns(0).Value("CallId"))))
        Finally
            For Each p As Process In New Process() {Telephony, Server}
                If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill()
            Next
            Pbx.Stop()
            Try
                IO.Directory.Delete(sDb, True)
            Catch
            End Try
        End Try
    End Sub
End Class

' A server on a free port with a new database folder, and UcViewer's frmMain connected to it as
' at start; the viewers are opened with their settings given, so their dialogs stay closed.
Public Class ViewerFixture
    Implements IDisposable

    Public Port As Integer = FreePort()
    Public Client As New Session
    Public Main As New frmMain
    Private Server As Process
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "ucview" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        Dim sRoot As String = sDir
        Do Until IO.File.Exists(IO.Path.Combine(sRoot, "Directory.Build.props"))
            sRoot = IO.Path.GetDirectoryName(sRoot)
        Loop
        Dim si As New ProcessStartInfo("mono", "UCServer.exe -debug -Port=" & Port & " -DbInstance=" & Folder)
        si.WorkingDirectory = IO.Path.Combine(sRoot, "009_UCServer", "src", "bin", IO.Path.GetFileName(IO.Path.GetDirectoryName(sDir)), "net48")
        si.UseShellExecute = False
        si.EnvironmentVariables("MONO_IOMAP") = "all"
        Server = Process.Start(si)
        ' Without the server the viewers would stop at a message box
        If Not WaitFor(Function() Client.AutoConnectService("127.0.0.1:" & Port, "Tests", "SVC", "").Success, 60) Then Throw New Exception("no server")
        Main.Connect("127.0.0.1:" & Port)
    End Sub

    ' Runs the forms' events while it waits
    Public Shared Function WaitFor(ByVal f As Func(Of Boolean), Optional ByVal iSeconds As Integer = 15) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do Until f()
            If Now > dEnd Then Return False
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    ' A base port whose TCP ports +0 to +8 are free, so that no other server answers in its place
    Private Shared Function FreePort() As Integer
        Dim oRandom As New Random()
        Do
            Dim iPort As Integer = 30000 + oRandom.Next(0, 3000) * 10
            Try
                For i As Integer = 0 To 8
                    Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Any, iPort + i)
                    oListener.Start()
                    oListener.Stop()
                Next
                Return iPort
            Catch
            End Try
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Server.HasExited Then Server.Kill()
        Server.WaitForExit(5000)
        Try
            IO.Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class

Public Class ViewerTests
    Implements IClassFixture(Of ViewerFixture)

    Private F As ViewerFixture

    Public Sub New(ByVal Fixture As ViewerFixture)
        F = Fixture
    End Sub

    Private Function RowOf(ByVal Grid As DataGridView, ByVal sId As String) As DataGridViewRow
        Return Grid.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) UCase(r.Tag) = UCase(sId))
    End Function

    <Fact>
    Public Sub TableMonitorAddsThenUpdatesRow()
        Dim frm As New frmTable With {.Table = "Device", .Fields = "Id,ShortName,Name"}
        frm.Show()
        Dim sId As String = F.Client.dbCreate("DEVICE", New dbValues("ShortName=301,Name=Desk")).Packet.Value("Id")
        Assert.True(ViewerFixture.WaitFor(Function() RowOf(frm.Grid, sId) IsNot Nothing), "no row for the new device")
        Assert.Equal("Desk", RowOf(frm.Grid, sId).Cells("Name").Value)
        Assert.Equal(Color.FromArgb(255, 0, 255, 0), RowOf(frm.Grid, sId).Cells("Name").Style.BackColor)

        F.Client.dbSet("DEVICE", New dbFilter("Id", sId), New dbValues("Name=Reception"))
        Assert.True(ViewerFixture.WaitFor(Function() RowOf(frm.Grid, sId).Cells("Name").Value = "Reception"))
        Assert.Equal(Color.Yellow, RowOf(frm.Grid, sId).Cells("Name").Style.BackColor)
        frm.Close()
    End Sub

    <Fact>
    Public Sub StatisticShowsValueThenItsRemoval()
        Dim sId As String = F.Client.dbCreate("STATISTIC", New dbValues("Name=Devices,Entity=DEVICE,Calculation=COUNT")).Packet.Value("Id")
        Dim frm As New frmStatistic With {.Table = "Statistic"}
        frm.Show()
        Assert.True(ViewerFixture.WaitFor(Function() RowOf(frm.Grid, sId) IsNot Nothing), "no row for the statistic")
        Assert.Equal("COUNT", RowOf(frm.Grid, sId).Cells("Calculation").Value)

        F.Client.dbCommand("STATISTIC", "Delete", New dbPacket("Packet", "Id=" & sId))
        Assert.True(ViewerFixture.WaitFor(Function() RowOf(frm.Grid, sId).HeaderCell.Value = "Deleted"), "removal missed")
        frm.Close()
    End Sub

    <Fact>
    Public Sub SessionMonitorShowsPacketOfAnotherSession()
        Dim Other As New Session
        Dim sSessionId As String = Other.AutoConnectService("127.0.0.1:" & F.Port, "Other", "SVC", "").Packet.Value("SessionId")
        Dim frm As New frmSessMonitor With {.SessionId = sSessionId}
        frm.Show()
        Assert.True(ViewerFixture.WaitFor(Function() frm.lblId.Text = sSessionId), "no UPDATE of the traced session")

        Other.dbGet("COMPANY", New dbFilter("DisplayName", "Traced"))
        Assert.True(ViewerFixture.WaitFor(Function() frm.Grid.Rows.Cast(Of DataGridViewRow).Any(Function(r) InStr(r.Cells(3).Value, "Traced") > 0)))
        Other.Disconnect()
        frm.Close()
    End Sub

End Class

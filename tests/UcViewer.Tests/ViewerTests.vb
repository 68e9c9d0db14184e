' The shared server fixture, and UcViewer's frmMain connected to it as at start (scSession); the
' viewers are opened with their settings given, so their dialogs stay closed.
Public Class ViewerFixture
    Inherits ServerFixture

    Public Main As New frmMain

    Public Sub New()
        Main.Connect("127.0.0.1:" & Port)
    End Sub

    Public Shared Shadows Function WaitFor(ByVal f As Func(Of Boolean), Optional ByVal iSeconds As Integer = 15) As Boolean
        Return ServerFixture.WaitFor(f, iSeconds, AddressOf Application.DoEvents)
    End Function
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
        Dim sId As String = scSession.dbCreate("DEVICE", New dbValues("ShortName=301,Name=Desk")).Packet.Value("Id")
        Assert.True(ViewerFixture.WaitFor(Function() RowOf(frm.Grid, sId) IsNot Nothing), "no row for the new device")
        Assert.Equal("Desk", RowOf(frm.Grid, sId).Cells("Name").Value)
        Assert.Equal(Color.FromArgb(255, 0, 255, 0), RowOf(frm.Grid, sId).Cells("Name").Style.BackColor)

        scSession.dbSet("DEVICE", New dbFilter("Id", sId), New dbValues("Name=Reception"))
        Assert.True(ViewerFixture.WaitFor(Function() RowOf(frm.Grid, sId).Cells("Name").Value = "Reception"))
        Assert.Equal(Color.Yellow, RowOf(frm.Grid, sId).Cells("Name").Style.BackColor)
        frm.Close()
    End Sub

    <Fact>
    Public Sub StatisticShowsValueThenItsRemoval()
        Dim sId As String = scSession.dbCreate("STATISTIC", New dbValues("Name=Devices,Entity=DEVICE,Calculation=COUNT")).Packet.Value("Id")
        Dim frm As New frmStatistic With {.Table = "Statistic"}
        frm.Show()
        Assert.True(ViewerFixture.WaitFor(Function() RowOf(frm.Grid, sId) IsNot Nothing), "no row for the statistic")
        Assert.Equal("COUNT", RowOf(frm.Grid, sId).Cells("Calculation").Value)

        scSession.dbCommand("STATISTIC", "Delete", New dbPacket("Packet", "Id=" & sId))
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

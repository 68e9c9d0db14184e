' Configure shows frmConfig modally and returns what was entered (run under a display, e.g. xvfb-run).
Public Class ConfigDialogTests
    <Fact>
    Public Sub ConfigureShowsDialogAndReturnsItsSettings()
        Dim Equ As New equPanasonic2.Equipment
        Dim Config As New UCClient.dbPacket("Config", "Ip=127.0.0.1,TrunkAccess=9")
        Dim Result As UCClient.dbResult = Nothing
        Dim sShown As String = ""
        ' Once the dialog waits for input, a user reads the address, changes it, ticks MUX and presses OK.
        Dim Fill As EventHandler = Sub(sender, e)
                                       If Application.OpenForms.Count = 0 Then Exit Sub
                                       Dim f As Form = Application.OpenForms(0)
                                       sShown = f.Controls("txtIp").Text
                                       f.Controls("txtIp").Text = "127.0.0.1:4000"
                                       CType(f.Controls("chkUseMUX"), CheckBox).Checked = True
                                       CType(f.AcceptButton, Button).PerformClick()
                                   End Sub
        Dim Dialog As New Thread(Sub()
                                     AddHandler Application.Idle, Fill
                                     Result = Equ.Configure(Config)
                                     RemoveHandler Application.Idle, Fill
                                 End Sub)
        Dialog.SetApartmentState(ApartmentState.STA)
        Dialog.Start()
        Assert.True(Dialog.Join(10000))
        Assert.Equal("127.0.0.1", sShown)
        Assert.True(Result.Success)
        Assert.Equal("127.0.0.1:4000", Result.Packet.Value("Ip"))
        Assert.Equal("1", Result.Packet.Value("UseMUX"))
        Assert.Equal("9", Result.Packet.Value("TrunkAccess"))
    End Sub
End Class

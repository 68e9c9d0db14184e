' Configure shows frmConfig modally and returns what was entered (run under a display, e.g. xvfb-run).
Public Class ConfigDialogTests
    <Fact>
    Public Sub ConfigureShowsDialogAndReturnsItsSettings()
        Dim Equ As New equPanasonic2.Equipment
        Dim Config As New UCClient.dbPacket("Config", "Ip=127.0.0.1,TrunkAccess=9")
        Dim Result As UCClient.dbResult = Nothing
        Dim Dialog As New Thread(Sub() Result = Equ.Configure(Config))
        Dialog.SetApartmentState(ApartmentState.STA)
        Dialog.Start()
        Dim f As Form = Nothing
        For i As Integer = 1 To 100
            If Application.OpenForms.Count > 0 Then f = Application.OpenForms(0) : Exit For
            Thread.Sleep(50)
        Next
        f.Invoke(Sub()
                     Assert.Equal("127.0.0.1", f.Controls("txtIp").Text)
                     f.Controls("txtIp").Text = "127.0.0.1:4000"
                     CType(f.Controls("chkUseMUX"), CheckBox).Checked = True
                     CType(f.AcceptButton, Button).PerformClick()
                 End Sub)
        Assert.True(Dialog.Join(5000))
        Assert.True(Result.Success)
        Assert.Equal("127.0.0.1:4000", Result.Packet.Value("Ip"))
        Assert.Equal("1", Result.Packet.Value("UseMUX"))
        Assert.Equal("9", Result.Packet.Value("TrunkAccess"))
    End Sub
End Class

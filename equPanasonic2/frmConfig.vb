''' <summary>
''' The settings dialog that Configure shows modally. It edits the values Connect and Initialize
''' read from the configuration (Ip, PanaPort, UseMUX, TrunkAccess) in ConfigTemp; Cancel leaves
''' them as they were.
''' </summary>
Public Class frmConfig
    Inherits Form

    Private txtIp As New TextBox
    Private txtPanaPort As New TextBox
    Private chkUseMUX As New CheckBox
    Private txtTrunkAccess As New TextBox
    Private WithEvents cmdOK As New Button
    Private cmdCancel As New Button

    Public Sub New()
        txtIp.Name = "txtIp"
        txtPanaPort.Name = "txtPanaPort"
        chkUseMUX.Name = "chkUseMUX"
        txtTrunkAccess.Name = "txtTrunkAccess"
        Text = "Panasonic CSTA"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(300, 170)

        AddRow("Address (host[:port])", txtIp, 12)
        AddRow("Port (blank: default)", txtPanaPort, 42)
        chkUseMUX.Text = "Use MUX"
        chkUseMUX.SetBounds(12, 72, 270, 22)
        Controls.Add(chkUseMUX)
        AddRow("Trunk access code", txtTrunkAccess, 100)

        cmdOK.Text = "OK"
        cmdOK.SetBounds(132, 135, 75, 25)
        cmdCancel.Text = "Cancel"
        cmdCancel.DialogResult = DialogResult.Cancel
        cmdCancel.SetBounds(213, 135, 75, 25)
        Controls.Add(cmdOK)
        Controls.Add(cmdCancel)
        AcceptButton = cmdOK
        CancelButton = cmdCancel
    End Sub

    ' Configure creates the dialog before it sets ConfigTemp, so the values are read on Load.
    Private Sub frmConfig_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        txtIp.Text = ConfigTemp.Value("Ip", "")
        txtPanaPort.Text = ConfigTemp.Value("PanaPort", "")
        chkUseMUX.Checked = IsTrue(ConfigTemp.Value("UseMUX", "0"))
        txtTrunkAccess.Text = ConfigTemp.Value("TrunkAccess", "")
    End Sub

    Private Sub AddRow(ByVal sLabel As String, ByVal txtBox As TextBox, ByVal iTop As Integer)
        Dim lblText As New Label
        lblText.Text = sLabel
        lblText.SetBounds(12, iTop + 3, 170, 20)
        txtBox.SetBounds(185, iTop, 103, 20)
        Controls.Add(lblText)
        Controls.Add(txtBox)
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        ' An empty value removes the setting, so Connect falls back to its default.
        ConfigTemp.Value("Ip") = Trim(txtIp.Text)
        ConfigTemp.Value("PanaPort") = Trim(txtPanaPort.Text)
        ConfigTemp.Value("UseMUX") = IIf(chkUseMUX.Checked, "1", "0")
        ConfigTemp.Value("TrunkAccess") = Trim(txtTrunkAccess.Text)
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class

''' <summary>
''' The configuration Configure hands to frmConfig and returns after the dialog closes.
''' </summary>
Module ConfigDialog
    Public ConfigTemp As UCClient.dbPacket
End Module

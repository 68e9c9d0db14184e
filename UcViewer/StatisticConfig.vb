''' <summary>
''' The settings of a statistic viewer (frmStatistic): the table of the statistic, and Monitor or
''' a Snapshot every few seconds. Init shows them as the viewer holds them and, on OK, sets them.
''' </summary>
Public Class StatisticConfig
    Inherits Form

    Friend WithEvents cmbTable As New ComboBox
    Friend WithEvents optMonitor As New RadioButton
    Friend WithEvents optSnapshot As New RadioButton
    Friend WithEvents numSecs As New NumericUpDown
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button

    Public Sub New()
        Dim tbl As New TableLayoutPanel

        Text = "Statistic viewer"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        AcceptButton = btnOK
        CancelButton = btnCancel

        cmbTable.Items.AddRange(New Object() {"Statistic", "Device", "User", "Call", "Connection", "Session"})
        cmbTable.Width = 250
        optMonitor.Text = "Monitor"
        optSnapshot.Text = "Snapshot every (seconds)"
        optSnapshot.AutoSize = True
        numSecs.Minimum = 1
        numSecs.Maximum = 3600
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        btnCancel.Text = "Cancel"
        btnCancel.DialogResult = DialogResult.Cancel

        tbl.AutoSize = True
        tbl.ColumnCount = 2
        tbl.Padding = New Padding(8)
        For Each c As Control In New Control() {New Label With {.Text = "Table"}, cmbTable, optMonitor, New Label, optSnapshot, numSecs, btnOK, btnCancel}
            tbl.Controls.Add(c)
        Next
        Controls.Add(tbl)
    End Sub

    Public Function Init(ByVal frm As frmStatistic) As Boolean
        Const PROC_NAME As String = "StatisticConfig.Init"
        On Error GoTo PROC_ERR

        cmbTable.Text = frm.Table
        optMonitor.Checked = frm.Monitor
        optSnapshot.Checked = Not frm.Monitor
        numSecs.Value = frm.SnapshotSecs

        If ShowDialog() <> DialogResult.OK Then Return False

        frm.Table = Trim(cmbTable.Text)
        frm.Monitor = optMonitor.Checked
        frm.SnapshotSecs = numSecs.Value
        Return True

PROC_ERR:
        DealError(Err.Description & "  @  " & PROC_NAME)
        Resume Next
    End Function
End Class

''' <summary>
''' The settings of a table viewer (frmTable): the table, Monitor or a Snapshot every few seconds,
''' the Filter and the Fields. Init shows them as the viewer holds them and, on OK, sets them.
''' </summary>
Public Class WindowConfig
    Inherits Form

    Friend WithEvents cmbTable As New ComboBox
    Friend WithEvents optMonitor As New RadioButton
    Friend WithEvents optSnapshot As New RadioButton
    Friend WithEvents numSecs As New NumericUpDown
    Friend WithEvents txtFilter As New TextBox
    Friend WithEvents txtFields As New TextBox
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button

    Public Sub New()
        Dim tbl As New TableLayoutPanel

        Text = "Table viewer"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        AcceptButton = btnOK
        CancelButton = btnCancel

        cmbTable.Items.AddRange(New Object() {"Device", "User", "Call", "Connection", "Session", "Company", "Message", "Statistic", "Monitor"})
        optMonitor.Text = "Monitor"
        optSnapshot.Text = "Snapshot every (seconds)"
        optSnapshot.AutoSize = True
        numSecs.Minimum = 1
        numSecs.Maximum = 3600
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        btnCancel.Text = "Cancel"
        btnCancel.DialogResult = DialogResult.Cancel
        For Each c As Control In New Control() {cmbTable, txtFilter, txtFields}
            c.Width = 250
        Next

        tbl.AutoSize = True
        tbl.ColumnCount = 2
        tbl.Padding = New Padding(8)
        For Each c As Control In New Control() {New Label With {.Text = "Table"}, cmbTable, optMonitor, New Label, optSnapshot, numSecs, _
                                                New Label With {.Text = "Filter"}, txtFilter, New Label With {.Text = "Fields"}, txtFields, btnOK, btnCancel}
            tbl.Controls.Add(c)
        Next
        Controls.Add(tbl)
    End Sub

    Public Function Init(ByVal frm As frmTable) As Boolean
        Const PROC_NAME As String = "WindowConfig.Init"
        On Error GoTo PROC_ERR

        cmbTable.Text = frm.Table
        optMonitor.Checked = frm.Monitor
        optSnapshot.Checked = Not frm.Monitor
        numSecs.Value = frm.SnapshotSecs
        txtFilter.Text = frm.Filter
        txtFields.Text = frm.Fields

        If ShowDialog() <> DialogResult.OK Then Return False

        frm.Table = Trim(cmbTable.Text)
        frm.Monitor = optMonitor.Checked
        frm.SnapshotSecs = numSecs.Value
        frm.Filter = Trim(txtFilter.Text)
        frm.Fields = Trim(txtFields.Text)
        Return True

PROC_ERR:
        DealError(Err.Description & "  @  " & PROC_NAME)
        Resume Next
    End Function
End Class

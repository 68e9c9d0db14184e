''' <summary>
''' Picks the session a session monitor (frmSessMonitor) traces, from the server's live SESSION
''' rows. Init sets the viewer's SessionId on OK.
''' </summary>
Public Class SessionConfig
    Inherits Form

    Friend WithEvents Grid As New DataGridView
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button

    Public Sub New()
        Text = "Session monitor: choose a session"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(560, 300)
        AcceptButton = btnOK
        CancelButton = btnCancel

        Grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Grid.SetBounds(8, 8, 544, 250)
        Grid.AllowUserToAddRows = False
        Grid.ReadOnly = True
        Grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Grid.MultiSelect = False
        Grid.Columns.Add("Id", "Id")
        Grid.Columns.Add("Application", "Application")
        Grid.Columns.Add("Start", "Start")
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        btnOK.SetBounds(396, 266, 75, 26)
        btnCancel.Text = "Cancel"
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.SetBounds(477, 266, 75, 26)
        For Each c As Control In New Control() {btnOK, btnCancel}
            c.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Next
        Controls.AddRange(New Control() {Grid, btnOK, btnCancel})
    End Sub

    Public Function Init(ByVal frm As frmSessMonitor) As Boolean
        Const PROC_NAME As String = "SessionConfig.Init"
        On Error GoTo PROC_ERR

        Dim xResult As dbResult = scSession.dbGet("SESSION", New dbFilter("All"))
        If Not xResult.Success Then
            MsgBox("Could not get the sessions: " & xResult.ErrorText)
            Return False
        End If
        For Each xRow As dbRow In New dbRows(xResult.Packet.SubPacket("Entities"))
            Grid.Rows.Add(xRow.Value("Id"), xRow.Value("Application"), xRow.Value("Start"))
        Next

        If ShowDialog() <> DialogResult.OK Or Grid.SelectedRows.Count = 0 Then Return False

        frm.SessionId = Grid.SelectedRows(0).Cells(0).Value
        Return True

PROC_ERR:
        DealError(Err.Description & "  @  " & PROC_NAME)
        Resume Next
    End Function
End Class

' Debug window shown in -debug mode. Closing it sets mrQuit, which ends Main's wait. A timer
' started on load refreshes the session list, selecting a line in either list copies it into the
' text box, and double-clicking Split or the form clears lstSip.
Imports UCClient

Public Class frmDebug

    Private Sub frmDebug_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        mrQuit.Set() 'quit app
    End Sub

    Private Sub Split_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Split.DoubleClick, Me.DoubleClick
        lstSip.Items.Clear()
    End Sub

    Private Sub Timer3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer3.Tick
        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  Sip.Timer3_Tick") : Resume Next
L1:     Dim s As String = xDeviceContext.DebugOutput("")
        lstSessions.Items.Clear()
        ' Entries are comma-separated and shown trimmed without their first three characters, so
        ' s1 alpha appears as alpha.
        For Each sx As String In s.Split(","c)
            lstSessions.Items.Add(Mid(Trim(sx), 4))
        Next
    End Sub

    Private Sub frmDebug_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Timer3.Enabled = True
    End Sub

    Private Sub lst_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSessions.SelectedIndexChanged, lstSip.SelectedIndexChanged
        On Error Resume Next
        textbox.Text = sender.SelectedItem.ToString
    End Sub
End Class

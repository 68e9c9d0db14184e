''' <summary>
''' Secondary debug view: selecting an entry copies its text into the text box, and double-clicking
''' Split or the form clears the list.
''' </summary>
Public Class frmDebug2

    Private Sub lst_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles list.SelectedIndexChanged
        On Error Resume Next
        textbox.Text = sender.SelectedItem.ToString
    End Sub

    Private Sub Split_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Split.DoubleClick, Me.DoubleClick
        On Error Resume Next
        list.Items.Clear()
    End Sub
End Class

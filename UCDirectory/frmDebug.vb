''' <summary>
''' A debug window that rebuilds a grid from every entry in the shared Directories collection on
''' each timer tick, and prepends search packets with their results to a history grid. AddSearch can
''' be called from any thread because it reposts itself to the UI thread.
''' </summary>
Public Class frmDebug

  Private Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick
    On Error GoTo errout

    ' Jumps past the handler, whose Resume Next continues after whichever line failed.
    GoTo [continue]
errout:
    Call DealError(Err.Description & "  @  frmDebug.Timer_Tick")
    Resume Next
[continue]:
    ' The grid is cleared and refilled each tick, so it always shows a fresh snapshot.
    grdAB.Rows.Clear()

    Dim oHost As DirectoryHost

    ' The lock is held during enumeration so other code locking Directories cannot change it
    ' mid-loop.
    SyncLock (Directories)
      For Each oHost In Directories.Values
        grdAB.Rows.Add(oHost.Config.Id, oHost.Config.Value("ClassType"), oHost.Config.Value("Type"), oHost.Config.Value("Name"), oHost.Config.Value("State"), oHost.Config.DebugOutput)
      Next
    End SyncLock
  End Sub
  Public Delegate Sub Delegate_AddSearch(ByVal xSearch As UCClient.dbPacket, ByVal res As UCClient.dbResult)
  Public Sub AddSearch(ByVal xSearch As UCClient.dbPacket, ByVal res As UCClient.dbResult)
    On Error GoTo errout

    GoTo [continue]
errout:
    Call DealError(Err.Description & "  @  frmDebug.AddSearch")
    Resume Next
[continue]:
    ' BeginInvoke returns at once; the same method then runs again on the UI thread.
    If InvokeRequired Then
      BeginInvoke(New Delegate_AddSearch(AddressOf AddSearch), xSearch, res)
      Exit Sub
    End If
    ' Inserting at row 0 keeps the newest search on top.
    grdHistory.Rows.Insert(0, Format(Now(), "HH:mm:ss"), xSearch.DebugOutput, res.Packet.DebugOutput)
  End Sub

  Private Sub btnQuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQuit.Click
    qMaster.EnqueueCommand("Quit", "")
  End Sub

  Private Sub frmDebug_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
    gfrmDebug = Nothing
  End Sub
End Class

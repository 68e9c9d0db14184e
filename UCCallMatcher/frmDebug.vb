' Shows the calls in Calls as a grid that the timer refreshes under CallsLock, tagging each row
' with its call Id. Each tick prefixes every tag with a backslash as a stale mark. Rows whose call
' is still present get their plain Id back, and rows still marked at the end are removed. Column 0
' is a checkbox, and the Join button sends the Ids of the first two checked rows as a JoinCalls
' command through scSession.
#Region " Imports "

Imports UCClient

#End Region

Public Class frmDebug

    ''' <summary>
    ''' Called to refresh the list of calls
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>

    Private Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick
        Dim Call_ As clsCall
        Dim Row_ As DataGridViewRow
        Dim ARow_ As DataGridViewRow

        'Check we have calls object
        If Calls Is Nothing Then
            ' With no Calls object there is nothing to compare against, so every row is dropped.
            grdCalls.Rows.Clear()
            Exit Sub
        End If

        'Set all tags as to be deleted
        For Each Row_ In grdCalls.Rows
            ' Stripping existing backslashes before prefixing keeps exactly one mark, so a tag of
            ' "42" becomes "\42" however many ticks pass.
            Row_.Tag = "\" & Replace(Row_.Tag, "\", "")
        Next

        'Update Calls list
        SyncLock CallsLock
            For Each Call_ In Calls

                If Call_ IsNot Nothing Then
                    'Check call already exists in list

                    ARow_ = Nothing
                    For Each Row_ In grdCalls.Rows
                        ' Each pre-existing row was marked above, so a call's row is found only by
                        ' its marked tag "\Id".
                        If Row_.Tag = "\" & Call_.Id Then
                            ARow_ = Row_
                            Exit For
                        End If
                    Next

                    If ARow_ Is Nothing Then
                        ' Rows.Add returns the index of the new row, which is then fetched for
                        ' filling in.
                        ARow_ = grdCalls.Rows(grdCalls.Rows.Add)
                    End If

                    ARow_.DefaultCellStyle.BackColor = Call_.BackColor
                    ' White rows keep the grid's default selection highlight (Color.Empty).
                    If Call_.BackColor <> Color.White Then ARow_.DefaultCellStyle.SelectionBackColor = Call_.BackColor Else ARow_.DefaultCellStyle.SelectionBackColor = Color.Empty
                    ' Writing the bare Id removes the backslash mark, so this row survives the
                    ' removal loop below.
                    ARow_.Tag = Call_.Id

                    ARow_.Cells(1).Value = Call_.Id
                    ARow_.Cells(2).Value = Call_.Matched
                    ARow_.Cells(3).Value = Call_("EquipmentId")
                    ARow_.Cells(4).Value = Call_.Comparisons.DebugOutput("")
                    ARow_.Cells(5).Value = Format(Call_("Start"), "T")
                    ' A Completed value of 1/1/2099 is treated as not yet completed and shown
                    ' blank.
                    ARow_.Cells(6).Value = IIf(Call_.Completed = #1/1/2099#, "", Format(Call_.Completed, "T"))
                    ARow_.Cells(7).Value = Call_("CallerContact\Tel") & "/" & Call_("CallerContact\Name")
                    ARow_.Cells(8).Value = Call_("CalledContact\Tel") & "/" & Call_("CalledContact\Name")
                    ARow_.Cells(9).Value = Call_("State")
                    ARow_.Cells(10).Value = Call_("Direction")
                    ARow_.Cells(11).Value = Call_("External")
                    ' Channel is shown when it is non-empty; otherwise the Trunk value is shown
                    ' instead.
                    If Len(Call_("Channel")) > 0 Then
                        ARow_.Cells(12).Value = Call_("Channel")
                    Else
                        ARow_.Cells(12).Value = Call_("Trunk")
                    End If
                    ARow_.Cells(13).Value = Call_.Packet.DebugOutput("")

                End If

            Next

        End SyncLock

        'Delete marked rows
        For Index_ As Integer = grdCalls.Rows.Count - 1 To 0 Step -1
            ' The loop walks backwards so removing a row does not shift the rows still to be
            ' visited. Any tag still holding a backslash belongs to a call no longer in Calls.
            Row_ = grdCalls.Rows(Index_)
            If InStr(Row_.Tag, "\") > 0 Then
                grdCalls.Rows.Remove(Row_)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Quits the matching process
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>

    Private Sub frmDebug_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Closing this window ends the whole matching process.
        Quit()
    End Sub

#Region " DataGridview "

    Private Sub grdCalls_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdCalls.CellContentClick
        ' A RowIndex of -1 is the header row, so header clicks are ignored.
        If e.ColumnIndex = 0 And e.RowIndex >= 0 Then
            grdCalls.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = Not grdCalls.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
        End If
    End Sub

    Private Sub btnJoin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnJoin.Click
        Dim Row As DataGridViewRow
        Dim ACallId As String
        Dim BCallId As String

        ACallId = ""
        BCallId = ""

        'Get checked matching calls
        For Each Row In grdCalls.Rows
            ' The first checked row in grid order gives ACallId, and the second gives BCallId. Any
            ' further checked rows are ignored.
            If Row.Cells(0).Value Then
                If Len(ACallId) = 0 Then
                    ACallId = Row.Tag
                Else
                    BCallId = Row.Tag
                    Exit For
                End If
            End If
        Next

        'Attempt to join
        If Len(BCallId) > 0 Then
            ' The join is sent only when two rows are checked, with a packet of the form
            ' "CallId1=a,CallId2=b".
            scSession.dbCommand("SESSION", "JoinCalls", New dbPacket("Packet", "CallId1=" & ACallId & ",CallId2=" & BCallId))
        End If
    End Sub

#End Region


End Class

''' <summary>
''' Displays the rows of one server table in a grid, either live from monitor events or from
''' snapshots repeated on a timer, and tints changed rows for a while. Init builds the columns from
''' the table schema and then either registers a monitor or starts the snapshot timer. MonitorEvent
''' adds, updates or marks single rows, and DrawGet reconciles a whole result set against the grid.
''' Both write cells through GridUpdateRow, which stores a countdown in the row header's Tag.
''' ColorTimer_Tick decrements that countdown and, at zero, resets the colours or removes rows
''' marked "Deleted". Each row's Tag holds its entity Id, which is how incoming data is matched to
''' rows.
''' </summary>
Public Class frmStatistic
    ''' <summary>
    ''' Number of ColorTimer ticks a highlight or "Deleted" mark lasts; written to HeaderCell.Tag
    ''' and counted down, so a row is highlighted for 4 ticks.
    ''' </summary>
    Private Const DelayColor As Integer = 4
    ''' <summary>
    ''' Settings are filled in by the caller or by StatisticConfig before Init runs; the shown code
    ''' reads Table, Monitor, SnapshotSecs and MonitorId.
    ''' </summary>
    Public Table As String = ""
    Public StatType As String = ""
    Public States As String = ""
    Public PeriodType As String = ""
    Public PeriodValue As Integer = 1
    Public DivisionsType As String = ""
    Public DivisionsValue As Integer = 1
    Public Monitor As Boolean = True
    Public Filter As String = "All"
    Public MonitorId As String = ""
    Public SnapshotSecs As Integer = 3

    Public Sub Init()
        ' Each method uses this pattern: an error is reported through DealError, and Resume Next
        ' continues at the statement after the failing one.
        On Error GoTo error_handler

        Dim xFilter As New UCClient.dbFilter
        Dim xOptions As New UCClient.dbOptions
        Dim xResult As UCClient.dbResult
        Dim xPacket As UCClient.dbPacket
        Dim xPacketCol As UCClient.dbPacket

        ' A new id for each Init ties the monitor registration and the snapshot requests to this
        ' form.
        MonitorId = GetGuid(True)

        xResult = scSession.GetSchema("", Table)
        If Not xResult.Success Then
            MsgBox("Could not get schema: " & xResult.ErrorText)
            Exit Sub
        End If

        ' Each subpacket under Schema names one column, and an entry named SETTINGS in any letter
        ' case is skipped.
        xPacket = xResult.Packet.SubPacket("Schema", False)
        If Not xPacket Is Nothing Then
            For Each xPacketCol In xPacket.SubPackets
                If UCase(xPacketCol.InnerText) <> "SETTINGS" Then
                    Grid.Columns.Add(xPacketCol.InnerText, xPacketCol.InnerText)
                End If
            Next
        End If

        Me.Show()

        If Monitor Then
            Me.Text = Proper(Table, False) & ": Statistic"
            xFilter.Add("All", "Yes")
            xOptions.Add("InitialValues", "Yes")
            xOptions.Add("MultipleRows", "Yes")
            xResult = scSession.dbMonitor(Table, MonitorId, xFilter, Nothing, Nothing, xOptions)
            If Not xResult.Success Then
                MsgBox("Could not monitor: " & xResult.ErrorText)
                Exit Sub
            End If
        Else
            Me.Text = Proper(Table, False) & ": Snapshot"
            ' Seconds converted to milliseconds, so the default of 3 gives 3000.
            Timer.Interval = SnapshotSecs * 1000
            Timer.Enabled = True
            ' Called directly so the first snapshot is requested at once rather than after one
            ' full interval.
            Timer_Tick(Nothing, Nothing)
        End If

        Exit Sub

error_handler:
        DealError(Err.Description & "  @  frmStatistic.Init")
        Resume Next
    End Sub

    Public Sub MonitorEvent(ByVal sMonitorId As String, ByVal sEvent As String, ByVal xPacket As UCClient.dbPacket)
        On Error GoTo error_handler

        Dim xValues As UCClient.dbPacket
        Dim sKey As String
        Dim iRow As Integer
        Dim iCol As Integer

        sKey = xPacket.Value("Id", Nothing)
        xValues = xPacket.SubPacket("Values", False)
        ' Callbacks can arrive off the UI thread; BeginInvoke queues the same call on the form's
        ' thread without waiting, and the packet is read again there.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New UCClient.Delegate_Monitor(AddressOf MonitorEvent), New Object() {sMonitorId, sEvent, xPacket})
            Exit Sub
        End If

        Select Case sEvent
            Case "INITIAL", "ADD"
                iRow = Grid.Rows.Add()
                Grid.Rows(iRow).Tag = sKey
                ' INITIAL rows are painted white and ADD rows bright green; because neither is
                ' yellow, every cell is written.
                GridUpdateRow(iRow, xValues, IIf(sEvent = "ADD", Color.FromArgb(255, 0, 255, 0), Color.White))
                Grid.Rows(iRow).HeaderCell.Tag = DelayColor

            Case "UPDATE", "REMOVE"
                ' For REMOVE, only the first row with the key is marked before the loop exits,
                ' while UPDATE goes on and updates every matching row.
                For iRow = 0 To Grid.Rows.Count - 1
                    If Grid.Rows(iRow).Tag = sKey Then

                        If sEvent = "REMOVE" Then
                            For iCol = 0 To Grid.ColumnCount - 1
                                Grid.Rows(iRow).Cells(iCol).Style.BackColor = Color.Red
                                Grid.Rows(iRow).Cells(iCol).Style.ForeColor = Color.White
                            Next
                            Grid.Rows(iRow).HeaderCell.Value = "Deleted"
                            Grid.Rows(iRow).HeaderCell.Tag = DelayColor
                            Exit For

                        Else
                            ' Yellow tells GridUpdateRow to repaint only the cells whose value
                            ' changed.
                            GridUpdateRow(iRow, xValues, Color.Yellow)
                        End If

                    End If
                Next

            Case "SUCCESS"
                ' A SUCCESS packet carries a full result set, which DrawGet reconciles against the
                ' grid.
                DrawGet(xPacket)
        End Select

        Exit Sub

error_handler:
        DealError(Err.Description & "  @  frmStatistic.MonitorEvent")
        Resume Next
    End Sub

    Private Sub frmStatistic_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        On Error GoTo error_handler

        Dim fConfig As New StatisticConfig

        ' An empty Table means the form was opened without setup: Device is used, and Init runs
        ' only if StatisticConfig.Init returns True.
        If Len(Table) = 0 Then
            Table = "Device"

            If fConfig.Init(Me) Then
                Init()
            End If

        Else

            Init()

        End If

        Exit Sub

error_handler:
        DealError(Err.Description & "  @  frmStatistic.Load")
        Resume Next
    End Sub

    Private Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick
        On Error GoTo error_handler

        Dim xResult As UCClient.dbResult

        ' When disconnected, the main form is told and no request is sent.
        If Not scSession.Connected Then
            frmMain.Connected(False)
            Exit Sub
        End If

        ' The result is not read here; grid rows are drawn by DrawGet, which MonitorEvent calls on
        ' a SUCCESS event.
        xResult = scSession.dbGet(Table, Nothing, Nothing, Nothing, Nothing, MonitorId)

        Exit Sub

error_handler:
        DealError(Err.Description & "  @  frmStatistic.Timer")
        Resume Next
    End Sub

    Public Sub DrawGet(ByVal packet As UCClient.dbPacket)
        On Error GoTo error_handler

        ' A static local keeps its value for this form across calls: rows added on the first call
        ' are white, and rows added later are green.
        Static bInitial As Boolean = True
        Dim sKey As String
        Dim xRow As UCClient.dbRow
        Dim xRows As UCClient.dbRows
        Dim iRow As Integer
        Dim iCol As Integer
        Dim ChangeColor As Color
        ' Holds the indexes of the rows seen in this result, separated by commas, so that ",1,"
        ' cannot match ",11,"; with rows 0 and 2 seen it reads ",0,2,", and row 1 is marked
        ' deleted.
        Dim sKeys As String = ","

        xRows = New UCClient.dbRows(packet.SubPacket("Entities", False))
        For Each xRow In xRows
            ' The Id is upper-cased before it is compared with the row Tags.
            sKey = UCase(xRow.Value("Id", Nothing))
            For iRow = 0 To Grid.Rows.Count - 1
                If Grid.Rows(iRow).Tag = sKey Then Exit For
            Next

            ChangeColor = Color.Yellow
            ' If no Tag matched, the scan ended with iRow equal to the row count, so a new row is
            ' appended.
            If iRow >= Grid.Rows.Count Then
                iRow = Grid.Rows.Add()
                Grid.Rows(iRow).Tag = sKey
                If bInitial Then
                    ChangeColor = Color.White
                Else
                    ChangeColor = Color.FromArgb(255, 0, 255, 0)
                End If
            End If
            sKeys &= iRow & ","

            GridUpdateRow(iRow, xRow, ChangeColor)
        Next
        bInitial = False


        ' Remove deleted rows
        For iRow = 0 To Grid.Rows.Count - 1
            If InStr(sKeys, "," & iRow & ",") = 0 Then
                ' Rows already marked are skipped so that their countdown is not restarted.
                If Grid.Rows(iRow).HeaderCell.Value <> "Deleted" Then
                    For iCol = 0 To Grid.ColumnCount - 1
                        Grid.Rows(iRow).Cells(iCol).Style.BackColor = Color.Red
                        Grid.Rows(iRow).Cells(iCol).Style.ForeColor = Color.White
                    Next
                    Grid.Rows(iRow).HeaderCell.Value = "Deleted"
                    Grid.Rows(iRow).HeaderCell.Tag = DelayColor
                End If
            End If
        Next
        Exit Sub

error_handler:
        DealError(Err.Description & "  @  frmStatistic.DrawGet")
        Resume Next
    End Sub

    Private Sub ColorTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ColorTimer.Tick
        On Error GoTo error_handler

        Dim iRow As Integer
        Dim iCol As Integer

        For iRow = 0 To Grid.Rows.Count - 1
            ' Only rows with a pending countdown are processed; a Tag of 4 goes to 3, 2, 1, 0 and
            ' is then cleared.
            If Len(Grid.Rows(iRow).HeaderCell.Tag) Then
                Grid.Rows(iRow).HeaderCell.Tag = Val(Grid.Rows(iRow).HeaderCell.Tag) - 1
                If Val(Grid.Rows(iRow).HeaderCell.Tag) <= 0 Then
                    Grid.Rows(iRow).HeaderCell.Tag = ""
                    If Grid.Rows(iRow).HeaderCell.Value = "Deleted" Then
                        ' Removing a row shifts the later indexes, so the tick ends here and other
                        ' expired rows are handled on later ticks.
                        Grid.Rows.RemoveAt(iRow)
                        Exit Sub
                    End If
                    For iCol = 0 To Grid.ColumnCount - 1
                        Grid.Rows(iRow).Cells(iCol).Style.BackColor = Color.White
                        Grid.Rows(iRow).Cells(iCol).Style.ForeColor = Color.Black
                    Next
                End If
            End If
        Next

        Exit Sub

error_handler:
        DealError(Err.Description & "  @  frmStatistic.ColorTimer")
        Resume Next
    End Sub

    Public Sub GridUpdateRow(ByVal iRow As Integer, ByVal xPacket As UCClient.dbPacket, ByVal ChgClr As Color)
        On Error GoTo error_handler

        Dim iCol As Integer
        Dim xPacketCol As UCClient.dbPacket
        ' Collects the existing column headers between commas so that fields without a column can
        ' be detected below.
        Dim sKeys As String = ","

        For iCol = 0 To Grid.ColumnCount - 1
            sKeys &= Grid.Columns(iCol).HeaderText & ","
            ' With yellow, only cells whose value differs are rewritten; any other colour rewrites
            ' and paints every cell. If one of five values changed, one cell turns yellow.
            If (Grid.Rows(iRow).Cells(iCol).Value <> xPacket.Value(Grid.Columns(iCol).HeaderText, Nothing)) Or (ChgClr <> Color.Yellow) Then
                Grid.Rows(iRow).Cells(iCol).Value = xPacket.Value(Grid.Columns(iCol).HeaderText, Nothing)
                Grid.Rows(iRow).Cells(iCol).Style.BackColor = ChgClr
                ' Any cell that is written restarts the row's countdown.
                Grid.Rows(iRow).HeaderCell.Tag = DelayColor
            End If
        Next

        For Each xPacketCol In xPacket.SubPackets
            ' The comparison ignores case; an unknown field adds a column named after it, which is
            ' filled only in this row.
            If InStr(sKeys, "," & xPacketCol.Name & ",", CompareMethod.Text) = 0 Then
                Grid.Columns.Add(xPacketCol.Name, xPacketCol.Name)
                Grid.Rows(iRow).Cells(xPacketCol.Name).Value = xPacketCol.InnerText
                Grid.Rows(iRow).Cells(xPacketCol.Name).Style.BackColor = ChgClr
                Grid.Rows(iRow).HeaderCell.Tag = DelayColor
            End If
        Next

        Exit Sub

error_handler:
        DealError(Err.Description & "  @  frmStatistic.GridUpdateRow")
        Resume Next
    End Sub

    Private Sub Grid_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Grid.CellContentClick

    End Sub
End Class

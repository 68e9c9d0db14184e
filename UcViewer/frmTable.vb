' Shows the rows of one table in a grid and keeps them current, either from live monitor events or
' by polling a snapshot every few seconds. Init builds the columns and starts one of the two
' modes. MonitorEvent handles add, update and remove events and passes SUCCESS packets to DrawGet,
' and both write cells through GridUpdateRow. A changed row is colored green when new, yellow when
' changed or red when removed, and its header cell Tag gets a countdown of DelayColor ticks.
' ColorTimer_Tick counts that down, then clears the color or drops a row marked Deleted; each
' row's Tag holds the record Id used to match incoming data.
Imports UCClient

Public Class frmTable
    ''' <summary>
    ''' Settings read by Init, which Load calls, so they must be set before the form loads. Fields
    ''' is a comma-separated column list, or ALL in any case for every schema field.
    ''' </summary>
    Public Table As String = ""
    Public Monitor As Boolean = True
    Public Filter As String = "All"
    Public Fields As String = "Default"
    Public MonitorId As String = ""
    ''' <summary>
    ''' Polling period for snapshot mode, in seconds; 3 gives a Timer interval of 3000 ms.
    ''' </summary>
    Public SnapshotSecs As Integer = 3

    ''' <summary>
    ''' Number of ColorTimer ticks a highlighted or deleted row keeps its mark before it is reset or
    ''' removed.
    ''' </summary>
    Private Const DelayColor As Integer = 4
    ''' <summary>
    ''' Title prefix set by Init; ColorTimer_Tick appends the row count to it.
    ''' </summary>
    Private Caption As String = ""

    Public Sub Init()
        Const PROC_NAME As String = "frmTable.Init"
        On Error GoTo PROC_ERR

        Dim filFilter As dbFilter
        Dim optSession As New dbOptions

        Dim xResult As dbResult
        Dim xSchema As dbPacket
        Dim xPacket As dbPacket

        Dim sName As String

        ' A new id for each Init, passed to dbMonitor and to every snapshot dbGet.
        MonitorId = GetGuid(True)

        ' An explicit list gives the columns directly. Blank entries, such as one after a trailing
        ' comma, are skipped, and an empty Fields adds none, which the Id fallback below covers.
        If UCase(Trim(Fields)) <> "ALL" Then
            xResult = New dbResult("SUCCESS")
            For Each sName In Fields.Split(","c)
                sName = Trim(sName)
                If Len(sName) Then Grid.Columns.Add(sName, sName)
            Next

        Else
            xResult = scSession.GetSchema("", Me.Table)
            'add all columns excluding some fields
            If xResult.Success Then
                xSchema = xResult.Packet.SubPacket("Schema")
                If Not xSchema Is Nothing Then
                    For Each xPacket In xSchema.SubPackets
                        Select Case UCase(xPacket.InnerText)
                            Case "SETTINGS"
                                'Do nothing...
                            Case "CALLERCONTACTID", "CALLEDCONTACTID", "CONTACTID"
                                ' Drops the last two characters, so CallerContactId becomes
                                ' CallerContact and gives columns CallerContact\Id,
                                ' CallerContact\Tel and so on.
                                sName = Mid$(xPacket.InnerText, 1, Len(xPacket.InnerText) - 2)
                                Grid.Columns.Add(sName & "\Id", sName & "\Id")
                                Grid.Columns.Add(sName & "\Tel", sName & "\Tel")
                                Grid.Columns.Add(sName & "\DisplayTel", sName & "\DisplayTel")
                                Grid.Columns.Add(sName & "\Name", sName & "\Name")
                                Grid.Columns.Add(sName & "\DisplayName", sName & "\DisplayName")
                            Case Else
                                Grid.Columns.Add(xPacket.InnerText, xPacket.InnerText)
                        End Select
                    Next
                End If
            Else
                MsgBox("Could not get schema: " & xResult.ErrorText)
                Exit Sub
            End If
        End If

        ' A DataGridView cannot add rows without columns, so at least one is guaranteed.
        If Grid.ColumnCount = 0 Then Grid.Columns.Add("Id", "Id")

        Me.Show()

        If Me.Monitor Then
            Caption = Proper(Table, False) & ": Monitor: " & Filter

            filFilter = New dbFilter(Filter)

            optSession.Add("InitialValues", "Yes")
            optSession.Add("MultipleRows", "Yes")
            xResult = scSession.dbMonitor(Table, MonitorId, filFilter, New dbEvents(Fields), Nothing, optSession)

            If Not xResult.Success Then
                MsgBox("Could not monitor: " & xResult.ErrorText)
            End If
        Else
            Caption = Proper(Table, False) & ": Snapshot: " & Filter

            Timer.Interval = SnapshotSecs * 1000
            Timer.Enabled = True
            ' Runs the first fetch at once instead of waiting one full interval.
            Timer_Tick(Nothing, Nothing)
        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:
        ' Resume Next reports the error through DealError and goes on at the statement after the
        ' failing one, so one failure does not stop the rest of the method.
        DealError(Err.Description & "  @  " & PROC_NAME)
        Resume Next
    End Sub

    Public Sub MonitorEvent(ByVal sEvent As String, ByVal xPacket As dbPacket)
        Const PROC_NAME As String = "frmTable.MonitorEvent"
        On Error GoTo PROC_ERR

        Dim xValues As dbPacket

        Dim sId As String = xPacket.Value("Id")
        Dim iRow As Integer
        Dim iCol As Integer

        xValues = xPacket.SubPacket("Values")

        ' Events can arrive off the UI thread. The call is queued onto the form's thread with the
        ' same arguments, and this pass returns without touching the grid.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MonitorEvent_Delegate(AddressOf MonitorEvent), sEvent, xPacket)
            GoTo PROC_EXIT
        End If

        Select Case sEvent
            Case "INITIAL", "ADD"
                iRow = Grid.Rows.Add
                Grid.Rows(iRow).Tag = sId
                ' ADD rows are green and INITIAL rows white; either way every cell is written,
                ' because the color is not yellow.
                GridUpdateRow(iRow, xValues, IIf(sEvent = "ADD", Color.FromArgb(255, 0, 255, 0), Color.White))
                ' Starts the countdown that ColorTimer_Tick uses to clear the highlight.
                Grid.Rows(iRow).HeaderCell.Tag = DelayColor
            Case "UPDATE", "REMOVE"

                ' Rows are matched by the Id kept in the row Tag. REMOVE stops at the first match,
                ' while UPDATE keeps going and updates every row with that Id.
                For iRow = 0 To Grid.Rows.Count - 1
                    If Grid.Rows(iRow).Tag = sId Then
                        If sEvent = "REMOVE" Then
                            For iCol = 0 To Grid.ColumnCount - 1
                                Grid.Rows(iRow).Cells(iCol).Style.BackColor = Color.Red
                                Grid.Rows(iRow).Cells(iCol).Style.ForeColor = Color.White
                            Next
                            ' The row stays visible in red until ColorTimer_Tick counts its Tag
                            ' down and removes it.
                            Grid.Rows(iRow).HeaderCell.Value = "Deleted"
                            Grid.Rows(iRow).HeaderCell.Tag = DelayColor
                            Exit For
                        Else
                            GridUpdateRow(iRow, xValues, Color.Yellow)
                        End If
                    End If
                Next
            Case "SUCCESS"
                ' A SUCCESS packet is drawn as a full row set by DrawGet, which also marks rows
                ' missing from it as deleted.
                DrawGet(xPacket)
        End Select

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  " & PROC_NAME)
        Resume Next
    End Sub

    Private Sub frmTable_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Const PROC_NAME As String = "frmTable.Load"
        On Error GoTo PROC_ERR

        Dim fConfig As New WindowConfig

        ' With no table given, the form falls back to Device and runs Init only when
        ' fConfig.Init(Me) returns True.
        If Len(Table) = 0 Then
            Table = "Device"

            If fConfig.Init(Me) Then Init()
            GoTo PROC_EXIT
        End If

        Init()

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  " & PROC_NAME)
        Resume Next
    End Sub

    Private Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick
        Const PROC_NAME As String = "frmTable.Timer"
        On Error GoTo PROC_ERR

        Dim xResult As dbResult

        ' When the session has dropped, the main form is told and no request is sent. The timer
        ' keeps running and tries again on the next tick.
        If Not scSession.Connected Then
            frmMain.Connected(False)
            GoTo PROC_EXIT
        End If

        ' The returned result is not read here; rows reach the grid through DrawGet, which
        ' MonitorEvent calls for SUCCESS events.
        xResult = scSession.dbGet(Me.Table, New dbFilter(Me.Filter), New dbFields(Me.Fields), Nothing, Nothing, MonitorId)

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  " & PROC_NAME)
        Resume Next
    End Sub

    Public Sub DrawGet(ByVal packet As dbPacket)
        Const PROC_NAME As String = "frmTable.DrawGet"
        On Error GoTo PROC_ERR

        Dim xRows As dbRows
        Dim xRow As dbRow
        Dim sId As String
        ' Collects the indexes of rows present in this packet, delimited by commas, for example
        ' ",0,2," after rows 0 and 2.
        Dim sList As String = ","

        Dim iRow As Integer
        Dim iColumn As Integer
        Dim ChgClr As Color

        ' Static keeps its value across calls, so only the first draw shows new rows white and
        ' later draws show them green.
        Static m_bInitialUpdate As Boolean = True

        xRows = New dbRows(packet.SubPacket("Entities"))
        For Each xRow In xRows
            sId = UCase(xRow.Value("Id"))

            ' Monitor rows are keyed by Id plus HostSessionId, so the same Id from different host
            ' sessions gets separate rows.
            If UCase(Me.Table) = "MONITOR" Then sId = sId & xRow.Value("HostSessionId")
            ' If no row matches, the loop ends with iRow equal to Rows.Count; for example, 5 rows
            ' leave it at 5, which the test below takes to mean a new row.
            For iRow = 0 To Grid.Rows.Count - 1
                If Grid.Rows(iRow).Tag = sId Then Exit For
            Next

            ChgClr = Color.Yellow
            If iRow >= Grid.Rows.Count Then
                iRow = Grid.Rows.Add
                Grid.Rows(iRow).Tag = sId
                If m_bInitialUpdate Then
                    ChgClr = Color.White
                Else
                    ChgClr = Color.FromArgb(255, 0, 255, 0)
                End If

            ElseIf Grid.Rows(iRow).HeaderCell.Value = "Deleted" Then
                ' A row back before its countdown ends loses its mark and is redrawn as new.
                Grid.Rows(iRow).HeaderCell.Value = ""
                ChgClr = Color.FromArgb(255, 0, 255, 0)
            End If
            sList = sList & iRow & ","
            GridUpdateRow(iRow, xRow, ChgClr)
        Next

        m_bInitialUpdate = False

        'mark rows no longer returned as deleted
        For iRow = 0 To Grid.Rows.Count - 1
            ' Commas on both sides keep row 1 from matching inside ",11,". With sList ",0,2,", row
            ' 1 is not found and is marked deleted.
            If InStr(sList, "," & iRow & ",") = 0 Then
                ' A row that is already marked keeps its running countdown instead of restarting
                ' it.
                If Grid.Rows(iRow).HeaderCell.Value <> "Deleted" Then
                    For iColumn = 0 To Grid.ColumnCount - 1
                        Grid.Rows(iRow).Cells(iColumn).Style.BackColor = Color.Red
                        Grid.Rows(iRow).Cells(iColumn).Style.ForeColor = Color.White
                    Next
                    Grid.Rows(iRow).HeaderCell.Value = "Deleted"
                    Grid.Rows(iRow).HeaderCell.Tag = DelayColor
                End If
            End If
        Next

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  " & PROC_NAME)
        Resume Next
    End Sub

    Private Sub ColorTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ColorTimer.Tick
        Const PROC_NAME As String = "frmTable.ColorTimer"
        On Error GoTo PROC_ERR

        Dim iRow As Integer
        Dim iCol As Integer

        iRow = 0
        ' Rows.Count is read on every pass because rows can be removed inside the loop.
        Do While iRow <= Grid.Rows.Count - 1
            ' An empty Tag means no countdown. Val reads the stored number, so 4 becomes 3, then
            ' 2, down to 0.
            If Len(Grid.Rows(iRow).HeaderCell.Tag) Then
                Grid.Rows(iRow).HeaderCell.Tag = Val(Grid.Rows(iRow).HeaderCell.Tag) - 1
                If Val(Grid.Rows(iRow).HeaderCell.Tag) <= 0 Then
                    Grid.Rows(iRow).HeaderCell.Tag = ""
                    If Grid.Rows(iRow).HeaderCell.Value = "Deleted" Then
                        Grid.Rows.RemoveAt(iRow)
                        ' Stepping back one offsets the increment below, so the row that moved
                        ' into this index is not skipped.
                        iRow = iRow - 1
                    Else
                        For iCol = 0 To Grid.ColumnCount - 1
                            Grid.Rows(iRow).Cells(iCol).Style.BackColor = Color.White
                            Grid.Rows(iRow).Cells(iCol).Style.ForeColor = Color.Black
                        Next
                    End If
                End If
            End If
            iRow = iRow + 1
        Loop

        ' Refreshes the title on each tick as Caption followed by the count, for example ": 1 row"
        ' or ": 12 rows".
        Me.Text = Caption & ": " & IIf(Grid.Rows.Count = 1, "1 row", Grid.Rows.Count & " rows")

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  " & PROC_NAME)
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes one row from a packet whose sub-packets are looked up by column header text.
    ''' </summary>
    Public Sub GridUpdateRow(ByVal iRow As Integer, ByVal xPacket As dbPacket, ByVal ChgClr As Color)
        Const PROC_NAME As String = "frmTable.GridUpdateRow"
        On Error GoTo PROC_ERR

        Dim iColumn As Integer
        Dim sValue As String
        Dim xField As dbPacket

        ' The fields Init left out or split into sub-columns are listed too, so none comes back.
        Dim sList As String = ",Settings,CallerContactId,CalledContactId,ContactId,"

        'update columns defined
        For iColumn = 0 To Grid.ColumnCount - 1
            sList = sList & Grid.Columns(iColumn).HeaderText & ","

            xField = xPacket.SubPacket(Grid.Columns(iColumn).HeaderText)
            ' Fields that have sub-packets are shown through DebugOutput; plain ones use ToString.
            sValue = IIf(xField.Count > 0, xField.DebugOutput(""), xField.ToString)
            ' With yellow, the update color, only changed cells are written and colored. Any other
            ' color repaints every cell, as a new or returning row needs.
            If (Grid.Rows(iRow).Cells(iColumn).Value <> sValue) Or (ChgClr <> Color.Yellow) Then
                Grid.Rows(iRow).Cells(iColumn).Value = sValue
                Grid.Rows(iRow).Cells(iColumn).Style.BackColor = ChgClr
                ' Any written cell restarts the row's countdown.
                Grid.Rows(iRow).HeaderCell.Tag = DelayColor
            End If
        Next

        'Get additional columns
        If UCase(Fields) = "ALL" Then
            Dim xItem As dbPacket
            For Each xItem In xPacket.SubPackets
                ' The match ignores case, so a field differing only in case from an existing
                ' header does not add a second column; nor does one shown as sub-columns.
                If InStr(sList, "," & xItem.Name & ",", CompareMethod.Text) = 0 And InStr(sList, "," & xItem.Name & "\", CompareMethod.Text) = 0 Then
                    Grid.Columns.Add(xItem.Name, xItem.Name)
                    Grid.Rows(iRow).Cells(xItem.Name).Value = IIf(xItem.Count > 0, xItem.DebugOutput(""), xItem.ToString)
                    Grid.Rows(iRow).Cells(xItem.Name).Style.BackColor = ChgClr
                    Grid.Rows(iRow).HeaderCell.Tag = DelayColor
                End If
            Next
        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  " & PROC_NAME)
        Resume Next
    End Sub

    Private Sub Grid_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Grid.CellContentClick

    End Sub
End Class

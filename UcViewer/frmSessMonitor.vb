' Shows a live trace of packet events for one session. On load, monitoring starts for the given
' SessionId at once; without one, it starts only on the condition noted at the load handler. Init
' tags the request with a new MonitorId and sends a Debug packet for that session. MonitorEvent
' receives each event, possibly off the UI thread, and either refreshes the header labels or adds
' a highlighted row at the top. ColorTimer returns highlighted rows to white after DelayColor
' ticks.
Imports UCClient

Public Class frmSessMonitor: Inherits Form
    ''' <summary>
    ''' Number of ColorTimer ticks a new row stays colored, stored as a countdown in the row's
    ''' HeaderCell.Tag.
    ''' </summary>
    Private Const DelayColor = 10

    Public SessionId As String = ""
    Public MonitorId As String=""

    Public Sub Init()
        ' The handler sits above the body and is skipped by the GoTo; after reporting through
        ' DealError, Resume Next continues with the statement after the one that failed.
        On Error GoTo lxErrHand
        GoTo lxEndHand
lxErrHand:
        DealError(Err.Description + "  @  frmSessMonitor.Init")
        Resume Next
lxEndHand:

        ' A new id is made on every Init call and sent inside the Debug request.
        MonitorId = GetGuid(False)

        scSession.Send("<Packet><Entity>Session</Entity><Command>Debug</Command><Filter><SessionId>" +
            SessionId + "</SessionId></Filter><MonitorId>" + MonitorId + "</MonitorId></Packet>")
        Show()
    End Sub

    Private Sub frmSessMonitor_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        On Error GoTo lxErrHand
        GoTo lxEndHand
lxErrHand:
        DealError(Err.Description + "  @  frmSessMonitor.DoubleClick")
        Resume Next
lxEndHand:

        ' Double-clicking the form clears the whole trace.
        Grid.Rows.Clear()
    End Sub

    Private Sub frmSessMonitor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo lxErrHand
        GoTo lxEndHand
lxErrHand:
        DealError(Err.Description +  "  @  frmSessMonitor.Load")
        Resume Next
lxEndHand:

        Dim fConfig As SessionConfig = New SessionConfig
        ' With no session id given, monitoring starts only if fConfig.Init(Me) returns True.
        If Len(SessionId) = 0 Then
            If fConfig.Init(Me) Then Init()
        Else
            Init()
        End If
    End Sub

    Private Sub ColorTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ColorTimer.Tick
        On Error GoTo lxErrHand
        GoTo lxEndHand
lxErrHand:
        DealError(Err.Description + "  @  frmSessMonitor.ColorTimer")
        Resume Next
lxEndHand:

        ' Rows with an empty Tag have already faded. For a Tag of 10, ticks one to nine leave it
        ' at 9 down to 1; the tenth tick makes it 0, so the row goes back to white on black and
        ' its Tag becomes empty.
        For iRow As Integer = 0 To Grid.Rows.Count - 1
            If Len(Grid.Rows(iRow).HeaderCell.Tag) = 0 Then Continue For

            Grid.Rows(iRow).HeaderCell.Tag = Val(Grid.Rows(iRow).HeaderCell.Tag) - 1
            If Val(Grid.Rows(iRow).HeaderCell.Tag) > 0 Then Continue For

            Grid.Rows(iRow).HeaderCell.Tag = ""
            For iCol As Integer = 0 To Grid.ColumnCount - 1
                Grid.Rows(iRow).Cells(iCol).Style.BackColor = Color.White
                Grid.Rows(iRow).Cells(iCol).Style.ForeColor = Color.Black
            Next
        Next

    End Sub

    Public Sub MonitorEvent(ByVal sEvent As String, ByVal xPacket As dbPacket)
        On Error GoTo lxErrHand
        GoTo lxEndHand
lxErrHand:
        DealError(Err.Description + "  @  frmSessMonitor.MonitorEvent")
        Resume Next
lxEndHand:

        Dim _Event As String = ""

        ' Posts the same call to the UI thread and returns, so the grid and labels are only
        ' touched on that thread.
        If InvokeRequired Then
            BeginInvoke(New MonitorEvent_Delegate(AddressOf MonitorEvent), sEvent, xPacket)
            Return
        End If

        ' Only this comparison ignores case. The "Sent" and "Received" tests below are exact
        ' matches, so any other value leaves _Event empty and colors the row blue.
        Select Case UCase(xPacket.Value("Event"))
            Case "UPDATE"
                lblApplication.Text = xPacket.Value("Application")
                lblId.Text = xPacket.Value("Id")
                lblStart.Text = xPacket.Value("Start")
                lblUser.Text =  xPacket.Value("UserId")
                Return
        End Select

        If xPacket.Value("Event") = "Sent" Then
            _Event = "Rcv"
        End If

        If xPacket.Value("Event") = "Received" Then
            _Event = "Send"
        End If

        Dim xData As dbPacket = New dbPacket(XmlHelper.StringToElement(xPacket.Value("Data")))

        ' Newest rows go on top. The fourth cell holds the raw Data string, which the selection
        ' handler reads back.
        Grid.Rows.Insert(0, Now.ToLongTimeString(), xData.Value("RequestId"), xData.Value("MonitorId"), xPacket.Value("Data"))

        For iCol As Integer = 0 To Grid.ColumnCount - 1
            ' Rows are colored red for "Send", green for "Rcv" and blue otherwise. Setting the Tag
            ' to DelayColor starts the fade countdown.
            Grid.Rows(0).Cells(iCol).Style.BackColor = IIf(_Event = "Send", Color.Red, IIf(_Event = "Rcv", Color.Green, Color.Blue))
            Grid.Rows(0).Cells(iCol).Style.ForeColor = Color.White
            Grid.Rows(0).HeaderCell.Value = _Event
            Grid.Rows(0).HeaderCell.Tag = DelayColor
        Next

    End Sub

    Private Sub Grid_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Grid.SelectionChanged
        On Error GoTo lxErrHand
        GoTo lxEndHand
lxErrHand:
        DealError(Err.Description + "  @  frmSessMonitor.Grid_SelectionChanged")
        Resume Next
lxEndHand:
        If Grid.SelectedRows.Count = 0 Then Return

        ' Cells(3) is the raw Data column filled in MonitorEvent.
        txtDetail.Text = Grid.SelectedRows(0).Cells(3).Value
    End Sub

    Private Sub txtDetail_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDetail.TextChanged

    End Sub
End Class

''' <summary>
''' The startup window: it connects scSession to the server named on the command line
''' ("host[:port]") or in the Machine\Server setting, opens the viewers, and hands each monitor
''' event to the open viewer whose MonitorId it carries.
''' </summary>
Public Class frmMain

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Const PROC_NAME As String = "frmMain.Load"
        On Error GoTo PROC_ERR

        Dim sServer As String

        LoadSettings("UcViewer")
        sServer = GetSetting("Machine\Server", "255.255.255.255")
        If Len(Command) > 0 Then sServer = Command()
        Connect(sServer)

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  " & PROC_NAME)
        Resume Next
    End Sub

    ''' <summary>
    ''' Connects scSession to sServer ("host[:port]") and takes its events. The session logs in
    ''' again by itself after a failure or a lost link.
    ''' </summary>
    Friend Sub Connect(ByVal sServer As String)
        lblServer.Text = "Server: " & sServer
        AddHandler scSession.AsyncEvent, AddressOf scSession_AsyncEvent
        AddHandler scSession.AsyncMonitor, AddressOf scSession_AsyncMonitor
        Connected(scSession.AutoConnectService(sServer, "UcViewer", "SVC", "").Success)
    End Sub

    ''' <summary>
    ''' Shows whether the session is connected; the viewers call it with False when they find it
    ''' is not.
    ''' </summary>
    Public Sub Connected(ByVal bConnected As Boolean)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of Boolean)(AddressOf Connected), bConnected)
            Exit Sub
        End If
        lblState.Text = IIf(bConnected, "Connected", "Not connected")
    End Sub

    Private Sub scSession_AsyncEvent(ByVal sEventCategory As String, ByVal sEventName As String, ByVal xPacket As dbPacket)
        Select Case sEventName
            Case EventName.Connected
                Connected(True)
            Case EventName.Disconnected, EventName.ConnectionFailed
                Connected(False)
        End Select
    End Sub

    ''' <summary>
    ''' Monitor events and the replies to snapshot requests carry the MonitorId of the viewer that
    ''' asked; each viewer brings the call onto its own UI thread.
    ''' </summary>
    Private Sub scSession_AsyncMonitor(ByVal sMonitorId As String, ByVal sEventName As String, ByVal xPacket As dbPacket)
        Const PROC_NAME As String = "frmMain.AsyncMonitor"
        On Error GoTo PROC_ERR

        Dim oForm As Form
        Dim aForms(Application.OpenForms.Count - 1) As Form
        CType(Application.OpenForms, ICollection).CopyTo(aForms, 0)

        For Each oForm In aForms
            If TypeOf oForm Is frmTable AndAlso CType(oForm, frmTable).MonitorId = sMonitorId Then
                CType(oForm, frmTable).MonitorEvent(sEventName, xPacket)
            ElseIf TypeOf oForm Is frmStatistic AndAlso CType(oForm, frmStatistic).MonitorId = sMonitorId Then
                CType(oForm, frmStatistic).MonitorEvent(sMonitorId, sEventName, xPacket)
            ElseIf TypeOf oForm Is frmSessMonitor AndAlso CType(oForm, frmSessMonitor).MonitorId = sMonitorId Then
                CType(oForm, frmSessMonitor).MonitorEvent(sEventName, xPacket)
            End If
        Next

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  " & PROC_NAME)
        Resume Next
    End Sub

    ' Each viewer's Load asks for its settings; a viewer whose dialog was cancelled never got a
    ' MonitorId, and is closed again.
    Private Sub btnTable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTable.Click
        Dim oForm As New frmTable
        oForm.Show()
        If Len(oForm.MonitorId) = 0 Then oForm.Close()
    End Sub

    Private Sub btnStatistic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStatistic.Click
        Dim oForm As New frmStatistic
        oForm.Show()
        If Len(oForm.MonitorId) = 0 Then oForm.Close()
    End Sub

    Private Sub btnSession_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSession.Click
        Dim oForm As New frmSessMonitor
        oForm.Show()
        If Len(oForm.MonitorId) = 0 Then oForm.Close()
    End Sub
End Class

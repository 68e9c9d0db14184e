' Wraps one SIP signaling session. Incoming CSTA XML message bodies go to ProcessSipMessage, and
' any non-empty result is sent back in a 200 response. Outgoing CSTA XML is sent as INFO messages.
' When bDebug is set, each session gets its own debug form, and calls from other threads are moved
' onto that form's thread. Terminate ends the session, clears Signaling and sets Disconnected;
' later debug output then reports the disconnect.
Imports Microsoft.Rtc.Signaling
Imports System.Text
Imports System.Timers

Friend Class ocsSession

    Public WithEvents Signaling As SignalingSession
    Public Delegate Sub Delegate_ShowDebugForm()
    Public Delegate Sub Delegate_DebugOutput(ByVal sText As String, ByVal iLevel As Integer)

    Public frm As frmDebug2
    ''' <summary>
    ''' Starts as a single comma, so Mid(Devices, 2) drops that leading character; with no devices
    ''' it gives an empty string.
    ''' </summary>
    Public Devices As String ' List of devices handled by this session
    Public Disconnected As Boolean

    ''' <summary>
    ''' The debug form is shown through gfrmDebug.Invoke, so Show runs on that form's thread and not
    ''' on the signaling thread that builds the session.
    ''' </summary>
    Sub New(ByVal _Signaling As SignalingSession)
        Me.Signaling = _Signaling
        Me.frm = Nothing
        Me.Devices = ","

        If bDebug Then
            Me.frm = New frmDebug2
            gfrmDebug.Invoke(New Delegate_ShowDebugForm(AddressOf ShowDebugForm))
        End If
    End Sub

    Sub ShowDebugForm()

        ' The jump skips the handler; on any error DealError logs it and Resume Next continues at
        ' the next statement, so the method never aborts part way.
        On Error GoTo err_

        GoTo over_
err_:
        DealError(Err.Description & "  @  ocsSession.ShowDebugForm")
        Resume Next
over_:
        Me.frm.Text = Me.Signaling.RemoteParticipant.Uri

        Me.frm.Show()
    End Sub

    Public Sub DebugOutput(ByVal sText As String, ByVal iLevel As Integer)

        On Error GoTo err_

        GoTo over_
err_:
        DealError(Err.Description & "  @  ocsSession.DebugOutput")
        Resume Next
over_:

        If Not bDebug Then Exit Sub
        If Me.frm Is Nothing Then Exit Sub
        ' When called off the form's thread, the method queues itself with the same arguments and
        ' returns; the rerun on the UI thread takes the branch below.
        If Me.frm.InvokeRequired Then

            Me.frm.BeginInvoke(New Delegate_DebugOutput(AddressOf DebugOutput), New Object() {sText, iLevel})
            Exit Sub
        End If

        frm.Label1.Text = Mid(Me.Devices, 2)
        frm.list.Items.Add(Now() & "  " & sText)

        ' Once disconnected, every later debug line sends the notice again; Replace then append
        ' keeps exactly one " (Disconnected)" suffix on the title.
        If Me.Disconnected Then
            SendText("Client disconnected: " & Mid(Me.Devices, 2))
            Me.frm.Text = Replace(Me.frm.Text, " (Disconnected)", "") & " (Disconnected)"
        End If
    End Sub

    Public Sub Terminate()
        On Error GoTo err_

        GoTo over_
err_:
        DealError(Err.Description & "  @  ocsSession.Terminate")
        Resume Next
over_:

        ' Logged before Disconnected is set, so this line itself sends no disconnect notice.
        DebugOutput("Terminate", 1)

        Me.Signaling.Terminate()

        ' After this, SendInfoMessage returns early at its Nothing check instead of touching the
        ' ended session.
        Me.Signaling = Nothing

        Me.Disconnected = True

    End Sub

    Public Sub SendInfoMessage(ByVal sText As String)
        Dim iErr As Integer = 0
        Dim sErrorDesc As String = ""

        On Error GoTo err_

        GoTo over_
err_:
        DealError(Err.Description & "  @  ocsSession.SendInfoMessage")
        Resume Next
err2_:
        'handle local errors
        sErrorDesc = Err.Description
        iErr = Err.Number
        DebugOutput(sErrorDesc, 2)
        DebugOutput(sErrorDesc, 1)

        Resume Next
over_:
        ' The XML declaration is added before logging, so the ListAdd entry shows the exact body
        ' sent.
        sText = "<?xml version='1.0' ?>" & sText
        ListAdd("SendInfoMessage:" & sText, Nothing)
        If Me.Signaling Is Nothing Then Exit Sub

        If Not Me.Signaling.Connection Is Nothing Then
            If Me.Signaling.Connection.IsConnected Then
                DebugOutput("Send: " & sText, 0)
                ' From here errors go to err2_, which stores Err.Number in iErr and resumes; error
                ' number 5 then leads to Terminate, and other errors are only logged.
                On Error GoTo err2_
                ' ASCII encoding turns any non-ASCII character into '?'.
                Me.Signaling.SendMessage(MessageType.Info, New System.Net.Mime.ContentType("application/csta+xml"), Encoding.ASCII.GetBytes(sText))
                If iErr = 5 Then
                    DebugOutput("TLS Error", 0)
                    Terminate()
                End If
                Exit Sub
            End If
        End If

        ' Reached when Connection is Nothing or not connected.
        Terminate() ' not signaling or no connection or not active connection

    End Sub

    Private Sub Signaling_InvitationAccepted(ByVal sender As Object, ByVal e As Microsoft.Rtc.Signaling.InvitationAcceptedEventArgs) Handles Signaling.InvitationAccepted
        DebugOutput("#InvitationAccepted", 1)

    End Sub

    Private Sub Signaling_InvitationCompleted(ByVal sender As Object, ByVal e As Microsoft.Rtc.Signaling.SipRequestReceivedEventArgs) Handles Signaling.InvitationCompleted
        DebugOutput("#InvitationCompleted", 1)
    End Sub

    Private Sub Signaling_MessageReceived(ByVal sender As Object, ByVal e As Microsoft.Rtc.Signaling.MessageReceivedEventArgs) Handles Signaling.MessageReceived
        Dim response As String = ""

        DebugOutput("Rcvd: " & e.RequestData.GetMessageBodyString(), 1)
        ' An empty result sends no response from this handler.
        response = ProcessSipMessage(e.RequestData.GetMessageBodyString(), Me)

        If Len(response) > 0 Then
            DebugOutput("Resp: " & response, 0)
            e.SendResponse("200", New System.Net.Mime.ContentType("application/csta+xml"), "<?xml version='1.0' encoding='UTF-8' ?>" & response, Nothing)
        End If
    End Sub

    Private Sub Signaling_ProvisionalResponseReceived(ByVal sender As Object, ByVal e As Microsoft.Rtc.Signaling.SipResponseReceivedEventArgs) Handles Signaling.ProvisionalResponseReceived
        DebugOutput("#ProvisionalResponseReceived", 1)
    End Sub

    Private Sub Signaling_Redirecting(ByVal sender As Object, ByVal e As Microsoft.Rtc.Signaling.RedirectingEventArgs) Handles Signaling.Redirecting
        DebugOutput("#Redirecting", 1)
    End Sub

    Private Sub Signaling_ReferReceived(ByVal sender As Object, ByVal e As Microsoft.Rtc.Signaling.ReferReceivedEventArgs) Handles Signaling.ReferReceived
        DebugOutput("#ReferReceived", 1)
    End Sub

    Private Sub Signaling_ReInviteReceived(ByVal sender As Object, ByVal e As Microsoft.Rtc.Signaling.SipRequestReceivedEventArgs) Handles Signaling.ReInviteReceived
        DebugOutput("#ReInviteReceived", 1)
    End Sub

    Private Sub Signaling_RenegotiationToRefreshNeeded(ByVal sender As Object, ByVal e As System.EventArgs) Handles Signaling.RenegotiationToRefreshNeeded
        DebugOutput("#RenegotiationToRefreshNeeded", 1)
    End Sub

    Private Sub Signaling_StateChanged(ByVal sender As Object, ByVal e As Microsoft.Rtc.Signaling.SignalingStateChangedEventArgs) Handles Signaling.StateChanged
        DebugOutput("#StateChanged: " & e.State.ToString(), 1)
    End Sub

    Private Sub Signaling_TerminatedByRemote(ByVal sender As Object, ByVal e As Microsoft.Rtc.Signaling.SipRequestReceivedEventArgs) Handles Signaling.TerminatedByRemote
        On Error GoTo err_

        GoTo over_
err_:
        DealError(Err.Description & "  @  Signaling_TerminatedByRemote")
        Resume Next
over_:
        ' Terminating first sets Disconnected, so the following debug line also sends the "Client
        ' disconnected" notice.
        Terminate()

        DebugOutput("#TerminatedByRemote", 1)

    End Sub

End Class

' Stand-in for Microsoft.Rtc.Signaling (UCMA 1.0, Microsoft.Rtc.Collaboration.dll): SignalingSession, the SIP
' dialog of one received INVITE, with IOfferAnswer and the event arguments its events carry.
' BeginParticipate asks the IOfferAnswer for the answer, writes it as the 200 OK and completes on the ACK;
' requests inside the dialog raise MessageReceived, ReInviteReceived or TerminatedByRemote; SendMessage and
' Terminate write INFO and BYE requests. SignalingState.Active follows the code, not the published SDK.
Namespace Global.Microsoft.Rtc.Signaling

    Public Enum SignalingState
        Incoming
        Establishing
        Active
        Terminated
    End Enum

    Public Enum MessageType
        Info
    End Enum

    Public Class SignalingParticipant
        Private m_Uri As String

        Friend Sub New(ByVal sUri As String)
            m_Uri = sUri
        End Sub

        Public ReadOnly Property Uri() As String
            Get
                Return m_Uri
            End Get
        End Property
    End Class

    Public Class SignalingStateChangedEventArgs
        Inherits EventArgs
        Private m_State As SignalingState

        Friend Sub New(ByVal State As SignalingState)
            m_State = State
        End Sub

        Public ReadOnly Property State() As SignalingState
            Get
                Return m_State
            End Get
        End Property
    End Class

    Public Class SipResponseReceivedEventArgs
        Inherits EventArgs
    End Class

    Public Class InvitationAcceptedEventArgs
        Inherits EventArgs
    End Class

    Public Class RedirectingEventArgs
        Inherits EventArgs
    End Class

    Public Class ReferReceivedEventArgs
        Inherits EventArgs
    End Class

    Public Class OfferInInviteResponseEventArgs
        Inherits EventArgs
    End Class

    Public Class OfferInReInviteEventArgs
        Inherits EventArgs
    End Class

    Public Interface IOfferAnswer
        Function GetOffer(ByVal sender As Object) As ContentDescription
        Sub HandleOfferInInviteResponse(ByVal sender As Object, ByVal e As OfferInInviteResponseEventArgs)
        Sub HandleOfferInReInvite(ByVal sender As Object, ByVal e As OfferInReInviteEventArgs)
        Sub SetAnswer(ByVal sender As Object, ByVal answer As ContentDescription)
        Function GetAnswer(ByVal sender As Object, ByVal offer As ContentDescription) As ContentDescription
    End Interface

    Public Class SignalingSession
        ' InvitationAccepted, ProvisionalResponseReceived (INVITEs sent by this side), Redirecting, ReferReceived
        ' and RenegotiationToRefreshNeeded belong to features this stand-in does not carry; they are never raised.
        Public Event InvitationAccepted As EventHandler(Of InvitationAcceptedEventArgs)
        Public Event InvitationCompleted As EventHandler(Of SipRequestReceivedEventArgs)
        Public Event ReInviteReceived As EventHandler(Of SipRequestReceivedEventArgs)
        Public Event TerminatedByRemote As EventHandler(Of SipRequestReceivedEventArgs)
        Public Event MessageReceived As EventHandler(Of MessageReceivedEventArgs)
        Public Event ProvisionalResponseReceived As EventHandler(Of SipResponseReceivedEventArgs)
        Public Event Redirecting As EventHandler(Of RedirectingEventArgs)
        Public Event ReferReceived As EventHandler(Of ReferReceivedEventArgs)
        Public Event RenegotiationToRefreshNeeded As EventHandler(Of EventArgs)
        Public Event StateChanged As EventHandler(Of SignalingStateChangedEventArgs)

        Public OfferAnswerNegotiation As IOfferAnswer

        Private m_Endpoint As SipPeerToPeerEndpoint
        Private m_Connection As RealTimeConnection
        Private m_Invite As SipMessageData
        Private m_State As SignalingState = SignalingState.Incoming
        Private m_Remote As SignalingParticipant
        Private m_LocalTag As String = SipPeerToPeerEndpoint.NewTag
        Private m_CSeq As Integer = 0
        Private m_Acked As New System.Threading.ManualResetEvent(False)

        Friend Sub New(ByVal oEndpoint As SipPeerToPeerEndpoint, ByVal oConn As RealTimeConnection, ByVal oInvite As SipMessageData)
            m_Endpoint = oEndpoint
            m_Connection = oConn
            m_Invite = oInvite
            m_Remote = New SignalingParticipant(SipMessageData.GetUri(oInvite.Header("From")))
        End Sub

        Public ReadOnly Property CallId() As String
            Get
                Return m_Invite.Header("Call-ID")
            End Get
        End Property

        Public ReadOnly Property State() As SignalingState
            Get
                Return m_State
            End Get
        End Property

        Public ReadOnly Property RemoteParticipant() As SignalingParticipant
            Get
                Return m_Remote
            End Get
        End Property

        Public ReadOnly Property Connection() As RealTimeConnection
            Get
                Return m_Connection
            End Get
        End Property

        Private Sub SetState(ByVal State As SignalingState)
            If m_State = State Then Exit Sub
            m_State = State
            If State = SignalingState.Terminated Then m_Endpoint.RemoveSession(Me)
            RaiseEvent StateChanged(Me, New SignalingStateChangedEventArgs(State))
        End Sub

        ' Accepts the received INVITE: the answer from OfferAnswerNegotiation goes out in the 200 OK, and the
        ' operation completes when the ACK arrives (or fails after 32 s without one).
        Public Function BeginParticipate(ByVal userCallback As AsyncCallback, ByVal state As Object) As IAsyncResult
            If OfferAnswerNegotiation Is Nothing Then Throw New InvalidOperationException("OfferAnswerNegotiation is not set")
            If m_State <> SignalingState.Incoming Then Throw New InvalidOperationException("The session is " & m_State.ToString)
            Dim ar As New ParticipateResult(state)
            SetState(SignalingState.Establishing)
            System.Threading.ThreadPool.QueueUserWorkItem(Sub() Participate(ar, userCallback))
            Return ar
        End Function

        Public Function EndParticipate(ByVal result As IAsyncResult) As SipMessageData
            Dim ar As ParticipateResult = result
            ar.AsyncWaitHandle.WaitOne()
            If ar.Failure IsNot Nothing Then Throw ar.Failure
            Return ar.Response
        End Function

        Private Sub Participate(ByVal ar As ParticipateResult, ByVal userCallback As AsyncCallback)
            Try
                Dim oAnswer As ContentDescription = OfferAnswerNegotiation.GetAnswer(Me, New ContentDescription(New System.Net.Mime.ContentType(IIf(Len(m_Invite.Header("Content-Type")) > 0, m_Invite.Header("Content-Type"), "application/octet-stream")), m_Invite.GetMessageBodyString))
                Dim oResp As SipMessageData = m_Invite.CreateResponse(200, m_LocalTag)
                oResp.AddHeader("Contact", "<sip:" & m_Connection.LocalAddress & ";transport=tcp>")
                If oAnswer IsNot Nothing Then
                    oResp.AddHeader("Content-Type", oAnswer.ContentType.ToString)
                    oResp.Body = oAnswer.GetBody
                End If
                m_Connection.Send(oResp)
                ar.Response = oResp
                If m_Acked.WaitOne(32000) Then
                    SetState(SignalingState.Active)
                Else
                    Terminate()
                    Throw New TimeoutException("No ACK for the 200 OK")
                End If
            Catch ex As Exception
                ar.Failure = ex
            End Try
            ar.Complete()
            If userCallback IsNot Nothing Then userCallback(ar)
        End Sub

        Friend Sub HandleAck(ByVal oAck As SipMessageData)
            m_Acked.Set()
            RaiseEvent InvitationCompleted(Me, New SipRequestReceivedEventArgs(oAck))
        End Sub

        Friend Sub HandleReInvite(ByVal oInvite As SipMessageData)
            RaiseEvent ReInviteReceived(Me, New SipRequestReceivedEventArgs(oInvite))
            OfferAnswerNegotiation.HandleOfferInReInvite(Me, New OfferInReInviteEventArgs)
            Dim oAnswer As ContentDescription = OfferAnswerNegotiation.GetAnswer(Me, New ContentDescription(New System.Net.Mime.ContentType(IIf(Len(oInvite.Header("Content-Type")) > 0, oInvite.Header("Content-Type"), "application/octet-stream")), oInvite.GetMessageBodyString))
            Dim oResp As SipMessageData = oInvite.CreateResponse(200, m_LocalTag)
            oResp.AddHeader("Contact", "<sip:" & m_Connection.LocalAddress & ";transport=tcp>")
            If oAnswer IsNot Nothing Then
                oResp.AddHeader("Content-Type", oAnswer.ContentType.ToString)
                oResp.Body = oAnswer.GetBody
            End If
            m_Connection.Send(oResp)
        End Sub

        Friend Sub HandleBye(ByVal oBye As SipMessageData)
            m_Connection.Send(oBye.CreateResponse(200, m_LocalTag))
            ' A CANCEL before the 200 OK also ends the INVITE with 487.
            If oBye.Method = "CANCEL" And m_State <> SignalingState.Active Then m_Connection.Send(m_Invite.CreateResponse(487, m_LocalTag))
            SetState(SignalingState.Terminated)
            RaiseEvent TerminatedByRemote(Me, New SipRequestReceivedEventArgs(oBye))
        End Sub

        Friend Sub HandleMessage(ByVal oMsg As SipMessageData)
            Dim e As New MessageReceivedEventArgs(oMsg, m_Connection, m_LocalTag)
            RaiseEvent MessageReceived(Me, e)
            If Not e.Responded Then e.SendResponse(200, Nothing, "", Nothing)
        End Sub

        Friend Sub HandleResponse(ByVal oResp As SipMessageData)
            If oResp.StatusCode < 200 Then RaiseEvent ProvisionalResponseReceived(Me, New SipResponseReceivedEventArgs)
        End Sub

        ' Writes a request inside the dialog: From is the INVITE's To with the local tag, To is the INVITE's From.
        Private Sub SendRequest(ByVal sMethod As String, ByVal oContentType As System.Net.Mime.ContentType, ByVal bBody As Byte())
            Dim oReq As New SipMessageData
            Dim sTarget As String = SipMessageData.GetUri(m_Invite.Header("Contact"))
            If Len(sTarget) = 0 Then sTarget = m_Remote.Uri
            m_CSeq += 1
            oReq.FirstLine = sMethod & " " & sTarget & " SIP/2.0"
            oReq.AddHeader("Via", "SIP/2.0/TCP " & m_Connection.LocalAddress & ";branch=z9hG4bK" & SipPeerToPeerEndpoint.NewTag)
            oReq.AddHeader("Max-Forwards", "70")
            oReq.AddHeader("From", m_Invite.Header("To") & ";tag=" & m_LocalTag)
            oReq.AddHeader("To", m_Invite.Header("From"))
            oReq.AddHeader("Call-ID", CallId)
            oReq.AddHeader("CSeq", m_CSeq & " " & sMethod)
            If oContentType IsNot Nothing Then
                oReq.AddHeader("Content-Type", oContentType.ToString)
                oReq.Body = bBody
            End If
            m_Connection.Send(oReq)
        End Sub

        Public Sub SendMessage(ByVal Type As MessageType, ByVal oContentType As System.Net.Mime.ContentType, ByVal bBody As Byte())
            If m_State <> SignalingState.Active Then Throw New InvalidOperationException("The session is " & m_State.ToString)
            SendRequest(UCase(Type.ToString), oContentType, bBody)
        End Sub

        Public Sub Terminate()
            If m_State = SignalingState.Terminated Then Exit Sub
            If m_State = SignalingState.Active AndAlso m_Connection.IsConnected Then SendRequest("BYE", Nothing, Nothing)
            SetState(SignalingState.Terminated)
        End Sub

        Private Class ParticipateResult
            Implements IAsyncResult
            Private m_State As Object
            Private m_Done As New System.Threading.ManualResetEvent(False)
            Friend Response As SipMessageData
            Friend Failure As Exception

            Friend Sub New(ByVal state As Object)
                m_State = state
            End Sub

            Friend Sub Complete()
                m_Done.Set()
            End Sub

            Public ReadOnly Property AsyncState() As Object Implements IAsyncResult.AsyncState
                Get
                    Return m_State
                End Get
            End Property

            Public ReadOnly Property AsyncWaitHandle() As System.Threading.WaitHandle Implements IAsyncResult.AsyncWaitHandle
                Get
                    Return m_Done
                End Get
            End Property

            Public ReadOnly Property CompletedSynchronously() As Boolean Implements IAsyncResult.CompletedSynchronously
                Get
                    Return False
                End Get
            End Property

            Public ReadOnly Property IsCompleted() As Boolean Implements IAsyncResult.IsCompleted
                Get
                    Return m_Done.WaitOne(0)
                End Get
            End Property
        End Class
    End Class

End Namespace

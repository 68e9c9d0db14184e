' Stand-in for Microsoft.Rtc.Signaling (UCMA 1.0, Microsoft.Rtc.Collaboration.dll): SipPeerToPeerEndpoint,
' the SIP user agent on a connection manager. It takes the requests its connections read: a new INVITE makes a
' SignalingSession (SessionReceived), requests inside a session go to that session, INFO and MESSAGE outside
' one raise MessageReceived, OPTIONS is answered and other methods get 501. Its State follows the listener.
' EndpointState follows the code (Starting, Running, Failed, Stopped), not the published SDK.
Namespace Global.Microsoft.Rtc.Signaling

    Public Enum SipTransportType
        Tcp
        Tls
    End Enum

    Public Enum EndpointState
        Starting
        Running
        Failed
        Stopped
    End Enum

    Public Class EndpointStateChangedEventArgs
        Inherits EventArgs
        Private m_State As EndpointState

        Friend Sub New(ByVal State As EndpointState)
            m_State = State
        End Sub

        Public ReadOnly Property State() As EndpointState
            Get
                Return m_State
            End Get
        End Property
    End Class

    Public Class SipRequestReceivedEventArgs
        Inherits EventArgs
        Private m_Request As SipMessageData

        Friend Sub New(ByVal oRequest As SipMessageData)
            m_Request = oRequest
        End Sub

        Public ReadOnly Property RequestData() As SipMessageData
            Get
                Return m_Request
            End Get
        End Property
    End Class

    Public Class MessageReceivedEventArgs
        Inherits SipRequestReceivedEventArgs
        Private m_Connection As RealTimeConnection
        Private m_LocalTag As String
        Friend Responded As Boolean = False

        Friend Sub New(ByVal oRequest As SipMessageData, ByVal oConn As RealTimeConnection, ByVal sLocalTag As String)
            MyBase.New(oRequest)
            m_Connection = oConn
            m_LocalTag = sLocalTag
        End Sub

        ' Writes the final response to the request; extra headers are given as "Name: value" lines.
        Public Sub SendResponse(ByVal iCode As Integer, ByVal oContentType As System.Net.Mime.ContentType, ByVal sBody As String, ByVal extraHeaders As IEnumerable(Of String))
            Dim oResp As SipMessageData = RequestData.CreateResponse(iCode, m_LocalTag)
            If extraHeaders IsNot Nothing Then
                For Each sLine As String In extraHeaders
                    oResp.AddHeader(Trim(Left(sLine, InStr(sLine & ":", ":") - 1)), Trim(Mid(sLine, InStr(sLine & ":", ":") + 1)))
                Next
            End If
            If oContentType IsNot Nothing And Len(sBody) > 0 Then
                oResp.AddHeader("Content-Type", oContentType.ToString)
                oResp.Body = System.Text.Encoding.UTF8.GetBytes(sBody)
            End If
            Responded = True
            m_Connection.Send(oResp)
        End Sub
    End Class

    Public Class SessionReceivedEventArgs
        Inherits SipRequestReceivedEventArgs
        Private m_Session As SignalingSession
        Private m_Media As ContentDescription

        Friend Sub New(ByVal oRequest As SipMessageData, ByVal oSession As SignalingSession)
            MyBase.New(oRequest)
            m_Session = oSession
            m_Media = New ContentDescription(New System.Net.Mime.ContentType(IIf(Len(oRequest.Header("Content-Type")) > 0, oRequest.Header("Content-Type"), "application/octet-stream")), oRequest.GetMessageBodyString)
        End Sub

        Public ReadOnly Property Session() As SignalingSession
            Get
                Return m_Session
            End Get
        End Property

        Public ReadOnly Property MediaDescription() As ContentDescription
            Get
                Return m_Media
            End Get
        End Property
    End Class

    Public Class SipPeerToPeerEndpoint
        Public Event MessageReceived As EventHandler(Of MessageReceivedEventArgs)
        Public Event SessionReceived As EventHandler(Of SessionReceivedEventArgs)
        Public Event StateChanged As EventHandler(Of EndpointStateChangedEventArgs)

        Friend Uri As String
        Private m_Sessions As New Dictionary(Of String, SignalingSession)

        Public Sub New(ByVal sUri As String, ByVal oManager As RealTimeServerConnectionManager, ByVal Transport As SipTransportType)
            Uri = sUri
            oManager.Endpoint = Me
        End Sub

        Friend Sub SetState(ByVal State As EndpointState)
            RaiseEvent StateChanged(Me, New EndpointStateChangedEventArgs(State))
        End Sub

        Friend Sub RemoveSession(ByVal oSession As SignalingSession)
            SyncLock m_Sessions
                m_Sessions.Remove(oSession.CallId)
            End SyncLock
        End Sub

        Friend Sub HandleMessage(ByVal oConn As RealTimeConnection, ByVal oMsg As SipMessageData)
            Dim oSession As SignalingSession = Nothing
            SyncLock m_Sessions
                m_Sessions.TryGetValue(oMsg.Header("Call-ID"), oSession)
            End SyncLock

            If oMsg.IsResponse Then
                If oSession IsNot Nothing Then oSession.HandleResponse(oMsg)
                Exit Sub
            End If

            Select Case oMsg.Method
                Case "INVITE"
                    If oSession IsNot Nothing Then
                        oSession.HandleReInvite(oMsg)
                        Exit Sub
                    End If
                    oConn.Send(oMsg.CreateResponse(100, ""))
                    oSession = New SignalingSession(Me, oConn, oMsg)
                    SyncLock m_Sessions
                        m_Sessions(oSession.CallId) = oSession
                    End SyncLock
                    RaiseEvent SessionReceived(Me, New SessionReceivedEventArgs(oMsg, oSession))

                Case "ACK"
                    If oSession IsNot Nothing Then oSession.HandleAck(oMsg)

                Case "BYE", "CANCEL"
                    If oSession Is Nothing Then
                        oConn.Send(oMsg.CreateResponse(481, ""))
                    Else
                        oSession.HandleBye(oMsg)
                    End If

                Case "INFO", "MESSAGE"
                    If oSession IsNot Nothing Then
                        oSession.HandleMessage(oMsg)
                    Else
                        Dim e As New MessageReceivedEventArgs(oMsg, oConn, NewTag)
                        RaiseEvent MessageReceived(Me, e)
                        If Not e.Responded Then e.SendResponse(200, Nothing, "", Nothing)
                    End If

                Case "OPTIONS"
                    Dim oResp As SipMessageData = oMsg.CreateResponse(200, NewTag)
                    oResp.AddHeader("Allow", "INVITE, ACK, BYE, CANCEL, INFO, MESSAGE, OPTIONS")
                    oConn.Send(oResp)

                Case Else
                    oConn.Send(oMsg.CreateResponse(501, NewTag))
            End Select
        End Sub

        Friend Shared Function NewTag() As String
            Return Guid.NewGuid.ToString("N").Substring(0, 10)
        End Function
    End Class

End Namespace

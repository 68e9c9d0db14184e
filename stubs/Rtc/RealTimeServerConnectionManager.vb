' Stand-in for Microsoft.Rtc.Signaling (UCMA 1.0, Microsoft.Rtc.Collaboration.dll): the server connection
' managers. RealTimeServerConnectionManager listens on a TCP port, accepts connections and passes their SIP
' messages to the endpoint built on it; the TCP manager uses the plain stream, the TLS manager wraps it in TLS
' with the certificate named by issuer and serial number. Each accepted connection is its own connection pool.
Namespace Global.Microsoft.Rtc.Signaling

    Public Class ConnectionPool
    End Class

    Public Class CollectionChangedEventArgs(Of T)
        Inherits EventArgs
    End Class

    Public Class IncomingConnectionAddedEventArgs
        Inherits EventArgs
    End Class

    Public Class IncomingConnectionRemovedEventArgs
        Inherits EventArgs
    End Class

    Public MustInherit Class RealTimeServerConnectionManager
        Public Event ConnectionPoolAdded As EventHandler(Of CollectionChangedEventArgs(Of ConnectionPool))
        Public Event ConnectionPoolRemoved As EventHandler(Of CollectionChangedEventArgs(Of ConnectionPool))
        Public Event IncomingConnectionAdded As EventHandler(Of IncomingConnectionAddedEventArgs)
        Public Event IncomingConnectionRemoved As EventHandler(Of IncomingConnectionRemovedEventArgs)
        Public Event IncomingTlsNegotiationFailed As EventHandler(Of System.IO.ErrorEventArgs)
        Public Event ListeningAborted As EventHandler(Of System.IO.ErrorEventArgs)
        Public Event ListeningAddressesChanged As EventHandler(Of EventArgs)

        Friend Endpoint As SipPeerToPeerEndpoint
        Private m_Listener As System.Net.Sockets.TcpListener
        Private m_Connections As New List(Of RealTimeConnection)

        Public Sub StartListening(ByVal ipEndPoint As System.Net.IPEndPoint)
            If Endpoint IsNot Nothing Then Endpoint.SetState(EndpointState.Starting)
            Try
                m_Listener = New System.Net.Sockets.TcpListener(ipEndPoint)
                m_Listener.Start()
            Catch
                m_Listener = Nothing
                If Endpoint IsNot Nothing Then Endpoint.SetState(EndpointState.Failed)
                Throw
            End Try
            RaiseEvent ListeningAddressesChanged(Me, EventArgs.Empty)
            Dim thrAccept As New System.Threading.Thread(AddressOf AcceptLoop)
            thrAccept.IsBackground = True
            thrAccept.Start(m_Listener)
            If Endpoint IsNot Nothing Then Endpoint.SetState(EndpointState.Running)
        End Sub

        Public Sub StopListening()
            Dim oListener As System.Net.Sockets.TcpListener = m_Listener
            m_Listener = Nothing
            If oListener Is Nothing Then Exit Sub
            oListener.Stop()
            For Each oConn As RealTimeConnection In m_Connections.ToArray
                oConn.Close()
            Next
            RaiseEvent ListeningAddressesChanged(Me, EventArgs.Empty)
            If Endpoint IsNot Nothing Then Endpoint.SetState(EndpointState.Stopped)
        End Sub

        ' The stream a new connection is read from and written to.
        Friend MustOverride Function OpenStream(ByVal oClient As System.Net.Sockets.TcpClient) As System.IO.Stream

        Private Sub AcceptLoop(ByVal state As Object)
            Dim oListener As System.Net.Sockets.TcpListener = state
            Dim oClient As System.Net.Sockets.TcpClient
            Dim oStream As System.IO.Stream
            Do
                Try
                    oClient = oListener.AcceptTcpClient()
                Catch ex As Exception
                    ' Stopping the listener ends the loop quietly; any other failure aborts listening.
                    If m_Listener Is oListener Then
                        m_Listener = Nothing
                        RaiseEvent ListeningAborted(Me, New System.IO.ErrorEventArgs(ex))
                        If Endpoint IsNot Nothing Then Endpoint.SetState(EndpointState.Failed)
                    End If
                    Exit Sub
                End Try
                Try
                    oStream = OpenStream(oClient)
                Catch ex As Exception
                    RaiseEvent IncomingTlsNegotiationFailed(Me, New System.IO.ErrorEventArgs(ex))
                    oClient.Close()
                    Continue Do
                End Try
                Dim oConn As New RealTimeConnection(oClient, oStream, Me)
                SyncLock m_Connections
                    m_Connections.Add(oConn)
                End SyncLock
                RaiseEvent ConnectionPoolAdded(Me, New CollectionChangedEventArgs(Of ConnectionPool))
                RaiseEvent IncomingConnectionAdded(Me, New IncomingConnectionAddedEventArgs)
                oConn.Start()
            Loop
        End Sub

        Friend Sub Dispatch(ByVal oConn As RealTimeConnection, ByVal oMsg As SipMessageData)
            If Endpoint IsNot Nothing Then Endpoint.HandleMessage(oConn, oMsg)
        End Sub

        Friend Sub ConnectionClosed(ByVal oConn As RealTimeConnection)
            SyncLock m_Connections
                If Not m_Connections.Remove(oConn) Then Exit Sub
            End SyncLock
            RaiseEvent IncomingConnectionRemoved(Me, New IncomingConnectionRemovedEventArgs)
            RaiseEvent ConnectionPoolRemoved(Me, New CollectionChangedEventArgs(Of ConnectionPool))
        End Sub
    End Class

    Public Class RealTimeServerTcpConnectionManager
        Inherits RealTimeServerConnectionManager

        Public Sub New()
        End Sub

        Friend Overrides Function OpenStream(ByVal oClient As System.Net.Sockets.TcpClient) As System.IO.Stream
            Return oClient.GetStream
        End Function
    End Class

    Public Class RealTimeServerTlsConnectionManager
        Inherits RealTimeServerConnectionManager

        Private m_Certificate As System.Security.Cryptography.X509Certificates.X509Certificate2

        ' Takes the certificate with this issuer and serial number (as X509Certificate.GetSerialNumber gives it)
        ' from the local machine's personal store.
        Public Sub New(ByVal sIssuer As String, ByVal bSerial As Byte())
            Dim store As New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
            store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
            For Each cert As System.Security.Cryptography.X509Certificates.X509Certificate2 In store.Certificates
                If cert.Issuer = sIssuer AndAlso System.Linq.Enumerable.SequenceEqual(cert.GetSerialNumber, bSerial) Then m_Certificate = cert
            Next
            store.Close()
            If m_Certificate Is Nothing Then Throw New ArgumentException("No certificate from " & sIssuer & " with this serial number")
        End Sub

        Friend Overrides Function OpenStream(ByVal oClient As System.Net.Sockets.TcpClient) As System.IO.Stream
            Dim oSsl As New System.Net.Security.SslStream(oClient.GetStream, False)
            oSsl.AuthenticateAsServer(m_Certificate)
            Return oSsl
        End Function
    End Class

End Namespace

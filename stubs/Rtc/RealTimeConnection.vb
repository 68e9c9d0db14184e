' Stand-in for Microsoft.Rtc.Signaling (UCMA 1.0, Microsoft.Rtc.Collaboration.dll): RealTimeConnection, one
' accepted TCP (or TLS) connection. It reads SIP messages from the wire (head up to the blank line, then
' Content-Length bytes of body), hands each to its endpoint, and writes messages back.
Namespace Global.Microsoft.Rtc.Signaling

    Public Class RealTimeConnection
        Private m_Client As System.Net.Sockets.TcpClient
        Private m_Stream As System.IO.Stream
        Private m_Manager As RealTimeServerConnectionManager
        Private m_Closed As Boolean = False
        Private m_WriteLock As New Object

        Friend Sub New(ByVal oClient As System.Net.Sockets.TcpClient, ByVal oStream As System.IO.Stream, ByVal oManager As RealTimeServerConnectionManager)
            m_Client = oClient
            m_Stream = oStream
            m_Manager = oManager
        End Sub

        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return Not m_Closed AndAlso m_Client.Connected
            End Get
        End Property

        ' "host:port" of this side, for Via and Contact headers.
        Friend ReadOnly Property LocalAddress() As String
            Get
                Return m_Client.Client.LocalEndPoint.ToString
            End Get
        End Property

        Friend Sub Start()
            Dim thrRead As New System.Threading.Thread(AddressOf ReadLoop)
            thrRead.IsBackground = True
            thrRead.Start()
        End Sub

        Friend Sub Send(ByVal oMsg As SipMessageData)
            If m_Closed Then Throw New InvalidOperationException("The connection is closed")
            Dim bData As Byte() = oMsg.ToBytes
            SyncLock m_WriteLock
                m_Stream.Write(bData, 0, bData.Length)
                m_Stream.Flush()
            End SyncLock
        End Sub

        Friend Sub Close()
            If m_Closed Then Exit Sub
            m_Closed = True
            Try
                m_Client.Close()
            Catch
            End Try
            m_Manager.ConnectionClosed(Me)
        End Sub

        Private Sub ReadLoop()
            Dim bBuffer As New List(Of Byte)
            Dim bRead(8191) As Byte
            Dim iRead As Integer
            Try
                Do
                    iRead = m_Stream.Read(bRead, 0, bRead.Length)
                    If iRead <= 0 Then Exit Do
                    For i As Integer = 0 To iRead - 1
                        bBuffer.Add(bRead(i))
                    Next
                    While TakeMessage(bBuffer)
                    End While
                Loop
            Catch ex As Exception
                If Not m_Closed Then System.Diagnostics.Trace.WriteLine(ex.Message & "  @  RealTimeConnection.ReadLoop")
            End Try
            Close()
        End Sub

        ' Takes one complete message off the front of the buffer and dispatches it; False when more bytes are needed.
        Private Function TakeMessage(ByVal bBuffer As List(Of Byte)) As Boolean
            ' CRLF keep-alives between messages are dropped.
            While bBuffer.Count > 0 AndAlso (bBuffer(0) = 13 Or bBuffer(0) = 10)
                bBuffer.RemoveAt(0)
            End While
            Dim iEnd As Integer = -1
            For i As Integer = 0 To bBuffer.Count - 4
                If bBuffer(i) = 13 And bBuffer(i + 1) = 10 And bBuffer(i + 2) = 13 And bBuffer(i + 3) = 10 Then iEnd = i : Exit For
            Next
            If iEnd < 0 Then Return False
            Dim oMsg As SipMessageData = SipMessageData.Parse(System.Text.Encoding.UTF8.GetString(bBuffer.GetRange(0, iEnd).ToArray))
            Dim iLength As Integer = Val(oMsg.Header("Content-Length"))
            If bBuffer.Count < iEnd + 4 + iLength Then Return False
            oMsg.Body = bBuffer.GetRange(iEnd + 4, iLength).ToArray
            bBuffer.RemoveRange(0, iEnd + 4 + iLength)
            m_Manager.Dispatch(Me, oMsg)
            Return True
        End Function
    End Class

End Namespace

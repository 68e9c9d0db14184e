Imports System.Net.Sockets
Imports System.Text
Imports System.IO

Imports System.IO.Compression
Imports System.Xml

''' <summary>
''' Wraps one socket and turns what it receives into calls of the overridable hooks at the end of
''' the class. Which hook fires depends on m_Type and, in Packet mode, on Encrypted; Encrypted also
''' decides how Send frames outgoing strings.
''' </summary>
Public Class TcpSession
    ''' <summary>
    ''' Binary, Text and Packet each select a branch in DoReceive. Binary also makes the string Send
    ''' go out one byte per character.
    ''' </summary>
    Enum ClientSessionType
        Packet
        Text
        Binary
        EncryptedPacket
    End Enum
    Friend m_Socket As Socket
    Friend m_ConnReqId As String = ""
    Friend m_Tag As String = ""
    Friend m_Type As ClientSessionType = ClientSessionType.Packet
    ''' <summary>
    ''' Receive buffer shared by every BeginReceive. It has 8193 elements, but only the first 8192
    ''' are ever filled, and the next receive overwrites them.
    ''' </summary>
    Friend m_ByteBlock(8192) As Byte
    ''' <summary>
    ''' Accumulates framed bytes in encrypted Packet mode. Element 0 is a placeholder the frame scan
    ''' never reads, so a length of 1 means empty.
    ''' </summary>
    Friend m_EnBuffer(0) As Byte
    ''' <summary>
    ''' Text left over in plain Packet mode: an incomplete packet starting at "&lt;packet", or all
    ''' the text when no opening tag was seen.
    ''' </summary>
    Friend m_Buffer As String
    Friend m_Sequence As Integer
    Public BytesReceived As Integer
    Public Encrypted As Boolean = False
    ''' <summary>
    ''' Completion callback for BeginReceive. It handles one chunk, then issues the next
    ''' BeginReceive with itself as callback, so receiving continues until the peer closes or the
    ''' socket is dropped.
    ''' </summary>
    Friend Sub DoReceive(ByVal ar As IAsyncResult)
        On Error GoTo PROC_ERR
        Dim xDoc As New XmlDocument
        ' With no resolver, LoadXml does not fetch external DTDs or entities named in incoming
        ' packets.
        xDoc.XmlResolver = Nothing
        Dim bytes As Integer
        Dim BytesInEncryptedBuffer As Long
        Dim iStartIndex, iEndIndex As Integer
        If m_Socket Is Nothing Then Exit Sub
        If m_Socket.Connected Then
            On Error Resume Next
            ' A failing EndReceive leaves bytes at 0, so the session is closed below just as for
            ' an orderly shutdown by the peer.
            bytes = m_Socket.EndReceive(ar)
            On Error GoTo PROC_ERR
        Else
        End If
        If bytes = 0 Then
            OnClose()
            m_Socket.Close()
            m_Socket = Nothing
            Exit Sub
        End If

        BytesReceived += bytes
        If BytesReceived > 99999999 Then BytesReceived = 0
        If m_Type = ClientSessionType.Binary Then
            ' Only the first bytes elements are new. The buffer stays valid only until the next
            ' receive is started after this hook returns.
            OnReceive(m_ByteBlock, bytes)
        ElseIf m_Type = ClientSessionType.Text Then
            Dim sText As String
            sText = Encoding.UTF8.GetString(m_ByteBlock, 0, bytes)
            OnReceive(sText)
        ElseIf m_Type = ClientSessionType.Packet Then
            Dim sXML As String
            If Encrypted Then
                BytesInEncryptedBuffer = m_EnBuffer.Length
                ' Grows the buffer by the chunk size and appends after the existing bytes. For
                ' example, from length 1, a 10-byte chunk gives length 11 and fills indexes 1 to
                ' 10.
                ReDim Preserve m_EnBuffer(CInt(BytesInEncryptedBuffer + bytes - 1L))
                Array.Copy(m_ByteBlock, 0, m_EnBuffer, BytesInEncryptedBuffer, bytes)
                ' Looks for four 2 bytes (start) and four 3 bytes (end). A frame is handled as
                ' soon as both indexes are set, and a later start marker overrides the one
                ' recorded.
                For X = 1 To m_EnBuffer.Length - 4
                    If ((m_EnBuffer(X) = 2) AndAlso (m_EnBuffer(X + 1) = 2) AndAlso (m_EnBuffer(X + 2) = 2) AndAlso (m_EnBuffer(X + 3) = 2)) Then iStartIndex = X
                    If ((m_EnBuffer(X) = 3) AndAlso (m_EnBuffer(X + 1) = 3) AndAlso (m_EnBuffer(X + 2) = 3) AndAlso (m_EnBuffer(X + 3) = 3)) Then iEndIndex = X
                    If ((iStartIndex >= 1) AndAlso (iEndIndex >= 1)) Then
                        ' For 20 compressed bytes with the start marker at 30, the end marker is
                        ' at 55. DecryptData then gets length 25 and reads bytes 34 to 53,
                        ' skipping the markers and the zero byte before the end marker.
                        Dim Packet As dbPacket = UCDatabase.StringToPacket(DecryptData(m_EnBuffer, iStartIndex, iEndIndex - iStartIndex))
                        OnReceive(Packet)
                        ' If the end marker reaches the last byte, the buffer is emptied and the
                        ' scan stops. Otherwise scanning goes on past the end marker for the next
                        ' frame.
                        If (iEndIndex + 4) >= m_EnBuffer.Length Then
                            ReDim m_EnBuffer(0)
                            GoTo ReceiveNext
                        Else
                            iStartIndex = iEndIndex + 4
                            iEndIndex = 0
                        End If
                    End If
                Next
                If iStartIndex <> 0 Then
                    If iStartIndex = -1 Then
                        ReDim m_EnBuffer(0)
                    ElseIf iStartIndex > 1 Then
                        ' Keeps an unfinished frame by moving it to index 1 and shrinking. For
                        ' example, length 50 with iStartIndex 30 moves 20 bytes and leaves length
                        ' 21. With no marker found, iStartIndex is 0 and everything is kept.
                        Array.Copy(m_EnBuffer, iStartIndex, m_EnBuffer, 1, m_EnBuffer.Length - iStartIndex)
                        ReDim Preserve m_EnBuffer(m_EnBuffer.Length - iStartIndex)
                    End If
                End If
            Else
                Dim Packet As dbPacket
                sXML = Encoding.UTF8.GetString(m_ByteBlock, 0, bytes)
                Dim sLine As String = m_Buffer & sXML
                Do While Len(sLine) > 0
                    ' Text before the opening tag is dropped. The case-insensitive search also
                    ' matches "<PACKET" or "<packets".
                    Dim iStart As Long = sLine.IndexOf("<packet", StringComparison.CurrentCultureIgnoreCase)
                    If iStart = -1 Then Exit Do
                    sLine = sLine.Substring(iStart)
                    Dim iEnd As Long = sLine.IndexOf("</packet>", StringComparison.CurrentCultureIgnoreCase)
                    If iEnd = -1 Then Exit Do
                    ' Mid is 1-based, so Mid(sLine, iEnd + 10) starts right after the closing tag.
                    ' For example, "<packet>x</packet>rest" gives iEnd 9, an 18-character packet
                    ' and "rest" left over.
                    sXML = sLine.Substring(0, iEnd + 9)
                    xDoc.PreserveWhitespace = False
                    ' A parse error goes to PROC_ERR, which reports it and resumes at the next
                    ' statement, so the loop goes on after this packet.
                    xDoc.LoadXml(sXML)
                    sLine = Mid(sLine, iEnd + 10)
                    ' The remaining text is kept for the next receive, and this chunk's later
                    ' packets wait until then.
                    If xDoc.DocumentElement Is Nothing Then
                        m_Buffer = sLine
                        OnMalformed(sXML)
                        GoTo ReceiveNext
                    End If
                    Packet = New dbPacket(xDoc.DocumentElement)
                    OnReceive(Packet)
                Loop
                m_Buffer = sLine
            End If
        Else
        End If
        On Error Resume Next
' Jumps to this label land after the On Error Resume Next above, so on those paths a failing
' BeginReceive goes to PROC_ERR.
ReceiveNext:
        m_Socket.BeginReceive(m_ByteBlock, 0, 8192, SocketFlags.None, AddressOf DoReceive, m_Socket)
        On Error GoTo PROC_ERR

        If m_Socket.Connected Then
        Else
            OnClose()
            ' Close(2) gives pending data up to two seconds to be sent.
            m_Socket.Close(2)
            m_Socket = Nothing
        End If
PROC_EXIT:
        Exit Sub
PROC_ERR:
        ' Every handler in this file reports through Common.DealError, and Resume Next continues
        ' at the statement after the one that failed.
        Common.DealError(Information.Err().Description & "  @  TcpSession.DoReceive")
        Resume Next
    End Sub
    Public ReadOnly Property Connected()
        Get
            If m_Socket Is Nothing Then Return False
            Return m_Socket.Connected
        End Get
    End Property
    Public Sub Send(ByVal sData As String)
        On Error GoTo PROC_ERR
        If Encrypted Then
            Send(EncryptData(sData))
        Else
            Send(sData, False)
        End If
PROC_EXIT:
        Exit Sub
PROC_ERR:
        Common.DealError(Information.Err().Description & "  @  TcpSession.Send")
        Resume Next
    End Sub
    Public Sub Send(ByVal sData As String, ByVal bForceBinary As Boolean)
        On Error GoTo PROC_ERR
        If m_Socket Is Nothing Then Exit Sub
        If m_Type = ClientSessionType.Binary Or bForceBinary Then
            ' One byte per character via Asc, not UTF-8; an empty string sends an empty array.
            ' This path does not check Connected first.
            Dim Bytes(Len(sData) - 1) As Byte
            Dim i As Integer
            For i = 1 To Len(sData)
                Bytes(i - 1) = Asc(Mid(sData, i, 1))
            Next
            m_Socket.Send(Bytes)
            Exit Sub
        End If
        On Error Resume Next
        If m_Socket.Connected Then m_Socket.Send(Encoding.UTF8.GetBytes(sData))
PROC_EXIT:
        Exit Sub
PROC_ERR:
        Common.DealError(Information.Err().Description & "  @  TcpSession.Send")
        Resume Next
    End Sub
    Public Sub Send(ByVal Bytes() As Byte)
        On Error GoTo PROC_ERR
        If m_Socket Is Nothing Then Exit Sub
        If m_Socket.Connected Then
            m_Socket.Send(Bytes)
        Else
        End If
PROC_EXIT:
        Exit Sub
PROC_ERR:
        Common.DealError(Information.Err().Description & "  @  TcpSession.Send2")
        Resume Next
    End Sub
    ''' <summary>
    ''' Gunzips one frame found by DoReceive. iStartIndex is the start marker and iLength the
    ''' distance to the end marker, so the payload begins 4 bytes in and is iLength - 5 long. It is
    ''' decoded as UTF-16, matching EncryptData.
    ''' </summary>
    Public Function DecryptData(ByVal bSource() As Byte, ByVal iStartIndex As Integer, ByVal iLength As Integer) As String
        On Error GoTo PROC_ERR

        Dim octets() As Byte
        Dim u As New System.Text.UnicodeEncoding
        Dim len As Integer
        Dim compressedStream As New IO.MemoryStream(bSource, iStartIndex + 4, iLength - 5)
        Dim decompressedPacket As String
        Dim zipStream As New IO.Compression.GZipStream(compressedStream, IO.Compression.CompressionMode.Decompress, False)
        Dim decompressedStream As New IO.MemoryStream
        zipStream.CopyTo(decompressedStream)
        octets = decompressedStream.ToArray()
        zipStream.Close()
        compressedStream.Close()
        decompressedPacket = u.GetString(octets)
        zipStream.Dispose()
        compressedStream.Dispose()
        Return decompressedPacket
PROC_EXIT:
        Exit Function
PROC_ERR:
        Common.DealError(Information.Err().Description & "  @  TcpSession.DecryptPacket")
        Resume Next
    End Function
    ''' <summary>
    ''' Builds one frame: the UTF-16 bytes of the string, gzipped, after four 2 bytes, followed by
    ''' one zero byte and four 3 bytes. For example, 20 compressed bytes give a 29-byte frame.
    ''' </summary>
    Public Function EncryptData(ByVal sSource As String) As Byte()
        On Error GoTo PROC_ERR

        Dim u As New System.Text.UnicodeEncoding
        Dim compressedStream As New IO.MemoryStream
        Dim bytePacket() As Byte
        ' leaveOpen True keeps compressedStream readable after zipStream.Dispose, which writes the
        ' gzip trailer.
        Dim zipStream As New IO.Compression.GZipStream(compressedStream, IO.Compression.CompressionMode.Compress, True)

        bytePacket = u.GetBytes(sSource)
        zipStream.Write(bytePacket, 0, bytePacket.Length)
        zipStream.Dispose()
        compressedStream.Position = 0
        ' ReDim takes an upper bound, so Length + 8 gives Length + 9 elements.
        ReDim bytePacket(compressedStream.Length + 8)
        compressedStream.Read(bytePacket, 4, compressedStream.Length)
        bytePacket(0) = 2
        bytePacket(1) = 2
        bytePacket(2) = 2
        bytePacket(3) = 2
        bytePacket(bytePacket.Length - 1) = 3
        bytePacket(bytePacket.Length - 2) = 3
        bytePacket(bytePacket.Length - 3) = 3
        bytePacket(bytePacket.Length - 4) = 3

        compressedStream.Dispose()
        Return bytePacket

PROC_EXIT:
        Exit Function
PROC_ERR:
        Common.DealError(Information.Err().Description & "  @  TcpSession.EncryptPacket")
        Resume Next
    End Function
    ''' <summary>
    ''' Empty hooks for subclasses. DoReceive calls OnClose before closing the socket, OnMalformed
    ''' when a packet's XML has no root element, and the OnReceive overload matching m_Type.
    ''' </summary>
    Friend Overridable Sub OnClose()
    End Sub
    Friend Overridable Sub OnMalformed(ByVal sData As String)
    End Sub
    Friend Overridable Sub OnReceive(ByVal Bytes() As Byte, ByVal iLength As Integer)
    End Sub
    Friend Overridable Sub OnReceive(ByVal Packet As dbPacket)
    End Sub
    Friend Overridable Sub OnReceive(ByVal sText As String)
    End Sub
End Class

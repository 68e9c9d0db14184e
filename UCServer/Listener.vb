Imports System.Net
Imports System.Net.Sockets

Public Class Listener
  ''' <summary>
  ''' Copied onto every accepted session before its first receive begins.
  ''' </summary>
  Public Encrypted As Boolean

  Private m_tcpListen As TcpListener
  Private m_aTcpListen As TcpListener
  ''' <summary>
  ''' Both the session type and the tag are copied onto each accepted session. A non-empty tag makes
  ''' the accept path queue a TextInit command.
  ''' </summary>
  Private m_Type As TcpSession.ClientSessionType
  Private m_Tag As String = ""

#Region " Public Procedures "
  ''' <summary>
  ''' Starts listening on every interface and arms the first asynchronous accept. Any error goes to
  ''' DealError, and Resume Next carries execution on at the next statement.
  ''' </summary>
  Public Sub Initialize(ByVal iPort As Integer, Optional ByVal SessionType As TcpSession.ClientSessionType = TcpSession.ClientSessionType.Packet, Optional ByVal sTag As String = "")
    On Error GoTo ErrorHandler

    m_Type = SessionType
    m_Tag = sTag

    'Instantiate a TcpListener object to listen connection on m_iPort at any network interface
    m_aTcpListen = New TcpListener(IPAddress.Any, iPort)

    'Start listening at the specified port
    m_aTcpListen.Start()

    'Accept the pending client connection and then return immediately.
    'Use a waiting thread if you prefer waiting until connection is made before 
    'the BeginAcceptSocket call returns
    m_aTcpListen.BeginAcceptSocket(New AsyncCallback(AddressOf DoAcceptSocketCallback), m_aTcpListen)

    Exit Sub

ErrorHandler:
    DealError(Err.Description & "  @  Listener.Initialize")
    Resume Next
  End Sub
#End Region

#Region " Private Procedures "
  ''' <summary>
  ''' Runs once per accepted socket and re-arms BeginAcceptSocket at the end, so connections are
  ''' taken one at a time. The session is built with bReceive False, so no data arrives before its
  ''' host is recorded and TextInit is queued.
  ''' </summary>
  Public Sub DoAcceptSocketCallback(ByVal ar As IAsyncResult)
    ' Get the listener that handles the client request.
    On Error GoTo ErrorHandler

    Dim sHost As String = ""

    Dim listener As TcpListener = ar.AsyncState

    ' If EndAcceptSocket throws, ss stays Nothing and the next line's failure is skipped too. The
    ' If check then bypasses setup and the listener still re-arms.
    On Error Resume Next
    Dim ss As ServerTcpSession = New ServerTcpSession(listener.EndAcceptSocket(ar), False)

    ss.Encrypted = Me.Encrypted

    On Error GoTo ErrorHandler
    If ss IsNot Nothing AndAlso ss.m_Socket IsNot Nothing Then 'The other party is valid.
      ss.m_Type = m_Type
      ss.m_Tag = m_Tag

      sHost = ss.m_Socket.RemoteEndPoint.ToString

      If Len(m_Tag) > 0 Then
        gDefSession.ProcessSet(New QueueMessage("<Packet><Id>" & ss.m_Session.Id & "</Id><NoSendToHost/><Values><Host>" & Left(sHost, InStr(sHost & ":", ":") - 1) & "</Host><Application>" & m_Tag & "</Application></Values></Packet>"))

        Dim xPacket As dbPacket
        xPacket = New dbPacket("Packet", "Command=TextInit")
        xPacket("Tag") = m_Tag
        xPacket("SessionId") = ss.m_Session.Id
        '提交初始化命令
        Queue.EnqueuePacket(xPacket, ss, ss.m_qiCommand)
      Else
        gDefSession.ProcessSet(New QueueMessage("<Packet><Id>" & ss.m_Session.Id & "</Id><NoSendToHost/><Values><Host>" & Left(sHost, InStr(sHost & ":", ":") - 1) & "</Host></Values></Packet>"))
      End If
      ' Receives only now: the lines a text link sends with its connect queue behind TextInit and its licence check
      ss.m_Socket.BeginReceive(ss.m_ByteBlock, 0, 8192, SocketFlags.None, New AsyncCallback(AddressOf ss.DoReceive), ss.m_Socket)
    End If

    ' Accept the next connection request.
    listener.BeginAcceptSocket(New AsyncCallback(AddressOf DoAcceptSocketCallback), listener)

    Exit Sub

ErrorHandler:
    DealError(Err.Description & "  @  Listener.DoAcceptSocketCallback")
    Resume Next
  End Sub
#End Region
End Class

Friend Class ServerTcpSession
  Inherits TcpSession

#Region " Declaration Section "
  Friend m_Session As dbEntity
  ''' <summary>
  ''' Per-session command queue whose wait event starts unsignalled. Every received packet is
  ''' enqueued here, and OnClose closes it.
  ''' </summary>
  Friend m_qiCommand As QueueInfo = New QueueInfo("Session", New System.Collections.Generic.Queue(Of QueueMessage), New Threading.ManualResetEvent(False))
  Public Valid As Boolean = False
#End Region

#Region " Private Procedures "
  ''' <summary>
  ''' Registers a new entity in gDefSession, links it back to this session, stamps Start and reports
  ''' ADD SESSION to Monitor. Receiving starts here only when bReceive is True.
  ''' </summary>
  Public Sub New(ByVal ConnSocket As Socket, Optional ByVal bReceive As Boolean = True)
    On Error GoTo ErrorHandler

    m_Socket = ConnSocket

    'Create a new session in gDefSession
    m_Session = gDefSession.AddNew()
    m_Session.HostSession = Me

    m_Session("Start") = Now()

    Monitor.CheckMatch("ADD", "SESSION", m_Session, "ID,", Nothing)

    Valid = True
    '开始接收命令
    If bReceive Then
      On Error Resume Next
      m_Socket.BeginReceive(m_ByteBlock, 0, 8192, SocketFlags.None, New AsyncCallback(AddressOf DoReceive), m_Socket)

      On Error GoTo ErrorHandler
      ' A socket already disconnected after BeginReceive is torn down at once: OnClose runs, then
      ' Close waits up to 2 seconds and the reference is cleared.
      If m_Socket.Connected = False Then
        OnClose()
        m_Socket.Close(2)
        m_Socket = Nothing
      End If
    End If

    Exit Sub

ErrorHandler:
    DealError(Err.Description & "  @  ServerTcpSession.New")
    Resume Next
  End Sub
#End Region

#Region " Friend Procedures "
  ''' <summary>
  ''' Marks the session invalid and closes its queue, then detaches it from Monitor and each global
  ''' collection. Its own gDefSession resources are released and the entry removed last.
  ''' </summary>
  Friend Overrides Sub OnClose()
    On Error GoTo ErrorHandler
    Valid = False

    Queue.QuickCommand("CloseQueue", "", m_qiCommand)

    Monitor.RemoveInvalidSessions()
    gDefConnection.RemoveHostSession(Me)

    gDefDevice.RemoveHostSession(Me)
    gDefEquipment.RemoveHostSession(Me)
    gDefMedia.RemoveHostSession(Me)
    gDefService.RemoveHostSession(Me)
    gDefUser.RemoveHostSession(Me)
    gDefSystemPage.RemoveHostSession(Me)

    gDefSession.ReleaseResource(Me.m_Session.Id, "*")
    gDefSession.RemoveHostSession(Me)

    Exit Sub

ErrorHandler:
    DealError(Err.Description & "  @  ServerTcpSession.OnClose")
    Resume Next
  End Sub

  ''' <summary>
  ''' Binary packets go straight onto this session's command queue, in arrival order.
  ''' </summary>
  Friend Overrides Sub OnReceive(ByVal Packet As dbPacket)
    On Error GoTo ErrorHandler
    Queue.EnqueuePacket(Packet, Me, m_qiCommand)
    Exit Sub

ErrorHandler:
    DealError(Err.Description & "  @  ServerTcpSession.OnReceive")
    Resume Next
  End Sub

  Friend Overrides Sub OnReceive(ByVal sText As String)
    On Error GoTo ErrorHandler

    ' A Static local in an instance method is kept per instance and holds any unfinished line
    ' between calls.
    Static sMeta$ = "" '用于累加命令

    sMeta = sMeta & sText

    ' For "A" & vbCrLf & "B", this emits "A" and keeps "B" until a later CRLF arrives. Empty lines
    ' between consecutive CRLFs are dropped.
    Do While InStr(sMeta, vbCrLf) > 0
      sText = Left$(sMeta, InStr(sMeta, vbCrLf) - 1)
      sMeta = Mid$(sMeta, InStr(sMeta, vbCrLf) + 2)

      If Len(sText) > 0 Then
        Dim xPacket As dbPacket = New dbPacket("Packet", "Command=TextCommand")
        xPacket("Text") = sText
        xPacket("Tag") = m_Tag

        Queue.EnqueuePacket(xPacket, Me, m_qiCommand)
      End If
    Loop

    Exit Sub

ErrorHandler:
    DealError(Err.Description & "  @  ServerTcpSession.OnReceive2")
    Resume Next
  End Sub

  ''' <summary>
  ''' Splits a buffer into frames. Each frame has a 4-byte header whose first two bytes give the
  ''' payload length, low byte first; bytes 2 and 3 are not read. Header 05 00 plus 5 payload bytes
  ''' consumes 9 bytes.
  ''' </summary>
  Friend Overrides Sub OnReceive(ByVal Bytes() As Byte, ByVal iLength As Integer)
    On Error GoTo ErrorHandler

    Dim iStart As Integer = 0
    Dim iLen As Long
    Dim iSeg As Integer

    If iLength < 4 Then
      Exit Sub '此包已在Socket接收时处理
    End If

    While iLength > 0
      If iLength < 4 OrElse iStart + 4 > Bytes.Length Then
        Exit While
      End If

      Dim sbTemp As Text.StringBuilder = New Text.StringBuilder

      iLen = Bytes(iStart) + Bytes(iStart + 1) * 256

      ' A frame whose declared length runs past the received or buffer length ends the loop, and
      ' its bytes are not kept here.
      If iLen > iLength - 4 OrElse iStart + 4 + iLen > Bytes.Length Then
        Exit While
      End If

      iStart = iStart + 4

      For iSeg = iStart To CInt(iStart + iLen - 1)
        ' Each byte becomes one character through Chr.
        sbTemp.Append(Chr(Bytes(iSeg)))
      Next

      iLength = CInt(iLength - (iLen + 4))
      iStart = CInt(iStart + iLen)

      '-------------------处理打印机控制命令--------------------
      sbTemp.Replace(vbNullChar, "\0")
      ' Null characters were turned into the literal text \0 above, and carriage returns are
      ' stripped before queuing.
      Dim xPacket As dbPacket = New dbPacket("Packet", "Command=TextCommand")
      xPacket("Text") = Replace(sbTemp.ToString, vbCr, "")
      xPacket("Tag") = m_Tag

      Queue.EnqueuePacket(xPacket, Me, m_qiCommand)
    End While

    Exit Sub

ErrorHandler:
    DealError(Err.Description & "  @  ServerTcpSession.OnReceive3")
    Resume Next
  End Sub
#End Region
End Class

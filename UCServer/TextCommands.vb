''' <summary>
''' Handles the line-based TCP protocols of the server, chosen by the message's Tag: a telnet
''' console, an OAI-style emulation, a tab-separated API and an SMDR feed. ProcessTextCommand takes
''' each line, or a TEXTINIT on connect that goes to ProcessTextCommandInit. It removes backspaces
''' and passes the text to the telnet dispatcher, ProcessOAI or ProcessAPI, which split fields with
''' itParam or apiParam and queue call-control commands on the session's command queue. Connect-time
''' setup enqueues Monitor packets whose MonitorId prefixes ($#OAICONNS-, $#APICONNS-, $#SMDRCONNS-)
''' are what SendOAIEvent, SendAPIEvent and SendSMDREvent check before turning monitor events into
''' protocol lines. All output goes through SendOAI or SendAPI, which both advance the session's
''' m_Sequence counter, and most routines log errors through DealError and resume at the next
''' statement.
''' </summary>
Module TextCommands
    ''' <summary>
    ''' Field separator of the API protocol: apiParam splits incoming lines on it, and SendAPI puts
    ''' it in place of every {[9]} marker in outgoing text.
    ''' </summary>
    Public gApiSeparator As String = vbTab
    ''' <summary>
    ''' Text that SendAPI puts in place of each {[-]} marker, which stands for a missing value in
    ''' API and SMDR lines.
    ''' </summary>
    Public gApiBlank As String = ""
    ''' <summary>
    ''' When this converts to True, SendAPIEvent first reads an event template from the
    ''' local-machine registry and builds its own line only if that value is empty.
    ''' </summary>
    Public gApiCustom As String = ""

    ''' <summary>
    ''' Entry point for every received line. It returns a Response, the result of an entity
    ''' definition's ProcessMessage for telnet commands, or Nothing, which is also what a branch
    ''' without a Return yields.
    ''' </summary>
    Public Function ProcessTextCommand(ByVal Msg As QueueMessage)
        Dim sVerb As String
        Dim sEntity As String
        Dim iCount As Integer
        Dim sText As String
        Dim oDef As defBase
        Dim qm As QueueMessage
        '
        On Error GoTo ErrorHandler
        '
        ' Init
        '
        If Msg.Item("Command", "", True) = "TEXTINIT" Then
            ' TEXTINIT is the connect notification, so no Text is read or parsed for it.
            ProcessTextCommandInit(Msg)
            Return New Response("SUCCESS")
        End If
        '
        sText = Msg.Item("Text", Nothing)
        '
        ' Remove backspaces
        '
        Do While InStr(sText, Chr(8)) <> 0
            ' Each backspace removes itself and the character before it, e.g. "abX" & Chr(8) & "c"
            ' finds the backspace at 4, keeps Left 2 = "ab" plus Mid from 5 = "c", giving "abc"; a
            ' leading backspace is dropped on its own because the length is clamped at 0.
            sText = Left(sText, Math.Max(0, InStr(sText, Chr(8)) - 2)) & Mid(sText, InStr(sText, Chr(8)) + 1)
        Loop
        '
        ' Process according to protocol (a link closed by EXIT or a licence refusal runs nothing more)
        '
        If Not Msg.m_TcpSession.Connected Then Exit Function
        ' Tag names the protocol of the port the line arrived on; SMDR and unknown tags take no
        ' input.
        Select Case Msg.Item("Tag", "", True)
            Case "TELNET"
                qm = New QueueMessage
                ' The first space-delimited token is the verb; appending a space makes a line
                ' without spaces yield the whole line as the token.
                sVerb = Left(sText, InStr(sText & " ", " ") - 1)
                '
                If InStr(sVerb, "=") > 0 Then
                    ' A first token containing "=" is already a ValueName=Value pair, so the whole
                    ' line stays as values and the verb is empty.
                    sVerb = ""
                Else
                    sText = Mid(sText, InStr(sText & " ", " ") + 1)
                End If
                ' The values go into the packet of a new message, not the received one; the new
                ' message is what the entity definition processes.
                qm.Packet = DebugToPacket(sText)
                '
                sEntity = "Session"
                If Len(sVerb) > 0 Then
                    ' Entity.Command splits at the first dot, e.g. "Device.Get Id=5" gives entity
                    ' Device, verb Get and values "Id=5"; without a dot the entity stays Session.
                    If InStr(sVerb, ".") > 0 Then
                        sEntity = Left(sVerb, InStr(sVerb, ".") - 1)
                        sVerb = Mid(sVerb, InStr(sVerb, ".") + 1)
                    End If
                    qm.Packet.Value("Command", Nothing) = sVerb
                    Msg.Packet.Value("Command", Nothing) = sVerb
                End If
                '
                Select Case UCase(sVerb)
                    ' HELP and EXIT are answered here and never reach an entity definition.
                    Case "HELP", "?"
                        Msg.m_TcpSession.Send("" & vbCrLf & "Help" & vbCrLf & "----" & vbCrLf & "" & vbCrLf & "Entity.Command [ValueName[=Value],] [ValueName[=Value],] ..." & vbCrLf & "" & vbCrLf & "> ")
                        Return Nothing
                    Case "EXIT"
                        Msg.m_TcpSession.Send("Bye" & vbCrLf & "" & vbCrLf)
                        ' Closing the socket makes later lines stop at the Connected check above.
                        Msg.m_TcpSession.m_Socket.Close()
                        Return Nothing
                End Select
                '
                ' Process Session commands
                '
                oDef = GetEntityDef(sEntity)
                Msg.Packet.Value("RequestId", Nothing) = "Console"
                qm.m_TcpSession = Msg.m_TcpSession
                qm.Packet.Value("Entity", Nothing) = sEntity
                Return oDef.ProcessMessage(qm)
                '
            Case "OAI"
                ' A line starting with character 135 gets the RS status line and an RD line
                ' straight back instead of being parsed as a request.
                If Left(sText, 1) = Chr(135) Then
                    SendOAI(Msg.m_TcpSession, "RS,0," & Format(Now, "HH:mm,ddMMyy") & ",V07.00,V07.005,3,1,0,3,0")
                    SendOAI(Msg.m_TcpSession, "RD,0,")
                Else
                    ProcessOAI(Msg.m_TcpSession, sText)
                End If
                Return New Response("SUCCESS")
                '
            Case "API"
                ' The API branch has no Return, so the function yields Nothing for API lines.
                ProcessAPI(Msg.m_TcpSession, sText)
                '
            Case "SMDR"
                '
        End Select
        '
L_Exit:
        Exit Function
        '
ErrorHandler:
        Call DealError(Err.Description & "  @  TextCommands.ProcessOther")
        ' Resume Next continues at the statement after the failing one, so a failed step is logged
        ' and the rest of the branch still runs.
        Resume Next
    End Function
    ''' <summary>
    ''' Runs once per connection and prepares the session for its protocol. Telnet binds a user, OAI
    ''' and API need a granted SDK resource, and API and SMDR start the monitors whose events feed
    ''' the Send*Event routines below.
    ''' </summary>
    Public Sub ProcessTextCommandInit(ByVal Msg As QueueMessage)
        On Error GoTo ErrorHandler

        '
        Dim eUser As dbEntity
        Dim qmAttach As QueueMessage
        Dim qmSDK As QueueMessage
        Dim rSDK As Response
        '
        Select Case Msg.Item("Tag", "", True)
            Case "TELNET"
                ' The session is bound to the user whose ShortName is SYSTEM; if no such user
                ' exists, only the prompt is sent.
                eUser = gDefUser.GetEntity("ShortName", "SYSTEM", "", "")
                If Not eUser Is Nothing Then
                    ' In the packet passed to ProcessSet, Id selects this connection's session
                    ' record and Values\UserId is the value set on it.
                    qmAttach = New QueueMessage("<Packet><NoSendToHost /><Values><Application>Telnet</Application><Transport>Telnet</Transport></Values></Packet>")
                    qmAttach.Packet.Value("Values\UserId", Nothing) = eUser.Id
                    qmAttach.Packet.Value("Id", Nothing) = Msg.m_TcpSession.m_Session.Id
                    gDefSession.ProcessSet(qmAttach)
                End If
                Msg.m_TcpSession.Send("Unified Communications command prompt" & vbCrLf & vbCrLf & "> ")
                '
            Case "OAI"
                ' The OAI link is kept only if the session obtains the SDK resource; otherwise the
                ' socket is closed and later lines stop at the Connected check in
                ' ProcessTextCommand.
                qmSDK = New QueueMessage("<Packet><Command>RequestResource</Command><Resource>SDK</Resource></Packet>")
                qmSDK.m_TcpSession = Msg.m_TcpSession
                rSDK = gDefSession.ProcessOther(qmSDK)
                If rSDK.Result = "SUCCESS" Then
                    SendOAI(Msg.m_TcpSession, "RS,0," & Format(Now, "HH:mm,ddMMyy") & ",V07.00,V07.005,3,1,0,3,0")
                Else
                    Msg.m_TcpSession.m_Socket.Close()
                End If
                '
            Case "API"
                qmSDK = New QueueMessage("<Packet><Command>RequestResource</Command><Resource>SDK</Resource></Packet>")
                qmSDK.m_TcpSession = Msg.m_TcpSession
                rSDK = gDefSession.ProcessOther(qmSDK)
                If rSDK.Result = "SUCCESS" Then
                    ' The {[9]} markers become gApiSeparator in SendAPI; after the event code
                    ' column, the HEAD line names the columns of the event lines SendAPIEvent
                    ' builds by default.
                    SendAPI(Msg.m_TcpSession, "REMA{[9]}Unified Communications API Connection")
                    SendAPI(Msg.m_TcpSession, "VERS{[9]}2")
                    SendAPI(Msg.m_TcpSession, "HEAD{[9]}Device{[9]}Connection{[9]}Call{[9]}Direction{[9]}Caller{[9]}Called{[9]}Trunk{[9]}Channel{[9]}")
                    ' The $#APICONNS- prefix is what SendAPIEvent requires, and with no filter
                    ' every connection is reported to this session.
                    Queue.EnqueuePacket(StringToPacket("<Packet><Command>Monitor</Command><Entity>Connection</Entity><MonitorId>$#APICONNS-ALL</MonitorId><Fields><All/><Call><All/></Call></Fields></Packet>"), Msg.m_TcpSession, Nothing)
                Else
                    ' A refused licence gets a REJE line before the close, so the client learns
                    ' why it was dropped.
                    SendAPI(Msg.m_TcpSession, "REJE{[9]}No license")
                    Msg.m_TcpSession.m_Socket.Close()
                End If
                '
            Case "SMDR"
                Msg.m_TcpSession.Send("Unified Communications SMDR output" & vbCrLf)
                ' The $#SMDRCONNS- prefix is what SendSMDREvent requires; this monitor watches
                ' ConnectionHistory, not live connections.
                Queue.EnqueuePacket(StringToPacket("<Packet><Command>Monitor</Command><Entity>ConnectionHistory</Entity><MonitorId>$#SMDRCONNS-ALL</MonitorId><Fields><All/><CallHistory><All/></CallHistory></Fields></Packet>"), Msg.m_TcpSession, Nothing)
                '
        End Select
        '
L_Exit:
        Exit Sub
        '
ErrorHandler:
        Call DealError(Err.Description & "  @  TextCommands.ProcessTextCommandInit")
        Resume Next
    End Sub
    ''' <summary>
    ''' Answers one OAI request line. Field 1, upper-cased, is the function code, and field 2 is the
    ''' sequence echoed in each CF confirmation; most codes get a fixed reply, while the
    ''' call-control codes turn a connection id from field 4 into a command on the session's command
    ''' queue.
    ''' </summary>
    Public Sub ProcessOAI(ByVal Session As ServerTcpSession, ByVal sText As String)
        On Error GoTo ErrorHandler

        '   T-SERIES OAI Emulation
        Dim eDev As dbEntity
        '
        Dim iCount As Integer
        Dim sCallId As String
        '
        Dim sCalled As String
        Dim sCaller As String
        Dim sConnectionId As String
        Dim sDeviceId As String
        Dim sDN As String
        Dim sFeature As String
        Dim sFilter As String
        Dim sIndicator As String
        Dim sMonitorType As String
        Dim sResponse As String
        Dim sResults As String
        Dim sResult As String
        Dim sService As String
        Dim qs As dbPacket
        Dim qsMonitor As dbPacket
        Dim qsDevice As dbPacket
        Dim rDN As Response
        Dim sList As System.Text.StringBuilder
        Dim qsDN As dbPacket
        Dim qsValue As String
        '
        Dim sCB As String
        Dim sForwardType As String
        Dim sReqId As String
        Dim eExt As dbEntity
        Dim sExt As String
        '
        Dim sFunction As String = itParam(sText, 1, True)
        Dim sSequence As String = itParam(sText, 2)
        '
        Select Case sFunction
            Case "_NA"          ' Query not acd agent
                SendOAI(Session, "CF,_NA," & sSequence & ",45")
                '
            Case "_XE"          ' Extension determine
                SendOAI(Session, "CF,_XE," & sSequence & ",0,1")
                '
            Case "_LR"          ' Login resource, login user, device
                ' _LR confirms the login whether or not field 3 names a cached device; only a
                ' known device gets loginAttemptOK and a connection monitor filtered to its Id,
                ' with the requested name after $#OAICONNS- so SendOAIEvent accepts its events.
                sReqId = itParam(sText, 3)
                eExt = gDefDevice.Cache.GetItem(New dbFilter("ShortName=" & sReqId))
                sCB = ""
                SendOAI(Session, "RD,0")
                SendOAI(Session, "CF,_LR," & sSequence & ",0,1,000083f9,0000159669,")
                If eExt Is Nothing Then
                    SendOAI(Session, "loginAttemptFailed")
                Else
                    SendOAI(Session, "loginAttemptOK")
                    Queue.EnqueuePacket(StringToPacket("<Packet><Command>Monitor</Command><Entity>Connection</Entity><MonitorId>$#OAICONNS-" & XmlValue(sReqId) & "</MonitorId><Filter><DeviceId>" & eExt.Id & "</DeviceId></Filter><Fields><All/><Call><All/></Call></Fields></Packet>"), Session, Nothing)
                End If
                '
            Case "_MS"
                sReqId = itParam(sText, 3)
                sMonitorType = itParam(sText, 4)
                ' Field 4 chooses the device class: 3 and 6 list DE devices and 4 lists DT; types
                ' 11 and 9 get a fixed confirmation and return at once.
                Select Case sMonitorType
                    Case "3", "6"
                        sFilter = "ClassType=DE"
                    Case "4"
                        sFilter = "ClassType=DT"
                    Case "11"
                        SendOAI(Session, "CF,_MS," & sSequence & ",0,1,000,1:,S:00E4")
                        Exit Sub
                    Case "9"
                        SendOAI(Session, "CF,_MS," & sSequence & ",0,0000,A:00FC,C:FFFC,F:00F0")
                        Exit Sub
                    Case Else
                        ' Unsupported monitor types get a ??? confirmation that echoes the whole
                        ' request.
                        SendOAI(Session, "CF,???," & sSequence & "," & sText)
                        Exit Sub
                End Select
                '
                qs = gDefDevice.Cache.GetEntities(New dbFilter(sFilter), "ShortName,Name,State", "ShortName", 1, 1000)
                '
                sResults = "CF,_MS," & sSequence & ",0," & qs.Count & ","
                For Each qsDevice In qs.SubPackets
                    sResults = sResults & qsDevice.Value("ShortName", Nothing) & ",1:" & qsDevice.Value("ShortName", Nothing) & ","
                Next
                '
                SendOAI(Session, sResults & "A:00FC,C:FFFC,F:01F9")
                ' After the confirmation, each listed device gets four status lines (DND, FW, OL,
                ' FE) in the same order.
                For Each qsDevice In qs.SubPackets
                    SendOAI(Session, "DND,1," & qsDevice.Value("ShortName", Nothing) & ",1:" & qsDevice.Value("ShortName", Nothing) & ",,")
                    SendOAI(Session, "FW,1," & qsDevice.Value("ShortName", Nothing) & ",1:" & qsDevice.Value("ShortName", Nothing) & ",,,N")
                    SendOAI(Session, "OL,1," & qsDevice.Value("ShortName", Nothing) & ",1:" & qsDevice.Value("ShortName", Nothing) & ",0")
                    SendOAI(Session, "FE,1," & qsDevice.Value("ShortName", Nothing) & ",1:" & qsDevice.Value("ShortName", Nothing) & ",101D808")
                Next
                '
                If sMonitorType = "6" Then
                    SendOAI(Session, "RD,1,")
                    Queue.EnqueuePacket(StringToPacket("<Packet><Command>Monitor</Command><Entity>Connection</Entity><MonitorId>$#OAICONNS-ALL</MonitorId><Fields><All/><Call><All/></Call></Fields></Packet>"), Session, Nothing)
                    Queue.EnqueuePacket(StringToPacket("<Packet><Command>Monitor</Command><Entity>Device</Entity><MonitorId>$#OAIDEVS-ALL</MonitorId><Fields><Shortname/><State/></Fields></Packet>"), Session, Nothing)
                End If
                '
            Case "_MP"          ' Private data monitor
                SendOAI(Session, "CF,_MP," & sSequence & ",0")
            Case "_SP"          ' Private data subscribe
                SendOAI(Session, "CF,_SP," & sSequence & ",0,0")
                '
            Case "_NO"
                SendOAI(Session, "CF,_NO," & sSequence)
                '
            Case "_QX"
                ' Field 4 selects the query: 1 lists DE devices, 10 returns a fixed list, and any
                ' other value is echoed back in the status position.
                Select Case itParam(sText, 4)
                    Case "1"
                        rDN = gDefDevice.ProcessGet(New QueueMessage("<Packet><Filter><ClassType>DE</ClassType></Filter><Fields><ShortName/><Name/></Fields><Sort><ShortName/></Sort></Packet>"))
                        sList = New System.Text.StringBuilder
                        For Each qsDN In rDN.Packet("Entities", False).SubPackets
                            ' Names are wrapped in pipes as quoted fields, so any pipe inside a
                            ' name becomes "!" to keep the quoting that itParam reads intact.
                            sList.Append("1:" & qsDN.Value("ShortName", Nothing) & ",|" & Replace(qsDN.Value("Name", Nothing), "|", "!") & "|,,")
                            iCount = iCount + 1
                        Next
                        ' iCount starts at 0 on each call and ends as the number of entries
                        ' appended to the list.
                        SendOAI(Session, "CF,_QX," & sSequence & ",0,1,3,1," & iCount & "," & sList.ToString)
                    Case "10"
                        SendOAI(Session, "CF,_QX," & sSequence & ",0,10,1,1,1,1,|DO-NOT-DISTURB|")
                    Case Else
                        SendOAI(Session, "CF,_QX," & sSequence & "," & itParam(sText, 4) & ",3,1,0")
                End Select
                '
            Case "_QXLK"
                SendOAI(Session, "CF,_QXLK," & sSequence & ",2,0,1,3,1,0")
                '
            Case "_QI"
                sDN = itParam(sText, 3)
                ' _QI makes no lookup: the DN from field 3 is echoed in two fixed confirmations,
                ' the first labelled "Ext " plus the DN.
                SendOAI(Session, "CF,_QI," & sSequence & ",0," & sDN & ",0,0,||,|Ext " & sDN & "|,0,0,0,0,0,0,0,0")
                SendOAI(Session, "CF,_QI," & sSequence & ",0," & sDN & ",0,0,||,0")
                '
            Case "_CC"
                sConnectionId = itParam(sText, 4)
                ' The connection id is XML-escaped before it goes into the command body, so
                ' characters such as < or & cannot break the packet.
                Queue.QuickCommand("Hangup", "<Entity>Connection</Entity><Id>" & XmlValue(sConnectionId) & "</Id>", Session.m_qiCommand)
                '
            Case "_HC"          ' Hold Connection
                sConnectionId = itParam(sText, 4)
                Queue.QuickCommand("Hold", "<Entity>Connection</Entity><Id>" & XmlValue(sConnectionId) & "</Id>", Session.m_qiCommand)
                '
            Case "_MC"          ' Make Call
                sDeviceId = itParam(sText, 3)
                eDev = gDefDevice.Cache.GetItem(New dbFilter("ShortName=" & sDeviceId))
                ' _MC sends the same confirmation whether or not field 3 names a cached device;
                ' only a found device gets a MakeCall to the destination in field 4.
                If eDev Is Nothing Then
                    SendOAI(Session, "CF,_MC," & sSequence & ",0")
                Else
                    SendOAI(Session, "CF,_MC," & sSequence & ",0")
                    Queue.QuickCommand("MakeCall", "<Entity>Device</Entity><Id>" & eDev.Id & "</Id><Destination>" & XmlValue(itParam(sText, 4)) & "</Destination>", Session.m_qiCommand)
                End If
                '
            Case "_RV"          ' Reconnect Call
                sConnectionId = itParam(sText, 4)
                Queue.QuickCommand("Unhold", "<Entity>Connection</Entity><Id>" & XmlValue(sConnectionId) & "</Id>", Session.m_qiCommand)
                '
            Case "_TO"
                sConnectionId = itParam(sText, 4)
                ' _TO takes its destination from field 5, and _TR below takes the consult
                ' connection id from field 5.
                Queue.QuickCommand("TransferBlind", "<Entity>Connection</Entity><Id>" & XmlValue(sConnectionId) & "</Id><Destination>" & XmlValue(itParam(sText, 5)) & "</Destination>", Session.m_qiCommand)
                '
            Case "_TR"
                sConnectionId = itParam(sText, 4)
                Queue.QuickCommand("TransferComplete", "<Entity>Connection</Entity><Id>" & XmlValue(sConnectionId) & "</Id><ConsultId>" & XmlValue(itParam(sText, 5)) & "</ConsultId>", Session.m_qiCommand)
                '
            Case "_QN"
                SendOAI(Session, "CF,_QN," & sSequence & ",0,1,1,|Node 1|")
                '
            Case "_QM"
                SendOAI(Session, "CF,_QM," & sSequence & ",0,0")
                '
            Case "_QF"
                SendOAI(Session, "CF,_QF," & sSequence & ",0,N")
                '
            Case Else
                ' Unknown codes get a ??? confirmation that echoes the whole request.
                SendOAI(Session, "CF,???," & sSequence & "," & sText)
                '
        End Select
        '
L_Exit:
        Exit Sub
        '
ErrorHandler:
        Call DealError(Err.Description & "  @  TextCommands.ProcessOAI")
        Resume Next
    End Sub
    ''' <summary>
    ''' Returns the 1-based iParam-th comma-separated field of sText. A field wrapped in pipes may
    ''' contain commas, and its pipes are stripped from the result.
    ''' </summary>
    Public Function itParam(ByVal sText As String, ByVal iParam As Integer, Optional ByVal bUpper As Boolean = False) As Object
        ' Return item from string body (separated by commas)
        Dim i As Integer
        Dim c As Integer
        Dim bLit As Boolean
        On Error GoTo ErrorHandler

        ' iParam becomes the number of commas to skip; the loop exits on the character after the
        ' last skipped comma, so c then points at the start of the wanted field.
        iParam = iParam - 1
        bLit = True
        For c = 1 To Len(sText)
            If iParam <= 0 Then Exit For
            ' Commas count only while bLit is True, i.e. outside a |...| section, and each pipe
            ' flips bLit.
            If bLit And Mid(sText, c, 1) = "," Then
                iParam = iParam - 1
            Else
                If Mid(sText, c, 1) = "|" Then bLit = Not bLit
            End If
        Next
        ' E.g. field 3 of "_QX,12,|a,b|,4": commas at 4 and 7 bring iParam to 0, c = 8, and the
        ' text from there is "|a,b|,4".
        sText = Mid(sText, c)
        If Left(sText, 1) = "|" Then
            sText = Mid(sText, 2)
            ' A quoted field ends at the next pipe, or at the end of the text if none follows, so
            ' the example yields "a,b".
            sText = Left(sText, InStr(sText & "|", "|") - 1)
        Else
            ' If the line has fewer fields, c runs past the end and the result is an empty string.
            sText = Left(sText, InStr(sText & ",", ",") - 1)
        End If
        If bUpper Then
            Return UCase(sText)
        Else
            Return sText
        End If
        '
L_Exit:
        Exit Function
        '
ErrorHandler:
        Call DealError(Err.Description & "  @  TextCommands.itParam")
        Resume Next
    End Function
    ''' <summary>
    ''' Frames one OAI line as a three-digit sequence, a comma, the text and CRLF, preceded by a
    ''' four-character length.
    ''' </summary>
    Public Sub SendOAI(ByVal Session As TcpSession, ByVal sText As String)
        '
        On Error GoTo ErrorHandler
        '
        Dim sPre As String
        Dim i As Integer
        '
        sPre = ""
        ' m_Sequence is the same session counter that SendAPI advances; here it wraps from 999
        ' back to 0.
        Session.m_Sequence = Session.m_Sequence + 1
        If Session.m_Sequence >= 1000 Then Session.m_Sequence = 0
        sText = Right("000" & Session.m_Sequence, 3) & "," & sText & vbCrLf
        ' The length counts the sequence, text and CRLF but not the prefix, and is written low
        ' byte first, e.g. 300 gives Chr(44) then Chr(1).
        i = Len(sText)
        Do While i > 0
            sPre = sPre & Chr(i Mod 256)
            i = Int(i / 256)
        Loop
        ' Pads with Chr(0) to exactly four characters, so 300 is sent as Chr(44) Chr(1) Chr(0)
        ' Chr(0).
        sPre = Left(sPre & Chr(0) & Chr(0) & Chr(0) & Chr(0), 4)
        Session.Send(sPre & sText)
        '
L_Exit:
        Exit Sub
        '
ErrorHandler:
        Call DealError(Err.Description & "  @  TextCommands.SendOAI")
        Resume Next
    End Sub
    ''' <summary>
    ''' Forwards only events from $#OAICONNS- monitors, and sends nothing when no OAI line applies.
    ''' </summary>
    Public Sub SendOAIEvent(ByVal Session As TcpSession, ByVal Packet As dbPacket)
        On Error GoTo ErrorHandler

        Dim sEvent As String = ""
        If Left(Packet.Value("MonitorId", Nothing), 11) = "$#OAICONNS-" Then sEvent = GetOAIConnEvent(Packet)
        If Len(sEvent) > 0 Then SendOAI(Session, sEvent)
        '
L_Exit:
        Exit Sub
        '
ErrorHandler:
        Call DealError(Err.Description & "  @  TextCommands.SendOAIEvent")
        Resume Next
    End Sub
    ''' <summary>
    ''' Maps one connection monitor event to an OAI event line, or to an empty string when nothing
    ''' applies. A REMOVE event is checked first; otherwise the connection's State chooses the line.
    ''' </summary>
    Public Function GetOAIConnEvent(ByVal Packet As dbPacket)
        Dim sCallId As String
        '
        Dim sCalled As String
        Dim sCaller As String
        Dim sConnectionId As String
        '
        Dim sDN As String
        Dim sEvent As String
        Dim sDirection As String
        '
        On Error GoTo ErrorHandler
        '
        sDN = Packet.Value("Values\Contact\Tel", Nothing)
        sCaller = Packet.Value("Values\Call\CallerContact\Tel", Nothing)
        sCalled = Packet.Value("Values\Call\CalledContact\Tel", Nothing)
        sDirection = Packet.Value("Values\Direction", Nothing)
        sConnectionId = Packet.Value("Id", Nothing)
        '
        ' Translate event
        '
        Select Case UCase(Packet.Value("Event", Nothing))
            Case "REMOVE"
                Dim qsConn As dbEntity
                ' For REMOVE, the extension is read from the stored connection entity instead of
                ' from the event packet.
                qsConn = gDefConnection.GetEntity(sConnectionId)
                sDN = qsConn("Contact\Tel", Nothing)
                Return "XC,," & sDN & "," & sConnectionId & "," & sDN & ",,N,36"
        End Select
        '
        Select Case UCase(Packet.Value("Values\State", Nothing))
            ' CONFERENCED and NETWORK have empty branches and reach the final empty return, so no
            ' line is sent for them.
            Case "CONFERENCED"
            Case "CONNECTED"
                ' An inbound connection ("I") reports the caller and trunk; any other direction
                ' also places the called number before them.
                If sDirection = "I" Then
                    Return "ES,," & sDN & "," & sConnectionId & "," & sDN & ",,I,," & sCaller & "," & Packet.Value("Values\Trunk", Nothing) & ",E," & sDN & ",,C,22"
                Else
                    Return "ES,," & sDN & "," & sConnectionId & "," & sDN & "," & sCalled & ",E," & sDN & "," & sCaller & "," & Packet.Value("Values\Trunk", Nothing) & ",I," & sCalled & ",,C,22"
                End If
            Case "DIALTONE"
                Return "SI,," & sDN & "," & sConnectionId & "," & sDN & ",I,22"
            Case "DIALING"
                ' DIALING writes a 0 directly before the connection id.
                Return "OR,," & sDN & ",0" & sConnectionId & "," & sCaller & "," & sCalled & ",I,,,I,22"
            Case "HELD"
                Return "HE,," & sDN & "," & sConnectionId & "," & sDN & ",H,22"
            Case "NETWORK"
            Case "RINGBACK"
                ' RINGBACK and RINGING produce the same DE line.
                Return "DE,," & sDN & "," & sConnectionId & "," & sDN & "," & sCalled & ",E," & sCaller & ",," & sCalled & ",," & Packet.Value("Values\Trunk", Nothing) & ",I," & sCalled & ",,,C,22"
            Case "RINGING"
                Return "DE,," & sDN & "," & sConnectionId & "," & sDN & "," & sCalled & ",E," & sCaller & ",," & sCalled & ",," & Packet.Value("Values\Trunk", Nothing) & ",I," & sCalled & ",,,C,22"
        End Select
        '
        Return ""
        '
L_Exit:
        Exit Function
        '
ErrorHandler:
        Call DealError(Err.Description & "  @  TextCommands.GetOAIConnEvent")
        Resume Next
    End Function
    ''' <summary>
    ''' Handles one tab-separated API line. Field 1 is the invoke id echoed in the RESP reply, and
    ''' field 2 is the verb, matched on its first three letters only, so "HANGUP" and "HAN" both
    ''' hang up.
    ''' </summary>
    Public Sub ProcessAPI(ByVal Session As ServerTcpSession, ByVal sText As String)
        On Error GoTo ErrorHandler

        Dim iCount As Integer
        Dim sInvokeId As String
        Dim sVerb As String
        Dim sParam As String
        Dim sCallId As String
        Dim rSearch As Response
        Dim sList As System.Text.StringBuilder
        Dim qsEnt As dbPacket
        Dim eDev As dbEntity
        Dim sDevId As String
        '
        sInvokeId = apiParam(sText, 1)
        sVerb = apiParam(sText, 2, True)
        '
        Select Case Left(sVerb, 3)
            Case "NOP"
                SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}SUCCESS")
                '
            Case "TIM"
                SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}" & Format(Now, "yyyy/MM/dd HH:mm:ss"))
                '
            Case "DIR"
                ' The first letter of field 3 gives the device class, with E as default, e.g. "T"
                ' searches ClassType DT and an empty field searches DE.
                rSearch = gDefDevice.ProcessGet(New QueueMessage("<Packet><Filter><ClassType>D" & XmlValue(Left(apiParam(sText, 3) & "E", 1)) & "</ClassType></Filter><Fields><ShortName/><Name/></Fields><Sort><ShortName/></Sort></Packet>"))
                sList = New System.Text.StringBuilder
                For Each qsEnt In rSearch.Packet("Entities", False).SubPackets
                    ' Each ShortName and Name is followed by a separator, so the list always ends
                    ' with one.
                    sList.Append(qsEnt.Value("ShortName", Nothing) & gApiSeparator & qsEnt.Value("Name", Nothing) & gApiSeparator)
                    iCount = iCount + 1
                Next
                SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}SUCCESS{[9]}" & iCount & "{[9]}" & sList.ToString)
                '
            Case "ANS"
                sCallId = apiParam(sText, 3)
                ' Each connection command rejects an empty id before doing anything else.
                If Len(sCallId) = 0 Then
                    SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}FAIL{[9]}No connection")
                    Exit Sub
                End If
                ' SUCCESS is sent before the command is queued, so it means the request was
                ' accepted, not that it completed.
                SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}SUCCESS")
                Queue.QuickCommand("Answer", "<Entity>Connection</Entity><Id>" & XmlValue(sCallId) & "</Id>", Session.m_qiCommand)
                '
            Case "HAN"
                sCallId = apiParam(sText, 3)
                If Len(sCallId) = 0 Then
                    SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}FAIL{[9]}No connection")
                    Exit Sub
                End If
                SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}SUCCESS")
                Queue.QuickCommand("Hangup", "<Entity>Connection</Entity><Id>" & XmlValue(sCallId) & "</Id>", Session.m_qiCommand)
                '
            Case "HOL"
                sCallId = apiParam(sText, 3)
                If Len(sCallId) = 0 Then
                    SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}FAIL{[9]}No connection")
                    Exit Sub
                End If
                SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}SUCCESS")
                Queue.QuickCommand("Hold", "<Entity>Connection</Entity><Id>" & XmlValue(sCallId) & "</Id>", Session.m_qiCommand)
                '
            Case "MAK"
                sDevId = apiParam(sText, 3)
                ' MAK needs field 3 to be the ShortName of a cached device; field 4 is the
                ' destination.
                eDev = gDefDevice.Cache.GetItem(New dbFilter("ShortName=" & sDevId))
                If eDev Is Nothing Then
                    SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}FAIL{[9]}No device")
                    Exit Sub
                End If
                SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}SUCCESS")
                Queue.QuickCommand("MakeCall", "<Entity>Device</Entity><Id>" & eDev.Id & "</Id><Destination>" & XmlValue(apiParam(sText, 4)) & "</Destination>", Session.m_qiCommand)
                '
            Case "UNH"
                sCallId = apiParam(sText, 3)
                If Len(sCallId) = 0 Then
                    SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}FAIL{[9]}No connection")
                    Exit Sub
                End If
                SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}SUCCESS")
                Queue.QuickCommand("Unhold", "<Entity>Connection</Entity><Id>" & XmlValue(sCallId) & "</Id>", Session.m_qiCommand)
                '
            Case "DEF"
                sCallId = apiParam(sText, 3)
                If Len(sCallId) = 0 Then
                    SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}FAIL{[9]}No connection")
                    Exit Sub
                End If
                SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}SUCCESS")
                Queue.QuickCommand("Deflect", "<Entity>Connection</Entity><Id>" & XmlValue(sCallId) & "</Id><Destination>" & XmlValue(apiParam(sText, 4)) & "</Destination>", Session.m_qiCommand)
                '
            Case "BLI"
                sCallId = apiParam(sText, 3)
                If Len(sCallId) = 0 Then
                    SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}FAIL{[9]}No connection")
                    Exit Sub
                End If
                SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}SUCCESS")
                Queue.QuickCommand("TransferBlind", "<Entity>Connection</Entity><Id>" & XmlValue(sCallId) & "</Id><Destination>" & XmlValue(apiParam(sText, 4)) & "</Destination>", Session.m_qiCommand)
                '
            Case "TRA"
                sCallId = apiParam(sText, 3)
                If Len(sCallId) = 0 Then
                    SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}FAIL{[9]}No connection")
                    Exit Sub
                End If
                SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}SUCCESS")
                Queue.QuickCommand("TransferComplete", "<Entity>Connection</Entity><Id>" & XmlValue(sCallId) & "</Id><ConsultId>" & XmlValue(apiParam(sText, 4)) & "</ConsultId>", Session.m_qiCommand)
                '
            Case "CAN"
                sCallId = apiParam(sText, 3)
                If Len(sCallId) = 0 Then
                    SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}FAIL{[9]}No connection")
                    Exit Sub
                End If
                SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}SUCCESS")
                Queue.QuickCommand("TransferCancel", "<Entity>Connection</Entity><Id>" & XmlValue(sCallId) & "</Id><ConsultId>" & XmlValue(apiParam(sText, 4)) & "</ConsultId>", Session.m_qiCommand)
                '
            Case Else
                ' Help is written with raw Session.Send, so its lines carry no sequence number and
                ' no {[9]} substitution.
                If sInvokeId = "?" Or UCase(sInvokeId) = "HELP" Then
                    Session.Send("Commands:" & vbCrLf)
                    Session.Send("" & vbCrLf)
                    Session.Send("No operation" & vbTab & vbTab & "InvokeId {Tab} NOP" & vbCrLf)
                    Session.Send("Directory" & vbTab & vbTab & "InvokeId {Tab} DIR {Tab} Type (E,T,A or G)" & vbCrLf)
                    Session.Send("Time" & vbTab & vbTab & vbTab & "InvokeId {Tab} TIM" & vbCrLf)
                    Session.Send("" & vbCrLf)
                    Session.Send("Make call" & vbTab & vbTab & "InvokeId {Tab} MAK {Tab} Source {Tab} Destination" & vbCrLf)
                    Session.Send("" & vbCrLf)
                    Session.Send("Answer" & vbTab & vbTab & vbTab & "InvokeId {Tab} ANS {Tab} ConnectionId" & vbCrLf)
                    Session.Send("Hangup" & vbTab & vbTab & vbTab & "InvokeId {Tab} HAN {Tab} ConnectionId" & vbCrLf)
                    Session.Send("Hold" & vbTab & vbTab & vbTab & "InvokeId {Tab} HOL {Tab} ConnectionId" & vbCrLf)
                    Session.Send("Unhold" & vbTab & vbTab & vbTab & "InvokeId {Tab} UNH {Tab} ConnectionId" & vbCrLf)
                    Session.Send("" & vbCrLf)
                    Session.Send("Deflect" & vbTab & vbTab & vbTab & "InvokeId {Tab} DEF {Tab} ConnectionId {Tab} Destination" & vbCrLf)
                    Session.Send("Blind transfer" & vbTab & vbTab & "InvokeId {Tab} BLI {Tab} ConnectionId {Tab} Destination" & vbCrLf)
                    Session.Send("Consultation" & vbTab & vbTab & "InvokeId {Tab} CON {Tab} ConnectionId {Tab} Destination" & vbCrLf)
                    Session.Send("" & vbCrLf)
                    Session.Send("Complete Transfer" & vbTab & "InvokeId {Tab} TRA {Tab} HeldConnectionId {Tab} ConsultConnectionId" & vbCrLf)
                    Session.Send("Cancel transfer" & vbTab & vbTab & "InvokeId {Tab} CAN {Tab} HeldConnectionId {Tab} ConsultConnectionId" & vbCrLf)
                    Session.Send("Conference" & vbTab & vbTab & "InvokeId {Tab} CNF {Tab} HeldConnectionId {Tab} ConsultConnectionId" & vbCrLf)
                    Session.Send("" & vbCrLf)
                Else
                    ' A line with no verb gets no reply at all.
                    If Len(sVerb) > 0 Then
                        SendAPI(Session, "RESP{[9]}" & sInvokeId & "{[9]}FAIL{[9]}Unknown command: " & sVerb)
                    End If
                End If
                '
        End Select
        '
L_Exit:
        Exit Sub
        '
ErrorHandler:
        Call DealError(Err.Description & "  @  TextCommands.ProcessAPI")
        Resume Next
    End Sub
    ''' <summary>
    ''' Sends one API line with a four-digit sequence, e.g. sequence 42 and "RESP{[9]}7{[9]}SUCCESS"
    ''' with the default separator give "0042", tab, "RESP", tab, "7", tab, "SUCCESS", CRLF.
    ''' </summary>
    Public Sub SendAPI(ByVal Session As TcpSession, ByVal sText As String)
        On Error GoTo ErrorHandler

        '
        Session.m_Sequence = Session.m_Sequence + 1
        ' The counter wraps from 9999 to 0; it is the same m_Sequence field that SendOAI uses.
        If Session.m_Sequence >= 10000 Then Session.m_Sequence = 0
        sText = Right("0000" & Session.m_Sequence, 4) & gApiSeparator & Replace(Replace(sText, "{[9]}", gApiSeparator), "{[-]}", gApiBlank) & vbCrLf
        Session.Send(sText)
        '
L_Exit:
        Exit Sub
        '
ErrorHandler:
        Call DealError(Err.Description & "  @  TextCommands.SendAPI")
        Resume Next
    End Sub
    ''' <summary>
    ''' Turns an event from the $#APICONNS- monitor into at most one API line, from a registry
    ''' template or a built-in format. A line that matches the last one sent for the same connection
    ''' and session is dropped.
    ''' </summary>
    Public Sub SendAPIEvent(ByVal Session As TcpSession, ByVal Packet As dbPacket, ByVal sChanges As String)
        Dim sApi As String = ""
        Dim sButtons As String
        Dim qsConn As dbEntity
        Dim sOldApi As String
        Dim sDN As String
        Dim sConnectionId As String
        Dim sEnd As String
        Dim sEvent As String = ""
        Dim sCaller As String
        '
        On Error GoTo ErrorHandler
        '
        If Left(Packet.Value("MonitorId", Nothing), 11) <> "$#APICONNS-" Then Exit Sub
        sDN = Packet.Value("Values\Contact\Tel", Nothing)
        sConnectionId = Packet.Value("Id", Nothing)
        Select Case UCase(Packet.Value("Event", Nothing))
            Case "REMOVE"
                qsConn = gDefConnection.GetEntity(sConnectionId)
                sDN = qsConn("Contact\Tel", Nothing)
                ' The template is read from the registry value named "Api" plus the event code; an
                ' empty or missing value falls back to the built-in line.
                If CBool(gApiCustom) Then sApi = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\RalmeLin", "ApiCLEA", "")
                ' The CLEA line carries the CallHistoryId value read with CallId as its default.
                If Len(sApi) = 0 Then sApi = "CLEA{[9]}" & sDN & "{[9]}" & sConnectionId & "{[9]}" & qsConn("CallHistoryId", qsConn("CallId", Nothing))
            Case Else
                ' Non-removal events without an extension are not reported.
                If Len(sDN) = 0 Then Exit Sub
                ' When the changed fields include CallId and the original id is known, a CCHG line
                ' from the old id to the new one is sent instead. It returns early, bypassing
                ' templates and the repeat check.
                If InStr("," & sChanges, ",CallId", CompareMethod.Text) > 0 AndAlso Len(Packet.Value("Values\_OriginalCallId", Nothing)) > 0 Then
                    sApi = "CCHG{[9]}" & sDN & "{[9]}" & sConnectionId & "{[9]}" & Packet.Value("Values\_OriginalCallId", Nothing) & "{[9]}" & Packet.Value("Values\CallId", Nothing)
                    SendAPI(Session, sApi)
                    Exit Sub
                End If
                ' The event code is the first four letters of the State, e.g. CONNECTED gives CONN
                ' and HELD gives HELD.
                sEvent = Left(UCase(Packet.Value("Values\State", Nothing)), 4)
                ' DIALING and RINGBACK get their own codes; RINGBACK would otherwise share RING
                ' with RINGING, and UNKNOWN states are not reported.
                Select Case UCase(Packet.Value("Values\State", Nothing))
                    Case "DIALING"
                        sEvent = "DLNG"
                    Case "RINGBACK"
                        sEvent = "RNGB"
                    Case "UNKNOWN"
                        Exit Sub
                    Case "CONNECTED"
                        ' The first CONNECTED sets a per-session flag on the cached connection; an
                        ' event that already carries the flag, e.g. after an unhold, is reported
                        ' as RECO instead of CONN.
                        If IsTrue(Packet.Value("Values\_Connected-" & CType(Session, ServerTcpSession).m_Session.Id, Nothing)) Then
                            sEvent = "RECO"
                        Else
                            Dim qsConnection As dbEntity = gDefConnection.Cache.GetEntity(sConnectionId)
                            qsConnection("_Connected-" & CType(Session, ServerTcpSession).m_Session.Id, Nothing) = "1"
                        End If
                End Select
                sCaller = Packet.Value("Values\Call\CallerContact\Tel", Nothing)
                ' A missing caller becomes the {[-]} marker, which SendAPI replaces with
                ' gApiBlank.
                If Len(sCaller) = 0 Then sCaller = "{[-]}"
                If CBool(gApiCustom) Then sApi = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\RalmeLin", "Api" & sEvent, "")
                If Len(sApi) = 0 Then sApi = sEvent & "{[9]}" & sDN & "{[9]}" & sConnectionId & "{[9]}" & Packet.Value("Values\CallId", Nothing) & "{[9]}" & Packet.Value("Values\Direction", "{[-]}") & "{[9]}" & sCaller & "{[9]}" & Packet.Value("Values\Call\CalledContact\Tel", "{[-]}") & "{[9]}" & Packet.Value("Values\Call\Trunk", "{[-]}") & "{[9]}" & Packet.Value("Values\Call\Channel", "{[-]}")
        End Select
        ' The placeholders are filled after the line is chosen, so registry templates can use
        ' {[Extension]}, {[Call]}, {[Direction]}, {[Trunk]}, {[Caller]} and {[Called]}.
        sApi = Replace(sApi, "{[Extension]}", sDN)
        sApi = Replace(sApi, "{[Call]}", Packet.Value("Values\CallId", "{[-]}"))
        sApi = Replace(sApi, "{[Direction]}", Packet.Value("Values\Direction", "{[-]}"))
        sApi = Replace(sApi, "{[Trunk]}", Packet.Value("Values\Call\Trunk", "{[-]}"))
        sApi = Replace(sApi, "{[Caller]}", Packet.Value("Values\Call\CallerContact\Tel", "{[-]}"))
        sApi = Replace(sApi, "{[Called]}", Packet.Value("Values\Call\CalledContact\Tel", "{[-]}"))

        ' The last line sent is stored per session on the cached connection, so identical repeats,
        ' e.g. a second HELD event, are not sent again.
        sOldApi = Packet.Value("Values\_LastApiSend-" & CType(Session, ServerTcpSession).m_Session.Id, Nothing)
        If sOldApi = sApi Then Exit Sub
        qsConn = gDefConnection.Cache.GetEntity(sConnectionId)
        qsConn("_LastApiSend-" & CType(Session, ServerTcpSession).m_Session.Id, Nothing) = sApi
        SendAPI(Session, sApi)
        '
L_Exit:
        Exit Sub
        '
ErrorHandler:
        Call DealError(Err.Description & "  @  TextCommands.SendAPIEvent")
        Resume Next
    End Sub
    ''' <summary>
    ''' Returns the 1-based iParam-th field of a line split on gApiSeparator; unlike itParam, it has
    ''' no quoting.
    ''' </summary>
    Public Function apiParam(ByVal sText As String, ByVal iParam As Integer, Optional ByVal bUpper As Boolean = False) As Object
        ' Return item from string body (separated by tabs)
        Dim i As Integer
        Dim c As Integer
        On Error GoTo ErrorHandler

        ' Same skip logic as itParam, e.g. field 3 of "7", tab, "DIR", tab, "T" skips two
        ' separators and returns "T"; a missing field returns an empty string.
        iParam = iParam - 1
        For c = 1 To Len(sText)
            If iParam <= 0 Then Exit For
            If Mid(sText, c, 1) = gApiSeparator Then iParam = iParam - 1
        Next
        sText = Mid(sText, c)
        sText = Left(sText, InStr(sText & gApiSeparator, gApiSeparator) - 1)
        If bUpper Then
            Return UCase(sText)
        Else
            Return sText
        End If
        '
L_Exit:
        Exit Function
        '
ErrorHandler:
        Call DealError(Err.Description & "  @  TextCommands.apiParam")
        Resume Next
    End Function
    ''' <summary>
    ''' SecurityElement.Escape replaces &amp;, &lt;, &gt;, " and ' with entities, so text from a
    ''' request cannot change the structure of the hand-built XML packets.
    ''' </summary>
    Private Function XmlValue(ByVal sValue As String) As String
        ' Encode a text value for use inside an XML element
        Return System.Security.SecurityElement.Escape(sValue)
    End Function
    ''' <summary>
    ''' Writes one SMDR record per history event from the $#SMDRCONNS- monitor, skipping events
    ''' whose connection is not in the cache.
    ''' </summary>
    Public Sub SendSMDREvent(ByVal Session As TcpSession, ByVal Packet As dbPacket)
        Dim qsConn As dbEntity
        Dim sOldSMDR As String
        Dim sSmdr As String = ""
        Dim sDN As String
        Dim sConnectionId As String
        '
        On Error GoTo ErrorHandler
        '
        If Left(Packet.Value("MonitorId", Nothing), 12) = "$#SMDRCONNS-" Then
            ' One record per finished connection: its history row is written while it is still live
            sConnectionId = Packet.Value("Id", Nothing)
            qsConn = gDefConnection.Cache.GetEntity(sConnectionId)
            If qsConn Is Nothing Then Exit Sub
            sDN = Packet.Value("Values\Contact\Tel", Nothing)
            ' The record holds the start time (default now), the total duration (default 0), the
            ' extension, the direction and the connection id, in tab-separated form once it passes
            ' through SendAPI.
            sSmdr = Format(Packet.Value("Values\Start", Now), "yyyy/MM/dd HH:mm:ss") & "{[9]}" & Packet.Value("Values\DurationTotal", 0) & "{[9]}" & sDN & "{[9]}" & Packet.Value("Values\Direction", "{[-]}") & "{[9]}" & sConnectionId
            ' As in SendAPIEvent, the last record is kept per session on the cached connection, so
            ' an unchanged history row is sent only once.
            sOldSMDR = qsConn("_LastSmdrSend-" & CType(Session, ServerTcpSession).m_Session.Id, Nothing)
            If sOldSMDR = sSmdr Then Exit Sub
            qsConn("_LastSmdrSend-" & CType(Session, ServerTcpSession).m_Session.Id, Nothing) = sSmdr
            SendAPI(Session, sSmdr)
        End If
        '
L_Exit:
        Exit Sub
        '
ErrorHandler:
        Call DealError(Err.Description & "  @  TextCommands.SendSMDREvent")
        Resume Next
    End Sub
End Module

' Stands in for the Panasonic PBX: one CSTA link (one TCP client), as equPanasonic2 uses it.
' Frames carry a 2-byte big-endian length; bodies stay at 255 bytes or less. The client logs in
' with an AARQ (60) and gets an AARE (61); 20 or 62 ends the link. Requests are ROSE invokes (A1)
' answered with a ReturnResult (A2) or ReturnError (A3); monitors live as long as the link.
Public Class Link
    Public Monitors As New Dictionary(Of Integer, String)
    Public LoggedIn As Boolean
    Public LastHeard As Date = Now

    Private m_Switch As Switch
    Private m_Client As TcpClient
    Private m_Stream As NetworkStream
    Private m_SendLock As New Object
    Private m_NextInvoke As Integer = 0
    Private m_Closed As Boolean

    ' Escape kinds (Equipment.vb GetDirectoryCustom): A0{A2{.. 0A kind}} lists, A0{A0{0A kind}} queries.
    Private Const dirTrunks As Integer = 0, dirExtensions As Integer = 1, dirGroups As Integer = 8, dirVersion As Integer = 14, dirWhoAmI As Integer = 20

    Public Sub New(ByVal oSwitch As Switch, ByVal oClient As TcpClient)
        m_Switch = oSwitch
        m_Client = oClient
        m_Stream = oClient.GetStream
        Switch.Trace("link from " & oClient.Client.RemoteEndPoint.ToString)
        Dim oThread As New Thread(AddressOf ReadLoop)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    Private Sub ReadLoop()
        Dim bBuffer As New List(Of Byte)
        Dim bChunk(4095) As Byte
        Try
            Do
                Dim iRead As Integer = m_Stream.Read(bChunk, 0, bChunk.Length)
                If iRead <= 0 Then Exit Do
                For i As Integer = 0 To iRead - 1
                    bBuffer.Add(bChunk(i))
                Next
                Do While bBuffer.Count >= 2
                    Dim iLen As Integer = bBuffer(0) * 256 + bBuffer(1)
                    If bBuffer.Count < iLen + 2 Then Exit Do
                    Dim bBody As Byte() = bBuffer.GetRange(2, iLen).ToArray
                    bBuffer.RemoveRange(0, iLen + 2)
                    If iLen > 0 Then Handle(bBody)
                Loop
            Loop
        Catch ex As Exception
            If Not m_Closed Then Switch.Trace("link: " & ex.Message)
        End Try
        Close()
    End Sub

    Public Sub Close()
        SyncLock m_Switch.Lock
            If m_Closed Then Exit Sub
            m_Closed = True
            m_Switch.Links.Remove(Me)
        End SyncLock
        Switch.Trace("link closed")
        m_Client.Close()
    End Sub

    Public Sub Send(ByVal oPdu As Tlv)
        Dim bBody As Byte() = oPdu.Encode
        Dim bFrame(bBody.Length + 1) As Byte
        bFrame(0) = CByte(bBody.Length >> 8)
        bFrame(1) = CByte(bBody.Length And &HFF)
        bBody.CopyTo(bFrame, 2)
        Switch.Trace("-> " & BitConverter.ToString(bBody))
        Try
            SyncLock m_SendLock
                m_Stream.Write(bFrame, 0, bFrame.Length)
            End SyncLock
        Catch ex As Exception
            Switch.Trace("send: " & ex.Message)
        End Try
    End Sub

    Private Function NextInvoke() As Integer
        m_NextInvoke = m_NextInvoke Mod 30000 + 1
        Return m_NextInvoke
    End Function

    ' An event report invoke for one monitor: A1{02 inv, 02 15, 30{55 xref, info}}.
    Public Function EventReport(ByVal iXref As Integer, ByVal oInfo As Tlv) As Tlv
        Return New Tlv(&HA1, Tlv.Int(2, NextInvoke), Tlv.Int(2, &H15), New Tlv(&H30, Tlv.Int(&H55, iXref, 2), oInfo))
    End Function

    Private Sub Handle(ByVal bBody As Byte())
        LastHeard = Now
        Switch.Trace("<- " & BitConverter.ToString(bBody))
        Select Case bBody(0)
            Case &H60
                ' AARQ: the association is accepted (result 0).
                LoggedIn = True
                Send(New Tlv(&H61, New Tlv(&HA2, Tlv.Int(2, 0))))
            Case &H20, &H62
                Close()
            Case &HA1
                Dim oPdu As Tlv = Tlv.Parse(bBody, 0, bBody.Length)(0)
                Dim iInvoke As Integer = oPdu.Item(0).IntValue
                If Not LoggedIn Then
                    Send(New Tlv(&HA4, Tlv.Int(2, iInvoke), Tlv.Int(&H80, 0)))
                    Exit Sub
                End If
                SyncLock m_Switch.Lock
                    Invoke(iInvoke, oPdu.Item(1).IntValue, If(oPdu.Item(2), New Tlv(&H30)))
                    m_Switch.FlushEvents()
                End SyncLock
            Case Else
                ' Results (the keep-alive systemStatus) need no answer; they only keep the link alive.
        End Select
    End Sub

    ' The device in an element: 80 digits, or 81 {01 '1' hi lo} for the trunk line "Lnnnn".
    Public Shared Function DeviceOf(ByVal oTlv As Tlv) As String
        If oTlv Is Nothing Then Return ""
        If oTlv.Tag = &H80 Then Return oTlv.Text
        If oTlv.Tag = &H81 And oTlv.Data.Length = 4 Then Return "L" & Format(oTlv.Data(2) * 256 + oTlv.Data(3), "0000")
        For Each oItem As Tlv In oTlv.Items
            Dim sDevice As String = DeviceOf(oItem)
            If Len(sDevice) > 0 Then Return sDevice
        Next
        Return ""
    End Function

    Private Sub Invoke(ByVal iInvoke As Integer, ByVal iOp As Integer, ByVal oArg As Tlv)
        Dim iError As Integer = 0
        Dim oResult As Tlv = Nothing
        Dim sDevice As String = DeviceOf(oArg.Item(0))
        Dim oExt As Extension = m_Switch.FindExtension(sDevice)
        ' Connection operand: 6B{30{80 callId, A1{30{80 device}}}}
        Dim oConn As Tlv = oArg.Find(&H6B)
        Dim iCall As Integer = 0
        If oConn IsNot Nothing Then
            iCall = oConn.Find(&H80).IntValue
            sDevice = DeviceOf(oConn.Find(&HA1))
        End If

        Select Case iOp
            Case &H47 ' monitorStart
                If m_Switch.IsDevice(sDevice) Then
                    Dim iXref As Integer = m_Switch.NewXref
                    Monitors(iXref) = sDevice
                    oResult = New Tlv(&H30, Tlv.Int(&H55, iXref, 2))
                Else
                    iError = Switch.errInvalidDevice
                End If
            Case &H49 ' monitorStop
                Dim iXref As Integer = oArg.Find(&H55).IntValue
                If Monitors.Remove(iXref) Then
                    oResult = New Tlv(&H30, Tlv.Int(&H55, iXref, 2))
                Else
                    iError = Switch.errInvalidDevice
                End If
            Case &H4A ' snapshotDevice
                If m_Switch.IsDevice(sDevice) Then
                    oResult = m_Switch.Snapshot(sDevice)
                Else
                    iError = Switch.errInvalidDevice
                End If
            Case &HA ' makeCall: 30{30{80 from}, 30{80 to}}
                Dim oCall As PbxCall = Nothing
                iError = m_Switch.MakeCall(sDevice, DeviceOf(oArg.Item(1)), oCall)
                If iError = 0 Then oResult = New Tlv(&H30, Switch.ConnectionTlv(oCall.Id, oCall.Calling))
            Case 2 ' answerCall
                iError = m_Switch.Answer(iCall, sDevice)
            Case 5 ' clearConnection
                iError = m_Switch.Clear(iCall, sDevice)
            Case 9 ' holdCall
                iError = m_Switch.Hold(iCall, sDevice)
            Case &HE ' retrieveCall
                iError = m_Switch.Retrieve(iCall, sDevice)
            Case &HE8 ' generateDigits
                iError = m_Switch.SendDigits(iCall, sDevice)
            Case &H13D ' setForwarding: 30{30{80 dev}, 0A kind, 01 on [, 30{80 dest}]}
                iError = m_Switch.SetFeature(sDevice, oArg.Item(1).IntValue, oArg.Item(2).IntValue <> 0, DeviceOf(oArg.Item(3)))
            Case &H135 ' getForwarding: forward first, so that its destination is the first device
                If oExt Is Nothing Then
                    iError = Switch.errInvalidDevice
                Else
                    oResult = New Tlv(&H30, Tlv.Int(&HA, 8), Tlv.Bool(Len(oExt.ForwardTo) > 0))
                    If Len(oExt.ForwardTo) > 0 Then oResult.Items.Add(Switch.DeviceTlv(oExt.ForwardTo))
                    oResult.Items.Add(Tlv.Int(&HA, 11))
                    oResult.Items.Add(Tlv.Bool(oExt.Dnd))
                End If
            Case &H10B ' getMessageWaiting: the stand-in has no voice mail, so nothing waits
                If oExt Is Nothing Then
                    iError = Switch.errInvalidDevice
                Else
                    oResult = New Tlv(&H30, Tlv.Bool(False))
                End If
            Case &H138 ' setAgentState: 0A 00 login with 82 agent, 0A 01 logout
                If oExt Is Nothing Then
                    iError = Switch.errInvalidDevice
                Else
                    oExt.Agent = If(oArg.Item(1).IntValue = 0, If(oArg.Find(&H82), New Tlv(&H82)).Text, "")
                End If
            Case &H33 ' escape
                Dim oEscape As Tlv = oArg.Find(&HA4)
                Dim oKind As Tlv = If(oEscape Is Nothing, Nothing, oEscape.Item(0))
                If oKind IsNot Nothing AndAlso oKind.Tag = &HA0 Then
                    ' Directory and system queries: the answer is the switch's own escape invokes.
                    SendDirectory(oKind.Item(0).Tag, oKind.Find(&HA).IntValue)
                    Exit Sub
                ElseIf oKind IsNot Nothing AndAlso oKind.Tag = &HA1 Then
                    ' Absence message: A1{A1{30{A1{30{80 dev}}, A2{A3{A0{04 text}}}}}}
                    oExt = m_Switch.FindExtension(DeviceOf(oKind))
                    If oExt Is Nothing Then
                        iError = Switch.errInvalidDevice
                    Else
                        oExt.AbsenceText = If(oKind.Find(4), New Tlv(4)).Text
                    End If
                Else
                    iError = Switch.errNotSupported
                End If
            Case Else
                iError = Switch.errNotSupported
        End Select

        If iError <> 0 Then
            Send(New Tlv(&HA3, Tlv.Int(2, iInvoke), Tlv.Int(2, 1), Tlv.Int(2, iError)))
        Else
            Send(New Tlv(&HA2, Tlv.Int(2, iInvoke), New Tlv(&H30, Tlv.Int(2, iOp), oResult)))
        End If
    End Sub

    ' Answers a directory escape with invokes A1{02 inv, 02 33, 30{X{..}, 01 last}}, a few entries
    ' each so that frames stay short; TRUE on the last closes the category.
    Private Sub SendDirectory(ByVal iForm As Integer, ByVal iKind As Integer)
        Dim oEntries As New List(Of Tlv)
        Dim iTag As Integer
        If iForm = &HA2 And iKind = dirExtensions Then
            iTag = &HAF
            For Each oExt As Extension In m_Switch.Extensions
                oEntries.Add(New Tlv(&H30, New Tlv(&HA0, Tlv.Str(&H80, oExt.Number)), New Tlv(&HA1, Tlv.Str(4, Left(oExt.Name, 16)))))
            Next
        ElseIf iForm = &HA2 And iKind = dirTrunks Then
            iTag = &HAE
            For Each iLine As Integer In m_Switch.Lines
                oEntries.Add(New Tlv(&H30, New Tlv(&HA0, Tlv.Int(2, iLine)), New Tlv(&HA1, Tlv.Str(4, "Line " & iLine))))
            Next
        ElseIf iForm = &HA0 And iKind = dirGroups Then
            iTag = &HA7
            For Each oGroup As Extension In m_Switch.Groups
                oEntries.Add(New Tlv(&H30, New Tlv(&HA2, Tlv.Str(4, Left(oGroup.Name, 16))), New Tlv(&HA3, Tlv.Str(&H80, oGroup.Number))))
            Next
        ElseIf iForm = &HA0 And iKind = dirVersion Then
            SendEscape(New Tlv(&HB5, Tlv.Str(4, "Stand-in PBX 1.0")))
            Exit Sub
        ElseIf iForm = &HA0 And iKind = dirWhoAmI Then
            SendEscape(New Tlv(&HBB, Tlv.Str(4, "PanasonicPbx")))
            Exit Sub
        Else
            Exit Sub
        End If

        Dim i As Integer = 0
        Do
            ' Groups: A7{30{entries}}; extensions and trunks: AF/AE{30{A1{entries}}}.
            Dim oList As New Tlv(If(iTag = &HA7, &H30, &HA1))
            oList.Items.AddRange(oEntries.GetRange(i, Math.Min(4, oEntries.Count - i)))
            i += oList.Items.Count
            If iTag <> &HA7 Then oList = New Tlv(&H30, oList)
            SendEscape(New Tlv(iTag, oList), Tlv.Bool(i >= oEntries.Count))
        Loop While i < oEntries.Count
    End Sub

    Private Sub SendEscape(ByVal oData As Tlv, Optional ByVal oLast As Tlv = Nothing)
        Send(New Tlv(&HA1, Tlv.Int(2, NextInvoke), Tlv.Int(2, &H33), New Tlv(&H30, oData, oLast)))
    End Sub
End Class

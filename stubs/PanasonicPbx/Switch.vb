' Stands in for the Panasonic PBX: its extensions, trunk lines, groups and calls, the call
' control that equPanasonic2 asks of it, and the events that follow, sent to the monitors of
' the devices involved. One lock (Lock) guards the whole model.

Public Class Extension
    Public Number As String
    Public Name As String
    Public Dnd As Boolean
    ' "" while forwarding is off.
    Public ForwardTo As String = ""
    Public Agent As String = ""
    Public AbsenceText As String = ""

    Public Sub New(ByVal sNumber As String, ByVal sName As String)
        Number = sNumber
        Name = sName
    End Sub
End Class

' One device's part in a call, with its CSTA local connection state.
Public Class Leg
    Public Device As String
    Public State As Integer

    Public Sub New(ByVal sDevice As String, ByVal iState As Integer)
        Device = sDevice
        State = iState
    End Sub
End Class

Public Class PbxCall
    Public Id As Integer
    Public Calling As String
    Public Called As String
    Public Legs As New List(Of Leg)

    Public Function LegOf(ByVal sDevice As String) As Leg
        For Each oLeg As Leg In Legs
            If oLeg.Device = sDevice Then Return oLeg
        Next
        Return Nothing
    End Function

    Public Function Parties() As List(Of String)
        Dim oList As New List(Of String)
        For Each oLeg As Leg In Legs
            oList.Add(oLeg.Device)
        Next
        Return oList
    End Function
End Class

Public Class Switch
    ' Local connection states, as the driver reads them (Csta.vb GetCstaText "ConnectionState").
    Public Const stIdle As Integer = 0, stInitiated As Integer = 1, stAlerting As Integer = 2, stConnected As Integer = 3, stHeld As Integer = 4
    ' Error causes sent in a ReturnError; the driver shows 12 as InvalidDeviceId, the rest as ErrorN.
    Public Const errInvalidDevice As Integer = 12, errInvalidConnection As Integer = 13, errIncompatibleState As Integer = 14, errNotSupported As Integer = 15
    ' Call event tags inside A0 (Csta.vb evt* constants) and the event causes used with them.
    Public Const evCleared As Integer = &HA3, evDelivered As Integer = &HA4, evEstablished As Integer = &HA7, evHeld As Integer = &HA9, evOriginated As Integer = &HAD, evRetrieved As Integer = &HAF
    Public Const causeNewCall As Integer = 22, causeNormalClearing As Integer = 48, causeNormal As Integer = 78

    Public Extensions As New List(Of Extension)
    Public Lines As New List(Of Integer)
    Public Groups As New List(Of Extension)
    Public Calls As New List(Of PbxCall)
    Public Links As New List(Of Link)
    Public Port As Integer
    ' A link that sends nothing for this many seconds is dropped; the driver's keep-alive comes every 30 s.
    Public SilenceLimit As Integer = 120
    Public Shared Log As Boolean = False
    Public ReadOnly Lock As New Object

    Private m_Listener As TcpListener
    Private m_Running As Boolean
    Private m_NextCall As Integer = 0
    Private m_NextXref As Integer = 0
    Private m_Pending As New List(Of KeyValuePair(Of Link, Tlv))

    Public Sub New(ByVal iPort As Integer)
        Port = iPort
    End Sub

    ' The switch as shipped: extensions 201-206, two trunk lines and one incoming group.
    Public Sub AddDefaults()
        For Each sEntry As String In New String() {"201=Reception", "202=Sales", "203=Support", "204=Accounts", "205=Warehouse", "206=Manager"}
            Extensions.Add(New Extension(Split(sEntry, "=")(0), Split(sEntry, "=")(1)))
        Next
        Lines.Add(1)
        Lines.Add(2)
        Groups.Add(New Extension("600", "Operators"))
    End Sub

    Public Sub Start()
        m_Listener = New TcpListener(IPAddress.Loopback, Port)
        m_Listener.Start()
        Port = CType(m_Listener.LocalEndpoint, IPEndPoint).Port
        m_Running = True
        Dim oAccept As New Thread(AddressOf AcceptLoop)
        oAccept.IsBackground = True
        oAccept.Start()
        Dim oWatch As New Thread(AddressOf Watchdog)
        oWatch.IsBackground = True
        oWatch.Start()
    End Sub

    Public Sub [Stop]()
        m_Running = False
        m_Listener.Stop()
        For Each oLink As Link In LinkList()
            oLink.Close()
        Next
    End Sub

    Private Sub AcceptLoop()
        Do While m_Running
            Try
                Dim oClient As TcpClient = m_Listener.AcceptTcpClient()
                SyncLock Lock
                    Links.Add(New Link(Me, oClient))
                End SyncLock
            Catch ex As Exception
                If m_Running Then Console.WriteLine("accept: " & ex.Message)
            End Try
        Loop
    End Sub

    Private Sub Watchdog()
        Do While m_Running
            Thread.Sleep(5000)
            For Each oLink As Link In LinkList()
                If (Now - oLink.LastHeard).TotalSeconds > SilenceLimit Then
                    Trace("link silent for " & SilenceLimit & " s, dropped")
                    oLink.Close()
                End If
            Next
        Loop
    End Sub

    Private Function LinkList() As List(Of Link)
        SyncLock Lock
            Return New List(Of Link)(Links)
        End SyncLock
    End Function

    Public Shared Sub Trace(ByVal sText As String)
        If Log Then Console.WriteLine(Now.ToString("HH:mm:ss.fff") & " " & sText)
    End Sub

    Public Function FindExtension(ByVal sDevice As String) As Extension
        For Each oExt As Extension In Extensions
            If oExt.Number = sDevice Then Return oExt
        Next
        Return Nothing
    End Function

    ' Extensions, trunk lines ("L0001") and groups can be monitored and snapshot.
    Public Function IsDevice(ByVal sDevice As String) As Boolean
        If FindExtension(sDevice) IsNot Nothing Then Return True
        For Each iLine As Integer In Lines
            If sDevice = "L" & Format(iLine, "0000") Then Return True
        Next
        For Each oGroup As Extension In Groups
            If oGroup.Number = sDevice Then Return True
        Next
        Return False
    End Function

    Public Function NewXref() As Integer
        m_NextXref = m_NextXref Mod 30000 + 1
        Return m_NextXref
    End Function

    Public Function FindCall(ByVal iCall As Integer) As PbxCall
        For Each oCall As PbxCall In Calls
            If oCall.Id = iCall Then Return oCall
        Next
        Return Nothing
    End Function

    Private Function FindLeg(ByVal iCall As Integer, ByVal sDevice As String) As Leg
        Dim oCall As PbxCall = FindCall(iCall)
        If oCall Is Nothing Then Return Nothing
        Return oCall.LegOf(sDevice)
    End Function

    ' A device busy on a call (not held) cannot start another.
    Private Function IsBusy(ByVal sDevice As String) As Boolean
        For Each oCall As PbxCall In Calls
            Dim oLeg As Leg = oCall.LegOf(sDevice)
            If oLeg IsNot Nothing AndAlso oLeg.State <> stHeld AndAlso oLeg.State <> stAlerting Then Return True
        Next
        Return False
    End Function

    '---- call control: each returns 0 or an error cause, and queues its events for FlushEvents ----

    Public Function MakeCall(ByVal sFrom As String, ByVal sTo As String, ByRef oNew As PbxCall) As Integer
        If FindExtension(sFrom) Is Nothing Then Return errInvalidDevice
        Dim oTo As Extension = FindExtension(sTo)
        If oTo Is Nothing OrElse sTo = sFrom Then Return errInvalidDevice
        If IsBusy(sFrom) Or oTo.Dnd Then Return errIncompatibleState
        ' Forwarding to another extension sends the call there.
        If FindExtension(oTo.ForwardTo) IsNot Nothing And oTo.ForwardTo <> sFrom Then sTo = oTo.ForwardTo

        m_NextCall = m_NextCall Mod 30000 + 1
        oNew = New PbxCall
        oNew.Id = m_NextCall
        oNew.Calling = sFrom
        oNew.Called = sTo
        oNew.Legs.Add(New Leg(sFrom, stConnected))
        Calls.Add(oNew)
        CallEvent(evOriginated, oNew, sFrom, causeNewCall, oNew.Parties, True)
        oNew.Legs.Add(New Leg(sTo, stAlerting))
        CallEvent(evDelivered, oNew, sTo, causeNewCall, oNew.Parties, True)
        Return 0
    End Function

    Public Function Answer(ByVal iCall As Integer, ByVal sDevice As String) As Integer
        Dim oLeg As Leg = FindLeg(iCall, sDevice)
        If oLeg Is Nothing Then Return errInvalidConnection
        If oLeg.State <> stAlerting Then Return errIncompatibleState
        oLeg.State = stConnected
        Dim oCall As PbxCall = FindCall(iCall)
        CallEvent(evEstablished, oCall, sDevice, causeNewCall, oCall.Parties, True)
        Return 0
    End Function

    ' The device leaves the call. A call left with one party is over, so that party is cleared too.
    Public Function Clear(ByVal iCall As Integer, ByVal sDevice As String) As Integer
        Dim oLeg As Leg = FindLeg(iCall, sDevice)
        If oLeg Is Nothing Then Return errInvalidConnection
        Dim oCall As PbxCall = FindCall(iCall)
        Dim oParties As List(Of String) = oCall.Parties
        oCall.Legs.Remove(oLeg)
        CallEvent(evCleared, oCall, sDevice, causeNormalClearing, oParties, False)
        If oCall.Legs.Count = 1 Then
            Dim sLast As String = oCall.Legs(0).Device
            oCall.Legs.Clear()
            CallEvent(evCleared, oCall, sLast, causeNormalClearing, oParties, False)
        End If
        If oCall.Legs.Count = 0 Then Calls.Remove(oCall)
        Return 0
    End Function

    Public Function Hold(ByVal iCall As Integer, ByVal sDevice As String) As Integer
        Return ChangeState(iCall, sDevice, stConnected, stHeld, evHeld)
    End Function

    Public Function Retrieve(ByVal iCall As Integer, ByVal sDevice As String) As Integer
        Return ChangeState(iCall, sDevice, stHeld, stConnected, evRetrieved)
    End Function

    Private Function ChangeState(ByVal iCall As Integer, ByVal sDevice As String, ByVal iFrom As Integer, ByVal iTo As Integer, ByVal iEvent As Integer) As Integer
        Dim oLeg As Leg = FindLeg(iCall, sDevice)
        If oLeg Is Nothing Then Return errInvalidConnection
        If oLeg.State <> iFrom Then Return errIncompatibleState
        oLeg.State = iTo
        Dim oCall As PbxCall = FindCall(iCall)
        CallEvent(iEvent, oCall, sDevice, causeNormal, oCall.Parties, False)
        Return 0
    End Function

    ' Digits can only be sent on a connected call.
    Public Function SendDigits(ByVal iCall As Integer, ByVal sDevice As String) As Integer
        Dim oLeg As Leg = FindLeg(iCall, sDevice)
        If oLeg Is Nothing Then Return errInvalidConnection
        If oLeg.State <> stConnected Then Return errIncompatibleState
        Return 0
    End Function

    ' A person at a phone: "call 201 202", "answer 202", "hangup 201", "hold 201", "retrieve 201".
    Public Function Phone(ByVal sVerb As String, ByVal sDevice As String, ByVal sDestination As String) As Integer
        Dim oNew As PbxCall = Nothing
        If LCase(sVerb) = "call" Then Return MakeCall(sDevice, sDestination, oNew)
        For Each oCall As PbxCall In Calls
            Dim oLeg As Leg = oCall.LegOf(sDevice)
            If oLeg Is Nothing Then Continue For
            Select Case LCase(sVerb)
                Case "answer"
                    If oLeg.State = stAlerting Then Return Answer(oCall.Id, sDevice)
                Case "hangup"
                    Return Clear(oCall.Id, sDevice)
                Case "hold"
                    If oLeg.State = stConnected Then Return Hold(oCall.Id, sDevice)
                Case "retrieve"
                    If oLeg.State = stHeld Then Return Retrieve(oCall.Id, sDevice)
            End Select
        Next
        Return errInvalidConnection
    End Function

    ' Kinds as the driver sends them: 10/11 DND (internal/external), 7/8 forward (internal/external).
    Public Function SetFeature(ByVal sDevice As String, ByVal iKind As Integer, ByVal bOn As Boolean, ByVal sDestination As String) As Integer
        Dim oExt As Extension = FindExtension(sDevice)
        If oExt Is Nothing Then Return errInvalidDevice
        Select Case iKind
            Case 10, 11
                oExt.Dnd = bOn
            Case 7, 8
                If bOn And Len(sDestination) = 0 Then Return errInvalidDevice
                oExt.ForwardTo = If(bOn, sDestination, "")
            Case Else
                Return errNotSupported
        End Select
        For Each oLink As Link In Links
            For Each oMon As KeyValuePair(Of Integer, String) In oLink.Monitors
                If oMon.Value = sDevice Then
                    Queue(oLink, oLink.EventReport(oMon.Key, New Tlv(&HA4, Tlv.Int(&HA, iKind), Tlv.Bool(bOn))))
                End If
            Next
        Next
        Return 0
    End Function

    ' The device's connections, each as a connection id and its local state (snapshotDevice).
    Public Function Snapshot(ByVal sDevice As String) As Tlv
        Dim oList As New Tlv(&H30)
        For Each oCall As PbxCall In Calls
            Dim oLeg As Leg = oCall.LegOf(sDevice)
            If oLeg IsNot Nothing Then
                oList.Items.Add(ConnectionTlv(oCall.Id, sDevice))
                oList.Items.Add(Tlv.Int(&H4E, oLeg.State))
            End If
        Next
        Return oList
    End Function

    Public Shared Function DeviceTlv(ByVal sDevice As String) As Tlv
        If Left(sDevice, 1) = "L" Then
            Dim iLine As Integer = Val(Mid(sDevice, 2))
            Dim oTlv As New Tlv(&H81)
            oTlv.Data = New Byte() {1, Asc("1"), CByte(iLine >> 8), CByte(iLine And &HFF)}
            Return oTlv
        End If
        Return Tlv.Str(&H80, sDevice)
    End Function

    ' 6B{80 callId, A1{30{80 device}}}
    Public Shared Function ConnectionTlv(ByVal iCall As Integer, ByVal sDevice As String) As Tlv
        Return New Tlv(&H6B, Tlv.Int(&H80, iCall, 2), New Tlv(&HA1, New Tlv(&H30, DeviceTlv(sDevice))))
    End Function

    ' Queues one call event for every monitor of the parties: the subject's connection, subject,
    ' calling and called device (bNumbers), the receiving device's local state and the cause.
    Private Sub CallEvent(ByVal iEvent As Integer, ByVal oCall As PbxCall, ByVal sSubject As String, ByVal iCause As Integer, ByVal oParties As List(Of String), ByVal bNumbers As Boolean)
        Trace("call " & oCall.Id & " event " & Hex(iEvent) & " subject " & sSubject)
        For Each oLink As Link In Links
            For Each oMon As KeyValuePair(Of Integer, String) In oLink.Monitors
                If Not oParties.Contains(oMon.Value) Then Continue For
                Dim oLeg As Leg = oCall.LegOf(oMon.Value)
                Dim oInfo As New Tlv(iEvent, ConnectionTlv(oCall.Id, sSubject), New Tlv(&H63, New Tlv(&H30, DeviceTlv(sSubject))))
                If bNumbers Then
                    oInfo.Items.Add(New Tlv(&H61, New Tlv(&H30, DeviceTlv(oCall.Calling))))
                    oInfo.Items.Add(New Tlv(&H62, New Tlv(&H30, DeviceTlv(oCall.Called))))
                End If
                oInfo.Items.Add(Tlv.Int(&H4E, If(oLeg Is Nothing, stIdle, oLeg.State)))
                oInfo.Items.Add(Tlv.Int(&HA, iCause))
                Queue(oLink, oLink.EventReport(oMon.Key, New Tlv(&HA0, oInfo)))
            Next
        Next
    End Sub

    Private Sub Queue(ByVal oLink As Link, ByVal oFrame As Tlv)
        m_Pending.Add(New KeyValuePair(Of Link, Tlv)(oLink, oFrame))
    End Sub

    ' Sends the queued events, after the reply to the request that caused them.
    Public Sub FlushEvents()
        Dim oList As New List(Of KeyValuePair(Of Link, Tlv))(m_Pending)
        m_Pending.Clear()
        For Each oItem As KeyValuePair(Of Link, Tlv) In oList
            oItem.Key.Send(oItem.Value)
        Next
    End Sub
End Class

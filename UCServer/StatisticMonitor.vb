''' <summary>
''' Keeps live statistic values for client sessions, along with the user and entity logic that those
''' values and sessions depend on. defStatistic answers GETVALUE, MONITORVALUE and UNMONITORVALUE
''' requests. It does this by finding or creating a StatisticMonitor in the shared StatisticMonitors
''' dictionary, keyed by statistic Id, and by recording each subscribing session in that monitor's
''' SessionMonitors. A monitor's ProcessEvent feeds entity changes into its calculation, and
''' SendNewValue pushes any changed value as an XML event to each subscribed session that still has
''' a host session. defUser moves users between devices and offline states by issuing Set packets,
''' and dbEntity is the XML-backed record whose Value property, filters and clones all of this
''' reads.
''' </summary>
Module Statistics

    ''' <summary>
    ''' Shared across threads and keyed by statistic Id; adds and removes take SyncLock on this
    ''' dictionary, and a monitor is removed only by UNMONITORVALUE once its SessionMonitors count
    ''' reaches zero.
    ''' </summary>
    Public StatisticMonitors As New Generic.Dictionary(Of String, StatisticMonitor)

    Public Class defStatistic
        Inherits defBase

        Public Overrides Function ProcessOther(ByRef Msg As QueueMessage) As Response
            ' Any runtime error below goes to DealError with this method's tag, and Resume Next
            ' continues at the statement after the one that failed; the GoTo EndSub skips the
            ' handler on normal entry.
            On Error GoTo ErrorHandler
            GoTo EndSub
ErrorHandler:
            DealError(Err.Description & "  @  defStatistic.ProcessOther")
            Resume Next
EndSub:
            Dim Statistic As dbEntity
            Dim xResponse As dbPacket
            Dim sStatId As String
            Dim sMonitorId As String
            Dim xMonitor As StatisticMonitor = Nothing

            xResponse = New dbPacket
            ' Every command needs an Id naming a cached statistic entity, so a missing Id or an
            ' unknown statistic fails before the command is read.
            sStatId = Msg.Packet.Value("Id")
            If Len(sStatId) = 0 Then
                Return New Response("FAILURE", "MISSINGPARAMETER")
            End If
            Statistic = gDefStatistic.Cache.GetItem(sStatId)
            If Statistic Is Nothing Then Return New Response("FAILURE", "NOENTITY")

            Select Case UCase(Msg("Command", "", True))
                Case "GETVALUE"
                    ' GETVALUE never creates a monitor, so a statistic with no subscriber answers
                    ' NOTREADY instead of a value.
                    If StatisticMonitors.TryGetValue(sStatId, xMonitor) = False Then
                        Return New Response("FAILURE", "NOTREADY")
                    End If
                    xResponse.Value("Value") = xMonitor.Value
                Case "MONITORVALUE"
                    ' The client may supply its own MonitorId to tag incoming events; when it is
                    ' absent, the statistic Id is used.
                    sMonitorId = Msg.Packet.Value("MonitorId", sStatId)
                    ' Lookup and creation share one lock, so two concurrent subscribers cannot
                    ' both create a monitor and hit a duplicate-key Add; CreateMonitor locks the
                    ' same object again, which Monitor locks allow on the same thread.
                    SyncLock StatisticMonitors
                        If StatisticMonitors.TryGetValue(sStatId, xMonitor) = False Then
                            xMonitor = CreateMonitor(Statistic)
                        End If
                    End SyncLock
                    xResponse.Value("Value") = xMonitor.Value
                    ' There is one entry per session, named Mon plus the session id, so a session
                    ' that subscribes twice just overwrites its MonitorId.
                    xMonitor.SessionMonitors.Value("Mon" & Msg.SessionId) = sMonitorId
                Case "UNMONITORVALUE"
                    If StatisticMonitors.TryGetValue(sStatId, xMonitor) = False Then
                        Return New Response("FAILURE", "NOTREADY")
                    End If
                    ' The session's entry is blanked, and the monitor leaves StatisticMonitors
                    ' only when SessionMonitors.Count is zero afterwards.
                    xMonitor.SessionMonitors.Value("Mon" & Msg.SessionId) = ""
                    If xMonitor.SessionMonitors.Count = 0 Then RemoveMonitor(Statistic)
                    Return New Response("SUCCESS")
                Case "GETHISTORY"
                Case Else
                    Return New Response("FAILURE", "COMMANDNOTSUPPORTED")
            End Select

            Return New Response("SUCCESS", xResponse)
        End Function

        ''' <summary>
        ''' Builds a monitor from the statistic entity's Name, Entity, Calculation, Filter and
        ''' Fields settings, uppercasing the type, calculation and field list so later comparisons
        ''' such as the COUNT case in ProcessEvent match whatever case was stored.
        ''' </summary>
        Private Function CreateMonitor(entStat As dbEntity)
            On Error GoTo ErrorHandler
            GoTo EndSub
ErrorHandler:
            DealError(Err.Description & "  @  defStatistic.CreateMonitor")
            Resume Next
EndSub:
            Dim xMon As StatisticMonitor = New StatisticMonitor
            Dim Msg As QueueMessage = New QueueMessage

            xMon.Name = entStat("Name")
            xMon.EntityType = UCase(entStat("Entity"))
            xMon.Calculation = UCase(entStat("Calculation"))
            xMon.StatisticId = entStat.Id
            xMon.Filter = CType(entStat, dbPacket)("Filter", False)
            ' A statistic without a Filter gets one holding All, the entry TestFilter returns True
            ' on at once.
            If xMon.Filter Is Nothing Then xMon.Filter = New dbPacket("Filter", "All=1")
            xMon.Fields = UCase(Database.BuildSqlFields(CType(entStat, dbPacket)("Fields", False), "", "", False))
            ' Initialize runs before the Add below, so a monitor found in the dictionary has
            ' already been initialized.
            xMon.Initialize(entStat)
            SyncLock StatisticMonitors
                StatisticMonitors.Add(xMon.StatisticId, xMon)
            End SyncLock
            Return xMon
        End Function


        ''' <summary>
        ''' Removes by the statistic entity's Id, the same key CreateMonitor adds under.
        ''' </summary>
        Private Sub RemoveMonitor(entStat As dbEntity)
            On Error GoTo ErrorHandler
            GoTo EndSub
ErrorHandler:
            DealError(Err.Description & "  @  defStatistic.RemoveMonitor")
            Resume Next
EndSub:
            SyncLock StatisticMonitors
                StatisticMonitors.Remove(entStat.Id)
            End SyncLock
        End Sub
    End Class


    ''' <summary>
    ''' One live calculation for one statistic, holding the current Value and the sessions to notify
    ''' when that value changes.
    ''' </summary>
    Friend Class StatisticMonitor
        Public StatisticId As String = ""
        Public Name As String = ""
        Public Value As Object = Nothing
        Public Filter As dbPacket = Nothing
        Public Fields As String = ""
        Public History As New dbPacket("History")

        Public EntityType As String = ""
        Public Calculation As String = ""
        ''' <summary>
        ''' Sub-packets named Mon plus a session id, whose text is that session's MonitorId.
        ''' </summary>
        Public SessionMonitors As New dbPacket("Monitors")

        ''' <summary>
        ''' Comma-terminated list of counted entity ids, such as "A1,B2," for two entities.
        ''' </summary>
        Private m_Ids As String = ""
        Private m_CountIds As String = ""

        Public Sub ProcessEvent(sCommand As String, Entity As dbEntity, sFields As String)
            On Error GoTo ErrorHandler
            GoTo EndSub
ErrorHandler:
            DealError(Err.Description & "  @  StatisticMonitor.ProcessEvent")
            Resume Next
EndSub:
            ' Only the COUNT calculation is dispatched; any other Calculation value leaves the
            ' monitor unchanged.
            Select Case Calculation
                Case "COUNT"
                    ProcessCount(sCommand, Entity, sFields)
            End Select
        End Sub

        Public Sub ProcessCount(sCommand As String, Entity As dbEntity, sFields As String)
            On Error GoTo ErrorHandler
            GoTo EndSub
ErrorHandler:
            DealError(Err.Description & "  @  StatisticMonitor.ProcessCount")
            Resume Next
EndSub:
            Dim nCount As Integer
            Dim sItem As String

            ' Every event except REMOVE adds the entity's id once, and the duplicate test ignores
            ' case. Example: m_Ids "A1," plus an event for "B2" gives "A1,B2,", and a later REMOVE
            ' for "A1" leaves "B2,".
            sItem = Entity.Id
            If sCommand = "REMOVE" Then
                m_Ids = Replace(m_Ids, sItem & ",", "")
            ElseIf InStr(m_Ids, sItem & ",", CompareMethod.Text) = 0 Then
                m_Ids = m_Ids & sItem & ","
            End If

            ' The count is taken from the commas in m_Ids and sent only when it differs from the
            ' stored Value, so repeated events for an already listed entity send nothing.
            nCount = Occur(m_Ids, ",")
            If nCount <> Value Then SendNewValue(nCount)
        End Sub

        Public Sub SendNewValue(oValue As Object)
            On Error GoTo ErrorHandler
            GoTo EndSub
ErrorHandler:
            DealError(Err.Description & "  @  StatisticMonitor.SendNewValue")
            Resume Next
EndSub:
            Dim Packet As dbPacket
            Dim Sess As ServerTcpSession
            Dim sMonId As String = ""
            Dim xSubMon As dbPacket
            ' Value is stored before sending so the next ProcessCount comparison sees the new
            ' count.
            Value = oValue
            Packet = New dbPacket("Packet")
            Packet.Attribute("type") = "Event"
            Packet.Value("Value") = Value
            Packet.Value("ValueName") = Name
            Packet.Value("Event") = "UPDATEVALUE"
            Packet.Value("Entity") = "STATISTIC"
            Packet.Value("Id") = StatisticId
            ' The same packet is reused for each subscriber, with MonitorId overwritten by that
            ' session's own id before each send.
            For Each xSubMon In SessionMonitors.SubPackets
                ' Mid from position 4 strips the three-letter Mon prefix that MONITORVALUE added,
                ' leaving the session id; sessions whose entity has no HostSession are skipped.
                sMonId = Mid(xSubMon.Name, 4)
                Sess = gDefSession.GetEntity(sMonId).HostSession
                If Sess Is Nothing = False Then
                    Packet.Value("MonitorId") = xSubMon.ToString()
                    Sess.Send(Packet.OuterXml)
                End If
            Next
        End Sub
    End Class

End Module

''' <summary>
''' Handles the user commands DEVICELOGIN and DEVICELOGOUT, and resets users to offline when their
''' TCP session closes or the server starts, all by building Set packets for ProcessSet or the
''' queue.
''' </summary>
Class defUser
    Inherits defBase

    Public Overrides Function ProcessOther(ByRef Msg As QueueMessage) As Response
        On Error GoTo ErrorHandler
        GoTo EndSub
ErrorHandler:
        DealError(Err.Description & "  @  def.ProcessOther")
        Resume Next
EndSub:
        Dim sDevId As String
        Dim sId As String
        Dim xUser As dbEntity
        Dim xDev As dbEntity
        Dim MsgSet As QueueMessage

        sId = Msg.Packet.Value("Id")
        If Len(sId) = 0 Then Return New Response("FAILURE", "MISSINGPARAMETER")

        Select Case UCase(Msg("Command", "", True))
            Case "DEVICELOGIN"

                xUser = gDefUser.Cache.GetItem(sId)
                ' A user already on a device is logged out of it first through this same method,
                ' so the old device goes OFFLINE before the new one is claimed.
                sDevId = xUser("DeviceId")

                'log off the current device.
                If Len(sDevId) > 0 Then
                    gDefUser.ProcessOther(New QueueMessage("<Packet><Command>DeviceLogout</Command><Id>" & XmlText(sId) & "</Id></Packet>"))
                End If

                sDevId = Msg.Packet.Value("DeviceId")
                xDev = gDefDevice.Cache.GetItem(sDevId)
                ' These checks come after the logout above, so a failed login still leaves the
                ' user logged out of the previous device.
                If Len(sDevId) = 0 Then Return New Response("FAILURE", "NODATA")
                If xDev Is Nothing Then Return New Response("FAILURE", "NOENTITY")
                DeviceStateChanged(sDevId)
                ' The device becomes AVAILABLE, then the user takes the device's State, and
                ' finally the user records the device's ShortName as CurrentTel and its Id as
                ' DeviceId.
                gDefDevice.ProcessSet(New QueueMessage("<Packet><Id>" & XmlText(sDevId) & "</Id><Values><UserState>AVAILABLE</UserState></Values></Packet>"))
                ProcessSet(New QueueMessage("<Packet><Id>" & XmlText(sId) & "</Id><Values><State>" & XmlText(xDev("State")) & "</State></Values></Packet>"))
                MsgSet = New QueueMessage("<Packet><Id>" & XmlText(sId) & "</Id><Values><CurrentTel>" & XmlText(xDev("ShortName")) & "</CurrentTel><DeviceId>" & XmlText(sDevId) & "</DeviceId><UserState>AVAILABLE</UserState></Values></Packet>")
                ' Only this last Set carries the caller's TcpSession, so its response is the one
                ' returned to the requester; the earlier internal Sets have none.
                MsgSet.m_TcpSession = Msg.m_TcpSession
                Return ProcessSet(MsgSet)

            Case "DEVICELOGOUT"

                xUser = gDefUser.Cache.GetItem(sId)

                sDevId = xUser("DeviceId")
                ' Logout clears the device side first, then restores the user's CurrentTel to
                ' their Mobile, writes the literal NULL to DeviceId, and sets State to OFFLINE in
                ' a separate Set.
                If Len(sDevId) > 0 Then gDefDevice.ProcessSet(New QueueMessage("<Packet><Id>" & XmlText(sDevId) & "</Id><Values><UserState>OFFLINE</UserState><AbsenceText></AbsenceText></Values></Packet>"))
                ProcessSet(New QueueMessage("<Packet><Id>" & XmlText(sId) & "</Id><Values><CurrentTel>" & XmlText(xUser("Mobile")) & "</CurrentTel><DeviceId>NULL</DeviceId></Values></Packet>"))
                ProcessSet(New QueueMessage("<Packet><Id>" & XmlText(sId) & "</Id><Values><State>OFFLINE</State><AbsenceText></AbsenceText></Values></Packet>"))
                Return New Response("SUCCESS")

            Case Else
                Return New Response("FAILURE", "COMMANDNOTSUPPORTED")
        End Select

        Return New Response("SUCCESS")
    End Function

    ''' <summary>
    ''' Escapes XML special characters, with Nothing becoming an empty string, so ids and names can
    ''' be spliced into the hand-built packet strings.
    ''' </summary>
    Private Shared Function XmlText(v As Object) As String
        Return System.Security.SecurityElement.Escape(Convert.ToString(v))
    End Function

    Public Overrides Sub RemoveHostSession(ByRef Sess As ServerTcpSession)
        On Error GoTo ErrorHandler
        GoTo EndSub
ErrorHandler:
        DealError(Err.Description & "  @  RemoveHostSession")
        Resume Next
EndSub:
        Dim sUserId As String
        Dim entUser As dbEntity
        Dim Msg As QueueMessage

        ' Runs when a user's host session goes away: the user gets the same offline values as
        ' DEVICELOGOUT in one Set, but no device is touched, and the base class cleanup runs last.
        sUserId = Sess.m_Session("UserId")
        entUser = gDefUser.Cache.GetItem(sUserId)
        If Len(sUserId) > 0 Then
            Msg = New QueueMessage("<Packet><Id>" & XmlText(sUserId) & "</Id><Values><CurrentTel>" & XmlText(entUser("Mobile")) & "</CurrentTel><DeviceId>NULL</DeviceId><UserState>OFFLINE</UserState><AbsenceText></AbsenceText></Values></Packet>")
            ProcessSet(Msg)
        End If

        MyBase.RemoveHostSession(Sess)
    End Sub

    Public Overrides Sub Init()
        On Error GoTo ErrorHandler
        GoTo EndSub
ErrorHandler:
        DealError(Err.Description & "  @  Init")
        Resume Next
EndSub:
        Dim Entity As dbEntity
        ' At startup every cached user is queued for a Set back to offline with no device, so no
        ' user starts out marked as on a device; QuickCommand hands these to the queue instead of
        ' calling ProcessSet directly.
        For Each Entity In gDefUser.Cache.m_Dictionary.Values
            Queue.QuickCommand("Set", "<Entity>User</Entity><Id>" & XmlText(Entity.Id) & "</Id><Values><CurrentTel>" & XmlText(Entity("Mobile")) & "</CurrentTel><DeviceId>NULL</DeviceId><State>OFFLINE</State><UserState>OFFLINE</UserState><AbsenceText></AbsenceText></Values>", Nothing)
        Next
    End Sub

End Class

''' <summary>
''' A dbPacket record that keeps HostId, HostSession and State in fields outside its XML and routes
''' those names through its Value property.
''' </summary>
Class dbEntity
    Inherits dbPacket

    Public HostId As String
    Public HostSession As ServerTcpSession

    Public State As String

    Private m_Type As String

    Public Sub New(sType As String, Optional xEntity As dbPacket = Nothing)
        On Error GoTo ErrorHandler
        GoTo EndSub
ErrorHandler:
        DealError(Err.Description & "  @  dbEntity.New")
        Resume Next
EndSub:
        m_Type = sType
        ' With no source packet, a bare element named sType is created; otherwise the source XML
        ' is cloned and renamed, so the new entity does not share nodes with the source.
        If xEntity Is Nothing OrElse xEntity.XmlElement("") Is Nothing Then
            m_xNode = XmlHelper.CreateElement(sType)
        Else
            m_xNode = xEntity.XmlElement("").Clone()
            Rename(sType)
        End If
        ' An entity without an Id gets a new one from GetGuid. State is then moved out of the XML:
        ' it is read with UNKNOWN as the default, kept in the State field and blanked in the
        ' packet.
        If Len(Me("Id", "")) = 0 Then Me("Id") = GetGuid(False)
        State = MyBase.Value("State", "UNKNOWN")
        MyBase.Value("State") = ""
    End Sub

    Public Sub New(sType As String, Row As System.Data.DataRow)
        MyBase.New(sType)
        m_Type = sType
        On Error GoTo ErrorHandler
        GoTo EndSub
ErrorHandler:
        DealError(Err.Description & "  @  dbEntity.New2")
        Resume Next
EndSub:
        Dim sSettings As String = ""
        Dim Col As System.Data.DataColumn
        With Row.Table
            ' A non-empty Settings column is parsed as the entity's whole XML and renamed to
            ' sType; every other column is then written over it as a value, so a column wins over
            ' a setting with the same name.
            If .Columns.Contains("Settings") Then sSettings = Row("Settings") & ""
            If Len(sSettings) > 0 Then
                m_xNode = XmlHelper.StringToElement(sSettings)
                Rename(sType)
            End If
            For Each Col In .Columns
                If UCase(Col.ColumnName) = "SETTINGS" Then Continue For
                Me.Value(Col.ColumnName) = Row(Col.ColumnName)
            Next
        End With

        State = "UNKNOWN"
    End Sub

    Public Sub New(sType As String, Rdr As System.Data.SqlClient.SqlDataReader)
        MyBase.New(sType)
        m_Type = sType
        On Error GoTo ErrorHandler
        GoTo EndSub
ErrorHandler:
        DealError(Err.Description & "  @  dbEntity.New3")
        Resume Next
EndSub:
        Dim dwThis As Integer
        Dim sSettings As String
        Dim oPack As dbPacket
        For dwThis = 0 To Rdr.FieldCount - 1
            If Rdr.GetName(dwThis).ToUpper() = "SETTINGS" Then
                sSettings = Rdr.GetValue(dwThis).ToString & ""
                If Len(sSettings) > 0 Then
                    ' Here the Settings XML is split into sub-packets that are appended to the
                    ' entity instead of replacing its node, and every other column becomes a
                    ' value.
                    For Each oPack In UCDatabase.StringToPacket(sSettings).SubPackets
                        Me.Append(oPack)
                    Next
                End If
            Else
                Me.Value(Rdr.GetName(dwThis)) = Rdr.GetValue(dwThis)
            End If
        Next
        State = "UNKNOWN"
    End Sub


    Public Overrides Function Equals(_Entity As Object) As Boolean
        On Error GoTo ErrorHandler
        GoTo EndSub
ErrorHandler:
        DealError(Err.Description & "  @  dbEntity.Equals")
        Resume Next
EndSub:
        ' Two entities are equal when they are the same object or share an Id, whatever their
        ' other values.
        If _Entity Is Me Then Return True
        If Id = _Entity.Id Then Return True
        Return False
    End Function

    Public ReadOnly Property ClassType As String
        Get
            On Error GoTo ErrorHandler
            GoTo EndSub
ErrorHandler:
            DealError(Err.Description & "  @  dbEntity.ClassType")
            Resume Next
EndSub:
            Return UCase(Me("ClassType", ""))
        End Get
    End Property

    Default Public Shadows Property Value(sField As String, Optional oDefaultOrForce As Object = Nothing) As Object
        Get
            ' Names are compared uppercased, and these five names never reach the XML.
            ' HOSTSESSIONID returns an empty string unless HostSession is set, valid and has a
            ' session.
            Select Case UCase(sField)
                Case "HOSTID"
                    Return HostId
                Case "HOSTSESSIONID"
                    If HostSession Is Nothing Then Return ""
                    If Not HostSession.Valid Then Return ""
                    If HostSession.m_Session Is Nothing Then Return ""
                    Return HostSession.m_Session.Id
                Case "HOSTSESSIONIP"
                    If HostSession Is Nothing Then Return ""
                    If Not HostSession.Valid Then Return ""
                    Return ""
                Case "STATE"
                    Return State
                Case "CONTACTID"
                    Return ""
                Case Else
                    Return MyBase.Value(sField, oDefaultOrForce)
            End Select
        End Get
        Set(value As Object)
            ' Setting HOSTSESSIONID, HOSTSESSIONIP or CONTACTID does nothing; HOSTID and STATE go
            ' to their fields and every other name goes to the packet.
            Select Case UCase(sField)
                Case "HOSTID"
                    HostId = value
                Case "HOSTSESSIONID"
                Case "HOSTSESSIONIP"
                Case "CONTACTID"
                Case "STATE"
                    State = value
                Case Else
                    MyBase.Value(sField, oDefaultOrForce) = value
            End Select

        End Set
    End Property

    ' Callers read and write an entity's values through Item as well (defBase, dbEntityArray).
    Public Shadows Property Item(sField As String, Optional oDefaultOrForce As Object = Nothing) As Object
        Get
            ' Forwards to Value so reads and writes through Item get the same field handling.
            Return Value(sField, oDefaultOrForce)
        End Get
        Set(value As Object)
            Me.Value(sField, oDefaultOrForce) = value
        End Set
    End Property

    Public Function Valid() As Boolean
        On Error GoTo ErrorHandler
        GoTo EndSub
ErrorHandler:
        DealError(Err.Description & "  @  dbEntity.Valid")
        Resume Next
EndSub:
        ' An entity counts as valid only when it has a non-empty Id.
        Return Len(Id) > 0
    End Function

    ' Returns TRUE if the Entity matches the filter.
    ' Filters are stored in packets where the esists a sub-packet for each attribute-value pair.
    Public Function TestFilter(xFilter As dbPacket, bDefaultIsMatch As Boolean) As Boolean
        On Error GoTo ErrorHandler
        GoTo EndSub
ErrorHandler:

        DealError(Err.Description & "  @  dbEntity.TestFilter")
        Resume Next
EndSub:
        Dim xPacket As dbPacket
        Dim TestPass As String = ""
        Dim TestFail As String = ""
        Dim EntityValue As String
        Dim MatchName As String
        ' A missing filter matches nothing, while a filter with an All sub-packet matches
        ' everything.
        If xFilter Is Nothing Then Return False
        If xFilter.HasSubPacket("All") Then Return True
        For Each xPacket In xFilter.SubPackets
            ' TestPass collects names still waiting for a match and TestFail collects names
            ' already matched, so sub-packets sharing a name are alternatives and different names
            ' must all match. Example: for filter State=IDLE, State=BUSY, Type=A against State
            ' BUSY and Type A, IDLE adds <STATE> to TestPass, BUSY removes it and lists it in
            ' TestFail, Type matches, TestPass ends empty, and the result is True.
            MatchName = UCase("<" & xPacket.Name & ">")
            ' When the entity lacks the field, bDefaultIsMatch makes the default the filter's own
            ' value so it matches; otherwise the text x@~ is used so it does not.
            EntityValue = UCase(Me.Value(xPacket.Name, IIf(bDefaultIsMatch, xPacket.ToString(), "x@~")))
            If InStr(TestFail, MatchName) > 0 Then Continue For
            ' Names ending in ID match when the entity's value appears anywhere in the filter
            ' text, ignoring case, so one sub-packet can hold several ids; an empty entity value
            ' never matches.
            If UCase(Right(xPacket.Name, 2)) = "ID" Then
                ' If its an ID and ANY ID matches then its deemed to match.  ID is comprised of DomainId and module:EntitieId
                If Len(EntityValue) > 0 AndAlso InStr(xPacket.ToString(), EntityValue, CompareMethod.Text) <> 0 Then
                    TestPass = Replace(TestPass, MatchName, "", , , CompareMethod.Text)
                    TestFail &= MatchName
                Else
                    TestPass &= MatchName
                End If
            Else
                ' Other names need the whole text to be equal, ignoring case.
                If UCase(xPacket.ToString()) = EntityValue Then
                    TestPass = Replace(TestPass, MatchName, "", , , CompareMethod.Text)
                    TestFail &= MatchName
                Else
                    If InStr(TestPass, MatchName) = 0 Then TestPass &= MatchName
                End If
            End If
        Next
        Return Len(TestPass) = 0
    End Function


    Public Shadows Function Clone() As dbEntity
        On Error GoTo ErrorHandler
        GoTo EndSub
ErrorHandler:
        DealError(Err.Description & "  @  dbPacket.Clone")
        Resume Next
EndSub:
        ' The XML is cloned through the first constructor; HostSession, HostId and State live
        ' outside the XML and are copied by hand, the session by reference.
        Dim NewEntity As New dbEntity(m_Type, Me)
        NewEntity.HostSession = HostSession
        NewEntity.HostId = HostId
        NewEntity.State = State
        Return NewEntity
    End Function

End Class

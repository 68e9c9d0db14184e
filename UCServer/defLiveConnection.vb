Option Strict Off

Imports Microsoft.Win32
Imports System.Math

#Region "Live Connections"
Friend Class defLiveConnection
	Inherits defLive

    ''' <summary>
    ''' Detaches a connection from its call. When no other cached connection is on the call, it adds
    ''' the time spent in the last state, commits the call and sends a delete for it.
    ''' </summary>
    Public Sub RemoveCallConnection(ByVal entConn As dbEntity, ByVal entCall As dbEntity)

        ' Any failing statement is logged and execution resumes at the next one, so the method
        ' carries on with whatever values were set so far. L1 jumps past the handler on normal
        ' entry.
        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  RemoveCallConnection")
        Resume Next
L1:

        entConn.Value("CallId") = ""

        ' CallId was cleared on this connection first, so it can no longer match itself. An empty
        ' result means no other cached connection still belongs to the call.
        If Cache.GetItem(New dbFilter("CallId", entCall.Id)) Is Nothing Then
            'This is the last (only) connection attatched to this call
            Dim sLastState As String = entCall.State
            Dim dtState As Date = entCall.Value("_StateTime", Now())
            If Len(sLastState) Then
                'Keep a track of how long it spends in which state...
                If InStr(",RINGING,CONNECTED,OTHER,HELD", sLastState, CompareMethod.Text) > 0 Then
                    entCall.Value("Duration" & sLastState, True) = DateDiff("s", dtState, Now) + entCall.Value("Duration" & sLastState, 0)
                End If
            End If

            ' A call without _Valid is flagged Deleted rather than left in place.
            If entCall.HasValue("_Valid") = False Then '... stops a weird state when call is added AFTER disconnected
                ' No need to set State=IDLE as its being deleted...
                entCall.Value("Deleted") = "1"
            End If
            entCall.Remove("AcdGroup")
            entCall.Value("HostRecordingId") = ""

            'The record remains in the DB until history is cleared
            gDefCall.Commit(entCall)

            Dim Msg As New QueueMessage
            Msg.m_TcpSession = Nothing ' themed - ensure this gets distributed
            Msg.Packet = New dbPacket("Packet", "NoChildren=1")
            Msg.SubPacket("Filter") = New dbFilter("Id", entCall.Id)
            gDefCall.ProcessDelete(Msg)

        End If

    End Sub

    ''' <summary>
    ''' Removes the connection named by the message Id. It stores its total duration, keeps its call
    ''' link for history when _Valid, deletes it, then updates the call and refreshes the device
    ''' state.
    ''' </summary>
    Public Overrides Sub EventRemove(ByRef Msg As QueueMessage)

        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  EventRemove")
        Resume Next
L1:

        ' "@@@" marks a missing Id so it is not confused with an empty one.
        Dim sConnId As String = Msg("Id", "@@@", False)
        Dim entConn As dbEntity = Nothing
        If sConnId <> "@@@" Then
            entConn = Cache.GetItem(sConnId)
        End If
        If entConn Is Nothing Then
            sConnId = Msg("Id", "@@@", False)
            entConn = Cache.GetItem(sConnId)
            If entConn Is Nothing Then Exit Sub '...is it a duplicate
        End If

        Dim sDeviceId As String = entConn.Value("DeviceId")
        Dim entDevice As dbEntity = gDefDevice.Cache.GetItem(sDeviceId)
        Dim sMappedId As String = If(entDevice Is Nothing, "", entDevice.Value("_MappedId"))
        ' Captured before CallId is cleared below. All later call lookups in this method use this
        ' copy.
        Dim sCallId As String = entConn.Value("CallId")

        'Update the duration
        entConn.Value("DurationTotal", True) = entConn.Value("DurationTotal", DateDiff("s", entConn.Value("Start", Now), Now))
        entConn.Value("TrunkId") = ""
        entConn.Value("HostCallId") = ""
        entConn.Remove("AcdGroup")

        ' Keep this until end of call in calls history
        If entConn.HasValue("_Valid") Then
            ' The call link survives in CallHistoryId after CallId is cleared, so the connection
            ' still shows in the call's history.
            entConn.Value("CallHistoryId") = sCallId
            entConn.Value("CallId") = ""
            entConn.Value("LastState") = ""
            entConn.Value("Custom") = ""
            Commit(entConn)
        End If

        Dim Message As New QueueMessage
        Message.m_TcpSession = Msg.m_TcpSession ' themed - ensure this gets distributed
        Message.Packet = New dbPacket("Packet")
        Message.SubPacket("Filter") = New dbFilter("Id", entConn.Id)
        ProcessDelete(Message)

        Dim entCall As dbEntity = gDefCall.Cache.GetItem(sCallId)
        ' A connection without a call leaves no call to update.
        If entCall IsNot Nothing Then
            Dim dtStart As Date = entCall.Value("Start", Now)
            Dim dtFinish As Date = entCall.Value("Finish", Now)
            ' Uses Finish when set, otherwise now. E.g. Start 10:00:00 with no Finish, taken at
            ' 10:03:20, gives 200.
            entCall.Value("DurationTotal", True) = DateDiff("s", dtStart, dtFinish)

            ' Checked after this connection's delete request. If any cached connection still carries
            ' this CallId, the call is kept and only flagged in the Else branch.
            If Cache.GetItem(New dbFilter("CallId", sCallId)) Is Nothing Then
                'This is the last (only) connection attatched to this call
                Dim sLastState As String = entCall.State
                ' Falls back to the call start when no state time was recorded.
                dtStart = entCall.Value("_StateTime", dtStart)
                If Len(sLastState) Then
                    'Keep a track of how long it spends in which state...
                    If InStr(",RINGING,CONNECTED,OTHER,HELD", sLastState, CompareMethod.Text) > 0 Then
                        entCall.Value("Duration" & sLastState, True) = DateDiff("s", dtStart, Now) + entCall.Value("Duration" & sLastState, 0)
                    End If
                End If

                If entCall.HasValue("_Valid") = False Then '... stops a weird state when call is added AFTER disconnected
                    ' No need to set State=IDLE as its being deleted...
                    entCall.Value("Deleted") = "1"
                End If
                entCall.Remove("AcdGroup")
                entCall.Value("HostRecordingId") = ""

                'The record remains in the DB until history is cleared
                gDefCall.Commit(entCall)

                Message = New QueueMessage
                Message.m_TcpSession = Msg.m_TcpSession ' themed - ensure this gets distributed
                Message.Packet = New dbPacket("Packet", "NoChildren=1")
                Message.SubPacket("Filter") = New dbFilter("Id", entCall.Id)
                gDefCall.ProcessDelete(Message)

            Else
                'this connection realeased within the same second as this one
                entCall.Value("_UsedConn") = "1"

                ' Ensure Trunk Ended isn't written twice
                If entDevice IsNot Nothing AndAlso entDevice.ClassType = "DT" Then
                    entCall.Value("Trunk") = ""
                End If

            End If
        End If

        ' Device state is refreshed only when the connection had a device.
        If entDevice IsNot Nothing Then
            DeviceStateChanged(entDevice.Id)
        End If

    End Sub

    ''' <summary>
    ''' A connection that a host sets or adds in a live state (one not empty, UNKNOWN, DISCONNECTED,
    ''' COMPLETED or CLEARED) is _Valid, and so is its call: EventRemove then keeps both in history.
    ''' </summary>
    Public Overrides Sub ProcessCustom(sCommand As String, ByRef Msg As QueueMessage)

        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  defLiveConnection.ProcessCustom")
        Resume Next
L1:

        Dim entConn As dbEntity = Nothing
        ' A host's ContactTel (with the EquipmentId sent or already held) gives the connection its
        ' Contact and the UserId on that number, before the values are applied and distributed.
        If (sCommand = "PRESET" Or sCommand = "PRECREATE") AndAlso Msg.HasValue("Values\ContactTel") AndAlso Not Msg.HasValue("Values\Contact") Then
            Dim sTel As String = Msg("Values\ContactTel")
            Dim sUserId As String = ""
            Dim sEquipmentId As String = Msg("Values\EquipmentId")
            Dim entOld As dbEntity = Cache.GetItem(Msg.Packet.Id)
            If entOld IsNot Nothing AndAlso Len(sEquipmentId) = 0 Then sEquipmentId = entOld.Value("EquipmentId")
            Msg.SubPacket("Values").Append(ContactEquipment(sTel, gDefEquipment.Cache.GetItem(sEquipmentId), sUserId, False).Clone("Contact"))
            If Len(sUserId) Then Msg("Values\UserId") = sUserId
        End If
        If sCommand = "SET" Or sCommand = "CREATE" Then entConn = Cache.GetItem(Msg.Packet.Id)
        If entConn IsNot Nothing AndAlso InStr(",,UNKNOWN,DISCONNECTED,COMPLETED,CLEARED,", "," & UCase(entConn.State) & ",") = 0 Then
            entConn.Value("_Valid") = "1"
            Dim entCall As dbEntity = gDefCall.Cache.GetItem(entConn.Value("CallId"))
            If entCall IsNot Nothing Then entCall.Value("_Valid") = "1"
        End If
        MyBase.ProcessCustom(sCommand, Msg)

    End Sub

    ''' <summary>
    ''' Does nothing when no address books are cached. Otherwise it asks them, via SEARCHTEL, to
    ''' search the number for this contact.
    ''' </summary>
    Public Sub OfferToAddressBooks(ByVal sTel As String, ByVal xContact As dbPacket)

        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  OfferToAddressBooks")
        Resume Next
L1:

        'Is there anything to edit/override the contact?
        If gDefAddressBook.Cache.Count = 0 Then Exit Sub

        Dim Msg As New QueueMessage
        Msg.Packet.Value("Tel") = sTel
        Msg.Packet.Value("ContactId") = xContact.Id

        gDefAddressBook.ProcessCustom("SEARCHTEL", Msg)

    End Sub

    ''' <summary>
    ''' Returns the contact for a number and rewrites the ByRef values. sTel becomes the device
    ''' ShortName on a DDI match, or empty for a DT device, and sUserId gets the Id of the user on
    ''' that device. With bExternalOnly set, only DDI matches count, no device is created, and
    ''' Nothing is returned when none is found.
    ''' </summary>
    Public Function ContactEquipment(ByRef sTel As String, ByRef entEquip As dbEntity, ByRef sUserId As String, ByVal bExternalOnly As Boolean) As dbPacket

        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  ContactEquipment")
        Resume Next
L1:

        'get the contact device
        Dim xUser As dbEntity = Nothing
        Dim entDevice As dbEntity = gDefDevice.Cache.GetItem(New dbFilter("DDI=" & sTel & ",EquipmentId=" & entEquip.Id))

        If entDevice IsNot Nothing Then
            sTel = entDevice.Value("ShortName")
        Else
            If bExternalOnly = False Then
                entDevice = gDefDevice.Cache.GetItem(New dbFilter("ShortName=" & sTel & ",EquipmentId=" & entEquip.Id))
            End If
        End If

        ' With more than one equipment and no match above, the search is repeated across all of them.
        If entDevice Is Nothing AndAlso gDefEquipment.Cache.Count > 1 Then
            ' Try just number only - across all equipment
            entDevice = gDefDevice.Cache.GetItem(New dbFilter("DDI=" & sTel))
            If entDevice IsNot Nothing Then
                sTel = entDevice.Value("ShortName")
            Else
                If bExternalOnly = False Then
                    entDevice = gDefDevice.Cache.GetItem(New dbFilter("ShortName=" & sTel))
                End If
            End If
        End If

        If entDevice IsNot Nothing Then

            ' DT devices yield no contact.
            If entDevice("ClassType") = "DT" Then
                sTel = ""
                Return Nothing
            End If

            xUser = gDefUser.Cache.GetItem(New dbFilter("DeviceId", entDevice.Id))
            If xUser IsNot Nothing Then
                sUserId = xUser.Id
            End If

        Else

            If bExternalOnly Then Return Nothing '...reaches here only if AllocateTel has been attempted

            sUserId = ""
            ' A missing device is created only for EP equipment with AutoDevices set. It gets
            ' class DU and the number as ShortName.
            If entEquip.ClassType = "EP" Then
                If IsTrue(entEquip.Value("AutoDevices", "0")) Then
                    Dim Msg As New QueueMessage("<Packet><Values>" & _
                                                "<ClassType>DU</ClassType>" & _
                                                "<ShortName>" & sTel & "</ShortName>" & _
                                                "<EquipmentId>" & entEquip.Id & "</EquipmentId>" & _
                                                "<Name>" & QT("Unknown", False, "", "") & "</Name>" & _
                                                "</Values></Packet>")
                    ' The new device is fetched from the cache by the Id in the create response.
                    Dim sId As String = gDefDevice.ProcessCreate(Msg).Packet.Value("Id")
                    entDevice = gDefDevice.Cache.GetItem(sId)
                End If
            End If

        End If

        Dim cStmt As String
        Dim sContactId As String = ""
        Dim xContact As dbPacket
        If xUser IsNot Nothing Then
            'Pick up the user contact id including the 'Unknown'
            xContact = Database.dbQuickSql("select * from Contact where ForeignId='" & xUser.Id & "' and DirectoryId='" & LocalEnterpriseId & "'")
            If xContact Is Nothing Then
                'Doesn't appear to exist, so add it...
                sContactId = GetGuid(False)
                cStmt = "insert into Contact(Id, Tel, Name, ClassType, ForeignId, DirectoryId) VALUES ('" & sContactId & "','" & _
                                                                                                      Database.dbSafe(sTel) & "','" & _
                                                                                                      Database.dbSafe(xUser.Value("Name")) & "',"
                cStmt = cStmt & "'CU','" & xUser.Id & "','" & LocalEnterpriseId & "')"
                Database.dbQuickSql(cStmt)
                ' Read back after the insert so the returned packet holds the stored row.
                xContact = Database.dbQuickSql("select * from Contact where ForeignId='" & xUser.Id & "' and DirectoryId='" & LocalEnterpriseId & "'")
            Else
                sContactId = xContact.Value("Id")
                'Make sure the name hasn't changed...
                If xContact.Value("Name") <> xUser.Value("Name") Then
                    Database.dbQuickSql("update Contact set Name = '" & Database.dbSafe(xUser.Value("Name")) & "' where Id=cast('" & sContactId & "' as uniqueidentifier)")
                    xContact.Value("Name") = xUser.Value("Name")
                End If
            End If
            'Work out the displayname (as only the TEL can be passed in the packet)
            xContact.Value("Tel") = sTel
            xContact.Value("DisplayTel") = sTel
            xContact.Value("DisplayName") = xContact.Value("Name")
            Return xContact
        End If

        ' Used as the directory only when no equipment is given.
        Dim sDirectoryId As String = Guids.UnknownDirId
        If entEquip IsNot Nothing Then
            sDirectoryId = entEquip.Id
        End If
        ' A number with no device is stored once per directory as a CI contact named "(Unknown)",
        ' keyed by Tel.
        If entDevice Is Nothing Then
            ' We got a number not on a connected equipment and we couldn't alloc by the normal meas (we didn't ask it only external users)
            xContact = Database.dbQuickSql("select * from Contact where Tel='" & Database.dbSafe(sTel) & "' and DirectoryId='" & sDirectoryId & "'")
            If xContact Is Nothing Then
                'Doesn't appear to exist, so add it...
                sContactId = GetGuid(False)
                cStmt = "insert into Contact(Id, Name, ClassType, Tel, DirectoryId) VALUES ('" & sContactId & "','(" & QT("Unknown", False, "", "") & ") ',"
                cStmt = cStmt & "'CI','" & Database.dbSafe(sTel) & "','" & sDirectoryId & "')"
                Database.dbQuickSql(cStmt)
                xContact = New dbPacket("Contact")
                xContact.Value("Id") = sContactId
                xContact.Value("Tel") = sTel
                xContact.Value("ClassType") = "CI"
                xContact.Value("Name") = "(" & QT("Unknown", False, "", "") & ")"
            Else
                sContactId = xContact.Value("Id")
            End If
        Else
            ' We got a number on a connected equipment (or if we are asking just external users got a number allocated on this equipment)
            xContact = Database.dbQuickSql("select * from Contact where ForeignId='" & entDevice.Id & "' and DirectoryId='" & sDirectoryId & "'")
            If xContact Is Nothing Then
                sContactId = GetGuid(False)
                cStmt = "insert into Contact(Id, Name, ClassType, Tel, ForeignId, DirectoryId) VALUES ('" & sContactId & "','" & Database.dbSafe(entDevice.Value("Name")) & "',"
                cStmt = cStmt & "'CI','" & Database.dbSafe(sTel) & "','" & entDevice.Id & "','" & sDirectoryId & "')"
                Database.dbQuickSql(cStmt)
                xContact = New dbPacket("Contact")
                xContact.Value("Id") = sContactId
                xContact.Value("Tel") = sTel
                xContact.Value("ClassType") = "CI"
                xContact.Value("Name") = entDevice.Value("Name")
                xContact.Value("ForeignId") = entDevice.Id
                xContact.Value("DirectoryId") = sDirectoryId
            Else
                sContactId = xContact.Value("Id")
                'Make sure the name hasn't changed...
                If xContact.Value("Name") <> entDevice.Value("Name") Then
                    Database.dbQuickSql("update Contact set Name = '" & Database.dbSafe(entDevice.Value("Name")) & "' where Id=cast('" & sContactId & "' as uniqueidentifier)")
                    xContact.Value("Name") = entDevice.Value("Name")
                End If
            End If
        End If

        'Work out the displayname (as only the TEL can be passed in the packet)
        xContact.Value("DisplayTel") = sTel
        xContact.Value("DisplayName") = xContact.Value("Name")

        Return xContact

    End Function

    Public Sub RemoveDevice(ByVal sDeviceId As String)

        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  RemoveDevice")
        Resume Next
L1:

        Dim Msg As New QueueMessage
        Dim filter As New dbFilter("DeviceId", sDeviceId)

        ' Each pass removes the first remaining connection on the device. The cap of 100 ends the
        ' loop even if a connection is still found after its removal.
        For j As Integer = 1 To 100
            Dim entConn As dbEntity = gDefConnection.Cache.GetEntity(filter)
            If entConn Is Nothing Then Exit Sub

            ' The same message is reused; only its Id changes between passes.
            Msg.Packet.Value("Id") = entConn.Id
            EventRemove(Msg)
        Next

    End Sub

    Public Sub RecordSuspend(ByVal Msg As QueueMessage, ByVal bSuspend As Boolean)

        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  RecordSuspend")
        Resume Next
L1:

        Dim entConn As dbPacket = GetEntity(Msg("Id"))
        If entConn Is Nothing Then Exit Sub
        entConn.Value("Mute") = IIf(bSuspend, "1", "0")

        ' The command reaches the host only through the call's connection whose _DeviceType is DC.
        ' Without one, only the Mute value on this connection changes.
        Dim entConf As dbPacket = GetEntity("CallId", entConn.Value("CallId"), "_DeviceType", "DC")
        If entConf Is Nothing Then Exit Sub

        Dim Message As New QueueMessage
        Message.Packet.Value("Command") = IIf(bSuspend, "Mute", "Unmute")
        Message.Packet.Value("Id") = entConf.Id
        Message.Packet.Value("DeviceId") = entConf.Value("DeviceId")
        Message.Packet.Value("HostCallId") = entConf.Value("HostCallId")
        ' Carries the DC connection's own host call and file name, not those of the connection
        ' named in the request.
        Message.Packet.Value("Filename") = entConf.Value("Filename")

        ProcessCommandToHost(Message("Command"), Message, entConf, "")

    End Sub

End Class
#End Region

Imports System.Threading
Imports System.Data.SqlClient

Partial Friend Class defBase
  Public Name As String
  Public Storage As String
  Public RecordChanges As Boolean
  Public DeleteChildren As String
  Public DuplicateChildren As String
  Public DeleteStore As Boolean
  Public DeleteNotUsed As String
  Friend Cache As dbEntityArray = Nothing  ' Master Cache of Entities


  ''' <summary>
  ''' Sets the entity type, chooses where its records live, and for "CDB" types fills the master
  ''' cache from the database table of the same name. It then calls the overridable Init() so a
  ''' derived class can do its own setup once the cache exists. The RELOAD command runs this again
  ''' with the current Name.
  ''' </summary>
  Public Sub Init(ByVal sType As String)
    On Error GoTo Init_error

    Name = sType.ToUpper


    ' A type not listed here leaves Storage and DeleteChildren as they were, so neither cache
    ' branch below runs and Cache keeps whatever it held before.
    Select Case Name
      Case "CALL"
        ' For CALL, ProcessDelete queues a Delete of CONNECTION records whose CALLId matches each
        ' deleted call.
        Storage = "LIVE" : DeleteChildren = "CONNECTION"
      Case "CONNECTION", "ACDSESSION", "SESSION", "MONITOR", "LICENSEALLOCATION", "CERTIFICATE"
        Storage = "LIVE"
      Case "CALLHISTORY", "CONNECTIONHISTORY", "ACDSESSIONHISTORY", "SESSIONHISTORY"
        Storage = "DB"
      Case "SITE"
        Storage = "DB" : DeleteChildren = "EQUIPMENT"
      Case "FOLDER", "MESSAGE", "DIRECTORY", "CONTACT", "EXTRADATA", "QUESTIONNAIRE", "GROUP"
        Storage = "DB"
      Case "LINKGROUPENTITY", "LINKSKILLENTITY", "LINKPOLICYENTITY", "TASK", "SURVEY", "CAMPAIGNQUEUE"
        Storage = "DB"
      Case "COMPANY", "COMPANYWORD"
        Storage = "DB"
      Case "COMPUTER"
        Storage = "CDB"
      Case "EQUIPMENT"
        Storage = "CDB" : DeleteChildren = "DEVICE"
      Case "EXTRADATA"
        Storage = "DB"
      Case "PEER"
        Storage = "CDB"
      Case "DEVICE"
        Storage = "CDB"
      Case "ENTERPRISE", "ADDRESSBOOK", "COSTCODE", "USER", "CALLBACK", "MEDIA"
        Storage = "CDB"
      Case "SERVICE", "SKILL", "POLICY", "CAMPAIGN", "SYSTEMPAGE"
        Storage = "CDB"
      Case "STATISTIC"
        Storage = "CDB"
    End Select
    ' This is a case-insensitive substring test against the comma list, so "SURVEY" is found at
    ' position 7 and gives True, while "CALL" is not found and gives False.
    DeleteStore = (InStr("Media,Survey,Task,User", Name, CompareMethod.Text) > 0)

    ' Load all entities of given type
    If (Storage = "CDB") Then
      Dim oCommand As SqlClient.SqlCommand
      ' For soft-delete types, rows already marked deleted=1 are never loaded into the cache. The
      ' type name is placed inside brackets so that it is read as a single table identifier.
      oCommand = New SqlClient.SqlCommand("select * from [" & Name & "]" & IIf(DeleteStore, " where deleted<>1", ""), dbConn)
      oCommand.CommandTimeout = dbCommandTimeout

      Dim oReader As Sqlclient.SqlDataReader
      ' From here on, errors are skipped instead of going to Init_error, so a failed read still
      ' goes on to the Close, the Dispose and the Init() hook.
      On Error Resume Next
      oReader = oCommand.ExecuteReader
      Cache = New dbEntityArray(Name, oReader)
      oReader.Close()
      oCommand.Dispose()
    ElseIf (Storage = "LIVE") Then
      ' LIVE types start with an empty cache, and no database read is made for them.
      Cache = New dbEntityArray(Name, Nothing)
    End If

    ' This hook runs only after the cache has been built, so a derived Init() can already use it.
    Init()
    Exit Sub

Init_error:
    DealError(Err.Description & "  @  Init")
    ' Resume Next goes on from the line after the failure, so one bad step does not stop the rest
    ' of the setup.
    Resume Next
  End Sub

  ''' <summary>
  ''' This is an empty hook that derived classes can override; the loading Init calls it last.
  ''' </summary>
  Public Overridable Sub Init()
  End Sub


  ''' <summary>
  ''' Dispatches a queued message to the handler for its command and stamps the start time on it.
  ''' When no Command item is present, the Event item is used as the key instead.
  ''' </summary>
  Public Function ProcessMessage(ByRef Msg As QueueMessage) As Response
    On Error GoTo ProcessMessage_error
    Msg.Start = Now

    Select Case Msg.Item("Command", Msg.Item("Event", "", True), True)
      Case "GET"
        Return ProcessGet(Msg)
      Case "SET"
        Return ProcessSet(Msg)
      Case "CREATE"
        Return ProcessCreate(Msg)
      Case "DELETE"
        Return ProcessDelete(Msg)
      Case "DUPLICATE"
        Return ProcessDuplicate(Msg)
      Case "MONITOR"
        Return ProcessMonitor(Msg)
      Case "COUNT"
        Return ProcessCount(Msg)
      Case "GETSCHEMA"
        Return ProcessGetSchema(Msg)
      Case "RELOAD"
        ' RELOAD rebuilds the cache from scratch: CDB types are read again from the table and LIVE
        ' types get a new empty cache.
        Init(Name)
        Return New Response("SUCCESS")
      Case "HOST"
        Return ProcessHost(Msg)

      ' ADD, UPDATE and REMOVE are events, not requests. No Response is returned for them, so the
      ' caller receives Nothing.
      Case "ADD", "UPDATE" ' Matching Updates
        EventUpdate(Msg)
      Case "REMOVE"
        EventRemove(Msg)

      Case Else
        ' Any other command goes to ProcessOther, which may forward it to the session that hosts
        ' the entity.
        Return ProcessOther(Msg)
    End Select
    Exit Function

ProcessMessage_error:
    DealError(Err.Description & "  @  ProcessCommand")
    ' If the failing line was a Return, execution reaches Exit Function and the caller gets
    ' Nothing.
    Resume Next
  End Function


  ''' <summary>
  ''' Counts the records that match the Filter sub-packet. For LIVE types it counts matching cache
  ''' entries through GetEntities. For other types it runs a SQL count(*) on the type's table, or on
  ''' the table named by the Entity item (default Session) when the type is GENERAL.
  ''' </summary>
  Public Overridable Function ProcessCount(ByRef Msg As QueueMessage) As Response
    Dim dwCount As Long = 0
    Dim oPacket As dbPacket

    On Error GoTo ProcessCount_error
    oPacket = New dbPacket
    If (Storage = "LIVE") Then
      dwCount = GetEntities(Msg.SubPacket("Filter")).Count
    Else
      Dim oCommand As sqlClient.sqlCommand
      Dim oConn As sqlClient.sqlConnection
      Dim sDbName, sTableName, sSql As String
      sTableName = UCase(IIf(Name = "GENERAL", Msg.Item("Entity", "Session", False), Name))
      ' Doubling every "]" keeps the name one bracketed identifier; for example, A]B becomes
      ' [A]]B].
      sSql = BuildSqlFilter(Msg.SubPacket("Filter", True), Replace(sTableName, "]", "]]"), "")
      oConn = Nothing

      ' Trim removes the trailing space when there is no filter, giving text like "Select count(*)
      ' from [CALLHISTORY]".
      sSql = Trim("Select count(*) from [" & Replace(sTableName, "]", "]]") & "] " & sSql)
      ServerDiagnostics("SQL", sSql)
      sDbName = Msg.Item("Database", "", False)
      ' A Database item makes the query run on its own connection, which is closed afterwards.
      ' Without it, the shared dbConn is used after DbCheck.
      If (Len(sDbName) > 0) Then
        oConn = OpenConnection(sDbName)
        oCommand = New sqlClient.sqlCommand(sSql, oConn)
      Else
        DbCheck()
        oCommand = New sqlClient.sqlCommand(sSql, dbConn)
      End If
      oCommand.CommandTimeout = dbCommandTimeout
      dwCount = oCommand.ExecuteScalar
      oCommand.Dispose()
      If Not oConn Is Nothing Then
        oConn.Close()
      End If
    End If

    oPacket.Value("Count") = dwCount
    Return New Response("SUCCESS", oPacket)
    Exit Function

ProcessCount_error:
    DealError(Err.Description & "  @  ProcessCount")
    ' Unlike most handlers here, any error ends the call with FAILURE DATAERROR instead of
    ' resuming.
    Return New Response("FAILURE", "DATAERROR")
  End Function

  ''' <summary>
  ''' This is an empty hook that derived classes can override before a get is processed.
  ''' </summary>
  Public Overridable Sub PreProcessGet(Msg As QueueMessage)
  End Sub

  ''' <summary>
  ''' Runs the side effects of each entity type for one phase of a command. The Process methods call
  ''' it with phase names such as PREDELETE and DELETE. The PRECREATE and PRESET phases can rewrite
  ''' Msg.Packet before the change is stored. After the per-type Select, DEVICE and USER records
  ''' also get their department group checked.
  ''' </summary>
  Public Overridable Sub ProcessCustom(sCommand As String, ByRef Msg As QueueMessage)
    Dim sDepartment As String
    Dim oQMsg As QueueMessage
    Dim oEntity As dbEntity
    Dim oCall As dbEntity

    On Error GoTo ProcessCustom_error

    If (Msg Is Nothing) OrElse (Msg.Packet Is Nothing) Then Exit Sub

    Select Case Name
      Case "DEVICE"
        If (sCommand = "DELETE") Then
          gDefConnection.RemoveDevice(Msg.Packet.Id)
        End If
      Case "EQUIPMENT"
        If (sCommand = "CREATE") Or (sCommand = "DELETE") Then
          ' Equipment creates and deletes queue ServiceCheck on the thread pool, so the caller
          ' does not wait for it to finish.
          ThreadPool.QueueUserWorkItem(AddressOf ServiceCheck)
        End If
        If (sCommand = "CREATE") Then
          ' Val turns the LocationAreaId text into a number; a missing or non-numeric value gives
          ' 0.
          AddLocation(Val(Msg.Packet.Value("LocationAreaId", Nothing)))
        End If

      Case "PEER"
        Select Case sCommand
          Case "MONITOR"
            MonitorPeer(Msg.Packet.Id)
          ' SET and DELETE for PEER are listed but do nothing.
          Case "SET", "DELETE"
        End Select

      Case "SYSTEMPAGE"
        If (sCommand = "CREATE") Or (sCommand = "DELETE") Or (sCommand = "SET") Then
          ' The setting is picked by Filter\Id, falling back to the packet Id, and only the named
          ' settings listed below have side effects.
          Select Case Msg.Packet.value("Filter\Id", msg.Packet.Id)
            Case "LICENSE"
              ProcessCustomLicense(sCommand, Msg.Packet)

            Case "OCS", "MATCHING"
              ThreadPool.QueueUserWorkItem(AddressOf ServiceCheck)
            Case "ONLINE", "FEDERATION"
              ReloadFederations()

            Case "ARCHIVE"
              gArchive.Merge(Msg.Packet, False)
          End Select
        End If


      Case "COMPUTER"
        If (sCommand = "PRECREATE") Then
          ' The current Values\Name is passed as the first argument and the built name as the
          ' fallback. For example, Username "a.b" with ShortName "X" gives Proper("a b") followed
          ' by "'s PC (X)".
          Msg.Packet.Value("Values\Name", Nothing) = Msg.Packet.Value("Values\Name", Proper(Replace(CStr(Msg.Packet.Value("Values\Username", Nothing)), ".", " "), False) & "'s PC (" & (Msg.Packet.Value("Values\ShortName", Nothing)) & ")")

        ElseIf (sCommand = "CREATE") Then
          Dim oPackage As defBase
          Dim oThisPackage As dbPacket
          Dim oNewPacket As dbPacket
          Dim oResponse As Response

          oPackage = GetEntityDef("PACKAGE")
          ' For a new computer, each package returned with SendNew=Yes gets a queued Set of a
          ' LINKCOMPUTERPACKAGE row that has CanCreate=Yes and a NULL InstalledDate. These run
          ' later through the queue, not inside this call.
          oResponse = oPackage.ProcessGet(New QueueMessage("<Filter><SendNew>Yes</SendNew></Filter>"))
          For Each oThisPackage In oResponse.Packet.Item("Entities", False).SubPackets
            oNewPacket = New dbPacket("Packet")
            oNewPacket.Value("Values\Name", Nothing) = oThisPackage.Value("Name", Nothing)
            oNewPacket.Value("Values\Name", Nothing) = oThisPackage.Value("Name", Nothing)
            oNewPacket.Value("Values\Version", Nothing) = oThisPackage.Value("Version", Nothing)
            oNewPacket.Value("Values\InstalledDate", Nothing) = "NULL"
            oNewPacket.Value("Filter\ComputerId", Nothing) = Msg.Packet.Id
            oNewPacket.Value("Filter\PackageId", Nothing) = oThisPackage.Id
            oNewPacket.Value("Entity", Nothing) = "LINKCOMPUTERPACKAGE"
            oNewPacket.Value("CanCreate", Nothing) = "Yes"
            oNewPacket.Value("Command", Nothing) = "Set"
            EnqueuePacket(oNewPacket)
          Next
        End If

      Case "USER"
        If (sCommand = "PRECREATE") Then
          If (Not Msg.HasValue("Values\PolicyId")) Then
            ' A user created without a PolicyId is given Guids.DefaultPolicyId.
            Msg.Packet.value("Values\PolicyId", Nothing) = Guids.DefaultPolicyId
          End If
        ElseIf (sCommand = "SET") Then
          ' A user SET copies UserState and AbsenceText to the user's device as a StateOnly set,
          ' so the device reflects the user's presence.
          Dim xValues As dbValues
          Dim sUserId, sDeviceId As String
          xValues = New dbValues
          If (Msg.Packet.HasValue("UserState")) Then
            xValues.Value("UserState") = Msg.Packet.Value("UserState", Nothing)
          End If
          If (Msg.Packet.HasValue("AbsenceText")) Then
            xValues.Value("AbsenceText") = Msg.Packet.Value("AbsenceText", Nothing)
          End If
          ' The method stops when neither field was sent, or when the user has no cached entity or
          ' no DeviceId.
          If (Not xValues.Valid) OrElse (xValues.Count = 0) Then Exit Sub

          sUserId = msg.packet.value("Id", Nothing)
          If (Len(sUserId) = 0) Then Exit Sub
          oEntity = QuickEntity("USER", sUserId)
          If (oEntity Is Nothing) Then Exit Sub
          sDeviceId = oEntity.item("DeviceId")
          If (Len(sDeviceId) = 0) Then Exit Sub

          oQMsg = New QueueMessage("<Packet><StateOnly>1</StateOnly><Id>" & sDeviceId & "</Id>" & xValues.OuterXml & "</Packet>")
          ' The device set is applied directly through gDefDevice, not through the queue.
          gDefDevice.ProcessSet(oQMsg)
        End If
      Case "COMPANY"
        ProcessCustomCompany(sCommand, Msg.Packet)

      Case "CONTACT"
        If (sCommand = "PRESET") Or (sCommand = "PRECREATE") Then
          ' Contact names are cut to their first 40 characters on both create and set.
          msg.packet.value("Values\Name", Nothing) = Left(CStr(msg.packet.value("Values\Name", Nothing)), 40)

        ElseIf (sCommand = "SET") Then
          ' A contact SET refreshes the copies of this contact held on cached calls. It then
          ' re-announces the connections of those calls so their devices show the new details.
          Dim sCallList, sCallFilter, sCallerId As String

          ' The list starts with a comma so that every id ends up wrapped as ",id,". For example,
          ' ",c1,c2," contains ",c2," but not ",c," for the test below.
          sCallList = ","
          sCallFilter = ""
          sCallerId = Msg.Packet.Id

          SyncLock gDefCall.Cache.m_Dictionary
            For Each oCall In gDefCall.Cache.m_Dictionary.Values
              ' A call that names the contact both as caller and as called is updated only on its
              ' CallerContact side.
              If (oCall.Item("CallerContact\Id") = sCallerId) Then
                sCallFilter = "CallerContact"
              ElseIf (oCall.Item("CalledContact\Id") = sCallerId) Then
                sCallFilter = "CalledContact"
              End If
              If (Len(sCallFilter) > 0) Then
                oCall.Item(sCallFilter & "\Name") = Msg.Item("Name")
                oCall.Item(sCallFilter & "\ClassType") = Msg.Item("ClassType")
                oCall.Item(sCallFilter & "\ForeignId") = Msg.Item("ForeignId")
                oCall.Item(sCallFilter & "\DirectoryId") = Msg.Item("DirectoryId")
                ' DisplayName falls back to Name when the message has no DisplayName.
                oCall.Item(sCallFilter & "\DisplayName") = Msg.Item("DisplayName", Msg.Item("Name"))
                CheckMatch("UPDATE", "CALL", oCall, sCallFilter)

                sCallList = sCallList & oCall.Id & ","
                ' The side marker is cleared so the next call in the loop is tested from scratch.
                sCallFilter = ""
              End If
            Next
          End SyncLock

          ' A length greater than 1 means at least one id was added after the leading comma.
          If (Len(sCallList) > 1) Then
            ' The connection cache is locked only after the call cache lock has been released, so
            ' the two locks are never held together here.
            SyncLock gDefConnection.Cache.m_Dictionary
              For Each oEntity In gDefConnection.Cache.m_Dictionary.Values
                If (InStr(sCallList, "," & oEntity.Item("CallId") & ",", CompareMethod.Text) > 0) Then
                  CheckMatch("UPDATE", "CONNECTION", oEntity, "Call")
                  oEntity.Item("_Contact") = ""
                  DeviceStateChanged(oEntity.Item("DeviceId"))
                End If
              Next
            End SyncLock
          End If
        End If


      Case "ADDRESSBOOK"
        SyncLock gDefAddressBook.Cache.m_Dictionary
          Dim oAddress As dbEntity
          ' Every command is forwarded to each cached address book entry; the responses are
          ' ignored, and entries with no host session get NOTHOSTED.
          For Each oAddress In gDefAddressBook.Cache.m_Dictionary.Values
            ProcessCommandToHost(sCommand, Msg, oAddress, "")
          Next
        End SyncLock

      Case "EXTRADATA"
        If (sCommand = "PRECREATE") Then
          ' A federation-domain ("FD") extra-data record gets its Type and Information set before
          ' it is created.
          If (Msg.Packet.Value("Values\EntityType", Nothing) = "FD") Then
            Msg.Packet.Value("Values\Type", Nothing) = "Federation Domain"
            If (UCase(Msg.Item("Values\Mode")) = "REQUEST") Then
              Dim sServer As String
              sServer = Msg.m_TcpSession.m_Socket.RemoteEndPoint.ToString
              ' The text of the remote endpoint is cut at its first colon, so "host:1234" becomes
              ' "host".
              sServer = Left(sServer, InStr(sServer & ":", ":") - 1)
              ' The port is added only when it differs from 21050, which is also the value used
              ' when Port is absent. For example, Port 21051 gives "host:21051".
              If (Val(Msg.Item("Values\Port", "21050", False)) <> 21050) Then
                sServer = sServer & (":" & Msg.Item("Values\Port"))
              End If
              Msg.Packet.Value("Values\Server", Nothing) = sServer

              ' With no Domain given, the computed server text is used as the Domain.
              If (Len(Msg.Packet.Value("Values\Domain", Nothing)) = 0) Then
                Msg.Packet.Value("Values\Domain", Nothing) = sServer
              End If

              Msg.Packet.Value("Values\Information", Nothing) = "Pending: Waiting for authorization"
            Else
              Msg.Packet.Value("Values\Information", Nothing) = "Creating"
            End If
          End If
        End If

    End Select

    ' On PRECREATE or PRESET of a DEVICE or USER, makes sure a group named after Values\Department
    ' exists under the department parent. If the stored group name differs from the department
    ' text, the group is renamed to match.
    If (Name="DEVICE" Or Name="USER") AND (sCommand="PRECREATE" Or sCommand="PRESET") Then
    	' Ensure Department Group Exists, and Assign to Group
    	sDepartment = Msg("Values\Department")&""
    	If (Len(sDepartment)>0) Then
    		oEntity = gDefGroup.GetEntity("Name", sDepartment, "ParentGroupId", Guids.DeptGroupId)
        If (oEntity Is Nothing) Then
    			oQMsg = New QueueMessage("<Packet><Values><ParentGroupId>10000000-1000-1000-1000-100000000c02</ParentGroupId></Values></Packet>")
    			' The short name is the department upper-cased with spaces removed and cut to 20
    			' characters; for example, "Sales Support" becomes "SALESSUPPORT".
    			oQMsg.Packet.Value("Values\ShortName", Nothing) = Left(UCase(Replace(sDepartment, " ", "")), 20)
    			oQMsg.Packet.Value("Values\Name", Nothing) = sDepartment
    			gDefGroup.ProcessCreate(oQMsg)
        ElseIf (oEntity.Item("Name") <> sDepartment) Then
    			oQMsg = New QueueMessage("<Packet><Id>" & oEntity.Id & "</Id></Packet>")
    			oQMsg.Packet.Value("Values\Name", Nothing) = sDepartment
    			gDefGroup.ProcessSet(oQMsg)
        End If
    	End If
    End If
    Exit Sub

ProcessCustom_error:
    DealError(Err.Description & "  @  ProcessCustom")
    Resume Next
  End Sub


  ''' <summary>
  ''' Makes sure the Filter selects something specific. An empty filter takes the message Id, or
  ''' becomes All when there is no Id. Soft-delete types are then limited to records that are not
  ''' deleted.
  ''' </summary>
  Public Overridable Sub PreProcessFilter(Msg As QueueMessage)
    On Error GoTo PreProcessFilter_error
    Dim xFilter As dbPacket
    Dim sId As String

    xFilter = Msg.SubPacket("Filter", True)

    ' Make sure we filter for the correct record
    If (xFilter.Count = 0) Then
      sId = Msg("Id", "", False)
      If (Len(sId) > 0) Then
        xFilter.Value("Id", Nothing) = sId
      Else
        ' Without an Id, the filter is marked All, so an empty request targets every record
        ' instead of being rejected as empty.
        xFilter.Value("All", True) = ""
      End If
    End If

    If (DeleteStore = True) Then
      If Not (xFilter.HasValue("Deleted")) Then
        ' Filters on Id are left without the Deleted restriction, so a particular soft-deleted
        ' record can still be reached by its Id.
        If Not (xFilter.HasSubPacket("Id")) Then
          xFilter.Value("Deleted", Nothing) = "FALSE"
        End If
      End If
    End If
    Exit Sub

PreProcessFilter_error:
    DealError(Err.Description & "  @  PreProcessFilter")
    Resume Next
  End Sub

  ''' <summary>
  ''' Removes the records that match the Filter, up to MaxRows. LIVE types are removed only from the
  ''' cache. Other types are deleted from their table through a DataAdapter and also removed from
  ''' the cache if one exists. Each removal is reported with CheckMatch REMOVE. Child deletes are
  ''' then queued for the types in DeleteChildren.
  ''' </summary>
  Public Overridable Function ProcessDelete(ByRef Msg As QueueMessage) As Response
    Dim sId, sChildren, sChild, sSql, sParentField, sMessage As String
    Dim xFilter, oXResponse As dbPacket
    Dim oEntity As dbEntity
    Dim oDs As DataSet
    Dim oDa As sqlclient.SqlDataAdapter
    Dim oCommandBuilder As sqlclient.SqlCommandBuilder
    Dim oConn As sqlclient.SqlConnection
    Dim oDataTable As DataTable
    Dim oRow As DataRow
    Dim dwCount, dwRow, dwNumRows As Integer
    Dim bPhysicalDelete As Boolean
    Dim sTableName As String
    Dim sDbName As String

    sMessage = ""
    On Error GoTo ProcessDelete_error

    oConn = Nothing
    oDa = Nothing
    oCommandBuilder = Nothing
    oDs = New DataSet

    sTableName = UCase(IIf(Name = "GENERAL", Msg.Item("Entity", "Session", False), Name))
    oXResponse = New dbPacket("Packet")
    sChildren = ""

    ' Filter normalisation runs before the empty check, so only a request with no usable filter at
    ' all fails with MISSINGPARAMETER.
    PreProcessFilter(Msg)

    If (Msg.SubPacket("Filter").Count = 0) Then
      Return New Response("FAILURE", "MISSINGPARAMETER")
    End If

    xFilter = Msg.SubPacket("Filter")

    ' The PREDELETE hook runs before anything is removed.
    ProcessCustom("PREDELETE", Msg)

    ' MaxRows limits how many records one request can delete; when it is absent, Defaults.MaxRows
    ' is used.
    dwNumRows = Msg.Item("MaxRows", Defaults.MaxRows)

    If (Storage = "LIVE") Then
      bPhysicalDelete = False

      sId = xFilter.Value("Id", Nothing)
      ' A filter on a single Id takes the fast path. If the Id is not cached, the entity passed to
      ' CheckMatch is Nothing, and dwCount stays 0 because Remove reports False.
      If (xFilter.Count = 1 And Len(sId) > 0) Then
        oEntity = Cache.GetItem(sId)
        CheckMatch("REMOVE", sTableName, oEntity)
        sChildren = sChildren & sId & ","
        If (Cache.Remove(sId)) Then
          dwCount = 1
        End If

      Else
        ' Each pass finds the first match and removes it, so the next GetEntity finds the next
        ' one. The loop stops at the first miss or after dwNumRows removals.
        For dwRow = 1 To dwNumRows
          oEntity = GetEntity(xFilter)
          If (oEntity Is Nothing) Then Exit For

          CheckMatch("REMOVE", sTableName, oEntity)
          sChildren = sChildren & oEntity.Id & ","
          Cache.Remove(oEntity.Id)
          dwCount += 1
        Next
      End If

    Else
      sSql = BuildSqlFilter(xFilter, Replace(sTableName, "]", "]]"), "")
      ' This gives text like "select top 100 * from [CALLHISTORY] " followed by the filter.
      sSql = "select top " & dwNumRows & " * from [" & Replace(sTableName, "]", "]]") & "] " & sSql

      ServerDiagnostics("SQL", sSql)
      sDbName = msg.item("Database","",FALSE)
      If (Len(sDbName) > 0) Then
        oConn = OpenConnection(sDbName)
        oDa = New sqlclient.SqlDataAdapter(sSql, oConn)
      Else
        DbCheck()
        oDa = New sqlclient.SqlDataAdapter(sSql, dbConn)
      End If

      ' Fill errors go to their own handler, which records the message so the call returns FAILURE
      ' with that text instead of SUCCESS.
      On Error GoTo ProcessDelete_fillerror
      oDa.Fill(oDs)
      On Error GoTo ProcessDelete_error


      oDataTable = oDs.Tables(0)

      If (oDataTable.Rows.Count > 0) Then
        ' SqlCommandBuilder builds the DELETE from the select, which needs the table to have a
        ' primary key or unique column.
        oCommandBuilder = New sqlclient.SqlCommandBuilder(oDa)
        oDa.DeleteCommand = oCommandBuilder.GetDeleteCommand
        oDa.DeleteCommand.CommandTimeout = dbCommandTimeout

        dwCount = 0
        ' Each row is dropped from the cache, reported as a REMOVE match and added to the child
        ' list before being marked deleted. The database delete itself happens only in Update.
        For Each oRow In oDataTable.Rows
          dwCount += 1
          oEntity = New dbEntity(sTableName, oRow)
          If (Not Cache Is Nothing) Then
            Cache.Remove(oRow("Id").ToString & "")
          End If
          CheckMatch("REMOVE", sTableName, oEntity)
          sChildren = sChildren & oRow("Id").ToString & ","
          oRow.Delete()
        Next
      End If
      oDataTable = Nothing

      If oDs.HasChanges() Then
        ' Update sends one DELETE for each row that was marked, using the generated command.
        oDa.Update(oDs)
      End If

      oDs.Dispose()
      oDa.Dispose()
      If Not (oCommandBuilder Is Nothing) Then
        oCommandBuilder.Dispose()
      End If
      ' Only a connection opened for a named Database is closed here; the shared dbConn stays
      ' open.
      If Not (oConn Is Nothing) Then
        oConn.Close()
      End If
    End If

    ' sChildren holds "id1,id2," and is consumed from the front. For each id, a Delete is queued
    ' for every child type in DeleteChildren.
    While (Len(sChildren) > 0)
      sId = Left(sChildren, InStr(sChildren & ",", ",") - 1)

      ' Cascade Deletes to Children
      sChild = DeleteChildren
      ' A true NoChildren item turns the cascade off for this request.
      If (IsTrue(Msg.Item("NoChildren"))) Then sChild = ""
      While (Len(sChild) > 0)
        ' The child filter field is the parent type followed by Id, with "Parent" in front only
        ' when the child type is this type itself. For a deleted CALL "c1", the queued command is
        ' Entity CONNECTION with Filter CALLId=c1.
        sParentField = IIf(Left(sChild, InStr(sChild & ",", ",") - 1) = sTableName, "Parent", "") & sTableName & "Id"
        Queue.QuickCommand("Delete", "<Entity>" & Left(sChild, InStr(sChild & ",", ",") - 1) & "</Entity><Filter><" & sParentField & ">" & sId & "</" & sParentField & "></Filter>")
        sChild = Mid(sChild, InStr(sChild & ",", ",") + 1)
      End While

      sChildren = Mid(sChildren, InStr(sChildren & ",", ",") + 1)
    End While


    ' The DELETE hook runs after the removals and after the child deletes have been queued.
    ProcessCustom("DELETE", Msg)

    oXResponse.value("RowsAffected") = dwCount
    If (Len(sMessage) > 0) Then
      ' sMessage is set only by a failed Fill, and it turns the result into FAILURE.
      Return New Response("FAILURE", sMessage)
    End If
    Return New Response("SUCCESS", oXResponse)
    Exit Function


ProcessDelete_error:
    DealError(Err.Description & "  @  ProcessDelete: " & Msg.Packet.OuterXml)
    Resume Next

ProcessDelete_fillerror:
    sMessage = Err.Description
    DealError(sMessage & "  @  ProcessDelete: " & Msg.Packet.OuterXml)
    Resume Next

  End Function

  ''' <summary>
  ''' Creates a new record from a copy of an existing record's Values. The source is found by the
  ''' packet Id or by Filter\Id. The identifying fields Id, ShortName, Name and Password are
  ''' blanked, and the result of ProcessCreate is returned unchanged.
  ''' </summary>
  Public Function ProcessDuplicate(ByRef Msg As QueueMessage) As Response
    Dim xEntity As dbEntity
    Dim oXEntity, oXResponse As dbPacket
    Dim oResponse As Response
    Dim sOldId, sId, sTableName As String

    On Error GoTo ProcessDuplicate_error
    sTableName = UCase(IIf(Name = "GENERAL", Msg.Item("Entity", "Session", False), Name))

    oXResponse = New dbPacket("Packet")
    sOldId = Msg.Packet.Value("Id", Msg.SubPacket("Filter").Value("Id", Nothing))
    If (Len(sOldId) = 0) Then Return New Response("FAILURE", "MISSINGPARAMETER")

    xEntity = GetEntity(sOldId)
    ' The source is looked up through GetEntity, so cached types read from the cache and others
    ' from the table.
    If (xEntity Is Nothing) Then Return New Response("FAILURE", "NOENTITY")
    oXEntity = CType(xEntity, dbPacket).Clone("Values")

    oXEntity.value("Id", Nothing) = ""
    oXEntity.value("ShortName", Nothing) = ""
    oXEntity.value("ShortName", Nothing) = ""
    oXEntity.value("Name", Nothing) = ""
    oXEntity.value("Password", Nothing) = ""

    ' The copied values replace the message's Values sub-packet, so ProcessCreate sees them
    ' together with the rest of the original message.
    Msg.SubPacket("Values") = oXEntity

    oResponse = ProcessCreate(Msg)
    If (oResponse.Result = "SUCCESS") Then
      sId = oResponse.Packet.Value("Id", Nothing)
    End If
    Return oResponse

    Exit Function

ProcessDuplicate_error:
    DealError(Err.Description & "  @  ProcessDuplicate")
    Resume Next

  End Function

  ''' <summary>
  ''' Records that a host session now serves the cached entities it lists. Each Host element with a
  ''' known Id gets the HostId and sending session stored on it, and EQUIPMENT and SERVICE entities
  ''' go ONLINE. Unknown Ids are returned under Failed, and RowsAffected counts the matches.
  ''' </summary>
  Public Function ProcessHost(ByRef Msg As QueueMessage) As Response
    Dim dwCount As Integer
    Dim oEntity As dbEntity
    Dim sId, sHostId As String
    Dim xHosts, xHost, xFailed, xCopy As dbPacket
    Dim oXResponse As dbPacket

    On Error GoTo ProcessHost_error

    ' Types without a cache cannot be hosted, so the command is refused.
    If (Cache Is Nothing) Then Return New Response("FAILURE", "COMMANDNOTSUPPORTED")

    xHosts = Msg.SubPacket("Hosts")
    If (xHosts Is Nothing) Then Return New Response("FAILURE", "MISSINGPARAMETER")

    xFailed = Nothing

    For Each xHost In xHosts.SubPackets
      If (UCase(xHost.Name) = "HOST") Then
        ' "@@@" marks a Host element with no Id; it is skipped and is not reported as failed.
        sId = xHost.Value("Id", "@@@")
        sHostId = xHost.Value("HostId", "")
        oEntity = Cache.GetItem(sId)
        If (sId = "@@@") Then
          ' Do nothing, newly created entity, this is a pending value only
        ElseIf (oEntity Is Nothing) Then
          If (xFailed Is Nothing) Then xFailed = New dbPacket("Failed")
          xCopy = New dbPacket("Id")
          xCopy.InnerText = sId
          xFailed.Append(xCopy)
        Else
          dwCount += 1
          oEntity.HostId = sHostId
          oEntity.HostSession = Msg.m_TcpSession
          ' The name is tested as a substring of "EQUIPMENT,SERVICE", so EQUIPMENT and SERVICE
          ' both match.
          If (InStr("EQUIPMENT,SERVICE", Name) > 0) Then
            oEntity.State = "ONLINE"
          End If
        End If
      End If
    Next

    oXResponse = New dbPacket("Packet")
    If Not (xFailed Is Nothing) Then
      oXResponse.Append(xFailed)
    End If
    oXResponse.Value("RowsAffected") = dwCount
    Return New Response("SUCCESS", oXResponse)

    Exit Function

ProcessHost_error:
    DealError(Err.Description & "  @  ProcessHost")
    Resume Next

  End Function

  ''' <summary>
  ''' Handles commands with no built-in handler. The target entity is found by Id or by Filter. For
  ''' the host-capable types the command is sent to that entity's host session; other types get
  ''' COMMANDNOTSUPPORTED.
  ''' </summary>
  Public Overridable Function ProcessOther(ByRef Msg As QueueMessage) As Response
    Dim oEntity As dbEntity
    Dim sId As String

    On Error GoTo ProcessOther_error

    sId = Msg.Item("Id")
    oEntity = Nothing

    If (Len(sId) > 0) Then
      oEntity = GetEntity(sId)
    ElseIf (Msg.HasValue("Filter")) Then
      oEntity = GetEntity(Msg.SubPacket("Filter"))
    End If

    ' Membership is a substring test on the comma list of host-capable type names.
    If (InStr("EQUIPMENT,SERVICE,DEVICE,CONNECTION,ADDRESSBOOK", Name) > 0) Then
      If Not (oEntity Is Nothing) Then
        ' Default Action to Host
        Select Case UCase(Msg.Item("Command"))
          Case "RECORDSUSPEND", "RECORDRESUME"
            gDefConnection.RecordSuspend(Msg, (UCase(Msg.Item("Command")) = "RECORDSUSPEND"))
            ' Record suspend and resume are handed to gDefConnection, and the method exits without
            ' setting a return value, so Nothing is returned.
            Exit Function
        End Select
        ProcessOther = ProcessCommandToHost(Msg.Item("Command"), Msg, oEntity, "")
      Else
        ' NOTHOSTED is also the answer when no target entity was found.
        ProcessOther = New Response("FAILURE", "NOTHOSTED")
      End If
    Else
      ProcessOther = New Response("FAILURE", "COMMANDNOTSUPPORTED")
    End If
    Exit Function

ProcessOther_error:
    DealError(Err.Description & "  @  ProcessOther")
    Resume Next

  End Function


  ''' <summary>
  ''' Turns an ADD or UPDATE event into a set. The sender's HostId is copied into the filter to
  ''' narrow the match. CanCreate=1 is set before the message is passed to ProcessSet.
  ''' </summary>
  Public Overridable Sub EventUpdate(ByRef Msg As QueueMessage)
    On Error GoTo EventUpdate_error

    Dim xFilter As dbPacket
    Dim sValue As String

    xFilter = Msg.SubPacket("Filter", True)
    sValue = Msg.Item("HostId")
    If Not (Len(sValue) = 0) Then
      xFilter.value("HostId", Nothing) = sValue
    End If
    Msg.packet.Value("CanCreate", Nothing) = "1"
    ProcessSet(Msg)
    Exit Sub

EventUpdate_error:
    DealError(Err.Description & "  @  EventUpdate")
    Resume Next

  End Sub

  ''' <summary>
  ''' Turns a REMOVE event into a delete, with the HostId added to the filter when it is present.
  ''' The delete response is discarded.
  ''' </summary>
  Public Overridable Sub EventRemove(ByRef Msg As QueueMessage)
    On Error GoTo EventRemove_error

    Dim xFilter As dbPacket
    Dim sValue As String

    xFilter = Msg.SubPacket("Filter", True)
    sValue = Msg.Item("HostId")
    If (Len(sValue) > 0) Then
      xFilter.Value("HostId", Nothing) = sValue
    End If
    ProcessDelete(Msg)
    Exit Sub

EventRemove_error:
    DealError(Err.Description & "  @  EventRemove")
    Resume Next

  End Sub

  ''' <summary>
  ''' Sends a command for an entity to the session that hosts it and returns PENDING, because the
  ''' reply comes back later. A missing session, an invalid session, or the sender's own session
  ''' gives NOTHOSTED.
  ''' </summary>
  Public Function ProcessCommandToHost(ByVal sCommand As String, ByVal Msg As QueueMessage, ByVal Entity As dbEntity, ByVal sChanges As String) As Response
    Dim oHostSession As ServerTcpSession
    Dim xPacket As dbPacket
    Dim sDestination As String

    On Error GoTo ProcessCommandToHost_error

    ' Check if Reciever is connected back to this avaya server
    oHostSession = Entity.HostSession
    If (oHostSession Is Nothing) Then Return New Response("FAILURE", "NOTHOSTED")
    If Not (oHostSession.Valid) Then Return New Response("FAILURE", "NOTHOSTED") 'Can be set invalid before close handler called
    ' Refusing the sender's own session stops a host's command from being sent back to that same
    ' host.
    If (oHostSession.Equals(Msg.m_TcpSession)) Then Return New Response("FAILURE", "NOTHOSTED")

    ' The message is cloned so that the routing fields rewritten below do not change the caller's
    ' message.
    xPacket = Msg.Packet.Clone("")

    sDestination = xPacket.value("Destination", Nothing)
    If (Len(sDestination) > 0) Then
      If (Not gNumberRules Is Nothing) Then
        NumberRuleCheck(sDestination, True, "DESTINATION")
      End If
      ' The destination is resolved only when more than one equipment is cached. A device with
      ' that ShortName on the entity's own equipment leaves everything unchanged.
      If (gDefEquipment.Cache.Count > 1) Then
        Dim oDevice As Object

        oDevice = gDefDevice.GetEntity("ShortName", sDestination, "EquipmentId", Entity.item("EquipmentId"))
        If (oDevice Is Nothing) Then
          oDevice = gDefDevice.GetEntity("ShortName", sDestination)
          If Not (oDevice Is Nothing) Then
            ' For PICKUP, the command is moved to the host of the device found on other equipment.
            ' The original entity's DDI is passed on as NewDestination. Other commands keep their
            ' target but dial the device's DDI, if it has one.
            If (UCase(sCommand) = "PICKUP") Then
              If (Len(Entity.Item("DDI")) > 0) Then
                xPacket.value("NewDestination", Nothing) = Entity.Item("DDI")
              End If
              Entity = oDevice
              oHostSession = Entity.HostSession
              If (oHostSession Is Nothing) OrElse Not (oHostSession.Valid) Then Return New Response("FAILURE", "NOTHOSTED")
            Else
              If Len(oDevice("DDI")) > 0 Then
                sDestination = oDevice("DDI")
              End If
            End If

          End If
        End If
      End If
      xPacket.value("Destination", Nothing) = sDestination
    End If

    xPacket.Rename("Packet")

    xPacket.value("SessionId", Nothing) = ""
    xPacket.value("HostSessionId", Nothing) = ""
    xPacket.attribute("Type", Nothing) = "Command"
    xPacket.value("Command", Nothing) = sCommand
    xPacket.value("Event", Nothing) = ""
    xPacket.value("Filter", Nothing) = ""
    ' HostRequestId is built before RequestId is cleared. For example, sender session s1 with
    ' request 7 gives "HOSTED:s1:7".
    xPacket.value("HostRequestId", Nothing) = "HOSTED:" & Msg.SessionId & ":" & xPacket.value("RequestId", Nothing)
    ' Id and HostId come from the entity that is finally targeted, which may be the re-targeted
    ' device for PICKUP.
    xPacket.value("Id", Nothing) = Entity.Id
    xPacket.value("HostId", Nothing) = Entity.HostId
    xPacket.value("RequestId", Nothing) = ""
    xPacket.value("Changes", Nothing) = sChanges
    xPacket.value("Entity", Nothing) = Name

    oHostSession.Send(xPacket.Outerxml)
    Return New Response("PENDING")
    Exit Function

ProcessCommandToHost_error:
    DealError(Err.Description & "  @  ProcessCommandToHost")
    Resume Next
  End Function

  ''' <summary>
  ''' Handles the loss of a host session for every cached entity it served. LIVE entities get a
  ''' REMOVE event queued, which is processed later through ProcessMessage and EventRemove. Stored
  ''' entities are detached, set OFFLINE and have Text cleared. DA class types are also logged out,
  ''' and the changed fields are reported through CheckMatch.
  ''' </summary>
  Public Overridable Sub RemoveHostSession(ByRef Sess As ServerTcpSession)
    Dim oEntity As dbEntity
    Dim xPacket As dbPacket

    On Error GoTo RemoveHostSession_error

    If (Cache Is Nothing) Then Exit Sub

    SyncLock Cache.m_Dictionary
      For Each oEntity In Cache.m_Dictionary.Values
        If (oEntity.HostSession Is Nothing) Then
          Continue For
        End If
        If (oEntity.HostSession.Equals(Sess)) Then
          If (Storage = "LIVE") Then
            xPacket = New dbPacket("Packet")
            xPacket.Value("Event", Nothing) = "REMOVE"
            xPacket.attribute("Type", Nothing) = "Event"
            xPacket.Value("Entity", Nothing) = Name
            xPacket.Value("Id", Nothing) = oEntity.Id
            ' Queuing the removal, instead of removing the entity here, leaves the dictionary
            ' unchanged while it is being looped over under the lock.
            EnqueuePacket(xPacket)
          Else
            oEntity.HostSession = Nothing
            oEntity.HostId = ""
            oEntity.State = "OFFLINE"
            oEntity.item("Text") = ""
            If (oEntity("ClassType") = "DA") Then
              oEntity.item("AgentState") = "LOGGEDOUT"
              CheckMatch("UPDATE", Name, oEntity, "State,AgentState")
            Else
              CheckMatch("UPDATE", Name, oEntity, "State")
            End If
          End If
        End If
      Next
    End SyncLock
    Exit Sub

RemoveHostSession_error:
    DealError(Err.Description & "  @  RemoveHostSession")
    Resume Next
  End Sub

  ''' <summary>
  ''' Types without a cache are read from the table with an Id filter; cached types are looked up in
  ''' the cache.
  ''' </summary>
  Public Function GetEntity(sId As String) As dbEntity
    On Error GoTo GetEntity_error

    If (Cache Is Nothing) Then
      GetEntity = GetEntity("Id", sId, "", "")
      Exit Function
    End If

    GetEntity = Cache.GetEntity(sId)
    Exit Function

GetEntity_error:
    DealError(Err.Description & "  @  GetEntity")
    Resume Next
  End Function

  Public Function GetEntity(sFilter As String, sValue As String, Optional sFilter2 As String = "", Optional sValue2 As String = "") As dbEntity
    On Error GoTo GetEntity2_error

    Dim oFilter As dbPacket
    oFilter = New dbPacket("Filter")
    oFilter.value(sFilter, Nothing) = sValue
    oFilter.value(sFilter2, Nothing) = sValue2

    Return GetEntity(oFilter)
    Exit Function

GetEntity2_error:
    DealError(Err.Description & "  @  GetEntity2")
    Resume Next
  End Function

  ''' <summary>
  ''' For types without a cache, this reads only the first matching row and returns Nothing when
  ''' there is none. The Settings column is parsed into XML for the dbEntity constructor, and every
  ''' other column is copied as a field. Cached types use the cache's own filter match.
  ''' </summary>
  Public Function GetEntity(xFilter As dbPacket) As dbEntity
    Dim oCommand As sqlclient.sqlCommand
    Dim oEntity As dbEntity
    Dim dwThis As Integer
    Dim oReader As sqlclient.SqlDataReader
    Dim sFieldName As String
    Dim xSettings As dbPacket = Nothing

    On Error GoTo GetEntity3_error

    oEntity = Nothing

    If (Cache Is Nothing) Then
      oCommand = New sqlclient.sqlCommand("select * from [" & Name & "] " & BuildSqlFilter(xFilter, Name, ""), dbConn)
      oCommand.CommandTimeout = dbCommandTimeout

      oReader = oCommand.ExecuteReader()
      If Not (oReader Is Nothing) Then
        If (oReader.HasRows) Then
          If (oReader.Read) Then
            ' The first pass only finds Settings, so the entity can be built with it before the
            ' ordinary fields are set in the second pass.
            For dwThis = 0 To oReader.FieldCount - 1
              If (UCase(oReader.GetName(dwThis)) = "SETTINGS") Then
                xSettings = New dbPacket(XmlHelper.StringToElement(oReader.GetValue(dwThis).ToString))
              End If
            Next
            oEntity = New dbEntity(Name, xSettings)

            For dwThis = 0 To oReader.FieldCount - 1
              sFieldName = oReader.GetName(dwThis).ToUpper
              If (sFieldName <> "SETTINGS") Then
                oEntity(oReader.GetName(dwThis)) = oReader(dwThis)
              End If
            Next
          End If
        End If
      End If
      oReader.Close()
      oCommand.Dispose()
      Return oEntity
    End If

    Return Cache.GetEntity(xFilter)

    Exit Function

GetEntity3_error:
    DealError(Err.Description & "  @  GetEntity3")
    Resume Next
  End Function

  ''' <summary>
  ''' Returns an Entities packet of every match. Types without a cache are read row by row from the
  ''' table. Cached types are scanned under the dictionary lock with TestFilter, and the Clone of
  ''' each match is appended.
  ''' </summary>
  Public Function GetEntities(xFilter As dbPacket) As dbPacket
    Dim oCommand As sqlclient.sqlCommand
    Dim oEntity As dbEntity
    Dim dwThis As Integer
    Dim oReader As sqlclient.SqlDataReader
    Dim sFieldName As String
    Dim xEntities As dbPacket
    Dim xSettings As dbPacket = Nothing

    On Error GoTo GetEntities_error

    oEntity = Nothing
    xEntities = New dbPacket("Entities")

    If (Cache Is Nothing) Then
      oCommand = New sqlclient.sqlCommand("select * from [" & Name & "] " & BuildSqlFilter(xFilter, Name, ""), dbConn)
      oCommand.CommandTimeout = dbCommandTimeout

      oReader = oCommand.ExecuteReader()
      If Not (oReader Is Nothing) Then
        Do While (oReader.Read)
          For dwThis = 0 To oReader.FieldCount - 1
            If (UCase(oReader.GetName(dwThis)) = "SETTINGS") Then
              xSettings = New dbPacket(XmlHelper.StringToElement(oReader.GetValue(dwThis).ToString))
            End If
          Next
          oEntity = New dbEntity(Name, xSettings)

          For dwThis = 0 To oReader.FieldCount - 1
            sFieldName = oReader.GetName(dwThis).ToUpper
            If (sFieldName <> "SETTINGS") Then
              oEntity.Item(oReader.GetName(dwThis)) = oReader(dwThis)
            End If
          Next
          xEntities.Append(oEntity)
        Loop
      End If
      oReader.Close()
      oCommand.Dispose()
      Return xEntities
    End If

    SyncLock Cache.m_Dictionary
      For Each oEntity In Cache.m_Dictionary.Values
        If (oEntity.TestFilter(xFilter, False)) Then
          xEntities.Append(oEntity.Clone)
        End If
      Next
    End SyncLock
    Return xEntities
    Exit Function

GetEntities_error:
    DealError(Err.Description & "  @  GetEntities")
    Resume Next
  End Function

  ''' <summary>
  ''' Types without a cache return Nothing; cached types add a new entry through Cache.AddNew with
  ''' an empty argument.
  ''' </summary>
  Public Function AddNew() As dbEntity
    On Error GoTo AddNew_error

    If Cache Is Nothing Then Return Nothing
    Return Cache.AddNew("")
    Exit Function

AddNew_error:
    DealError(Err.Description & "  @  defBase.AddNew")
    Resume Next
  End Function

  ''' <summary>
  ''' Returns "" when the entity is not found, and otherwise the field value with "" as its default.
  ''' </summary>
  Public Function GetField(sId As String, sField As String)
    Dim oEntity As dbEntity

    On Error GoTo GetField_error

    oEntity = GetEntity(sId)
    If (oEntity Is Nothing) Then Return ""

    Return oEntity.Item(sField, "")
    Exit Function

GetField_error:
    DealError(Err.Description & "  @  defBase.GetField")
    Resume Next
  End Function

End Class

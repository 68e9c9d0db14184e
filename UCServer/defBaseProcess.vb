''' <summary>
''' The generic entity layer: Get, Set, Create and Monitor over the cache (CDB), SQL (DB) and
''' the live store (LIVE), and Commit of live calls and connections to their history tables.
''' </summary>
Partial Friend Class defBase

	' Column names (upper case) of each table, read once from the database.
	Private Shared m_Columns As New Dictionary(Of String, Dictionary(Of String, String))

	Public Overridable Function ProcessGet(ByRef Msg As QueueMessage) As Response
		Dim sTableName, sExists, sSql, sSort As String
		Dim xFilter, xFields, xSort, xEntities, xOut, xResponse As dbPacket
		Dim dwMaxRows As Integer

		On Error GoTo ProcessGet_error
		sTableName = UCase(IIf(Name = "GENERAL", Msg.Item("Entity", "Session", False), Name))

		PreProcessGet(Msg)
		ProcessCustom("PREGET", Msg)
		PreProcessFilter(Msg)

		xFilter = Msg.SubPacket("Filter", True)
		xFields = Msg.SubPacket("Fields")
		xSort = Msg.SubPacket("Sort")
		dwMaxRows = Val(Msg.Item("MaxRows", Defaults.MaxRows))
		If dwMaxRows <= 0 Then dwMaxRows = Defaults.MaxRows
		sExists = Trim(Msg.Item("Exists", "") & "")
		sSql = ""

		If (Not Cache Is Nothing) AndAlso (Storage = "LIVE" Or (Len(sExists) = 0 And Len(sSql) = 0 And Not Msg.HasValue("Collation") And Not HasExpression(xFilter) And Not HasExpression(xFields))) Then
			sSort = ""
			If xSort.Count > 0 Then
				sSort = xSort.SubPacket(0).Name & IIf(UCase(Left(xSort.SubPacket(0).Attribute("Order", "") & " ", 1)) = "D", " Desc", "")
			End If
			xEntities = Cache.GetEntities(xFilter, "", sSort, 1, dwMaxRows)
			If xFields.Count > 0 And Not (xFields.Count = 1 And xFields.HasSubPacket("All")) Then
				xOut = New dbPacket("Entities")
				For Each xEntity As dbPacket In xEntities.SubPackets
					Dim oLive As dbEntity = Cache.GetItem(xEntity.Id)
					If oLive Is Nothing Then Continue For
					Dim xValues As dbPacket = Monitor.EntityValues(oLive, xFields)
					xValues.Rename(xEntity.Name)
					xOut.Append(xValues)
				Next
				xEntities = xOut
			End If
		Else
			xEntities = SqlGetEntities(Msg, Replace(sTableName, "]", "]]"), xFilter, xFields, xSort, dwMaxRows, sExists, sSql)
			If xEntities Is Nothing Then Return New Response("FAILURE", "DATAERROR")
		End If

		xResponse = New dbPacket("Packet")
		xResponse.Append(xEntities)
		xResponse.Value("RowsAffected") = xEntities.Count
		Return New Response("SUCCESS", xResponse)
		Exit Function

ProcessGet_error:
		DealError(Err.Description & "  @  ProcessGet: " & Msg.Packet.OuterXml)
		Resume Next
	End Function

	' True when a packet carries raw SQL (an Expression attribute) or a joined sub-entity.
	Private Function HasExpression(ByVal xPacket As dbPacket) As Boolean
		If xPacket Is Nothing OrElse xPacket.Count = 0 Then Return False
		For Each xChild As dbPacket In xPacket.SubPackets
			If Len(xChild.Attribute("Expression", "")) > 0 Then Return True
			' LocationArea is no table: its fields come from Areas.lib (QuickEntity LOCATIONAREA)
			If (xChild.HasSubPacket("") And UCase(xChild.Name) <> "LOCATIONAREA") Or InStr(xChild.Name, ".") > 0 Then Return True
			If UCase(Left(xChild.Name, 9)) = "CONDITION" Then Return True
		Next
		Return False
	End Function

	' Runs the select built from Fields, Filter, Exists, Sort and Collation.
	Private Function SqlGetEntities(ByVal Msg As QueueMessage, ByVal sTableName As String, ByVal xFilter As dbPacket, ByVal xFields As dbPacket, ByVal xSort As dbPacket, ByVal dwMaxRows As Integer, ByVal sExists As String, ByVal sSql As String) As dbPacket
		Dim sJoins, sCols, sWhere, sSort, sCollation, sDbName, sCol, sValue As String
		Dim xEntities, xEntity As dbPacket
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim oCommand As SqlClient.SqlCommand
		Dim oReader As SqlClient.SqlDataReader
		Dim dwThis As Integer
		Dim aSpecial As New List(Of String)

		On Error GoTo SqlGetEntities_error
		sJoins = ""
		sCols = BuildSqlFields(xFields, sTableName, sJoins)
		sWhere = BuildSqlFilter(xFilter, sTableName, sJoins)
		If UCase(Left(sExists, 4)) = "AND " Then sExists = Trim(Mid(sExists, 5))
		If Len(sExists) > 0 Then sWhere = IIf(Len(sWhere) = 0, " where ", sWhere & " and ") & sExists
		sSort = BuildSqlSort(xSort, sTableName)
		sCollation = BuildSqlCollation(Msg.SubPacket("Collation"), sSort)
		If sCols = "*" And Len(sJoins) > 0 Then sCols = "[" & sTableName & "].*"
		' Every entity carries its Id, as from the cache, whatever Fields names
		If sCols <> "*" Then sCols = "[" & sTableName & "].Id," & sCols
		If Len(sSql) = 0 Then
			sSql = "select top " & dwMaxRows & " " & sCols & sCollation & " from [" & sTableName & "] " & sJoins & sWhere & sSort
		End If
		ServerDiagnostics("SQL", sSql)

		sDbName = Msg.Item("Database", "", False)
		If (Len(sDbName) > 0) Then
			oConn = OpenConnection(sDbName)
			oCommand = New SqlClient.SqlCommand(sSql, oConn)
		Else
			DbCheck()
			oCommand = New SqlClient.SqlCommand(sSql, dbConn)
		End If
		oCommand.CommandTimeout = dbCommandTimeout

		xEntities = New dbPacket("Entities")
		On Error GoTo SqlGetEntities_failed
		oReader = oCommand.ExecuteReader()
		On Error GoTo SqlGetEntities_error
		Do While oReader.Read()
			xEntity = New dbPacket(sTableName)
			aSpecial.Clear()
			For dwThis = 0 To oReader.FieldCount - 1
				sCol = oReader.GetName(dwThis)
				If UCase(sCol) = "SETTINGS" Then
					sValue = oReader.GetValue(dwThis).ToString & ""
					If Len(sValue) > 0 Then
						For Each xSetting As dbPacket In UCDatabase.StringToPacket(sValue).SubPackets
							xEntity.Append(xSetting)
						Next
					End If
				ElseIf LCase(Left(sCol, 3)) = "sp_" Then
					aSpecial.Add(Mid(sCol, 4))
				ElseIf LCase(Left(sCol, 3)) = "xx_" Then
					xEntity.Value(sCol, Nothing) = oReader.GetValue(dwThis)
				Else
					' Joined columns come back as Sub_Field: file them under the sub-entity
					If InStr(sCol, "_") > 1 AndAlso xFields.HasSubPacket(Left(sCol, InStr(sCol, "_") - 1)) Then
						sCol = Left(sCol, InStr(sCol, "_") - 1) & "\" & Mid(sCol, InStr(sCol, "_") + 1)
					End If
					xEntity.Value(sCol, Nothing) = oReader.GetValue(dwThis)
				End If
			Next
			' Special fields (sp_ENT_Field) hold live state: fill them from the entity's cache
			For Each sCol In aSpecial
				Dim sEnt As String = Left(sCol, InStr(sCol, "_") - 1)
				Dim sField As String = Mid(sCol, InStr(sCol, "_") + 1)
				Dim sKey As String = "xx_" & sEnt & "_Id"
				Dim oLive As dbEntity = QuickEntity(sEnt, CStr(xEntity.Value(sKey, "")))
				' A joined entity's live field goes under that entity, as its other columns do
				If Not oLive Is Nothing Then xEntity.Value(IIf(sEnt = sTableName, "", sEnt & "\") & sField, Nothing) = oLive(sField, Nothing)
			Next
			For Each sCol In aSpecial
				xEntity.Remove("xx_" & Left(sCol, InStr(sCol, "_") - 1) & "_Id")
			Next
			xEntities.Append(xEntity)
		Loop
		oReader.Close()
		oCommand.Dispose()
		If Not oConn Is Nothing Then oConn.Close()
		Return xEntities

SqlGetEntities_failed:
		DealError(Err.Description & "  @  ProcessGet: " & sSql)
		If Not oConn Is Nothing Then oConn.Close()
		Return Nothing

SqlGetEntities_error:
		DealError(Err.Description & "  @  SqlGetEntities")
		Resume Next
	End Function

	Public Overridable Function ProcessSet(ByRef Msg As QueueMessage) As Response
		Dim sTableName, sChanges, sCleared As String
		Dim xFilter, xValues, xResponse As dbPacket
		Dim oEntity As dbEntity
		Dim aEntities As New List(Of dbEntity)
		Dim dwCount As Integer
		Dim bStateOnly, bCanCreate, bNoSendToHost As Boolean

		On Error GoTo ProcessSet_error
		sTableName = UCase(IIf(Name = "GENERAL", Msg.Item("Entity", "Session", False), Name))

		PreProcessFilter(Msg)
		ProcessCustom("PRESET", Msg)

		xFilter = Msg.SubPacket("Filter", True)
		xValues = Msg.SubPacket("Values", True)
		bStateOnly = Msg.HasValue("StateOnly")
		bNoSendToHost = Msg.HasValue("NoSendToHost")
		bCanCreate = IsTrue(Msg.Item("CanCreate", ""))

		If Not Cache Is Nothing Then
			SyncLock Cache.m_Dictionary
				For Each oEntity In Cache.m_Dictionary.Values
					If oEntity.TestFilter(xFilter, False) Then aEntities.Add(oEntity)
				Next
			End SyncLock
		Else
			For Each xRow As dbPacket In SqlGetEntities(New QueueMessage, sTableName, xFilter, New dbPacket("Fields"), Nothing, Defaults.MaxRows, "", "").SubPackets
				aEntities.Add(New dbEntity(sTableName, xRow))
			Next
		End If

		If aEntities.Count = 0 Then
			If bCanCreate Then
				' Create from the values plus the simple filter conditions (e.g. the Id)
				For Each xCond As dbPacket In xFilter.SubPackets
					If xCond.Count = 0 And UCase(xCond.Name) <> "ALL" And UCase(xCond.Name) <> "DELETED" And Not xValues.HasSubPacket(xCond.Name) Then
						xValues.Value(xCond.Name, Nothing) = xCond.InnerText
					End If
				Next
				Msg.Packet.Remove("Filter")
				Return ProcessCreate(Msg)
			End If
			xResponse = New dbPacket("Packet")
			xResponse.Value("RowsAffected") = 0
			Return New Response("SUCCESS", xResponse)
		End If

		For Each oEntity In aEntities
			sChanges = ""
			sCleared = ""
			For Each xValue As dbPacket In xValues.SubPackets
				If UCase(xValue.Name) = "ID" Then Continue For
				sChanges = sChanges & xValue.Name & ","
				If xValue.HasSubPacket("") Then
					oEntity.Remove(xValue.Name)
					oEntity.Append(xValue)
				ElseIf UCase(xValue.InnerText) = "NULL" Or Len(xValue.InnerText) = 0 Then
					oEntity(xValue.Name, Nothing) = ""
					sCleared = sCleared & xValue.Name & ","
				Else
					oEntity(xValue.Name, Nothing) = xValue.ToObject
				End If
			Next
			If (Storage <> "LIVE") And Not bStateOnly Then
				If Not WriteEntity(sTableName, oEntity, False, sCleared) Then Return New Response("FAILURE", "DATAERROR")
			End If
			dwCount += 1
			ProcessCustom("SET", HookMessage(Msg, oEntity))
			CheckMatch("UPDATE", sTableName, oEntity, sChanges)
			If Not bNoSendToHost AndAlso Not oEntity.HostSession Is Nothing AndAlso Storage <> "LIVE" Then
				ProcessCommandToHost("Set", Msg, oEntity, sChanges)
			End If
		Next

		xResponse = New dbPacket("Packet")
		xResponse.Value("RowsAffected") = dwCount
		Return New Response("SUCCESS", xResponse)
		Exit Function

ProcessSet_error:
		DealError(Err.Description & "  @  ProcessSet: " & Msg.Packet.OuterXml)
		Resume Next
	End Function

	Public Overridable Function ProcessCreate(ByRef Msg As QueueMessage) As Response
		Dim sTableName, sId As String
		Dim xValues, xResponse As dbPacket
		Dim oEntity As dbEntity

		On Error GoTo ProcessCreate_error
		sTableName = UCase(IIf(Name = "GENERAL", Msg.Item("Entity", "Session", False), Name))

		xValues = Msg.SubPacket("Values", True)
		sId = xValues.Value("Id", "")
		If Len(sId) = 0 Then sId = GetGuid(False)
		xValues.Value("Id", Nothing) = sId
		Msg.Packet.Value("Id", Nothing) = sId

		ProcessCustom("PRECREATE", Msg)
		xValues = Msg.SubPacket("Values", True)

		If Not Cache Is Nothing Then
			If Not Cache.GetItem(sId) Is Nothing Then Return New Response("FAILURE", "DUPLICATE")
			oEntity = Cache.AddNew(sId, xValues)
			' An entity a host adds (an ADD event) is hosted by that session
			If Len(oEntity.Value("HostId", "")) = 0 And xValues.HasValue("HostId") Then
				oEntity.HostId = xValues.Value("HostId", "")
				oEntity.HostSession = Msg.m_TcpSession
				oEntity.Remove("HostId")
			End If
		Else
			oEntity = New dbEntity(sTableName, xValues)
		End If
		If Storage <> "LIVE" Then
			If Not WriteEntity(sTableName, oEntity, True) Then
				If Not Cache Is Nothing Then Cache.Remove(sId)
				Return New Response("FAILURE", "DATAERROR")
			End If
			' The cached entity also gets the columns' defaults (e.g. Deleted)
			If Not Cache Is Nothing Then
				For Each xRow As dbPacket In SqlGetEntities(New QueueMessage, sTableName, New dbFilter("Id", sId), New dbPacket("Fields"), Nothing, 1, "", "").SubPackets
					oEntity.Merge(xRow, True)
				Next
			End If
		End If

		CheckMatch("ADD", sTableName, oEntity, "")
		ProcessCustom("CREATE", HookMessage(Msg, oEntity))

		xResponse = New dbPacket("Packet")
		xResponse.Value("Id") = sId
		xResponse.Value("RowsAffected") = 1
		Return New Response("SUCCESS", xResponse)
		Exit Function

ProcessCreate_error:
		DealError(Err.Description & "  @  ProcessCreate: " & Msg.Packet.OuterXml)
		Resume Next
	End Function

	Public Overridable Function ProcessMonitor(ByRef Msg As QueueMessage) As Response
		Dim sTableName, sMonitorId As String
		Dim oMonitor As Monitor
		Dim oResponse As Response

		On Error GoTo ProcessMonitor_error
		sTableName = UCase(IIf(Name = "GENERAL", Msg.Item("Entity", "Session", False), Name))
		sMonitorId = Msg.Item("MonitorId", "")
		If Len(sMonitorId) = 0 Then Return New Response("FAILURE", "MISSINGPARAMETER")
		If Msg.m_TcpSession Is Nothing Then Return New Response("FAILURE", "NOSESSION")

		ProcessCustom("MONITOR", Msg)
		PreProcessFilter(Msg)
		oMonitor = New Monitor(sMonitorId, Msg.m_TcpSession, sTableName, Msg.SubPacket("Filter").Clone("Filter"), Msg.SubPacket("Fields").Clone("Fields"))
		Monitor.Add(oMonitor)

		' Links ($#…) get only the events that follow
		If Left(sMonitorId, 2) = "$#" Then Return New Response("SUCCESS")

		oResponse = ProcessGet(Msg)
		If oResponse.Result <> "SUCCESS" Then Return oResponse
		For Each xEntity As dbPacket In oResponse.Packet.SubPacket("Entities").SubPackets
			SyncLock oMonitor.Ids
				oMonitor.Ids.Add(xEntity.Id)
			End SyncLock
			If Msg.HasValue("InitialValues") Or Not Msg.HasValue("SendValues") Then
				oMonitor.SendEvent("INITIAL", sTableName, xEntity.Id, xEntity, "")
			End If
		Next
		If Msg.HasValue("SendValues") Then Return oResponse
		Return New Response("SUCCESS")
		Exit Function

ProcessMonitor_error:
		DealError(Err.Description & "  @  ProcessMonitor")
		Resume Next
	End Function

	' GetSchema: the entity's columns, one <Column> each in <Schema>. A live Call, Connection or
	' Session has those of the history table Commit writes it to; other live entities the fields
	' of their cached rows.
	Public Function ProcessGetSchema(ByRef Msg As QueueMessage) As Response
		Dim oCols As New Dictionary(Of String, String)
		Dim xResponse As New dbPacket("Packet")
		Dim xSchema As dbPacket

		On Error GoTo ProcessGetSchema_error
		If Storage <> "LIVE" Then
			oCols = TableColumns(Name)
		ElseIf InStr(",CALL,CONNECTION,SESSION,ACDSESSION,", "," & Name & ",") > 0 Then
			oCols = TableColumns(Name & "HISTORY")
		Else
			SyncLock Cache.m_Dictionary
				For Each oEntity As dbEntity In Cache.m_Dictionary.Values
					For Each xField As dbPacket In oEntity.SubPackets
						If Left(xField.Name, 1) <> "_" Then oCols(UCase(xField.Name)) = xField.Name
					Next
				Next
			End SyncLock
		End If
		If oCols.Count = 0 Then Return New Response("FAILURE", "NOENTITY")

		xSchema = xResponse.SubPacket("Schema", True)
		For Each sCol As String In oCols.Values
			xSchema.AppendValues("Column=" & sCol)
		Next
		Return New Response("SUCCESS", xResponse)
		Exit Function

ProcessGetSchema_error:
		DealError(Err.Description & "  @  ProcessGetSchema")
		Resume Next
	End Function

	' Writes a live Call or Connection into its history table (CallHistory, ConnectionHistory).
	Public Sub Commit(ByVal oEntity As dbEntity)
		On Error GoTo Commit_error
		If oEntity Is Nothing Then Exit Sub
		Dim oCommand As New SqlClient.SqlCommand("delete from [" & Name & "HISTORY] where Id = @Id", dbConn)
		oCommand.Parameters.AddWithValue("@Id", oEntity.Id)
		oCommand.ExecuteNonQuery()
		oCommand.Dispose()
		If WriteEntity(Name & "HISTORY", oEntity, True) Then CheckMatch("ADD", Name & "HISTORY", oEntity)
		Exit Sub

Commit_error:
		DealError(Err.Description & "  @  Commit")
		Resume Next
	End Sub

	' The CREATE and SET hooks read the entity's values at the top of the packet
	Private Function HookMessage(ByVal Msg As QueueMessage, ByVal oEntity As dbEntity) As QueueMessage
		Dim oHook As New QueueMessage
		oHook.Packet = CType(oEntity, dbPacket).Clone("Packet")
		oHook.m_TcpSession = Msg.m_TcpSession
		Return oHook
	End Function

	Friend Sub CheckMatch(ByVal sEvent As String, ByVal sType As String, ByVal oEntity As dbEntity, Optional ByVal sChanges As String = "")
		Monitor.CheckMatch(sEvent, sType, oEntity, sChanges, Nothing)
	End Sub

	Friend Sub EnqueuePacket(ByVal xPacket As dbPacket)
		Queue.EnqueuePacket(xPacket)
	End Sub

	' The columns of a table, upper-cased name to name as declared.
	Friend Shared Function TableColumns(ByVal sTableName As String) As Dictionary(Of String, String)
		Dim oCols As Dictionary(Of String, String) = Nothing
		Dim oCommand As SqlClient.SqlCommand
		Dim oReader As SqlClient.SqlDataReader

		On Error GoTo TableColumns_error
		SyncLock m_Columns
			If m_Columns.TryGetValue(UCase(sTableName), oCols) Then Return oCols
		End SyncLock
		oCols = New Dictionary(Of String, String)
		oCommand = New SqlClient.SqlCommand("select * from [" & Replace(sTableName, "]", "]]") & "] where 1=0", dbConn)
		oReader = oCommand.ExecuteReader()
		For dwThis As Integer = 0 To oReader.FieldCount - 1
			oCols(UCase(oReader.GetName(dwThis))) = oReader.GetName(dwThis)
		Next
		oReader.Close()
		oCommand.Dispose()
		If oCols.Count > 0 Then
			SyncLock m_Columns
				m_Columns(UCase(sTableName)) = oCols
			End SyncLock
		End If
		Return oCols

TableColumns_error:
		DealError(Err.Description & "  @  TableColumns " & sTableName)
		Return oCols
	End Function

	' Inserts (or updates by Id) one entity. Fields that are columns go to their columns, the
	' rest (not in-memory "_" fields or live special fields) into the Settings XML.
	Friend Shared Function WriteEntity(ByVal sTableName As String, ByVal oEntity As dbEntity, ByVal bInsert As Boolean, Optional ByVal sCleared As String = "") As Boolean
		Dim oCols As Dictionary(Of String, String)
		Dim oCommand As SqlClient.SqlCommand
		Dim xSettings As New dbPacket("Settings")
		Dim sNames, sParams, sSets, sCol, sKey As String
		Dim dwParam As Integer
		Dim oValue As Object
		Dim oDone As New Dictionary(Of String, Boolean)

		On Error GoTo WriteEntity_error
		oCols = TableColumns(sTableName)
		If oCols.Count = 0 Then Return False
		oCommand = New SqlClient.SqlCommand()
		oCommand.Connection = dbConn
		oCommand.CommandTimeout = dbCommandTimeout
		sNames = "" : sParams = "" : sSets = ""

		For Each xField As dbPacket In oEntity.SubPackets
			sKey = UCase(xField.Name)
			If Left(sKey, 1) = "_" Or oDone.ContainsKey(sKey) Then Continue For
			oDone(sKey) = True
			If xField.HasSubPacket("") Then
				' A sub-packet (e.g. CallerContact) fills its <Name>Id column
				If oCols.ContainsKey(sKey & "ID") And Not oDone.ContainsKey(sKey & "ID") And Len(xField.Value("Id", "")) > 0 Then
					oDone(sKey & "ID") = True
					AddColumn(oCommand, oCols(sKey & "ID"), xField.Value("Id", ""), dwParam, sNames, sParams, sSets)
				ElseIf oCols.ContainsKey("SETTINGS") Then
					xSettings.Append(xField)
				End If
			ElseIf oCols.ContainsKey(sKey) And sKey <> "SETTINGS" Then
				oValue = xField.ToObject
				If UCase(CStr(oValue & "")) = "NULL" Then oValue = DBNull.Value
				AddColumn(oCommand, oCols(sKey), oValue, dwParam, sNames, sParams, sSets)
			ElseIf InStr(SpecialFields, "," & sKey & ",") = 0 And oCols.ContainsKey("SETTINGS") Then
				xSettings.Append(xField)
			End If
		Next
		If oCols.ContainsKey("STATE") And Not oDone.ContainsKey("STATE") And Len(oEntity.State) > 0 And oEntity.State <> "UNKNOWN" Then
			AddColumn(oCommand, oCols("STATE"), oEntity.State, dwParam, sNames, sParams, sSets)
		End If
		For Each sCol In Split(UCase(sCleared), ",")
			If oCols.ContainsKey(sCol) And Not oDone.ContainsKey(sCol) And sCol <> "ID" And sCol <> "SETTINGS" Then
				oDone(sCol) = True
				AddColumn(oCommand, oCols(sCol), DBNull.Value, dwParam, sNames, sParams, sSets)
			End If
		Next
		If oCols.ContainsKey("SETTINGS") Then
			AddColumn(oCommand, oCols("SETTINGS"), IIf(xSettings.Count > 0, xSettings.OuterXml, DBNull.Value), dwParam, sNames, sParams, sSets)
		End If

		If bInsert Then
			oCommand.CommandText = "insert into [" & Replace(sTableName, "]", "]]") & "] (" & Mid(sNames, 2) & ") values (" & Mid(sParams, 2) & ")"
		Else
			oCommand.CommandText = "update [" & Replace(sTableName, "]", "]]") & "] set " & Mid(sSets, 2) & " where Id = @Id"
		End If
		oCommand.Parameters.AddWithValue("@Id", oEntity.Id)
		ServerDiagnostics("SQL", oCommand.CommandText)
		On Error GoTo WriteEntity_failed
		oCommand.ExecuteNonQuery()
		oCommand.Dispose()
		Return True

WriteEntity_failed:
		DealError(Err.Description & "  @  WriteEntity: " & oCommand.CommandText)
		Return False

WriteEntity_error:
		DealError(Err.Description & "  @  WriteEntity")
		Resume Next
	End Function

	Private Shared Sub AddColumn(ByVal oCommand As SqlClient.SqlCommand, ByVal sCol As String, ByVal oValue As Object, ByRef dwParam As Integer, ByRef sNames As String, ByRef sParams As String, ByRef sSets As String)
		If UCase(sCol) = "ID" Then
			sNames = sNames & ",[" & sCol & "]"
			sParams = sParams & ",@Id"
			Exit Sub
		End If
		' Bit columns read back as True/False
		If TypeOf oValue Is String AndAlso (UCase(oValue) = "TRUE" Or UCase(oValue) = "FALSE") Then oValue = (UCase(oValue) = "TRUE")
		dwParam += 1
		sNames = sNames & ",[" & sCol & "]"
		sParams = sParams & ",@p" & dwParam
		sSets = sSets & ",[" & sCol & "]=@p" & dwParam
		oCommand.Parameters.AddWithValue("@p" & dwParam, oValue)
	End Sub

End Class

''' <summary>
''' A list of entity rows (the Entities element of a reply). When it was made with a monitor, the
''' Session hands it that monitor's events: ADD and UPDATE merge the event's Values into the row
''' with that Id, REMOVE takes the row out, and Added, Updated or Removed is raised after the
''' change. INITIAL only merges. Updated names the changed fields, comma separated.
''' </summary>
Public Class Entities
	Inherits dbPacketList

	Public Event Added(ByVal sEntityId As String, ByVal _Entity As Entity)
	Public Event Updated(ByVal sEntityId As String, ByVal _Entity As Entity, ByVal sChanges As String)
	Public Event Removed(ByVal sEntityId As String)

	' The Monitor request behind the list, sent again after a reconnect
	Friend Request As dbPacket
	Private m_Session As Session
	Private m_MonitorId As String
	Private m_RowName As String

	Friend Sub New(ByVal xRows As XmlElement, ByVal sRowName As String, ByVal oSession As Session, ByVal sMonitorId As String)
		MyBase.New(xRows)
		m_RowName = sRowName
		m_Session = oSession
		m_MonitorId = sMonitorId
	End Sub

	Default Public Overloads ReadOnly Property Item(ByVal sId As String) As Entity
		Get
			Return Item("Id", sId)
		End Get
	End Property

	''' <summary>
	''' The first row whose field has this value (compared without regard to case), or Nothing.
	''' </summary>
	Default Public Overloads ReadOnly Property Item(ByVal sField As String, ByVal sValue As String) As Entity
		Get
			Dim xRow As XmlElement
			SyncLock m_xNode
				xRow = FindRow(sField, sValue)
			End SyncLock
			If xRow Is Nothing Then Return Nothing
			Return New Entity(New dbPacket(xRow), Me)
		End Get
	End Property

	''' <summary>
	''' Stops following the monitor.
	''' </summary>
	Public Sub Dispose()
		If m_Session IsNot Nothing Then m_Session.RemoveList(m_MonitorId)
		m_Session = Nothing
	End Sub

	Private Function FindRow(ByVal sField As String, ByVal sValue As String) As XmlElement
		For Each xNode As XmlNode In m_xNode.ChildNodes
			If TypeOf xNode Is XmlElement AndAlso StrComp(New dbPacket(CType(xNode, XmlElement)).Value(sField, ""), sValue, CompareMethod.Text) = 0 Then
				Return CType(xNode, XmlElement)
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Brings the list up to date with a fresh copy of its rows, raising the events of the
	''' differences.
	''' </summary>
	Friend Sub Resync(ByVal xRows As XmlElement)
		Dim sIds As String = ","
		Dim xEvent As dbPacket

		If xRows Is Nothing Then Exit Sub
		For Each xNode As XmlNode In xRows.ChildNodes
			If Not TypeOf xNode Is XmlElement Then Continue For
			xEvent = New dbPacket("Packet", "Event=UPDATE")
			xEvent.Append(New dbPacket(CType(xNode, XmlElement)).Clone("Values"))
			ApplyEvent(xEvent)
			sIds = sIds & xEvent.Value("Values\Id", "") & ","
		Next
		For Each sId As String In Split(GetIDs, ",")
			If Len(sId) > 0 And InStr(sIds, "," & sId & ",", CompareMethod.Text) = 0 Then ApplyEvent(New dbPacket("Packet", "Event=REMOVE,Id=" & sId))
		Next
	End Sub

	Friend Sub ApplyEvent(ByVal Packet As dbPacket)
		On Error GoTo ErrorHandler

		Dim sEvent As String = UCase(Packet.Value("Event", ""))
		Dim sId As String = Packet.Value("Id", "")
		Dim xValues As XmlElement = Packet.XmlElement("Values")
		Dim xRow As XmlElement
		Dim xOld As XmlElement
		Dim bNew As Boolean
		Dim sChanges As String = ""

		If Len(sId) = 0 And xValues IsNot Nothing Then sId = New dbPacket(xValues).Value("Id", "")
		If Len(sId) = 0 Then Exit Sub

		SyncLock m_xNode
			xRow = FindRow("Id", sId)
			If sEvent = "REMOVE" Then
				If xRow IsNot Nothing Then m_xNode.RemoveChild(xRow)
			ElseIf xValues IsNot Nothing Then
				If xRow Is Nothing Then
					bNew = True
					' A new row takes the name of the rows already there.
					If m_xNode.FirstChild IsNot Nothing Then m_RowName = m_xNode.FirstChild.Name
					xRow = m_xNode.OwnerDocument.CreateElement(m_RowName)
					xRow.AppendChild(m_xNode.OwnerDocument.CreateElement("Id")).InnerText = sId
					m_xNode.AppendChild(xRow)
				End If
				For Each xNode As XmlNode In xValues.ChildNodes
					If Not TypeOf xNode Is XmlElement Then Continue For
					xOld = xRow.Item(xNode.Name)
					If xOld Is Nothing Then
						xRow.AppendChild(m_xNode.OwnerDocument.ImportNode(xNode, True))
					ElseIf xOld.InnerXml <> xNode.InnerXml Then
						xRow.ReplaceChild(m_xNode.OwnerDocument.ImportNode(xNode, True), xOld)
					Else
						Continue For
					End If
					sChanges = sChanges & IIf(Len(sChanges) > 0, ",", "") & xNode.Name
				Next
			End If
		End SyncLock

		If sEvent = "REMOVE" Then
			If xRow IsNot Nothing Then RaiseEvent Removed(sId)
		ElseIf sEvent = "INITIAL" Or xRow Is Nothing Then
		ElseIf bNew Then
			RaiseEvent Added(sId, New Entity(New dbPacket(xRow), Me))
		ElseIf Len(sChanges) > 0 Then
			RaiseEvent Updated(sId, New Entity(New dbPacket(xRow), Me), sChanges)
		End If
		Exit Sub

ErrorHandler:
		Common.DealError(Err.Description & "  @  Entities.ApplyEvent")
		Resume Next
	End Sub

End Class

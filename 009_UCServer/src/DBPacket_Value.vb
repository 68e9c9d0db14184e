'dbPacket's value default, its String conversions, Item and Merge
Partial Public Class dbPacket

	'Second default overload: p("Tag", "") reads a value (or the default), p("Tag", True) = x writes one.
	'p("Tag") and p("Tag", True) stay the sub-packet; a sub-packet reads as its value through CType.
	Default Public Property SubPacket(ByVal sField As String, ByVal oDefault As Object) As Object
		Get
			Return Value(sField, oDefault)
		End Get
		Set(ByVal value As Object)
			Me.Value(sField, oDefault) = value
		End Set
	End Property

	'The same sub-packet as the default property
	Public Property Item(ByVal sPacket As String, Optional ByVal bCanCreate As Boolean = False) As dbPacket
		Get
			Return SubPacket(sPacket, bCanCreate)
		End Get
		Set(ByVal value As dbPacket)
			SubPacket(sPacket, bCanCreate) = value
		End Set
	End Property

	'A packet used as a String is its value ("" for an empty packet)
	Public Shared Widening Operator CType(ByVal p As dbPacket) As String
		If p Is Nothing Then Return ""
		Return p.InnerText
	End Operator

	'A String assigned to a sub-packet becomes its value
	Public Shared Narrowing Operator CType(ByVal s As String) As dbPacket
		Dim p As New dbPacket("xml")
		p.InnerText = s
		Return p
	End Operator

	'Copy each sub-packet of Packet into this packet, replacing the one of the same name.
	'With bKeepExisting, sub-packets this packet already holds stay as they are.
	Public Sub Merge(ByVal Packet As dbPacket, ByVal bKeepExisting As Boolean)
		On Error GoTo ErrorHandler

		If (Packet Is Nothing) OrElse (Packet.m_xNode Is Nothing) Then Exit Sub
		If m_xNode Is Nothing Then m_xNode = CreateElement(Packet.Name)

		For Each xNew As XmlNode In Packet.m_xNode.ChildNodes
			If xNew.NodeType <> XmlNodeType.Element Then Continue For
			Dim xOld As XmlElement = GetElement(m_xNode, xNew.Name)
			If xOld Is Nothing Then
				CopyElement(GetElement(m_xNode, xNew.Name, True), xNew)
			ElseIf Not bKeepExisting Then
				CopyElement(xOld, xNew)
			End If
		Next
		Exit Sub

ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.Merge")
		Resume Next
	End Sub

End Class

'The one XML document that every packet's elements belong to, and the element helpers
'that dbPacket and the rest of the code use. Names are matched without regard to case.
Public Module XmlHelper

	Public ReadOnly gxDoc As New XmlDocument

	'Parse XML text and import its root element into the global document (Nothing for empty text)
	Public Function StringToElement(ByVal sXml As String) As XmlElement
		If Len(sXml) = 0 Then Return Nothing
		Dim xDoc As New XmlDocument
		xDoc.LoadXml(sXml)
		SyncLock gxDoc
			Return CType(gxDoc.ImportNode(xDoc.DocumentElement, True), XmlElement)
		End SyncLock
	End Function

	'A new element of the global document; a packet without a name is called "xml"
	Public Function CreateElement(ByVal sName As String) As XmlElement
		If Len(sName) = 0 Then sName = "xml"
		SyncLock gxDoc
			Return gxDoc.CreateElement(sName)
		End SyncLock
	End Function

	'Replace the attributes and content of xDest with copies of those of xSource
	Public Sub CopyElement(ByVal xDest As XmlElement, ByVal xSource As XmlElement)
		If xDest Is Nothing Then Exit Sub
		Dim xCopy As XmlElement = Nothing
		If Not (xSource Is Nothing) Then
			SyncLock gxDoc
				xCopy = CType(xDest.OwnerDocument.ImportNode(xSource, True), XmlElement)
			End SyncLock
		End If
		xDest.RemoveAll()
		If xCopy Is Nothing Then Exit Sub
		While xCopy.Attributes.Count > 0
			xDest.Attributes.Append(xCopy.Attributes.Remove(xCopy.Attributes(0)))
		End While
		While xCopy.HasChildNodes
			xDest.AppendChild(xCopy.FirstChild)
		End While
	End Sub

	'Find the element at sPath below xNode. The path's parts are split by "\": a name,
	'"#n" for the n-th child element (from 0) or "!id" for the child whose Id is id.
	'With bCreate, a missing named element is added. An empty path gives xNode itself.
	Public Function GetElement(ByVal xNode As XmlNode, ByVal sPath As String, Optional ByVal bCreate As Boolean = False) As XmlElement
		If xNode Is Nothing Then Return Nothing

		For Each sPart As String In Split(sPath, "\")
			If Len(sPart) = 0 Then Continue For
			Dim xFound As XmlNode = Nothing
			Dim iIndex As Integer = -1
			If Left(sPart, 1) = "#" Then iIndex = CInt(Mid(sPart, 2))

			For Each xChild As XmlNode In xNode.ChildNodes
				If xChild.NodeType <> XmlNodeType.Element Then Continue For
				If iIndex >= 0 Then
					If iIndex = 0 Then xFound = xChild : Exit For
					iIndex -= 1
				ElseIf Left(sPart, 1) = "!" Then
					Dim xId As XmlElement = GetElement(xChild, "Id")
					If Not (xId Is Nothing) AndAlso UCase(xId.InnerText) = UCase(Mid(sPart, 2)) Then xFound = xChild : Exit For
				ElseIf UCase(xChild.Name) = UCase(sPart) Then
					xFound = xChild : Exit For
				End If
			Next

			If (xFound Is Nothing) And bCreate And InStr("#!", Left(sPart, 1)) = 0 Then
				xFound = xNode.AppendChild(CreateElement(sPart))
			End If
			If xFound Is Nothing Then Return Nothing
			xNode = xFound
		Next
		Return TryCast(xNode, XmlElement)
	End Function

End Module

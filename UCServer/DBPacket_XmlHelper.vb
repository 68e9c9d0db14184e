' Returns a named sub-packet's XML element copied into the caller's XmlDocument, or Nothing when
' no sub-packet is found.
Imports System.Xml

Partial Public Class dbPacket

	Public Function GetNode(ByVal xDoc As XmlDocument, ByVal sNode As String, Optional ByVal bCreate As Boolean = False) As XmlNode
		On Error GoTo ErrorHandler

		Dim xReturn As dbPacket = SubPacket(sNode, bCreate)
		If (xReturn Is Nothing) Then Return Nothing
		' Importing deep-copies the element so xDoc can append it.
		Return xDoc.ImportNode(xReturn.XmlElement, True)
		Exit Function

ErrorHandler:
		Common.DealError(Err.Description & "  @  dbRow.getNode")
		Resume Next
	End Function

End Class

'The filter of a request: <Filter><Name>value</Name>...</Filter>; repeated names mean OR
Public Class dbFilter
	Inherits dbPacket

	Public Sub New()
		MyBase.New("Filter")
	End Sub

	'sValues as name=value,name=value or a bare name such as "All"
	Public Sub New(ByVal sValues As String)
		MyBase.New("Filter", sValues)
	End Sub

	Public Sub New(ByVal sName As String, ByVal oValue As Object)
		MyBase.New("Filter")
		Add(sName, oValue)
	End Sub

	'Add a condition; a second one of the same name is an alternative
	Public Sub Add(ByVal sName As String, ByVal oValue As Object)
		Dim xNode As XmlElement = CreateElement(sName)
		xNode.InnerText = oValue & ""
		Append(xNode)
	End Sub

End Class

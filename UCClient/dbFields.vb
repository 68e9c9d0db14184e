'The fields a request asks for: "All,LocationArea\All" gives <Fields><All/><LocationArea><All/></LocationArea></Fields>
Public Class dbFields
	Inherits dbPacket

	Public Sub New(ByVal sFields As String)
		MyBase.New("Fields")
		For Each sField As String In Split(sFields, ",")
			XmlHelper.GetElement(m_xNode, sField, True)
		Next
	End Sub

End Class

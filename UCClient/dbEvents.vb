'The events a monitor asks for, in the shape of dbFields: <Events><All/>...</Events>
Public Class dbEvents
	Inherits dbPacket

	Public Sub New(ByVal sEvents As String)
		MyBase.New("Events")
		For Each sEvent As String In Split(sEvents, ",")
			XmlHelper.GetElement(m_xNode, sEvent, True)
		Next
	End Sub

End Class

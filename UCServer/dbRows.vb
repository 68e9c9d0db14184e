'The rows of a packet (e.g. a reply's <Entities>), enumerated as dbRow
Public Class dbRows
	Inherits dbPacketList
	Implements IEnumerable

	Public Sub New(ByVal Packet As dbPacket)
		MyBase.New(Packet.XmlElement)
	End Sub

	Public Shadows Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
		Return New dbPacketEnumerator("Row", m_xNode, m_Name)
	End Function

End Class

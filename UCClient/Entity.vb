''' <summary>
''' One entity row. It shares the XML of the packet it is made from, so a row taken from a live
''' Entities list shows that list's updates, and values set on it stay in the list. List is the
''' Entities the row belongs to (Nothing for a stand-alone row); the row keeps it alive.
''' </summary>
Public Class Entity
	Inherits dbPacket

	Private m_List As Entities

	Public Sub New(ByVal Packet As dbPacket, ByVal List As Entities)
		MyBase.New(Packet.XmlElement(""))
		m_List = List
	End Sub

End Class

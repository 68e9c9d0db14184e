'A connection on a device, as the equipment drivers keep it
Public Class Connection
	Inherits dbPacket

	Public Created As Date

	Public Sub New()
		MyBase.New("Connection")
	End Sub

End Class

'The options of a request (SendValues, MaxRows, ...); they go at the top level of the request packet
Public Class dbOptions
	Inherits dbPacket

	Public Sub New()
		MyBase.New("Options")
	End Sub

	'sOptions as name=value,name or a bare name such as "SendValues"
	Public Sub New(ByVal sOptions As String)
		MyBase.New("Options", sOptions)
	End Sub

	Public Sub Add(ByVal sName As String, ByVal oValue As Object)
		Value(sName, True) = oValue
	End Sub

End Class

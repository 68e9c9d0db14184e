'The values of a request: <Values><Name>value</Name>...</Values>
Public Class dbValues
	Inherits dbPacket

	Public Sub New()
		MyBase.New("Values")
	End Sub

	'sValues as name=value,name=value
	Public Sub New(ByVal sValues As String)
		MyBase.New("Values", sValues)
	End Sub

	'Set a value; an empty value is kept, so that it clears the field
	Public Sub Add(ByVal sName As String, ByVal oValue As Object)
		Value(sName, True) = oValue
	End Sub

End Class

''' <summary>
''' The outcome of a command handled by the server: a Result (SUCCESS, FAILURE, PENDING), an
''' optional ErrorCode and the payload packet that the queue writes back to the requester.
''' </summary>
Friend Class Response
	Inherits dbResult

	Public Result As String

	Public Sub New(ByVal sResult As String)
		MyBase.New(sResult)
		Result = sResult
	End Sub

	Public Sub New(ByVal sResult As String, ByVal sErrorCode As String)
		MyBase.New(sResult, sErrorCode)
		Result = sResult
	End Sub

	Public Sub New(ByVal sResult As String, ByVal xPacket As dbPacket)
		MyBase.New(sResult, xPacket)
		Result = sResult
	End Sub
End Class

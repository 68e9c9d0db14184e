''' <summary>
''' Signature for delivering a result object against a request id.
''' </summary>
Public Delegate Sub Delegate_Response(ByVal sRequestId As String, ByVal Result As dbResult)

''' <summary>
''' The HQ online-services link: the HQ's requests are served like any session's (replies go
''' back on the link through HqSession); its reply to the link's GetId starts the login.
''' </summary>
Partial Module modFederation
	Partial Public Class Federation
		Friend Sub ProcessHQ(ByVal Packet As dbPacket)
			On Error GoTo ErrorHandler
			If Packet.HasValue("Result") Then
				If UCase(Packet.Value("RequestId", "")) = "GETSESSIONID" Or UCase(Packet.Value("RequestId", "")) = "LOGINSERVICE" Then
					ProcessResponse(Packet.Value("RequestId", ""), Packet)
				End If
				' Once the HQ has accepted the login the link is Ready: its answers then keep it alive
				If UCase(Packet.Value("RequestId", "")) = "LOGINSERVICE" Then Ready = (UCase(Packet("Result")) = "SUCCESS")
				Exit Sub
			End If
			If Not HqSession Is Nothing Then Queue.EnqueuePacket(Packet, HqSession)
			Exit Sub

ErrorHandler:
			DealError(Err.Description & "  @  Federation.ProcessHQ")
			Resume Next
		End Sub
	End Class
End Module

''' <summary>
''' Delivery of a message to one destination: a local user's inbox, or a federated peer
''' ("user@domain") through the federation that the peer's server monitors.
''' </summary>
Partial Class defMessage

	Public Function SendMessage(ByVal sDestination As String, ByVal xMessage As dbPacket) As Boolean
		Dim sDomain, sUserId, sFolderId As String
		Dim oUser, oFederation As dbEntity
		Dim xValues As dbPacket
		Dim oCreate As QueueMessage

		On Error GoTo ErrHandler
		xValues = xMessage.Clone("Values")
		xValues.Remove("Id")
		xValues.Remove("FolderId")
		xValues.Value("Destination") = sDestination
		xValues.Value("Unread") = 1

		If InStr(sDestination, "@") > 0 Then
			sDomain = Mid(sDestination, InStr(sDestination, "@") + 1)
			oFederation = gDefExtraData.GetEntity("EntityType", "FD", "Domain", sDomain)
			If oFederation Is Nothing Then Return False
			sUserId = oFederation("ForeignId", "") & ""
			If Len(sUserId) = 0 Then Return False
			xValues.Value("UserId") = sUserId
		Else
			oUser = gDefUser.GetEntity("ShortName", sDestination)
			If oUser Is Nothing Then Return False
			sFolderId = GetFolderId(oUser.Id, "FI")
			xValues.Value("UserId") = oUser.Id
			xValues.Value("FolderId") = sFolderId
		End If

		oCreate = New QueueMessage
		oCreate.Packet.Append(xValues)
		Return ProcessCreate(oCreate).Result = "SUCCESS"

ErrHandler:
		DealError(Err.Description & "  @  defMessage.SendMessage")
		Resume Next
	End Function
End Class

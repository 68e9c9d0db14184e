'The entities a service hosts: "id" or "id=hostId", comma separated,
'gives <Hosts><Host><Id>id</Id><HostId>hostId</HostId></Host>...</Hosts>
Public Class dbHosts
	Inherits dbPacket

	Public Sub New(ByVal sHosts As String)
		MyBase.New("Hosts")
		For Each sHost As String In Split(sHosts, ",")
			If Len(sHost) > 0 Then Append(New dbPacket("Host", "Id=" & Replace(sHost, "=", ",HostId=", , 1)))
		Next
	End Sub

End Class

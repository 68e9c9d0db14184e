''' <summary>
''' The UCClient example: connect to a running UCServer, create a company, read it back, and
''' watch it change. Argument: the server as host:port (default 127.0.0.1:21050).
''' </summary>
Module Example

	Private WithEvents Companies As Entities

	Sub Main(ByVal args() As String)
		Dim sServer As String = IIf(args.Length > 0, args(0), "127.0.0.1:21050")
		Dim scSession As New Session
		Dim Result As dbResult
		Dim sId As String

		Result = scSession.AutoConnectService(sServer, "UCClient Example", "SVC", "")
		Console.WriteLine("Login: " & Result.Success & " " & Result.ErrorCode)
		If Not Result.Success Then Exit Sub

		Result = scSession.dbCreate("COMPANY", New dbValues("DisplayName=Example Ltd"))
		sId = Result.Packet.Value("Id", "")
		Console.WriteLine("Created: " & sId)

		Result = scSession.dbGet("COMPANY", New dbFilter("Id", sId), New dbFields("Id,DisplayName"))
		Console.WriteLine("Read: " & Result.FirstEntity.Value("DisplayName", ""))

		Companies = scSession.dbGetEntities("COMPANY", New dbFilter("Id", sId), New dbFields("Id,DisplayName"), True)
		scSession.dbSet("COMPANY", New dbFilter("Id", sId), New dbValues("DisplayName=Example Two Ltd"))
		Threading.Thread.Sleep(2000)

		scSession.Disconnect()
	End Sub

	Private Sub Companies_Updated(ByVal sEntityId As String, ByVal _Entity As Entity, ByVal sChanges As String) Handles Companies.Updated
		Console.WriteLine("Changed " & sChanges & ": " & _Entity.Value("DisplayName", ""))
	End Sub

End Module

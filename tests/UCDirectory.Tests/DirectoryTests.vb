' The shared server fixture, an ADDRESSBOOK row for the Access plug-in on the shipped Contacts.mdb,
' and UCDirectory started as a user does: mono, -debug, its window
Public Class DirectoryFixture
    Inherits ServerFixture

    Public Client As New Session
    Public AddressBookId As String

    Public Sub New()
        Client.AutoConnectService("127.0.0.1:" & Port, "Tests", "SVC", "")
        AddressBookId = Create("Contacts", Exe("008_UCDirectory", "addinAccess.dll"))
        Run(Exe("008_UCDirectory", "UCDirectory.exe"), "-debug -Server=127.0.0.1 -Port=" & Port)
    End Sub

    ' An ADDRESSBOOK row for addinAccess.Access in the plug-in file given, on Contacts.mdb
    Public Function Create(ByVal sName As String, ByVal sPlugin As String) As String
        Return Client.dbCreate("ADDRESSBOOK", New dbValues("Name=" & sName & ",ShortName=addinAccess.Access,Filename=" & sPlugin & ",Database=" & Exe("008_UCDirectory", "Contacts.mdb"))).Packet.Value("Id")
    End Function

    Public Function State(ByVal sId As String) As String
        Return Client.dbGet("ADDRESSBOOK", New dbFilter("Id", sId)).FirstEntity.Value("State")
    End Function

End Class

Public Class DirectoryTests
    Implements IClassFixture(Of DirectoryFixture)

    Private F As DirectoryFixture

    Public Sub New(ByVal Fixture As DirectoryFixture)
        F = Fixture
    End Sub

    <Fact>
    Public Sub AddressBookRowGetsLoaded()
        Assert.True(ServerFixture.WaitFor(Function() F.State(F.AddressBookId) = "LOADED"), "State " & F.State(F.AddressBookId))
    End Sub

    <Fact>
    Public Sub SearchTelReturnsTheContactThroughTheServer()
        Assert.True(ServerFixture.WaitFor(Function() F.State(F.AddressBookId) = "LOADED"))
        ' The server answers PENDING at once and passes on the host's answer later, both under the
        ' request's own id
        Dim xAnswer As dbPacket = Nothing
        Dim h As Delegate_Monitor = Sub(sId As String, sEvent As String, x As dbPacket)
                                        If sId = "Search1" AndAlso sEvent <> "PENDING" Then xAnswer = x
                                    End Sub
        AddHandler F.Client.AsyncMonitor, h
        ' Phone1 "+44 20 7946 0001" in Contacts.mdb
        F.Client.dbCommand("ADDRESSBOOK", "SEARCHTEL", New dbPacket("Packet", "Id=" & F.AddressBookId & ",Tel=442079460001"), "Search1")
        Assert.True(ServerFixture.WaitFor(Function() xAnswer IsNot Nothing))
        RemoveHandler F.Client.AsyncMonitor, h
        Assert.Equal("SUCCESS", xAnswer.Value("Result"))
        Assert.Equal("Jane Smith", New dbResult(xAnswer).FirstEntity.Value("Contact"))
    End Sub

    <Fact>
    Public Sub MissingPluginFileGivesFailed()
        ' Added while UCDirectory runs, so it arrives through the monitor
        Dim sId As String = F.Create("Missing", ServerFixture.Exe("008_UCDirectory", "missing.dll"))
        Assert.True(ServerFixture.WaitFor(Function() F.State(sId) = "FAILED"), "State " & F.State(sId))
    End Sub

End Class

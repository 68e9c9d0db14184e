' The shared server fixture, an ADDRESSBOOK row for the Access plug-in on the shipped Contacts.mdb,
' and UCDirectory started as a user does: mono, -debug, its window
Public Class DirectoryFixture
    Inherits ServerFixture

    Public Client As New Session
    Public AddressBookId As String

    Public Sub New()
        Client.AutoConnectService("127.0.0.1:" & Port, "Tests", "SVC", "")
        AddressBookId = Create("Contacts", Exe("UCDirectory", "addinAccess.dll"))
        Run(Exe("UCDirectory", "UCDirectory.exe"), "-debug -Server=127.0.0.1 -Port=" & Port)
    End Sub

    ' An ADDRESSBOOK row for addinAccess.Access in the plug-in file given, on Contacts.mdb
    Public Function Create(ByVal sName As String, ByVal sPlugin As String) As String
        Return Client.dbCreate("ADDRESSBOOK", New dbValues("Name=" & sName & ",ShortName=addinAccess.Access,Filename=" & sPlugin & ",Database=" & Exe("UCDirectory", "Contacts.mdb"))).Packet.Value("Id")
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
    Public Sub MissingPluginFileOrThrowingLoadGivesFailed()
        ' Added while UCDirectory runs, so it arrives through the monitor
        Dim sId As String = F.Create("Missing", ServerFixture.Exe("UCDirectory", "missing.dll"))
        Assert.True(ServerFixture.WaitFor(Function() F.State(sId) = "FAILED"), "State " & F.State(sId))
        sId = F.Client.dbCreate("ADDRESSBOOK", New dbValues("Name=Throwing,ShortName=UCDirectory.Tests.ThrowingContacts,Filename=" & GetType(ThrowingContacts).Assembly.Location)).Packet.Value("Id")
        Assert.True(ServerFixture.WaitFor(Function() F.State(sId) = "FAILED"), "State " & F.State(sId))
    End Sub

End Class

' A contacts source whose Load throws
Public Class ThrowingContacts
    Implements Interfaces.IDeviceContacts
    Public Event DeviceEvent(ByVal xPacket As dbPacket) Implements Interfaces.IDeviceContacts.DeviceEvent
    Public Event PendingEvent(ByVal Result As dbResult) Implements Interfaces.IDeviceContacts.PendingEvent
    Public Property State As String = "" Implements Interfaces.IDeviceContacts.State
    Public Function Load() As dbResult Implements Interfaces.IDeviceContacts.Load
        Throw New IO.FileNotFoundException("No contacts file")
    End Function
    Public Function Unused(ByVal Config As dbPacket) As dbResult Implements Interfaces.IDeviceContacts.Configure, Interfaces.IDeviceContacts.Initialize
        Return Nothing
    End Function
    Public Function Unused() As dbResult Implements Interfaces.IDeviceContacts.Unload, Interfaces.IDeviceContacts.CacheRecord, Interfaces.IDeviceContacts.CacheStop
        Return Nothing
    End Function
    Public Function Unused(ByVal sEntity As String) As dbResult Implements Interfaces.IDeviceContacts.CacheStart
        Return Nothing
    End Function
    Public Function Search(ByVal sEntity As String, ByVal Filter As dbPacket) As dbResult Implements Interfaces.IDeviceContacts.Search
        Return Nothing
    End Function
End Class

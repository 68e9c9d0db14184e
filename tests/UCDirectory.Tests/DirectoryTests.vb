' A server on a free port with a new database folder, an ADDRESSBOOK row for the Access plug-in on
' the shipped Contacts.mdb, and UCDirectory started as a user does: mono, -debug, its window
Public Class DirectoryFixture
    Implements IDisposable

    Public Client As New Session
    Public AddressBookId As String
    Private Server, Directory, Xvfb As Process
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "ucdir" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Here As String = IO.Path.GetDirectoryName(New Uri(GetType(DirectoryFixture).Assembly.CodeBase).LocalPath)

    Public Sub New()
        Dim iPort As Integer = 30000 + New Random().Next(0, 3000) * 10
        Server = Start(Exe("009_UCServer", "UCServer.exe"), "-debug -Port=" & iPort & " -DbInstance=" & Folder)
        WaitFor(Function() Client.AutoConnectService("127.0.0.1:" & iPort, "Tests", "SVC", "").Success, 60)
        AddressBookId = Create("Contacts", Exe("008_UCDirectory", "addinAccess.dll"))
        Dim sDisplay As String = Environment.GetEnvironmentVariable("DISPLAY")
        If Len(sDisplay) = 0 Then
            sDisplay = ":" & New Random().Next(100, 900)
            Xvfb = Process.Start("Xvfb", sDisplay & " -nolisten tcp")
        End If
        Directory = Start(Exe("008_UCDirectory", "UCDirectory.exe"), "-debug -Server=127.0.0.1 -Port=" & iPort, sDisplay)
    End Sub

    ' An ADDRESSBOOK row for addinAccess.Access in the plug-in file given, on Contacts.mdb
    Public Function Create(ByVal sName As String, ByVal sPlugin As String) As String
        Return Client.dbCreate("ADDRESSBOOK", New dbValues("Name=" & sName & ",ShortName=addinAccess.Access,Filename=" & sPlugin & ",Database=" & Exe("008_UCDirectory", "Contacts.mdb"))).Packet.Value("Id")
    End Function

    Public Function State(ByVal sId As String) As String
        Return Client.dbGet("ADDRESSBOOK", New dbFilter("Id", sId)).FirstEntity.Value("State")
    End Function

    ' <root>/<part>/src/bin/<configuration of this run>/net48/<name>
    Public Function Exe(ByVal sPart As String, ByVal sName As String) As String
        Dim sRoot As String = Here
        Do Until IO.File.Exists(IO.Path.Combine(sRoot, "Directory.Build.props"))
            sRoot = IO.Path.GetDirectoryName(sRoot)
        Loop
        Return IO.Path.Combine(sRoot, sPart, "src", "bin", IO.Path.GetFileName(IO.Path.GetDirectoryName(Here)), "net48", sName)
    End Function

    Private Function Start(ByVal sExe As String, ByVal sArgs As String, Optional ByVal sDisplay As String = Nothing) As Process
        Dim si As New ProcessStartInfo("mono", """" & sExe & """ " & sArgs)
        si.UseShellExecute = False
        si.WorkingDirectory = IO.Path.GetDirectoryName(sExe)
        si.EnvironmentVariables("MONO_IOMAP") = "all"
        If sDisplay IsNot Nothing Then si.EnvironmentVariables("DISPLAY") = sDisplay
        Return Process.Start(si)
    End Function

    Public Shared Function WaitFor(ByVal f As Func(Of Boolean), Optional ByVal iSeconds As Integer = 30) As Boolean
        For i As Integer = 1 To iSeconds * 4
            If f() Then Return True
            Thread.Sleep(250)
        Next
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In New Process() {Directory, Server, Xvfb}
            If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill()
        Next
        Server.WaitForExit(5000)
        If IO.Directory.Exists(Folder) Then IO.Directory.Delete(Folder, True)
    End Sub

End Class

Public Class DirectoryTests
    Implements IClassFixture(Of DirectoryFixture)

    Private F As DirectoryFixture

    Public Sub New(ByVal Fixture As DirectoryFixture)
        F = Fixture
    End Sub

    <Fact>
    Public Sub AddressBookRowGetsLoaded()
        Assert.True(DirectoryFixture.WaitFor(Function() F.State(F.AddressBookId) = "LOADED"), "State " & F.State(F.AddressBookId))
    End Sub

    <Fact>
    Public Sub SearchTelReturnsTheContactThroughTheServer()
        Assert.True(DirectoryFixture.WaitFor(Function() F.State(F.AddressBookId) = "LOADED"))
        ' The server answers PENDING at once and passes on the host's answer later, both under the
        ' request's own id
        Dim xAnswer As dbPacket = Nothing
        Dim h As Delegate_Monitor = Sub(sId As String, sEvent As String, x As dbPacket)
                                        If sId = "Search1" AndAlso sEvent <> "PENDING" Then xAnswer = x
                                    End Sub
        AddHandler F.Client.AsyncMonitor, h
        ' Phone1 "+44 20 7946 0001" in Contacts.mdb
        F.Client.dbCommand("ADDRESSBOOK", "SEARCHTEL", New dbPacket("Packet", "Id=" & F.AddressBookId & ",Tel=442079460001"), "Search1")
        Assert.True(DirectoryFixture.WaitFor(Function() xAnswer IsNot Nothing))
        RemoveHandler F.Client.AsyncMonitor, h
        Assert.Equal("SUCCESS", xAnswer.Value("Result"))
        Assert.Equal("Jane Smith", New dbResult(xAnswer).FirstEntity.Value("Contact"))
    End Sub

    <Fact>
    Public Sub MissingPluginFileGivesFailed()
        ' Added while UCDirectory runs, so it arrives through the monitor
        Dim sId As String = F.Create("Missing", F.Exe("008_UCDirectory", "missing.dll"))
        Assert.True(DirectoryFixture.WaitFor(Function() F.State(sId) = "FAILED"), "State " & F.State(sId))
    End Sub

End Class

' A server on a free port with a new database folder, and a client of it that checks the results
Public Class ServerFixture
    Implements IDisposable

    Public Port As Integer = FreePort()
    Public Client As New Session
    Private Server As Process
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "ucimport" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        Dim sRoot As String = sDir
        Do Until IO.File.Exists(IO.Path.Combine(sRoot, "Directory.Build.props"))
            sRoot = IO.Path.GetDirectoryName(sRoot)
        Loop
        Dim si As New ProcessStartInfo("mono", "UCServer.exe -debug -Port=" & Port & " -DbInstance=" & Folder)
        si.WorkingDirectory = IO.Path.Combine(sRoot, "009_UCServer", "src", "bin", IO.Path.GetFileName(IO.Path.GetDirectoryName(sDir)), "net48")
        si.UseShellExecute = False
        si.EnvironmentVariables("MONO_IOMAP") = "all"
        Server = Process.Start(si)
        If Not ImportTests.WaitFor(Function() Client.AutoConnectService("127.0.0.1:" & Port, "Tests", "SVC", "").Success, 60) Then Throw New Exception("no server")
    End Sub

    ' A base port whose TCP ports +0 to +8 are free, so that no other server answers in its place
    Private Shared Function FreePort() As Integer
        Dim oRandom As New Random()
        Do
            Dim iPort As Integer = 30000 + oRandom.Next(0, 3000) * 10
            Try
                For i As Integer = 0 To 8
                    Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Any, iPort + i)
                    oListener.Start()
                    oListener.Stop()
                Next
                Return iPort
            Catch
            End Try
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Server.HasExited Then Server.Kill()
        Server.WaitForExit(5000)
        Try
            IO.Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class

' frmMain as after Configure of "Microsoft Access": its session connected to the server, and the
' plug-in loaded from addinAccess.dll beside it and initialized on a contacts file of n rows
Public Class ImportTests
    Implements IClassFixture(Of ServerFixture)

    Private F As ServerFixture

    Public Sub New(ByVal Fixture As ServerFixture)
        F = Fixture
    End Sub

    Public Shared Function WaitFor(ByVal f As Func(Of Boolean), Optional ByVal iSeconds As Integer = 30) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do Until f()
            If Now > dEnd Then Return False
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    Private Function Configured(ByVal sCompany As String, ByVal n As Integer) As ImportContacts.frmMain
        Dim sFile As String = IO.Path.GetTempFileName()
        Dim sScript As String = "CREATE TABLE Contacts (Id INTEGER PRIMARY KEY, CompanyName TEXT(50), Contact TEXT(50), City TEXT(50));"
        For i As Integer = 1 To n
            sScript &= vbLf & "INSERT INTO Contacts VALUES (" & i & ", '" & sCompany & "', 'Lee " & i & "', 'Leeds');"
        Next
        IO.File.WriteAllText(sFile, sScript)

        Dim frm As New ImportContacts.frmMain
        Dim h As IntPtr = frm.Handle
        Dim Plugin As Interfaces.IDeviceContacts = ImportContacts.Common.CreateNetObjectFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "addinAccess.dll"), "addinAccess.Access")
        Plugin.Initialize(New dbPacket("Config", "Database=" & sFile))
        Field(frm, "m_Plugin").SetValue(frm, Plugin)
        CType(Field(frm, "gSession").GetValue(frm), Session).Connect("127.0.0.1:" & F.Port)
        Return frm
    End Function

    Private Function Field(ByVal frm As Object, ByVal sName As String) As FieldInfo
        Return frm.GetType().GetField(sName, BindingFlags.NonPublic Or BindingFlags.Instance)
    End Function

    ' Clicks a button through its handler and waits for the worker's END
    Private Sub Run(ByVal frm As ImportContacts.frmMain, ByVal sHandler As String)
        frm.GetType().GetMethod(sHandler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, New Object() {Nothing, EventArgs.Empty})
        Assert.True(WaitFor(Function() frm.btnConfigure.Enabled), "the worker did not end")
    End Sub

    Private Function Company(ByVal sDisplayName As String) As dbPacket
        Return F.Client.dbGet("COMPANY", New dbFilter("DisplayName", sDisplayName)).FirstEntity
    End Function

    <Fact>
    Public Sub ImportCreatesEachCompany()
        Dim frm As ImportContacts.frmMain = Configured("Acme", 3)
        Run(frm, "btnImport_Click")
        Assert.Equal(3, frm.grdAdd.Rows.Count)
        Assert.Equal("Finished - 3 records processed", frm.StatusLabel.Text)
        Assert.Equal("Leeds", Company("Lee 2, Acme").Value("Town"))
        Assert.Equal("Acme", Company("Lee 2, Acme").Value("Company"))
    End Sub

    <Fact>
    Public Sub SecondImportRejectsThem()
        Run(Configured("Globex", 2), "btnImport_Click")
        Dim frm As ImportContacts.frmMain = Configured("Globex", 2)
        Run(frm, "btnImport_Click")
        Assert.Equal(0, frm.grdAdd.Rows.Count)
        Assert.Equal(2, frm.grdReject.Rows.Count)
    End Sub

    <Fact>
    Public Sub StopEndsARunningImport()
        Dim frm As ImportContacts.frmMain = Configured("Umbrella", 300)
        Dim Click As MethodInfo = frm.GetType().GetMethod("btnImport_Click", BindingFlags.NonPublic Or BindingFlags.Instance)
        Click.Invoke(frm, New Object() {Nothing, EventArgs.Empty})
        Assert.Equal("Sto&p", frm.btnImport.Text)
        Assert.True(WaitFor(Function() frm.grdAdd.Rows.Count > 0))
        Run(frm, "btnImport_Click")
        Assert.InRange(frm.grdAdd.Rows.Count, 0, 299)
    End Sub

    <Fact>
    Public Sub SampleStopsAt25RowsAndWritesNothing()
        Dim frm As ImportContacts.frmMain = Configured("Initech", 30)
        Run(frm, "btnSample_Click")
        Assert.Equal(25, frm.grdSample.Rows.Count)
        Assert.Equal("Add", frm.grdSample.Rows(0).Cells(0).Value)
        Assert.Equal("25 sample rows displayed", frm.StatusLabel.Text)
        Assert.Equal("", Company("Lee 1, Initech").Value("Id"))
    End Sub

End Class

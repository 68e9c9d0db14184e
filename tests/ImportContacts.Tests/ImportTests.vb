' The shared server fixture, and a client of it that checks the results
Public Class ImportFixture
    Inherits ServerFixture

    Public Client As New Session

    Public Sub New()
        Client.AutoConnectService("127.0.0.1:" & Port, "Tests", "SVC", "")
    End Sub
End Class

' frmMain as after Configure of "Microsoft Access": its session connected to the server, and the
' plug-in loaded from addinAccess.dll beside it and initialized on a contacts file of n rows
Public Class ImportTests
    Implements IClassFixture(Of ImportFixture)

    Private F As ImportFixture

    Public Sub New(ByVal Fixture As ImportFixture)
        F = Fixture
    End Sub

    Private Function Configured(ByVal sCompany As String, ByVal n As Integer, Optional ByVal sCity As String = "Leeds") As ImportContacts.frmMain
        Dim sFile As String = IO.Path.GetTempFileName()
        Dim sScript As String = "CREATE TABLE Contacts (Id INTEGER PRIMARY KEY, CompanyName TEXT(50), Contact TEXT(50), City TEXT(50));"
        For i As Integer = 1 To n
            sScript &= vbLf & "INSERT INTO Contacts VALUES (" & i & ", '" & sCompany & "', 'Lee " & i & "', '" & sCity & "');"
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
        Assert.True(ServerFixture.WaitFor(Function() frm.btnConfigure.Enabled, 30, AddressOf Application.DoEvents), "the worker did not end")
    End Sub

    Private Function Company(ByVal sDisplayName As String) As dbPacket
        Return F.Client.dbGet("COMPANY", New dbFilter("DisplayName", sDisplayName)).FirstEntity
    End Function

    ' Closes the next message box that opens (on any thread) while this thread pumps its events
    Private Boxed As Boolean
    Private Sub CloseMessageBoxes()
        Dim t As New Windows.Forms.Timer With {.Interval = 200, .Enabled = True}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f.GetType().Name = "MessageBoxForm" Then f.BeginInvoke(New MethodInvoker(AddressOf f.Close)) : Boxed = True : t.Stop()
                               Next
                           End Sub
    End Sub

    ' frmOld, its session connected, reading the Contacts file sScript makes (none: a missing file)
    Private Function OldForm(ByVal sScript As String) As ImportContacts.frmOld
        Dim sFile As String = IO.Path.GetTempFileName()
        If sScript IsNot Nothing Then IO.File.WriteAllText(sFile, sScript) Else IO.File.Delete(sFile)
        Dim frm As New ImportContacts.frmOld
        Field(frm, "dbConn").GetValue(frm).ConnectionString = "Data Source=" & sFile
        CType(Field(frm, "sess").GetValue(frm), Session).Connect("127.0.0.1:" & F.Port)
        Return frm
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
    Public Sub SecondImportUpdatesThem()
        Run(Configured("Globex", 2), "btnImport_Click")
        Dim frm As ImportContacts.frmMain = Configured("Globex", 2, "York")
        Run(frm, "btnImport_Click")
        Assert.Equal(0, frm.grdAdd.Rows.Count)
        Assert.Equal(2, frm.grdUpdate.Rows.Count)
        Assert.Equal("York", Company("Lee 2, Globex").Value("Town"))
    End Sub

    <Fact>
    Public Sub FailedStartEndsTheRun()
        Dim frm As ImportContacts.frmMain = Configured("Hooli", 1)
        CType(Field(frm, "m_Plugin").GetValue(frm), Interfaces.IDeviceContacts).Initialize(New dbPacket("Config", "Database=/nonexistent"))
        CloseMessageBoxes()
        Run(frm, "btnImport_Click")
        Assert.True(Boxed)
        Assert.Equal("Im&port", frm.btnImport.Text)
        Assert.Equal("Could not import contacts", frm.StatusLabel.Text)
    End Sub

    <Fact>
    Public Sub OldFormKeepsEachPhone()
        Dim frm As ImportContacts.frmOld = OldForm("CREATE TABLE Contacts (Options TEXT(255));" & vbLf & "INSERT INTO Contacts VALUES ('{NAME=Kim}{COMPANY=Hooli}{MOBILE=07700 1}{HOME=0113 1}{PHONE2=0113 2}');")
        frm.GetType().GetMethod("BackgroundWorker1_DoWork", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, New Object() {Nothing, Nothing})
        Dim xTel As dbPacket = Company("Kim, Hooli")("Telephone")
        Assert.Equal(New String() {"07700 1", "0113 1", "0113 2"}, New String() {xTel.Value("MobileTel"), xTel.Value("HomeTel"), xTel.Value("Phone2")})
    End Sub

    <Fact>
    Public Sub OldFormReportsAFailedRead()
        Dim frm As ImportContacts.frmOld = OldForm(Nothing)
        CloseMessageBoxes()
        frm.BackgroundWorker1.RunWorkerAsync()
        Assert.True(ServerFixture.WaitFor(Function() Boxed, 30, AddressOf Application.DoEvents))
    End Sub

    <Fact>
    Public Sub StopEndsARunningImport()
        Dim frm As ImportContacts.frmMain = Configured("Umbrella", 300)
        Dim Click As MethodInfo = frm.GetType().GetMethod("btnImport_Click", BindingFlags.NonPublic Or BindingFlags.Instance)
        Click.Invoke(frm, New Object() {Nothing, EventArgs.Empty})
        Assert.Equal("Sto&p", frm.btnImport.Text)
        Assert.True(ServerFixture.WaitFor(Function() frm.grdAdd.Rows.Count > 0, 30, AddressOf Application.DoEvents))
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

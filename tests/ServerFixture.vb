' A server on a free port with a new database folder, and a client of it that checks the results
' (shared by the ImportContacts and UcViewer tests)
Public Class ServerFixture
    Implements IDisposable

    Public Port As Integer = FreePort()
    Public Client As New Session
    Private Server As Process
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "ucserver-tests" & Guid.NewGuid().ToString("N"))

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
        If Not WaitFor(Function() Client.AutoConnectService("127.0.0.1:" & Port, "Tests", "SVC", "").Success, 60) Then Throw New Exception("no server")
    End Sub

    ' Runs the forms' events while it waits
    Public Shared Function WaitFor(ByVal f As Func(Of Boolean), Optional ByVal iSeconds As Integer = 30) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do Until f()
            If Now > dEnd Then Return False
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
        Return True
    End Function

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

' Starts the programs under test as a user does: mono with MONO_IOMAP=all, from their own build folders
Public Module Programs

    Private ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)

    ' <root>/<part>/src/bin/<configuration of this run>/net48/<name>
    Public Function Exe(ByVal sPart As String, ByVal sName As String) As String
        Dim sRoot As String = Here
        Do Until IO.File.Exists(IO.Path.Combine(sRoot, "Directory.Build.props"))
            sRoot = IO.Path.GetDirectoryName(sRoot)
        Loop
        Return IO.Path.Combine(sRoot, sPart, "src", "bin", IO.Path.GetFileName(IO.Path.GetDirectoryName(Here)), "net48", sName)
    End Function

    Public Function Start(ByVal sExe As String, ByVal sArgs As String, Optional ByVal sDisplay As String = Nothing) As Process
        Dim si As New ProcessStartInfo("mono", """" & sExe & """ " & sArgs)
        si.UseShellExecute = False
        si.WorkingDirectory = IO.Path.GetDirectoryName(sExe)
        si.RedirectStandardOutput = True
        si.EnvironmentVariables("MONO_IOMAP") = "all"
        ' The server records the services it provisions in a registry store of the run's own
        si.EnvironmentVariables("MONO_REGISTRY_PATH") = IO.Path.Combine(IO.Path.GetTempPath(), "ucreg-" & Process.GetCurrentProcess().Id)
        If sDisplay IsNot Nothing Then si.EnvironmentVariables("DISPLAY") = sDisplay
        Dim p As Process = Process.Start(si)
        p.BeginOutputReadLine()
        Return p
    End Function

    Private Function Free(ByVal iPort As Integer) As Boolean
        Try
            Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Any, iPort)
            l.Start()
            l.Stop()
            Return True
        Catch
            Return False
        End Try
    End Function

    ' A server on a base port whose ports are free, with a new database folder
    Public Function StartServer(ByRef iPort As Integer) As Process
        Do
            iPort = 30000 + New Random().Next(0, 3000) * 10
        Loop Until Enumerable.Range(iPort, 9).All(AddressOf Free)
        Dim sDb As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "ucdb" & iPort)).FullName
        Return Start(Exe("009_UCServer", "UCServer.exe"), "-debug -Port=" & iPort & " -DbInstance=" & sDb)
    End Function

    ' The run's display for the programs' windows, else a new Xvfb
    Public Function Display(ByRef Xvfb As Process) As String
        Dim s As String = Environment.GetEnvironmentVariable("DISPLAY")
        If Len(s) > 0 Then Return s
        s = ":" & New Random().Next(100, 900)
        Xvfb = Process.Start("Xvfb", s & " -nolisten tcp")
        Return s
    End Function

    ' A session logged in to the server, retried while the server starts
    Public Function Login(ByVal iPort As Integer) As Session
        Dim s As New Session
        WaitFor(Function() s.AutoConnectService("127.0.0.1:" & iPort, "Tests", "SVC", "").Success, 30)
        Return s
    End Function

    Public Function WaitFor(ByVal f As Func(Of Boolean), Optional ByVal iSeconds As Integer = 20) As Boolean
        For i As Integer = 1 To iSeconds * 4
            If f() Then Return True
            Thread.Sleep(250)
        Next
        Return False
    End Function

    Public Sub Kill(ByVal ParamArray ps() As Process)
        For Each p As Process In ps
            If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill()
        Next
    End Sub

End Module

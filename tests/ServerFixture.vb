' A UCServer started as its users start it (mono, -debug) on a base port whose ports are free, with its
' database folder, registry store and event-log folder in a temp folder of its own, and the programs a
' test starts beside it. Dispose ends them all, and the services the server started, and removes the folder.
Public Class ServerFixture
    Implements IDisposable

    Public Port As Integer
    Public ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "uctests" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly Started As New List(Of Process)
    Private Server As Process

    Public Sub New()
        Dim oRandom As New Random(Guid.NewGuid().GetHashCode())
        Do
            Port = 30000 + oRandom.Next(0, 3000) * 10
        Loop Until Free(Port, Port + 8)
        Start()
    End Sub

    Private Shared Function Free(ByVal iFirst As Integer, ByVal iLast As Integer) As Boolean
        Try
            For i As Integer = iFirst To iLast
                Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Any, i)
                l.Start()
                l.Stop()
            Next
            Return True
        Catch
            Return False
        End Try
    End Function

    ' Starts the server (again, on the same port and database), and waits until its last listener (+8) is open
    Public Sub Start()
        Server = Run(Exe("UCServer", "UCServer.exe"), "-debug -Port=" & Port & " -DbInstance=" & IO.Path.Combine(Folder, "db"))
        WaitFor(Function() Not Free(Port + 8, Port + 8), 60)
    End Sub

    Public Sub [Stop]()
        Server.Kill()
        Server.WaitForExit()
    End Sub

    ' <root>/<part>/bin/<configuration of this run>/net48/<name>
    Public Shared Function Exe(ByVal sPart As String, ByVal sName As String) As String
        Dim sHere As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        Dim sRoot As String = sHere
        Do Until IO.File.Exists(IO.Path.Combine(sRoot, "Directory.Build.props"))
            sRoot = IO.Path.GetDirectoryName(sRoot)
        Loop
        Return IO.Path.Combine(sRoot, sPart, "bin", IO.Path.GetFileName(IO.Path.GetDirectoryName(sHere)), "net48", sName)
    End Function

    ' A program as its users start it: mono, or with a lock file mono-service (in the foreground), with
    ' MONO_IOMAP=all, from its own folder; it shares the server's registry store and event-log folder,
    ' and ends with the fixture
    Public Function Run(ByVal sExe As String, ByVal sArgs As String, Optional ByVal sLock As String = Nothing) As Process
        Dim si As New ProcessStartInfo(IIf(sLock Is Nothing, "mono", "mono-service"), IIf(sLock Is Nothing, "", "--no-daemon -l:" & sLock & " ") & """" & sExe & """ " & sArgs)
        si.UseShellExecute = False
        si.WorkingDirectory = IO.Path.GetDirectoryName(sExe)
        si.RedirectStandardOutput = True
        si.EnvironmentVariables("MONO_IOMAP") = "all"
        si.EnvironmentVariables("MONO_REGISTRY_PATH") = IO.Path.Combine(Folder, "registry")
        si.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & IO.Path.Combine(Folder, "eventlog")
        Dim p As Process = Process.Start(si)
        p.BeginOutputReadLine()
        Started.Add(p)
        Return p
    End Function

    ' What the programs wrote to the event log
    Public Function EventLog() As String
        EventLog = ""
        If Not IO.Directory.Exists(IO.Path.Combine(Folder, "eventlog")) Then Exit Function
        For Each sFile As String In IO.Directory.GetFiles(IO.Path.Combine(Folder, "eventlog"), "*.log", IO.SearchOption.AllDirectories)
            EventLog &= IO.File.ReadAllText(sFile)
        Next
    End Function

    ' Waits until f gives True (False once the time is up); a test whose windows live on its own thread
    ' hands on their events with Pump (Application.DoEvents)
    Public Shared Function WaitFor(ByVal f As Func(Of Boolean), Optional ByVal iSeconds As Integer = 30, Optional ByVal Pump As Action = Nothing) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do Until f()
            If Now > dEnd Then Return False
            If Pump IsNot Nothing Then Pump()
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In Started
            If Not p.HasExited Then p.Kill()
            p.WaitForExit(5000)
        Next
        ' The services the server started (stubs/Scm): mono-service's lock file holds the process id
        For Each sLock As String In IO.Directory.GetFiles(Folder, "service.lock", IO.SearchOption.AllDirectories)
            Try
                Process.GetProcessById(CInt(Val(IO.File.ReadAllText(sLock)))).Kill()
            Catch
            End Try
        Next
        Try
            IO.Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class

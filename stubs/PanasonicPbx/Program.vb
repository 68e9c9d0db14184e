' Stands in for the Panasonic PBX that equPanasonic2 drives: a console program that listens
' on TCP (port 33333, or the port given as the first argument) and speaks its CSTA link.
Module Program
    Sub Main(ByVal args() As String)
        Dim oSwitch As New Switch(If(args.Length > 0, CInt(Val(args(0))), 33333))
        oSwitch.AddDefaults()
        Switch.Log = True
        oSwitch.Start()
        Console.WriteLine("Stand-in PBX listening on 127.0.0.1:" & oSwitch.Port)
        For Each oExt As Extension In oSwitch.Extensions
            Console.WriteLine("  extension " & oExt.Number & " " & oExt.Name)
        Next
        Console.WriteLine("Phones: call <ext> <ext> | answer <ext> | hangup <ext> | hold <ext> | retrieve <ext>")
        Do
            Dim sLine As String = Console.ReadLine()
            ' Without a console (input closed) the switch just runs.
            If sLine Is Nothing Then Thread.Sleep(Timeout.Infinite)
            Dim sWords() As String = Split(Trim(sLine) & "  ", " ")
            If Len(sWords(0)) = 0 Then Continue Do
            SyncLock oSwitch.Lock
                Dim iError As Integer = oSwitch.Phone(sWords(0), sWords(1), sWords(2))
                oSwitch.FlushEvents()
                Console.WriteLine(If(iError = 0, "ok", "error " & iError))
            End SyncLock
        Loop
    End Sub
End Module

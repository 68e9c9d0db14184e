' Stands in for the Panasonic PBX that 005_equPanasonic2 drives: a console program that listens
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
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

''' <summary>
''' What the viewers share: the one session with the server, which frmMain connects, and the
''' delegate that frmTable and frmSessMonitor use to bring a monitor event onto their UI thread.
''' </summary>
Public Module modViewer
    Public scSession As New Session

    Public Delegate Sub MonitorEvent_Delegate(ByVal sEvent As String, ByVal xPacket As dbPacket)
End Module

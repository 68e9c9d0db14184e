''' <summary>
''' Signature for monitor notifications carrying a monitor id, event name and packet.
''' </summary>
Public Delegate Sub Delegate_Monitor(ByVal sMonitorId As String, ByVal sEventName As String, ByVal xPacket As dbPacket)

''' <summary>
''' Marks an old packet callback contract as obsolete.
''' </summary>
<Obsolete()>
Friend Interface ICallback
  Sub Callback(ByVal Packet As dbPacket)
End Interface

Public Delegate Sub Delegate_Event(ByVal sEventCategory As String, ByVal sEventName As String, ByVal xPacket As dbPacket)

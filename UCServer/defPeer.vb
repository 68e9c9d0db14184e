''' <summary>
''' Peers: users of federated servers whose presence is mirrored here (cached, CDB). A Monitor
''' on a peer starts watching it on its own server (defBase.ProcessCustom, MonitorPeer).
''' </summary>
Friend Class defPeer
	Inherits defBase
End Class

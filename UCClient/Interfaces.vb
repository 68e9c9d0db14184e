Namespace Interfaces

	'A PBX driver hosted by UCTelephony
	Public Interface IEquipment
		Event EquipmentEvent(ByVal Packet As dbPacket)
		Property DebugMode() As Integer
		Function Configure(ByVal Config As dbPacket) As dbResult
		Function Connect() As dbResult
		Function Disconnect() As dbResult
		Function GetDirectory() As dbResult
		Function FeatureCommand(ByVal Packet As dbPacket) As dbResult
		Function GetProperty(ByVal sProperty As String) As Object
		Sub SetProperty(ByVal sProperty As String, ByVal oValue As Object)
		Function Initialize(ByVal Config As dbPacket) As dbResult
		Function Monitor(ByVal sDevice As String, ByVal sClassType As String) As dbResult
		Function Snapshot(ByVal sDevice As String) As dbResult
		Function Unmonitor(ByVal sDevice As String) As dbResult
		Function AgentCommand(ByVal Packet As dbPacket) As dbResult
		Function ConnectionCommand(ByVal Packet As dbPacket) As dbResult
	End Interface

	'A contacts source (address book) plug-in hosted by UCDirectory and ImportContacts
	Public Interface IDeviceContacts
		Event DeviceEvent(ByVal xPacket As dbPacket)
		Event PendingEvent(ByVal Result As dbResult)
		Property State() As String
		Function Configure(ByVal Config As dbPacket) As dbResult
		Function Initialize(ByVal Config As dbPacket) As dbResult
		Function Load() As dbResult
		Function Unload() As dbResult
		Function Search(ByVal sEntity As String, ByVal Filter As dbPacket) As dbResult
		Function CacheStart(ByVal sEntity As String) As dbResult
		Function CacheRecord() As dbResult
		Function CacheStop() As dbResult
	End Interface

End Namespace

'The outcome of a request: its Result (SUCCESS, FAILURE or PENDING), its ErrorCode and its packet
Public Class dbResult

	Private m_Result As String = ""
	Private m_ErrorCode As String = ""
	Private m_Packet As dbPacket

	Public Sub New(ByVal sResult As String)
		Me.New(sResult, "")
	End Sub

	Public Sub New(ByVal sResult As String, ByVal sErrorCode As String)
		m_Result = sResult
		m_ErrorCode = sErrorCode
		m_Packet = New dbPacket("Packet")
	End Sub

	'A result that hands back a packet (e.g. a configuration)
	Public Sub New(ByVal sResult As String, ByVal Packet As dbPacket)
		m_Result = sResult
		m_Packet = Packet
		If m_Packet Is Nothing Then m_Packet = New dbPacket("Packet")
	End Sub

	'A reply packet: <Packet><Result/><ErrorCode/>...</Packet>
	Public Sub New(ByVal ResponsePacket As dbPacket)
		Me.New("", ResponsePacket)
		m_Result = m_Packet.Value("Result", "")
		m_ErrorCode = m_Packet.Value("ErrorCode", "")
	End Sub

	Public ReadOnly Property Success() As Boolean
		Get
			Return UCase(m_Result) = "SUCCESS"
		End Get
	End Property

	Public ReadOnly Property Pending() As Boolean
		Get
			Return UCase(m_Result) = "PENDING"
		End Get
	End Property

	Public ReadOnly Property ErrorCode() As String
		Get
			Return m_ErrorCode
		End Get
	End Property

	Public ReadOnly Property ErrorText() As String
		Get
			Return UCDatabase.GetText("ErrorText", m_ErrorCode)
		End Get
	End Property

	Public ReadOnly Property Packet() As dbPacket
		Get
			Return m_Packet
		End Get
	End Property

	'The first entity of the reply, or an empty packet when there is none
	Public ReadOnly Property FirstEntity() As dbPacket
		Get
			Dim xEntity As dbPacket = m_Packet.SubPacket("Entities\#0")
			If Not xEntity.Valid Then xEntity = New dbPacket("Entity")
			Return xEntity
		End Get
	End Property

	Public ReadOnly Property Value(ByVal sName As String, Optional ByVal oDefault As Object = Nothing) As Object
		Get
			Return m_Packet.Value(sName, oDefault)
		End Get
	End Property

	Public ReadOnly Property Rows(ByVal sName As String) As dbRows
		Get
			Return New dbRows(m_Packet.SubPacket(sName))
		End Get
	End Property

	Public Function DebugOutput() As String
		Return m_Packet.DebugOutput()
	End Function

End Class

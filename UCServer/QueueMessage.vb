''' <summary>
''' One request on its way through a session's queue: the packet, the session it came from and
''' when its processing started.
''' </summary>
Friend Class QueueMessage
	Public Packet As dbPacket
	Public m_TcpSession As ServerTcpSession = Nothing
	Public Start As Date = Now

	Public Sub New()
		Packet = New dbPacket("Packet")
	End Sub

	' A fragment that is not a whole <Packet> (e.g. "<Filter>...</Filter>") becomes its content.
	Public Sub New(ByVal sXml As String)
		Packet = UCDatabase.StringToPacket(sXml)
		If Packet Is Nothing OrElse Not Packet.Valid Then
			Packet = New dbPacket("Packet")
		ElseIf UCase(Packet.Name) <> "PACKET" Then
			Dim xOuter As New dbPacket("Packet")
			xOuter.Append(Packet)
			Packet = xOuter
		End If
	End Sub

	' Msg("Field"), Msg("Field", default) and Msg("Field", default, True) for the upper-cased value.
	Default Public Property Item(ByVal sField As String, Optional ByVal oDefault As Object = Nothing, Optional ByVal bUpper As Boolean = False) As Object
		Get
			Dim oValue As Object = Packet.Value(sField, oDefault)
			If bUpper Then Return UCase(oValue & "")
			Return oValue
		End Get
		Set(ByVal value As Object)
			Packet.Value(sField, Nothing) = value
		End Set
	End Property

	Public Property SubPacket(ByVal sName As String, Optional ByVal bCreate As Boolean = False) As dbPacket
		Get
			Return Packet.SubPacket(sName, bCreate)
		End Get
		Set(ByVal value As dbPacket)
			Packet.SubPacket(sName, True) = value
		End Set
	End Property

	Public Function HasValue(ByVal sField As String) As Boolean
		Return Packet.HasValue(sField)
	End Function

	' The id of the Session entity of the sender; "" for internal messages.
	Public ReadOnly Property SessionId() As String
		Get
			If m_TcpSession Is Nothing OrElse m_TcpSession.m_Session Is Nothing Then Return ""
			Return m_TcpSession.m_Session.Id
		End Get
	End Property
End Class

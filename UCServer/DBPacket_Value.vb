'dbPacket's value default, its String conversions and operators, Item and Merge
Partial Public Class dbPacket
	Implements IConvertible

	'Second default overload: p("Tag", "") reads a value (or the default), p("Tag", True) = x writes one.
	'p("Tag") and p("Tag", True) stay the sub-packet; a sub-packet reads as its value through CType.
	Default Public Property SubPacket(ByVal sField As String, ByVal oDefault As Object) As Object
		Get
			Return Value(sField, oDefault)
		End Get
		Set(ByVal value As Object)
			Me.Value(sField, oDefault) = value
		End Set
	End Property

	'The same sub-packet as the default property
	Public Property Item(ByVal sPacket As String, Optional ByVal bCanCreate As Boolean = False) As dbPacket
		Get
			Return SubPacket(sPacket, bCanCreate)
		End Get
		Set(ByVal value As dbPacket)
			SubPacket(sPacket, bCanCreate) = value
		End Set
	End Property

	'A packet used as a String is its value ("" for an empty packet)
	Public Shared Widening Operator CType(ByVal p As dbPacket) As String
		If p Is Nothing Then Return ""
		Return p.InnerText
	End Operator

	'A String assigned to a sub-packet becomes its value
	Public Shared Narrowing Operator CType(ByVal s As String) As dbPacket
		Dim p As New dbPacket("xml")
		p.InnerText = s
		Return p
	End Operator

	'A sub-packet joined to text or compared with a value acts as its value
	Public Shared Operator &(ByVal p As dbPacket, ByVal s As String) As String
		Return CStr(p) & s
	End Operator

	Public Shared Operator &(ByVal s As String, ByVal p As dbPacket) As String
		Return s & CStr(p)
	End Operator

	Public Shared Operator &(ByVal p1 As dbPacket, ByVal p2 As dbPacket) As String
		Return CStr(p1) & CStr(p2)
	End Operator

	Public Shared Operator =(ByVal p As dbPacket, ByVal s As String) As Boolean
		Return CStr(p) = s
	End Operator

	Public Shared Operator <>(ByVal p As dbPacket, ByVal s As String) As Boolean
		Return CStr(p) <> s
	End Operator

	Public Shared Operator =(ByVal s As String, ByVal p As dbPacket) As Boolean
		Return s = CStr(p)
	End Operator

	Public Shared Operator <>(ByVal s As String, ByVal p As dbPacket) As Boolean
		Return s <> CStr(p)
	End Operator

	Public Shared Operator =(ByVal p1 As dbPacket, ByVal p2 As dbPacket) As Boolean
		Return CStr(p1) = CStr(p2)
	End Operator

	Public Shared Operator <>(ByVal p1 As dbPacket, ByVal p2 As dbPacket) As Boolean
		Return CStr(p1) <> CStr(p2)
	End Operator

	'Copy each sub-packet of Packet into this packet, replacing the one of the same name.
	'With bKeepExisting, sub-packets this packet already holds stay as they are.
	Public Sub Merge(ByVal Packet As dbPacket, ByVal bKeepExisting As Boolean)
		On Error GoTo ErrorHandler

		If (Packet Is Nothing) OrElse (Packet.m_xNode Is Nothing) Then Exit Sub
		If m_xNode Is Nothing Then m_xNode = CreateElement(Packet.Name)

		For Each xNew As XmlNode In Packet.m_xNode.ChildNodes
			If xNew.NodeType <> XmlNodeType.Element Then Continue For
			Dim xOld As XmlElement = GetElement(m_xNode, xNew.Name)
			If xOld Is Nothing Then
				CopyElement(GetElement(m_xNode, xNew.Name, True), xNew)
			ElseIf Not bKeepExisting Then
				CopyElement(xOld, xNew)
			End If
		Next
		Exit Sub

ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.Merge")
		Resume Next
	End Sub

	'Late-bound code (a packet held in an Object) converts a packet to its value through IConvertible
	Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
		Return TypeCode.String
	End Function

	Private Overloads Function ToString(ByVal provider As IFormatProvider) As String Implements IConvertible.ToString
		Return ToString()
	End Function

	Private Function ToBoolean(ByVal provider As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
		Return CBool(InnerText)
	End Function

	Private Function ToChar(ByVal provider As IFormatProvider) As Char Implements IConvertible.ToChar
		Return CChar(InnerText)
	End Function

	Private Function ToSByte(ByVal provider As IFormatProvider) As SByte Implements IConvertible.ToSByte
		Return CSByte(InnerText)
	End Function

	Private Function ToByte(ByVal provider As IFormatProvider) As Byte Implements IConvertible.ToByte
		Return CByte(InnerText)
	End Function

	Private Function ToInt16(ByVal provider As IFormatProvider) As Short Implements IConvertible.ToInt16
		Return CShort(InnerText)
	End Function

	Private Function ToUInt16(ByVal provider As IFormatProvider) As UShort Implements IConvertible.ToUInt16
		Return CUShort(InnerText)
	End Function

	Private Function ToInt32(ByVal provider As IFormatProvider) As Integer Implements IConvertible.ToInt32
		Return CInt(InnerText)
	End Function

	Private Function ToUInt32(ByVal provider As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
		Return CUInt(InnerText)
	End Function

	Private Function ToInt64(ByVal provider As IFormatProvider) As Long Implements IConvertible.ToInt64
		Return CLng(InnerText)
	End Function

	Private Function ToUInt64(ByVal provider As IFormatProvider) As ULong Implements IConvertible.ToUInt64
		Return CULng(InnerText)
	End Function

	Private Function ToSingle(ByVal provider As IFormatProvider) As Single Implements IConvertible.ToSingle
		Return CSng(InnerText)
	End Function

	Private Function ToDouble(ByVal provider As IFormatProvider) As Double Implements IConvertible.ToDouble
		Return CDbl(InnerText)
	End Function

	Private Function ToDecimal(ByVal provider As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
		Return CDec(InnerText)
	End Function

	Private Function ToDateTime(ByVal provider As IFormatProvider) As Date Implements IConvertible.ToDateTime
		Return CDate(InnerText)
	End Function

	Private Function ToType(ByVal conversionType As Type, ByVal provider As IFormatProvider) As Object Implements IConvertible.ToType
		Return Convert.ChangeType(InnerText, conversionType, provider)
	End Function

End Class

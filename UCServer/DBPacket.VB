Imports System
Imports System.Xml

<Serializable()> _
Public Class dbPacket
	Implements System.Runtime.Serialization.ISerializable

	Protected m_xNode As XmlElement
	Private m_ToStringName As String = ""

	'If XmlElement is not part of the global Xml document, import it
	Public Sub New(ByVal xNode As XmlElement)
		If (xNode Is Nothing) Then
			m_xNode = Nothing
		ElseIf xNode.OwnerDocument Is gxDoc Then
			m_xNode = xNode
		Else
			m_xNode = gxDoc.ImportNode(xNode, True)
		End If
	End Sub

	'Create a new packet with a name and values
	Public Sub New(ByVal sName As String, ByVal sValues As String)
		m_xNode = CreateElement(sName)
		If Len(sValues) > 0 Then AppendValues(sValues)
	End Sub

	'Create a new empty packet with a name
	Public Sub New(ByVal sName As String)
		m_xNode = CreateElement(sName)
	End Sub

	'Create a new empty data packet
	Public Sub New()
	End Sub

	Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
						ByVal context As System.Runtime.Serialization.StreamingContext)
		m_xNode = xmlhelper.StringToElement(info.GetString("XML"))
	End Sub

	<System.Security.Permissions.SecurityPermission( _
	System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
	Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
		ByVal context As System.Runtime.Serialization.StreamingContext) _
		Implements System.Runtime.Serialization.ISerializable.GetObjectData
		If (m_xNode Is Nothing) = False Then
			info.AddValue("XML", m_xNode.OuterXml)
		End If
	End Sub

	'Return the ID node
	Public ReadOnly Property Id() As String
		Get
			Return Value("Id", "")
		End Get
	End Property

	'Is this packet empty or not
	Public Function Valid() As Boolean
		On Error GoTo ErrorHandler

		Return Not (m_xNode Is Nothing)
		Exit Function

ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.Valid")
		Resume Next
	End Function

	'Counts the number of subpackets in the packet
	Public ReadOnly Property Count() As Integer
		Get
			If (m_xNode Is Nothing) Then
				Return 0
			ElseIf m_xNode.ChildNodes.Count = 1 Then
				If m_xNode.ChildNodes(0).Name = "#text" Then
					Return 0
				End If
			End If
			Return m_xNode.ChildNodes.Count
		End Get
	End Property

	Public Property InnerText() As String
		Get
			If m_xNode Is Nothing Then
				Return ""
			Else
				Return m_xNode.InnerText
			End If
		End Get
		Set(ByVal Value As String)
			If m_xNode Is Nothing Then m_xNode = CreateElement("xml")
			m_xNode.InnerText = Value
		End Set
	End Property

	Public Overrides Function Equals(ByVal Packet As Object) As Boolean
		On Error GoTo ErrorHandler

		If Packet Is Nothing Then Return False
		If Not Valid() Then Return False
		Dim oNode As dbPacket = TryCast(Packet, dbPacket)
		If oNode Is Nothing Then Return False

		Return (Me.OuterXml = oNode.OuterXml)
		Exit Function

ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.Equals")
		Resume Next
	End Function

	Public Property ToStringName() As String
		Get
			Return m_ToStringName
		End Get
		Set(ByVal value As String)
			m_ToStringName = value
		End Set
	End Property

	Public Function HasSubPacket(Optional ByVal sPacket As String = "") As Boolean
		On Error GoTo ErrorHandler

		If Len(sPacket) = 0 Then
			If (m_xNode Is Nothing) Then
				Return False
			ElseIf (m_xNode.HasChildNodes) Then
				If m_xNode.ChildNodes.Count > 1 Then Return True
				If m_xNode.ChildNodes(0).NodeType = XmlNodeType.Element Then Return True
			End If
			Return False
		Else
			If GetElement(m_xNode, sPacket) Is Nothing Then Return False
			Return True
		End If
			Exit Function

ErrorHandler:
		Common.DealError(Err.Description & "  @  dbRow.HasSubPacket")
		Resume Next
	End Function

	Public Function HasValue(ByVal sValue As String) As Boolean
		On Error GoTo ErrorHandler

		Return HasSubPacket(sValue)
	Exit Function

ErrorHandler:
	Common.DealError(Err.Description & "  @  dbRow.HasValue")
	Resume Next
	End Function

	Public Function DebugOutput(Optional ByVal sParent As String = "") As String
		On Error GoTo ErrorHandler

		Dim sOut As String = ""
		If XmlElement Is Nothing Then Return ""

		For Each oAtt As XmlAttribute In XmlElement.Attributes
			sOut = sOut & sParent & "!" & oAtt.Name & "=" & oAtt.Value & ", "
		Next

		For Each oNode As dbPacket In SubPackets
			If oNode.Count > 0 Then
				sOut = sOut & oNode.DebugOutput(sParent & oNode.Name & ".") & ", "
			ElseIf UCase(oNode.Name) = "PASSWORD" Then
				sOut = sOut & sParent & oNode.Name & "=*, "
			ElseIf Len(oNode.ToString) > 0 Then
				sOut = sOut & sParent & oNode.Name & "=" & oNode.ToString & ", "
			Else
				sOut = sOut & sParent & oNode.Name & ", "
			End If
		Next
		Return Mid(sOut, 1, Math.Max(0, Len(sOut) - 2))
		Exit Function

ErrorHandler:
		Common.DealError(Err.Description & "  @  dbRow.DebugOutput")
		Resume Next
	End Function

	Public Function Clone(Optional ByVal sNewName As String = "") As dbPacket
		On Error GoTo ErrorHandler

		If m_xNode Is Nothing Then Return New dbPacket(sNewName)
		Dim oCopy As New dbPacket(DirectCast(XmlElement.Clone, XmlElement))
		If Len(sNewName) > 0 Then oCopy.Rename(sNewName)
		Return oCopy
		Exit Function

ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.Clone")
		Resume Next
	End Function

	Default Public Property SubPacket(ByVal sPacket As String, Optional ByVal bCanCreate As Boolean = False) As dbPacket
		Get
			If InStr(sPacket, " ") > 0 Then sPacket = Replace(sPacket, " ", "")
			Dim oNode As XmlElement = GetElement(m_xNode, sPacket, bCanCreate)
			Return New dbPacket(oNode)
		End Get
		Set(ByVal Value As dbPacket)
			If InStr(sPacket, " ") > 0 Then sPacket = Replace(sPacket, " ", "")

			If Value Is Nothing Then
				If bCanCreate Then
					GetElement(m_xNode, sPacket, True)
				End If
			Else
				Dim oNode As XmlElement = GetElement(m_xNode, sPacket, True)
				CopyElement(oNode, Value.m_xNode)
			End If
		End Set
	End Property

	Default Public ReadOnly Property SubPacket(ByVal iPacket As Integer) As dbPacket
		Get
			Dim oNode As XmlElement = GetElement(m_xNode, "#" & iPacket, False)
			Return New dbPacket(oNode)
		End Get
	End Property

	Public ReadOnly Property SubPackets() As dbPacketList
		Get
			Return New dbPacketList(m_XNode)
		End Get
	End Property

	Public ReadOnly Property SubPackets(ByVal sName As String) As dbPacketList
		Get
			Return New dbPacketList(m_xNode, sName)
		End Get
	End Property

	Public Property Value(ByVal sField As String, Optional ByVal oDefaultOrForce As Object = Nothing) As Object
		Get
			On Error GoTo ErrorHandler
			If Len(sField) = 0 Then Return ""

			If sField = "@" Then sField = "" 'Change @ to "" for internal use

			Dim oNode As dbPacket = Me.SubPacket(sField, False)
			If (oNode.m_xNode Is Nothing) And (oNode.m_xNode Is Nothing) Then
				If oDefaultOrForce Is Nothing Then
					Return ""
				Else
					Return oDefaultOrForce
				End If
			End If
			Select Case (oNode.VarType)
				Case VariantType.Date
					Return oNode.ToDate
				Case VariantType.Double
					Return oNode.ToDouble
				Case Else
					Return oNode.InnerText
			End Select
			Exit Property

ErrorHandler:
			Common.DealError(Err.Description & "  @  dbPacket.Value-Get")
			Resume Next
		End Get
		Set(ByVal value As Object)
			On Error GoTo ErrorHandler
			If Len(sField) = 0 Then Exit Property

			If sField = "@" Then sField = "" 'Change @ to "" for internal use

			If value Is Nothing Then
				If oDefaultOrForce Is Nothing Then
					Exit Property
				ElseIf (CBool(oDefaultOrForce) = False) Then
					Exit Property
				Else
					value = ""
				End If
			End If

			If m_xNode Is Nothing Then m_xNode = CreateElement("xml")
			Dim oNode As XmlElement = GetElement(m_xNode, sField, oDefaultOrForce Or Len(value.ToString & "") > 0)
			If oNode Is Nothing Then Exit Property

			Select Case Information.VarType(value)
				Case VariantType.Date
					oNode.InnerText = Format(value, "yyyy/MM/dd HH:mm:ss")
					oNode.SetAttribute("Type", "Date")
				Case VariantType.Double, VariantType.Currency, VariantType.Decimal, VariantType.Single, VariantType.Integer, VariantType.Long
					oNode.InnerText = value.ToString & ""
					oNode.SetAttribute("Type", "Number")
				Case Else
					If Len(value.ToString & "") = 0 And (CBool(oDefaultOrForce) = False) Then
						oNode.ParentNode.RemoveChild(oNode)
					Else
						oNode.InnerText = value.ToString & ""
						oNode.RemoveAttribute("Type")
					End If
			End Select
			Exit Property

ErrorHandler:
			Common.DealError(Err.Description & "  @  dbPacket.Value-Set")
			Resume Next
		End Set
	End Property

	Public Property Data() As Byte()
		Get
			On Error GoTo ErrorHandler
			Return System.Convert.FromBase64String(InnerText)
			Exit Property

ErrorHandler:
			Common.DealError(Err.Description & "  @  dbPacket.Data.Get")
			Resume Next
		End Get
		Set(ByVal value() As Byte)
			On Error GoTo ErrorHandler
			If value Is Nothing Then
				InnerText = ""
			Else
				InnerText = System.Convert.ToBase64String(value)
			End If
			Exit Property

ErrorHandler:
			Common.DealError(Err.Description & "  @  dbPacket.Data.Set")
			Resume Next
		End Set
	End Property

	Public Property Attribute(ByVal sField As String, Optional ByVal oDefault As Object = Nothing) As String
		Get
			On Error GoTo ErrorHandler
			Dim sDefault As String = oDefault
			If (m_xNode Is Nothing) Then Return sDefault

			For Each oAtt As XmlAttribute In m_xNode.Attributes
				If UCase(oAtt.Name) = UCase(sField) Then Return oAtt.Value
			Next
			Return sDefault
			Exit Property

ErrorHandler:
			Common.DealError(Err.Description & "  @  dbPacket.Attribute.Get")
			Resume Next
		End Get
		Set(ByVal value As String)
			m_xNode.SetAttribute(sField, value & "")
		End Set
	End Property

	Public Sub Sort(Optional ByVal sNodeName As String = "", Optional ByVal bAscending As Boolean = True)
		On Error GoTo ErrorHandler
		Dim bSort As Boolean, bChanged As Boolean
		Dim bCheckVal As Boolean = (Len(sNodeName) > 0)
		Dim oField1 As XmlNode, oField2 As XmlNode

		Dim iLoopLimit As Integer = 0
		If m_xNode Is Nothing Then Exit Sub
		bChanged = True
		While bChanged And (iLoopLimit < 500)
			bChanged = False
			iLoopLimit += 1

			For i As Integer = 1 To m_xNode.ChildNodes.Count - 1
				bSort = False
				If bCheckVal Then
					oField1 = GetElement(m_XNode.ChildNodes(i - 1), sNodeName)
					oField2 = GetElement(m_XNode.ChildNodes(i), sNodeName)
					If oField1 Is Nothing Then
						Continue For
					ElseIf oField2 Is Nothing Then
						bSort = (Len(oField1.InnerText) > 0)
					ElseIf (oField1.NodeType = XmlNodeType.Element) _
					   AndAlso (oField1.NodeType = XmlNodeType.Element) Then
						If bAscending Then
							bSort = (StrComp(oField1.InnerText, oField2.InnerText, CompareMethod.Text) > 0)
						Else
							bSort = (StrComp(oField1.InnerText, oField2.InnerText, CompareMethod.Text) < 0)
						End If
					End If
				Else
					If bAscending Then
						bSort = (StrComp(m_XNode.ChildNodes(i - 1).Name, m_XNode.ChildNodes(i).Name, CompareMethod.Text) > 0)
					Else
						bSort = (StrComp(m_XNode.ChildNodes(i - 1).Name, m_XNode.ChildNodes(i).Name, CompareMethod.Text) < 0)
					End If
				End If
				If bSort Then
					m_xNode.InsertAfter(m_xNode.ChildNodes(i - 1), m_xNode.ChildNodes(i))
					bChanged = True
				End If
			Next i
		End While
		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.Sort")
		Resume Next
	End Sub

	Public Sub Rename(ByVal sNewName As String)
		On Error GoTo ErrorHandler
		If (m_xNode Is Nothing) Then Exit Sub
		If UCase(m_xNode.Name) = UCase(sNewName) Then Exit Sub

		Dim oNewEle As XmlElement = CreateElement(sNewName)
		CopyElement(oNewEle, m_xNode)
		If (m_xNode.ParentNode Is Nothing) = False Then m_xNode.ParentNode.ReplaceChild(oNewEle, m_xNode)
		m_xNode = oNewEle
		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.Rename")
		Resume Next
	End Sub

	Public Sub Append(ByVal Packet As dbPacket)
		On Error GoTo ErrorHandler

		If (Packet Is Nothing) Then Exit Sub
		Append(Packet.m_xNode)
		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.Append-Packet")
		Resume Next
	End Sub

	'Expects values as name=value,name=value
	Public Sub AppendValues(ByVal sValues As String)
		On Error GoTo ErrorHandler
		Dim aData() As String = Split(sValues, ",")
		Dim aValues() As String
		Dim sVal As String
		Dim oNode As XmlElement
		For Each sVal In aData
			If Len(sVal) > 0 Then
				aValues = Split(sVal, "=")
				oNode = CreateElement(aValues(0))
				If aValues.Length >= 2 Then
					oNode.InnerText = Replace(aValues(1), "||", ",")
				End If
				Append(oNode)
			End If
		Next

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.AppendValues")
		Resume Next
	End Sub

	Public Sub Append(ByVal Element As XmlElement)
		On Error GoTo ErrorHandler

		If (Element Is Nothing) Then Exit Sub
		If (m_xNode Is Nothing) Then m_xNode = CreateElement("xml")
		m_xNode.AppendChild(Element.Clone)
		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.Append-Xml")
		Resume Next
	End Sub

	Public Sub Insert(ByVal iLocation As Integer, ByVal Packet As dbPacket)
		On Error GoTo ErrorHandler

		If Packet Is Nothing Then Exit Sub
		If Packet.XmlElement Is Nothing Then Exit Sub

		XmlElement.InsertBefore(Packet.XmlElement, XmlElement.ChildNodes(iLocation))
		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.Insert")
		Resume Next
	End Sub

	Public Sub RemoveFromParent()
		On Error GoTo ErrorHandler
		If m_xNode Is Nothing Then Exit Sub

		m_xNode.ParentNode.RemoveChild(m_xNode)

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.RemoveFromParent")
		Resume Next
	End Sub

	Public Sub Remove(ByVal Packet As dbPacket)
		On Error GoTo ErrorHandler
		If Packet Is Nothing Then Exit Sub
		If Packet.XmlElement Is Nothing Then Exit Sub

		XmlElement.RemoveChild(Packet.XmlElement)
		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.Remove")
		Resume Next
	End Sub

	Public Sub Remove(ByVal sPacket As String)
		On Error GoTo ErrorHandler
		If HasSubPacket(sPacket) Then Remove(SubPacket(sPacket))

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.Remove2")
		Resume Next
	End Sub

	Public Property XmlElement(Optional ByVal sPacket As String = "") As XmlElement
		Get
			If Len(sPacket) = 0 Then
				Return m_xNode
			Else
				Return Me(sPacket).m_xNode
			End If
		End Get
		Set(ByVal value As XmlElement)
			On Error GoTo ErrorHandler
			If value Is Nothing Then Exit Property

			If Len(sPacket) = 0 Then
				m_xNode = value
			Else
				Me(sPacket, True).m_xNode = value
			End If
			Exit Property

ErrorHandler:
			Common.DealError(Err.Description & "  @  dbPacket.XmlElement-Set")
			Resume Next
		End Set
	End Property

	Public ReadOnly Property VarType() As VariantType
		Get
			On Error GoTo ErrorHandler

			Select Case UCase(Attribute("Type", Nothing))
				Case "DATE"
					Return VariantType.Date
				Case "NUMBER"
					Return VariantType.Double
				Case Else
					Return VariantType.String
			End Select
			Exit Property

ErrorHandler:
			Common.DealError(Err.Description & "  @  dbPacket.VarType-Get")
			Resume Next
		End Get
	End Property

	Public Function ToObject() As Object
		On Error GoTo ErrorHandler
		Select Case VarType()
			Case VariantType.Date
				Return ToDate()
			Case VariantType.Double
				Return ToDouble()
			Case Else
				Return Me.InnerText
		End Select
		Exit Function
ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.ToObject")
		Resume Next
	End Function

	Public Overrides Function ToString() As String
		If Len(m_ToStringName) > 0 Then
			Return Value(ToStringName, Nothing).ToString
		End If
		Return InnerText
	End Function

	Public Function ToDate() As DateTime
		On Error GoTo ErrorHandler
		Dim sDate As String = Me.InnerText
		If Len(sDate) = 0 Then Return #12:00:00 AM#
		Dim dDay As DateTime
		Dim tsTime As TimeSpan
		If Mid(sDate, 3, 1) = "/" Then
			dDay = DateSerial(CInt(Mid(sDate, 7, 4)), CInt(Mid(sDate, 4, 2)), CInt(Mid(sDate, 1, 2)))
			tsTime = New TimeSpan(CInt(Mid(sDate, 12, 2)), CInt(Mid(sDate, 15, 2)), CInt(Mid(sDate, 18, 2)))
			Return dDay.Add(tsTime)
		Else
			dDay = DateSerial(CInt(Left(sDate, 4)), CInt(Mid(sDate, 6, 2)), CInt(Mid(sDate, 9, 2)))
			tsTime = New TimeSpan(CInt(Mid(sDate, 12, 2)), CInt(Mid(sDate, 15, 2)), CInt(Mid(sDate, 18, 2)))
			Return dDay.Add(tsTime)
		End If

		Exit Function
ErrorHandler:
		Common.DealError(Err.Description & "  @  dbPacket.ToDate")
		Resume Next
	End Function

	Public Function ToDouble() As Double
		Return Val(Me.InnerText)
	End Function

	Public Function ToInteger() As Integer
		Return CInt(Me.InnerText)
	End Function

	Public ReadOnly Property OuterXml() As String
		Get
			If m_xNode Is Nothing Then
				Return ""
			Else
				Return m_xNode.OuterXml
			End If
		End Get
	End Property

	Public ReadOnly Property InnerXml() As String
		Get
			If m_XNode Is Nothing Then
				Return ""
			Else
				Return m_XNode.InnerXml
			End If
		End Get
	End Property

	Public ReadOnly Property Name() As String
		Get
			If m_xNode Is Nothing Then
				Return ""
			Else
				Return m_xNode.Name
			End If
		End Get
	End Property

End Class

Imports System
Imports System.Xml
Imports System.Security.Cryptography

Public Class dbRow
	Inherits dbPacket

	Public Sub New(ByVal xNode As XmlElement)
		MyBase.New(xNode)
	End Sub
	Private m_Changed As String = ","

	Default Public Overloads Property Value(ByVal sField As String, Optional ByVal oDefault As Object = Nothing) As Object
		Get
			Return MyBase.Value(sField, oDefault)
		End Get
		Set(ByVal Value As Object)
			On Error GoTo ErrorHandler
			If Me.Value(sField, oDefault) <> Value Then
				MyBase.Value(sField, oDefault) = Value
				If InStr(m_Changed, "," & sField & ",", CompareMethod.Text) = 0 Then
					m_Changed = m_Changed & sField & ","
				End If
			End If
			Exit Property
ErrorHandler:
			Common.DealError(Err.Description & "  @  dbRow.Value-Set")
			Resume Next
		End Set
	End Property

	Public ReadOnly Property Changed() As Boolean
		Get
			Return Len(m_Changed) > 1
		End Get
	End Property

	Public ReadOnly Property ChangedValues() As dbValues
		Get
			On Error GoTo ErrorHandler
			Dim oValues As New dbValues
			If (m_xNode Is Nothing) = False Then
				For Each ele As XmlElement In m_xNode.ChildNodes
					If InStr(m_Changed, "," & ele.Name & ",", CompareMethod.Text) > 0 Then
						oValues.Add(ele.Name, ele.InnerText)
					End If
				Next
			End If
			Return oValues
			Exit Property
ErrorHandler:
			Common.DealError(Err.Description & "  @  dbRow.ChangedValues")
			Resume Next
		End Get
	End Property

End Class

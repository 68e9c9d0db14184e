Imports System.Collections.Generic
Imports System.Xml
Imports System.Collections

''' <summary>
''' Presents the child elements of one XmlElement as packets. With a name, Count, Item and
''' enumeration see only children of that tag name, compared upper-case, while GetIDs and Remove
''' look at all children.
''' </summary>
Public Class dbPacketList
    Implements IEnumerable
    Protected m_xNode As XmlElement
    Protected m_Name As String = ""

    Public Sub New(ByVal xNode As XmlElement)
        m_xNode = xNode
    End Sub
    Public Sub New(ByVal xNode As XmlElement, ByVal sName As String)
        m_xNode = xNode
        ' Upper-cased once here because every comparison upper-cases the child's tag name.
        m_Name = UCase(sName)
    End Sub
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' Type "Packet" makes Current return dbPacket objects, filtered by the already upper-cased
        ' name.
        Return New dbPacketEnumerator("Packet", m_xNode, m_Name)
    End Function
    Public ReadOnly Property Packet() As dbPacket
        Get
            ' Wraps the container element itself, not one of its children.
            Return New dbPacket(m_xNode)
        End Get
    End Property
    'Returns the number of packets
    Public ReadOnly Property Count() As Integer
        Get
            On Error GoTo PROC_ERR
            Dim iCount As Integer = 0
            If m_xNode Is Nothing Then Return 0
            Dim n As Integer
            ' Only element children count, so text, whitespace and comments are skipped. For
            ' example, <Row/>, a text node and <Item/> under the name "row" count as 1.
            For n = 0 To m_xNode.ChildNodes.Count - 1
                If (Len(m_Name) > 0) AndAlso (UCase(m_xNode.ChildNodes(n).Name) <> m_Name) Then
                    GoTo next_n
                End If
                If m_xNode.ChildNodes(n).NodeType = XmlNodeType.Element Then iCount += 1
next_n:
            Next
            Return iCount
PROC_EXIT:
            Exit Property
PROC_ERR:
            Common.DealError(Information.Err().Description & "  @  dbPacketList.Count-Get")
            Resume Next
        End Get
    End Property
    Public ReadOnly Property GetIDs() As String
        Get
            On Error GoTo PROC_ERR
            Dim sIDs As String = ""
            Dim n As Integer
            ' Ignores the name filter. Each element child's Id text is followed by a comma, so ids
            ' 5 and 7 give "5,7,", and no ids give an empty string.
            For n = 0 To m_xNode.ChildNodes.Count - 1
                If m_xNode.ChildNodes(n).NodeType = XmlNodeType.Element Then
                    Dim xId As XmlElement = XmlHelper.GetElement(m_xNode.ChildNodes(n), "Id", False)
                    If xId IsNot Nothing Then sIDs = sIDs & xId.InnerText & ","
                End If
            Next
            Return sIDs
PROC_EXIT:
            Exit Property
PROC_ERR:
            Common.DealError(Information.Err().Description & "  @  dbPacketList.Count-Get")
            Resume Next
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal iIndex As Integer) As dbPacket
        Get
            On Error GoTo PROC_ERR
            If m_xNode Is Nothing Then Return Nothing
            ' Locks the same element as Add and Remove. Count, GetIDs and the enumerator read
            ' without this lock.
            SyncLock m_xNode
                ' iIndex counts the packets that Count and the enumerator count: elements, of the
                ' list's name when it has one.
                Dim n As Integer
                For n = 0 To m_xNode.ChildNodes.Count - 1
                    ' iIndex is zero-based. With children <A/>, text, <B/>, index 1 drops to 0 at
                    ' A and -1 at B, leaving n at 2 and returning B.
                    If m_xNode.ChildNodes(n).NodeType = XmlNodeType.Element AndAlso (Len(m_Name) = 0 OrElse UCase(m_xNode.ChildNodes(n).Name) = m_Name) Then iIndex -= 1
                    If iIndex < 0 Then Exit For
                Next
                Return New dbPacket(CType(m_xNode.ChildNodes(n), XmlElement))
            End SyncLock
PROC_EXIT:
            Exit Property
PROC_ERR:
            Common.DealError(Information.Err().Description & "  @  dbPacketList.Item")
            Resume Next
        End Get
    End Property
    Public Sub Add(ByVal Packet As dbPacket)
        On Error GoTo PROC_ERR
        If m_xNode Is Nothing Then Exit Sub
        SyncLock m_xNode
            ' Appends a deep copy (XmlNode.Clone) of the packet's element. The copy keeps that
            ' element's owner document, so if it differs from this list's, AppendChild throws and
            ' the error goes to DealError.
            m_xNode.AppendChild(Packet.XmlElement("").Clone)
        End SyncLock
PROC_EXIT:
        Exit Sub
PROC_ERR:
        Common.DealError(Information.Err().Description & "  @  dbPacketList.Add")
        Resume Next
    End Sub
    Public Function Remove(ByVal sId As String) As Boolean
        On Error GoTo PROC_ERR
        If m_xNode Is Nothing Then Return False
        sId = UCase(sId)
        SyncLock m_xNode
            ' Only the first child whose Id matches, ignoring case, is removed. Returning at once
            ' leaves the For Each before it walks the changed node list, and releases the lock.
            For Each xRow As XmlElement In m_xNode.ChildNodes
                Dim xId As XmlElement = XmlHelper.GetElement(xRow, "Id", False)
                If xId IsNot Nothing AndAlso UCase(xId.InnerText) = sId Then
                    m_xNode.RemoveChild(xRow)
                    Return True
                End If
            Next
        End SyncLock
        Return False
PROC_EXIT:
        Exit Function
PROC_ERR:
        Common.DealError(Information.Err().Description & "  @  dbPacketList.Remove")
        Resume Next
    End Function
End Class

''' <summary>
''' Walks an element's children, yielding dbRow objects when the type is "ROW" and dbPacket objects
''' otherwise.
''' </summary>
Friend Class dbPacketEnumerator
    Implements IEnumerator

    Private m_Type As String
    ''' <summary>
    ''' Child count at construction. MoveNext and Current compare it with the current count to spot
    ''' additions or removals, though not replacements.
    ''' </summary>
    Private m_TotCount As Integer = 0
    Private m_Position As Integer = -1
    Private m_xNode As XmlElement
    Private m_Name As String = ""

    Public Sub New(ByVal sType As String, ByVal xNode As XmlElement, ByVal sName As String)
        On Error GoTo PROC_ERR
        m_Type = UCase(sType)
        m_xNode = xNode
        ' Compared with upper-cased tag names, so callers pass it upper case, as dbPacketList
        ' does.
        m_Name = sName
        If Not (xNode Is Nothing) Then
            m_TotCount = m_xNode.ChildNodes.Count
        End If
PROC_EXIT:
        Exit Sub
PROC_ERR:
        Common.DealError(Information.Err().Description & "  @  dbPacketEnumerator.New")
        Resume Next
    End Sub
    Public ReadOnly Property Current() As Object Implements IEnumerator.Current
        Get
            On Error GoTo PROC_ERR
            If m_TotCount <> m_xNode.ChildNodes.Count Then
                ' The property's own On Error handler catches this Throw, reports it and resumes
                ' at Exit Property, so the caller receives Nothing instead of an exception.
                Throw New InvalidOperationException("Collection has changed during enumeration.")
                Exit Property
            End If
            If m_Position >= m_TotCount Then
                Throw New InvalidOperationException("Enumeration value is invalid.")
                Exit Property
            End If
            If m_Type = "ROW" Then
                Return New dbRow(CType(m_xNode.ChildNodes(m_Position), XmlElement))
            Else

                Return New dbPacket(CType(m_xNode.ChildNodes(m_Position), XmlElement))
            End If
PROC_EXIT:
            Exit Property
PROC_ERR:
            Common.DealError(Information.Err().Description & "  @  dbPacketEnumerator.Current")
            Resume Next
        End Get
    End Property
    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        On Error GoTo PROC_ERR
        If m_xNode Is Nothing Then Return False
        If m_TotCount <> m_xNode.ChildNodes.Count Then
            ' As in Current, the local handler catches this Throw and resumes at Exit Function, so
            ' enumeration just stops with False.
            Throw New InvalidOperationException("Collection has changed during enumeration.")
            Exit Function
        End If
        ' Skips non-element children and, with a filter, other names. After the last match,
        ' m_Position stays at m_TotCount - 1.
        Do While (m_Position + 1) < m_TotCount
            m_Position += 1
            If (Len(m_Name) > 0) AndAlso (UCase(m_xNode.ChildNodes(m_Position).Name) <> m_Name) Then
                GoTo next_n
            End If
            If m_xNode.ChildNodes(m_Position).NodeType = XmlNodeType.Element Then Return True
next_n:
        Loop
        Return False
PROC_EXIT:
        Exit Function
PROC_ERR:
        Common.DealError(Information.Err().Description & "  @  dbPacketEnumerator.MoveNext")
        Resume Next
    End Function
    Public Sub Reset() Implements IEnumerator.Reset
        On Error GoTo PROC_ERR
        ' Only the position is rewound; m_TotCount keeps the count from construction.
        m_Position = -1
PROC_EXIT:
        Exit Sub
PROC_ERR:
        Common.DealError(Information.Err().Description & "  @  dbPacketEnumerator.Reset")
        Resume Next
    End Sub

End Class

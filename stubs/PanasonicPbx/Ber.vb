' Stands in for the Panasonic PBX: the one-byte-tag BER (tag, length, content) that its CSTA link
' speaks, as equPanasonic2 writes it (Csta.vb csPack) and reads it (Csta.vb ParseAsn).
' Lengths are short, 81 xx or 82 xx xx; bit &H20 of the tag marks a constructed element.
Public Class Tlv
    Public Tag As Integer
    Public Data As Byte() = New Byte() {}
    Public Items As New List(Of Tlv)

    ' Bytes pass as characters 0-255, as the driver's Chr/Asc do.
    Public Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)

    Public Sub New(ByVal iTag As Integer, ParamArray ByVal oItems() As Tlv)
        Tag = iTag
        For Each oItem As Tlv In oItems
            If oItem IsNot Nothing Then Items.Add(oItem)
        Next
    End Sub

    Public ReadOnly Property Constructed() As Boolean
        Get
            Return (Tag And &H20) <> 0
        End Get
    End Property

    Public Shared Function Str(ByVal iTag As Integer, ByVal sText As String) As Tlv
        Dim oTlv As New Tlv(iTag)
        oTlv.Data = Latin1.GetBytes(sText)
        Return oTlv
    End Function

    ' Big-endian, as few bytes as needed but at least iMinBytes, with a leading 00 where the top bit
    ' would be set: 200 gives 00 C8. Only values >= 0 are sent.
    Public Shared Function Int(ByVal iTag As Integer, ByVal iValue As Integer, Optional ByVal iMinBytes As Integer = 1) As Tlv
        Dim oBytes As New List(Of Byte)
        Do
            oBytes.Insert(0, CByte(iValue And &HFF))
            iValue >>= 8
        Loop While iValue > 0 Or oBytes.Count < iMinBytes
        If (oBytes(0) And &H80) <> 0 Then oBytes.Insert(0, 0)
        Dim oTlv As New Tlv(iTag)
        oTlv.Data = oBytes.ToArray
        Return oTlv
    End Function

    Public Shared Function Bool(ByVal bValue As Boolean) As Tlv
        Dim oTlv As New Tlv(1)
        oTlv.Data = New Byte() {If(bValue, CByte(&HFF), CByte(0))}
        Return oTlv
    End Function

    Public Function IntValue() As Integer
        Dim lValue As Long = 0
        For Each bByte As Byte In Data
            lValue = lValue * 256 + bByte
        Next
        Return CInt(lValue And &H7FFFFFFF)
    End Function

    Public Function Text() As String
        Return Latin1.GetString(Data)
    End Function

    ' The first element with this tag, depth first, including this one.
    Public Function Find(ByVal iTag As Integer) As Tlv
        If Tag = iTag Then Return Me
        For Each oItem As Tlv In Items
            Dim oFound As Tlv = oItem.Find(iTag)
            If oFound IsNot Nothing Then Return oFound
        Next
        Return Nothing
    End Function

    Public Function Item(ByVal iIndex As Integer) As Tlv
        If iIndex < Items.Count Then Return Items(iIndex)
        Return Nothing
    End Function

    Public Function Encode() As Byte()
        Dim oContent As New List(Of Byte)
        If Constructed Then
            For Each oItem As Tlv In Items
                oContent.AddRange(oItem.Encode)
            Next
        Else
            oContent.AddRange(Data)
        End If
        Dim oOut As New List(Of Byte)
        oOut.Add(CByte(Tag))
        If oContent.Count < &H80 Then
            oOut.Add(CByte(oContent.Count))
        ElseIf oContent.Count < &H100 Then
            oOut.Add(&H81) : oOut.Add(CByte(oContent.Count))
        Else
            oOut.Add(&H82) : oOut.Add(CByte(oContent.Count >> 8)) : oOut.Add(CByte(oContent.Count And &HFF))
        End If
        oOut.AddRange(oContent)
        Return oOut.ToArray
    End Function

    Public Shared Function Parse(ByVal bData As Byte(), ByVal iStart As Integer, ByVal iEnd As Integer) As List(Of Tlv)
        Dim oList As New List(Of Tlv)
        Dim i As Integer = iStart
        Do While i + 1 < iEnd
            Dim oTlv As New Tlv(bData(i))
            Dim iLen As Integer = bData(i + 1)
            i += 2
            If iLen = &H81 Then
                iLen = bData(i) : i += 1
            ElseIf iLen = &H82 Then
                iLen = bData(i) * 256 + bData(i + 1) : i += 2
            End If
            iLen = Math.Min(iLen, iEnd - i)
            If oTlv.Constructed Then
                oTlv.Items = Parse(bData, i, i + iLen)
            Else
                oTlv.Data = New Byte(iLen - 1) {}
                Array.Copy(bData, i, oTlv.Data, 0, iLen)
            End If
            oList.Add(oTlv)
            i += iLen
        Loop
        Return oList
    End Function
End Class

' Stand-in for Microsoft.Rtc.Signaling (UCMA 1.0, Microsoft.Rtc.Collaboration.dll): SipMessageData, a SIP
' message as read from the wire or written to it, and ContentDescription, a typed message body.
Namespace Global.Microsoft.Rtc.Signaling

    Public Class SipMessageData
        ' Request line ("INFO sip:rcc@localhost SIP/2.0") or status line ("SIP/2.0 200 OK").
        Friend FirstLine As String = ""
        Friend Headers As New List(Of KeyValuePair(Of String, String))
        Friend Body As Byte() = New Byte() {}

        Public Function GetMessageBodyString() As String
            Return System.Text.Encoding.UTF8.GetString(Body)
        End Function

        Friend ReadOnly Property IsResponse() As Boolean
            Get
                Return FirstLine.StartsWith("SIP/", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ' Method of a request, or the CSeq method of a response.
        Friend ReadOnly Property Method() As String
            Get
                If IsResponse Then Return UCase(Mid(Header("CSeq"), InStr(Header("CSeq") & " ", " ") + 1))
                Return UCase(Left(FirstLine, InStr(FirstLine & " ", " ") - 1))
            End Get
        End Property

        Friend ReadOnly Property StatusCode() As Integer
            Get
                Return Val(Mid(FirstLine, 9, 4))
            End Get
        End Property

        Friend Function Header(ByVal sName As String) As String
            For Each h As KeyValuePair(Of String, String) In Headers
                If String.Equals(h.Key, sName, StringComparison.OrdinalIgnoreCase) Then Return h.Value
            Next
            Return ""
        End Function

        Friend Sub AddHeader(ByVal sName As String, ByVal sValue As String)
            Headers.Add(New KeyValuePair(Of String, String)(sName, sValue))
        End Sub

        ' The tag parameter of a From or To header, "" when there is none.
        Friend Shared Function GetTag(ByVal sHeader As String) As String
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(sHeader, ";\s*tag=([^;>\s]+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If m.Success Then Return m.Groups(1).Value
            Return ""
        End Function

        ' The URI of a From, To or Contact header: the part in <>, or the value up to the first ";".
        Friend Shared Function GetUri(ByVal sHeader As String) As String
            If InStr(sHeader, "<") > 0 Then Return Split(Split(sHeader, "<")(1), ">")(0)
            Return Trim(Split(sHeader, ";")(0))
        End Function

        ' Parses the head (start line and headers, without the blank line) of a message; the body is set by the caller.
        Friend Shared Function Parse(ByVal sHead As String) As SipMessageData
            Dim oMsg As New SipMessageData
            Dim sLines() As String = Split(Replace(sHead, vbCrLf, vbLf), vbLf)
            oMsg.FirstLine = Trim(sLines(0))
            For i As Integer = 1 To UBound(sLines)
                If sLines(i).Length = 0 Then Continue For
                ' A line starting with white space continues the header above it.
                If (sLines(i)(0) = " "c Or sLines(i)(0) = vbTab) And oMsg.Headers.Count > 0 Then
                    Dim hLast As KeyValuePair(Of String, String) = oMsg.Headers(oMsg.Headers.Count - 1)
                    oMsg.Headers(oMsg.Headers.Count - 1) = New KeyValuePair(Of String, String)(hLast.Key, hLast.Value & " " & Trim(sLines(i)))
                    Continue For
                End If
                Dim iColon As Integer = InStr(sLines(i), ":")
                If iColon = 0 Then Continue For
                oMsg.AddHeader(FullHeaderName(Trim(Left(sLines(i), iColon - 1))), Trim(Mid(sLines(i), iColon + 1)))
            Next
            Return oMsg
        End Function

        ' Compact header forms (RFC 3261 7.3.3) are stored under their full names.
        Private Shared Function FullHeaderName(ByVal sName As String) As String
            Select Case LCase(sName)
                Case "i" : Return "Call-ID"
                Case "f" : Return "From"
                Case "t" : Return "To"
                Case "v" : Return "Via"
                Case "m" : Return "Contact"
                Case "l" : Return "Content-Length"
                Case "c" : Return "Content-Type"
            End Select
            Return sName
        End Function

        Friend Function ToBytes() As Byte()
            Dim sb As New System.Text.StringBuilder
            sb.Append(FirstLine & vbCrLf)
            For Each h As KeyValuePair(Of String, String) In Headers
                If Not String.Equals(h.Key, "Content-Length", StringComparison.OrdinalIgnoreCase) Then sb.Append(h.Key & ": " & h.Value & vbCrLf)
            Next
            sb.Append("Content-Length: " & Body.Length & vbCrLf & vbCrLf)
            Dim bHead As Byte() = System.Text.Encoding.UTF8.GetBytes(sb.ToString)
            Dim bAll(bHead.Length + Body.Length - 1) As Byte
            bHead.CopyTo(bAll, 0)
            Body.CopyTo(bAll, bHead.Length)
            Return bAll
        End Function

        ' A response to this request: Via, From, To (with the local tag added), Call-ID and CSeq copied from it.
        Friend Function CreateResponse(ByVal iCode As Integer, ByVal sLocalTag As String) As SipMessageData
            Dim oResp As New SipMessageData
            oResp.FirstLine = "SIP/2.0 " & iCode & " " & ReasonPhrase(iCode)
            For Each h As KeyValuePair(Of String, String) In Headers
                Select Case LCase(h.Key)
                    Case "via", "from", "call-id", "cseq"
                        oResp.AddHeader(h.Key, h.Value)
                    Case "to"
                        If Len(GetTag(h.Value)) = 0 And Len(sLocalTag) > 0 And iCode > 100 Then
                            oResp.AddHeader(h.Key, h.Value & ";tag=" & sLocalTag)
                        Else
                            oResp.AddHeader(h.Key, h.Value)
                        End If
                End Select
            Next
            Return oResp
        End Function

        Private Shared Function ReasonPhrase(ByVal iCode As Integer) As String
            Select Case iCode
                Case 100 : Return "Trying"
                Case 200 : Return "OK"
                Case 400 : Return "Bad Request"
                Case 481 : Return "Call/Transaction Does Not Exist"
                Case 487 : Return "Request Terminated"
                Case 488 : Return "Not Acceptable Here"
                Case 500 : Return "Server Internal Error"
                Case 501 : Return "Not Implemented"
            End Select
            If iCode < 300 Then Return "OK"
            Return "Error"
        End Function
    End Class

    Public Class ContentDescription
        Friend ContentType As System.Net.Mime.ContentType
        Private m_Body As String

        Public Sub New(ByVal oContentType As System.Net.Mime.ContentType, ByVal sBody As String)
            ContentType = oContentType
            m_Body = sBody
        End Sub

        Public Function GetBody() As Byte()
            Return System.Text.Encoding.UTF8.GetBytes(m_Body)
        End Function

        Public Overrides Function ToString() As String
            Return ContentType.ToString & ": " & m_Body
        End Function
    End Class

End Namespace

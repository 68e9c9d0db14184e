''' <summary>
''' Converts server codes into readable text, and builds dbPacket objects either from an XML string
''' or from a compact "key=value,key=value" debug notation. Each function installs the same error
''' pattern. A runtime error jumps to L0, which reports it through DealError with a location tag.
''' Resume Next then carries on from the statement after the failing one, so errors are never raised
''' to the caller. GetText compares against the ErrorCode and Languages values from Constants, and
''' falls back to a composed string when nothing matches.
''' </summary>
Public Module UCDatabase

    ''' <summary>
    ''' sType picks the lookup table and Value picks the entry. Both are upper-cased first, so
    ''' matching ignores case.
    ''' </summary>
    Public Function GetText(ByVal sType As String, ByVal Value As Object) As String

        On Error GoTo L0
        ' Jumps over the handler block so that it only runs when an error occurs.
        GoTo L1
L0:     DealError(Err.Description & " @ UCDatabase.GetText")
        Resume Next
L1:
        ' An empty or Nothing Value returns an empty string before any table is consulted.
        If Len(Value) = 0 Then Return ""  'Unknown state

        Select Case UCase(sType)
            Case "ERRORTEXT"
                Select Case UCase(Value)
                    Case ErrorCode.NoError : Return "No error"
                    Case ErrorCode.Aborted : Return "The command was aborted by the user."
                    Case ErrorCode.InvalidUser : Return "The user/password specified was invalid."
                    Case ErrorCode.Duplicate : Return "The supplied value is already present."
                    Case ErrorCode.NoDestination : Return "A valid destination was not provided."
                    Case ErrorCode.NotAvailable : Return "The requested resource is not available."
                    Case ErrorCode.NotHosted : Return "No resource was available to service this request."
                    Case ErrorCode.NoPermission : Return "The current user does not have sufficient privileges to perform this operation."
                    Case ErrorCode.NoSession : Return "There is no active session to use."
                    Case ErrorCode.NotReady : Return "The underlying database is not ready."
                    Case ErrorCode.NoEntity : Return "A valid entity type was not supplied."
                    Case ErrorCode.WrongState : Return "The entity was in the wrong state to perform the operation."
                    Case ErrorCode.WrongType : Return "The wrong type of entity was supplied."
                    Case ErrorCode.CommandNotSupported : Return "This command is not supported."
                    Case ErrorCode.MissingParameter : Return "One of the required parameters was missing."
                    Case ErrorCode.NoData : Return "No valid items were selected."
                    Case ErrorCode.NoRows : Return "No matching items were found."
                    Case ErrorCode.DataError : Return "The server was unable to process this request for data."
                    Case ErrorCode.Timeout : Return "The operation timed out."
                    Case ErrorCode.UnknownCommand : Return "This command is unknown."
                    Case ErrorCode.Underlying : Return "Operating system generated error. See description for more details."
                    Case ErrorCode.Unknown : Return "Unknown error."
                End Select

            Case "FIELDTYPE"
                ' Column type names map to display categories. Types not listed here, such as INT,
                ' fall through to the composed result at the end.
                Select Case UCase(Value)
                    Case "UNIQUEIDENTIFIER" : Return "Id"
                    Case "STRING", "CHAR", "VARCHAR" : Return "String"
                    Case "TEXT" : Return "Memo"
                    Case "SMALLINT", "BIGINT", "REAL" : Return "Number"
                    Case "DATETIME" : Return "Date"
                    Case "BIT" : Return "Bit"
                End Select

            Case "LANGUAGE"
                Select Case UCase(Value)
                    Case "ARABIC" : Return "العربية"
                    Case "CHINESE" : Return "汉语"
                    Case "CESKY" : Return "Česky"
                    Case "DANSK" : Return "Dansk"
                    Case "NEDERLANDS" : Return "Nederlands"
                    Case "ENGLISHUK" : Return "English (UK)"
                    Case "ENGLISHUS" : Return "English (International)"
                    Case "SUOMI" : Return "Suomi"
                    Case "FRANCAIS" : Return "Français"
                    Case "DEUTSCH" : Return "Deutsch"
                    Case "GREEK" : Return "Ελληνικά"
                    Case "HEBREW" : Return "עברית"
                    Case "MAGYAR" : Return "Magyar"
                    Case "ICELANDIC" : Return "Íslenska"
                    Case "ITALIANO" : Return "Italiano"
                    Case "JAPANESE" : Return "日本語"
                    Case "KOREAN" : Return "한국어"
                    Case "NORSK" : Return "Norsk"
                    Case "POLSKI" : Return "Polski"
                    Case "PORTUGUES" : Return "Português"
                    Case "ROMANA" : Return "Limba Română"
                    Case "RUSSIAN" : Return "Русский"
                    Case "ESPANOL" : Return "Español"
                    Case "SVENSK" : Return "Svensk"
                    Case "TURKISH" : Return "Türkçe"
                    Case "CYMRAEG" : Return "Cymraeg"
                    ' An unrecognised language keeps the caller's original casing, so the LANGUAGE
                    ' table never reaches the composed fallback.
                    Case Else : Return Value
                End Select

        End Select
        ' Used when sType is unknown or the value is not in its table. For example,
        ' GetText("FieldType", "int") returns "FieldType-int".
        Return sType & "-" & Value

    End Function

    Public Function StringToPacket(ByVal sXml As String) As dbPacket

        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & " @ UCDatabase.StringToPacket")
        Resume Next
L1:
        ' The XML is parsed into an element, and that element is wrapped in a new packet.
        Return New dbPacket(XmlHelper.StringToElement(sXml))

    End Function

    Public Function DebugToPacket(ByVal sText As String) As dbPacket

        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & " @ UCDatabase.DebugToPacket")
        Resume Next
L1:
        Dim oPacket As New dbPacket("Packet")
        Dim sKey, sVals() As String
        Dim sLine As String
        ' Each comma-separated segment is one entry. For example, "User.Name=Bob, Id" yields key
        ' "User\Name" with "Bob" and key "Id" with an empty value.
        For Each sLine In sText.Split(","c)
            sVals = sLine.Split("="c)
            sKey = Trim(sVals(0))
            ' Blank segments, such as those made by a trailing comma, are skipped because their
            ' trimmed key has zero length.
            If Len(sKey) Then
                ' Dots in the key are written as backslashes before it is passed to Value.
                sKey = Replace(sKey, ".", "\")
                sLine = ""
                ' Only the text between the first and second "=" is kept, and it is not trimmed.
                ' So "a=b=c" stores "b", while a key with no "=" stores an empty string.
                If sVals.Length > 1 Then sLine = sVals(1)
                oPacket.Value(sKey, True) = sLine
            End If
        Next
        Return oPacket


    End Function

End Module

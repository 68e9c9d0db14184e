' The matching code behind the MATCHING licence, called directly
Public Class MatchingTests

    Friend Shared Function NewCall(ByVal sId As String, ByVal sDirection As String, ByVal sCaller As String, ByVal sCalled As String, Optional ByVal sTrunk As String = "", Optional ByVal sChannel As String = "") As clsCall
        Dim c As New clsCall
        c.Id = sId
        c.Packet = New dbPacket("Values", "Direction=" & sDirection & ",Trunk=" & sTrunk & ",Channel=" & sChannel)
        c.Packet.Value("CallerContact\Tel") = sCaller
        c.Packet.Value("CalledContact\Tel") = sCalled
        Return c
    End Function

    <Fact>
    Public Sub FuzzyScores()
        ' Inbound on both equipments from the same caller to the same extension: a full score
        Assert.Equal(100, CompareCallsFuzzy(NewCall("a", "I", "01234556677", "201"), NewCall("b", "I", "01234556677", "201")))
        ' Another extension, with no original numbers on either call, gets the low called weight
        Assert.Equal(72, CompareCallsFuzzy(NewCall("a", "I", "01234556677", "201"), NewCall("b", "I", "01234556677", "202")))
        ' The other side reported outbound gets the lowest direction weight
        Assert.Equal(86, CompareCallsFuzzy(NewCall("a", "I", "01234556677", "201"), NewCall("b", "O", "01234556677", "201")))
        ' Outbound: same extension, same number dialled
        Assert.Equal(100, CompareCallsFuzzy(NewCall("a", "O", "201", "02044445555"), NewCall("b", "O", "201", "02044445555")))
        ' Numbers that share nothing fall to 10
        Assert.Equal(10, CompareCallsFuzzy(NewCall("a", "I", "01234556677", "0049223334440"), NewCall("b", "I", "02044445555", "")))
    End Sub

End Class

' UCCallMatcher against a started server, which has no licence
Public Class CallMatcherTests

    ' A client of the started server, which has created the MATCHING page
    Private Function Matching(ByVal F As ServerFixture) As Session
        Dim c As New Session
        c.AutoConnectService("127.0.0.1:" & F.Port, "Tests", "SVC", "")
        c.dbCreate("SYSTEMPAGE", New dbValues("Id=MATCHING,Name=Matching"))
        Return c
    End Function

    <Fact>
    Public Sub RegistrationEndsAtNoLicence()
        Using F As New ServerFixture
            Dim c As Session = Matching(F)
            F.Run(ServerFixture.Exe("UCCallMatcher", "UCCallMatcher.exe"), "-debug -server=127.0.0.1:" & F.Port)
            Assert.True(ServerFixture.WaitFor(Function() c.dbGet("SYSTEMPAGE", New dbFilter("Id", "MATCHING")).FirstEntity.Value("State") = "NOLICENSE"))
        End Using
    End Sub

    ' Started with mono-service as the README says, the service ends on TERM
    <Fact>
    Public Sub ServiceEndsOnTerm()
        Using F As New ServerFixture
            Dim c As Session = Matching(F)
            Dim Matcher As Process = F.Run(ServerFixture.Exe("UCCallMatcher", "UCCallMatcher.exe"), "-server=127.0.0.1:" & F.Port, IO.Path.Combine(F.Folder, "matcher.lock"))
            Assert.True(ServerFixture.WaitFor(Function() c.dbGet("SYSTEMPAGE", New dbFilter("Id", "MATCHING")).FirstEntity.Value("State") = "NOLICENSE"))
            Process.Start("kill", CStr(Matcher.Id)).WaitForExit()
            Assert.True(Matcher.WaitForExit(10000))
        End Using
    End Sub

    ' Behind the licence: the matcher's session connects without asking for MATCHING, and its
    ' own CONNECTED handling loads the channels and monitors the calls
    <Fact>
    Public Sub CallsOnTwoEquipmentsAreMatchedAndJoined()
        Using F As New ServerFixture
            Dim c As Session = Matching(F)
            c.dbCreate("CHANNEL", New dbValues("Name=E1,Trunks=C1-C30,Channels=C101-C130,Exact=1"))
            scSession = New Session
            scSession.AutoConnectService("127.0.0.1:" & F.Port, "UC Call Matcher", "SVC", "")
            Assert.True(ServerFixture.WaitFor(Function() Channels IsNot Nothing AndAlso Channels.Count = 1))

            ' The channel rule: one call's trunk and the other's channel at the same place in their ranges
            Assert.True(ServerFixture.WaitFor(Function() CompareCallsChannel(MatchingTests.NewCall("a", "I", "", "", "C5"), MatchingTests.NewCall("b", "I", "", "", "", "C105")) = 100))
            Assert.Equal(100, CompareCallsChannel(MatchingTests.NewCall("a", "I", "", "", "", "C105"), MatchingTests.NewCall("b", "I", "", "", "C5")))
            Assert.Equal(0, CompareCallsChannel(MatchingTests.NewCall("a", "I", "", "", "C5"), MatchingTests.NewCall("b", "I", "", "", "", "C106")))
            Assert.Equal(10, CompareCallsChannel(MatchingTests.NewCall("a", "I", "", "", "C40"), MatchingTests.NewCall("b", "I", "", "", "", "C105")))
            ' A call whose own trunk and channel agree is no match for a call without either
            Assert.Equal(10, CompareCallsChannel(MatchingTests.NewCall("a", "I", "", "", "C5", "C105"), MatchingTests.NewCall("b", "I", "", "")))

            ' One inbound call seen by two equipments, each with its connection
            Dim sCalls As New List(Of String)
            For Each sEquipment As String In New String() {"PBX", "Recorder"}
                Dim v As New dbValues("Direction=I,Trunk=C7,Channel=C107,EquipmentId=" & sEquipment)
                v.Value("CallerContact\Tel") = "01234556677"
                sCalls.Add(c.dbCreate("CALL", v).Packet.Value("Id"))
                c.dbCreate("CONNECTION", New dbValues("CallId=" & sCalls.Last()))
            Next
            Assert.True(ServerFixture.WaitFor(Function() Calls.Count(Function(x) x IsNot Nothing) = 2))

            Timer1_Timer(Nothing)
            Assert.True(Calls.All(Function(x) x.Matched))
            Assert.True(ServerFixture.WaitFor(Function() c.dbGet("CALL").Rows("Entities").Count = 1))
            Dim sLeft As String = c.dbGet("CALL").FirstEntity.Id
            Assert.All(c.dbGet("CONNECTION").Rows("Entities").Cast(Of dbPacket), Sub(p) Assert.Equal(sLeft, p.Value("CallId")))
        End Using
    End Sub

    ' Of several candidates above the threshold, only the best is marked matched, and it is the one joined
    <Fact>
    Public Sub OnlyTheBestCandidateIsMatchedAndJoined()
        Using F As New ServerFixture
            Dim c As Session = Matching(F)
            ReDim Calls(0)
            scSession = New Session
            scSession.AutoConnectService("127.0.0.1:" & F.Port, "UC Call Matcher", "SVC", "")
            ' The scanned call, a weaker candidate (a caller with the same last six digits) and the best
            Dim sCalls As New List(Of String)
            For Each sCaller As String In New String() {"01234556677", "09994556677", "01234556677"}
                Dim v As New dbValues("Direction=I,EquipmentId=PBX")
                v.Value("CallerContact\Tel") = sCaller
                v.Value("CalledContact\Tel") = "201"
                sCalls.Add(c.dbCreate("CALL", v).Packet.Value("Id"))
            Next
            Assert.True(ServerFixture.WaitFor(Function() Calls.Count(Function(x) x IsNot Nothing) = 3))

            Timer1_Timer(Nothing)
            Assert.Equal({True, False, True}, sCalls.Select(Function(s) Calls.First(Function(x) x IsNot Nothing AndAlso x.Id = s).Matched))
            Assert.True(ServerFixture.WaitFor(Function() c.dbGet("CALL").Rows("Entities").Count = 2))
            Assert.Equal(sCalls(1), c.dbGet("CALL", New dbFilter("Id", sCalls(1))).FirstEntity.Id)
            ReDim Calls(0)
        End Using
    End Sub

    ' The debug window, created as the program creates it, lists a call that the server holds
    <Fact>
    Public Sub DebugWindowListsACallOfTheServer()
        Using F As New ServerFixture
            Dim c As Session = Matching(F)
            scSession = New Session
            scSession.AutoConnectService("127.0.0.1:" & F.Port, "UC Call Matcher", "SVC", "")
            Dim sCall As String = c.dbCreate("CALL", New dbValues("Direction=I,EquipmentId=PBX")).Packet.Value("Id")
            Dim frm As New frmDebug
            frm.Show()
            Assert.True(ServerFixture.WaitFor(Function() frm.grdCalls.Rows.Cast(Of DataGridViewRow).Any(Function(r) r.Tag = sCall), 30, AddressOf Application.DoEvents))
            ' Hidden, not closed: closing the window ends the program. The matcher's calls go back as they were.
            frm.Hide()
            ReDim Calls(0)
        End Using
    End Sub

End Class

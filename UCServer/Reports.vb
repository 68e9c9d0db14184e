' Answers report catalogue requests from the Jet database file Reports.lib in gCurrPath, through
' one module-level connection that InitReports opens when needed and that each request function
' opens first. GetReportDefinitions walks tabs, then the sections of each tab, then the reports of
' each section, using nested parameterized readers to build a Tabs > Tab > Section > Report packet
' tree in each table's Order. GetReportDefinition loads one report row, turns its Settings column
' into a packet and adds its id and titles. Runtime errors go to DealError, and the function then
' returns whatever result had been assigned by then.
Imports System.Data.OleDb
Module Reports
    ''' <summary>
    ''' Shared by every request and left open between calls; it is Nothing until InitReports first
    ''' runs.
    ''' </summary>
    Public gRepConn As OleDbConnection

    Public Sub InitReports()
        On Error GoTo PROC_ERR
        ' The connection opened by an earlier request is kept and used again.
        If gRepConn IsNot Nothing AndAlso gRepConn.State = System.Data.ConnectionState.Open Then Exit Sub
        gRepConn = New OleDbConnection
        If gRepConn Is Nothing Then Exit Sub
        gRepConn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & gCurrPath & "Reports.lib"
        gRepConn.Open()

' A successful Open also falls through to this label, but Err.Number is then 0, so nothing is
' reported.
PROC_ERR:
        If Err.Number <> 0 Then
            DealError(Err.Description & " @ basReport.InitReports")
            Resume PROC_EXIT
        End If
PROC_EXIT:
    End Sub


    Public Function GetReportDefinitions(ByVal Msg As QueueMessage) As Response
        Dim rsReports As OleDbDataReader
        Dim rsSections As OleDbDataReader
        Dim rsTabs As OleDbDataReader
        Dim oCommand As OleDbCommand
        On Error GoTo PROC_ERR
        InitReports()
        ' If opening failed, InitReports has already reported it and the state is not Open, so the
        ' caller gets NOTAVAILABLE.
        If gRepConn.State <> System.Data.ConnectionState.Open Then
            GetReportDefinitions = New Response("FAILURE", "NOTAVAILABLE")
            Exit Function
        End If

        Dim packet As New dbPacket
        Dim pTabs, pSections, pReports As dbPacket
        Dim packetTabs As New dbPacket("Tabs")
        pSections = New dbPacket("Section")

        oCommand = New OleDbCommand("SELECT Id,Title from Tabs order by [Order]", gRepConn)
        rsTabs = oCommand.ExecuteReader
        If rsTabs Is Nothing Then
            Return New Response("FAILURE", "DATAERROR")
        End If
        Do While rsTabs.Read
            pTabs = New dbPacket("Tab")
            ' Concatenating with an empty string turns a DBNull column into "", so a null Title
            ' becomes an empty attribute.
            pTabs.Attribute("Id") = rsTabs("Id") & ""
            pTabs.Attribute("Title") = rsTabs("Title") & ""
            oCommand = New OleDbCommand("SELECT Id,Picture,Title from Sections where TabId=? order by [Order]", gRepConn)
            oCommand.Parameters.AddWithValue("@TabId", rsTabs("Id") & "")
            rsSections = oCommand.ExecuteReader
            Do While rsSections.Read
                pSections = New dbPacket("Section")
                pSections.Attribute("Id") = rsSections("Id") & ""
                pSections.Attribute("Picture") = rsSections("Picture") & ""
                pSections.Attribute("Title") = rsSections("Title") & ""

                oCommand = New OleDbCommand("SELECT Id,Picture,Title from Reports where SectionId=? order by [Order]", gRepConn)
                oCommand.Parameters.AddWithValue("@SectionId", rsSections("Id") & "")
                rsReports = oCommand.ExecuteReader
                Do While rsReports.Read
                    pReports = New dbPacket("Report")
                    pReports.Attribute("Id") = rsReports("Id") & ""
                    pReports.Attribute("Picture") = rsReports("Picture") & ""
                    pReports.Attribute("Title") = rsReports("Title") & ""
                    pSections.Append(pReports)
                Loop
                rsReports.Close()

                ' The section is appended only after its report loop, so it already holds its
                ' Report children.
                pTabs.Append(pSections)
            Loop
            rsSections.Close()

            packetTabs.Append(pTabs)
        Loop
        rsTabs.Close()

        ' A Tabs element is always appended, and it is empty when the Tabs table has no rows.
        packet.Append(packetTabs)
        GetReportDefinitions = New Response("SUCCESS", packet)

PROC_EXIT:
        Exit Function

PROC_ERR:
        If Err.Number <> 0 Then
            DealError(Err.Description & "  @  GetReportDefinitions")
            Resume PROC_EXIT
        End If
    End Function


    Public Function GetReportDefinition(ByVal Msg As QueueMessage) As Response
        Dim rs As OleDbDataReader
        Dim oCommand As OleDbCommand
        On Error GoTo PROC_ERR
        InitReports()
        If gRepConn.State <> System.Data.ConnectionState.Open Then GoTo PROC_BROKEN

        Dim packet As New dbPacket
        Dim pReportDefinition As dbPacket

        oCommand = New OleDbCommand("SELECT Reports.*,Sections.Title as SectionTitle from [Reports]  left outer join Sections on Sections.Id=Reports.SectionId where Reports.Id=?", gRepConn)
        ' The requested id is upper-cased before matching, so "abc" is looked up as "ABC".
        oCommand.Parameters.AddWithValue("@ReportId", UCase(Msg.Packet.Value("ReportDefinitionId")) & "")
        rs = oCommand.ExecuteReader
        If rs.Read Then
            packet = New dbPacket("Packet")
            ' The Settings XML becomes the base of the definition, and Id, Title and SectionTitle
            ' are then written onto it.
            pReportDefinition = New dbPacket(XmlHelper.StringToElement(rs("Settings") & ""))
            If pReportDefinition Is Nothing Then pReportDefinition = New dbPacket("ReportDefinition")
            pReportDefinition.Value("Id") = rs("Id")
            pReportDefinition.Value("Title") = rs("Title") & ""
            ' Because of the left outer join, a report whose section is missing still matches and
            ' gets an empty SectionTitle.
            pReportDefinition.Value("SectionTitle") = rs("SectionTitle") & ""
            packet.Append(pReportDefinition)
            GetReportDefinition = New Response("SUCCESS", packet)
            rs.Close()
            ' Leaving here keeps a success from falling through into the NOTAVAILABLE assignment
            ' below.
            Exit Function
        End If
        ' When no row matches, control falls into PROC_BROKEN, so an unknown id gets the same
        ' NOTAVAILABLE as a closed connection.
        rs.Close()

PROC_BROKEN:
        GetReportDefinition = New Response("FAILURE", "NOTAVAILABLE")

PROC_EXIT:
        Exit Function

PROC_ERR:
        If Err.Number <> 0 Then
            DealError(Err.Description & "  @  GetReportDefinition")
            Resume PROC_EXIT
        End If
    End Function

End Module

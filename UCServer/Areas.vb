' Resolves a telephone number against a Jet database of countries, areas, special codes and time
' zones, relative to a caller's home location, and returns a packet holding the formatted display
' number, area and country data, a validity flag and time zone details. AddLocation loads the home
' location once into the gLocations cache, opening the shared gLocConn through InitializeLocation
' on first use. GetLocation normalises the number and picks an international, national or
' special/local path. It then reads the matched row, which GetLocationRes finds by longest-prefix
' search over Area codes and then Country codes. Finally it fills a format template whose letters
' C, S, A and N stand for country code, std prefix, area code and subscriber digits. Every routine
' sends errors to DealError and resumes at the next statement, so a failed step leaves its
' variables at their earlier values.
Imports System.Data.OleDb

Module Areas
    ''' <summary>
    ''' Shared connection to Areas.lib, left Nothing until InitializeLocation opens it;
    ''' GetLocationRes returns Nothing while it is unset.
    ''' </summary>
    Public gLocConn As OleDbConnection = Nothing
    ''' <summary>
    ''' Cache of home-location packets named "Loc" &amp; id, filled by AddLocation and read by
    ''' GetLocation.
    ''' </summary>
    Public gLocations As New dbPacket()
    ''' <summary>
    ''' Set to the first non-zero location id that reaches the database query in AddLocation, then
    ''' kept.
    ''' </summary>
    Public gFirstAreaId As Long = 0

    ''' <summary>
    ''' sTel is ByRef and is overwritten near the end with the digits-only Tel that is also stored
    ''' in the result.
    ''' </summary>
    Public Function GetLocation(ByRef sTel As String, ByVal iLocationId As Integer, ByVal bCleanCalled As Boolean) As dbPacket
        Dim bCountryFound As Boolean
        Dim lTimeZoneId As Long, lTimeZoneId2 As Long
        On Error GoTo DealError
        If iLocationId = 0 Then Return Nothing

        Dim Loc As dbPacket, ResLoc As dbPacket, LocCountry As dbPacket, LocArea As dbPacket
        Dim sLoc As String, sTelFormat As String, sAreaCode As String
        Dim iFrom As Integer, iTo As Integer, iMissingDigits As Integer
        Dim lRes As OleDbDataReader, sResult As String

        Loc = gLocations("Loc" & iLocationId)
        If Loc Is Nothing OrElse Not Loc.Valid Then
            ' A cache miss or an entry not marked Valid triggers a fresh load, which also adds the
            ' packet to gLocations.
            Loc = AddLocation(iLocationId)
        End If
        ' The Country and Area edits below go through this Clone rather than through the packet
        ' held in gLocations.
        Loc = Loc.Clone

        Dim sIntAccess As String, sSd As String, sTd As String, iGmtOffset As Integer
        sIntAccess = Loc.Value("Country\InternationalAccess") 'This needs to have default setting (typically 011)
        sSd = Loc.Value("Country\StdAccess")

        sLoc = "" : sResult = ""
        ResLoc = New dbPacket("Location")
        LocCountry = Loc("Country")
        LocArea = Loc("Area")
        sTelFormat = LocCountry.Value("Format")
        ' With no format, the default is used; a format lacking C gets "C " in front so a foreign
        ' number can still receive its "+code".
        If Len(sTelFormat) = 0 Then sTelFormat = "C (SA) NNN N" Else If InStr(sTelFormat, "C") = 0 Then sTelFormat = "C " & sTelFormat
        ' A leading plus becomes the home international access, e.g. "+44207..." with access "011"
        ' becomes "01144207...".
        If Left(sTel, 1) = "+" Then sTel = sIntAccess & Mid(sTel, 2)
        ' With access 011, an 11-digit number starting with 1 loses the 1, e.g. "12125551234"
        ' becomes "2125551234" and then goes down the national path.
        If sIntAccess = "011" AndAlso Left(sTel, 1) = "1" AndAlso Len(sTel) = 11 Then sTel = Mid(sTel, 2)
        sTd = DigitsOnly(sTel)
        ResLoc.Value("Tel") = sTd

        ' International path: the access digits are removed, leaving the country code at the front
        ' for the prefix search.
        If Left(sTd, Len(sIntAccess)) = sIntAccess And Len(sIntAccess) > 0 Then      'Was international access provided
            sTd = Mid(sTd, Len(sIntAccess) + 1)
            lRes = GetLocationRes(sTd)
        Else
            ' An empty std prefix always matches here, because Left of zero characters is empty.
            If Left(sTd, Len(sSd)) = sSd Then                   'Not ignoring std?
                ' With no std prefix, a number no longer than the country's RemainderMax is taken
                ' as local, e.g. RemainderMax 7 sends "5551234" to the special/local lookup.
                If Len(sSd) = 0 And Len(sTd) <= LocCountry.Value("RemainderMax", 0) Then GoTo NonGeoGraphLookup
                If Left(sTd, Len(sSd)) = sSd Then sTd = Mid(sTd, Len(sSd) + 1)
                ' The home country code is put in front so GetLocationRes sees the same form as an
                ' international number.
                sTd = LocCountry.Value("Code") & sTd
                lRes = GetLocationRes(sTd)
            Else
NonGeoGraphLookup:
                ' sTel is passed ByVal, so the prefix stripped inside GetSpecialRes stays in sTd
                ' here and later fills the N positions.
                lRes = GetSpecialRes(sTd, LocCountry.Value("Id", 0))
                If lRes Is Nothing OrElse Not lRes.HasRows Then
                    ' No special code matched: the digits are treated as a subscriber number in
                    ' the home area, and one shorter than the area's RemainderMin is invalid.
                    iFrom = LocArea.Value("RemainderMin", 0)
                    iTo = LocArea.Value("RemainderMax", 0)
                    If iFrom > 0 And Len(sTd) < iFrom Then
                        ResLoc.Value("Valid", True) = "0"
                        If lRes IsNot Nothing Then lRes.Close() : lRes = Nothing
                    Else
                        ' Only when bCleanCalled is set is the home area attached and looked up;
                        ' otherwise lRes stays without rows and no C/S/A filling happens.
                        If bCleanCalled Then
                            If iTo > 0 And Len(sTd) > iTo Then
                                ResLoc.Value("Valid", True) = "0"
                            Else
                                ResLoc.Value("Valid") = "1"
                            End If

                            ResLoc.Append(LocArea.Clone)
                            ResLoc.Value("DisplayName") = LocArea.Value("Name")

                            ' The home area code is looked up so the block below can find the
                            ' country and area rows; sTd gets that code in front so the later
                            ' stripping removes it again.
                            ResLoc.Value("Valid") = "1" : lRes = GetLocationRes(LocArea.Value("Code"))
                            If LocArea.Value("Digits", 0) = 0 Then
                                sTd = LocArea.Value("Code") & sTd
                            Else    'We perform some gymnastic
                                ' With Digits set, only the country code plus Digits characters of
                                ' the area code are kept, e.g. code "44161", country "44", Digits
                                ' 2 gives "4416".
                                sTd = Left(LocArea.Value("Code"), Len(LocCountry.Value("Code")) + LocArea.Value("Digits", 0)) & sTd
                            End If
                        End If
                    End If
                Else
                    ' Special match: the name and format come from the Special row, the area is
                    ' emptied and the reader is closed, so the block below is skipped and the
                    ' digits go straight into N.
                    ResLoc.Value("DisplayName") = lRes("Name")

                    sTelFormat = lRes("Format") & ""

                    ResLoc.Value("NonGeographic") = "1" : ResLoc.Value("Valid") = "1"
                    LocArea = New dbPacket("Area")
                    If lRes IsNot Nothing Then lRes.Close() : lRes = Nothing
                End If
            End If
        End If

        If lRes IsNot Nothing AndAlso lRes.HasRows Then
            ' bCountryFound is set only when the number belongs to another country. That decides
            ' "+code" versus the std prefix in the format, and the international prefix on the returned Tel.
            If Len(lRes("CCode")) > 0 And lRes("CCode") <> Val(LocCountry.Value("Code")) Then
                bCountryFound = True
                LocCountry.Value("Id") = lRes("CId")
                LocCountry.Value("Name") = Trim(lRes("CName"))
                LocCountry.Value("Code") = lRes("CCode")
            End If

            On Error Resume Next
            ' Country-level bounds and time zones act as defaults that a matched area may override
            ' below.
            iFrom = Val(lRes("CRemainderMin") & "")
            iTo = Val(lRes("CRemainderMax") & "")

            lTimeZoneId = Val(lRes("CTimeZoneId") & "")
            lTimeZoneId2 = Val(lRes("CTimeZoneId2") & "")
            On Error GoTo DealError

            ' An empty Code means the country-only query matched, since it returns '' as Code and
            ' 0 as Id.
            If Len(lRes("Code") & "") > 0 Then
                ' The area part is the code minus the country code, e.g. Code "44207" with CCode
                ' 44 gives "207".
                sAreaCode = Mid(lRes("Code"), Len(lRes("CCode")) + 1)

                If Val(lRes("Digits") & "") > 0 Then

                    'Is the area decleared to the required precision
                    If Len(sAreaCode) > Val(lRes("Digits") & "") Then     'Yes
                        ' Code longer than Digits: with CCode "44", Digits 3 and sTd
                        ' "442079461234", the area becomes "207" and sTd becomes "9461234".
                        sTd = Mid(sTd, Len(lRes("CCode")) + Val(lRes("Digits") & "") + 1)
                        sAreaCode = Left(sAreaCode, lRes("Digits"))
                    Else
                        ' Code shorter than Digits: with Code "441" and Digits 3, sTd
                        ' "441615551234" gives the area "161" and sTd "5551234".
                        sTd = Mid(sTd, Len(lRes("Code")) + 1)
                        iMissingDigits = Val(lRes("Digits") & "") - Len(sAreaCode)
                        sAreaCode = sAreaCode & Left(sTd, iMissingDigits)
                        sTd = Mid(sTd, iMissingDigits + 1)
                    End If
                Else
                    ' Without Digits, the whole stored code is the area and the remainder is what
                    ' follows it.
                    sTd = Mid(sTd, Len(lRes("Code")) + 1)
                End If


                ' A foreign number shows the area's Name; a home-country number prefers LocalName
                ' and falls back to Name.
                If bCountryFound Then
                    sLoc = Trim(lRes("Name") & "")
                Else
                    sLoc = Trim(lRes("LocalName") & "")
                    If Len(sLoc) = 0 Then sLoc = Trim(lRes("Name") & "")
                End If
                ' A fresh Area packet replaces the home area; its Code holds only the area part,
                ' without the country code.
                LocArea = New dbPacket("Area")
                LocArea.Value("Id") = lRes("Id")
                LocArea.Value("Code") = sAreaCode
                LocArea.Value("Name") = sLoc
                LocArea.Value("LocalName") = lRes("LocalName")
                LocArea.Value("TimeZoneId") = lRes("TimeZoneId")

                LocArea.Value("Mobile") = lRes("Mobile")
                LocArea.Value("NonGeographic") = lRes("NonGeographic")
                LocArea.Value("RemainderMin") = lRes("RemainderMin")
                LocArea.Value("RemainderMax") = lRes("RemainderMax")
                LocArea.Value("Latitude") = lRes("Latitude")
                LocArea.Value("Longditude") = lRes("Longditude")


                ResLoc.Value("Mobile") = lRes("Mobile") & ""
                ResLoc.Value("NonGeographic") = lRes("NonGeographic") & ""

                On Error Resume Next
                ' Positive area bounds override the country bounds, and an area time zone replaces
                ' both country zones so no second zone is shown.
                If Val(lRes("RemainderMin") & "") > 0 Then iFrom = lRes("RemainderMin")
                If Val(lRes("RemainderMax") & "") > 0 Then iTo = lRes("RemainderMax")
                If Val(lRes("TimeZoneID") & "") > 0 Then lTimeZoneId = lRes("TimeZoneId") : lTimeZoneId2 = 0 'If Area has independant TimeZoneId - Don't show the neighbours
                'Area must have been found by now!!!
                On Error GoTo DealError
                ' Validity depends on remainder length, e.g. with bounds 7 and 7, "5551234" is
                ' valid and "555123" is not.
                If iFrom > 0 And Len(sTd) < iFrom Then
                    ResLoc.Value("Valid", True) = "0"
                ElseIf iTo > 0 And Len(sTd) > iTo Then
                    ResLoc.Value("Valid", True) = "0"
                Else
                    ResLoc.Value("Valid") = "1"
                End If
            Else    'A country
                ' Only a country matched: the result is invalid, the area is empty and "A-" loses
                ' its dash so no stray separator remains.
                ResLoc.Value("Valid", True) = "0"
                LocArea = New dbPacket("Area")
                sTelFormat = Replace(sTelFormat, "A-", "A", 1, -1, CompareMethod.Text)
            End If
            If Len(sLoc) = 0 Then sLoc = Trim(lRes("CName"))
            '----Location Display Name----
            ResLoc.Value("DisplayName") = QT("Location:" & sLoc) & IIf(bCountryFound And sLoc <> lRes("CName"), ", " & QT("Location:" & Trim(lRes("CName"))), "")
            ' The template is filled only when the remainder is long enough or an area row (Id >
            ' 0) matched; otherwise sResult stays empty and the digits are appended raw below.
            If iFrom = 0 Or Len(sTd) >= iFrom Or lRes("Id") > 0 Then
                '----Append the new data to Location data----
                ResLoc.Append(LocCountry)
                ResLoc.Append(LocArea)

                ' A foreign number gets "+code" and no std prefix; a home number gets no country
                ' code and the std prefix.
                sResult = Replace(sTelFormat, "C", IIf(bCountryFound, "+" & LocCountry.Value("Code"), ""))	'Replace Country
                sResult = Replace(sResult, "S", IIf(bCountryFound, "", sSd))	'Replace Std

                sResult = Replace(sResult, "A", LocArea.Value("Code"))			'Replace Area
            End If
            lRes.Close()
        End If


        ' Each N takes the next digit from left to right, e.g. "C (SA) NNN N" with std "0", area
        ' "20" and sTd "79461234" ends as "(020) 794 61234" after the leftover "1234" is appended.
        Do While Len(sTd) > 0 And InStr(sResult, "N") > 0
            sResult = Replace(sResult, "N", Left(sTd, 1), 1, 1)                 'Replace remainder of NNNN
            sTd = Mid(sTd, 2)
        Loop

        sResult = Replace(sResult, "N", "") & sTd
        ' With empty std and area the template leaves "() ", which is removed here.
        sResult = Trim(Replace(sResult, "() ", ""))
        ResLoc.Value("DisplayTel") = sResult

        ' Tel is rebuilt from the display digits, with the international access in front only for
        ' a foreign number.
        sTel = IIf(bCountryFound, sIntAccess, "") & DigitsOnly(sResult) : ResLoc.Value("Tel") = sTel
        'Get the TimeZone - If there isn't one get it from the country
        If lTimeZoneId = 0 Then lTimeZoneId = Val(Loc.Value("TimeZone\Id"))

        If lTimeZoneId > 0 Then
            Dim Tz As dbPacket, Tz2 As dbPacket
            Tz = GetTimeZone("TimeZone", lTimeZoneId)

            ' A second zone is appended as TimeZone2; otherwise, only when the zone differs from
            ' home, a signed offset difference is added, e.g. home 0 and zone 2 give "+2", zone -5
            ' gives "-5".
            If lTimeZoneId2 > 0 Then
                Tz2 = GetTimeZone("TimeZone2", lTimeZoneId2) : ResLoc.Append(Tz2)
            ElseIf lTimeZoneId <> Loc.Value("TimeZone\Id", 0) Then                           'Get my differences - Only when we have changed timeZone
                Tz.Value("DisplayName") = QT("TimeZone:" & Tz.Value("Name"))
                iGmtOffset = Tz.Value("GmtOffset", 0) - Loc.Value("TimeZone\GmtOffset", 0)
                Tz.Value("Difference") = IIf(iGmtOffset > 0, "+", "") & iGmtOffset
            End If

            ResLoc.Append(Tz)   'Append time zone to location
        End If

        Return ResLoc

DealError:
        ' Errors are reported with the routine name, and Resume Next continues with the statement
        ' after the one that failed.
        DealError(Err.Description & " @ basLocation.GetLocation")
        Resume Next
    End Function
    '----Function gets the resolution to telephone number----
    Private Function GetLocationRes(ByRef sTel As String) As OleDbDataReader
        On Error GoTo DealError
        Dim lCommand As OleDbCommand = Nothing, lRes As OleDbDataReader = Nothing
        Dim sSource As String

        If gLocConn Is Nothing Then Return Nothing
        sSource = sTel
        ' Longest-prefix search on Area.Code: the full number is tried first, then one trailing
        ' digit is dropped each time, e.g. "442079461234" down to "44207"; the open reader is
        ' returned on its first row and the caller must close it.
        Do While Len(sSource) > 0
            lCommand = New OleDbCommand("SELECT Country.Id AS CId, Country.Code AS CCode, Country.Name as CName, Country.RemainderMin as CRemainderMin, Country.RemainderMax as CRemainderMax, Country.TimeZoneId as CTimeZoneId, Country.TimeZoneId2 as CTimeZoneId2, Area.* FROM Area left outer join Country ON Area.CountryId  = Country.ID where Area.Code=?", gLocConn)
            lCommand.Parameters.AddWithValue("@Code", sSource)
            lRes = lCommand.ExecuteReader() : lCommand.Dispose()
            If lRes.Read Then
                Return lRes
            Else
                lRes.Close()
                sSource = Left(sSource, Len(sSource) - 1)
            End If
        Loop

        ' Fallback to country codes of at most five digits, longest first; on a match, the ByRef
        ' sTel loses the country code.
        sSource = Left(sTel, 5)
        Do While Len(sSource) > 0
            ' Columns are aliased to match the area query, with Code '' and Id 0, so the caller
            ' can tell a country-only match.
            lCommand = New OleDbCommand("SELECT Country.Id AS CId, Country.Code AS CCode, Country.Name as CName, Country.RemainderMin as CRemainderMin, Country.RemainderMax as CRemainderMax, Country.TimeZoneId as CTimeZoneId, Country.TimeZoneId2 as CTimeZoneId2, '' as Code, 0 as Id FROM Country where Code=?", gLocConn)
            lCommand.Parameters.AddWithValue("@Code", sSource)
            lRes = lCommand.ExecuteReader() : lCommand.Dispose()
            If lRes.Read Then
                sTel = Mid(sTel, Len(sSource) + 1)
                Return lRes
            End If
            lRes.Close()
            sSource = Left(sSource, Len(sSource) - 1)
        Loop

        Return Nothing
DealError:
        DealError(Err.Description & " @ basLocation.GetLocationRes")
        Resume Next
    End Function
    'Special Tel No like 800 and 802
    Private Function GetSpecialRes(ByVal sTel As String, ByVal CountryId As Long) As OleDbDataReader
        On Error GoTo DealError
        Dim lCommand As OleDbCommand, lRes As OleDbDataReader
        Dim sSource As String

        sSource = sTel
        ' Same longest-prefix search, limited to the given country; trimming sTel only changes the
        ' local copy because it is ByVal.
        Do While Len(sSource) > 0
            lCommand = New OleDbCommand("SELECT * from Special where Code=? and CountryId=" & CountryId, gLocConn)
            lCommand.Parameters.AddWithValue("@Code", sSource)
            lRes = lCommand.ExecuteReader() : lCommand.Dispose()
            If lRes.Read Then
                sTel = Mid(sTel, Len(sSource) + 1)
                Return lRes
            End If
            lRes.Close()
            sSource = Left(sSource, Len(sSource) - 1)
        Loop

        Return Nothing
DealError:
        DealError(Err.Description & " @ basLocation.GetSpecialRes")
        Resume Next
    End Function
    ''' <summary>
    ''' Returns a packet named sName, so the caller can tag it "TimeZone" or "TimeZone2", or Nothing
    ''' for a null or zero id or no row.
    ''' </summary>
    Private Function GetTimeZone(ByVal sName As String, ByVal TimeZoneId As Object) As dbPacket
        On Error GoTo DealError
        Dim lCommand As OleDbCommand, lRes As OleDbDataReader
        Dim Tz As dbPacket = Nothing

        If VarType(TimeZoneId) = vbNull Then Return Nothing
        ' Adding zero turns the Object id into a number before it is compared and put into the SQL
        ' text.
        TimeZoneId = TimeZoneId + 0
        If TimeZoneId = 0 Then Return Nothing

        lCommand = New OleDbCommand("SELECT * from TimeZone where Id=" & TimeZoneId, gLocConn)
        lRes = lCommand.ExecuteReader() : lCommand.Dispose()
        If lRes.Read Then
            Tz = New dbPacket(sName)
            Tz.Value("Id") = TimeZoneId
            Tz.Value("Code") = lRes("Code") & ""
            Tz.Value("Name") = lRes("Name") & ""
            Tz.Value("GmtOffset") = lRes("GmtOffset")
        End If
        lRes.Close()
        Return Tz
DealError:
        DealError(Err.Description & " @ basLocation.GetTimeZone")
        Resume Next
    End Function
    ''' <summary>
    ''' Opens Areas.lib in gCurrPath through the Jet 4.0 provider only if the file exists; otherwise
    ''' gLocConn stays Nothing.
    ''' </summary>
    Private Sub InitializeLocation()
        On Error GoTo DealError

        If Exist(gCurrPath & "Areas.lib") Then
            gLocConn = New OleDbConnection()
            gLocConn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & gCurrPath & "Areas.lib"
            gLocConn.Open()
            If gLocConn.State <> System.Data.ConnectionState.Open Then gLocConn = Nothing
        End If

        Exit Sub
DealError:
        DealError(Err.Description & " @ basLocation.InitializeLocation")
        Resume Next
    End Sub
    ''' <summary>
    ''' Builds the "Loc" &amp; id packet with LocalArea, every Area column under "Area\", the
    ''' country code and every Country column under "Country\", plus a TimeZone child.
    ''' </summary>
    Public Function AddLocation(ByVal iLocationId As Integer) As dbPacket

        On Error GoTo DealError

        Dim Loc As dbPacket
        Dim Command As OleDbCommand         'Generates sql
        Dim lRes As OleDbDataReader          'The options of the relevent selection
        Dim sIdent As String, sCountryCode As String
        Dim x As Integer          'Field counter

        Loc = New dbPacket("Loc" & iLocationId)
        If iLocationId = 0 Then Return Nothing
        If gLocConn Is Nothing Then
            'Error message coming from within the function
            InitializeLocation()
            ' Without a database an empty packet is returned and it is not cached.
            If gLocConn Is Nothing Then Return Loc
        End If
        If gFirstAreaId = 0 Then gFirstAreaId = iLocationId

        Command = New OleDbCommand("SELECT * FROM Area where Id=" & iLocationId, gLocConn)
        lRes = Command.ExecuteReader() : Command.Dispose()

        If lRes.Read Then
            sIdent = lRes("Code")       'Putting the location code on Loc so that it will be possible to reach all the country number codes
            Loc.Value("LocalArea") = sIdent
            '----Place The Area Data in the packet----
            For x = 1 To lRes.FieldCount
                ' Column names become keys, e.g. the Area column RemainderMin becomes
                ' "Area\RemainderMin", which GetLocation reads through Loc("Area").
                Loc.Value("Area\" & lRes.GetName(x - 1)) = lRes.GetValue(x - 1)
            Next
            lRes.Close()

            Command = New OleDbCommand("SELECT * FROM Country where Id=" & Loc.Value("Area\CountryId"), gLocConn)
            lRes = Command.ExecuteReader() : Command.Dispose()

            If lRes.Read Then
                sCountryCode = lRes("Code")
                Loc.Value("Country") = sCountryCode
                '----Place The Country Data in the packet----
                For x = 1 To lRes.FieldCount
                    Loc.Value("Country\" & lRes.GetName(x - 1)) = lRes.GetValue(x - 1)
                Next
            End If
            lRes.Close()
        End If
        ' The zone comes from the area's TimeZoneId; GetTimeZone gives Nothing when it is null,
        ' zero or not found.
        Loc.Append(GetTimeZone("TimeZone", Loc.Value("Area\TimeZoneId")))
        gLocations.Append(Loc)

        Return Loc
DealError:
        DealError(Err.Description & " @ basLocation.AddLocation")
        Resume Next
    End Function
End Module

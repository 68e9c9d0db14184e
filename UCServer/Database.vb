Imports System.Data.SqlClient
Module Database

#Region "Globals"
    ' Global Constants
    Public Const dbPasswordHash As String = "UnifiedCommunications"
    ''' <summary>
    ''' Names are wrapped in leading and trailing commas so that a search for "," &amp; name &amp;
    ''' "," matches whole names only. BuildSqlFields searches SpecialFields &amp; SettingsFields
    ''' joined together, which gives ",...,HIDE,DEPARTMENT,", so DEPARTMENT is also found as
    ''' ",DEPARTMENT,".
    ''' </summary>
    Public Const SpecialFields As String = ",HOSTID,HOSTSESSIONIP,STATE,DIRECTIONSTATE,CONTACTSTATE,DNDSTATE,FORWARDSTATE,USERSTATE,AGENTSTATE,MESSAGESTATE,CURRENTTEL,ABSENCETEXT,HIDE,"
    Public Const SettingsFields As String = "DEPARTMENT,"
    ''' <summary>
    ''' dbB1/dbB2 are the square brackets SQL Server uses to delimit identifiers, and dbQ1/dbQ2 are
    ''' the single quote used for string literals.
    ''' </summary>
    Public Const dbB1 As String = "["
    Public Const dbB2 As String = "]"
    Public Const dbQ1 As String = "'"
    Public Const dbQ2 As String = "'"

    ' Global Variables
    Public dbCommit As Boolean = True                   'Defaults to commit data
    ''' <summary>
    ''' OpenConnection overwrites this on every call from Machine\CommandTimeout, which defaults to
    ''' 60 there.
    ''' </summary>
    Public dbCommandTimeout As Integer = 30000          '30 second default
    ''' <summary>
    ''' OpenConnection sets this to True when the Machine\DeviceState setting reads as false.
    ''' </summary>
    Public NoDeviceState As Boolean = False
    ''' <summary>
    ''' InitDb and InitDbSql clear this at their start and their error handlers fill it, so
    ''' InitDbSql can report failure by checking for a non-empty value.
    ''' </summary>
    Public DbError As String                            'Stores Err.Description
    ''' <summary>
    ''' Must be set before InitDb runs. It is used both for the existence lookup and as the name in
    ''' CREATE DATABASE.
    ''' </summary>
    Public dbName As String
    Public dbState As String
    ''' <summary>
    ''' InitDbVars fills this, either with the existing SYSTEM user's Id or with a newly generated
    ''' one.
    ''' </summary>
    Public gSystemUserId As String = ""
    Public gEnterpriseId As String = ""
    ''' <summary>
    ''' dbQuickSql, dbQuickScalar and InitDbSql all run on this connection. DbCheck replaces it
    ''' whenever it is missing or not open.
    ''' </summary>
    Public dbConn As SqlConnection                      'Main connection to the database
#End Region

#Region "Initialization"
    ' Name:         InitDb
    ' Inputs:       none
    ' Returns:      none
    ' Does:         Creates a connection to the SQL Server instance, then
    '   * Looks for the database
    '   * If not there the create the database
    '   * Runs all sql files in the start folder

    Public Sub InitDb()
        ' Static, so it survives between calls. It holds ",path," entries for scripts that failed,
        ' and later calls in the same process skip them. Scripts that succeed are renamed instead.
        Static sSqlDone As String = ""          'Sql files that have been run (don't re-run)
        Dim iTries As Integer                   'Keep track of failures

        ' Every error jumps to HandleErr, which records it and resumes at the next statement, so
        ' the routine keeps going after a failed step.
        On Error GoTo HandleErr
        Dim dbCmd As SqlCommand
        Dim oReader As SqlDataReader = Nothing  'Reader of a Database listing
        Dim sFile As String                     'Filename of a script file
        Dim sSql As String                      'SQL script from a file
        Dim sFiles As List(Of String)           'Collection of files from a directory
        Dim iTry As Integer                     'Connection attempts

        ' Set up pieces
        dbCmd = New SqlCommand
        sFiles = New List(Of String)
        ' Counts errors in this call. If the database lookup below fails, the handler raises this
        ' to 1, and the check that follows then skips creation and scripts altogether.
        iTries = 0
        ' Folder searched for the *.sql modification scripts at Stage4.
        gCurrPath = My.Application.Info.DirectoryPath & "\"
        DbError = ""                            ' Assume success
        ' Connects to master first, because the target database may not exist yet.
        dbCmd.Connection = OpenConnection("Master")
        If dbCmd.Connection Is Nothing Then
            GoTo Done
        End If

        ' Check if Database already exists, if it does then just open and return
        dbCmd.CommandText = "select * from sys.databases where name='" & dbSafe(dbName) & "'"
        oReader = dbCmd.ExecuteReader
        If (iTries <= 0) Then
            ' A row means the database exists: open it and jump to Stage4, so that only pending
            ' scripts run and the base schema is not loaded again.
            If oReader.Read Then
                dbConn = Nothing
                dbConn = OpenConnection(dbName)
                If dbConn Is Nothing Then GoTo Done
                GoTo Stage4
            End If

            ' Find place to create file
            Dim sPath As String = GetSetting("Machine\DbFilePath", "")
            dbCmd.Connection = OpenConnection("Master")
            If Len(sPath) = 0 Then
                dbCmd.CommandText = "Create Database " & dbName   ' Creates in default data subdir of instance
            Else
                ' Ensures a trailing backslash, so "D:\Data" becomes "D:\Data\" and the files
                ' become D:\Data\<dbName>.mdf and D:\Data\<dbName>.ldf.
                If Right(sPath, 1) <> "\" Then sPath = sPath & "\"
                dbCmd.CommandText = "Create Database " & dbName & _
                      " ON (NAME=" & dbName & ", FILENAME = '" & sPath & dbName & ".mdf') " & _
                      " LOG ON (NAME=" & dbName & "_LOG, FILENAME = '" & sPath & dbName & ".ldf');"
            End If

            ' Create Database
            If (dbCmd.Connection Is Nothing) Then GoTo Done
            dbCmd.ExecuteNonQuery()
            ' An error from CREATE DATABASE has already been reported by the handler at this
            ' point; clearing DbError keeps it out of the steps that follow.
            DbError = ""

            ' Try opening new database
            For iTry = 1 To 20
                ' Suppresses errors while opening, so a failed attempt simply leaves dbConn as
                ' Nothing and the loop tries again.
                On Error Resume Next
                dbConn = Nothing
                dbConn = OpenConnection(dbName)
                On Error GoTo HandleErr
                If dbConn IsNot Nothing Then Exit For
                System.Threading.Thread.Sleep(1000)
            Next
            ' When no attempt succeeds, the For loop ends with iTry at 21, which is how exhaustion
            ' is detected.
            If iTry > 20 Then
                DealError("Could not connect to '" & dbName & "' database")
                GoTo Done
            End If

            ' Load in initial Tables
            InitDbSql(My.Resources.ucserver.ToString)
' Reached both after a fresh creation and when the database already existed.
Stage4:

            ' Read all modification files and place file names in sFiles array
            iTry = 0
            ' Only .sql files directly in the application folder are considered; subfolders are
            ' ignored.
            For Each sFile In My.Computer.FileSystem.GetFiles(gCurrPath, FileIO.SearchOption.SearchTopLevelOnly, "*.sql")
                If InStr(sFile, "\ucserver.sql", CompareMethod.Text) > 0 Then Continue For     'Will have to do ucserver.sql manually to build it
                ' Skips scripts that failed earlier in this process, as recorded in sSqlDone.
                If InStr(sSqlDone, "," & sFile & ",", CompareMethod.Text) > 0 Then Continue For    'Already done
                sFiles.Add(sFile)
            Next

            ' Process each file, sort them so they get loaded in the proper order
            sFiles.Sort()
            For Each sFile In sFiles
                sSql = My.Computer.FileSystem.ReadAllText(sFile)
                ' An empty file is neither renamed nor recorded, so it is picked up again on every
                ' call.
                If Len(sSql) > 0 Then
                    If InitDbSql(sSql) Then
                        ' The renamed file no longer matches "*.sql", so it will not run again at
                        ' the next start.
                        Rename(sFile, Replace(sFile, ".sql", ".done"))
                    Else
                        DealError("Could not modify database: " & DbError)
                        ' Wrapping the path in commas matches the lookup pattern used when files
                        ' are collected.
                        sSqlDone = sSqlDone & "," & sFile & ","
                    End If
                End If
            Next
        End If

        ' Done
Done:
        ' Runs on every exit path, including early GoTo Done jumps where the reader was never
        ' opened.
        dbCmd.Dispose()
        If Not (oReader Is Nothing) Then
            oReader.Close()
        End If
        Exit Sub

' Only the first 25 errors in one call are passed to DealError. Resume Next then continues after
' the failing statement.
HandleErr:
        DbError = Err.Description
        iTries += 1
        If iTries <= 25 Then
            DealError(DbError & "  @  InitDb")
        End If
        Resume Next
    End Sub

    '   * Runs a sql script to create database tables
    Public Function InitDbSql(ByVal sSql As String) As Boolean
        On Error GoTo HandleErr

        Dim iTry As Integer            'Number of times that an error occurred

        Dim iIndex As Integer
        Dim sCmd As String
        Dim dbCmd As SqlCommand

        If dbConn Is Nothing Then Return False
        dbCmd = New SqlCommand
        DbError = ""                ' Assume success
        dbCmd.Connection = dbConn
        For Each sCmd In sSql.Split(";")
            ' Skips the empty piece that follows a final ";" or sits between ";;".
            If Len(sCmd) = 0 Then
                Continue For
            End If
            dbCmd.CommandText = sCmd
            iIndex += 1
            ' A failing piece sets DbError through the handler, and Resume Next goes on to the
            ' next piece, so one bad statement does not stop the rest.
            dbCmd.ExecuteNonQuery()
        Next
        dbCmd.Dispose()
        ' Any failure among the pieces leaves DbError non-empty, even if later pieces succeed.
        If (Len(DbError) > 0) Then
            Return False
        End If
        Return True

HandleErr:
        DbError = Err.Description
        iTry += 1
        If iTry <= 25 Then
            DealError(DbError & "  @  InitDbSql")
        End If
        Resume Next

    End Function

    ''' <summary>
    ''' Seeds the rows the server needs, checking for each before inserting so repeated runs add
    ''' nothing twice. It also loads gSystemUserId, gEnterpriseId, gLicenses and gArchive. It needs
    ''' dbConn to be open first.
    ''' </summary>
    Public Sub InitDbVars()
        On Error GoTo HandleErr
        Dim iCount As Integer
        Dim oCmd1 As Object
        Dim oPack As dbPacket

        ' Check to see if the default policy exists
        iCount = dbQuickScalar("select count(*) from Policy where id='" & "10000000-1000-1000-1000-100000000c01" & "'")
        If (iCount = 0) Then
            ' The INSERT is sent through dbQuickScalar and its result is ignored. The stored name
            ' is QT's output wrapped in parentheses.
            dbQuickScalar("INSERT INTO Policy (Id, Name) VALUES('10000000-1000-1000-1000-100000000c01','(" & QT("Default", False, "", "") & ")')")
        End If

        ' Check to see if the administrator policy exists
        iCount = dbQuickScalar("select count(*) from Policy where id='" & "10000000-1000-1000-1000-100000000c04" & "'")
        If (iCount = 0) Then
            ' The administrators policy is created with an XML Settings block that turns on five
            ' access flags.
            dbQuickScalar("INSERT INTO Policy (Id, Name, Settings) VALUES('10000000-1000-1000-1000-100000000c04','" & QT("Administrators", False, "", "") & "','<Settings><HTMLAccess>1</HTMLAccess><AdminSite>1</AdminSite><AdminPolicy>1</AdminPolicy><CallsAll>1</CallsAll><RecordingsAll>1</RecordingsAll></Settings>')")
        End If

        ' Check to see if SYSTEM user is defined, if so, get the user id
        gSystemUserId = Convert.ToString(dbQuickScalar("select Id from [User] where shortname='SYSTEM'"))
        If (Len(gSystemUserId) = 0) Then
            ' The new SYSTEM user gets the administrators policy, a hidden flag in Settings, and a
            ' Password value from Common.EncodeHash over a string that ends with the
            ' Machine\SystemPassword setting.
            gSystemUserId = Common.GetGuid(False)
            dbQuickScalar("INSERT INTO [User] (Id, ShortName, Name, PolicyId, Password, ClassType, Settings) VALUES('" _
                & gSystemUserId _
                & "','SYSTEM','" & QT("System", False, "", "") _
                & "','10000000-1000-1000-1000-100000000c04','" _
                & Common.EncodeHash("system:UnifiedCommunications:" & GetSetting("Machine\SystemPassword", "SYSTEM_PASSWORD")) _
                & "','UU','<Settings><Hide>1</Hide></Settings>')")
        Else
            ' An existing SYSTEM user is undeleted on every start.
            dbQuickScalar("update [User] set Deleted = 0 where Id = '" & gSystemUserId & "'")
        End If

        ' Check to see if site is defined, if not then define default site
        iCount = dbQuickScalar("select count(*) from Site")
        If (iCount = 0) Then
            dbQuickScalar("INSERT INTO Site (Id, Name) VALUES('" & Common.GetGuid(False) & "','" & QT("Default", False, "", "") & "')")
        End If

        ' Check to see if Directory Id 00000000-xxxx-xxxx-0.. is defined
        iCount = dbQuickScalar("select count(*) from Directory where id='" & "10000000-1000-1000-1000-100000000c03" & "'")
        If (iCount = 0) Then
            dbQuickScalar("INSERT INTO Directory (Id, Name) VALUES('10000000-1000-1000-1000-100000000c03','" & QT("Unknown", False, "", "") & "')")
        End If

        ' Patch 293
        iCount = 1
        If (iCount = 0) Then
            dbQuickScalar("INSERT INTO Skill (Id, Name) VALUES('10000000-1000-1000-1000-100000000c05','" & QT("Default", False, "", "") & "')")
        End If

        ' Check to see if database enterprise ID has been defined yet
        oCmd1 = dbQuickScalar("select Id from Enterprise where local <> 0")
        If (oCmd1 IsNot Nothing) Then
            gEnterpriseId = oCmd1.ToString()
        Else
            ' The new enterprise's Settings packet records when it was created and its language,
            ' and is stored as XML text.
            oPack = New dbPacket("Settings")
            oPack.Value("Created", Nothing) = Now()
            oPack.Value("Language", Nothing) = "ENGLISHUK"
            gEnterpriseId = Common.GetGuid(False)
            dbQuickScalar("INSERT INTO Enterprise (Id, Local, Name, Settings) VALUES('" _
                & gEnterpriseId _
                & "',1,'" & QT("Unknown", False, "", "") _
                & "','" & oPack.OuterXml & "')")
        End If

        ' Grab current UC License
        oCmd1 = dbQuickScalar("select Settings from SystemPage where Id='LICENSE'")
        If (oCmd1 IsNot Nothing) Then
            ' Parses the LICENSE row's Settings XML and keeps its Licenses sub-packet.
            gLicenses = (New dbPacket(XmlHelper.StringToElement(oCmd1.ToString)))("Licenses", True)
        End If
        ' Appending "" turns a missing ARCHIVE row (Nothing) into an empty string before it is
        ' converted to a packet.
        gArchive = UCDatabase.StringToPacket(dbQuickScalar("select Settings from SystemPage where Id='ARCHIVE'") & "")

        Exit Sub

HandleErr:
        ' Each error is reported, and Resume Next carries on with the remaining seeding steps.
        DealError(Err.Description & "  @  InitDbVars")
        Resume Next
    End Sub
#End Region

#Region "Access Connection"
    ' Connection Support

    ' Name:         OpenConnection
    ' Inputs:       sDbName as string
    ' Returns:      open connection to the database, Nothing on failure
    Public Function OpenConnection(ByVal sDbName As String) As SqlConnection
        On Error GoTo HandleErr
        ' Static across the whole process: once more than 25 errors have occurred, later ones are
        ' no longer reported.
        Static iErrors As Integer
        Dim sName As String = ""
        Dim iTry As Integer
        Dim oConn As SqlConnection

        ' Build connection name
        oConn = New SqlConnection
        ' The instance comes from Machine\DbInstance, with a default of (local)\UCSERVER.
        sName = GetSetting("Machine\DbInstance", "(local)\UCSERVER")
        ' Every connection attempt also refreshes these three globals from settings, as a side
        ' effect.
        dbCommit = IsTrue(GetSetting("Machine\Commit", "1"))
        dbCommandTimeout = CInt(GetSetting("Machine\CommandTimeout", "60"))
        NoDeviceState = IsFalse(GetSetting("Machine\DeviceState", "1"))

        ' At most two attempts. The first uses the configured instance; the second uses
        ' (local)\SQLEXPRESS, and only when no instance is configured and the target is not
        ' master.
        For iTry = 1 To 2
            ' Standard Config
            If (Len(sDbName) = 0) Then Return dbConn
            oConn = New SqlConnection()
            ' Uses Windows authentication. MultipleActiveResultSets lets several readers stay open
            ' on one connection.
            oConn.ConnectionString = "Server=" & sName & ";MultipleActiveResultSets=True;Integrated Security=SSPI;Database=" & sDbName
            ' On the first attempt, Open errors are silenced. On the second they reach the
            ' handler, which reports them, and execution still falls through to the state check.
            If (iTry = 1) Then
                On Error Resume Next
            End If
            oConn.Open()
            On Error GoTo HandleErr
            If (oConn.State = System.Data.ConnectionState.Open) Then
                Return oConn
            End If
            ' Master never falls back to the second instance.
            If (UCase(sDbName) = "MASTER") Then Exit For
            ' An explicitly configured instance is never replaced by the fallback.
            If (Len(GetSetting("Machine\DbInstance", "")) > 0) Then Exit For
            sName = "(local)\SQLEXPRESS"
        Next

        ' Failed
        Return Nothing
        Exit Function

HandleErr:
        iErrors += 1
        If (iErrors > 25) Then
            Resume Next
        End If
        DealError(Err.Description & "  @  OpenConnection")
        Resume Next

    End Function

    ' Name:         dbCheck
    ' Inputs:       none
    ' Returns:      none
    ' Purpose:      Used to check/reopen database connection periodically
    Public Sub DbCheck()
        On Error GoTo HandleErr
        ' A Static initialised on the first call, so the first reconnect attempt comes no sooner
        ' than 15 seconds after that call.
        Static dLast As Date = Now()

        If (Not dbConn Is Nothing) AndAlso (dbConn.State = System.Data.ConnectionState.Open) Then
            Exit Sub
        End If
        If (DateDiff(DateInterval.Second, dLast, Now()) <= 15) Then
            Exit Sub
        End If
        dbConn = Nothing
        dbConn = OpenConnection(dbName)
        ' The timer restarts whether or not the reconnect worked.
        dLast = Now()
        Exit Sub

HandleErr:
        DealError(Err.Description & "  @  DbCheck")
        Resume Next
    End Sub
#End Region

#Region "SQL Statement Generation"
    ' SQL Building Support

    ' Name:         BuildSqlSort
    ' Inputs:       Collection of sort fields to use
    '               Base entity name
    ' Returns:      sort text
    ' Does:         Does field alias substitution
    Public Function BuildSqlSort(ByVal xFields As dbPacket, Optional ByVal sEnt As String = "") As String
        On Error GoTo HandleErr

        Dim sSorts As String = ""
        Dim oBlock As dbPacket
        Dim sName As String

        ' Assume no sorting
        BuildSqlSort = ""
        If (xFields Is Nothing) Then Exit Function
        If (xFields.Count = 0) Then Exit Function

        ' Run through all sort conditions and build sort list
        For Each oBlock In xFields.SubPackets
            sName = UCase(oBlock.Name)
            ' Only names without a dot are qualified with the base entity.
            If (Len(sEnt) > 0) And (InStr(sName, ".") = 0) Then sName = "[" & sEnt & "]." & sName
            ' An Expression attribute replaces the field name entirely.
            sName = oBlock.Attribute("Expression", sName)
            If Len(sSorts) = 0 Then
                sSorts = sSorts & " order by " + sName
            Else
                sSorts = sSorts & ", " + sName
            End If
            ' Any Order value starting with D (any case) sorts descending. A missing Order gives a
            ' space, which leaves the order ascending.
            If UCase(Left(oBlock.Attribute("Order", Nothing) & " ", 1)) = "D" Then sSorts = sSorts & " Desc"
        Next

        ' Do final special database vector normalization here
        sSorts = Replace(Replace(sSorts, " User.", " [User].", , , CompareMethod.Text), " Group.", " [Group].", , , CompareMethod.Text)
        BuildSqlSort = sSorts

        Exit Function

HandleErr:
        DealError(Err.Description & "  @  BuildSqlSort")
        Resume Next

    End Function

    ' Name:         BuildSqlFilter
    ' Inputs:       Collection of filter conditions to use
    '               Base entity name
    ' Returns:      filter text
    ' Does:         Does field alias substitution
    Public Function BuildSqlFilter(ByVal xFilter As dbPacket, Optional ByVal sEnt As String = "", Optional ByRef sOutJoins As String = "") As String
        On Error GoTo HandleErr

        Dim iVec As Integer
        Dim sCon As String = ""
        Dim sCmp As String                      'Comparison string
        Dim aVec(,) As String                   'Vector array
        Dim vVal As Object = ""                 'Stores the field Name, then it's value
        Dim oBlock As dbPacket                  'Generic Packet loop tracker
        Dim sBlock As String                    'Packet type ("S=simple,M=multi,I=if") & name
        Dim sName As String                     'Packet Name
        Dim sNext As String                     'Next entity name 
        Dim sCnjr As String                             'Conjunction "And","Or"

        ' Nothing to filter
        BuildSqlFilter = ""
        If (xFilter Is Nothing) Then Exit Function
        If (xFilter.Count = 0) Then Exit Function
        ' A child named All means no filter at all.
        If xFilter.HasSubPacket("All") Then Exit Function

        ' Padded to exactly five characters, " AND " or " Or  ", so that a trailing conjunction
        ' can be cut with a fixed length later.
        sCnjr = Left(Space(1) & xFilter.Attribute("Operator", "AND") & "   ", 5)
        ' Column 0 is never used, so UBound = 0 means there are no vectors.
        ReDim aVec(3, 0)

        For Each oBlock In xFilter.SubPackets
            sBlock = "S"
            sName = oBlock.Name
            ' A nested Condition is built recursively. Mid(...,7) plus LTrim strips the leading "
            ' where", and the rest is kept as raw SQL.
            If UCase(sName) = "CONDITION" Then
                sBlock = "SQL"
                sCmp = "="
                vVal = LTrim(Mid(BuildSqlFilter(oBlock, sEnt, sOutJoins), 7))
            ElseIf UCase(sName) = "CONDITION.OR" Then
                sBlock = "SQL"
                sCmp = "="
                ' Sets the nested packet's own Operator so its children are ORed together; this
                ' changes the caller's packet.
                oBlock.Attribute("Operator", Nothing) = "Or"
                vVal = LTrim(Mid(BuildSqlFilter(oBlock, sEnt, sOutJoins), 7))
            ElseIf (Not oBlock.HasSubPacket("") And InStr(sName, ".") = 0) Then
                sCmp = UCase(oBlock.Attribute("Operator", "EQ"))
                If Len(sEnt) > 0 Then sName = "[" & sEnt & "]." & sName
            Else
                sCmp = UCase(oBlock.Attribute("Operator", "EQ"))
                If InStr(sName, ".") = 0 Then
                    If Len(sEnt) > 0 Then sName = "[" & sEnt & "].[" & sName & "]"
                Else
                    ' The text before the first dot names a related entity, which gets a LEFT
                    ' OUTER JOIN. For example, sEnt USER with Site.Name gives "LEFT OUTER JOIN
                    ' SITE ON [USER].SITEID = [SITE].ID".
                    sNext = UCase(Left(sName, InStr(sName & ".", ".") - 1))
                    If sEnt <> sNext Then
                        ' For these pairs the related table points back to the base, e.g.
                        ' CONNECTIONHISTORY.CALLHISTORYID = [CALLHISTORY].ID.
                        If InStr("CALLHISTORY-CONNECTIONHISTORY,QUESTIONNAIRE-SURVEY,CALLHISTORY-SURVEYRECORD", sEnt & "-" & sNext) > 0 Then
                            sNext = "LEFT OUTER JOIN " & sNext & " ON [" & sEnt & "].ID = " & sNext & "." & sEnt & "ID"
                        Else
                            sNext = "LEFT OUTER JOIN " & sNext & " ON [" & sEnt & "]." & sNext & "ID = [" & sNext & "].ID"
                        End If
                        ' Each join is added once, and new joins go in front of earlier ones.
                        If Len(sNext) > 0 And InStr(1, sOutJoins, sNext, CompareMethod.Text) = 0 Then sOutJoins = sNext & " " & sOutJoins
                    End If
                End If
            End If
            ' Operator codes become SQL operators. Any other code passes through unchanged into
            ' the SQL text.
            Select Case sCmp
                Case "EQ"
                    sCmp = "="
                Case "NE"
                    sCmp = "<>"
                Case "GT"
                    sCmp = ">"
                Case "GE"
                    sCmp = ">="
                Case "LT"
                    sCmp = "<"
                Case "LE"
                    sCmp = "<="
                Case "LIKE"
                    sCmp = "LIKE"
            End Select

            ' Run through arrays of ORs for current vector
            If (sBlock = "SQL") Then
                ' A nested condition that produced no text is dropped.
                If (Len(vVal) > 0) Then
                    iVec = UBound(aVec, 2) + 1
                    ReDim Preserve aVec(3, iVec)
                    aVec(0, iVec) = ""
                    aVec(1, iVec) = "SQL"
                    aVec(2, iVec) = vVal
                    aVec(3, iVec) = ""
                End If
            Else
                ' Count up each place this field has been mentioned
                vVal = oBlock.Attribute("Expression", "")
                If (Len(vVal) > 0) Then
                    sBlock = "E"
                Else
                    vVal = IIf(InStr(sName, ".") > 0, sName, "[" & sName & "]")
                End If
                ' A value wrapped in # marks a date (kind D), and the #s are stripped: "#x#"
                ' becomes "x".
                If (Left(oBlock.InnerText & Space(1), 1) & Right(Space(1) & oBlock.InnerText, 1) = "##") Then
                    sBlock = "D"
                    oBlock.InnerText = Mid(oBlock.InnerText, 2, Len(oBlock.InnerText) - 2)
                End If

                ' Looks for a vector with the same column (ignoring case) and the same operator.
                ' "<>" never merges, so each not-equal gets its own group joined by the
                ' conjunction rather than by or.
                For iVec = 1 To UBound(aVec, 2)
                    If UCase(vVal) = UCase(aVec(0, iVec)) And sCmp = aVec(3, iVec) And Not sCmp = "<>" Then Exit For
                Next
                ' With no match the loop ends one past the last vector, which is exactly the slot
                ' to add.
                If iVec > UBound(aVec, 2) Then
                    ReDim Preserve aVec(3, iVec)
                    aVec(0, iVec) = vVal
                End If

                ' Save the data at the vector index found
                aVec(1, iVec) = sBlock
                ' Duplicate values are skipped. Single quotes are doubled, and every value is
                ' ended with ",,,".
                If (InStr(",,," & aVec(2, iVec), ",,," & oBlock.InnerText & ",,,") = 0) Then
                    aVec(2, iVec) = aVec(2, iVec) & Replace(oBlock.InnerText, "'", "''") & ",,,"
                End If
                aVec(3, iVec) = sCmp

            End If
        Next

        ' Stop here if there are no vectors
        BuildSqlFilter = ""
        If (UBound(aVec, 2) = 0) Then Exit Function
        ' A single vector on an ...ID column whose only value is empty becomes "where (1=0)",
        ' which matches no rows. iVec still points at that vector here.
        If (UBound(aVec, 2) = 1) And (Right("xx" & UCase(Replace(Replace(aVec(0, iVec), "[", ""), "]", "")), 2) = "ID") Then
            If aVec(2, iVec) = ",,," Then
                BuildSqlFilter = " where (1=0)"
                Exit Function
            End If
        End If
        ' We have vectors, so run through them and build the final filer
        For iVec = 1 To UBound(aVec, 2)
            sCon = sCon & " ("
            ' A leading underscore is stripped from the column name before use.
            If Left(aVec(0, iVec), 1) = "_" Then aVec(0, iVec) = Mid(aVec(0, iVec), 2)
            ' Takes values off the front of the ",,,"-separated list one at a time until the list
            ' is empty.
            While Len(aVec(2, iVec)) > 0
                If aVec(1, iVec) = "SQL" Then
                    sCon = sCon & aVec(2, iVec)
                    aVec(2, iVec) = ""
                ElseIf aVec(1, iVec) = "D" Then
                    sName = Left(aVec(2, iVec), InStr(aVec(2, iVec) & ",,,", ",,,") - 1)
                    ' An upper bound given without a time gets " 23:59:59", so "x" includes the
                    ' whole of day x.
                    If aVec(3, iVec) = "<" Or aVec(3, iVec) = "<=" Then
                        If InStr(sName, ":") = 0 Then sName = sName & " 23:59:59"
                    End If
                    sCon = sCon & aVec(0, iVec) & " " & aVec(3, iVec) & " cast('" & sName & "'" & " as smalldatetime) or "
                ElseIf aVec(1, iVec) = "E" Then
                    sCon = sCon & aVec(0, iVec) & " " & aVec(3, iVec) & " " & Left(aVec(2, iVec), InStr(aVec(2, iVec) & ",,,", ",,,") - 1) & " or "
                ElseIf aVec(1, iVec) = "N" Then
                    sCon = sCon & aVec(0, iVec) & " " & aVec(3, iVec) & " " & Left(aVec(2, iVec), InStr(aVec(2, iVec) & ",,,", ",,,") - 1) & " or "
                ElseIf aVec(3, iVec) = "LIKE" Then
                    ' LIKE becomes a contains match: "bo" gives col LIKE '%bo%'.
                    sCon = sCon & aVec(0, iVec) & " " & aVec(3, iVec) & " " & "'" & "%" & Left(aVec(2, iVec), InStr(aVec(2, iVec) & ",,,", ",,,") - 1) & "%" & "'" & " or "
                ElseIf UCase(aVec(2, iVec)) = "NULL,,," Then
                    sCon = sCon & IIf(aVec(3, iVec) = "<>", "Not ", "") & aVec(0, iVec) & " is null or "
                ElseIf UCase(aVec(2, iVec)) = "ALL,,," Then
                    ' ALL removes the " (" just opened and drops this vector entirely.
                    sCon = Left(sCon, Len(sCon) - 2)
                    Continue For
                Else
                    sName = Left(aVec(2, iVec), InStr(aVec(2, iVec) & ",,,", ",,,") - 1)
                    ' Columns ending in ID, except ForeignId ones, are cast to uniqueidentifier,
                    ' and an empty value matches nothing. SYSTEMPAGE ids are text keys such as
                    ' 'LICENSE', so they stay as plain strings.
                    If ((UCase(Right(aVec(0, iVec), 3)) = "ID]") Or (UCase(Right(aVec(0, iVec), 2)) = "ID")) And InStr(aVec(0, iVec), "ForeignId", CompareMethod.Text) = 0 Then
                        If Len(sName) = 0 Then
                            sCon = sCon & "1=0 or "
                        ElseIf sEnt = "SYSTEMPAGE" Then
                            sCon = sCon & aVec(0, iVec) & " " & aVec(3, iVec) & " " & "'" & sName & "'" & " or "
                        Else
                            sCon = sCon & aVec(0, iVec) & " " & aVec(3, iVec) & " cast('" & sName & "'" & " as uniqueidentifier) or "
                        End If
                    Else
                        sCon = sCon & aVec(0, iVec) & " " & aVec(3, iVec) & " " & "'" & sName & "'" & " or "
                    End If
                End If
                ' Drops the value just used, including its ",,," terminator.
                aVec(2, iVec) = Mid(aVec(2, iVec), InStr(aVec(2, iVec) & ",,,", ",,,") + 3)
            End While
            ' The "abcd" pad keeps Right valid when sCon is shorter than four characters.
            If Right("abcd" & sCon, 4) = " or " Then sCon = Left(sCon, Len(sCon) - 4)
            sCon = sCon & ")" & sCnjr
        Next
        ' Removes the conjunction added after the last group.
        If Right("abcd" & sCon, 5) = sCnjr Then sCon = Left(sCon, Len(sCon) - 5)

        ' Do final special database vector normalization here
        sCon = Replace(sCon, ".External", ".[External]", , , CompareMethod.Text)
        ' Qualifies ClassType, State and Id with the base table so they are not ambiguous once
        ' joins add tables with the same columns.
        sCon = Replace(sCon, "[ClassType]", "[" & sEnt & "].ClassType", , , CompareMethod.Text)
        sCon = Replace(sCon, " ClassType", " [" & sEnt & "].ClassType", , , CompareMethod.Text)
        sCon = Replace(sCon, "[State]", "[" & sEnt & "].State", , , CompareMethod.Text)
        sCon = Replace(sCon, " State", " [" & sEnt & "].State", , , CompareMethod.Text)
        sCon = Replace(sCon, "[Id]", "[" & sEnt & "].Id", , , CompareMethod.Text)
        sCon = Replace(sCon, " Id", " [" & sEnt & "].Id", , , CompareMethod.Text)
        ' Collapses double qualification: "[USER].[Id]" becomes "[USER].[USER].Id" at the step
        ' above, and returns to "[USER].Id" here.
        sCon = Replace(sCon, "[" & sEnt & "].[" & sEnt & "]", "[" & sEnt & "]", , , CompareMethod.Text)
        sCon = Replace(sCon, "Id = ''", "Id = '{00000000-0000-0000-0000-000000000000}'", , , CompareMethod.Text)
        BuildSqlFilter = " where " & sCon
        Exit Function

HandleErr:
        DealError(Err.Description & "  @  BuildSqlFilter")
        Resume Next
    End Function

    ' Name:         BuildSqlFields
    ' Inputs:       Collection of fields to grab
    '               Base entity
    '               Outer joins reference
    ' Returns:      SQL select field list
    ' Does:         Does field alias substitution
    '               Adds the outer joins of sub entities to sOutJoins
    Public Function BuildSqlFields(ByVal xFields As dbPacket, _
        Optional ByVal sBaseEnt As String = "", _
        Optional ByRef sOutJoins As String = "", _
        Optional ByVal bNoJoins As Boolean = False) As String

        On Error GoTo HandleErr
        Dim sNext As String                        ' Placeholder for next interation
        Dim vVal As String                         ' Temporary value
        Dim sRet As String = ""                    ' Intermediate results
        Dim sCol As String                         ' Field list of a sub entity
        Dim oBlock As dbPacket
        Dim fldName As String
        Dim sBaseTable As String = ""
        Dim sFields As String = "*"

        ' Assume no fields returns
        BuildSqlFields = sFields
        ' No packet or no fields leaves the "*" default.
        If (xFields Is Nothing) Then Exit Function
        If (xFields.Count = 0) Then Exit Function

        ' Default list of fields to all base table fields
        sBaseTable = "[" & sBaseEnt & "]"
        For Each oBlock In xFields.SubPackets
            vVal = oBlock.Attribute("Expression", "")
            If UCase(oBlock.Name) = "ALL" Then
                sRet = sRet & IIf(Len(sBaseTable) <> 0, sBaseTable & ".*,", "*,")
            ElseIf oBlock.Count > 0 Then
                ' Sub entity: add its fields, then join it
                sCol = BuildSqlFields(oBlock, oBlock.Name, sOutJoins, bNoJoins)
                Do While Len(sCol) > 0
                    sNext = Left(sCol, InStr(sCol & ",", ",") - 1)
                    ' Columns that are already aliased, or that contain "_", are kept as they are,
                    ' and so is every column when joins are turned off.
                    If (InStr(sNext, "_") > 0) Or _
                        (InStr(1, sNext, " as ", CompareMethod.Text) > 0) Or _
                        (bNoJoins) Then
                        sRet = sRet & sNext & ","
                    ElseIf (InStr(sCol, "*") > 0) Then
                        sRet = sRet & sNext & ","
                    Else
                        sRet = sRet & sNext & " as " & Replace(Replace(Replace(sNext, ".", "_"), "[", ""), "]", "") & ","
                    End If
                    sCol = Mid(sCol, InStr(sCol & ",", ",") + 1)
                Loop
                If bNoJoins Then Continue For
                fldName = UCase(oBlock.Name)
                ' USER and GROUP are reserved words and need brackets.
                If fldName = "USER" Or fldName = "GROUP" Then fldName = "[" & fldName & "]"
                If fldName = "PARENTGROUP" Then fldName = "[GROUP] PARENTGROUP"   ' special case (self join with alias)
                ' A name ending in USER, DEVICE or CONTACT joins that table under the field's name
                ' as an alias, e.g. "[USER] CALLERUSER".
                If Right(fldName, 4) = "USER" And Len(fldName) > 4 Then fldName = "[USER] " & fldName 'UserTrigger patch for User in Call History
                If Right(fldName, 6) = "DEVICE" And Len(fldName) > 6 Then fldName = "DEVICE " & fldName 'DeviceTrigger patch for User in Call History
                If Right(fldName, 7) = "CONTACT" And Len(fldName) > 7 Then fldName = "CONTACT " & fldName  ' ContactTrigger patch for User in Call History

                ' The nested joins added during recursion are already in sOutJoins. Prepending
                ' this level's join puts the child table ahead of the joins that refer to it.
                If InStr("CALLHISTORY-CONNECTIONHISTORY,QUESTIONNAIRE-SURVEY,CALLHISTORY-SURVEYRECORD", sBaseEnt & "-" & fldName) > 0 Then
                    sOutJoins = " LEFT OUTER JOIN " & _
                        fldName & " ON " & _
                        sBaseTable & ".ID = " & _
                        fldName & "." & sBaseEnt & "ID" & _
                        sOutJoins
                ElseIf sBaseEnt = "CONNECTIONHISTORY" And (fldName = "CONTACT CALLERCONTACT" Or fldName = "CONTACT CALLEDCONTACT") Then
                    sOutJoins = " LEFT OUTER JOIN " & _
                        fldName & " ON " & _
                        oBlock.Name & ".ID = CALLHISTORY." & oBlock.Name & "ID" & _
                        sOutJoins
                ElseIf UCase(Left(oBlock.Name, 4)) = "LINK" Then
                    sOutJoins = " LEFT OUTER JOIN " & _
                        fldName & " ON " & _
                        sBaseTable & ".ID = " & _
                        fldName & "." & sBaseEnt & "ID" & _
                        sOutJoins
                ElseIf UCase(Right(sBaseEnt, 6)) = "ENTITY" Then
                    sOutJoins = " LEFT OUTER JOIN " & _
                        fldName & " ON " & _
                        sBaseTable & ".EntityId = [" & oBlock.Name & "].ID" & _
                        sOutJoins
                Else
                    ' By default the base row holds the foreign key: base USER with child Site
                    ' gives "[USER].SiteID = [Site].ID".
                    sOutJoins = " LEFT OUTER JOIN " & _
                        fldName & " ON " & _
                        sBaseTable & "." & oBlock.Name & _
                         "ID = [" & oBlock.Name & "].ID" & _
                         sOutJoins
                End If
            ElseIf (InStr(SpecialFields & SettingsFields, "," & UCase(oBlock.Name) & ",") > 0) And (Not bNoJoins) Then
                ' Flag to fix column later in PopulateData2
                sRet = sRet & "'' as sp_" & sBaseEnt & "_" & oBlock.Name & ","
                If InStr(1, sRet, "xx_" & sBaseEnt & "_Id,", CompareMethod.Text) = 0 Then
                    ' Add primary key to work around DB forms with no ID
                    sRet = sRet & sBaseTable & "." & "Id as xx_" & sBaseEnt & "_Id,"
                End If
            ElseIf Len(vVal) > 0 Then
                ' Do expression substitution
                sRet = sRet & vVal & " as " & oBlock.Name & ","
            Else
                sRet = sRet & IIf(Len(sBaseTable) <> 0, sBaseTable & ".", "") & oBlock.Name & ","
            End If
        Next

        ' No fields implies all fields
        If (Len(sRet) = 0) Then Exit Function

        ' Do final fieldname macro processing
        sRet = Left(sRet, Len(sRet) - 1)
        sRet = Replace(sRet, "[]" & ".", "")
        BuildSqlFields = sRet
        Exit Function

HandleErr:
        DealError(Err.Description & "  @  BuildSqlFields")
        Resume Next

    End Function

    ' Determine sort order and filtering to obtain unique entries
    Public Function BuildSqlCollation(ByVal xFields As dbPacket, ByRef sSorts As String) As String
        On Error GoTo HandleErr
        Dim sCollation As String = xFields.InnerText
        Dim sDesc As String = ""
        If Len(sCollation) > 0 Then
            Select Case UCase(sCollation)
                Case ("DATE")
                    ' Group by day
                    sCollation = "'#' + CONVERT(char(10), Start, 111) + '#'"
                    sDesc = " desc"
                Case ("DURATION")
                    ' The letter prefix makes alphabetical order follow the buckets: 4000 seconds
                    ' gives 'A|...' and 90 seconds gives 'D|...'.
                    sCollation = "CASE " _
                               & "WHEN DurationTotal > 3600 THEN 'A|{{Over one hour}}' " _
                               & "WHEN DurationTotal > 1200 THEN 'B|{{Over thirty minutes}}' " _
                               & "WHEN DurationTotal > 300 THEN 'C|{{Over five minutes}}' " _
                               & "WHEN DurationTotal > 60 THEN 'D|{{Over one minute}}' " _
                               & "ELSE 'E|{{Less than one minute}}' " _
                               & "END"
                Case ("FLAG")
                    sCollation = "CASE " _
                               & "WHEN Flag='A' THEN 'A - {{Green}}' " _
                               & "WHEN Flag='B' THEN 'B - {{Red}}' " _
                               & "WHEN Flag='C' THEN 'C - {{Blue}}' " _
                               & "WHEN Flag='D' THEN 'D - {{Yellow}}' " _
                               & "ELSE 'N|({{No flag}})' " _
                               & "END"
            End Select
            ' Any other InnerText is used verbatim as the expression.
            sCollation = ", " & sCollation & " as Collation"
            If Len(sSorts) > 0 Then
                ' Puts Collation ahead of existing keys: " order by NAME" becomes " order by
                ' Collation, NAME".
                sSorts = Replace(sSorts, "order by ", "order by Collation" & sDesc & ", ", , , CompareMethod.Text)
            Else
                sSorts = " order by Collation" & sDesc
            End If
        End If
        ' An empty InnerText returns "" and leaves sSorts unchanged.
        Return sCollation
        Exit Function
HandleErr:
        DealError(Err.Description & "  @  BuildSqlCollation")
        Resume Next
    End Function
#End Region

#Region "SQL Execution"
    ' Name:         dbQuickSql
    ' Inputs:       sSql (fully constructed SQL statement)
    ' Returns:      First row as a packet (with _MoreRows if more rows follow)
    '               Nothing if there are no rows
    Public Function dbQuickSql(ByVal sSql As String) As dbPacket
        On Error GoTo HandleErr
        Dim iCtr As Integer
        Dim oPack As New dbPacket("Packet")
        Dim oCmd As SqlCommand = New SqlCommand(sSql, dbConn)
        Dim dr As SqlDataReader = oCmd.ExecuteReader()

        ' Validate data reader
        If dr Is Nothing Then Return Nothing
        If Not dr.HasRows Then
            dr.Close()
            oCmd.Dispose()
            Return Nothing
        End If
        If Not dr.Read() Then
            dr.Close()
            oCmd.Dispose()
            Return Nothing
        End If

        ' Run through resultsets and build output packet
        For iCtr = 0 To dr.FieldCount - 1
            oPack.Value(dr.GetName(iCtr), Nothing) = dr.GetValue(iCtr)
        Next

        ' Flag if there were more records to save time with opening a loading slider
        If dr.Read Then
            oPack.Value("_MoreRows", Nothing) = "1"
        End If
        dr.Close()
        oCmd.Dispose()
        Return oPack
        Exit Function

HandleErr:
        DealError(Err.Description & "  @  dbQuickSql")
        Resume Next
    End Function

    ''' <summary>
    ''' Runs any statement on dbConn and returns the first column of the first row. Statements
    ''' without a result set give Nothing, which is how InitDbVars uses it for INSERT and UPDATE.
    ''' </summary>
    Public Function dbQuickScalar(ByVal sSql As String) As Object
        On Error GoTo HandleErr
        Dim oCmd As New SqlCommand(sSql, dbConn)
        Dim oReturn As Object

        ' Overrides the handler above, so failures are silent and the function returns Nothing.
        On Error Resume Next
        oReturn = oCmd.ExecuteScalar()
        oCmd.Dispose()
        Return oReturn
        Exit Function

HandleErr:
        DealError(Err.Description & "  @  dbQuickScalar")
        Resume Next
    End Function

    ''' <summary>
    ''' Doubles single quotes, so O'Neil becomes O''Neil for use inside a '...' literal.
    ''' </summary>
    Public Function dbSafe(ByVal sText As String) As String
        On Error GoTo HandleErr
        dbSafe = Replace(sText, "'", "''")
        Exit Function
HandleErr:
        DealError(Err.Description & "  @  dbSafe")
        Resume Next
    End Function
#End Region

End Module

' Translates English user-interface text into the language chosen at start-up by looking each
' phrase up in a per-language dictionary database, a ".dct" file opened through OLE DB. It also
' walks Windows Forms controls, tool strips and menus to replace their captions and set
' right-to-left layout. Initialize must run first: it picks the language, opens the connection
' that every lookup shares, and can show a debug form and switch on create mode, in which unknown
' phrases and the forms using them are written back into the dictionary. Public text goes through
' the four-argument Translate, which strips punctuation, accelerators and placeholders into a
' lookup key, has TranslateWord query the Words table, then rebuilds those parts around the
' result. FormatNice, TranslateDuration and TranslateDateTime build display strings for dates,
' times and durations on top of Translate.
Imports System.ComponentModel
''' <summary>
''' One instance serves one language and one dictionary connection; the component walkers set
''' m_dbgContext before translating so that create mode can record which form or item used each
''' phrase.
''' </summary>
Public Class Translation

#Region "Class Variables"
    ''' <summary>
    ''' Only copied to the debug form's label; it plays no part in lookups.
    ''' </summary>
    Private m_Application As String
    ''' <summary>
    ''' Language key; it names the dictionary file, and the value TEST makes TranslateWord return
    ''' reversed text instead of querying the database.
    ''' </summary>
    Private m_Language As String
    ''' <summary>
    ''' Shared by every lookup. It is Nothing when no dictionary file was found, in which case
    ''' TranslateWord returns its input unchanged and the public TranslateComponent returns at once.
    ''' </summary>
    Private m_Conn As OleDb.OleDbConnection
    ''' <summary>
    ''' Created only in debug, TEST or create mode; DebugOutput sends every lookup to it.
    ''' </summary>
    Private m_dbgForm As frmTranslation = Nothing
    ''' <summary>
    ''' Name of the form or item being translated, stored in the Usage column in create mode; an
    ''' empty string means no context is known.
    ''' </summary>
    Private m_dbgContext As String = ""
    ''' <summary>
    ''' When True, phrases missing from the dictionary are inserted and the Usage column is extended
    ''' with the current context.
    ''' </summary>
    Private m_dbgCreate As Boolean = False
    ''' <summary>
    ''' TranslateDuration takes its first, second and third characters as the abbreviated hour,
    ''' minute and second suffixes; Initialize replaces it with the translation of "hms".
    ''' </summary>
    Private m_HMS As String = "hms"
    ''' <summary>
    ''' Set only for Arabic and Hebrew; it drives the RightToLeft property and the mirroring done
    ''' while walking containers.
    ''' </summary>
    Private m_RightToLeft As Boolean = False
#End Region

#Region "Initialization"
    ''' <summary>
    ''' Windows API call that returns the user's language identifier; GetDefaultLanguage masks it to
    ''' the primary language.
    ''' </summary>
    Declare Function GetUserDefaultLangID Lib "kernel32" Alias "GetUserDefaultLangID" () As Integer
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal sApplication As String, ByVal sLanguage As String)
        ' Equivalent to creating with the empty constructor and then calling Initialize; the empty
        ' constructor leaves everything unset until Initialize runs.
        Initialize(sApplication, sLanguage)
    End Sub
    ''' <summary>
    ''' Initialize this instance
    ''' </summary>
    ''' <param name="sApplication">Name of the application</param>
    ''' <param name="sLanguage">Name of the language</param>
    ''' <remarks></remarks>
    Public Sub Initialize(ByVal sApplication As String, ByVal sLanguage As String)
        ' Shared error pattern: the jump skips the handler, and any later error is passed to
        ' DealError, after which Resume Next carries on with the statement after the one that
        ' failed, so the method keeps running after a failure.
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.Init")
        Resume Next
L1:

        ' Default dictionary folder is the application directory; the command-line switch and the
        ' setting below can override it.
        Dim sFolder As String = My.Application.Info.DirectoryPath

        m_Application = sApplication
        m_Language = sLanguage

        ' An empty language falls back to the one implied by the user's Windows locale.
        If Len(m_Language) = 0 Or m_Language = "" Then
            m_Language = GetDefaultLanguage()
        End If
        If Len(m_Language) = 0 Then m_Language = "ENGLISHUS"
        ' The comparison is upper-cased, so "arabic" and "Arabic" also turn on right-to-left.
        m_RightToLeft = UCase(m_Language) = "ARABIC" Or UCase(m_Language) = "HEBREW"

        ' The switch is found anywhere in the command line, ignoring case; the setting read next
        ' still takes precedence over this folder.
        If InStr(Command(), "-devicesource", CompareMethod.Text) > 0 Then
            sFolder = "c:\source.net\suite\Language\"
        End If

        ' The folder found so far is passed as the default, so the setting wins only when it is
        ' present.
        sFolder = GetSetting("Language\Directory", sFolder)

        ' Create mode needs either the setting to be true or the -CreateDictionary switch on the
        ' command line.
        If IsTrue(GetSetting("Language\Create", "0")) Or InStr(Command(), "-CreateDictionary", CompareMethod.Text) > 0 Then
            m_dbgCreate = True
        End If
        ' The test language compares the caller's original argument, so a defaulted language never
        ' triggers this; create mode always shows the form so new phrases can be watched.
        If IsTrue(GetSetting("Language\Debug", "0")) Or sLanguage = "TEST" Or m_dbgCreate Or InStr(Command(), "-Translator", CompareMethod.Text) > 0 Then
            m_dbgForm = New frmTranslation
            m_dbgForm.lblApplication.Text = m_Application
            m_dbgForm.lblLanguage.Text = m_Language
            m_dbgForm.oTranslation = Me
            m_dbgForm.Show()
        End If

        ' Prefixing "x" keeps Right meaningful for an empty folder, which then becomes "\".
        If Right("x" & sFolder, 1) <> "\" Then sFolder = sFolder & "\"

        ' The file name is the folder plus the language key plus ".dct", so language DEUTSCH in
        ' folder C:\App\ opens C:\App\DEUTSCH.dct.
        If Exist(sFolder & m_Language & ".dct") Then
            m_Conn = New OleDb.OleDbConnection
            m_Conn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & sFolder & m_Language & ".dct"
            m_Conn.Open()
        ElseIf sLanguage = "TEST" Then
            ' The TEST connection is never opened; it exists only so that TranslateWord and
            ' TranslateComponent do not stop at their Nothing checks, and Ready stays False.
            m_Conn = New OleDb.OleDbConnection
        Else
            m_Conn = Nothing
        End If

        ' Runs last because Translate needs the connection that was just set up.
        m_HMS = Translate("hms")
    End Sub
    ''' <summary>
    ''' Is the dictionary open and ready?
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Ready() As Boolean
        Get
            ' True only with an opened dictionary; both a missing file and the TEST language give
            ' False.
            Return m_Conn Is Nothing = False AndAlso m_Conn.State = System.Data.ConnectionState.Open
        End Get
    End Property
#End Region

#Region "Manager Detail Translation"
    ReadOnly Property RightToLeft() As System.Windows.Forms.RightToLeft
        Get
            ' IIf returns Object, which is converted back to the enum; the value is applied to
            ' forms and to every control passed to TranslateControl.
            Return IIf(m_RightToLeft, Windows.Forms.RightToLeft.Yes, Windows.Forms.RightToLeft.No)
        End Get
    End Property
#End Region

#Region "Text Translation"
    ''' <summary>
    ''' Translate a string
    ''' </summary>
    ''' <param name="sText">String to translate</param>
    ''' <returns>Translated string</returns>
    ''' <remarks></remarks>
    Public Function Translate(ByVal sText As String) As String
        ' Forwards with no accelerator handling and an empty first parameter; only the
        ' four-argument overload does any work.
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.Translate")
        Resume Next
L1:

        ' An empty sP1 means any "<1>" in the translation is replaced with nothing.
        Return Translate(sText, False, "")
    End Function
    ''' <summary>
    ''' Translate a string
    ''' </summary>
    ''' <param name="sText">String to translate</param>
    ''' <param name="bAccelerator">Does the string contain a Windows menu and form accelerator?</param>
    ''' <returns>Translated string</returns>
    ''' <remarks></remarks>
    Public Function Translate(ByVal sText As String, ByVal bAccelerator As Boolean) As String
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.Translate")
        Resume Next
L1:

        ' Same as the one-argument form except that "&" accelerators are kept and restored when
        ' bAccelerator is True.
        Return Translate(sText, bAccelerator, "")
    End Function
    ''' <summary>
    ''' Translate a string
    ''' </summary>
    ''' <param name="sText">String to translate</param>
    ''' <param name="bAccelerator">Does the string contain a Windows menu and form accelerator?</param>
    ''' <param name="sP1">Replaces <1></param>
    ''' <param name="sP2">Replaces <2></param>
    ''' <returns>Translated string</returns>
    ''' <remarks></remarks>
    Public Function Translate(ByVal sText As String, ByVal bAccelerator As Boolean, ByVal sP1 As String, Optional ByVal sP2 As String = "") As String
        ' The dictionary key is the phrase after stripping wrappers, accelerators and
        ' placeholders, so "&Open..." and "Open" share one entry. sP1 is reused below for a value
        ' taken from curly braces in the text.
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & " @ Translation.Translate")
        Resume Next
L1:

        '==== Quick check if there is something to translate
        If Len(sText) = 0 Then Return ""

        Dim iPos As Integer
        Dim iParam As Integer
        Dim sPlural As String
        Dim sTemp As String
        Dim sAccelerator As String = ""
        Dim sEnd As String = ""
        Dim sStart As String = ""

        '==== A place to keep pre/suffix bits
        Dim sPhraseEnd As String = ""

        '==== Take a copy to work on
        Dim sPhrase As String

        '==== Remove trailing characters that do not need to be translated if they're on the end
        If Len(Trim(sText)) = 0 Then Return sText
        ' A phrase of only spaces is returned unchanged before this point, so the stripping below
        ' always works on visible text.
        sPhrase = sText
        ' Prefixing "x" keeps Right well defined for a one-character phrase; "Name:" is looked up
        ' as "Name" and the colon is added back at the end.
        If Right("x" & sPhrase, 1) = ":" Then
            sPhrase = Left(sPhrase, Len(sPhrase) - 1)
            sEnd = ":"
        End If
        ' "Save As..." is looked up as "Save As" and sEnd becomes "...".
        If Right("xxx" & sPhrase, 3) = "..." Then
            sPhrase = Left(sPhrase, Len(sPhrase) - 3)
            sEnd = "..."
        End If
        ' A fully bracketed phrase such as "(None)" is looked up without the brackets, which are
        ' put back around the translation.
        If Left(sPhrase & "x", 1) = "(" And Right("x" & sPhrase, 1) = ")" Then
            sPhrase = Mid(sPhrase, 2, Len(sPhrase) - 2)
            sStart = "("
            sPhraseEnd = ")"
        End If

        '==== Get and remove short-cut keys if we're translating a menu item
        If InStr(sPhrase, "&") > 0 And bAccelerator Then
            ' The letter after the first "&" is remembered upper-cased and every "&" is removed,
            ' so "&File" is looked up as "File" with accelerator F. A trailing "&" yields a space,
            ' which leaves the phrase unchanged.
            sAccelerator = UCase(Mid(sPhrase & " ", InStr(sPhrase, "&") + 1, 1))
            If sAccelerator = " " Then
                sAccelerator = ""
            Else
                sPhrase = Replace(sPhrase, "&", "")
            End If
        End If

        '==== Handle <1> and <2> (support for up to 2) prior to translation

        For iParam = 1 To 2
            ' A placeholder written as "<1 word>" carries the noun that follows the number; it is
            ' rewritten into "<1>" followed by the singular or plural noun before lookup.
            iPos = InStr(sPhrase, "<" & iParam & " ")
            If iPos > 0 Then

                sTemp = Mid(sPhrase, iPos)
                sTemp = Left(sTemp, InStr(sTemp, ">"))
                ' For "<1 call>" sTemp is "<1 call>" (8 characters) and Mid from position 3 for 5
                ' characters gives "call".
                sPlural = Trim(Mid(sTemp, 3, Len(sTemp) - 3))

                '==== If the number is "1" don't mess with it
                If Val(IIf(iParam = 1, sP1, sP2)) = 1 Then
                    sPlural = " " & sPlural
                Else
                    '==== Handle plural
                    If Len(sPlural) > 1 Then
                        ' English plural rules: "match" becomes "matches", "day" and "key" take
                        ' just "s", "entry" becomes "entries", anything else adds "s".
                        ' Single-letter nouns such as "h" are never pluralised.
                        If UCase(Right("xx" & sPlural, 2)) = "CH" Then
                            sPlural = " " & sPlural & "es"
                        ElseIf UCase(Right("xx" & sPlural, 2)) = "AY" Or UCase(Right("xx" & sPlural, 2)) = "EY" Then
                            sPlural = " " & sPlural & "s"
                        ElseIf UCase(Right("xx" & sPlural, 1)) = "Y" Then
                            sPlural = " " & Left(sPlural, Len(sPlural) - 1) & "ies"
                        Else
                            sPlural = " " & sPlural & "s"
                        End If
                    End If
                End If

                ' With sP1 "3", "<1 call> waiting" becomes "<1> calls waiting"; singular and
                ' plural forms are therefore separate dictionary entries.
                sPhrase = Left(sPhrase, iPos - 1) & "<" & iParam & ">" & sPlural & Mid(sPhrase, iPos + Len(sTemp))

            End If
        Next iParam

        ' Text in braces is treated as an untranslated value: "Ring {Reception} now" is looked up
        ' as "Ring <1> now" with sP1 "Reception". Without a closing brace the rest of the phrase
        ' becomes the value.
        If InStr(sPhrase, "{") > 0 Then
            sP1 = Mid(sPhrase, InStr(sPhrase, "{") + 1)
            sPhrase = Left(sPhrase, InStr(sPhrase, "{") - 1) & "<1>" & Mid(sP1, InStr(sP1 & "}", "}") + 1)
            sP1 = Left(sP1, InStr(sP1 & "}", "}") - 1)
            ' A phrase that is only a braced value is returned as the bare value with no lookup.
            If sPhrase = "<1>" Then Return sP1
        End If

        '==== Do it
        sPhrase = TranslateWord(sPhrase)

        '==== Handle <1> and <2> (support for up to 2) after translation
        sPhrase = Replace(sPhrase, "<1>", sP1)
        ' Substitution happens after lookup, so values passed in are never translated themselves.
        sPhrase = Replace(sPhrase, "<2>", sP2)

        '==== Restore accelerator, that's go the best chance of getting one in
        If Len(sAccelerator) > 0 Then
            ' The "&" goes before the first letter in the translation that matches the original
            ' accelerator, ignoring case, so "File" translated to "Fichier" becomes "&Fichier";
            ' when no letter matches, the "&" is put at the start.
            iPos = InStr(1, sPhrase, sAccelerator, CompareMethod.Text)
            If iPos > 0 Then
                sPhrase = Left(sPhrase, iPos - 1) & "&" & Mid(sPhrase, iPos)
            Else
                sPhrase = "&" & sPhrase
            End If
        End If

        '==== Add in any prefix comments
        sPhrase = sStart & sPhrase & sPhraseEnd & sEnd

        ' Wrappers are put back in order: opening bracket, translation, closing bracket, then the
        ' colon or ellipsis.
        Return sPhrase
    End Function
    ''' <summary>
    ''' Translate a string
    ''' </summary>
    ''' <param name="sText">String to translate</param>
    ''' <returns>Translated string</returns>
    ''' <remarks></remarks>
    Private Function TranslateWord(ByVal sText As String) As Object
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.TranslateWord")
        Resume Next
L1:

        ' Without a dictionary the key is returned unchanged, so the rebuilt phrase equals the
        ' input less any stripped accelerator that could not be placed.
        If m_Conn Is Nothing Then Return sText 'Donothing

        Dim xCmd As OleDb.OleDbCommand
        Dim oResponse As Object
        Dim sResponse As String
        Dim sUsage As String

        ' Test mode trims and reverses the key and adds "#", then un-reverses the placeholders so
        ' substitution still works: "<1> calls" becomes "sllac <1>#".
        If m_Language = "TEST" Then
            sResponse = Reverse(sText) & "#"
            sResponse = Replace(sResponse, ">1<", "<1>")
            sResponse = Replace(sResponse, ">2<", "<2>")
        Else
            ' Parameters are bound by position under OLE DB, so the single "@English" value
            ' matches the single marker.
            xCmd = New OleDb.OleDbCommand("select [Translation] from [Words] where [English] = @English", m_Conn)
            xCmd.Parameters.AddWithValue("@English", sText)
            oResponse = xCmd.ExecuteScalar
            xCmd.Dispose()

            sResponse = Nothing
            ' No matching row gives Nothing and leaves sResponse Nothing, which is how a missing
            ' phrase is detected; a row holding a null translation returns the English text.
            If TypeOf (oResponse) Is String Then
                sResponse = oResponse
            ElseIf TypeOf (oResponse) Is DBNull Then
                sResponse = sText
            End If
        End If

        If sResponse Is Nothing Then
            'Create entry if we don't have it
            If m_dbgCreate Then
                ' The new row's Usage starts with the current context and ", ", or is empty when
                ' there is no context.
                sUsage = m_dbgContext & IIf(Len(m_dbgContext) > 0, ", ", "")
                'Only adds new ones, duplicates are filtered out on the insert
                xCmd = New OleDb.OleDbCommand("insert into [Words] ([Translation], [English], [Usage]) values ('', @English, @Usage);", m_Conn)
                xCmd.Parameters.AddWithValue("@English", sText)
                xCmd.Parameters.AddWithValue("@Usage", sUsage)
                xCmd.ExecuteNonQuery()
                xCmd.Dispose()
            End If
        Else
            'Add to usage where applicable
            If m_dbgCreate And Len(m_dbgContext) > 0 Then

                'Get current usage
                xCmd = New OleDb.OleDbCommand("select [Usage] from [Words] where [English] = @English", m_Conn)
                xCmd.Parameters.AddWithValue("@English", sText)
                ' Appending "" turns a null or missing Usage into an empty string.
                sUsage = xCmd.ExecuteScalar & ""
                xCmd.Dispose()

                ' Each context is added once; "..." marks a list that grew past 150 characters and
                ' is never extended again. "frmMain, " plus context frmOptions becomes "frmMain,
                ' frmOptions, ".
                If InStr(sUsage, m_dbgContext & ",", CompareMethod.Text) = 0 And sUsage <> "..." Then
                    'Concatinate the new context to usage
                    sUsage = sUsage & m_dbgContext & ", "

                    'No further detail once 150 characters have been reached
                    If Len(sUsage) > 150 Then sUsage = "..."

                    'Update
                    xCmd = New OleDb.OleDbCommand("update [Words] set [Usage]=@Usage where [English] = @English", m_Conn)
                    xCmd.Parameters.AddWithValue("@Usage", sUsage)
                    xCmd.Parameters.AddWithValue("@English", sText)
                    xCmd.ExecuteNonQuery()
                    xCmd.Dispose()
                End If
            End If
        End If

        ' Found, missing and test results are all passed to the debug form, which ignores the call
        ' when debugging is off.
        DebugOutput(m_dbgContext, sText, sResponse)

        ' An empty translation, such as a row that create mode inserted, falls back to the English
        ' text, as does a missing phrase.
        If Len(sResponse) > 0 Then
            Return sResponse
        Else
            Return sText
        End If
    End Function
    ''' <summary>
    ''' Format an object into a "nice" string
    ''' </summary>
    ''' <param name="oValue">Value to format</param>
    ''' <param name="sFormat">Format to use</param>
    ''' <returns>Formatted string</returns>
    ''' <remarks></remarks>
    Public Function FormatNice(ByVal oValue As Object, ByVal sFormat As String) As String
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.FormatNice")
        Resume Next
L1:

        ' Words wrapped in "{{ }}" only mark labels; the markers are stripped at the end without a
        ' lookup, so the result holds the English word.
        Select Case UCase(sFormat)
            Case "PROPER"
                oValue = Proper(oValue & "", False)
            Case "DOW"
                ' Choose is 1-based, so 1 gives Sunday and 7 gives Saturday.
                oValue = Choose(Val(oValue), "{{Sunday}}", "{{Monday}}", "{{Tuesday}}", "{{Wednesday}}", "{{Thursday}}", "{{Friday}}", "{{Saturday}}")
            Case "TIME"
                ' A leading "#" is dropped, then the time is read from fixed positions of a
                ' "yyyy-mm-dd hh:mm:ss" layout: characters 12-13, 15-16 and 18-19.
                If Left(oValue, 1) = "#" Then
                    oValue = Mid(oValue, 2)
                End If
                oValue = TimeSerial(Val(Mid(oValue, 12, 2)), Val(Mid(oValue, 15, 2)), Val(Mid(oValue, 18, 2)))
            Case "DATE"

                ' Empty input gives an empty string before any parsing.
                If Len(oValue) = 0 Then Return ""

                If Left(oValue, 1) = "#" Then
                    oValue = Mid(oValue, 2)
                End If

                'If this has come out of the database it'll already be a date
                '  we still need to do all steps to format it
                If VarType(oValue) = VariantType.Date Then

                Else
                    ' Text input is read as year, month and day from fixed positions of a
                    ' "yyyy-mm-dd" layout; a value that is already a Date skips parsing.
                    oValue = DateSerial(Val(Mid(oValue, 1, 4)), Val(Mid(oValue, 6, 2)), Val(Mid(oValue, 9, 2)))
                End If
                ' Recent dates become words: today, yesterday, or the weekday name for two to
                ' seven days ago.
                If oValue.Date = System.DateTime.Today Then
                    oValue = "{{Today}}"
                ElseIf oValue.Date = DateAdd(DateInterval.Day, -1, System.DateTime.Today) Then
                    oValue = "{{Yesterday}}"
                ElseIf oValue.Date >= DateAdd(DateInterval.Day, -7, System.DateTime.Today) And oValue.Date <= DateAdd(DateInterval.Day, -2, System.DateTime.Today) Then
                    oValue = Choose(Weekday(oValue, FirstDayOfWeek.Sunday), "{{Sunday}}", "{{Monday}}", "{{Tuesday}}", "{{Wednesday}}", "{{Thursday}}", "{{Friday}}", "{{Saturday}}")
                Else
                    ' Older or future dates are shown as the day number, an abbreviated English
                    ' month name and the four-digit year.
                    oValue = DateAndTime.Day(oValue) & " {{" & Choose(Month(oValue), "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec") & "}} " & Year(oValue)
                End If

            Case "DATE2"
                If Len(oValue) = 0 Then Return ""

                If Left(oValue, 1) = "#" Then
                    oValue = Mid(oValue, 2)
                End If
                ' Like DATE but always parses the text and never substitutes Today, Yesterday or a
                ' weekday.
                oValue = DateSerial(Val(Mid(oValue, 1, 4)), Val(Mid(oValue, 6, 2)), Val(Mid(oValue, 9, 2)))
                oValue = DateAndTime.Day(oValue) & " {{" & Choose(Month(oValue), "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec") & "}} " & Year(oValue)

            Case "DIRECTION"
                ' Single-letter codes I, O and N in either case become In, Out and Internal; other
                ' values pass through unchanged.
                Select Case UCase(oValue)
                    Case "I" : oValue = "{{In}}"
                    Case "O" : oValue = "{{Out}}"
                    Case "N" : oValue = "{{Internal}}"
                End Select
            Case "NONE"
                ' Only an empty value is replaced; any other value is kept as it is.
                If Len(oValue) = 0 Then oValue = "({{None}})"
            Case "UNKNOWN"
                If Len(oValue) = 0 Then oValue = "({{Unknown}})"

            Case "HOUR"
                ' "9" becomes "9:00-9:59".
                oValue = Val(oValue) & ":00" & "-" & oValue & ":59"

            Case "DURATION"
                ' Val reads the leading number, so non-numeric input counts as zero seconds.
                Dim iSeconds As Integer = Val(oValue & "")
                Dim sNice As String = ""
                ' Comparisons are strict: 3725 seconds gives "1 hour, 2 mins, 5 secs", while
                ' exactly 60 seconds stays in the seconds part as "60 secs".
                If iSeconds > 3600 Then
                    sNice = Translate("<1 hour>", False, Int(iSeconds / 3600)) & ", "
                    iSeconds = iSeconds Mod 3600
                End If
                If iSeconds > 60 Then
                    sNice = sNice & Translate("<1 min>", False, Int(iSeconds / 60)) & ", "
                    iSeconds = iSeconds Mod 60
                End If
                ' Seconds are shown when non-zero or when nothing else was written, so zero gives
                ' "0 secs"; the last ", " is then trimmed.
                If iSeconds > 0 Or Len(sNice) = 0 Then sNice = sNice & Translate("<1 sec>", False, iSeconds & "") & ", "
                If Len(sNice) > 0 Then sNice = Left(sNice, Len(sNice) - 2)
                oValue = sNice

            Case "DURATION2"
                Dim iSeconds As Integer = Val(oValue & "")
                Dim sNice As String = ""
                ' Short units are single letters, so Translate never pluralises them: 3725 gives
                ' "1 h, 2 m, 5 s", and zero gives an empty string.
                If iSeconds > 3600 Then
                    sNice = Translate("<1 h>", False, Int(iSeconds / 3600)) & ", "
                    iSeconds = iSeconds Mod 3600
                End If
                If iSeconds > 60 Then
                    sNice = sNice & Translate("<1 m>", False, Int(iSeconds / 60)) & ", "
                    iSeconds = iSeconds Mod 60
                End If
                If iSeconds > 0 Then
                    sNice = sNice & Translate("<1 s>", False, iSeconds & "") & ", "
                End If
                If Len(sNice) > 0 Then sNice = Left(sNice, Len(sNice) - 2)
                oValue = sNice

            Case "DURATIONCLASS"
                ' Duration band codes A to E become descriptions; other codes pass through.
                Select Case UCase(oValue)
                    Case "A" : oValue = "{{Over one hour}}"
                    Case "B" : oValue = "{{Over thirty minutes}}"
                    Case "C" : oValue = "{{Over five minutes}}"
                    Case "D" : oValue = "{{Over one minute}}"
                    Case "E" : oValue = "{{Less than one minute}}"
                    Case Else : oValue = oValue
                End Select

            Case "COSTCLASS"
                Select Case UCase(oValue)
                    ' Thresholds are formatted in the current culture's currency with no decimal
                    ' places.
                    Case "A" : oValue = "{{More than}} " & FormatCurrency(10, 0, TriState.True)
                    Case "B" : oValue = "{{More than}} " & FormatCurrency(5, 0, TriState.True)
                    Case "C" : oValue = "{{More than}} " & FormatCurrency(1, 0, TriState.True)
                    Case "D" : oValue = "{{Less than}} " & FormatCurrency(1, 0, TriState.True)
                    Case "E" : oValue = "({{No cost}})"
                    Case Else : oValue = oValue
                End Select

            Case "FLAG"
                Select Case UCase(oValue)
                    ' Flag codes A to D keep the letter and add a colour; anything else, including
                    ' empty, is shown as no flag.
                    Case "A" : oValue = "A - {{Green}}"
                    Case "B" : oValue = "B - {{Red}}"
                    Case "C" : oValue = "C - {{Blue}}"
                    Case "D" : oValue = "D - {{Yellow}}"
                    Case Else : oValue = "({{No flag}})"
                End Select

        End Select

        ' Values outside every case, and any case not changed above, come back as their string
        ' form.
        Return Replace(Replace(oValue, "{{", ""), "}}", "")
    End Function
    ''' <summary>
    ''' Translates a form (automatically does embedded controls
    ''' </summary>
    ''' <param name="frm">Form to translate</param>
    ''' <remarks>Call this once, passing the form object as a parameter</remarks>
    Private Sub TranslateForm_Deprecated_DeleteMe(ByVal frm As System.Windows.Forms.Form)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.Translatecomponent")
        Resume Next
L1:

        ' Translates the form caption, then walks its controls without right-to-left mirroring.
        frm.Text = Translate(frm.Text)
        TranslateComponent(frm, False, frm.Controls)
    End Sub
    Sub TranslateComponent(ByVal comp As Component)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.TranslateComponent")
        Resume Next
L1:

        '==== Quick check if the dictionary is there, no point in trying to process anything if it isn't
        If m_Conn Is Nothing Then Exit Sub

        ' Forms are recognised by subclass, so a designed form gets its caption and right-to-left
        ' settings here before its controls are walked in the Else branch.
        If comp.GetType.IsSubclassOf(GetType(System.Windows.Forms.Form)) Then
            m_dbgContext = CType(comp, Form).Name
            CType(comp, Form).Text = Translate(CType(comp, Form).Text)
            CType(comp, Form).RightToLeft = RightToLeft
            CType(comp, Form).RightToLeftLayout = m_RightToLeft
        End If

        ' Matching is on the exact type name, so a subclass of a tool strip type falls through to
        ' the Else branch.
        Select Case UCase(comp.GetType.ToString())
            Case "SYSTEM.WINDOWS.FORMS.TOOLSTRIP"
                With CType(comp, System.Windows.Forms.ToolStrip)
                    For Each oItem As System.Windows.Forms.ToolStripItem In .Items
                        ' In create mode each item is recorded under its own name, or under the
                        ' parent's name plus "." when it has none.
                        If m_dbgCreate Then m_dbgContext = IIf(Len(oItem.Name) > 0, oItem.Name, .Name & ".")
                        TranslateComponent(oItem)
                    Next
                End With

            Case "SYSTEM.WINDOWS.FORMS.TOOLSTRIPSPLITBUTTON"
                With CType(comp, System.Windows.Forms.ToolStripSplitButton)
                    .Text = Translate(.Text, True)
                    .ToolTipText = Translate(.ToolTipText, True)

                    For Each oItem As System.Windows.Forms.ToolStripItem In .DropDownItems
                        If m_dbgCreate Then m_dbgContext = IIf(Len(oItem.Name) > 0, oItem.Name, .Name & ".")
                        TranslateComponent(oItem)
                    Next
                End With

            Case "SYSTEM.WINDOWS.FORMS.TOOLSTRIPDROPDOWNBUTTON"
                With CType(comp, System.Windows.Forms.ToolStripDropDownButton)
                    .Text = Translate(.Text, True)

                    For Each oItem As System.Windows.Forms.ToolStripItem In .DropDownItems
                        If m_dbgCreate Then m_dbgContext = IIf(Len(oItem.Name) > 0, oItem.Name, .Name & ".")
                        TranslateComponent(oItem)
                    Next
                End With

            Case "SYSTEM.WINDOWS.FORMS.TOOLSTRIPMENUITEM"
                With CType(comp, System.Windows.Forms.ToolStripMenuItem)
                    .ToolTipText = Translate(.ToolTipText, True)
                    .Text = Translate(.Text, True)

                    For Each oItem As System.Windows.Forms.ToolStripItem In .DropDownItems
                        If m_dbgCreate Then m_dbgContext = IIf(Len(oItem.Name) > 0, oItem.Name, .Name & ".")
                        TranslateComponent(oItem)
                    Next
                End With

            ' Both types are set through late binding on their ToolTipText and Text members.
            Case "SYSTEM.WINDOWS.FORMS.TOOLSTRIPLABEL", "SYSTEM.WINDOWS.FORMS.TOOLSTRIPBUTTON"
                CObj(comp).tooltipText = Translate(CObj(comp).tooltipText, True)
                CObj(comp).Text = Translate(CObj(comp).text, True)

            Case "SYSTEM.WINDOWS.FORMS.CONTEXTMENUSTRIP"
                TranslateControl(comp)

            Case Else
                ' Any other control, including a form, has its children walked; items that are
                ' neither controls nor listed types are left as they are.
                Dim ctl As Control = TryCast(comp, Control)

                If Not ctl Is Nothing Then
                    ' Returns at once, so m_dbgContext keeps the last context set during the walk.
                    TranslateComponent(ctl, False, ctl.Controls)
                    Exit Sub
                End If
        End Select

        ' Reached only for tool strip and menu items, which clear the context before returning to
        ' their parent's loop.
        m_dbgContext = ""
    End Sub
    Private Sub TranslateComponent(ByVal comp As Component, ByVal bFixRtl As Boolean, ByVal controls As Control.ControlCollection)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.TranslateComponent")
        Resume Next
L1:

        ' Walks one level of children and recurses; bFixRtl carries mirroring down to every
        ' descendant once it is turned on.
        If controls Is Nothing Then Exit Sub

        For Each ctl As Control In controls
            Dim bIsContainer As Boolean

            If m_dbgCreate Then
                ' Create mode records the top-level form's name, or the control's own name when it
                ' has no form.
                If Not ctl.TopLevelControl Is Nothing Then
                    m_dbgContext = ctl.TopLevelControl.Name
                Else
                    m_dbgContext = ctl.Name
                End If
            End If

            ' Mirroring reflects the position inside the parent: in a 400-wide parent, a control
            ' at Left 10 and Width 100 moves to Left 290. Left-only anchors become right-only and
            ' the reverse; anchors on both sides or neither stay.
            If bFixRtl Then
                '==== Fix standard layout first
                ctl.Left = ctl.Parent.Width - (ctl.Left + ctl.Width)
                If (ctl.Anchor And (AnchorStyles.Left Or AnchorStyles.Right)) = AnchorStyles.Left Then
                    ctl.Anchor = (ctl.Anchor And Not AnchorStyles.Left) Or AnchorStyles.Right
                ElseIf (ctl.Anchor And (AnchorStyles.Left Or AnchorStyles.Right)) = AnchorStyles.Right Then
                    ctl.Anchor = (ctl.Anchor And Not AnchorStyles.Right) Or AnchorStyles.Left
                End If
            End If

            ' Text and right-to-left are applied to every control before the container checks.
            TranslateControl(ctl)

            '==== Everything inside uccclients handles itself (apart from containers)
            If UCase(Left(ctl.GetType.ToString() & "x", 11)) = "UCCLIENTUI." Then Continue For 'But forms need their RTL set on the last call

            '==== Quite often, we need to specifically RTL components that contain other components
            Select Case UCase(ctl.GetType.Name)
                ' Panels start mirroring their children only under a right-to-left language, since
                ' RightToLeft.Yes converts to True.
                Case "SPLITTERPANEL", "PANEL"
                    bIsContainer = CBool(RightToLeft)
                Case "PICTUREBOX"
                    ' Images are flipped horizontally only inside an area already being mirrored.
                    If bFixRtl AndAlso Not CType(ctl, PictureBox).Image Is Nothing Then
                        CType(ctl, PictureBox).Image.RotateFlip(RotateFlipType.RotateNoneFlipX)
                    End If
                Case Else
                    bIsContainer = False
            End Select

            ' Children of a UCCLIENTUI control are never reached here because the loop continues
            ' before this point; those controls translate themselves.
            If ctl.Controls.Count > 0 Then
                TranslateComponent(ctl, bFixRtl Or bIsContainer, ctl.Controls)
            End If
        Next
    End Sub
    Sub TranslateControl(ByVal c As Control)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.TranslateControl")
        Resume Next
L1:

        ' Every control handled here gets the language's right-to-left value, including those
        ' whose text is left alone.
        c.RightToLeft = RightToLeft

        Dim iColumn As Integer

        Select Case UCase(c.GetType.ToString())
            ' Grid column headers and tooltips are translated without accelerator handling; the
            ' cells are not changed.
            Case "SYSTEM.WINDOWS.FORMS.DATAGRIDVIEW", "UCCONFIG.CTLMONITORGRID"
                With CType(c, DataGridView)
                    For iColumn = 0 To .ColumnCount - 1
                        .Columns(iColumn).HeaderText = Translate(.Columns(iColumn).HeaderText)
                        .Columns(iColumn).ToolTipText = Translate(.Columns(iColumn).ToolTipText)
                    Next
                End With

            Case "SYSTEM.WINDOWS.FORMS.LISTVIEW"
                With CType(c, ListView)
                    For iColumn = 0 To .Columns.Count - 1
                        .Columns(iColumn).Text = Translate(.Columns(iColumn).Text)
                    Next
                End With

            ' Menu items go through the public TranslateComponent, which handles nested drop-down
            ' items recursively.
            Case "SYSTEM.WINDOWS.FORMS.CONTEXTMENUSTRIP", "SYSTEM.WINDOWS.FORMS.MENUSTRIP"
                For Each oItem As ComponentModel.Component In CObj(c).Items
                    If m_dbgCreate Then m_dbgContext = c.Name
                    TranslateComponent(oItem)
                Next

            Case "UCCLIENTUI.CTLCONFIGPANEL"
                ' This container's children are walked here, because the walker skips the children
                ' of UCCLIENTUI types.
                TranslateComponent(c, False, c.Controls)

            ' Text boxes are skipped so user-entered content is never treated as a phrase.
            Case "SYSTEM.WINDOWS.FORMS.TEXTBOX", "SYSTEM.WINDOWS.FORMS.MASKEDTEXTBOX" 'Do nothing
            Case "SYSTEM.WINDOWS.FORMS.TOOLSTRIPTEXTBOX+TOOLSTRIPTEXTBOXCONTROL" 'Do nothing

            Case "UCCLIENTUI.SESSIONSTATUS", "UCCLIENTUI.CALLHISTORY"
                ' These controls are asked, through late binding, to translate themselves via
                ' their own Translate method.
                CObj(c).Translate()

            Case "UCCLIENTUI.PRESENCELIST", "UCCLIENTUI.CALLLIST"
                CObj(c).Translate()

            Case "UCCLIENTUI.CONTACTS", "UCCLIENTUI.CALLPAGE"
                CObj(c).Translate()

            Case "UCCONFIG.CTLTOOLBAR", "UCCLIENTUI.PRESENCEVIEW"
                CObj(c).Translate()

            Case Else
                ' Every other control has its Text translated with accelerator handling.
                c.Text = Translate(c.Text, True)
        End Select
    End Sub
    ''' <summary>
    ''' Translates a time interval - no decimals
    ''' </summary>
    ''' <param name="iDuration">Duration to display in seconds</param>
    ''' <returns>Translated string</returns>
    ''' <remarks>Called multiple times during render event</remarks>
    Function TranslateDuration(ByVal iDuration As Integer, Optional ByVal iPlaces As Integer = 2, Optional ByVal bAbbreviated As Boolean = False) As String
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.TranslateDuration")
        Resume Next
L1:

        Dim iPart As Integer
        Dim sNice As String = ""

        ' iPlaces caps how many units appear, and the last unit shown is rounded instead of
        ' truncated. With 3725 and two places: hours give 1, leaving 125 seconds and one place;
        ' minutes give Math.Round(2.08) = 2; seconds are dropped, so the result is "1 hour, 2
        ' mins".
        If iDuration > 3600 Then
            ' Math.Round rounds halves to even by default, so 150 seconds as the last place shows
            ' 2 minutes.
            iPart = IIf(iPlaces = 1, Math.Round(iDuration / 3600), Int(iDuration / 3600))
            If bAbbreviated Then
                ' Abbreviated form uses the first letter of m_HMS, giving "1h 2m" when it holds
                ' "hms".
                sNice = iPart & Mid(m_HMS, 1, 1) & " "
            Else
                sNice = Translate("<1 hour>", False, iPart) & ", "
            End If
            iDuration = iDuration Mod 3600
            iPlaces = iPlaces - 1
        End If

        ' Minutes need both more than 60 seconds left and a place remaining.
        If iDuration > 60 And iPlaces > 0 Then
            iPart = IIf(iPlaces = 1, Math.Round(iDuration / 60), Int(iDuration / 60))
            If bAbbreviated Then
                sNice = sNice & iPart & Mid(m_HMS, 2, 1) & " "
            Else
                sNice = sNice & Translate("<1 min>", False, iPart) & ", "
            End If
            iDuration = iDuration Mod 60
            iPlaces = iPlaces - 1
        End If

        ' Seconds appear whenever a place remains, even when zero: 3600 with two places gives "60
        ' mins, 0 secs" because the hour test is strict.
        If iPlaces > 0 Then
            If bAbbreviated Then
                sNice = sNice & iDuration & Mid(m_HMS, 3, 1) & " "
            Else
                sNice = sNice & Translate("<1 sec>", False, iDuration) & ", "
            End If
        End If

        '==== Tidy up
        If bAbbreviated Then
            ' Removes the trailing space in abbreviated mode, or the trailing ", " otherwise.
            Return Left(sNice, Len(sNice) - 1)
        Else
            Return Left(sNice, Len(sNice) - 2)
        End If
    End Function
    ''' <summary>
    ''' Returns the date if it is not today, yesterday, tomorrow
    ''' </summary>
    ''' <param name="dDate">Date to test</param>
    ''' <param name="bDateOnly">Only want the date, used in call history where time is displayed separately from the date</param>
    ''' <returns>Formatted and translated date<para /></returns>
    ''' <remarks></remarks>
    Function TranslateDateTime(ByVal dDate As Object, ByVal bDateOnly As Boolean) As String
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.TranslateDateTime")
        Resume Next
L1:

        Dim dDateTime As Date

        ' Dates are used as given; TimeSpans are returned in their own string form without
        ' translation.
        If TypeOf dDate Is Date Then
            dDateTime = CType(dDate, Date)
        ElseIf TypeOf dDate Is System.TimeSpan Then
            Return (CType(dDate, System.TimeSpan)).ToString
        Else
            ' Empty or null values give an empty string; any other value is converted to a Date.
            If Len(dDate & "") = 0 Then Return ""
            dDateTime = CType(dDate, Date)
        End If

        Dim dTime As TimeSpan = dDateTime.TimeOfDay

        ' Today's date shows only the time of day as a TimeSpan string, such as "14:05:09", unless
        ' only the date is wanted.
        If DateTime.Compare(dDateTime.Date, System.DateTime.Today) = 0 Then
            If bDateOnly Then
                Return Translate("Today")
            Else
                Return dTime.ToString
            End If
        ElseIf DateTime.Compare(dDateTime.Date, DateAdd(DateInterval.Day, -1, System.DateTime.Today)) = 0 Then
            Return Translate("Yesterday")
        ElseIf DateTime.Compare(dDateTime.Date, DateAdd(DateInterval.Day, 1, System.DateTime.Today)) = 0 Then
            Return Translate("Tomorrow")
        ElseIf DateTime.Compare(dDateTime, DateAdd(DateInterval.Day, -7, System.DateTime.Today)) >= 0 And DateTime.Compare(dDateTime, DateAdd(DateInterval.Day, -2, System.DateTime.Today)) <= 0 Then
            ' Past values from seven days ago up to the start of two days ago show the translated
            ' weekday name.
            Return Translate(Choose(Weekday(dDateTime, FirstDayOfWeek.Sunday), "Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"))
        ElseIf DateTime.Compare(dDateTime, DateAdd(DateInterval.Day, 2, System.DateTime.Today)) >= 0 And DateTime.Compare(dDateTime, DateAdd(DateInterval.Day, 7, System.DateTime.Today)) <= 0 Then
            ' Future values from the start of two days ahead up to the start of seven days ahead
            ' also show the weekday name.
            Return Translate(Choose(Weekday(dDateTime, FirstDayOfWeek.Sunday), "Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"))
        Else
            ' Everything else uses the current culture's short date pattern.
            Return Format(dDateTime, "d")
        End If

    End Function
    ''' <summary>
    ''' Debug helper for translation
    ''' </summary>
    ''' <param name="sContext"></param>
    ''' <param name="sOld"></param>
    ''' <param name="sNew"></param>
    ''' <remarks></remarks>
    Private Sub DebugOutput(ByVal sContext As String, ByVal sOld As String, ByVal sNew As String)
        ' Does nothing unless Initialize created the debug form.
        If m_dbgForm Is Nothing Then Exit Sub
        m_dbgForm.AddPhrase(sContext, sOld, sNew)
    End Sub
    ''' <summary>
    ''' Toggle the order of a string
    ''' </summary>
    ''' <param name="sText">String to reverse</param>
    ''' <returns>Reversed string</returns>
    ''' <remarks>Used for &gt;&gt;&gt; Translation debug mode &lt;&lt;&lt;<para /></remarks>
    Private Function Reverse(ByVal sText As String)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.Reverse")
        Resume Next
L1:

        Dim sReverse As String = ""
        ' Leading and trailing spaces are dropped before reversing, so " ab " becomes "ba".
        sText = Trim(sText)
        Do While Len(sText) > 0
            sReverse = sReverse & Right(sText, 1)
            sText = Left(sText, Len(sText) - 1)
        Loop
        Return sReverse
    End Function
#End Region

#Region "Language"
    ''' <summary>
    ''' Gets the main language of the current locale
    ''' </summary>
    ''' <returns>Language name</returns>
    ''' <remarks>Used in initialization if a language is not specified</remarks>
    Function GetDefaultLanguage() As String
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.GetDefaultLanguage")
        Resume Next
L1:

        Dim sLanguage As String
        ' The low ten bits of a Windows language identifier hold the primary language, so UK
        ' English &H809 masks to &H9, the same as US English.
        Dim iLocale As Long = GetUserDefaultLangID()

        Select Case iLocale And &H3FF
            Case &H4 ' zh-*  Chinese
                sLanguage = "CHINESE"
            Case &H5 ' cs-CZ  Czech
                sLanguage = "CESKY"
            Case &H6 ' da-DK  Danish
                sLanguage = "DANSK"
            Case &H7 ' de-*  German
                sLanguage = "DEUTSCH"
            Case &H9 ' en-*  English
                sLanguage = "ENGLISHUS"
                ' Only the exact UK English identifier selects ENGLISHUK; other English locales
                ' use ENGLISHUS.
                If iLocale = &H809 Then sLanguage = "ENGLISHUK"
            Case &HA ' es-*  Spanish
                sLanguage = "ESPANOL"
            Case &HD ' he-IL  Hebrew
                sLanguage = "HEBREW"
            Case &HE ' hu-HU  Hungarian
                sLanguage = "MAGYAR"
            Case &HF ' is-IS  Icelandic
                sLanguage = "ICELANDIC"
            Case &HC ' fr-*  French
                sLanguage = "FRANCAIS"
            Case &H10 ' it-*  Italian
                sLanguage = "ITALIANO"
            Case &H11 ' ja-JP  Japanese
                sLanguage = "JAPANESE"
            Case &H12 ' ko-KR  Korean
                sLanguage = "KOREAN"
            Case &H13 ' nl-*  Dutch
                sLanguage = "NEDERLANDS"
            Case &H14 ' no-*  Norwegian
                '(Bokmål)
                sLanguage = "NORSK"
            Case &H15 ' pl-PL  Polish
                sLanguage = "POLSKI"
            Case &H16 ' pt-*  Portuguese
                sLanguage = "PORTUGUES"
            Case &H18 ' ro-RO  Romanian
                sLanguage = "ROMANA"
            Case &H19 ' ru-RU  Russian
                sLanguage = "RUSSIAN"
            Case &H1D ' sv-*  Swedish
                sLanguage = "SVENSK"
            Case &H1F ' tr-TR  Turkish
                sLanguage = "TURKISH"
            Case &H52 ' cy-GB  Welsh (United Kingdom)
                sLanguage = "CYMRAEG"
            Case Else
                ' Unlisted languages fall back to US English, the same default Initialize uses.
                sLanguage = "ENGLISHUS"
        End Select

        Return sLanguage
    End Function
    ''' <summary>
    ''' Gets the text record from the supplied text
    ''' </summary>
    ''' <param name="sText">Text to retrieve</param>
    ''' <returns>Populated text record
    ''' <para /></returns>
    ''' <remarks>Not used anywhere</remarks>
    Friend Function GetData(ByVal sText As String) As dbPacket
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.GetData")
        Resume Next
L1:

        Dim xCmd As OleDb.OleDbCommand
        Dim xRead As OleDb.OleDbDataReader
        Dim xData As New dbPacket("Data")

        ' A missing or closed connection returns the empty packet, so callers always get a packet
        ' back.
        If m_Conn Is Nothing OrElse m_Conn.State = System.Data.ConnectionState.Closed Then Return xData

        xCmd = New OleDb.OleDbCommand("select * from [Words] where [English] = @English", m_Conn)
        xCmd.Parameters.AddWithValue("@English", sText & "")
        xRead = xCmd.ExecuteReader

        ' Only the first matching row is copied; with no match the packet keeps no values.
        If xRead.Read() Then
            xData.Value("English", Nothing) = xRead("English")
            xData.Value("Translation", Nothing) = xRead("Translation")
            xData.Value("Usage", Nothing) = xRead("Usage")
            xData.Value("Notes", Nothing) = xRead("Notes")
        End If

        ' The reader is closed before the command is disposed and the packet returned.
        xRead.Close()
        xCmd.Dispose()
        Return xData
    End Function
    ''' <summary>
    ''' Sets the text record from the supplied text
    ''' </summary>
    ''' <param name="sText">Text to retrieve</param>
    ''' <param name="xData">Data to use</param>
    ''' <remarks>Not used anywhere</remarks>
    Friend Sub SetData(ByVal sText As String, ByVal xData As dbPacket)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Translation.SetData")
        Resume Next
L1:

        Dim xCmd As OleDb.OleDbCommand = Nothing

        ' Only Translation and Notes are written; a text with no row in Words matches nothing and
        ' changes nothing.
        xCmd = New OleDb.OleDbCommand("update [Words] set [Translation]=@Translation, [Notes]=@Notes where [English] = @English", m_Conn)
        xCmd.Parameters.AddWithValue("@Translation", xData.Value("Translation", Nothing))
        xCmd.Parameters.AddWithValue("@Notes", xData.Value("Notes", Nothing))
        xCmd.Parameters.AddWithValue("@English", sText & "")
        xCmd.ExecuteNonQuery()
        xCmd.Dispose()
    End Sub
#End Region

End Class

Imports System.Xml
Imports System.Windows.Forms


Module Common
  Const sEncrypt As String = "ino]}LyzABab<.>/IKV@pMN[{'J89gh£$%cCDEF0!""defGH^&*()rstOPQ7WXY#~\|,?Z12jklm3-_RSTUq456=+uvwx"
  Public gAppDisplayName As String = "Unified Communications"
  Public gAppName As String = ""
  Public gMachineFile, gUserFile As String
  Public xMachineSettings, xUserSettings, xCombinedSettings As New UCClient.dbPacket
  Public gErrors As Integer = 0

  Public Sub DealError(ByVal errl As String)

    On Error Resume Next

    gErrors = gErrors + 1

    If Not System.Diagnostics.EventLog.SourceExists(My.Application.Info.AssemblyName) Then
      System.Diagnostics.EventLog.CreateEventSource(My.Application.Info.AssemblyName, "Telephony Events")
    End If

    If gErrors = 100 Then
      System.Diagnostics.EventLog.WriteEntry(My.Application.Info.AssemblyName, "Max number of warnings: 100", EventLogEntryType.Error)
    ElseIf gErrors > 100 Then
    Else
      System.Diagnostics.EventLog.WriteEntry(My.Application.Info.AssemblyName, errl, EventLogEntryType.Warning)
    End If

    errl = errl

  End Sub
  Public Sub HandleError(ByVal sModule As String, ByVal oErr As ErrObject)

    On Error Resume Next

    gErrors = gErrors + 1
    sModule = oErr.Description & " @ " & oErr.Source & "." & sModule

    If Not System.Diagnostics.EventLog.SourceExists("Telephony") Then
      System.Diagnostics.EventLog.CreateEventSource("Telephony", "Telephony")
    End If

    If gErrors = 100 Then
      System.Diagnostics.EventLog.WriteEntry("Telephony", "Max number of warnings: 100", EventLogEntryType.Error)
    ElseIf gErrors > 100 Then
    Else
      System.Diagnostics.EventLog.WriteEntry("Telephony", sModule, EventLogEntryType.Warning, oErr.Number)
    End If

    oErr = oErr

  End Sub

  Friend Sub DiagnosticsOutput(ByVal sText1 As String, Optional ByVal sText2 As String = "", Optional ByVal sText3 As String = "", Optional ByVal sText4 As String = "")

    On Error Resume Next

    If Len(sText2) > 0 Then sText1 = sText1 & vbTab & sText2
    If Len(sText3) > 0 Then sText1 = sText1 & vbTab & sText3
    If Len(sText4) > 0 Then sText1 = sText1 & vbTab & sText4

    If IO.File.Exists("c:\ucdiag.log") Then
      If FileLen("c:\ucdiag.log") > 20000000 Then Kill("c:\ucdiag.log")
    End If
    Dim oWr As New System.IO.StreamWriter("c:\ucdiag.log", True)
    oWr.WriteLine(Now & "  " & sText1)
    oWr.Close()

  End Sub
  Friend Function GetGuid(Optional ByVal bRaw As Boolean = False) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.GetGuid") : Resume Next
L1:

    Dim Guid As Guid
    Dim sGuid As String

    If bRaw Then
      Guid = System.Guid.NewGuid()
      sGuid = Guid.ToString.ToLower
      sGuid = Replace(sGuid, "-", "")
      Return sGuid
    Else
      Guid = System.Guid.NewGuid()
      sGuid = Guid.ToString.ToLower
      Return sGuid
    End If

  End Function

  Public Function IsTrue(ByVal txt As String) As Boolean

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.IsTrue") : Resume Next
L1:

    Select Case UCase(txt)
      Case "1", "YES", "TRUE", "ON", "Y"
        Return True
      Case Else
        Return False
    End Select

  End Function
  Public Function IsFalse(ByVal txt As String) As Boolean

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.IsFalse") : Resume Next
L1:

    Select Case UCase(txt)
      Case "1", "YES", "TRUE", "ON", "Y"
        Return False
      Case Else
        Return True
    End Select

  End Function
  Public Function EncodeHash(ByVal sText As String) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.EncodeHash") : Resume Next
L1:

    If Len(sText) = 0 Then Return ""
    Dim encoder As System.Text.Encoder = System.Text.Encoding.Unicode.GetEncoder
    Dim bb() As Byte
    Dim i As Integer
    Dim MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
    ReDim bb(sText.Length * 2)
    encoder.GetBytes(sText.ToCharArray, 0, sText.Length, bb, 0, True)
    Dim s As Byte() = MD5.ComputeHash(bb)
    Dim sb As New System.Text.StringBuilder
    For i = 0 To s.Length - 1
      sb.Append(s(i).ToString("X2"))
    Next
    Return sb.ToString

  End Function
  Public Function EncodeHashAscii(ByVal sText As String) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.EncodeHashAscii") : Resume Next
L1:

    If Len(sText) = 0 Then Return ""
    Dim i As Integer
    Dim MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
    Dim s As Byte() = MD5.ComputeHash(System.Text.Encoding.Default.GetBytes(sText))
    Dim sb As New System.Text.StringBuilder
    For i = 0 To s.Length - 1
      sb.Append(s(i).ToString("X2"))
    Next
    Return sb.ToString

  End Function
  Public Function EncodeText(ByVal sText As String) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.EncodeText") : Resume Next
L1:

    Dim iPos As Integer
    Dim sResult As String = ""

    Do While Len(sText) > 0
      iPos = InStr(sEncrypt, Left(sText, 1))
      If iPos > 0 Then sResult = sResult & Mid(sEncrypt & sEncrypt, iPos + 14, 1) Else sResult = sResult & Left(sText, 1)
      sText = Mid(sText, 2)
    Loop

    Return sResult

  End Function
  Public Function DecodeText(ByVal sText As String) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.DecodeText") : Resume Next
L1:

    Dim iPos As Integer
    Dim sResult As String = ""

    Do While Len(sText) > 0
      iPos = InStr(sEncrypt, Left(sText, 1))
      If iPos > 0 Then sResult = sResult & Mid(sEncrypt & sEncrypt, iPos + Len(sEncrypt) - 14, 1) Else sResult = sResult & Left(sText, 1)
      sText = Mid(sText, 2)
    Loop

    Return sResult

  End Function
  Friend Function Proper(ByVal st As String, Optional ByVal SentencesOnly As Boolean = False) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.Proper") : Resume Next
L1:

    If InStr(st, "|") > 0 Then st = Mid(st, InStr(st, "|") + 1)

    Dim i As Integer
    Dim e As String
    Dim n As String = ""

    For i = 1 To Len(st)
      e = Mid(st, i, 1)
      If InStr(IIf(SentencesOnly, "", " -") & ".{", Right("." & n, 1)) Then n = n & UCase(e) Else n = n & LCase(e)
    Next

    Return n

  End Function
  Public Function Occur(ByVal sText As String, ByVal sPattern As String) As Integer

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.Occur") : Resume Next
L1:

    Return System.Text.RegularExpressions.Regex.Matches(sText, sPattern).Count

  End Function
  Public Function FileEnd(ByVal FName As String) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.FileEnd") : Resume Next
L1:

    Dim j As Integer
    Dim e As String
    Dim n As String = ""

    For j = 1 To Len(FName)
      e = Mid(FName, Len(FName) - j + 1, 1)
      If e = "\" Or e = "/" Then Exit For
      n = e & n
    Next

    Return n

  End Function
  Public Function FilePath(ByVal FName As String) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.FilePath") : Resume Next
L1:

    Dim n As String = ""

    If Len(Trim(FName)) = 0 Then Return n

    Dim j As Integer
    For j = Len(FName) To 1 Step -1
      If Mid(FName, j, 1) = "\" Then Exit For
    Next

    n = Left(FName, j - 1)
    Return n

  End Function
  Public Sub LoadSettings(ByVal sAppName As String)

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & " @ modConfiguration.LoadSettings") : Resume Next
L1:

    If Len(sAppName) = 0 Then
      sAppName = My.Application.Info.AssemblyName
    End If

    gAppDisplayName = sAppName
    gAppName = Replace(sAppName, " ", "")

    gMachineFile = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & gAppName & "\Settings.xml"
    If IO.File.Exists(gMachineFile) Then
      Dim sMachineSettings As String
      sMachineSettings = My.Computer.FileSystem.ReadAllText(gMachineFile)
      xMachineSettings = UCClient.UCDatabase.StringToPacket(sMachineSettings)
    Else
      IO.Directory.CreateDirectory(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & gAppName)
    End If

    If xMachineSettings.Count = 0 Then xMachineSettings = New UCClient.dbPacket("Machine")

    gUserFile = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & gAppName & "\Settings.xml"
    If IO.File.Exists(gUserFile) Then
      Dim sUserSettings As String = ""
      sUserSettings = My.Computer.FileSystem.ReadAllText(gUserFile)
      xUserSettings = UCClient.UCDatabase.StringToPacket(sUserSettings)
    Else
      IO.Directory.CreateDirectory(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & gAppName)
    End If

    If xUserSettings.Count = 0 Then xUserSettings = New UCClient.dbPacket("User")

    xCombinedSettings = New UCClient.dbPacket("Settings")
    xCombinedSettings.SubPacket("Machine", True) = xMachineSettings
    xCombinedSettings.SubPacket("User", True) = xUserSettings
    xMachineSettings = xCombinedSettings.SubPacket("Machine", True)
    xUserSettings = xCombinedSettings.SubPacket("User", True)

  End Sub
  Friend Function GetSetting(ByVal sName As String, Optional ByVal oDefault As Object = "") As Object

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.GetSetting") : Resume Next
L1:

    If Left(sName, 1) = "\" Then sName = Mid(sName, 2)

    If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
      sName = Mid(sName, InStr(sName & "\", "\") + 1)
      Return xUserSettings.Value(sName, oDefault)
    ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
      sName = Mid(sName, InStr(sName & "\", "\") + 1)
      Return xMachineSettings.Value(sName, oDefault)
    Else
      Return xUserSettings.Value(sName, oDefault)
    End If

  End Function
  Friend Function GetSettingPacket(ByVal sName As String, Optional ByVal bCanCreate As Boolean = False) As UCClient.dbPacket

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.GetSettingPacket") : Resume Next
L1:

    If Left(sName, 1) = "\" Then sName = Mid(sName, 2)
    If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
      sName = Mid(sName, InStr(sName & "\", "\") + 1)
      Return xUserSettings.SubPacket(sName, bCanCreate)
    ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
      sName = Mid(sName, InStr(sName & "\", "\") + 1)
      Return xMachineSettings.SubPacket(sName, bCanCreate)
    Else
      Return xUserSettings.SubPacket(sName, bCanCreate)
    End If

  End Function
  Public Sub SaveSetting(ByVal sName As String, ByVal oValue As Object)

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.SaveSetting") : Resume Next
L1:

    If Left(sName, 1) = "\" Then sName = Mid(sName, 2)
    If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
      sName = Mid(sName, InStr(sName & "\", "\") + 1)
      xUserSettings.Value(sName, True) = oValue
      If Len(gUserFile) > 0 Then My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXml, False)
    ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
      sName = Mid(sName, InStr(sName & "\", "\") + 1)
      xMachineSettings.Value(sName, True) = oValue

      If Len(gMachineFile) > 0 Then
        My.Computer.FileSystem.WriteAllText(gMachineFile, xMachineSettings.OuterXml, False)

        On Error Resume Next
        Dim fs As System.Security.AccessControl.FileSecurity = IO.File.GetAccessControl(gMachineFile)
        fs.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule("Users", System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow))
        IO.File.SetAccessControl(gMachineFile, fs)
        On Error GoTo L0

      End If
    Else
      xUserSettings.Value(sName, True) = oValue
      If Len(gUserFile) > 0 Then My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXml, False)
    End If

  End Sub
  Public Sub RemoveSetting(ByVal sName As String)

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.RemoveSetting") : Resume Next
L1:

    If Left(sName, 1) = "\" Then sName = Mid(sName, 2)
    If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
      sName = Mid(sName, InStr(sName & "\", "\") + 1)
      xUserSettings.Remove(sName)
      My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXml, False)
    ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
      sName = Mid(sName, InStr(sName & "\", "\") + 1)
      xMachineSettings.Remove(sName)
      My.Computer.FileSystem.WriteAllText(gMachineFile, xMachineSettings.OuterXml, False)
    Else
      xUserSettings.Remove(sName)
      My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXml, False)
    End If

  End Sub
  Public Sub MergeSettings(ByVal sName As String, ByVal Packet As UCClient.dbPacket)

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.MergeSettings") : Resume Next
L1:

    Dim bIsUser As Boolean
    Dim oPacket As UCClient.dbPacket = Nothing

    bIsUser = False
    sName = sName & "\" & Packet.Name
    If Left(sName, 1) = "\" Then sName = Mid(sName, 2)

    If UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "USER" Then
      oPacket = xUserSettings
      bIsUser = True
      sName = Mid(sName, InStr(sName & "\", "\") + 1)
    ElseIf UCase(Left(sName, InStr(sName & "\", "\") - 1)) = "MACHINE" Then
      oPacket = xMachineSettings
      sName = Mid(sName, InStr(sName & "\", "\") + 1)
    Else
      oPacket = xUserSettings
      bIsUser = True
    End If

    If Len(sName) Then oPacket = oPacket.SubPacket(sName, True)

    If Not IsNothing(oPacket) Then oPacket.Merge(Packet, False)

    If bIsUser Then
      My.Computer.FileSystem.WriteAllText(gUserFile, xUserSettings.OuterXml, False)
    Else
      My.Computer.FileSystem.WriteAllText(gMachineFile, xMachineSettings.OuterXml, False)
    End If

  End Sub
  Public Function GetHex(ByVal h As String) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.GetHex") : Resume Next
L1:

    Dim r As String = ""

    Do While Len(h)
      r = r & Right("0" & Hex(Asc(h)), 2) & " "
      h = Mid(h, 2)
    Loop

    Return r

  End Function
  Friend Function GetHex(ByVal Bytes() As Byte, Optional ByVal iStart As Integer = 0, Optional ByVal iLength As Integer = 0) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.GetHex") : Resume Next
L1:

    Dim i As Integer
    Dim h As String = ""

    If iLength = 0 Then iLength = UBound(Bytes) + 1 - iStart

    For i = iStart To iStart + iLength - 1
      h = h & Right("0" & Hex(Bytes(i)), 2) & " "
    Next

    Return h

  End Function
  Friend Function GetHex(ByVal ints() As Integer, Optional ByVal iStart As Integer = 0, Optional ByVal iLength As Integer = 0) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.GetHex") : Resume Next
L1:

    Dim i As Integer
    Dim h As String = ""

    If iLength = 0 Then iLength = UBound(ints) + 1 - iStart

    For i = iStart To iStart + iLength - 1
      h = h & Right("00000000" & Hex(ints(i)), 8) & " "
    Next

    Return h

  End Function
  Public Function SetHex(ByVal h As String) As Byte()

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.SetHex") : Resume Next
L1:

    Dim r() As Byte
    Dim i As Integer
    Dim HexLength As Integer

    HexLength = CInt((Len(h) + 1) / 3 - 1)
    ReDim r(HexLength)

    For i = 0 To r.Length - 1
      r(i) = CByte(Val("&h" & Mid(h, i * 3 + 1, 2)))
    Next

    SetHex = r
    Exit Function

  End Function
  Public Function Exist(ByVal fn As String) As Boolean

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.Exist") : Resume Next
L1:

    Exist = False
    Dim i As Integer

    i = -1
    On Error GoTo L2
    If Len(fn) = 0 Then Exit Function
    If Len(Dir(fn)) = 0 Then Exit Function

    Exist = i <> 0
    Exit Function

L2: i = 0
    Resume Next

  End Function
  Friend Function NiceDateTime(ByVal dDate As Object, Optional ByVal bDateOnly As Boolean = False) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.NiceDateTime") : Resume Next
L1:

    Dim dActual As Date
    If TypeOf dDate Is Date Then
      dActual = dDate
    ElseIf TypeOf dDate Is TimeSpan Then
      Return dDate.ToString
    Else
      If Len(dDate & "") = 0 Then Return ""
      dActual = CDate(dDate)
    End If

    If dActual.Date = Date.Today Then
      If bDateOnly Then
        Return "Today"
      Else
        Return Format(dActual, "t")
      End If
    ElseIf dActual.Date = DateAdd(DateInterval.Day, -1, Date.Today) Then
      Return "Yesterday"
    ElseIf dActual.Date = DateAdd(DateInterval.Day, 1, Date.Today) Then
      Return "Tomorrow"
    ElseIf dActual.Date <= DateAdd(DateInterval.Day, -2, Date.Today) And dActual.Date >= DateAdd(DateInterval.Day, -7, Date.Today) Then
      Return Choose(Weekday(dActual, vbSunday), "Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday")
    ElseIf dActual >= DateAdd(DateInterval.Day, 2, Date.Today) And dActual <= DateAdd(DateInterval.Day, 7, Date.Today) Then
      Return Choose(Weekday(dActual, vbSunday), "Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday")
    Else
      Return Format(dActual, "d")
    End If

  End Function
  Friend Function NiceDuration(ByVal iDuration As Integer, Optional ByVal iPlaces As Integer = 2, Optional ByVal bAbbreviated As Boolean = False) As String


    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.NiceDuration") : Resume Next
L1:

    Dim n As String = ""

    If iDuration > 3600 Then
      Dim a As Integer = IIf(iPlaces = 1, Math.Round(iDuration / 3600), Int(iDuration / 3600))
      If bAbbreviated Then n = a & "h " Else n = CStr(IIf(a = 1, "1 hour, ", a & " hours, "))
      iDuration = iDuration Mod 3600
      iPlaces = iPlaces - 1
    End If

    If iDuration > 60 And iPlaces > 0 Then
      Dim a As Integer = IIf(iPlaces = 1, Math.Round(iDuration / 60), Int(iDuration / 60))
      If bAbbreviated Then n = n & a & "m " Else n = n & CStr(IIf(a = 1, "1 min, ", a & " mins, "))
      iDuration = iDuration Mod 60
      iPlaces = iPlaces - 1
    End If

    If iPlaces > 0 Then
      If bAbbreviated Then
        n = n & iDuration & "s "
      Else
        n = n & CStr(IIf(iDuration = 1, "1 sec, ", iDuration & " secs, "))
      End If
    End If

    If bAbbreviated Then
      Return Left(n, Len(n) - 1)
    Else
      Return Left(n, Len(n) - 2)
    End If

  End Function
  Public Function ZTrim(ByVal sText As String) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.ZTrim") : Resume Next
L1:

    Return Trim(Left(sText, InStr(sText & Chr(0), Chr(0)) - 1))

  End Function
  Public Function CreateNetObject(ByVal sAssembly As String, ByVal sClass As String) As Object

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.CreateNetObject") : Resume Next
L1:

    Dim a As [Reflection].Assembly = [Reflection].Assembly.Load(sAssembly)
    Return a.CreateInstance(sClass, True)

  End Function
  Public Function CreateNetObjectFrom(ByVal sAssembly As String, ByVal sClass As String) As Object

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & "  @  Common.CreateNetObjectFrom") : Resume Next
L1:

    If Not System.IO.File.Exists(sAssembly) Then Return Nothing
    Dim a As [Reflection].Assembly = [Reflection].Assembly.LoadFile(System.IO.Path.GetFullPath(sAssembly))
    On Error Resume Next
    Return a.CreateInstance(sClass, True)

  End Function
  Friend Function DigitsOnly(ByVal txt As String, Optional ByVal AllowSpace As Boolean = False) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & " @ basGlobal.DigitsOnly") : Resume Next
L1:

    Dim n As String = ""
    While Len(txt) > 0
      If Asc(Left(txt, 1)) = 13 Then Exit While

      If InStr("0123456789*#", Left(txt, 1)) Then
        n = n & Left(txt, 1)
      End If
      If (AllowSpace And InStr(".()+-", Left(txt, 1)) And InStr("0123456789", Left(Trim(Mid(txt, 2, 10)) & "x", 1)) > 0) Then n = n & Left(txt, 1)
      If AllowSpace And Left(txt, 1) = " " And Not Right(" " & n, 1) = " " Then n = n & " "
      txt = Mid(txt, 2)
    End While
    Return n

  End Function
  Public Function WordsOnly(ByVal txt As String) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & " @ basGlobal.WordsOnly") : Resume Next
L1:

    Dim bFirst As Boolean
    Dim n As String = ""

    txt = UCase(txt)
    bFirst = True
    While Len(txt) > 0
      If InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890", Left(txt, 1)) Then
        If Not bFirst Then n = n & ","
        n = n & Left(txt, 1)
        bFirst = True
      Else
        bFirst = False
      End If
      txt = Mid(txt, 2)
    End While

    Return n

  End Function
  Public Sub SetComboText(ByVal cmb As ComboBox, ByVal sText As String)

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & " @ basCommon.SetComboText") : Resume Next
L1:

    Dim i As Integer
    For i = 0 To cmb.Items.Count - 1
      If UCase(Left(cmb.Items(i).ToString, Len(sText))) = UCase(sText) Then cmb.SelectedIndex = i : Exit Sub
    Next

    cmb.Text = sText

  End Sub
  Public Sub SetComboId(ByVal cmb As ComboBox, ByVal sId As String)

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & " @ basCommon.SetComboId") : Resume Next
L1:

    Dim i As Integer
    For i = 0 To cmb.Items.Count - 1
      If UCase(cmb.Items(i).Id) = UCase(sId) Then cmb.SelectedIndex = i : Exit Sub
    Next

    If sId = "*" Then cmb.SelectedIndex = 0 Else cmb.SelectedIndex = -1

  End Sub
  Public Function GetComboId(ByVal cmb As ComboBox) As String

    On Error Resume Next

    If cmb.SelectedItem Is Nothing Then Return "" Else GetComboId = cmb.SelectedItem.Id

  End Function
  Public Function UncompressFile(ByVal sFilename As String) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & " @ basCommon.UncompressFile") : Resume Next
L1:

    Dim sBuffer(0) As Byte
    Dim c As Integer
    Dim inZipStream As IO.Compression.GZipStream
    Dim zipStream As IO.FileStream
    Dim s As String
    zipStream = New IO.FileStream(sFilename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
    inZipStream = New IO.Compression.GZipStream(zipStream, IO.Compression.CompressionMode.Decompress, False)

    c = 1
    If IO.File.Exists(sFilename & ".tmp") Then Kill(sFilename & ".tmp")

    Do While c > 0
      ReDim sBuffer(100000)
      c = 0
      c = inZipStream.Read(sBuffer, 0, sBuffer.Length - 100)
      ReDim Preserve sBuffer(c - 1)
      My.Computer.FileSystem.WriteAllBytes(sFilename & ".tmp", sBuffer, True)
    Loop
    inZipStream.Close()
    zipStream.Close()
    s = My.Computer.FileSystem.ReadAllText(sFilename & ".tmp")
    Kill(sFilename & ".tmp")

    Return s

  End Function
  <Obsolete("This can't be used as it relies too heavily on UK")>
  Public Function CleanTelNo_Deprecated(ByVal sTel As String) As String

    On Error GoTo L0 : GoTo L1
L0: DealError(Err.Description & " @ basCommon.CleanTelNo") : Resume Next
L1:

    Dim sOriginal As String = sTel

    sTel = Trim(sTel)
    If Left(sTel, 1) = "+" Then sTel = "00" & Mid(sTel, 2)
    Dim sResult As String = DigitsOnly(sTel)
    If Len(sResult) = 0 Then Return ""
    If Left(sResult, 4) = "0044" Then

      sResult = "0" & Mid(sResult, 5)
      If Left(sResult, 2) = "00" Then sResult = Mid(sResult, 2)
      sTel = sResult

    ElseIf Left(sResult, 2) = "44" And Len(sResult) > 10 Then

      sResult = "0" & Mid(sResult, 3)
      If Left(sResult, 2) = "00" Then sResult = Mid(sResult, 2)
      sTel = sResult

    End If

    Return sTel

  End Function

End Module

' Runs the UC server process and holds its shared state: Main either serves in a console debug
' mode, calling InitVars and InitQueues, opening only the debug listener and blocking on mQuit, or
' hands control to the Windows service host through BaseService. InitVars loads settings, branding
' and translation, InitNetwork opens the TCP listeners at offsets from gBaseTcp plus a UDP
' discovery responder, and Ready starts a one-second and a sixty-second timer. DeviceStateChanged
' queues device ids that the one-second tick turns into device and user states derived from the
' live connection cache, while the sixty-second tick ages and removes stale connections.
' GetEntityDef maps entity names onto the shared gDef definition objects that QuickEntity and the
' timers use, and ServiceCheck reconciles the helper Windows services with equipment and system
' page settings.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.ServiceProcess

Module modUCServer
    ''' <summary>
    ''' In -debug mode Main blocks on this event, so setting it lets Main destroy the queues and end
    ''' the process.
    ''' </summary>
    Public mQuit As New ManualResetEvent(False)
    ''' <summary>
    ''' InitNetwork binds these listeners at offsets from gBaseTcp (master +0, encrypted +2, telnet
    ''' +3, OAI +4, API +5, SMDR +8), while sckDebug is bound at +1 and only in -debug mode.
    ''' </summary>
    Public sckDebug As New Listener
    Public sckTelnet As New Listener
    Public sckOAI As New Listener
    Public sckAPI As New Listener
    Public sckSMDR As New Listener
    Public sckMaster As New Listener
    Public sckEncrypt As New Listener
    ''' <summary>
    ''' Bound to gBaseTcp + 9 by InitNetwork; udpReceive keeps looping only while this is not
    ''' Nothing.
    ''' </summary>
    Public udpBroadcast As System.Net.Sockets.UdpClient
    Public Monitors As New List(Of Monitor)
    ''' <summary>
    ''' Held in module fields so the System.Threading timers stay referenced and keep firing after
    ''' Ready returns.
    ''' </summary>
    Public Timer1 As Timer
    Public Timer60 As Timer
    ''' <summary>
    ''' Stored with a comma on each side so ServerDiagnostics can match whole names: a setting of
    ''' "SQL,BRIEF" becomes ",SQL,BRIEF," and the search for ",SQL," cannot hit a longer name that
    ''' merely contains SQL.
    ''' </summary>
    Public sDiagnostics As String
    ''' <summary>
    ''' These limits are counted in ticks of the sixty-second timer, not seconds: TimerTick60 adds
    ''' one to a connection's _TimeToLive each tick and removes the connection once the counter
    ''' exceeds the limit for its state.
    ''' </summary>
    Public ttlConnected As Integer
    Public ttlRinging As Integer
    Public ttlHeld As Integer
    Public ttlDisconnected As Integer
    Public ttlOther As Integer

    Public LocalEnterpriseId As String = "00000000-0000-0000-0000-000000000000"

    ''' <summary>
    ''' Leading and trailing commas let GetEntityDef match a whole table name, and every name listed
    ''' here is served by gDefExtraData.
    ''' </summary>
    Public ExtraTables As String = ",Rule,Federation,Channel,"

    ' NEW DEFINITIONS
    Public gDefSession As New defSession
    ''' <summary>
    ''' These shared definition objects are what GetEntityDef returns by entity name, so QuickEntity
    ''' lookups, the cache scans in TimerTick60 and ProcessDeviceState, and ServiceCheck all work on
    ''' the same instances.
    ''' </summary>
    Public gDefCall As New defLive
    Public gDefConnection As New defLiveConnection
    Public gDefAcdSession As New defLive
    Public gDefMessage As New defMessage
    Public gDefMonitor As New defLive
    Public gDefLicenseAllocation As New defLive
    Public gDefCertificate As New defLive
    Public gDefCallHistory As New defBase
    Public gDefConnectionHistory As New defBase
    Public gDefSessionHistory As New defBase
    Public gDefContact As New defBase
    Public gDefDevice As New defBase
    Public gDefEquipment As New defBase
    Public gDefAddressBook As New defBase
    Public gDefExtraData As New defExtraData
    Public gDefSystemPage As New defBase
    Public gDefFolder As New defBase
    Public gDefGroup As New defBase
    Public gDefPeer As New defPeer
    Public gDefService As New defBase
    Public gDefCampaign As New defBase
    Public gDefEnterprise As New defBase
    Public gDefMedia As New defBase
    Public gDefPolicy As New defBase
    Public gDefSkill As New defBase
    Public gDefStatistic As New Statistics.defStatistic
    Public gDefUser As New defUser
    Public gDefCompany As New defBase
    Public gDefCompanyWord As New defBase

    Public gDefGeneral As New defBase

    Public gCurrPath As String = ""
    ''' <summary>
    ''' Overwritten from Machine\Port in InitVars; ServiceCheck passes -server to helper services
    ''' only when the port differs from 21050.
    ''' </summary>
    Public gBaseTcp As Integer = 21050
    ''' <summary>
    ''' ProcessCustomLicense replaces this packet wholesale rather than merging into it.
    ''' </summary>
    Public gLicenses As New dbPacket
    ''' <summary>
    ''' NumberRuleCheck walks this packet's SubPackets, so it has to be assigned before any number
    ''' is checked.
    ''' </summary>
    Public gNumberRules As dbPacket = Nothing
    Public bValidLicenses As Boolean = False
    Public bDiagnostics As Boolean = False
    Public gRecDemo As Boolean = False
    Public gDemoLicense As Boolean = True
    Public gLicenseAllocation(0) As LicenseAllocation
    Public gSupportRetell As Boolean = True
    Public gArchive As New dbPacket
    Public MaxExtLength As Integer = 5

    ' LPStr where a caller passes Nothing: Mono's VBByRefStr marshalling (a Declare's ByVal String) fails on Nothing.
    Public Declare Ansi Function OpenSCManager Lib "advapi32.dll" Alias "OpenSCManagerA" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpMachineName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpDatabaseName As String, ByVal dwDesiredAccess As Integer) As Integer
    Public Declare Ansi Function DeleteService Lib "advapi32.dll" (ByVal hService As Integer) As Integer
    Public Declare Ansi Function CreateService Lib "advapi32.dll" Alias "CreateServiceA" ( _
           ByVal hSCManager As Integer, _
           ByVal serviceName As String, _
           ByVal displayName As String, _
           ByVal desiredAccess As Integer, _
           ByVal serviceType As Integer, _
           ByVal startType As Integer, _
           ByVal errorcontrol As Integer, _
           ByVal binaryPathName As String, _
           <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal loadOrderGroup As String, _
           ByVal TagBY As Integer, _
           <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal dependencies As String, _
           <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal serviceStartName As String, _
           <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal password As String) As Integer

    Public Declare Ansi Function CloseServiceHandle Lib "advapi32.dll" (ByVal hSCObject As Integer) As Boolean
    Public Declare Ansi Function ControlService Lib "advapi32.dll" (ByVal hService As Integer, ByVal lControlCode As Integer, ByRef lpServiceStatus As ServiceStatus) As Boolean
    Public Declare Ansi Function StartService Lib "advapi32.dll" Alias "StartServiceA" (ByVal hService As Integer, ByVal dwNumServiceArgs As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpServiceArgVectors As String) As Boolean
    Public Declare Ansi Function OpenService Lib "advapi32.dll" Alias "OpenServiceA" (ByVal hSCManager As Integer, ByVal lpServiceName As String, ByVal dwDesiredAccess As Integer) As Integer
    ''' <summary>
    ''' Win32 service-control values passed to the advapi32 functions declared above, used by
    ''' ServiceCheck.
    ''' </summary>
    Public Const SC_MANAGER_ALL_ACCESS As Integer = 983103
    Public Const SERVICE_ALL_ACCESS As Integer = 983551
    Public Const SERVICE_CONTROL_STOP As Integer = 1
    Public Const SERVICE_WIN32_OWN_PROCESS As Integer = 16
    Public Const SERVICE_AUTO_START As Integer = 2
    Public Const SERVICE_ERROR_NORMAL As Integer = 1
    ''' <summary>
    ''' Used only as the lock in TimerTick1, so overlapping one-second ticks run ProcessDeviceState
    ''' one at a time.
    ''' </summary>
    Private mrTimer As New ManualResetEvent(False)
    Public gBeta As Boolean = False
    Public gMergeCalls As Boolean = True

    Public NoPBXUpdate As Boolean = False
    Public gEdition As String = "UC"
    ''' <summary>
    ''' Stays Nothing until InitVars builds it; while Nothing, QT returns its text untranslated
    ''' apart from the prefix stripping.
    ''' </summary>
    Public gTranslate As Translation = Nothing

    ''' <summary>
    ''' Slot 0 is never used: queued devices occupy indexes 1 to UBound, so a UBound of 0 means the
    ''' queue is empty.
    ''' </summary>
    Public DeviceStateChanges(0) As DeviceStateChange
    ' DeviceStateChanges is locked through this object, as ReDim replaces the array itself.
    Public DeviceStateLock As New Object
    ''' <summary>
    ''' Late-bound object created from a Branding*.dll beside the executable; Nothing means every
    ''' GetBrandingText call returns its default.
    ''' </summary>
    Public Branding As Object = Nothing
    ''' <summary>
    ''' Field order and sizes follow the Win32 SERVICE_STATUS record, since ControlService fills it
    ''' by reference.
    ''' </summary>
    Public Structure ServiceStatus
        Dim dwServiceType As Integer
        Dim dwCurrentState As Integer
        Dim dwControlsAccepted As Integer
        Dim dwWin32ExitCode As Integer
        Dim dwServiceSpecificExitCode As Integer
        Dim dwCheckPoint As Integer
        Dim dwWaitHint As Integer
    End Structure
    ''' <summary>
    ''' One queued device; ProcessDeviceState fills State, Direction and Contact, then blanks each
    ''' field that did not change.
    ''' </summary>
    Public Class DeviceStateChange
        Public DeviceId As String = ""
        Public State As String = ""
        Public Direction As String = ""
        Public Contact As String = ""
        ''' <summary>
        ''' True when either State or Direction is non-empty; a state of "RINGING" with no direction
        ''' still counts as valid.
        ''' </summary>
        Function Valid() As Boolean
            Return Len(State & Direction) > 0
        End Function
    End Class
    Public Class LicenseAllocation
        Public Id As String = ""
        Public Code As String = ""
        Public SessionId As String = ""
        Public Count As Integer = 0
    End Class
    Sub Main()
        ' Any runtime error jumps to derror, is logged through DealError with the routine's name,
        ' and Resume Next carries on at the statement after the failing one; the GoTo skips the
        ' handler on the normal path. The other routines in this module repeat this pattern.
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  UCServer.Main")
        Resume Next
dskip:
        ' With -debug as the first argument the server runs in the console without the service
        ' control manager; InitVars runs first so the debug listener binds at the configured
        ' gBaseTcp + 1, and none of InitNetwork's listeners are opened here.
        If My.Application.CommandLineArgs.Count > 0 AndAlso My.Application.CommandLineArgs.Item(0) = "-debug" Then
            InitVars()
            InitQueues()
            sckDebug.Initialize(gBaseTcp + 1, TcpSession.ClientSessionType.Packet, "")
            mQuit.WaitOne()
            DestroyQueues()
            End
        Else
            ' ServiceBase.Run blocks until the Windows service stops, so Main returns only then.
            ServiceBase.Run(New BaseService())
        End If
    End Sub
    Sub InitVars()
        On Error GoTo derror
        GoTo dSkip
derror:
        DealError(Err.Description & "  @  UCServer.InitVars")
        Resume Next
dSkip:
        ' Settings and branding load before anything reads them; the edition name comes from
        ' branding and is "Go" when no branding module supplies SuiteShortName.
        Common.LoadSettings("UcServer")
        LoadBranding()
        gEdition = GetBrandingText("SuiteShortName", "Go")

        Dim Arg As String
        ' Each argument of the form -Name=Value is stored as a machine setting: for "-Port=21100",
        ' InStr finds "=" at 6, the name "-Port" loses its hyphen to become "Port", and the value
        ' is "21100". An argument with no "=", such as "-debug", is stored under "debug" with an
        ' empty value, because the appended "=" lands past its end.
        For Each Arg In My.Application.CommandLineArgs
            xMachineSettings.Value(Replace(Left(Arg, InStr(Arg & "=", "=") - 1), "-", ""), Nothing) = Mid(Arg, InStr(Arg & "=", "=") + 1)
        Next
        ' The language comes from the registry first; when that is empty and a translator already
        ' exists, branding's DefaultLanguage, then ConfigLanguage, then the translator's own
        ' default are tried in turn.
        Dim sLanguage As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\" & "Language", "UC", "")
        If Len(sLanguage) = 0 And gTranslate IsNot Nothing Then
            sLanguage = GetBrandingText("DefaultLanguage", GetBrandingText("ConfigLanguage", gTranslate.GetDefaultLanguage))
        End If
        ' A -Language= argument overrides both: the text after its 10 characters up to the next
        ' space is used, so "-Language=EN -x" gives "EN".
        If InStr(Command$(), "-Language=", CompareMethod.Text) > 0 Then
            sLanguage = Mid(Command$(), InStr(Command$(), "-Language=", CompareMethod.Text) + 10)
            sLanguage = Left(sLanguage, InStr(sLanguage & " ", " ") - 1)
        End If
        gTranslate = New Translation("UcServer", sLanguage)


        NoPBXUpdate = IsTrue(GetSetting("Machine\NoPBXUpdate", "0"))
        Database.dbName = GetSetting("Machine\DbName", "UCserver")
        gBeta = IsTrue(GetSetting("Machine\Beta", "0"))
        gSupportRetell = IsTrue(GetSetting("Machine\SupportRetell", "1"))
        gMergeCalls = IsTrue(GetSetting("Machine\MergeCalls", "1"))

        ' The separator setting is a character code, so the default 9 gives a tab; only when the
        ' separator is a space is the ApiBlank code read, with a default of 45 ('-').
        TextCommands.gApiSeparator = Chr(GetSetting("Machine\ApiSeparator", "9"))
        TextCommands.gApiCustom = IsTrue(GetSetting("Machine\ApiCustom", "0"))
        If TextCommands.gApiSeparator = " " Then
            TextCommands.gApiBlank = Chr(GetSetting("Machine\ApiBlank", "45"))
        End If

        gDemoLicense = IsTrue(GetSetting("Machine\Demo", ""))
        gRecDemo = IsTrue(GetSetting("Machine\RecordingDemo", ""))

        ' An empty Diagnostics setting yields ",," of length 2, so bDiagnostics is true only when
        ' at least one name is configured.
        sDiagnostics = "," & GetSetting("Machine\Diagnostics", "") & ","
        bDiagnostics = Len(sDiagnostics) > 2
        ' Val turns a non-numeric setting into 0 rather than raising an error.
        MaxExtLength = Val(GetSetting("Machine\MaxExtLength", "5"))
        gBaseTcp = Val(GetSetting("Machine\Port", 21050))

        ' These limits are read without the Machine\ prefix and are counted in TimerTick60 ticks.
        ttlRinging = Val(GetSetting("MaxCallRinging", "3"))
        ttlHeld = Val(GetSetting("MaxCallHeld", "10"))
        ttlConnected = Val(GetSetting("MaxCallConnected", "150"))
        ttlDisconnected = Val(GetSetting("MaxCallDisconnected", "1"))
        ttlOther = Val(GetSetting("MaxCallOther", "5"))

        ' With diagnostics on, the log folder is created if needed and the previous log is
        ' deleted, so each start begins a fresh file.
        If bDiagnostics Then
            Directory.CreateDirectory("c:\temp")
            If Exist("c:\temp\ucdiagnostics.log") Then
                Kill("c:\temp\ucdiagnostics.log")
            End If
        End If
    End Sub
    Sub LoadBranding()
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  libBranding.LoadBranding")
        Resume Next
dskip:
        ' -nobranding anywhere on the command line leaves Branding as Nothing, so all branding
        ' texts fall back to their defaults.
        If InStr(Command$(), "-nobranding", CompareMethod.Text) Then Exit Sub
        ' Dir returns only the first file matching Branding*.dll, so one branding module is loaded
        ' even when several are present.
        Dim sModule As String = Dir(My.Application.Info.DirectoryPath & "\Branding*.dll")
        If Len(sModule) Then
            Branding = CreateNetObjectFrom(My.Application.Info.DirectoryPath & "\" & sModule, "BrandingLib.Branding")
        End If
    End Sub
    Public Function GetBrandingText(ByVal sName As String, ByVal sDefault As String) As String
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  libBranding.GetBrandingText")
        Resume Next
dskip:
        If Branding Is Nothing Then Return sDefault
        ' The call is late-bound on Branding's GetText, which receives the default so the module
        ' can return it for names it does not know.
        GetBrandingText = CStr(Branding.GetText(sName, sDefault))
    End Function

    Public Sub InitNetwork()
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  UCServer.InitNetwork")
        Resume Next
dskip:
        ' With the default base 21050 the listeners take 21050, 21052, 21053, 21054, 21055 and
        ' 21058, and the UDP responder takes 21059.
        sckMaster.Initialize(gBaseTcp, TcpSession.ClientSessionType.Packet, "")
        sckEncrypt.Initialize(gBaseTcp + 2, TcpSession.ClientSessionType.Packet, "")
        sckEncrypt.Encrypted = True
        sckTelnet.Initialize(gBaseTcp + 3, TcpSession.ClientSessionType.Text, "TELNET")
        sckOAI.Initialize(gBaseTcp + 4, TcpSession.ClientSessionType.Binary, "OAI")
        sckAPI.Initialize(gBaseTcp + 5, TcpSession.ClientSessionType.Text, "API")
        sckSMDR.Initialize(gBaseTcp + 8, TcpSession.ClientSessionType.Text, "SMDR")

        udpBroadcast = New System.Net.Sockets.UdpClient(gBaseTcp + 9)
        ' The UDP loop blocks on Receive, so it runs on a thread-pool thread instead of holding up
        ' startup.
        ThreadPool.QueueUserWorkItem(AddressOf udpReceive)
    End Sub
    Public Sub udpReceive(ByVal state As Object)
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  UCServer.udpReceive")
        Resume Next
dskip:
        Dim Bs As Byte()
        Dim IPEP As System.Net.IPEndPoint = Nothing
        ' Receive blocks until a datagram arrives and fills IPEP with the sender; the datagram's
        ' content is ignored and every sender gets the same ServerIsHere packet back, encoded as
        ' UTF-16.
        While Not udpBroadcast Is Nothing
            Bs = udpBroadcast.Receive(IPEP)
            If Bs Is Nothing Then
                DealError("UDP Quit")
                Exit Sub
            End If
            Bs = Text.Encoding.Unicode.GetBytes("<packet><command>ServerIsHere</command></packet>")
            udpBroadcast.Send(Bs, Bs.Length, IPEP)
        End While
    End Sub


    Public Sub Ready()
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  UCServer.Ready")
        Resume Next
dskip:
        ' Timer1 first fires after 3 seconds and then every second; Timer60 first fires after a
        ' minute and then every minute.
        Timer1 = New Timer(AddressOf TimerTick1, Nothing, 3000, 1000)
        Timer60 = New Timer(AddressOf TimerTick60, Nothing, 60000, 60000)
    End Sub
    Public Sub ServerDiagnostics(ByVal sType As String, ByVal sText As String)
        On Error GoTo derror
        GoTo Dskip
derror:
        DealError(Err.Description & "  @  UCServer.ServerDiagnostics")
        Resume Next
Dskip:
        If Not bDiagnostics Then Exit Sub
        ' The type is matched case-insensitively against the comma-wrapped list, so with
        ' ",SQL,BRIEF," a call with "sql" is logged and one with "API" is not.
        If InStr(sDiagnostics, "," & sType & ",", CompareMethod.Text) = 0 Then Exit Sub
        ' The log is opened in append mode and closed on every call, so no file handle is kept
        ' between writes.
        Dim Txr As New StreamWriter("c:\temp\ucdiagnostics.log", True)
        ' With BRIEF listed, text longer than 200 characters is cut to its first 200 plus "...".
        If InStr(sDiagnostics, ",BRIEF,", CompareMethod.Text) <> 0 Then
            If Len(sText) > 200 Then sText = Left(sText, 200) & "..."
        End If
        Txr.WriteLine(Now & "  " & sText)
        Txr.Close()
    End Sub
    Public Function QuickEntity(ByVal sEntity As String, ByVal sId As String) As dbEntity
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  UCServer.GetEntityDef")
        Resume Next
dskip:
        ' Location areas bypass GetEntityDef and the empty-id check: the entry under "Loc" plus
        ' the id in Areas.gLocations is wrapped in a dbEntity named LocationEntity.
        If UCase(sEntity) = "LOCATIONAREA" Then
            Return New dbEntity("LocationEntity", Areas.gLocations("Loc" & sId, False))
        End If
        Dim Def As defBase = GetEntityDef(sEntity)
        If Def Is Nothing Then Return Nothing
        ' An empty id returns Nothing instead of asking the definition for an entity.
        If Len(sId) = 0 Then Return Nothing
        QuickEntity = Def.GetEntity(sId)
    End Function
    Public Function QuickEntity(ByVal sEntity As String, ByVal Filter As dbPacket) As dbEntity
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  UCServer.GetEntityDef2")
        Resume Next
dskip:
        Dim Def As defBase = GetEntityDef(sEntity)
        If Def Is Nothing Then Return Nothing
        QuickEntity = Def.GetEntity(Filter)
    End Function
    ''' <summary>
    ''' Looks up by up to two field and value pairs; the second pair defaults to empty strings when
    ''' not given.
    ''' </summary>
    Public Function QuickEntity(ByVal sEntity As String, ByVal sFilter As String, ByVal sValue As String, Optional ByVal sFilter2 As String = "", Optional ByVal sValue2 As String = "") As dbEntity
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  UCServer.GetEntityDef3")
        Resume Next
dskip:
        Dim Def As defBase = GetEntityDef(sEntity)
        If Def Is Nothing Then Return Nothing
        QuickEntity = Def.GetEntity(sFilter, sValue, sFilter2, sValue2)
    End Function
    Function GetEntityDef(ByVal sEnt As String) As defBase
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  UCServer.GetEntityDef")
        Resume Next
dskip:
        ' Square brackets are stripped and the name upper-cased, so "[Call]", "call" and "CALL"
        ' all resolve to gDefCall.
        sEnt = Replace(Replace(sEnt, "[", ""), "]", "")
        Select Case UCase(sEnt)
            Case "ADDRESSBOOK" : GetEntityDef = gDefAddressBook
            Case "CALL" : GetEntityDef = gDefCall
            Case "CALLHISTORY" : GetEntityDef = gDefCallHistory
            Case "CAMPAIGN" : GetEntityDef = gDefCampaign
            Case "COMPANY" : GetEntityDef = gDefCompany
            Case "COMPANYWORD" : GetEntityDef = gDefCompanyWord
            Case "CONNECTION" : GetEntityDef = gDefConnection
            Case "CONNECTIONHISTORY" : GetEntityDef = gDefConnectionHistory
            Case "DEVICE" : GetEntityDef = gDefDevice
            Case "ENTERPRISE" : GetEntityDef = gDefEnterprise
            Case "EQUIPMENT" : GetEntityDef = gDefEquipment
            Case "FOLDER" : GetEntityDef = gDefFolder
            Case "GROUP" : GetEntityDef = gDefGroup
            Case "LICENSEALLOCATION" : GetEntityDef = gDefLicenseAllocation
            Case "CERTIFICATE" : GetEntityDef = gDefCertificate
            Case "MEDIA" : GetEntityDef = gDefMedia
            Case "MONITOR" : GetEntityDef = gDefMonitor
            Case "MESSAGE" : GetEntityDef = gDefMessage
            Case "PEER" : GetEntityDef = gDefPeer
            Case "POLICY" : GetEntityDef = gDefPolicy
            Case "SERVICE" : GetEntityDef = gDefService
            Case "SESSION" : GetEntityDef = gDefSession
            Case "SESSIONHISTORY" : GetEntityDef = gDefSessionHistory
            Case "SKILL" : GetEntityDef = gDefSkill
            Case "SYSTEMPAGE" : GetEntityDef = gDefSystemPage
            Case "STATISTIC" : GetEntityDef = gDefStatistic
            Case "USER" : GetEntityDef = gDefUser
            ' CREATEUSER shares the user definition with USER.
            Case "CREATEUSER" : GetEntityDef = gDefUser
            Case "EXTRADATA" : GetEntityDef = gDefExtraData
            Case Else
                ' Names listed in ExtraTables match case-insensitively, so "rule" resolves to
                ' gDefExtraData.
                If InStr(ExtraTables, "," & sEnt & ",", CompareMethod.Text) > 0 Then
                    GetEntityDef = gDefExtraData
                    Exit Function
                End If
                ' Any other name gets a fresh defBase on each call, named in upper case and stored
                ' in the database, so nothing set on it is kept between calls.
                Dim xBase As New defBase
                xBase.Name = UCase(sEnt)
                xBase.Storage = "DB"
                GetEntityDef = xBase
        End Select
    End Function
    Sub ProcessCustomLicense(ByVal sCommand As String, ByRef xValues As dbPacket)
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  ProcessCustomLicense")
        Resume Next
dskip:
        Select Case sCommand
            Case "SET", "CREATE"
                ' SET and CREATE replace the licenses with the "Licenses" sub-packet, and
                ' DELETE clears them.
                gLicenses = xValues("Licenses", True)
            ' Any other command leaves gLicenses unchanged.
            Case "DELETE"
                gLicenses = New dbPacket
        End Select
    End Sub

    Sub TimerTick1(ByVal state As Object)
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  TimerTick1")
        Resume Next
dskip:
        ' A System.Threading timer can start a new tick before the previous one finishes, and this
        ' lock makes the next tick wait.
        SyncLock mrTimer
            'Processing Device State
            ProcessDeviceState()
        End SyncLock
    End Sub
    Sub TimerTick60(ByVal state As Object)
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  TimerTick60")
        Resume Next
dskip:
        Dim bRemove As Boolean
        Dim sRemoveIds As String = ""
        Dim iTimeToLive As Integer
        Dim xEnt As dbEntity
        Dim sId As String
        ' Each connection's _TimeToLive counter is compared with the limit for its state. With
        ' ttlRinging at 3, a ringing connection counts 0 to 4 over four ticks and is removed on
        ' the fifth, about five minutes after it was first seen; a connection whose state changes
        ' keeps its counter and is judged against the new limit.
        SyncLock gDefConnection.Cache.m_Dictionary
            For Each xEnt In gDefConnection.Cache.m_Dictionary.Values
                iTimeToLive = xEnt("_TimeToLive", 0)
                Select Case xEnt("State", Nothing)
                    Case "CONNECTED", "CONFERENCED"
                        bRemove = iTimeToLive > ttlConnected
                    Case "RINGING"
                        bRemove = iTimeToLive > ttlRinging
                    Case "HELD", "HELDXFER"
                        bRemove = iTimeToLive > ttlHeld
                    Case "DISCONNECTED", "CLOSING"
                        bRemove = iTimeToLive > ttlDisconnected
                    Case Else
                        ' A connection with no State, or one not listed above, falls under
                        ' ttlOther.
                        bRemove = iTimeToLive > ttlOther
                End Select
                If bRemove Then
                    sRemoveIds &= xEnt.Id & ","
                Else
                    xEnt("_TimeToLive", Nothing) = iTimeToLive + 1
                End If
            Next
        End SyncLock

        ' Ids are collected first and removed only after the loop and the lock, so the dictionary
        ' is not changed while it is being enumerated.
        For Each sId In sRemoveIds.Split(",")
            If Len(sId) > 0 Then
                QuickCommand("Remove", "<Entity>Connection</Entity><Id>" & sId & "</Id>", Nothing)
            End If
        Next
        ' Runs every minute, whether or not any connection was removed.
        QuickCommand("PurgeCalls", "", Nothing)
    End Sub
    Sub NumberRuleCheck(ByRef sTel As String, ByVal bExternal As Boolean, ByVal sType As String)
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  NumberRuleCheck")
        Resume Next
dskip:
        sType = UCase(sType)
        Dim sSearch As String
        Dim sReplace As String
        Dim xRule As dbPacket
        ' Rules apply in order and rewrite sTel in place, so each rule sees the result of the ones
        ' before it. A rule without ContactType matches every type, because its default is the
        ' type itself. A rule with Match "^9" and an empty Replace turns "9123" into "123".
        For Each xRule In gNumberRules.SubPackets
            If sType = xRule.Value("ContactType", sType) Then
                sSearch = xRule.Value("Match", Nothing)
                sReplace = xRule.Value("Replace", Nothing)
                sTel = System.Text.RegularExpressions.Regex.Replace(sTel, sSearch, sReplace)
            End If
        Next
    End Sub
    Public Sub DeviceStateChanged(ByVal DeviceId As String)
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  DeviceStateChanged")
        Resume Next
dskip:
        ' NoDeviceState turns the whole device-state queue off.
        If NoDeviceState Then Exit Sub

        Dim idx As Integer
        SyncLock DeviceStateLock
            ' A device already queued is not added again, and Exit Sub releases the lock.
            ' Otherwise the loop leaves idx at UBound + 1, so ReDim Preserve grows the array by
            ' one and the new entry goes into the last slot: with A and B queued at 1 and 2, C is
            ' stored at 3.
            For idx = 1 To UBound(DeviceStateChanges)
                If DeviceStateChanges(idx).DeviceId = DeviceId Then Exit Sub
            Next
            ReDim Preserve DeviceStateChanges(idx)
            DeviceStateChanges(idx) = New DeviceStateChange
            DeviceStateChanges(idx).DeviceId = DeviceId
        End SyncLock
    End Sub
    Public Sub ProcessDeviceState()
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  ProcessDeviceState")
        Resume Next
dskip:
        Dim Contact As String
        Dim AllDevices(0) As DeviceStateChange
        ' An empty queue returns at once, without taking either lock.
        If UBound(DeviceStateChanges) = 0 Then Exit Sub
        Dim xDir As String
        Dim xDev As String
        Dim xEnt As dbEntity
        Dim xDevice As dbEntity
        Dim xUser As dbEntity
        Dim idx As Integer
        ' The connection cache lock is taken before DeviceStateLock, and both are held until the
        ' report below is done. Monitor here names the project's type, which is why the lock calls
        ' spell out Threading.Monitor.
        SyncLock gDefConnection.Cache.m_Dictionary
            ' The queue stays locked until it is reported and reset, so a device queued meanwhile
            ' waits for the next pass.
            Threading.Monitor.Enter(DeviceStateLock)
            For Each xEnt In gDefConnection.Cache.m_Dictionary.Values
                xDev = xEnt("DeviceId", Nothing)
                ' A connection updates only the queue entry for its own device; every branch below
                ' ends with Exit For.
                For idx = 1 To UBound(DeviceStateChanges)
                    If xDev <> DeviceStateChanges(idx).DeviceId Then Continue For
                    Dim xState As String = xEnt.State

                    xDir = xEnt("Direction", Nothing)

                    ' The contact text is cached on the connection as _Contact, so the call lookup
                    ' happens only while that text is still empty.
                    Contact = xEnt("_Contact", Nothing)
                    If Len(Contact) = 0 Then
                        Dim xCall As dbEntity = QuickEntity("CALL", xEnt("CallId", Nothing).ToString)
                        If xCall IsNot Nothing Then
                            ' Incoming ("I") connections show the caller and all others show the
                            ' called party: the display name, else the name, and a name starting
                            ' with "(" gets the number in front, so "(Reception)" with DisplayTel
                            ' "201" becomes "201  (Reception)".
                            If xDir = "I" Then
                                Contact = xCall("CallerContact\DisplayName", Nothing)
                                If Len(Contact) = 0 Then Contact = xCall("CallerContact\Name", Nothing)
                                If Left(Contact, 1) = "(" Then Contact = xCall("CallerContact\DisplayTel", xCall("CallerContact\Tel", Nothing)) & "  " & Contact
                            Else
                                Contact = xCall("CalledContact\DisplayName", Nothing)
                                If Len(Contact) = 0 Then Contact = xCall("CalledContact\Name", Nothing)
                                If Left(Contact, 1) = "(" Then Contact = xCall("CalledContact\DisplayTel", xCall("CalledContact\Tel", Nothing)) & "  " & Contact
                            End If
                        End If
                    End If
                    xEnt("_Contact", Nothing) = Contact
                    ' Across several connections on one device, HELD, RINGING and the OFFHOOK
                    ' given to any other state overwrite each other, so the last connection seen
                    ' wins, while MISSING and UNKNOWN only fill a state that is still empty. A
                    ' device with a CONNECTED and a MISSING connection ends OFFHOOK in either
                    ' order.
                    Select Case xState
                        Case "HELD", "RINGING"
                            DeviceStateChanges(idx).State = xState
                            DeviceStateChanges(idx).Direction = xDir
                            DeviceStateChanges(idx).Contact = Contact
                            Exit For
                        Case "MISSING", "UNKNOWN"
                            If Len(DeviceStateChanges(idx).State) = 0 Then
                                DeviceStateChanges(idx).State = xState
                                DeviceStateChanges(idx).Direction = ""
                                DeviceStateChanges(idx).Contact = ""
                            End If
                            Exit For
                        Case Else
                            DeviceStateChanges(idx).State = "OFFHOOK"
                            DeviceStateChanges(idx).Direction = xDir
                            DeviceStateChanges(idx).Contact = Contact
                            Exit For
                    End Select
                Next
            Next
        End SyncLock

        ' Second pass: each queued device's new values are compared with the cached device entity.
        Dim AllDev As New DeviceStateChange
        SyncLock DeviceStateLock
            For idx = 1 To UBound(DeviceStateChanges)
                xDir = ""
                ' A queued device with no connection found above goes back ONHOOK.
                If Len(DeviceStateChanges(idx).State) = 0 Then
                    DeviceStateChanges(idx).State = "ONHOOK"
                End If
                xDevice = gDefDevice.Cache.GetItem(DeviceStateChanges(idx).DeviceId)
                ' A queued id missing from the device cache is skipped and dropped when the queue
                ' is reset.
                If xDevice Is Nothing Then Continue For

                xUser = gDefUser.Cache.GetItem(New dbFilter("DeviceId", xDevice.Id))
                ' Unchanged values are blanked in the queue entry, changed ones are written to the
                ' device, and xDir collects the changed field names, such as
                ' "State,ContactState,". A device in OFFLINE or UNKNOWN keeps that state and gets
                ' no "State," entry.
                If xDevice.State = DeviceStateChanges(idx).State Then
                    DeviceStateChanges(idx).State = ""

                    AllDev.State = ""
                    xDir = ""
                ElseIf xDevice.State <> "OFFLINE" AndAlso xDevice.State <> "UNKNOWN" Then
                    xDevice.State = DeviceStateChanges(idx).State

                    AllDev.State = DeviceStateChanges(idx).State
                    xDir = "State,"
                End If
                If xDevice("DirectionState", Nothing) = DeviceStateChanges(idx).Direction Then
                    DeviceStateChanges(idx).Direction = ""
                    AllDev.Direction = ""
                Else
                    xDevice("DirectionState", Nothing) = DeviceStateChanges(idx).Direction
                    AllDev.Direction = DeviceStateChanges(idx).Direction
                    xDir &= "DirectionState,"
                End If
                If xDevice("ContactState", Nothing) = DeviceStateChanges(idx).Contact Then
                    DeviceStateChanges(idx).Contact = ""
                    AllDev.Contact = ""
                Else
                    xDevice("ContactState", Nothing) = DeviceStateChanges(idx).Contact
                    AllDev.Contact = DeviceStateChanges(idx).Contact
                    xDir &= "ContactState,"
                End If
                ' The user whose DeviceId matches copies the device's state, direction and
                ' contact, with its own list of changed fields. CheckMatch is called for the user
                ' and the device even when their lists are empty.
                If Not xUser Is Nothing Then
                    Dim xDir2 As String
                    If xUser.State <> xDevice.State Then
                        xUser.State = xDevice.State
                        xDir2 = "State,"
                    Else
                        xDir2 = ""
                    End If
                    If xUser("DirectionState", Nothing) <> xDevice("DirectionState", Nothing) Then
                        xUser("DirectionState", Nothing) = xDevice("DirectionState", Nothing)
                        xDir2 &= "DirectionState,"
                    End If
                    If xUser("ContactState", Nothing) <> xDevice("ContactState", Nothing) Then
                        xUser("ContactState", Nothing) = xDevice("ContactState", Nothing)
                        xDir2 &= "ContactState,"
                    End If
                    Monitor.CheckMatch("UPDATE", "USER", xUser, xDir2, Nothing)
                End If
                Monitor.CheckMatch("UPDATE", "DEVICE", xDevice, xDir, Nothing)
            Next
            ' The queue is reset to its empty slot 0 before the locks are released, so a device
            ' queued during the pass waits for the next tick.
            ReDim DeviceStateChanges(0)
        End SyncLock
        ' Releases the Threading.Monitor.Enter taken on DeviceStateLock in the first pass.
        Threading.Monitor.Exit(DeviceStateLock)
    End Sub
    Public Sub ServiceCheck(ByVal state As Object)
        On Error GoTo derror
        GoTo dskip
derror:
        DealError(Err.Description & "  @  ServiceCheck")
        Resume Next
dskip:
        ' Reconciles the Windows services whose names begin UCCallMatcher, UCGateway, UCTelephony
        ' or UCRecorder with what the configuration wants; -NoServiceCheck turns this off.
        If InStr(Command$(), "-NoServiceCheck", CompareMethod.Text) > 0 Then Exit Sub

        Dim bDelete As Boolean
        Dim bUpdateGateway As Boolean
        Dim bUpdateMatcher As Boolean
        Dim bUpdateRecorder As Boolean
        Dim iService As Integer
        Dim iManager As Integer
        Dim iRet As Integer

        Dim oStatus As ServiceStatus
        Dim sEquipList As String
        Dim sPath As String
        Dim sParams As String
        Dim sServiceName As String
        Dim sServices As String
        Dim sTitle As String
        Dim xKey As Microsoft.Win32.RegistryKey
        Dim xEq As dbPacket
        Dim xEquip As dbPacket
        Dim sService As String
        Dim ServiceNames() As String

        iManager = OpenSCManager(Nothing, Nothing, SC_MANAGER_ALL_ACCESS)
        ' If the service control manager cannot be opened, the check returns without touching any
        ' service.
        If iManager = 0 Then Return
        sEquipList = ""
        sServices = ""
        sParams = IIf(gBaseTcp = 21050, "", " -server=127.0.0.1:" & gBaseTcp) & IIf(UCase(Database.dbName) = "UCSERVER", "", " -instance=" & Database.dbName)

        ' A recorder is wanted when any equipment of class ER exists; the gateway and the call
        ' matcher are wanted when the OCS and MATCHING system pages are active.
        xEq = gDefEquipment.Cache.GetEntities(New dbFilter("ClassType=ER"), "Id", "Id", 1, 1000)
        bUpdateRecorder = xEq.Count > 0
        bUpdateGateway = IsTrue(gDefSystemPage.GetField("OCS", "Active"))
        bUpdateMatcher = IsTrue(gDefSystemPage.GetField("MATCHING", "Active"))
        ServiceNames = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services").GetSubKeyNames

        For Each sService In ServiceNames
            ' UCase with prefix lengths of 13, 9, 11 and 10 makes each name match
            ' case-insensitively on exactly its prefix.
            If UCase(Left(sService, 13)) = "UCCALLMATCHER" Or _
                UCase(Left(sService, 9)) = "UCGATEWAY" Or _
                 UCase(Left(sService, 11)) = "UCTELEPHONY" Or _
                  UCase(Left(sService, 10)) = "UCRECORDER" Then
                xKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & sService)
                sTitle = xKey.GetValue("DisplayName")
                sServices = sServices & sService & ","
                sPath = xKey.GetValue("ImagePath")
                ' The equipment id is the text after "-id=" up to the next space in ImagePath, so
                ' a path ending "-id=42 -server=..." gives "42". A path without "-id=" finds the
                ' appended marker past its end and yields an empty id.
                sServiceName = Mid(sPath, InStr(sPath & "-id=", "-id=") + 4)
                sServiceName = Left(sServiceName, InStr(sServiceName & " ", " ") - 1)
                ' A service built for another database instance is skipped: it is neither deleted
                ' nor recorded in sEquipList, though its name stays in sServices so no new service
                ' reuses it. The trailing space stops "-instance=Site20" from matching Site2, and
                ' a path with no -instance= counts as this instance's.
                If Len(dbName) > 0 Then
                    If InStr(sPath, "-instance=", CompareMethod.Text) > 0 Then
                        If InStr(sPath & " ", "-instance=" & dbName & " ", CompareMethod.Text) = 0 Then
                            Continue For
                        End If
                    End If
                End If

                ' For the single-instance helpers, the first matching service is kept if that
                ' helper is wanted. Clearing the flag then stops a second one from being created
                ' later. Any further matching service then has bDelete set and is removed.
                If UCase(Left(sService, 13)) = "UCCALLMATCHER" Then
                    bDelete = Not bUpdateMatcher
                    bUpdateMatcher = False
                ElseIf UCase(Left(sService, 9)) = "UCGATEWAY" Then
                    bDelete = Not bUpdateGateway
                    bUpdateGateway = False
                ElseIf UCase(Left(sService, 10)) = "UCRECORDER" Then
                    bDelete = Not bUpdateRecorder
                    bUpdateRecorder = False
                Else
                    ' A telephony service is deleted when its equipment id was already claimed by
                    ' an earlier service, when no equipment has that id, or when the equipment is
                    ' Remote. A kept service whose name differs from the equipment's Service field
                    ' has that field updated.
                    xEq = Nothing
                    If Len(sServiceName) > 0 Then
                        xEq = gDefEquipment.GetEntity(sServiceName)
                    End If
                    bDelete = InStr(sEquipList, sServiceName, CompareMethod.Text) > 0 Or (xEq Is Nothing)
                    If Not xEq Is Nothing Then
                        If IsTrue(xEq.Value("Remote", Nothing)) Then bDelete = True
                        If Not bDelete And xEq.Value("Service", Nothing) <> sService Then gDefEquipment.ProcessSet(New QueueMessage("<Packet><Id>" & xEq.Id & "</Id><Values><Service>" & sService & "</Service></Values></Packet>"))
                    End If
                End If
                ' A set bDelete means the existing service is stopped and deleted here.
                If bDelete Then
                    xKey.Close()
                    xKey = Nothing

                    ' A nonzero handle counts as true; a stop is sent and the service is deleted
                    ' before its handle is closed, and nothing happens when OpenService fails.
                    iService = OpenService(iManager, sService, SERVICE_ALL_ACCESS)
                    If iService Then
                        iRet = ControlService(iService, SERVICE_CONTROL_STOP, oStatus)
                        DeleteService(iService)
                        CloseServiceHandle(iService)
                    End If
                Else
                    ' Recording the id of a kept service stops later services with the same id
                    ' from being kept and stops the loop below from creating another.
                    sEquipList = sEquipList & sServiceName & ","
                    xKey.Close()
                    xKey = Nothing
                End If
            End If
        Next
        sTitle = ""
        ' Every local EP equipment without a kept service gets a new one, named with the first
        ' number from 1 to 300 not in sServices: with "UCTelephony1,UCTelephony2," the new service
        ' is UCTelephony3.
        xEq = gDefEquipment.Cache.GetEntities(New dbFilter("ClassType=EP"), "Id,Name,Service,Remote", "Name", 1, 1000)
        For Each xEquip In xEq.SubPackets
            If InStr(sEquipList, xEquip.Id, CompareMethod.Text) = 0 Then
                If IsTrue(xEquip.Value("Remote", Nothing)) Then Continue For
                For iRet = 1 To 300
                    sTitle = "UCTelephony" & CStr(iRet)
                    If InStr(sServices, sTitle, CompareMethod.Text) = 0 Then Exit For
                Next
                sServices = sServices & sTitle & ","
                ' The executable is taken from the application folder, or from a sibling build
                ' tree when it is not there.
                sPath = My.Application.Info.DirectoryPath & "\UCTelephony.exe"
                If Not Exist(sPath) Then
                    sPath = My.Application.Info.DirectoryPath & "\..\..\UcTelephony\bin\UCTelephony.exe"
                End If
                sPath = """" & sPath & """ -id=" & xEquip.Id & sParams
                ' The display name comes from the branding template TelephonyServiceName, default
                ' "<edition> Telephony - <1>", with <1> replaced by the equipment name.
                sServiceName = gEdition & " Telephony - <1>"
                sServiceName = Replace(GetBrandingText("TelephonyServiceName", sServiceName), "<1>", xEquip.Value("Name", Nothing))

                ' On success the service is started and the equipment's Service field is set to
                ' the new name, so the next check matches it.
                iService = CreateService(iManager, sTitle, sServiceName, SERVICE_ALL_ACCESS, SERVICE_WIN32_OWN_PROCESS, SERVICE_AUTO_START, SERVICE_ERROR_NORMAL, sPath, Nothing, 0, Nothing, Nothing, Nothing)
                If iService = 0 Then
                    DealError("Could not create " & gEdition & " Telephony: " & xEquip.Value("Name", Nothing))
                Else
                    iRet = StartService(iService, 0, Nothing)
                    CloseServiceHandle(iService)
                    gDefEquipment.ProcessSet(New QueueMessage("<Packet><Id>" & xEquip.Id & "</Id><Values><Service>" & sTitle & "</Service></Values></Packet>"))
                End If
            End If
        Next
        ' bUpdateRecorder is still true here only when the scan kept no recorder service; one
        ' recorder serves all ER equipment, and the ClassType filter writes its name into every ER
        ' item.
        If bUpdateRecorder Then
            For iRet = 1 To 100
                sTitle = "UCRecorder" & CStr(iRet)
                If InStr(sServices, sTitle, CompareMethod.Text) = 0 Then Exit For
            Next
            sServices = sServices & sTitle & ","
            sPath = My.Application.Info.DirectoryPath & "\UCRecorder.exe"
            ' Trim drops the trailing space that the quoted path leaves when sParams is empty.
            sPath = Trim("""" & sPath & """ " & sParams)
            iService = CreateService(iManager, sTitle, gEdition & " Call Recorder", SERVICE_ALL_ACCESS, SERVICE_WIN32_OWN_PROCESS _
                               , SERVICE_AUTO_START, SERVICE_ERROR_NORMAL, sPath, Nothing, 0, Nothing, Nothing, Nothing)
            If iService = 0 Then
                DealError("Could not create service: " & gEdition & " UC Call Recorder")
            Else
                iRet = StartService(iService, 0, Nothing)
                CloseServiceHandle(iService)
                gDefEquipment.ProcessSet(New QueueMessage("<Packet><Filter><ClassType>ER</ClassType></Filter><Values><Service>" & sTitle & "</Service></Values></Packet>"))
            End If
        End If
        ' Like the recorder, a gateway is created only when the scan kept none, and its name is
        ' stored on the OCS system page.
        If bUpdateGateway Then
            For iRet = 1 To 100
                sTitle = "UCGateway" & CStr(iRet)
                If InStr(sServices, sTitle, CompareMethod.Text) = 0 Then Exit For
            Next
            sPath = My.Application.Info.DirectoryPath & "\UCGateway.exe"
            If Not Exist(sPath) Then
                sPath = My.Application.Info.DirectoryPath & "\..\..\UCGateway\bin\UCGateway.exe"
            End If
            sPath = Trim("""" & sPath & """ " & sParams)
            iService = CreateService(iManager, sTitle, gEdition & " Gateway", SERVICE_ALL_ACCESS, SERVICE_WIN32_OWN_PROCESS _
                               , SERVICE_AUTO_START, SERVICE_ERROR_NORMAL, sPath, Nothing, 0, Nothing, Nothing, Nothing)
            If iService = 0 Then
                DealError("Could not create service: " & gEdition & " Gateway")
            Else
                iRet = StartService(iService, 0, Nothing)
                CloseServiceHandle(iService)
                gDefSystemPage.ProcessSet(New QueueMessage("<Packet><Id>OCS</Id><Values><Service>" & sTitle & "</Service></Values></Packet>"))
            End If
        End If
        ' The call matcher follows the same pattern, with its service name stored on the MATCHING
        ' system page.
        If bUpdateMatcher Then
            For iRet = 1 To 100
                sTitle = "UCCallMatcher" & CStr(iRet)
                If InStr(sServices, sTitle, CompareMethod.Text) = 0 Then Exit For
            Next
            sServices = sServices & sTitle & ","
            sPath = My.Application.Info.DirectoryPath & "\UCCallMatcher.exe"
            If Not Exist(sPath) Then
                sPath = My.Application.Info.DirectoryPath & "\..\..\UCCallMatcher\bin\UCCallMatcher.exe"
            End If
            sPath = Trim("""" & sPath & """ " & sParams)

            iService = CreateService(iManager, sTitle, gEdition & " Call Matcher", SERVICE_ALL_ACCESS, SERVICE_WIN32_OWN_PROCESS _
                               , SERVICE_AUTO_START, SERVICE_ERROR_NORMAL, sPath, Nothing, 0, Nothing, Nothing, Nothing)
            If iService = 0 Then
                DealError("Could not create service: " & gEdition & " UC Call Matcher")
            Else
                iRet = StartService(iService, 0, Nothing)
                CloseServiceHandle(iService)
                gDefSystemPage.ProcessSet(New QueueMessage("<Packet><Id>MATCHING</Id><Values><Service>" & sTitle & "</Service></Values></Packet>"))
            End If
        End If

        ' Each service handle is closed right after use, and the manager handle only here, after
        ' all changes.
        CloseServiceHandle(iManager)
    End Sub
    Friend Function QT(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
        On Error GoTo derror
        GoTo Dskip
derror:
        DealError(Err.Description & "  @  basUCServer.QT")
        Resume Next
Dskip:
        ' The text is translated first and then loses a leading "Location:" or "TimeZone:". The
        ' checks run in sequence, so "TimeZone:GMT" becomes "GMT" and "Location:TimeZone:X"
        ' becomes "X".
        If gTranslate IsNot Nothing Then sText = gTranslate.Translate(sText, bAccelerator, sP1, sP2)
        If Left(sText, 9) = "Location:" Then sText = Mid(sText, 10)
        If Left(sText, 9) = "TimeZone:" Then sText = Mid(sText, 10)
        Return sText
    End Function
End Module

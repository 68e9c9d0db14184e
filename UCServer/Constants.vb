''' <summary>
''' Shared codes used in commands, events and stored data. Several classes reuse the same text, such
''' as "UNKNOWN", "BUSY", "HELD" and "CONNECTED". A bare value only has meaning together with the
''' field or class it came from.
''' </summary>
Public Module Constants

    ''' <summary>
    ''' This and RandomId are both "*", so code that meets a "*" cannot tell the two uses apart by
    ''' value. Changing one constant does not change the other.
    ''' </summary>
    Public Const dbMergeChar As String = "*"
    Public Const RandomId As String = "*"

    ''' <summary>
    ''' Outcome of a command. Pending means a later command carries the final Success or Failure.
    ''' </summary>
    Public Class ResponseResult

        '/// Command has completed successfully.
        Public Const Success As String = "SUCCESS"

        '/// Command has failed.
        Public Const Failure As String = "FAILURE"

        '/// Command has accepted, and the result will be sent in a subsequent command.
        Public Const Pending As String = "PENDING"

    End Class

    ''' <summary>
    ''' Every code here has a message in UCDatabase.GetText under "ERRORTEXT". GetText upper-cases
    ''' the value before comparing, so a new code must be all upper case and needs its own Case
    ''' there. Otherwise it comes back as sType, a hyphen and the code, e.g. "ErrorText-NEWCODE".
    ''' </summary>
    Public Class ErrorCode

        '/// No error.
        Public Const NoError As String = "NOERROR"

        '/// Command was aborted by the user.
        Public Const Aborted As String = "ABORTED"

        '/// The command was not recognised.
        Public Const CommandNotSupported As String = "COMMANDNOTSUPPORTED"

        '/// Unable to process the data supplied.
        Public Const DataError As String = "DATAERROR"

        '/// The supplied value is already present.
        Public Const Duplicate As String = "DUPLICATE"

        '/// The user id and/or password are not recognised.
        Public Const InvalidUser As String = "INVALIDUSER"

        '/// One or more required parameter missing.
        Public Const MissingParameter As String = "MISSINGPARAMETER"

        '/// No data was provided.
        Public Const NoData As String = "NODATA"

        '/// The requested entity was not found.
        Public Const NoEntity As String = "NOENTITY"

        '/// The user has insufficient permissions to service this request.
        Public Const NoPermission As String = "NOPERMISSION"

        '/// There is no valid session.
        Public Const NoSession As String = "NOSESSION"

        '/// Command failed because a needed resource was not available.
        Public Const NotAvailable As String = "NOTAVAILABLE"

        '/// Command failed because no service was able to handle it.
        Public Const NotHosted As String = "NOTHOSTED"

        '/// The database is not yet ready.
        Public Const NotReady As String = "NOTREADY"

        '/// Command failed because the status of the connection did not permit it.
        Public Const WrongState As String = "WRONGSTATE"

        '/// Command failed because the connection was of the wrong type.
        Public Const WrongType As String = "WRONGTYPE"

        '/// The requested facility was not recognised.
        Public Const NoDestination As String = "NODESTINATION"

        '/// No matching data was found.
        Public Const NoRows As String = "NOROWS"

        '/// The operation was abandoned because it was taking too long.
        Public Const Timeout As String = "TIMEOUT"

        '/// The command was not recognised.
        Public Const UnknownCommand As String = "UNKNOWNCOMMAND"

        '/// Some system error was returned by the database.
        Public Const Underlying As String = "UNDERLYING"

        '/// An unknown error has occurred.
        Public Const Unknown As String = "UNKNOWN"

    End Class

    ''' <summary>
    ''' These values are mixed case, unlike most codes in this module. Upper-casing a received
    ''' category will not give back one of them.
    ''' </summary>
    Public Class EventCategory

        '/// Indicates this event relates to the server or services offered by the server.
        Public Const System As String = "System"

        '/// Indicates this event relates to entities stored by the server.
        Public Const General As String = "General"

        '/// Indicates this event relates to entities with a specific custom table associated with them.
        Public Const Custom As String = "Custom"

        '/// Indicates this event is binary data.
        Public Const BinaryData As String = "BinaryData"

    End Class

    ''' <summary>
    ''' Connected and Disconnected have the same text as ConnectionState.Connected and
    ''' ConnectionState.Disconnected, so an event name and a connection state cannot be told apart
    ''' by value alone.
    ''' </summary>
    Public Class EventName

        '/// Indicates failure to connect to UC Server.
        Public Const ConnectionFailed As String = "CONNECTIONFAILED"

        '/// Indicates successful connection to UC Server.
        Public Const Connected As String = "CONNECTED"

        '/// Indicates an unexpected disconnection.
        Public Const Disconnected As String = "DISCONNECTED"

        '/// Indicates the server has restarted.
        Public Const Reinit As String = "REINIT"

        '/// Indicates communication with underlying resource has become normal.
        Public Const Ready As String = "READY"

        '/// A regular event to ensure no gaps in connection air pockets.
        Public Const Ping As String = "PING"

        '/// Indicates the current policy definitions have changed.
        Public Const PolicyChange As String = "POLICYCHANGE"

        '/// Indicates the current service settings have changed.
        Public Const SettingsChange As String = "SETTINGSCHANGE"

        '/// Indicates that the Package Services should now start fetching Packages.
        Public Const PackageRequest As String = "PACKAGEREQUEST"

        '/// A monitor has been registered.
        Public Const Initial As String = "INITIAL"

        '/// An entity has been added.
        Public Const Add As String = "ADD"

        '/// An entity has been updated.
        Public Const Update As String = "UPDATE"

        '/// An entity has been deleted.
        Public Const Remove As String = "REMOVE"

        '/// A request has been completed.
        Public Const Complete As String = "COMPLETE"


    End Class

    ''' <summary>
    ''' MaxRows is the row limit 1000, while Options.MaxRows is the option name "MaxRows", a
    ''' separate constant with the same member name. FindServer is the IPv4 limited broadcast
    ''' address, which reaches every host on the local segment and is not forwarded by routers.
    ''' </summary>
    Public Class Defaults

        '/// Max number of "Get All" or "Find" requests.
        Public Const MaxRows As Integer = 1000

        '/// IP address used to search for a server.
        Public Const FindServer As String = "255.255.255.255"

    End Class

    ''' <summary>
    ''' Despite the word guid in the comments, these values are plain upper-case names, not Guid
    ''' strings.
    ''' </summary>
    Public Class Resources

        '/// The guid for Client components.
        Public Const Client As String = "CLIENT"

        '/// The guid for CRM components.
        Public Const CRM As String = "CRM"

        '/// The guid for Outlook components.
        Public Const Outlook As String = "OUTLOOK"

        '/// The guid for Microsoft OCS components.
        Public Const OCS As String = "OCS"

        '/// The guid for SDK components.
        Public Const SDK As String = "SDK"

        '/// The guid for Matching/AwareIP components.
        Public Const Matching As String = "MATCHING"

        '/// The guid for Presence components.
        Public Const Presence As String = "PRESENCE"

        '/// The guid for HtmlAccess components.
        Public Const HtmlAccess As String = "HTMLACCESS"

        '/// The guid for Tapi components.
        Public Const Tapi As String = "TAPI"

    End Class

    ''' <summary>
    ''' Same text as Unknown in DeviceState, MeetingState, ConnectionState, AgentState and
    ''' UserState, and as ErrorCode.Unknown.
    ''' </summary>
    Public Class States

        '/// The state of the server when undetermined.
        Public Const Unknown As String = "UNKNOWN"

    End Class

    ''' <summary>
    ''' Fixed, well-formed ids. The first five differ only in the last three characters, c01 to c05.
    ''' BadId is all "f" but still parses as a Guid, so it gets past format checks. Any stored data
    ''' holding one of these only matches while the text stays the same.
    ''' </summary>
    Public Class Guids

        '/// The Guid ID for the Default Policy
        Public Const DefaultPolicyId As String = "10000000-1000-1000-1000-100000000c01"

        '/// The Guid ID for the Department group
        Public Const DeptGroupId As String = "10000000-1000-1000-1000-100000000c02"

        '/// The Guid ID for the special directory record.
        Public Const UnknownDirId As String = "10000000-1000-1000-1000-100000000c03"

        '/// The Guid ID for the Admin Policy
        Public Const AdminPolicyId As String = "10000000-1000-1000-1000-100000000c04"

        '/// The Guid ID for the Default Skill
        Public Const DefaultSkillId As String = "10000000-1000-1000-1000-100000000c05"

        '/// The Guid ID for the Default Federation
        Public Const HqFederationId As String = "10000000-1000-1000-1000-200000000001"

        '/// The bad (but correctly formatted) Guid.
        Public Const BadId As String = "ffffffff-ffff-ffff-ffff-ffffffffffff"

    End Class

    ''' <summary>
    ''' Two-letter operator codes, plus LIKE. Like is a VB keyword, so the member name needs
    ''' brackets.
    ''' </summary>
    Public Class Comparisons

        '/// The value needs to be equal to the reference.
        Public Const EqualTo As String = "EQ"

        '/// The value needs to be not equal to the reference.
        Public Const NotEqual As String = "NE"

        '/// The value needs to be greater than the reference.
        Public Const GreaterThan As String = "GT"

        '/// The value needs to be at least equal to the reference.
        Public Const GreaterOrEqual As String = "GE"

        '/// The value needs to be less than the reference.
        Public Const LessThan As String = "LT"

        '/// The value needs to be at most equal to the reference.
        Public Const LessOrEqual As String = "LE"

        '/// The value needs to be like the reference.
        Public Const [Like] As String = "LIKE"

    End Class

    ''' <summary>
    ''' Each value except AutoDetect and Test has a display name in UCDatabase.GetText under
    ''' "LANGUAGE", keyed by this exact text, e.g. "SUOMI" gives "Suomi". Test has no entry, so
    ''' GetText returns "TEST" itself.
    ''' </summary>
    Public Class Languages

        ''' <summary>
        ''' Empty string. GetText returns "" for it before any table lookup, so it never shows a
        ''' language name.
        ''' </summary>
        Public Const AutoDetect As String = ""

        '/// English (UK).
        Public Const EnglishUK As String = "ENGLISHUK"

        '/// English (International) (AKA: US).
        Public Const EnglishUS As String = "ENGLISHUS"

        '/// Arabic.
        Public Const Arabic As String = "ARABIC"

        '/// Chinese (Simplified).
        Public Const Chinese As String = "CHINESE"

        '/// Czech.
        Public Const Czech As String = "CESKY"

        '/// Danish.
        Public Const Danish As String = "DANSK"

        '/// Dutch.
        Public Const Dutch As String = "NEDERLANDS"

        '/// Finnish.
        Public Const Finnish As String = "SUOMI"

        '/// French (France).
        Public Const French As String = "FRANCAIS"

        '/// German.
        Public Const German As String = "DEUTSCH"

        '/// Greek.
        Public Const Greek As String = "GREEK"

        '/// Hebrew.
        Public Const Hebrew As String = "HEBREW"

        '/// Hungarian.
        Public Const Hungarian As String = "MAGYAR"

        '/// Icelandic.
        Public Const Icelandic As String = "ICELANDIC"

        '/// Italian.
        Public Const Italian As String = "ITALIANO"

        '/// Japanese.
        Public Const Japanese As String = "JAPANESE"

        '/// Korean.
        Public Const Korean As String = "KOREAN"

        '/// Norwegian.
        Public Const Norwegian As String = "NORSK"

        '/// Polish.
        Public Const Polish As String = "POLSKI"

        '/// Portuguese.
        Public Const Portuguese As String = "PORTUGUES"

        '/// Romanian.
        Public Const Romanian As String = "ROMANA"

        '/// Russian.
        Public Const Russian As String = "RUSSIAN"

        '/// Spanish (Spain).
        Public Const Spanish As String = "ESPANOL"

        '/// Swedish.
        Public Const Swedish As String = "SVENSK"

        '/// Turkish.
        Public Const Turkish As String = "TURKISH"

        '/// Welsh.
        Public Const Welsh As String = "CYMRAEG"

        '/// Languages for Testing Only (as they are likely unsupported in any modern operating system).
        Public Const Test As String = "TEST"

    End Class

    ''' <summary>
    ''' Entity kind names. Call is a VB keyword and needs brackets. The link entries start in lower
    ''' case as member names, but their values are upper case like every other entry.
    ''' </summary>
    Public Class EntityType

        '/// ACD session items.
        Public Const AcdSession As String = "ACDSESSION"

        '/// Historical ACD session items.
        Public Const AcdSessionHistory As String = "ACDSESSIONHISTORY"

        '/// AddressBook items.
        Public Const AddressBook As String = "ADDRESSBOOK"

        '/// Call items.
        Public Const [Call] As String = "CALL"

        '/// Historical Call items.
        Public Const CallHistory As String = "CALLHISTORY"

        '/// Campaign items.
        Public Const Campaign As String = "CAMPAIGN"

        '/// Campaign Queue items.
        Public Const CampaignQueue As String = "CAMPAIGNQUEUE"

        '/// Change items for SDK.
        Public Const Changes As String = "CHANGES"

        '/// Company items.
        Public Const Company As String = "COMPANY"

        '/// CompanyWord items.
        Public Const CompanyWord As String = "COMPANYWORD"

        '/// Computer items.
        Public Const Computer As String = "COMPUTER"

        '/// Connection items.
        Public Const Connection As String = "CONNECTION"

        '/// Historical Connection items.
        Public Const ConnectionHistory As String = "CONNECTIONHISTORY"

        '/// Contact items.
        Public Const Contact As String = "CONTACT"

        '/// Device items.
        Public Const Device As String = "DEVICE"

        '/// Directory items.
        Public Const Directory As String = "DIRECTORY"

        '/// Enterprise items.
        Public Const Enterprise As String = "ENTERPRISE"

        '/// Equipment items.
        Public Const Equipment As String = "EQUIPMENT"

        '/// ExtraData for Question items (cache only).
        Public Const ExtraData As String = "EXTRADATA"

        '/// Group items.
        Public Const Group As String = "GROUP"

        '/// Link between Group and UserEntity items (cache only).
        Public Const linkGroupEntity As String = "LINKGROUPENTITY"

        '/// Link Policy and UserEntity items (cache only).
        Public Const linkPolicyEntity As String = "LINKPOLICYENTITY"

        '/// Link between Skill and UserEntity items (cache only).
        Public Const linkSkillEntity As String = "LINKSKILLENTITY"

        '/// Link between Computer and Package items (cache only).
        Public Const linkComputerPackage As String = "LINKCOMPUTERPACKAGE"

        '/// Media items.
        Public Const Media As String = "MEDIA"

        '/// Message items.
        Public Const Message As String = "MESSAGE"

        '/// Monitor items.
        Public Const Monitor As String = "MONITOR"

        '/// Package items for Package server (cache only).
        Public Const Package As String = "PACKAGE"

        '/// Peer items.
        Public Const Peer As String = "PEER"

        '/// Policy items.
        Public Const Policy As String = "POLICY"

        '/// Rule items.
        Public Const Rule As String = "RULE"

        '/// Question items.
        Public Const Question As String = "QUESTION"

        '/// Questionnaire items.
        Public Const Questionnaire As String = "QUESTIONNAIRE"

        '/// Service items.
        Public Const Service As String = "SERVICE"

        '/// Session items.
        Public Const Session As String = "SESSION"

        '/// Historical Session items.
        Public Const SessionHistory As String = "SESSIONHISTORY"

        '/// Site items.
        Public Const Site As String = "SITE"

        '/// Skill items.
        Public Const Skill As String = "SKILL"

        '/// Statistic items.
        Public Const Statistic As String = "STATISTIC"

        '/// Survey items.
        Public Const Survey As String = "SURVEY"

        '/// SurveyAnswer items.
        Public Const SurveyAnswer As String = "SURVEYANSWER"

        '/// SurveyRecord items.
        Public Const SurveyRecord As String = "SURVEYRECORD"

        '/// SystemPage items.
        Public Const SystemPage As String = "SYSTEMPAGE"

        '/// Task items.
        Public Const Task As String = "TASK"

        '/// Thread items.
        Public Const Thread As String = "THREAD"

        '/// User items.
        Public Const User As String = "USER"

        '/// User profile items (used for grouping default web pages).
        Public Const UserProfile As String = "USERPROFILE"

    End Class

    ''' <summary>
    ''' Option names are mixed case and are not the member names in every case. ForceDb sends
    ''' "Complex", and deleteNoChildren sends "NoChildren". MaxRows here is an option name; the row
    ''' limit itself is Defaults.MaxRows (1000).
    ''' </summary>
    Public Class Options

        '/// Option to scan all database records if no Where is supplied.
        Public Const MaxRows As String = "MaxRows"

        '/// Option to allow cascade delete of # parent entity.
        Public Const deleteNoChildren As String = "NoChildren"

        '/// Option to monitor initial values of # "complex" child entity.
        Public Const monitorInitialValues As String = "InitialValues"

        '/// Option to monitor only the changes # "complex" child entity.
        Public Const monitorChangesOnly As String = "ChangesOnly"

        '/// Option to monitor details Send # "complex" child entity.
        Public Const monitorSendValues As String = "SendValues"

        '/// Option to determine if create allowed for # any entity.
        Public Const setCanCreate As String = "CanCreate"

        '/// Option to force Option.DoNotCache to "Db" (mainly Outlook).
        Public Const ForceDb As String = "Complex"

        '/// Option to force Option.DoNotCache to "Cache" (mainly CRM).
        Public Const ForceCache As String = "ForceCache"

    End Class

    ''' <summary>
    ''' Member names Onhook and OffHook differ in case, but both values are upper case.
    ''' Online/Offline and Onhook/OffHook are separate pairs in one set.
    ''' </summary>
    Public Class DeviceState

        '/// The device is idle (on-hook).
        Public Const Onhook As String = "ONHOOK"

        '/// The device is active (off-hook).
        Public Const OffHook As String = "OFFHOOK"

        '/// The device has just received a call (ringing).
        Public Const Ringing As String = "RINGING"

        '/// The device has one or more held calls.
        Public Const Held As String = "HELD"

        '/// The device is online (idle).
        Public Const Online As String = "ONLINE"

        '/// The device is offline (may or may not be active).
        Public Const Offline As String = "OFFLINE"

        '/// The device has become unavailable.
        Public Const Failed As String = "FAILED"

        '/// The device could not be found.
        Public Const Missing As String = "MISSING"

        '/// The device is assumed to state to be unknown.
        Public Const Unknown As String = "UNKNOWN"

    End Class

    ''' <summary>
    ''' None and Unknown are two different values, "NONE" and "UNKNOWN". Held and Failed share their
    ''' text with DeviceState and ConnectionState.
    ''' </summary>
    Public Class MeetingState

        '/// Unknown meeting state assumed by the server.
        Public Const None As String = "NONE"

        '/// A request for availability has been confirmed, permission requested.
        Public Const Creating As String = "CREATING"

        '/// Permission has been received, call/conference being started.
        Public Const Starting As String = "STARTING"

        '/// The meeting device is connected to all the appropriate numbers.
        Public Const Connected As String = "CONNECTED"

        '/// The meeting device is about to be disposed (ended).
        Public Const Held As String = "HELD"

        '/// The meeting device is completed and should be released.
        Public Const Failed As String = "FAILED"

        '/// The meeting device state is unknown.
        Public Const Unknown As String = "UNKNOWN"

    End Class

    ''' <summary>
    ''' Dialtone and Dialing are distinct values even though their comments read the same. HeldXfer
    ''' and Conferenced have their own text, so a test for "HELD" does not match them.
    ''' </summary>
    Public Class ConnectionState

        '/// Outgoing call - IVR is playing DialTone.
        Public Const Dialtone As String = "DIALTONE"

        '/// Outgoing call - IVR is playing DialTone.
        Public Const Dialing As String = "DIALING"

        '/// Call status - waiting for remote end to respond to proxied BASIC command.
        Public Const Network As String = "NETWORK"

        '/// Call connected; both sides can communicate and hear everything said.
        Public Const Connected As String = "CONNECTED"

        '/// Call is on Hold; neither side can communicate or hear what is said/heard.
        Public Const Held As String = "HELD"

        '/// Call status - constantly playing BusyTone (until other end drops).
        Public Const Busy As String = "BUSY"

        '/// Call is parked, only UC partner's device can resume or drop.
        Public Const Parked As String = "PARKED"

        '/// Call is on Hold; Transfer in progress (via Hold of consultation call).
        Public Const HeldXfer As String = "HELDXFER"

        '/// Call masquerading as Confernce (via Hold both consultation and newcall).
        Public Const Conferenced As String = "CONFERENCED"

        '/// No contact; both sides hear IVR playing the RingTone.
        Public Const Ringback As String = "RINGBACK"

        '/// Incoming call - IVR is playing the RingTone.
        Public Const Ringing As String = "RINGING"

        '/// Call status - other side hung-up so connection will be disposed (can recall).
        Public Const Disconnected As String = "DISCONNECTED"

        '/// Connection has stopped / disposed.
        Public Const Completed As String = "COMPLETED"

        '/// Connection state not compared with underlying switch/ACD state.
        Public Const Unknown As String = "UNKNOWN"

    End Class

    ''' <summary>
    ''' Busy has the same text "BUSY" as UserState.Busy, but here it means handling a call, not do
    ''' not disturb.
    ''' </summary>
    Public Class AgentState

        '/// The agent is not logged in to the switch.
        Public Const LoggedOut As String = "LOGGEDOUT"

        '/// The agent is logged in, not engaged in a call, after-call activity or on break.
        Public Const Available As String = "AVAILABLE"

        '/// The agent is logged in but while on break.
        Public Const Break As String = "BREAK"

        '/// The agent is logged in while handling a call.
        Public Const Busy As String = "BUSY"

        '/// The agent is logged in while handling after call activity (ACW/Wrapup).
        Public Const Wrapup As String = "WRAPUP"

        '/// Agent state not compared with underlying switch/ACD state.
        Public Const Unknown As String = "UNKNOWN"

    End Class

    ''' <summary>
    ''' Offline has the same text as DeviceState.Offline, and Busy the same as AgentState.Busy.
    ''' </summary>
    Public Class UserState

        '/// The user is offline (forced to offline state / disconnected).
        Public Const Offline As String = "OFFLINE"

        '/// The user is online and available to communicate.
        Public Const Available As String = "AVAILABLE"

        '/// The user is online but has set away (not at desk to answer).
        Public Const Away As String = "AWAY"

        '/// The user is online but has set do not disturb.
        Public Const Busy As String = "BUSY"

        '/// User state not compared with underlying switch/ACD state.
        Public Const Unknown As String = "UNKNOWN"

    End Class

    ''' <summary>
    ''' The leading C marks a contact class, as D does for DeviceClass and E for EquipmentClass, so
    ''' codes from the three sets never collide. Unknown is "CK", not "UNKNOWN".
    ''' </summary>
    Public Class ContactClass

        '/// Unknown number/name (assumed internal).
        Public Const Unknown As String = "CK"

        '/// A telephony agent.
        Public Const Agent As String = "CA"

        '/// An extension.
        Public Const Internal As String = "CI"

        '/// An external party.
        Public Const External As String = "CE"

        '/// A UC user.
        Public Const User As String = "CU"

    End Class

    ''' <summary>
    ''' The leading D keeps these apart from ContactClass and EquipmentClass codes.
    ''' </summary>
    Public Class DeviceClass

        '/// A DN (AKA extension - can be Static or Dynamic).
        Public Const Extension As String = "DE"

        '/// A telephony AgentId (Static).
        Public Const Agent As String = "DA"

        '/// A trunk device (Static).
        Public Const Trunk As String = "DT"

        '/// A hunt group (Static).
        Public Const Group As String = "DG"

    End Class

    ''' <summary>
    ''' The leading E keeps these apart from the other class codes. The member is PBX, but the value
    ''' is "EP".
    ''' </summary>
    Public Class EquipmentClass

        '/// A switching device.
        Public Const PBX As String = "EP"

        '/// A recording device.
        Public Const Recorder As String = "ER"

        '/// A voice mailbox device.
        Public Const VoiceMail As String = "EV"

    End Class

End Module

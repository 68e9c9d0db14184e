' Decodes and encodes the tag-length-value byte strings of a telephony CTI link, where each
' character of a String holds one byte. ParseCsta is the entry point: it stamps a rolling event
' number, sets login or logout events from the command code, and hands payloads to ParseAsn.
' ParseAsn walks the elements recursively, picks key names from a context string passed down each
' level, and writes decoded values into one dbPacket. ParseCustom decodes a few private tags into
' nested sub-packets, GetCstaText turns numeric codes into names, and the csPack overloads build
' single elements for outgoing data. Every routine logs errors through DealError and then resumes
' at the next statement.
Option Strict Off
Option Explicit On

Imports UCClient

Module Csta

    Public Const Ack0 As Integer = &H30
    Public Const DLE As Integer = &H10
    Public Const STX As Integer = &H2
    Public Const ETX As Integer = &H3
    Public Const UseCsta3 As Boolean = True
    ''' <summary>
    ''' Command codes with a 3 suffix are a second set that ParseCsta accepts beside the plain ones;
    ''' LOGIN_RESP3 and LOGOFF_REQ3 raise the same SystemLogin and SystemLogout events as LOGIN_RESP
    ''' and LOGOFF_REQ.
    ''' </summary>
    Public Const CTI_APP3 As Integer = &H26
    Public Const LOGIN_REQ3 As Integer = &H60
    Public Const LOGIN_RESP3 As Integer = &H61
    Public Const LOGOFF_REQ3 As Integer = &H62
    Public Const LOGIN_DATA3 As Integer = &H63

    Public Const CTI_DATA3 As Integer = &HA3
    Public Const CTI_APP As Integer = &H20
    Public Const USER_PP As Integer = &H11
    Public Const USER_NAME As Integer = &HA
    Public Const USER_PWD As Integer = &HB
    Public Const LOGIN_REQ As Integer = &H0
    Public Const LOGIN_RESP As Integer = &H1
    Public Const LOGOFF_REQ As Integer = &H2
    Public Const CTI_DATA As Integer = &H3

    ''' <summary>
    ''' Tag values compared with the first byte of each element in ParseAsn and ParseCustom. Several
    ''' numbers appear under more than one name, such as &amp;HA0 to &amp;HA6 here, in cstaPrivate
    ''' and in the ROSE and event sets, so what a tag means depends on the context string ParseAsn
    ''' carries when it meets it.
    ''' </summary>
    Public Const typState As Integer = 1
    Public Const typShortInt As Integer = 2
    Public Const typOString As Integer = 4
    Public Const typLongInt As Integer = 5
    Public Const typCustom As Integer = 6
    Public Const typBString As Integer = &H16
    Public Const typTime As Integer = &H17
    Public Const typString As Integer = &H18
    Public Const typSequence As Integer = &H30
    Public Const typMonitor As Integer = &H55
    ''' <summary>
    ''' Universal ASN.1 tag numbers. Some share a value: T61 and Teletex at &amp;H14, ISO64 and
    ''' Visible at &amp;H1A, and IA5, UTC time and generalized time equal typBString, typTime and
    ''' typString above.
    ''' </summary>
    Public Const typASN1_UNDEF As Integer = -1
    Public Const typASN1_EOC As Integer = &H0
    Public Const typASN1_BOOLEAN As Integer = &H1
    Public Const typASN1_INTEGER As Integer = &H2
    Public Const typASN1_NEG_INTEGER As Integer = &H102
    Public Const typASN1_BIT_STRING As Integer = &H3
    Public Const typASN1_OCTET_STRING As Integer = &H4
    Public Const typASN1_NULL As Integer = &H5
    Public Const typASN1_OBJECT As Integer = &H6
    Public Const typASN1_OBJECT_DESCRIPTOR As Integer = &H7
    Public Const typASN1_EXTERNAL As Integer = &H8
    Public Const typASN1_REAL As Integer = &H9
    Public Const typASN1_ENUMERATED As Integer = &HA
    Public Const typASN1_NEG_ENUMERATED As Integer = &H10A
    Public Const typASN1_SEQUENCE As Integer = &H10
    Public Const typASN1_SET As Integer = &H11
    Public Const typASN1_NUMERICSTRING As Integer = &H12
    Public Const typASN1_PRINTABLESTRING As Integer = &H13
    Public Const typASN1_T61STRING As Integer = &H14
    Public Const typASN1_TELETEXSTRING As Integer = &H14
    Public Const typASN1_VIDEOTEXSTRING As Integer = &H15
    Public Const typASN1_IA5STRING As Integer = &H16
    Public Const typASN1_UTCTIME As Integer = &H17
    Public Const typASN1_GENERALIZEDTIME As Integer = &H18
    Public Const typASN1_GRAPHICSTRING As Integer = &H19
    Public Const typASN1_ISO64STRING As Integer = &H1A
    Public Const typASN1_VISIBLESTRING As Integer = &H1A
    Public Const typASN1_GENERALSTRING As Integer = &H1B
    Public Const typASN1_UNIVERSALSTRING As Integer = &H1C
    Public Const typASN1_BMPSTRING As Integer = &H1E
    Public Const typList As Integer = &HA6
    Public Const typConnState As Integer = &H4E
    ''' <summary>
    ''' From typCallingDevice to typCSTAArgs these tags have the &amp;H20 bit set, so ParseAsn
    ''' treats them as containers and prefixes their children's keys with Caller, Called, Subject,
    ''' Redirection, Origin, Connection, Private, XRef or Args; typSnapshot opens a container with
    ''' no prefix.
    ''' </summary>
    Public Const typCallingDevice As Integer = &H61
    Public Const typCalledDevice As Integer = &H62
    Public Const typSubjectDevice As Integer = &H63
    Public Const typRedirectionDevice As Integer = &H64
    Public Const typOriginatingDevice As Integer = &H65
    Public Const typConnectionId As Integer = &H6B
    Public Const typCorrelator As Integer = &H71
    Public Const typMonitorCrossRefId As Integer = &H75
    Public Const typSnapshot As Integer = &H76
    Public Const typCSTAArgs As Integer = &H7E
    ''' <summary>
    ''' Tags from typDevice to typAgent have the &amp;H20 bit clear and are read as primitive
    ''' values, which ParseAsn names Device, Monitor, Id, Reason, LiteralTel, Agent and so on.
    ''' </summary>
    Public Const typDevice As Integer = &H80
    Public Const typMonitorId As Integer = &H81
    Public Const typCallId As Integer = &H82
    Public Const typReason As Integer = &H83
    Public Const typLiteral As Integer = &H86
    Public Const typUnknown As Integer = &H87
    Public Const typAgent As Integer = &H8A
    Public Const typTransferInfo As Integer = &HA2
    Public Const stateNull As Integer = &H0
    Public Const statePending As Integer = &H1
    Public Const stateOriginated As Integer = &H3   'INIT
    Public Const stateDelivered As Integer = &H23     'ALTERING
    Public Const stateDeliveredHeld As Integer = &H24        'ALTERING ABANDONED
    Public Const stateReceived As Integer = &H32    'RINGING
    Public Const stateEstablished As Integer = &H33 'CONNECTED
    Public Const stateEstablishedHeld As Integer = &H34
    Public Const stateReceivedOnHold As Integer = &H42
    Public Const stateEstablishedOnHold As Integer = &H43
    Public Const stateQueued As Integer = &H53
    Public Const stateQueuedHeld As Integer = &H54
    Public Const stateBlocked As Integer = &H60
    Public Const stateFailed As Integer = &H63
    Public Const stateFailedHeld As Integer = &H64
    ''' <summary>
    ''' Forwarding kinds that GetCstaText turns into DND, DNDINT, FORWARD and FORWARDINT for
    ''' ForwardEnum and EventReportEnum values.
    ''' </summary>
    Public Const forwardImmInt As Integer = &H7
    Public Const forwardImmExt As Integer = &H8
    Public Const forwardDndInt As Integer = &HA
    Public Const forwardDndExt As Integer = &HB
    ''' <summary>
    ''' Operation codes; GetCstaText maps many of them to names for the Function field of a success
    ''' response, e.g. &amp;HA becomes MakeCall.
    ''' </summary>
    Public Const fnAltCall As Integer = &H1
    Public Const fnAnswer As Integer = &H2
    Public Const fnClearConn As Integer = &H5
    Public Const fnConference As Integer = &H6
    Public Const fnConsult As Integer = &H7
    Public Const fnDivert As Integer = &H8
    Public Const fnHold As Integer = &H9
    Public Const fnMakecall As Integer = &HA
    Public Const fnQuery As Integer = &HC
    Public Const fnReconnect As Integer = &HD
    Public Const fnRetrieve As Integer = &HE
    Public Const fnSetFeature As Integer = &HF
    Public Const fnSendDTMF As Integer = &H13
    Public Const fnEventReport As Integer = &H15
    Public Const fnTransferBlind As Integer = &H32
    Public Const fnTransfer As Integer = &H10
    Public Const fnEscape As Integer = &H33
    Public Const fnMonitorStart As Integer = &H47
    Public Const fnMonitorStop As Integer = &H49
    Public Const fnSnapshot As Integer = &H4A
    Public Const fnGetSwitchingFunctionDevices As Integer = &HCC
    Public Const fnRequestStatus As Integer = &HD2
    Public Const fnDeflect As Integer = &HDA
    Public Const fnPickup As Integer = &HDC
    Public Const fnGenerateDigits As Integer = &HE8
    Public Const fnButtonPress As Integer = &H104
    Public Const fnGetMsg As Integer = &H10B
    Public Const fnSetDisplay As Integer = &H112
    Public Const fnSetLamp As Integer = &H114
    Public Const fnGetAgent As Integer = &H130
    Public Const fnGetDnd As Integer = &H134
    Public Const fnGetFwd As Integer = &H135
    Public Const fnSetAgentState As Integer = &H138
    Public Const fnSetDnd As Integer = &H13C
    Public Const fnSetForward As Integer = &H13D
    ''' <summary>
    ''' Context-specific constructed tags &amp;HA0 to &amp;HA6 plus &amp;HAC; ParseAsn gives A0, A1,
    ''' A2, A4, A5 and A6 their own handling, and under a List. stem any tag from A0 up numbers a
    ''' list entry.
    ''' </summary>
    Public Const cstaPrivate0 As Integer = &HA0
    Public Const cstaPrivate1 As Integer = &HA1
    Public Const cstaPrivate2 As Integer = &HA2
    Public Const cstaPrivate3 As Integer = &HA3
    Public Const cstaPrivate4 As Integer = &HA4
    Public Const cstaPrivate5 As Integer = &HA5
    Public Const cstaPrivate6 As Integer = &HA6
    Public Const cstaPrivateC As Integer = &HAC
    ''' <summary>
    ''' ROSE PDU tags. ParseCsta also receives these values as command codes, and ParseAsn in the
    ''' rose context uses them to set Event and Outcome and the names of the first values inside the
    ''' PDU.
    ''' </summary>
    Public Const roseData As Integer = &HA0
    Public Const roseInvoke As Integer = &HA1
    Public Const roseResponse As Integer = &HA2
    Public Const roseFailure As Integer = &HA3
    Public Const roseReject As Integer = &HA4
    ''' <summary>
    ''' Event category tags, equal to cstaPrivate0, 1, 2, 4 and 5; ParseAsn switches on the
    ''' cstaPrivate names, and A0, A4 and A5 lead into the CallEvent, FeatureEvent and MaintEvent
    ''' contexts.
    ''' </summary>
    Public Const typCallEvent As Integer = &HA0
    Public Const typPrivateEvent As Integer = &HA1
    Public Const typAgentEvent As Integer = &HA2
    Public Const typFeatureEvent As Integer = &HA4
    Public Const typMaintEvent As Integer = &HA5
    ''' <summary>
    ''' Call event tags read in the CallEvent context; each becomes an Event name, such as RINGING
    ''' for evtDelivered.
    ''' </summary>
    Public Const evtCharging As Integer = &HA1  '[Charging]
    Public Const evtConferenced As Integer = &HA2       '[Conferenced] New member added to conference
    Public Const evtConnCleared As Integer = &HA3
    Public Const evtDelivered As Integer = &HA4
    Public Const evtDiverted As Integer = &HA6
    Public Const evtEstablished As Integer = &HA7
    Public Const evtFailed As Integer = &HA8
    Public Const evtHeld As Integer = &HA9
    Public Const evtNetworkCaps As Integer = &HAA       '[NetworkCaps]
    Public Const evtNetwork As Integer = &HAB
    Public Const evtOriginated As Integer = &HAD                'DIALING
    Public Const evtQueued As Integer = &HAE
    Public Const evtRetrieved As Integer = &HAF
    Public Const evtService As Integer = &HB0                   'DIALTONE
    Public Const evtTransfer As Integer = &HB1
    ''' <summary>
    ''' Agent and feature event tags for the PrivateEvent context; they reuse the numbers of the
    ''' call event tags, so only the context string decides which table applies.
    ''' </summary>
    Public Const evtAgentBusy As Integer = &HA0
    Public Const evtAgentLoggedOn As Integer = &HA1
    Public Const evtAgentLoggedOff As Integer = &HA2
    Public Const evtAgentNotReady As Integer = &HA3
    Public Const evtAgentReady As Integer = &HA4
    Public Const evtAgentWrapup As Integer = &HA5
    Public Const evtFeatureAutoAnswer As Integer = &HA6
    Public Const evtFeatureAutoWork As Integer = &HA7
    Public Const evtFeatureCallback As Integer = &HA8
    Public Const evtFeatureCallbackMessage As Integer = &HA9
    Public Const evtFeatureCallerId As Integer = &HAA
    Public Const evtFeatureDND As Integer = &HAB
    Public Const evtFeatureForward As Integer = &HAC
    Public Const evtFeatureRouting As Integer = &HAD
    ''' <summary>
    ''' Maintenance event tags for the MaintEvent context; numbers not listed become MaintEvent plus
    ''' the decimal tag.
    ''' </summary>
    Public Const evtInService As Integer = &HA0
    Public Const evtOutService As Integer = &HA2
    ''' <summary>
    ''' An evtToshiba element carries an extra byte after the tag, kept by ParseAsn as iSwitch, so
    ''' its length is the third byte; evtToshibaButton is the iSwitch value that marks a button
    ''' press.
    ''' </summary>
    Public Const evtToshiba As Integer = &HBF
    Public Const evtToshibaButton As Integer = &H57
    ''' <summary>
    ''' Values of the decoded Event field that GetCstaText names EventReport, SystemStatus and
    ''' SystemDirectory.
    ''' </summary>
    Public Const evtEventReport As Integer = &H15
    Public Const evtSystemStatus As Integer = &HD3
    Public Const evtSystemDir As Integer = &HCD

    ''' <summary>
    ''' Builds a new Csta packet for one received message: iCmd selects login, logout or payload
    ''' handling, and payload bytes are decoded into the same packet by ParseAsn, starting in the
    ''' rose context at level 0 with an empty stem. A command code not listed returns a packet
    ''' holding only EventNo.
    ''' </summary>
    Public Function ParseCsta(ByVal iCmd As Integer, ByVal sData As String) As dbPacket
        Const errTitle As String = "ParseCsta"
        On Error GoTo ErrorPresent
        ParseCsta = New dbPacket("Csta")
        ' Static keeps the counter across calls; it runs 1 to 999, and the call that would reach
        ' 1000 stores 1 again, so EventNo always lies in 1 to 999.
        Static iEventNo As Integer = 0
        iEventNo = iEventNo + 1
        If iEventNo >= 1000 Then iEventNo = 1
        ParseCsta.Value("EventNo") = CStr(iEventNo) & ""
        Select Case iCmd
            Case LOGIN_RESP   'login response
                ParseCsta.Value("Event") = "SystemLogin"
            Case LOGOFF_REQ   'logoff request
                ParseCsta.Value("Event") = "SystemLogout"
            Case CTI_DATA   'CTI data
                ParseAsn(sData, "", 0, "rose", ParseCsta)
            ' Event is set before parsing, so an invoke whose second value is named Event stores
            ' it as Event2 through the suffix search in ParseAsn, while a response, failure or
            ' reject PDU replaces Event with Response.
            Case LOGIN_RESP3   'login response
                ParseCsta.Value("Event") = "SystemLogin"
                ParseAsn(sData, "", 0, "rose", ParseCsta)
            Case LOGOFF_REQ3   'logoff request
                ParseCsta.Value("Event") = "SystemLogout"
            Case roseInvoke   'CTI data
                ParseAsn(sData, "", 0, "rose", ParseCsta)
            Case roseResponse, roseFailure, roseReject   'CTI data
                ParseAsn(sData, "", 0, "rose", ParseCsta)
        End Select
        Exit Function
' DealError logs the message with the routine name, then Resume Next continues after the failing
' statement, so a partly filled packet is still returned.
ErrorPresent:
        DealError(Err.Description & "  @  " & errTitle)
        Resume Next
    End Function

    ''' <summary>
    ''' Walks the elements in sData one after another. sStem is the key prefix for values at this
    ''' level and iLevel the nesting depth; sParams is either a mode word (rose, CallEvent,
    ''' FeatureEvent, PrivateEvent, MaintEvent, ToshibaEvent, Status, Tel) or a comma list of names
    ''' for the primitives that follow. Constructed elements recurse on their content with a longer
    ''' stem and a new context; primitives are decoded and written to Packet.
    ''' </summary>
    Public Sub ParseAsn(ByVal sData As String, ByVal sStem As String, ByVal iLevel As Integer, ByVal sParams As String, ByVal Packet As dbPacket)
        Dim iType As Integer, lLen As Long, sData2 As String
        Dim sNext As String, sName As String
        Dim vData As Object, iSwitch As Integer, iParam As Integer
        Const errTitle As String = "ParseAsn"
        On Error GoTo ErrorPresent
        sName = ""
        vData = ""
        ' Each pass removes one element from the front of sData, so the loop ends when the content
        ' is used up; a length larger than what remains just takes what is left, since Mid stops
        ' at the end.
        Do While Len(sData) <> 0

            iType = Asc(Left(sData, 1))
            ' Appending vbNullChar makes Asc read 0 instead of failing when only the tag byte is
            ' left; the length is then 0 and the short-form branch empties sData, ending the loop.
            lLen = Asc(Mid(sData, 2, 1) & vbNullChar)
            ' For evtToshiba the byte after the tag is a selector kept in iSwitch, not a length;
            ' the real length follows it and the content starts at the fourth byte.
            If iType = evtToshiba Then
                iSwitch = lLen
                lLen = Asc(Mid(sData, 3, 1))
                sData2 = Mid(sData, 4, lLen)
                sData = Mid(sData, lLen + 4)

            ElseIf lLen = &H81& Then
                lLen = Asc(Mid(sData & vbNullChar, 3, 1))
                sData2 = Mid(sData, 4, lLen)
                sData = Mid(sData, lLen + 4)
            ElseIf lLen = &H82& Then
                lLen = Asc(Mid(sData, 3, 1))
                lLen = lLen * 256 + Asc(Mid(sData, 4, 1))
                sData2 = Mid(sData, 5, lLen)
                sData = Mid(sData, lLen + 5)
            Else
                sData2 = Mid(sData, 3, lLen)
                sData = Mid(sData, lLen + 3)
            End If
            ' Bit &H20 marks a constructed element whose content is itself a run of elements; the
            ' sNext and sParams chosen below become the child's stem suffix and context in the
            ' recursive call.
            If iType And &H20 Then
                sNext = ""
                ' The rose context applies only to the outermost element: the PDU type sets Event
                ' and Outcome for replies and names the first values inside it, e.g. a failure's
                ' values become InvokeId, Error and ErrorCause.
                If sParams = "rose" Then
                    sParams = ""
                    Select Case iType
                        Case roseInvoke
                            sParams = "IncidentNo,Event"
                        Case roseResponse
                            Packet.Value("Event") = "Response"
                            Packet.Value("Outcome") = "Success"
                            sParams = "InvokeId,Function"
                        Case roseFailure
                            Packet.Value("Event") = "Response"
                            Packet.Value("Outcome") = "Failure"
                            sParams = "InvokeId,Error,ErrorCause"
                        Case roseReject
                            Packet.Value("Event") = "Response"
                            Packet.Value("Outcome") = "Reject"
                            sParams = "InvokeId,EventClass"
                    End Select
                ElseIf sParams = "ToshibaEvent" Then
                    ' Default names for this element's values, replaced below when the element
                    ' turns out to be a button press.
                    sParams = "Param1,Param2,Param3"
                    ' An event name is chosen here only when Value hands back the marker passed as
                    ' its second argument.
                    If Packet.Value("Event", "@@@") = "@@@" Then

                        ' Tag and iSwitch are joined into text such as 191-87 so one Select can
                        ' match both; iSwitch is set only by an evtToshiba element earlier in this
                        ' call.
                        Select Case CStr(iType) & "-" & CStr(iSwitch)
                            Case evtToshiba & "-" & evtToshibaButton
                                Packet.Value("Event") = "ButtonPress"
                                sParams = "Button,Type"
                            Case Else
                                If Len(Packet.Value("Event")) = 0 Then
                                    Packet.Value("Event") = "PrivateEvent" & CStr(iType)
                                    ' SubEvent keeps the first content byte as a number, so
                                    ' different private events can still be told apart.
                                    Packet.Value("SubEvent") = Asc(Left(sData2, 1))
                                End If
                        End Select
                    End If
                ElseIf sParams = "CallEvent" Then
                    ' In the CallEvent context the element's tag names the event, and its content
                    ' is read with no preset names, so unnamed primitives fall back to Device or p
                    ' numbering.
                    sParams = ""
                    Select Case iType
                        Case evtCharging
                            Packet.Value("Event") = "Private"
                            Packet.Value("Private\Event") = "Charging"
                        Case evtConferenced
                            Packet.Value("Event") = "CONFERENCED"
                        Case evtConnCleared
                            Packet.Value("Event") = "Cleared"
                        Case evtDelivered
                            Packet.Value("Event") = "RINGING"
                        Case evtDiverted
                            Packet.Value("Event") = "Diverted"
                        Case evtEstablished
                            Packet.Value("Event") = "CONNECTED"
                        Case evtFailed
                            Packet.Value("Event") = "DISCONNECTED"
                        Case evtHeld
                            Packet.Value("Event") = "HELD"
                        Case evtNetwork
                            Packet.Value("Event") = "NETWORK"
                        Case evtOriginated
                            Packet.Value("Event") = "DIALING"
                        Case evtQueued
                            Packet.Value("Event") = "Queued"
                        Case evtRetrieved
                            Packet.Value("Event") = "Retrieved"
                        Case evtService
                            Packet.Value("Event") = "DIALTONE"
                        Case evtTransfer
                            Packet.Value("Event") = "Transferred"
                        Case Else
                            ' An unknown call event keeps any name set earlier and otherwise
                            ' becomes CallEvent plus the decimal tag, e.g. CallEvent165 for &HA5.
                            If Len(Packet.Value("Event")) = 0 Then
                                Packet.Value("Event") = "CallEvent" & CStr(iType)
                            End If
                    End Select
                ElseIf sParams = "FeatureEvent" Then
                    ' A feature event's first value is named Escape, and the tag becomes the event
                    ' name unless one is already set, e.g. FeatureEvent166.
                    sParams = "Escape"
                    If Len(Packet.Value("Event")) = 0 Then Packet.Value("Event") = "FeatureEvent" & CStr(iType)
                ElseIf sParams = "PrivateEvent" Then
                    ' Agent tags set Event and State, and sometimes Reason; feature tags set only
                    ' Event, and evtFeatureForward also names its first value ForwardTo.
                    sParams = ""
                    Select Case iType
                        Case evtAgentBusy
                            Packet.Value("Event") = "AgentState"
                            Packet.Value("State") = "BUSY"
                        Case evtAgentLoggedOn
                            Packet.Value("Event") = "AgentState"
                            Packet.Value("State") = "AVAILABLE"
                            Packet.Value("Reason") = "LoggedOn"
                        Case evtAgentLoggedOff
                            Packet.Value("Event") = "AgentState"
                            Packet.Value("State") = "LOGGEDOUT"
                        Case evtAgentNotReady
                            Packet.Value("Event") = "AgentState"
                            Packet.Value("State") = "BREAK"
                        Case evtAgentReady
                            Packet.Value("Event") = "AgentState"
                            Packet.Value("State") = "AVAILABLE"
                            Packet.Value("Reason") = "Normal"
                        Case evtAgentWrapup
                            Packet.Value("Event") = "AgentState"
                            Packet.Value("State") = "WRAPUP"

                        Case evtFeatureAutoAnswer
                            Packet.Value("Event") = "AutoAnswer"
                        Case evtFeatureAutoWork
                            Packet.Value("Event") = "AutoWork"
                        Case evtFeatureCallback
                            Packet.Value("Event") = "Callback"
                        Case evtFeatureCallbackMessage
                            Packet.Value("Event") = "CallbackMessage"
                        Case evtFeatureCallerId
                            Packet.Value("Event") = "CallerId"
                        Case evtFeatureDND
                            Packet.Value("Event") = "DND"
                        Case evtFeatureForward
                            Packet.Value("Event") = "Forward"
                            sParams = "ForwardTo"
                        Case evtFeatureRouting
                            Packet.Value("Event") = "Routing"
                        Case Else
                            If Len(Packet.Value("Event")) = 0 Then
                                Packet.Value("Event") = "PrivateEvent" & CStr(iType)
                            End If
                    End Select
                ElseIf sParams = "MaintEvent" Then
                    sParams = ""
                    Select Case iType
                        Case evtInService
                            Packet.Value("Event") = "InService"
                        Case evtOutService
                            Packet.Value("Event") = "OutService"
                        ' Unknown maintenance tags become MaintEvent plus the decimal tag, e.g.
                        ' MaintEvent161 for &HA1, unless an event name is already set.
                        Case Else
                            If Len(Packet.Value("Event")) = 0 Then
                                Packet.Value("Event") = "MaintEvent" & CStr(iType)
                            End If
                    End Select
                ElseIf sStem = "List." And iType >= cstaPrivate0 Then
                    sNext = "List" & CStr(iType - cstaPrivate0 + 1) & "."
                    sParams = "Endpoint"
                ElseIf sParams = "Status" Or sParams = "Tel" Then
                Else
                    ' Otherwise the tag itself picks the child stem and names; typSequence,
                    ' cstaPrivate2, typSnapshot and unmatched tags just unwrap their content under
                    ' the current stem with the current names.
                    Select Case iType
                        Case typSequence
                        Case cstaPrivate0
                            ' For Transferred and CONFERENCED, A0 holds a connection whose values
                            ' go to Connection as Id and Tel; under any other event A0 is read as
                            ' the call event container.
                            Select Case Packet.Value("Event")
                                Case "Transferred", "CONFERENCED"
                                    sNext = "Connection"
                                    sParams = "Id,Tel"
                                Case Else
                                    sParams = "CallEvent"
                            End Select
                        Case cstaPrivate1
                            ' Inside Args, A1 starts private data: sStem itself changes to
                            ' Private, so later siblings in this call use it too, and the first
                            ' value is named Data.
                            If sStem = "Args" Then
                                sStem = "Private"
                                sParams = "Data"
                            ElseIf Packet.Value("Event") = "Transferred" Then
                                sNext = "List."
                                sParams = ""
                            ElseIf Packet.Value("Event") = "CONFERENCED" Then
                                sNext = "List."
                                sParams = ""
                            End If
                        Case cstaPrivate2
                        Case cstaPrivate5   'maintenance event
                            sParams = "MaintEvent"
                        Case cstaPrivate4   'feature event
                            sParams = "FeatureEvent"
                        Case cstaPrivate6
                            ' A6 under RINGING switches this level and its content to the
                            ' Additional stem; under other events its content goes under Calls.
                            If Packet.Value("Event") = "RINGING" Then
                                sStem = "Additional"
                            Else
                                sNext = "Calls."
                            End If
                        Case typCallingDevice   'caller calling device 
                            sNext = "Caller"
                            sParams = "Tel"
                        Case typCalledDevice   'calls called device 
                            sNext = "Called"
                            sParams = "Tel"
                        Case typSubjectDevice
                            sNext = "Subject"
                            sParams = "Tel"
                        Case typRedirectionDevice 'calls redirection device 
                            sNext = "Redirection"
                            sParams = "Tel"
                        Case typOriginatingDevice
                            sNext = "Origin"
                            sParams = "Tel"
                        Case typConnectionId
                            sNext = "Connection"
                            sParams = "Id,Tel"
                        Case typMonitorCrossRefId 'monitor cross reference id
                            sNext = "XRef"
                        Case typSnapshot
                        Case typCSTAArgs
                            sNext = "Args"
                        Case evtToshiba
                            ' The first content byte of an evtToshiba container is dropped before
                            ' its elements are read.
                            sNext = ""
                            sData2 = Mid(sData2, 2)
                        Case typCorrelator
                            sNext = "Private"
                        ' These tags go to ParseCustom, which fills a sub-packet named by the hex
                        ' tag, e.g. A7, and CustomFormat records which; clearing sData2 leaves the
                        ' recursive call nothing to read.
                        Case &HA7, &HAE, &HAF, &HB5, &HBB
                            Packet.Value("CustomFormat") = Hex(iType)
                            ParseCustom(sData2, Packet.SubPacket(Hex(iType), True))
                            sData2 = ""
                    End Select
                End If
                ' Recurse with the extended stem and the chosen context; sParams is then cleared
                ' so the next sibling does not inherit names meant for this element's children.
                ParseAsn(sData2, sStem & sNext, iLevel + 1, sParams, Packet)
                sParams = ""
            Else
                ' Primitive: the tag gives a fixed name where it has one, and some tags are
                ' retyped so the decoding switch below reads them as integers or as raw agent
                ' text.
                Select Case iType
                    Case typConnState    'connstate
                        sName = "ConnectionState"
                        iType = typShortInt
                    Case typMonitorId    'monitor Id
                        sName = "Monitor"
                    Case typReason
                        sName = "Reason"
                        iType = typShortInt
                    Case typCallId
                        sName = "Id"
                        ' In agent state events a call id tag carries the agent, kept as raw text
                        ' and later prefixed with A.
                        If Packet.Value("Event") = "AgentState" Then
                            sName = "Agent"
                            iType = typAgent
                        End If
                    Case typUnknown
                        ' An empty name stores the value under the stem alone, e.g. Caller.
                        sName = ""
                    Case typAgent
                        sName = "Agent"
                    Case typTime
                        sName = "Time"
                    Case typLiteral
                        sName = "LiteralTel"
                    Case typMonitor
                        sName = "Monitor"
                    Case typASN1_ENUMERATED
                        sName = "Enumerated"
                    Case typState
                        sName = "State"
                    Case typCustom
                        sName = "Definition"
                        ' typCustom also sets the names for later siblings, so the next primitive
                        ' without a fixed name is stored as Value.
                        sParams = "Value"

                    Case Else
                        ' With no names left in an agent state event, the next value is taken as
                        ' the agent.
                        If Len(sParams) = 0 And UCase(Packet.Value("Event")) = "AGENTSTATE" Then sParams = "Agent"
                        ' The first name comes off the comma list and the rest is kept for the
                        ' next primitive; the appended comma lets the last name be found too, e.g.
                        ' InvokeId,Function yields InvokeId now and Function next time.
                        sName = Left(sParams, InStr(sParams & ",", ",") - 1)
                        sParams = Mid(sParams, InStr(sParams & ",", ",") + 1)
                        ' Once the list is exhausted, device tags are called Device and anything
                        ' else p plus the count of primitives already read at this level, so a
                        ' first unnamed value is p0.
                        If Len(sName) = 0 Then
                            If iType = typDevice Then
                                sName = "Device"
                            Else
                                sName = "p" & iParam
                            End If
                        End If
                        ' Button values are forced to the integer decoding whatever their tag.
                        If sName = "Button" Then iType = typLongInt
                End Select
                iParam = iParam + 1
                ' Agent values skip decoding and keep the raw content.
                If iType = typAgent Then
                    vData = sData2
                Else
                    ' Only the low four bits of the tag choose the decoding, so context tags are
                    ' read by their number, e.g. &H81 falls in the typState case and &H82 in the
                    ' integer case.
                    Select Case iType And &HF
                        Case typASN1_ENUMERATED

                            ' Up to four content bytes are joined big-endian through hex text: 01
                            ' 2C gives &h001 = 1, then &h12C = 300; bytes past the fourth are
                            ' ignored.
                            lLen = 0
                            sData2 = Left(sData2, 4)
                            Do While Len(sData2) <> 0
                                lLen = CLng("&h" & Hex(lLen) & Right("0" & Hex(Asc(sData2)), 2))
                                sData2 = Mid(sData2, 2)
                            Loop
                            ' A generic enumerated value is looked up under the current event name
                            ' plus Enum, e.g. ForwardEnum after a Forward event, which GetCstaText
                            ' maps to DND or FORWARD codes.
                            If sName = "Enumerated" Then
                                sName = Packet.Value("Event") & "Enum"
                            End If
                            vData = GetCstaText(sName, lLen)
                        Case typState, typShortInt, typLongInt
                            lLen = 0
                            sData2 = Left(sData2, 4)
                            Do While Len(sData2) <> 0
                                lLen = CLng("&h" & Hex(lLen) & Right("0" & Hex(Asc(sData2)), 2))
                                sData2 = Mid(sData2, 2)
                            Loop
                            ' Only these names are turned into text by GetCstaText; other integers
                            ' are stored as numbers.
                            Select Case sName
                                Case "Cause", "Reason", "Event", "ConnectionState", "Function", "ErrorCause"

                                    ' A Cause inside a failure uses the ErrorCause table when
                                    ' IsTrue accepts the stored Error value, so 12 becomes
                                    ' InvalidDeviceId instead of CampOn.
                                    If IsTrue(CStr(Packet.Value("Error"))) And sName = "Cause" Then
                                        vData = GetCstaText("ErrorCause", lLen)
                                    Else
                                        vData = GetCstaText(sName, lLen)
                                    End If
                                Case "State"
                                    ' Any nonzero value reads as On and zero as Off.
                                    vData = IIf(lLen Or 0, "On", "Off")
                                Case Else
                                    vData = lLen

                            End Select
                        Case typCustom
                            vData = sData2
                        Case typASN1_BIT_STRING
                            ' Bit strings are kept as hex text.
                            vData = Trim(GetHex(sData2))
                        Case Else
                            If sName = "Time" And Len(sData2) > 0 Then
                                ' The content is read as twelve digits YYMMDDhhmmss and rearranged
                                ' to DD/MM/YY hh:mm:ss, parsed in that form whatever the culture.
                                vData = Date.ParseExact(Mid(sData2, 5, 2) & "/" _
                                            & Mid(sData2, 3, 2) & "/" _
                                            & Left(sData2, 2) _
                                            & " " & Mid(sData2, 7, 2) _
                                            & ":" & Mid(sData2, 9, 2) _
                                            & ":" & Mid(sData2, 11, 2), "dd/MM/yy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                            ElseIf sName = "Id" Then
                                ' Ids of up to four bytes become a decimal string by the same
                                ' big-endian join; longer ids are kept as hex text.
                                lLen = 0
                                If Len(sData2) > 4 Then
                                    vData = GetHex(sData2)
                                Else
                                    Do While Len(sData2) <> 0
                                        lLen = CLng("&h" & Hex(lLen) & Right("0" & Hex(Asc(sData2)), 2))
                                        sData2 = Mid(sData2, 2)
                                    Loop
                                    vData = CStr(lLen) & ""
                                End If

                            ElseIf sName = "Tel" Then
                                vData = sData2
                            ElseIf sName = "Data" Or sName = "Value" Then
                                ' Data and Value become hex text, except under the snmp stem,
                                ' where the raw text is only trimmed.
                                If sStem = "snmp" Then
                                    vData = Trim(sData2)
                                Else
                                    vData = Trim(GetHex(sData2))
                                End If
                            Else
                                vData = sData2
                            End If
                    End Select
                End If
                ' Agent values get an A prefix, e.g. raw 101 is stored as A101.
                If sName = "Agent" Then vData = "A" & vData
                ' The key is the stem plus the name with no separator added, e.g. stem Caller and
                ' name Tel give CallerTel.
                sName = sStem & sName
                ' Repeated keys are kept apart by trying the bare key, then key2 up to key100, and
                ' writing to the first for which Value hands back the # marker; a second CallerTel
                ' lands in CallerTel2, and once all 100 are taken the value is not stored. iType
                ' is free to serve as the counter because the tag is no longer needed.
                For iType = 1 To 100
                    sNext = sName & IIf(iType = 1, "", iType)
                    If Packet.Value(sNext, "#") & "" = "#" Then
                        Packet.Value(sNext, True) = vData
                        Exit For
                    End If
                Next
            End If
        Loop
        Exit Sub
ErrorPresent:
        ' Same handling as in ParseCsta: log, then continue with the next statement, which can
        ' leave later keys unset.
        DealError(Err.Description & "  @  " & errTitle)
        Resume Next
    End Sub

    '====================================================================

    Public Sub ParseCustom(ByVal sData As String, ByVal Packet As dbPacket)
        ' Decodes the content of the tags ParseAsn hands over into nested dbPackets: constructed
        ' children become appended sub-packets, and primitives become Tel, Text, Number or
        ' Q-prefixed keys.
        Dim iType As Integer, lLen As Integer, sData2 As String
        Dim lNumber As Long, iHead As Integer
        Const errTitle As String = "ParseCustom"
        On Error GoTo ErrorPresent

        Do While Len(sData) <> 0
            iType = Asc(Left(sData, 1))
            ' Asc reads only the first character of the rest, which is the length byte. Only the
            ' one-byte long form is handled here: length byte &H81 means the next byte is the
            ' length, and content starts at the fourth byte.
            lLen = Asc(Mid(sData, 2))
            If lLen = &H81 Then
                lLen = Asc(Mid(sData, 3))
                iHead = 4
            Else
                iHead = 3
            End If
            ' A constructed child becomes its own packet named by its hex tag, with P in front
            ' below &HA0, e.g. &H30 gives P30 and &HA1 gives A1; it is filled recursively and then
            ' appended.
            If iType And &H20 Then
                Dim myPacket As New dbPacket(CStr(IIf(iType >= &HA0, Hex(iType), "P" & Hex(iType))))
                ParseCustom(Mid(sData, iHead, lLen), myPacket)
                Packet.Append(myPacket)
                sData = Mid(sData, lLen + iHead)
            Else
                sData2 = Mid(sData, iHead, lLen)
                Select Case iType
                    Case typDevice
                        ' Unlike ParseAsn there is no numbered suffix search, so repeated devices
                        ' use the same Tel key.
                        Packet.Value("Tel") = sData2
                    Case typOString, typBString
                        Packet.Value("Text") = sData2
                    Case typState, typShortInt, typASN1_ENUMERATED, typMonitorId
                        ' Numbers use the same big-endian hex join as ParseAsn, but without the
                        ' four-byte cut-off.
                        lNumber = 0
                        Do While Len(sData2) <> 0
                            lNumber = CLng("&h" & Hex(lNumber) & Right("0" & Hex(Asc(sData2)), 2))
                            sData2 = Mid(sData2, 2)
                        Loop
                        Packet.Value("Number") = CStr(lNumber) & ""
                    Case Else
                        ' Other tags are stored raw under Q and the hex tag, e.g. Q87.
                        Packet.Value("Q" & Hex(iType)) = sData2
                End Select
                sData = Mid(sData, lLen + iHead)
            End If
        Loop

        Exit Sub
ErrorPresent:
        ' Errors are logged and parsing continues with the next statement.
        DealError(Err.Description & "  @  " & errTitle)
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds one element from a text value: tag byte, a single length byte, then the value, e.g.
    ''' tag 4 with abc gives 04 03 61 62 63.
    ''' </summary>
    Public Function csPack(ByVal iType As Integer, ByVal sValue As String, Optional ByVal minsize As Integer = 0) As String
        Dim lLen As Integer
        Const errTitle As String = "csPack"
        On Error GoTo ErrorPresent
        lLen = Len(sValue)
        csPack = Chr(iType) & Chr(lLen) & sValue
        Exit Function
ErrorPresent:
        DealError(Err.Description & "  @  " & errTitle)
        Resume Next
    End Function
    ''' <summary>
    ''' Builds an integer element, content big-endian, with the fewest bytes needed unless minsize
    ''' asks for more.
    ''' </summary>
    Public Function csPack(ByVal iType As Integer, ByVal iValue As Integer, Optional ByVal minsize As Integer = 0) As String
        Dim lLen As Integer, lRest As Integer, lPart As Integer
        Const errTitle As String = "csPack"
        On Error GoTo ErrorPresent
        csPack = ""
        lRest = iValue

        ' minsize -1 means no minimum; enumerated values get at least one byte, so 0 is sent as 0A
        ' 01 00, while a plain integer 0 gets no content, just the tag and 00.
        If minsize = 0 Then
            minsize = -1
            If iType = typASN1_ENUMERATED Then minsize = 1
        End If
        ' Values from &H80 up get at least two bytes so the top bit of the first byte stays clear:
        ' 200 becomes 00 C8 and 300 becomes 01 2C.
        If (lRest >= &H80) And (minsize = -1) Then minsize = 2
        Do While Len(csPack) < minsize Or lRest > 0

            ' Each pass prepends the low byte. Int rounds down, so for a negative value the
            ' quotient is -1 and the loop stops after one byte, e.g. -1 with minsize 1 gives FF.
            lPart = Int(lRest / 256)
            csPack = Chr(lRest - lPart * 256) & csPack
            If lPart = -1 Then Exit Do
            lRest = lPart
            ' With no minimum the loop stops as soon as the remaining value is zero.
            If lRest = 0 And minsize = -1 Then Exit Do
        Loop

        lLen = Len(csPack)
        ' The length goes in front of the content as a single byte.
        csPack = Chr(iType) & Chr(lLen) & csPack
        Exit Function
ErrorPresent:
        DealError(Err.Description & "  @  " & errTitle)
        Resume Next
    End Function


    ''' <summary>
    ''' Maps a numeric code to text through the table chosen by sType, compared upper-cased. A type
    ''' or value with no entry returns sType, a dash and the number, e.g. Reason with 9 gives
    ''' Reason-9.
    ''' </summary>
    Public Function GetCstaText(ByVal sType As String, ByVal iValue As Integer) As Object
        Const errTitle As String = "GetCause"
        On Error GoTo ErrorPresent
        Select Case UCase(sType)
            Case "SYSTEMSTATUSENUM"

                Select Case iValue
                    ' -1 gives an empty text and 2 gives Normal.
                    Case -1 : Return ""
                    Case 2 : Return "Normal"
                End Select
            Case "FORWARDENUM", "EVENTREPORTENUM"

                Select Case iValue
                    Case forwardDndExt : Return "DND"
                    Case forwardDndInt : Return "DNDINT"
                    Case forwardImmExt : Return "FORWARD"
                    Case forwardImmInt : Return "FORWARDINT"
                End Select
            Case "RESPONSEENUM"

                ' Response codes come back as their decimal text.
                Return iValue & ""
            Case "CONNECTIONSTATE"
                Select Case iValue
                    Case 0 : Return "Idle"
                    Case 1 : Return "Dialtone"
                    Case 2 : Return "Ringing"
                    Case 3 : Return "Connected"
                    Case 4 : Return "Held"
                    Case 5 : Return "Queuing"
                    Case 6 : Return "Failed"
                End Select
            Case "AGENTSTATE"
                Select Case iValue
                    Case 0 : Return "AVAILABLE"
                    Case 1 : Return "LOGGEDOUT"
                    Case 2 : Return "BREAK"
                    Case 3 : Return "AVAILABLE"
                    Case 4 : Return "WRAPUP"
                End Select
            Case "REASON"
                Select Case iValue
                    Case 1 : Return "Generic"
                    Case 2 : Return "ServiceBusy"
                    Case 3 : Return "ResourceBusy"
                    Case 4 : Return "ResourceOutOfService"
                    Case 5 : Return "NetworkBusy"
                    Case 6 : Return "NetworkOutOfService"
                    Case 7 : Return "OverallMonitorLimitExceeded"
                    Case 8 : Return "ConferenceMemberLimitExceeded"
                End Select
            Case "ERRORCAUSE"
                Select Case iValue
                    Case 12 : Return "InvalidDeviceId"
                    ' ErrorCause always returns from here, so unknown codes read Error plus the
                    ' number.
                    Case Else : Return "Error" & iValue
                End Select
            Case "FUNCTION"
                Select Case iValue
                    Case fnAltCall : Return "Alternate"
                    Case fnAnswer : Return "Answer"
                    Case fnClearConn : Return "ClearConn"
                    Case fnConference : Return "Conference"
                    Case fnConsult : Return "Consult"
                    Case fnDivert : Return "Divert"
                    Case fnHold : Return "Hold"
                    Case fnMakecall : Return "MakeCall"
                    Case fnQuery : Return "Query"
                    Case fnReconnect : Return "Reconnect"
                    Case fnRetrieve : Return "Retrieve"
                    Case fnSetFeature : Return "SetFeature"
                    Case fnSendDTMF : Return "SendDtmf"
                    Case fnEventReport : Return "EventReport"
                    Case fnEscape : Return "Escape"
                    Case fnTransferBlind : Return "TransferBlind"
                    Case fnTransfer : Return "Transfer"
                    Case fnMonitorStart : Return "MonitorStart"
                    Case fnMonitorStop : Return "MonitorStop"
                    Case fnSnapshot : Return "Snapshot"
                    Case fnDeflect : Return "Deflect"
                    Case fnSetDisplay : Return "SetDisplay"
                    Case fnGetAgent : Return "GetAgent"
                    Case fnGetDnd : Return "GetDnd"
                    Case fnGetFwd : Return "GetForward"
                    Case fnGetMsg : Return "GetMessage"
                    Case fnSetDnd : Return "SetDnd"
                    Case fnSetForward : Return "SetForward"
                    Case fnSendDTMF : Return "SendDTMF"
                End Select
            ' Names for an invoke's Event field, whose values appear among the evt and fn
            ' constants, e.g. &HD3 gives SystemStatus.
            Case "EVENT"
                Select Case iValue
                    Case evtEventReport : Return "EventReport"
                    Case evtSystemStatus : Return "SystemStatus"
                    Case evtSystemDir : Return "SystemDirectory"
                    Case fnEscape : Return "Escape"
                End Select
            Case "CAUSE"
                Select Case iValue
                    Case 9 : Return "CallForward"
                    Case 250 : Return ""          'typ SetForward
                    ' -1 and 255 give NormalClearing, as does 48 further down.
                    Case 255, -1 : Return "NormalClearing"
                    Case 15 : Return "BadDestination"
                    Case 40 : Return "NetworkSignal"
                    Case 46 : Return "Conference"
                    Case 8 : Return "CallForward"
                    Case 0 : Return "All"
                    Case 16 : Return "Busy"
                    ' A code listed without a Return, like 17, reaches the fallback and reads
                    ' Cause-17.
                    Case 17
                    Case 1 : Return "ActiveMonitor"
                    Case 2 : Return "Alternate"
                    Case 35 : Return "Blocked"
                    Case 3 : Return "Busy"
                    Case 4 : Return "CallBack"
                    Case 11 : Return "CallPickup"
                    Case 12 : Return "CampOn"
                    Case 37 : Return "Consultation"
                    Case 63 : Return "Conference"
                    Case 13 : Return "DestNotObtainable"
                    Case 38 : Return "Distributed"
                    Case 14 : Return "DoNotDisturb"
                    Case 42 : Return "EnteringDistribution"
                    Case 68 : Return "Intrude"
                    Case 44 : Return "MakeCall"
                    Case 22 : Return "NewCall"
                    Case 23 : Return "NoAvailableAgents"
                    Case 48 : Return "NormalClearing"
                    Case 50 : Return "NumberChanged"
                    Case 26 : Return "Overflow"
                    Case 24 : Return "Override"
                    Case 25 : Return "Park"
                    Case 27 : Return "Recall"
                    Case 28 : Return "Redirected"
                    Case 29 : Return "ReorderTone"
                    Case 31 : Return "SilentMonitor"
                    Case 52 : Return "SingleStepTransfer"
                    Case 32 : Return "Transfer"
                    Case 33 : Return "TrunksBusy"
                    Case 36 : Return "Consultation"

                    Case 78 : Return "Normal"
                End Select
        End Select
        ' Fallback for any table without a match.
        Return sType & "-" & CStr(iValue)
        Exit Function
ErrorPresent:
        DealError(Err.Description & "  @  " & errTitle)
        Resume Next
    End Function


End Module

' Requests for rule, federation and channel extra data are narrowed to a two-letter entity type
' before the base class handles them. After a create, set or delete, that type is reloaded into
' memory. AddTypeFilter maps the Entity name to its code: on create it stamps the code into the
' new values, and otherwise it adds an EntityType filter unless an Id is given. Reload accepts
' either the code or the entity name.
Option Strict Off

Imports Microsoft.Win32
Imports System.Math

Friend Class defExtraData
    Inherits defBase

    Public Overrides Function ProcessGet(ByRef Msg As QueueMessage) As Response

        ' Errors go to DealError and execution resumes at the next statement, so one failing step
        ' does not stop the rest.
        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  ProcessGet")
        Resume Next
L1:

        AddTypeFilter(Msg)
        Return MyBase.ProcessGet(Msg)

    End Function

    Public Overrides Function ProcessCreate(ByRef Msg As QueueMessage) As Response

        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  ProcessCreate")
        Resume Next
L1:

        AddTypeFilter(Msg)
        ' The reload key is the filter's EntityType, or failing that the Values\EntityType that
        ' AddTypeFilter has just set to the type code.
        Dim myResponse As Response = MyBase.ProcessCreate(Msg)

        ' Reload into memory
        Reload(Msg.Packet.Value("Filter\EntityType", Msg.Packet.Value("Values\EntityType")))

        Return myResponse

    End Function

    Public Overrides Function ProcessSet(ByRef Msg As QueueMessage) As Response

        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  ProcessSet")
        Resume Next
L1:

        ' The key is read before AddTypeFilter runs, so without a filter it falls back to the
        ' Entity name, such as "Rules", which Reload also accepts.
        Dim sResetRules As String = Msg("Filter\EntityType", Msg("Entity"))
        AddTypeFilter(Msg)
        Dim myResponse As Response = MyBase.ProcessSet(Msg)

        ' Reload into memory
        Reload(sResetRules)

        Return myResponse

    End Function

    Public Overrides Function ProcessDelete(ByRef Msg As QueueMessage) As Response

        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  ProcessDelete")
        Resume Next
L1:

        AddTypeFilter(Msg)
        Dim myResponse As Response = MyBase.ProcessDelete(Msg)

        ' Reload into memory
        Reload(Msg.Packet.Value("Filter\EntityType", Msg("Entity")))

        Return myResponse

    End Function

    Public Overrides Function ProcessMonitor(ByRef Msg As QueueMessage) As Response

        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  ProcessMonitor")
        Resume Next
L1:

        AddTypeFilter(Msg)
        Return MyBase.ProcessMonitor(Msg)

    End Function

    Private Sub AddTypeFilter(ByVal msg As QueueMessage)

        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  GetEntityType")
        Resume Next
L1:

        Dim sTypeCode As String

        ' For example, an Entity of "rules" gives code "RU"; any other entity leaves the message
        ' untouched.
        Select Case UCase(msg.Packet.Value("Entity"))

            Case "RULE", "RULES"
                sTypeCode = "RU"

            Case "FEDERATION", "FEDERATIONS"
                sTypeCode = "FD"

            Case "CHANNEL", "CHANNELS"
                sTypeCode = "CM"

            Case Else
                Exit Sub
        End Select

        ' A create only sets the new record's EntityType, so the filter steps below are skipped.
        Select Case UCase(msg.Packet.Value("Command"))

                ' Special case over-ride for create.
            Case "CREATE"
                msg.Packet.Value("Values\EntityType") = sTypeCode
                Exit Sub

            Case Else

        End Select

        ' CC looks for this so we'll remove it
        msg.Packet.Item("Filter").Remove("All")

        ' if filtering on ID then don't need entitytype
        If msg.HasValue("Id") Then Exit Sub

        ' if no id and filter containing id then exit
        If msg.HasValue("Filter\Id") Then Exit Sub

        ' This is reached only with no Id and no Filter\Id, so lookups by Id are not narrowed by
        ' type.
        msg.Packet.Value("Filter\EntityType") = sTypeCode

    End Sub

    Public Sub Reload(ByVal sType As String)

        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & "  @  Reload")
        Resume Next
L1:

        ' Codes and names are both matched; channels and unknown types reload nothing.
        Select Case UCase(sType)

            Case "RU", "RULE", "RULES"
                ' Rules are read back through the general handler with an RU filter. An empty
                ' result sets gNumberRules to Nothing rather than to an empty packet.
                Dim myResponse As Response = gDefGeneral.ProcessGet(New QueueMessage("<Packet><Entity>ExtraData</Entity><Filter><EntityType>RU</EntityType></Filter></Packet>"))
                Dim xents As dbPacket = myResponse.Packet.Item("Entities")
                If xents.Count > 0 Then
                    gNumberRules = xents
                Else
                    gNumberRules = Nothing
                End If

            Case "FD", "FEDERATION", "FEDERATIONS"
                ReloadFederations()

        End Select

    End Sub

End Class

' Hosts one address-book device: Initalize builds the device object from the configured file and
' class name, then Load asks it to load and records the outcome. Each outcome is written as State
' or Text on the ADDRESSBOOK record whose Id matches this host's Id. A pending load is settled
' later by the device's PendingEvent, matched on PendingId. Search passes contact queries to the
' loaded device.
Imports UCDirectory.Common
Imports UCClient
Imports UCClient.dbAttributes

Public Class DirectoryHost

    ''' <summary>
    ''' Id of this host's ADDRESSBOOK record; every dbSet here filters on it.
    ''' </summary>
    Private m_Id As String = ""
    ''' <summary>
    ''' PendingId from the last pending Load, kept so oDevice_PendingEvent can ignore completions of
    ''' other requests.
    ''' </summary>
    Private m_LoadingId As String = ""
    Public Config As dbPacket

    Public WithEvents oDevice As UCClient.Interfaces.IDeviceContacts
    Public WithEvents qHost As New EventQueue(False)
    Public Loaded As Boolean = False

    Public Sub Initalize(ByVal _Config As dbPacket)
        ' Errors are logged by DealError and execution resumes at the next line, so a failed step
        ' does not stop the rest.
        On Error GoTo errorHandler

        m_Id = _Config.Id

        ' Unload any previous device before the reference is replaced, so re-initializing does not
        ' leave the old one loaded.
        If Not oDevice Is Nothing Then
            oDevice.Unload()
        End If

        Config = _Config

        Dim Filename As String = Config.Value("Filename")
        Dim ClassName As String = Config.Value("ShortName")

        oDevice = CreateNetObjectFrom(Filename, ClassName)
        ' Creation failed, so the device is neither initialized nor loaded.
        If oDevice Is Nothing Then
            Exit Sub
        End If

        oDevice.Initialize(Config)

        Load()

        Exit Sub
errorHandler:
        DealError(Err.Description & "  @  EquipmentHost_Initalize")
        Resume Next
    End Sub

    Public Sub Load()
        On Error GoTo errorHandler

        If oDevice Is Nothing Then
            Exit Sub
        End If

        Dim xResult As dbResult = oDevice.Load()
        ' A Load that throws leaves xResult Nothing: that is a failed load
        If xResult Is Nothing Then xResult = New dbResult("FAILURE", "UNKNOWN")
        ' Success counts as loaded, Pending waits for PendingEvent, and anything else is treated
        ' as a failure.
        If xResult.Success = True Then
            oDevice.State = "LOADED"
            SendText("Loaded")
        ElseIf xResult.Pending = True Then
            oDevice.State = "LOADING"
            ' For example, if Load returns Pending with PendingId "7", a later PendingEvent with
            ' PendingId "7" decides LOADED or FAILED.
            m_LoadingId = xResult.Value("PendingId")
        Else
            oDevice.State = "FAILED"
            SendText("Loading failed: " & xResult.ErrorText)
        End If

        scSession.dbSet("ADDRESSBOOK", New dbFilter("Id", m_Id), New dbValues("State=" & oDevice.State))
        Exit Sub
errorHandler:
        DealError(Err.Description & "  @  DirectoryHost.Load")
        Resume Next
    End Sub

    Public Sub Unload()
        On Error GoTo errorHandler

        If oDevice Is Nothing Then
            Exit Sub
        End If

        oDevice.Unload()
        oDevice.State = "UNLOADED"

        scSession.dbSet("ADDRESSBOOK", New dbFilter("Id", m_Id), New dbValues("State=UNLOADED"))
        Exit Sub
errorHandler:
        DealError(Err.Description & "  @  DirectoryHost.Unload")
        Resume Next
    End Sub

    Private Sub qHost_NextEvent(ByVal pEvent As UCClient.dbPacket) Handles qHost.NextEvent
        On Error GoTo errorHandler

        Select Case UCase(pEvent.Value("Source"))
            Case "ADDRESSBOOK"
        End Select

        Exit Sub
errorHandler:
        DealError(Err.Description & "  @  qHost_NextEvent")
        Resume Next
    End Sub

    Public Sub SendText(ByVal sText As String)
        On Error GoTo errorHandler

        Dim oValues As New dbValues
        oValues.Value("Text") = sText

        scSession.dbSet("ADDRESSBOOK", New dbFilter("Id", m_Id), oValues)

        Exit Sub
errorHandler:
        DealError(Err.Description & "  @  SendText")
        Resume Next
    End Sub

    Private Sub Device_Event(ByVal xPacket As UCClient.dbPacket) Handles oDevice.DeviceEvent
        On Error GoTo errorHandler

        ' Any DeviceEvent marks the record as LOADING again.
        scSession.dbSet("ADDRESSBOOK", New dbFilter("Id", m_Id), New dbValues("State=LOADING"))

        Exit Sub
errorHandler:
        DealError(Err.Description & "  @  DirectoryHost.Device_DeviceEvent")
        Resume Next
    End Sub
    Private Sub oDevice_PendingEvent(ByVal Result As UCClient.dbResult) Handles oDevice.PendingEvent
        On Error GoTo errorHandler

        ' A result with a different PendingId is dropped without any state change.
        If Result.Value("PendingId") = m_LoadingId Then
            If Result.Success Then
                oDevice.State = "LOADED"
                SendText("Loaded")
            Else
                oDevice.State = "FAILED"
                SendText("Loading failed: " & Result.ErrorText)
            End If
            scSession.dbSet("ADDRESSBOOK", New dbFilter("Id", m_Id), New dbValues("State=" & oDevice.State))
        End If

        Exit Sub
errorHandler:
        DealError(Err.Description & "  @  DirectoryHost.Device_PendingEvent")
        Resume Next
    End Sub

    Public Function Search(ByVal xFilter As dbPacket) As dbResult
        On Error GoTo errorHandler

        ' With no device created, the query is answered with a NOSESSION failure.
        If oDevice Is Nothing Then
            Return New dbResult("FAILURE", "NOSESSION")
        End If

        Return oDevice.Search("CONTACT", xFilter)

' Unlike the other handlers, this one returns a failure result instead of resuming.
errorHandler:
        DealError(Err.Description & "  @  DirectoryHost.Search")
        Return New dbResult("FAILURE", "UNKNOWN")
    End Function


End Class

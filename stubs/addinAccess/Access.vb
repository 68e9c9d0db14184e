' Stand-in for the contacts-source plug-in addinAccess.dll (class addinAccess.Access), which reads
' the Contacts table of a Microsoft Access file. It reads the file through the Jet stand-in
' (stubs/Jet). ImportContacts (frmMain) configures it and reads every contact through the
' cache calls; UCDirectory (DirectoryHost) loads it for an ADDRESSBOOK row and searches it by
' number. The configuration names the Access file in its Database value.
Public Class Access
    Implements Interfaces.IDeviceContacts

    ' Loads finish at once, so neither event is raised.
    Public Event DeviceEvent(ByVal xPacket As dbPacket) Implements Interfaces.IDeviceContacts.DeviceEvent
    Public Event PendingEvent(ByVal Result As dbResult) Implements Interfaces.IDeviceContacts.PendingEvent

    Private m_Config As New dbPacket("Config")
    Private m_State As String = ""
    Private m_Conn As OleDbConnection = Nothing
    Private m_Cache As OleDbDataReader = Nothing

    Public Property State() As String Implements Interfaces.IDeviceContacts.State
        Get
            Return m_State
        End Get
        Set(ByVal value As String)
            m_State = value
        End Set
    End Property

    ''' <summary>
    ''' Asks for the Access file, starting at the one configured, and returns the configuration
    ''' with its Database set to the file picked. A cancelled dialog gives FAILURE ABORTED.
    ''' </summary>
    Public Function Configure(ByVal Config As dbPacket) As dbResult Implements Interfaces.IDeviceContacts.Configure
        On Error GoTo errorHandler

        Dim xConfig As dbPacket = Config.Clone("Config")
        Dim dlg As New OpenFileDialog
        dlg.Title = "Select the Access contacts file"
        dlg.Filter = "Access files (*.mdb)|*.mdb|All files (*.*)|*.*"
        dlg.FileName = xConfig.Value("Database")
        If dlg.ShowDialog() <> DialogResult.OK Then Return New dbResult("FAILURE", "ABORTED")

        xConfig.Value("Database") = dlg.FileName
        Return New dbResult("SUCCESS", xConfig)

errorHandler:
        DealError(Err.Description & "  @  Access.Configure")
        Return New dbResult("FAILURE", "UNKNOWN")
    End Function

    Public Function Initialize(ByVal Config As dbPacket) As dbResult Implements Interfaces.IDeviceContacts.Initialize
        m_Config = Config
        Return New dbResult("SUCCESS")
    End Function

    ''' <summary>
    ''' Opens the Access file and reads its Contacts table once. A missing file or table gives
    ''' FAILURE NOTAVAILABLE.
    ''' </summary>
    Public Function Load() As dbResult Implements Interfaces.IDeviceContacts.Load
        On Error GoTo errorHandler

        If m_Conn Is Nothing Then m_Conn = OpenContacts()
        Dim xCommand As New OleDbCommand("select count(*) from Contacts", m_Conn)
        xCommand.ExecuteScalar()
        Return New dbResult("SUCCESS")

errorHandler:
        DealError(Err.Description & "  @  Access.Load")
        m_Conn = Nothing
        Return New dbResult("FAILURE", "NOTAVAILABLE")
    End Function

    Public Function Unload() As dbResult Implements Interfaces.IDeviceContacts.Unload
        CacheStop()
        If m_Conn IsNot Nothing Then m_Conn.Close()
        m_Conn = Nothing
        Return New dbResult("SUCCESS")
    End Function

    ''' <summary>
    ''' Finds the contacts with a Phone column whose digits are the digits of the filter's Tel.
    ''' For example Tel "442079460001" finds the contact whose Phone1 is "+44 20 7946 0001". The
    ''' result holds them under Entities, with no entity when none matches.
    ''' </summary>
    Public Function Search(ByVal sEntity As String, ByVal Filter As dbPacket) As dbResult Implements Interfaces.IDeviceContacts.Search
        On Error GoTo errorHandler

        If m_Conn Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Dim sTel As String = DigitsOnly(Filter.Value("Tel"))
        If Len(sTel) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")

        Dim xPacket As New dbPacket("Packet")
        Dim xEntities As dbPacket = xPacket("Entities", True)
        Dim rs As OleDbDataReader = New OleDbCommand("select * from Contacts", m_Conn).ExecuteReader
        Dim i As Integer
        Do While rs.Read
            For i = 0 To rs.FieldCount - 1
                If UCase(Left(rs.GetName(i), 5)) = "PHONE" AndAlso DigitsOnly(rs.GetValue(i) & "") = sTel Then
                    xEntities.Append(Record(rs))
                    Exit For
                End If
            Next
        Loop
        rs.Close()

        Return New dbResult("SUCCESS", xPacket)

errorHandler:
        DealError(Err.Description & "  @  Access.Search")
        Return New dbResult("FAILURE", "DATAERROR")
    End Function

    ''' <summary>
    ''' Starts reading every contact; each CacheRecord then returns the next one.
    ''' </summary>
    Public Function CacheStart(ByVal sEntity As String) As dbResult Implements Interfaces.IDeviceContacts.CacheStart
        On Error GoTo errorHandler

        CacheStop()
        If m_Conn Is Nothing Then m_Conn = OpenContacts()
        m_Cache = New OleDbCommand("select * from Contacts", m_Conn).ExecuteReader
        Return New dbResult("SUCCESS")

errorHandler:
        DealError(Err.Description & "  @  Access.CacheStart")
        m_Conn = Nothing
        Return New dbResult("FAILURE", "NOTAVAILABLE")
    End Function

    ''' <summary>
    ''' The next contact as a packet of its columns, or FAILURE NOROWS after the last one or once
    ''' CacheStop has run.
    ''' </summary>
    Public Function CacheRecord() As dbResult Implements Interfaces.IDeviceContacts.CacheRecord
        ' CacheStop may run on another thread, so the reader is read through a copy.
        Dim rs As OleDbDataReader = m_Cache
        If rs Is Nothing OrElse Not rs.Read Then Return New dbResult("FAILURE", "NOROWS")
        Return New dbResult("SUCCESS", Record(rs))
    End Function

    Public Function CacheStop() As dbResult Implements Interfaces.IDeviceContacts.CacheStop
        Dim rs As OleDbDataReader = m_Cache
        m_Cache = Nothing
        If rs IsNot Nothing Then rs.Close()
        Return New dbResult("SUCCESS")
    End Function

    Private Function OpenContacts() As OleDbConnection
        Dim oConn As New OleDbConnection
        oConn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & m_Config.Value("Database")
        oConn.Open()
        Return oConn
    End Function

    ''' <summary>
    ''' A Contact packet with one value per column of the current row; empty columns are left out.
    ''' </summary>
    Private Function Record(ByVal rs As OleDbDataReader) As dbPacket
        Dim xRecord As New dbPacket("Contact")
        Dim i As Integer
        For i = 0 To rs.FieldCount - 1
            If Not IsDBNull(rs.GetValue(i)) Then xRecord.Value(rs.GetName(i)) = rs.GetValue(i)
        Next
        Return xRecord
    End Function

End Class

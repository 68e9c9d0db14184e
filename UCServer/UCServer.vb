Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Configuration.Install

<System.ComponentModel.RunInstaller(True)> _
Public Class BaseInstaller
    Inherits System.Configuration.Install.Installer

#Region " Designer generated code "

    Private components As System.ComponentModel.IContainer

    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    'It can be modified using the Component Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        If UCase(FileEnd(System.Windows.Forms.Application.ExecutablePath)) = "NETCONNECT.EXE" Then
            Me.ServiceInstaller1.Description = "netconnect server"
            Me.ServiceInstaller1.DisplayName = "netconnect"
            Me.ServiceInstaller1.ServiceName = "UCServer"
        Else
            Me.ServiceInstaller1.Description = "Unified Communications Server."
            Me.ServiceInstaller1.DisplayName = "UC Server"
            Me.ServiceInstaller1.ServiceName = "UCServer"
        End If
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

#End Region

End Class

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class BaseService
    Inherits System.ServiceProcess.ServiceBase

#Region " Designer generated code "

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Shared Sub ServiceMain()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New BaseService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer


    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'BaseService
        '
        Me.ServiceName = "PbxService"

    End Sub

#End Region

    Protected Overrides Sub OnStart(ByVal args() As String)

        MyBase.OnStart(args)

        InitVars()
        InitQueues()

        sckDebug.Initialize(gBaseTcp + 1, TcpSession.ClientSessionType.Packet, "")
        Ready()

    End Sub

    Protected Overrides Sub OnStop()

        MyBase.OnStop()

        DestroyQueues()

    End Sub

End Class

Friend Module Contacts

    ' USE EXISTS STATEMENT FOR EACH WORD INPUT TO FIND EXISTING LINKED DIRECTORY ENTRIES

    Public Sub ProcessCustomCompany(ByVal sCommand As String, ByRef xValues As dbPacket)
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Call DealError(Err.Description & "  @  Contacts.ProcessCustomContact")
        Resume Next
SkipError:

        Dim i As Integer
        Dim rst As SqlDataReader
        Dim cmd As SqlCommand
        Dim xWordPacket As dbPacket
        Dim xSubPacket As dbPacket

        Dim xFilterCompany As New dbFilter
        Dim xInsertValues As New dbValues

        Dim sWords(1, 0) As String

        Dim sCompany As String
        Dim sContact As String
        Dim sCompanyId As String
        Dim sDeleteIDs As String
        Dim vDirectoryId As Object

        sDeleteIDs = ""
        vDirectoryId = ""
        ' GET DESIRED CHARACTERISTICS
        Select Case sCommand
            Case "PRECREATE", "PRESET"
                ' CREATE DISPLAYNAME AS COMPANY NAME
                ' get company & contact name
                ' build display name
                ' force results back to client

                If Len(xValues.Value("Values\DisplayName")) <> 0 Then Exit Sub

                sCompany = xValues.Value("Values\Company")
                sContact = xValues.Value("Values\Contact")
                sContact = sContact & IIf(Len(sContact) > 0 And Len(sCompany) > 0, ", ", "") & sCompany
                If Len(sContact) = 0 Then
                    sContact = xValues.Value("Values\Address", "Unknown")
                End If
                xValues.Value("Values\DisplayName") = sContact

            Case "PREGET"
                ' turn searched company words into exists conditions

                If xValues.HasSubPacket("Filter\CompanyWord") = False Then Exit Sub

                ' use exists statement for each searched word
                For Each xWordPacket In xValues("Filter\CompanyWord").SubPackets
                    Select Case UCase(xWordPacket.Name)
                        Case "WHO", "WHAT", "WHERE" ' who, what, where
                            ' split @ space
                            Call GetWords(xWordPacket, sWords)
                    End Select
                Next

                sCompany = ""
                For i = 1 To UBound(sWords, 2)
                    sCompany = sCompany & " EXISTS (select id from CompanyWord cw where cw.CompanyId=Company.Id and cw.Word like '" & Replace(sWords(0, i), "'", "''") & "%' and cw.ClassType='" & Replace(Left$(sWords(1, i), 2), "'", "''") & "') and"
                Next
                If Len(sCompany) > 0 Then
                    xValues.Value("Exists") = Left$(sCompany, Len(sCompany) - 3)
                End If

                ' remove filter packets
                xValues.Remove("Filter")

            Case "CREATE", "SET", "DELETE"

                sCompanyId = xValues.Value("Id", xValues.Value("Filter\Id"))

                ' RUN A DISPLAY NAME
                xValues.Value("DisplayName") = GetDisplayName(xValues)
                xValues.Value("Result") = ""

                If sCommand = "DELETE" Then
                    ' remove matching directory entries
                    QuickCommand("Delete", "<Entity>Contact</Entity><Filter><ForeignId>" & System.Security.SecurityElement.Escape(sCompanyId) & "</ForeignId></Filter>", Nothing)

                Else
                    ' split necessary words
                    For Each xSubPacket In xValues.SubPackets
                        Call GetWords(xSubPacket, sWords)
                    Next

                    ' REQUEST DIRECTORY TABLE SET
                    For i = 1 To UBound(sWords, 2)
                        If sWords(1, i) = "WWT" Then
                            sWords(1, i) = "WW"
                            xFilterCompany.Add("Tel", sWords(0, i))
                        End If
                    Next
                    If xFilterCompany.Count > 0 Then
                        xInsertValues.Value("ForeignId") = sCompanyId
                        xInsertValues.Value("Name") = xValues.Value("DisplayName")
                        xInsertValues.Value("ClassType") = "CE"
                        QuickCommand("Set", "<Entity>Contact</Entity>" & xFilterCompany.OuterXml & xInsertValues.OuterXml, Nothing)
                    End If

                End If

                ' FIND EXISTING COMPANY WORDS IN DATABASE
                If sCommand <> "CREATE" And Len(sCompanyId) > 0 Then

                    ' GET WORDS OF THIS COMPANY
                    cmd = New SqlCommand("select * from CompanyWord where CompanyId=cast(@CompanyId as uniqueidentifier)", dbConn)
                    cmd.Parameters.AddWithValue("@CompanyId", sCompanyId)
                    cmd.CommandTimeout = dbCommandTimeout
                    rst = cmd.ExecuteReader
                    If Not rst Is Nothing Then
                        ' for each matched companyword, remove from sWords if it is the same class
                        While rst.Read() = True
                            For i = 1 To UBound(sWords, 2)
                                If Len(sWords(0, i)) <> 0 Then
                                    If sWords(0, i) = rst.Item("Word") And sWords(1, i) = rst.Item("ClassType") Then
                                        sWords(0, i) = ""
                                        Exit For
                                    End If
                                End If
                            Next
                            If i > UBound(sWords, 2) Then
                                sDeleteIDs = sDeleteIDs & "'" & rst.Item("Id").ToString & "',"
                            End If
                        End While
                        rst.Close()
                        If Len(sDeleteIDs) > 0 Then
                            cmd = New SqlCommand("delete from CompanyWord where id in (" & Left$(sDeleteIDs, Len(sDeleteIDs) - 1) & ")", dbConn)
                            cmd.CommandTimeout = dbCommandTimeout
                            i = cmd.ExecuteNonQuery()
                        End If
                    End If
                End If

                If sCommand = "DELETE" Then Exit Sub

                sDeleteIDs = ""
                For i = 1 To UBound(sWords, 2)
                    If Len(sWords(0, i)) > 0 Then
                        sDeleteIDs = sDeleteIDs & "insert into CompanyWord (CompanyId, Word, ClassType) values ('" _
                                & Replace(sCompanyId, "'", "''") & "','" & Replace(Left$(sWords(0, i), 50), "'", "''") & "','" & Replace(sWords(1, i), "'", "''") & "'); "
                    End If
                    If Len(sDeleteIDs) > 1000 Then
                        cmd = New SqlCommand(sDeleteIDs, dbConn)
                        cmd.CommandTimeout = dbCommandTimeout
                        cmd.ExecuteNonQuery()
                        sDeleteIDs = ""
                    End If
                Next

                ' INSERT REMAINING WORDS
                If Len(sDeleteIDs) > 0 Then
                    cmd = New SqlCommand(sDeleteIDs, dbConn)
                    cmd.CommandTimeout = dbCommandTimeout
                    cmd.ExecuteNonQuery()
                End If
        End Select

    End Sub

    Public Sub GetWords(ByVal Packet As dbPacket, ByRef sWords(,) As String)
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Call DealError(Err.Description & "  @  Contacts.GetWords")
        Resume Next
SkipError:

        Dim r As Integer

        Dim sString As String
        Dim xP As dbPacket

        ' SET DEFAULT TO WHAT & WHO
        Dim sClassType As String = "WH"

        Dim sSplit() As String
        Dim sPart As String

        If Packet.Count > 0 Then
            For Each xP In Packet.SubPackets
                GetWords(xP, sWords)
            Next
        Else

            sString = UCase$(Packet.ToString)
            ' GET CLASS BY NAME
            Select Case UCase(Packet.Name)
                Case "ID", "DIRECTORYID"
                    Exit Sub

                Case "WHO", "CONTACT", "NAME", "COMPANY", "DISPLAYNAME"
                    sClassType = "WW"

                Case "PHONE", "PHONE1", "PHONE2", "PHONE3"
                    sClassType = "WWT"           ' WHAT WHO PHONE
                    sString = DigitsOnly(sString, False)

                Case "MOBILETEL", "HOMETEL", "WORKTEL"
                    sClassType = "WWT"           ' WHAT WHO PHONE
                    sString = DigitsOnly(sString, False)

                Case "WHAT", "TYPE"
                    sClassType = "WH"

                Case "WHERE", "ADDRESS", "TOWN", "POSTALCODE", "ZIP", "POSTCODE"
                    sClassType = "WE"

            End Select

            ' ADD EACH NEW WORD OF THIS CLASS
            sSplit = WordsOnly(sString).Split(","c)

            For Each sPart In sSplit
                If Len(sPart) = 0 Then Continue For
                For r = 1 To UBound(sWords, 2)
                    If sWords(0, r) = sPart And sWords(1, r) = sClassType Then Exit For
                Next
                If r > UBound(sWords, 2) Then
                    ReDim Preserve sWords(1, r)
                    sWords(0, r) = sPart
                    sWords(1, r) = sClassType
                End If
            Next

        End If
    End Sub

    Private Function GetDisplayName(ByVal xContact As dbPacket) As String
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Call DealError(Err.Description & "  @  Contacts.GetDisplayName")
        Resume Next
SkipError:

        Dim sContact As String
        Dim sCompany As String

        sContact = xContact.Value("Contact")
        sCompany = xContact.Value("Company")

        If Len(sContact) > 0 And Len(sCompany) > 0 Then
            GetDisplayName = sContact & ", " & sCompany
        ElseIf Len(sContact) > 0 Then
            GetDisplayName = sContact
        Else
            GetDisplayName = sCompany
        End If

    End Function

End Module

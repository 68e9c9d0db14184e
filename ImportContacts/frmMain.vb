' Imports contact records from a chosen source plugin into COMPANY entities on a session server,
' showing each record in a grid. Loading the form fills the plugin list and connects the session.
' Configure creates the selected plugin, runs its configuration and initializes it, which enables
' Sample and Import. Either button clears the grids, sets m_Import and starts the background
' worker. The worker reads records from the plugin, creates or updates companies only in import
' mode, and hands each record to UpdateDisplay, which adds grid rows on the UI thread; an END
' packet stops the plugin and restores the buttons.
Imports UCClient


Public Class frmMain
    ''' <summary>
    ''' Stays Nothing until Configure succeeds, and the Sample and Import buttons that use it are
    ''' only enabled after that.
    ''' </summary>
    Dim m_Plugin As Interfaces.IDeviceContacts = Nothing
    ''' <summary>
    ''' Passed to the plugin's Configure and replaced by the packet it returns, so configuring again
    ''' starts from the last accepted settings.
    ''' </summary>
    Dim m_Config As dbPacket = New dbPacket()

    ''' <summary>
    ''' True for an import run, False for a sample run. It is set before the worker starts and read
    ''' by both the worker and UpdateDisplay.
    ''' </summary>
    Dim m_Import As Boolean = False
    Dim m_Cancel As Boolean = False

    ''' <summary>
    ''' Counts rows added to the grids by UpdateDisplay. It is reset at the start of each run and
    ''' reported in the final status.
    ''' </summary>
    Dim m_Rows As Integer = 0
    Dim m_Server As String = "127.0.0.1"
    Dim gSession As Session = New Session()

    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo HandleError

        ' When the program is started with arguments, the whole argument string replaces the
        ' default server address.
        If Len(Command) > 0 Then
            m_Server = Command()
        End If

        Dim Item As dbPacket

        ' Each entry holds the type to create (Name), the text shown in the list (Description,
        ' chosen through ToStringName) and the assembly file (Filename).
        Item = New dbPacket("", "Name=addinAccess.Access,Description=Microsoft Access,Filename=addinAccess.dll")
        Item.ToStringName = "Description"
        cmbPlugin.Items.Add(Item)

        Item = New dbPacket("", "Name=devOutlook.Device,Description=Microsoft Outlook,Filename=devOutlook.dll")
        Item.ToStringName = "Description"
        cmbPlugin.Items.Add(Item)

        Item = New dbPacket("", "Name=CRMPlugins.NetSuite,Description=NetSuite,Filename=addinCrm.dll")
        Item.ToStringName = "Description"
        cmbPlugin.Items.Add(Item)

        Item = New dbPacket("", "Name=CRMPlugins.SalesForce,Description=SalesForce,Filename=addinCrm.dll")
        Item.ToStringName = "Description"
        cmbPlugin.Items.Add(Item)

        Item = New dbPacket("", "Name=CRMPlugins.Sugar,Description=Sugar CRM,Filename=addinCrm.dll")
        Item.ToStringName = "Description"
        cmbPlugin.Items.Add(Item)

        ' Selecting the first entry means Configure always finds a selected item.
        cmbPlugin.SelectedIndex = 0


        gSession.Connect(m_Server)

        Exit Sub
HandleError:
        ' Errors are passed to DealError, and Resume Next continues with the statement after the
        ' one that failed, so later steps of the load still run.
        DealError(Err.Description & " @ Form_Load")
        Resume Next
    End Sub

    Private Sub btnConfigure_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfigure.Click
        On Error GoTo HandleError

        Dim xPlugin As dbPacket = cmbPlugin.SelectedItem()

        ' Builds the plugin from the assembly file and type name stored in the selected list
        ' entry.
        m_Plugin = CreateNetObjectFrom(xPlugin.Value("Filename", Nothing), xPlugin.Value("Name", Nothing))

        If m_Plugin Is Nothing Then
            SetStatus("Could not load: " & cmbPlugin.Text)
            Exit Sub
        Else
            SetStatus("Loaded: " & cmbPlugin.Text)
        End If

        ' If the plugin reports failure, the form is left unchanged, including the previous
        ' configuration.
        Dim dbRes = m_Plugin.Configure(m_Config)

        If dbRes.Success = False Then
            Exit Sub
        End If
        m_Config = dbRes.Packet

        ' Blocking is forced to "1" in the returned configuration before the plugin is initialized
        ' with it.
        m_Config.Value("Blocking", Nothing) = "1"

        m_Plugin.Initialize(m_Config)

        SetStatus("Configuration set: " & cmbPlugin.Text)
        ' Locks the plugin choice once a configuration has been applied.
        cmbPlugin.Enabled = False

        m_Config = dbRes.Packet
        btnSample.Enabled = True
        btnImport.Enabled = True

        Exit Sub
HandleError:
        DealError(Err.Description & " @ btnConfigure_Click")
        Resume Next
    End Sub

    Public Sub SetStatus(ByVal sText As String)
        On Error GoTo HandleError

        StatusLabel.Text = sText

        Exit Sub
HandleError:
        DealError(Err.Description & " @ SetStatus")
        Resume Next
    End Sub

    Private Sub btnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImport.Click
        On Error GoTo HandleError

        Tabs.SelectedIndex = 1
        ' The same button stops a running import. Its caption reads "Sto&p" while a run is active,
        ' and clicking it asks the plugin to stop its cache. The worker keeps looping only while
        ' CacheRecord succeeds.
        If btnImport.Text = "Sto&p" Then
            btnImport.Text = "Im&port"
            m_Plugin.CacheStop()
            Exit Sub
        End If

        ' Columns are cleared as well as rows because UpdateDisplay builds the columns again from
        ' each record's fields.
        grdSample.Rows.Clear()
        grdSample.Columns.Clear()

        grdAdd.Rows.Clear()
        grdAdd.Columns.Clear()

        grdUpdate.Rows.Clear()
        grdUpdate.Columns.Clear()

        grdReject.Rows.Clear()
        grdReject.Columns.Clear()

        ' UpdateDisplay turns these buttons back on when it receives the END packet.
        btnConfigure.Enabled = False
        btnSample.Enabled = False
        btnImport.Text = "Sto&p"

        ' The mode must be set before RunWorkerAsync so that the worker and UpdateDisplay see it.
        m_Import = True
        m_Rows = 0
        BackgroundWorker1.RunWorkerAsync()
        Exit Sub

HandleError:
        DealError(Err.Description & " @ btnImport_Click")
        Resume Next
    End Sub

    Private Sub btnSample_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSample.Click
        On Error GoTo HandleError

        Tabs.SelectedIndex = 0

        ' Same toggle as Import, using the "&Stop" and "&Start" captions.
        If btnSample.Text = "&Stop" Then
            btnSample.Text = "&Start"
            m_Plugin.CacheStop()
            Exit Sub
        End If

        grdSample.Rows.Clear()
        grdSample.Columns.Clear()

        btnConfigure.Enabled = False
        btnImport.Enabled = False
        btnSample.Text = "&Stop"
        m_Import = False
        m_Rows = 0

        BackgroundWorker1.RunWorkerAsync()

        Exit Sub
HandleError:
        DealError(Err.Description & " @ btnSample_Click")
        Resume Next
    End Sub

    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        On Error GoTo HandleError

        ' Opens the plugin's record stream for contacts. On failure, an END packet with its own
        ' status is still sent so the buttons are restored.
        Dim dbRes As dbResult = m_Plugin.CacheStart("contact")

        If dbRes.Success = False Then
            MsgBox("Could not import contacts: " & dbRes.ErrorText)
            UpdateDisplay(New dbValues("Command=END,Status=Could not import contacts"))
            Exit Sub
        End If

        Dim xVals As dbPacket
        Dim sCompany As String, sContact As String
        Dim bExists As Boolean
        Dim bSuccess As Boolean
        Dim nRows As Integer
        nRows = 0

        dbRes = m_Plugin.CacheRecord()
        While dbRes.Success
            xVals = dbRes.Packet

            ' Contact falls back to ContactName and Company falls back to CompanyName when the
            ' first field is absent.
            sContact = xVals.Value("Contact", xVals.Value("ContactName", Nothing))
            sCompany = xVals.Value("Company", xVals.Value("CompanyName", Nothing))

            ' A "(Unknown)" placeholder, compared in any case, counts as an empty name.
            If UCase(sContact) = "(UNKNOWN)" Then
                sContact = ""
            End If

            If UCase(sCompany) = "(UNKNOWN)" Then
                sCompany = ""
            End If


            ' Example: contact "Jo Smith" with company "Acme" gives "Jo Smith, Acme". Only "Acme"
            ' gives "Acme".
            If Len(sContact) > 0 And Len(sCompany) > 0 Then
                xVals.Value("DisplayName", Nothing) = sContact & ", " & sCompany
            ElseIf Len(sContact) > 0 Then
                xVals.Value("DisplayName", Nothing) = sContact
            ElseIf Len(sCompany) > 0 Then
                xVals.Value("DisplayName", Nothing) = sCompany
            End If

            ' A record with neither name is skipped without being displayed or counted. The next
            ' record is fetched before Continue, or the loop would not advance.
            If Len(xVals.Value("DisplayName", Nothing)) = 0 Then
                dbRes = m_Plugin.CacheRecord()
                Continue While
            End If

            ' Runs after DisplayName is built, so the name lookups above still use the source
            ' field names.
            RenameContactVars(xVals)

            bSuccess = False
            bExists = False

            ' Looks up a company by DisplayName, fetching only Id. The company counts as existing
            ' when the first entity found has a non-empty Id.
            dbRes = gSession.dbGet("COMPANY", New dbFilter("DisplayName", xVals.Value("DisplayName", Nothing)), New UCClient.dbFields("Id"))
            If dbRes.Success Then
                bExists = Len(dbRes.FirstEntity.Value("Id", Nothing)) > 0
            End If

            If (bExists = False) Then
                ' Clearing Id keeps the source's value out of the new company.
                xVals.Value("Id", Nothing) = ""
                ' Only import mode writes. In sample mode dbRes still holds the lookup result, so
                ' bSuccess takes the lookup's success.
                If m_Import Then dbRes = gSession.dbCreate("COMPANY", xVals.XmlElement(""))
                bSuccess = dbRes.Success
            Else
                ' An existing company is updated by its Id with the record's values (Set leaves the
                ' Id itself alone). In sample mode bSuccess again takes the lookup's success.
                Dim xSet As New dbValues : xSet.Merge(xVals, False)
                If m_Import Then dbRes = gSession.dbSet("COMPANY", New dbFilter("Id", dbRes.FirstEntity.Value("Id", Nothing)), xSet)
                bSuccess = dbRes.Success
            End If

            ' The Command value tells UpdateDisplay which grid receives the row: Add, Update or
            ' Reject.
            xVals.Value("Result", Nothing) = ""
            If bSuccess Then
                If bExists Then
                    xVals.Value("Command", Nothing) = "Update"
                Else
                    xVals.Value("Command", Nothing) = "Add"
                End If
            Else
                xVals.Value("Command", Nothing) = "Reject"
            End If

            ' UpdateDisplay uses Invoke, so this call waits until the row is shown before the
            ' worker reads the next record.
            UpdateDisplay(xVals)
            nRows = nRows + 1

            ' Sample mode ends once 25 rows have been shown. The END packet carries its
            ' own status text.
            If m_Import = False And nRows >= 25 Then
                UpdateDisplay(New dbValues("Command=END,Status=25 sample rows displayed"))
                Exit Sub
            End If

            dbRes = m_Plugin.CacheRecord()
        End While

        ' Sent once CacheRecord stops succeeding. With no Status field, UpdateDisplay shows its
        ' default finish text.
        UpdateDisplay(New dbValues("Command=END"))
        Exit Sub

HandleError:
        DealError(Err.Description & " @ BackgroundWorker1_DoWork")
        ' An error inside a record resumes at the next statement, so the loop carries on with the
        ' same variables.
        Resume Next
    End Sub

    Delegate Sub Delegate_UpdateDisplay(ByVal state As Object)
    ''' <summary>
    ''' Called from the worker thread. It marshals itself onto the UI thread, then either ends the
    ''' run or adds one grid row built from the packet's fields.
    ''' </summary>
    Public Sub UpdateDisplay(ByVal state As Object)
        On Error GoTo HandleError

        If Me.InvokeRequired Then
            ' Invoke blocks the worker until this call has finished on the UI thread.
            Me.Invoke(New Delegate_UpdateDisplay(AddressOf UpdateDisplay), state)
        Else
            Dim res As dbPacket = state
            Dim grdRows As DataGridView = Nothing

            If res.Value("command", Nothing) = "END" Then
                m_Plugin.CacheStop()
                btnImport.Text = "Im&port"
                btnSample.Text = "&Start"
                btnConfigure.Enabled = True
                btnSample.Enabled = True
                btnImport.Enabled = True

                ' Uses the packet's Status when present. Otherwise it builds text such as
                ' "Finished - 12 records processed" from m_Rows.
                StatusLabel.Text = res.Value("Status", "Finished - " & m_Rows & " records processed")
                Exit Sub
            Else
                ' In sample mode every record goes to grdSample. The "Proposed action" column is
                ' added first, so it sits at index 0.
                If m_Import = False Then
                    grdRows = grdSample
                    If grdRows.Columns("Command") Is Nothing Then
                        Dim grdColumn As DataGridViewTextBoxColumn = New DataGridViewTextBoxColumn()
                        grdColumn.HeaderText = "Proposed action"
                        grdColumn.Name = "Command"
                        grdRows.Columns.Add(grdColumn)
                    End If
                Else
                    ' In import mode the Command value picks the grid. Only the reject grid gets
                    ' an extra first column, headed "Reason".
                    If res.Value("command", Nothing) = "Add" Then
                        grdRows = grdAdd
                    ElseIf res.Value("command", Nothing) = "Update" Then
                        grdRows = grdUpdate
                    ElseIf res.Value("command", Nothing) = "Reject" Then
                        grdRows = grdReject

                        If grdRows.Columns("Command") Is Nothing Then
                            Dim grdColumn As DataGridViewTextBoxColumn = New DataGridViewTextBoxColumn()
                            grdColumn.HeaderText = "Reason"
                            grdColumn.Name = "Command"
                            grdRows.Columns.Add(grdColumn)
                        End If
                    End If
                End If

                Dim grdRow As DataGridViewRow = New DataGridViewRow()


                Dim sVal As String
                ' Creates one cell for each column the grid already has. Fields with no column yet
                ' get a cell appended below.
                grdRow.CreateCells(grdRows)

                If m_Import = False Then
                    ' Shows the proposed action, for example "Add" or "Update", in column 0.
                    grdRow.Cells(0).Value = Proper(res.Value("Command", Nothing), False)
                Else
                    If res.Value("command", Nothing) = "Reject" Then
                        ' The reason is the Description field, falling back to ErrorCode.
                        grdRow.Cells(0).Value = Proper(res.Value("Description", res.Value("ErrorCode", Nothing)), False)
                    End If
                End If

                res.Value("Command", Nothing) = ""

                REM Fields
                Dim xFields As dbPacket
                Dim xValues As dbPacket
                Dim xValue As dbPacket


                ' Flattens each field to text. A leaf field gives its own text, and a field with
                ' children joins their texts with ", ". For example, children "A" and "B" give "A,
                ' B". The Left call removes the trailing ", ".
                For Each xFields In res.SubPackets
                    If xFields.HasSubPacket("") Then
                        sVal = ""

                        For Each xValues In xFields.SubPackets
                            If xValues.HasSubPacket("") Then
                                sVal = ""

                                For Each xValue In xValues.SubPackets
                                    sVal = sVal & xValue.InnerText & ", "
                                Next

                                sVal = Strings.Left(sVal, Len(sVal) - 2)
                            Else
                                sVal = sVal & xValues.InnerText & ", "
                            End If
                        Next

                        sVal = Strings.Left(sVal, Len(sVal) - 2)
                    Else
                        sVal = xFields.InnerText
                    End If

                    ' A field name not yet in the grid adds a column, and the new cell is appended
                    ' at that column's index. Rows added earlier show an empty cell in it.
                    If grdRows.Columns(xFields.Name) Is Nothing Then
                        Dim grdColumn As DataGridViewTextBoxColumn = New DataGridViewTextBoxColumn()
                        grdColumn.HeaderText = xFields.Name
                        grdColumn.Name = xFields.Name
                        grdRows.Columns.Add(grdColumn)

                        Dim grdCell As DataGridViewTextBoxCell = New DataGridViewTextBoxCell()
                        grdCell.Value = sVal
                        grdRow.Cells.Add(grdCell)
                    Else
                        grdRow.Cells(grdRows.Columns(xFields.Name).Index).Value = sVal
                    End If
                Next

                grdRows.Rows.Add(grdRow)

                ' Only displayed records are counted; END packets are not.
                m_Rows = m_Rows + 1
                StatusLabel.Text = m_Rows & " processed"
            End If
        End If

        Exit Sub

HandleError:
        DealError(Err.Description & " @ UpdateDisplay")
        Resume Next
    End Sub

    ''' <summary>
    ''' Renames source field names, matched in any case, to the names written to the server. It
    ''' recurses into nested packets first, so child fields are renamed before their parent.
    ''' </summary>
    Sub RenameContactVars(ByRef xVals As dbPacket)
        On Error GoTo HandleError

        'Recursive
        Dim xValue As dbPacket
        Dim sNewName As String
        For Each xValue In xVals.SubPackets
            If xValue.HasSubPacket("") Then
                RenameContactVars(xValue)
            End If

            sNewName = ""

            ' Example: "PHONE 2" becomes "Phone2" and "City" becomes "Town". Both "Business" and
            ' "Phone" map to Phone1, and both "Mobile" and "Phone 2" map to Phone2.
            Select Case UCase(xValue.Name)
                Case "CITY"
                    sNewName = "Town"
                Case "DEFAULT"
                    sNewName = "Main"
                Case "COMPANYNAME"
                    sNewName = "Company"
                Case "CONTACTNAME"
                    sNewName = "Contact"
                Case "PHONE"
                    sNewName = "Phone1"
                Case "PHONE 2"
                    sNewName = "Phone2"
                Case "PHONE 3"
                    sNewName = "Phone3"
                Case "BUSINESS"
                    sNewName = "Phone1"
                Case "MOBILE"
                    sNewName = "Phone2"
            End Select

            ' Names that do not match any case are left unchanged.
            If Len(sNewName) > 0 Then
                xValue.Rename(sNewName)
            End If

        Next


        Exit Sub

HandleError:
        DealError(Err.Description & " @ RenameContactVars")
        Resume Next
    End Sub


End Class

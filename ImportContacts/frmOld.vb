Option Strict Off
Option Explicit On
Public Class frmOld
    Public Delegate Sub Delegate_UpdateDisplay(ByVal state As Object) 'Delegate used for UpdateDisplay

	Dim dlg As New OpenFileDialog
    Dim dbConn As New System.Data.OleDb.OleDbConnection
    Dim cmd As System.Data.OleDb.OleDbCommand
    Dim rdr As System.Data.OleDb.OleDbDataReader
    Dim sess As New UCClient.Session


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        End
    End Sub
    Private Sub frmOutput_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        sess.Connect("127.0.0.1")

        If Not sess.Connected Then
            MsgBox("Can't connect to server: 127.0.0.1")
            End
        End If


        dlg.Title = "Select the Contacts.Mdb to import"
        If dlg.ShowDialog = DialogResult.Cancel Then
            End
        End If

        dbConn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dlg.FileName & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;"

        Me.BackgroundWorker1.RunWorkerAsync()

    End Sub

    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        Dim i As Integer
        Dim sOptions As String
        Dim sValue As String
        Dim sName As String
        Dim Entity As UCClient.dbValues
        Dim bSuccess As Boolean
        Dim bExists As Boolean
        Dim Result As UCClient.dbResult

        Dim sContact As String
        Dim sCompany As String = ""

        dbConn.Open()
        cmd = New OleDb.OleDbCommand("select * from Contacts", dbConn)

        rdr = cmd.ExecuteReader()

        Do While rdr.Read()

            sOptions = ""
            sOptions = rdr("Options").ToString

            Entity = New UCClient.dbValues

            i = 1
            Do
                sName = ""
                sValue = GetVar(sOptions, i, sName)

                If Len(sName) = 0 Then Exit Do

                sName = NewName(sName, sValue)

                If Len(sValue) > 0 Then Entity.Value(sName) = sValue

                i = i + 1
            Loop While i <= 50

            sContact = Trim(Entity("ContactName", Entity("Contact")))
            sCompany = Trim(Entity("CompanyName", Entity("Company")))

            If UCase(sContact) = "(UNKNOWN)" Then sContact = ""
            If UCase(sCompany) = "(UNKNOWN)" Then sCompany = ""

            If Len(sContact) > 0 And Len(sCompany) > 0 Then
                Entity.Value("DisplayName") = sContact & ", " & sCompany

            ElseIf Len(sContact) > 0 Then
                Entity.Value("DisplayName") = sContact

            ElseIf Len(sCompany) > 0 Then
                Entity.Value("DisplayName") = sCompany

            End If

            If Len(Entity("DisplayName")) > 0 Then
                Entity.Value("CompanyName") = ""
                Entity.Value("ContactName") = ""
                Entity.Value("Company") = sCompany
                Entity.Value("Contact") = sContact

                bSuccess = False

                bExists = False
                Result = sess.dbGet("COMPANY", New UCClient.dbFilter("DisplayName", Entity("DisplayName")), New UCClient.dbFields("Id"))
                If Result.Success Then bExists = Len(Result.FirstEntity("Id")) > 0
                If Not bExists Then
                    Entity.Value("Id") = ""

                    Result = sess.dbCreate("COMPANY", Entity)
                    bSuccess = Result.Success
                End If


                Entity.Value("Success") = IIf(bSuccess, "1", "0")

                UpdateDisplay(Entity)

            End If


        Loop

        UpdateDisplay(New UCClient.dbValues("End=1"))

    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ' Runs after the last record or a failure: the file is released, and a failure is shown
        If Not rdr Is Nothing Then rdr.Close()
        dbConn.Close()
        If Not e.Error Is Nothing Then MsgBox("Could not import contacts: " & e.Error.Message)
    End Sub

    Public Function NewName(ByVal sName As String, ByRef sValue As String) As String

        Dim bIsPhone As Boolean = False

        Dim sInSection As String
        Dim s As String

        s = UCase(sName)

        If s = "NAME" Then Return "ContactName"
        If s = "COMPANY" Then Return "CompanyName"
        If s = "ADDRESS" Or s = "ADDRESS1" Then Return "Address\Main\Street"
        If s = "ADDRESS2" Then Return "Address\Main\Street2"

        If s = "ADDRESST" Or s = "TOWN" Then Return "Address\Main\Town"
        If s = "ADDRESSP" Or s = "POSTCODE" Then Return "Address\Main\Zip"


        If s = "WEB" Or s = "NOTES" Then Return sName

        If s = "MAINTEL" Then
            ' Will be phone1 unless something bigger is coming
            bIsPhone = True
            sInSection = "Telephone\Phone1"

        ElseIf s = "MOBILE" Then
            bIsPhone = True
            sInSection = "Telephone\MobileTel"

        ElseIf s = "BUSINESS" Then
            bIsPhone = True
            sInSection = "Telephone\WorkTel"

        ElseIf s = "BUSINESS2" Then
            bIsPhone = True
            sInSection = "Telephone\Phone3"


        ElseIf s = "HOME" Then
            bIsPhone = True
            sInSection = "Telephone\HomeTel"

        ElseIf s = "PHONE1" Then
            bIsPhone = True
            sInSection = "Telephone\Phone1"

        ElseIf s = "PHONE2" Then
            bIsPhone = True
            sInSection = "Telephone\Phone2"

        ElseIf s = "PHONE3" Then
            bIsPhone = True
            sInSection = "Telephone\Phone3"

        Else
            Return sName

        End If

        If Len(sValue) = 0 Then
        End If

        Return sInSection

    End Function
    Public Sub UpdateDisplay(ByVal state As Object)


        ' This function is called upon by thread to update the GUI in a thread safe manner
        ' =============================================================================
        If Me.InvokeRequired Then

            Me.Invoke(New Delegate_UpdateDisplay(AddressOf UpdateDisplay), state)

        Else

            ' ================== Do the updating of the interface in a thread safe manner ======== 

            Dim Entity As UCClient.dbPacket = CType(state, UCClient.dbPacket)

            Dim bSuccess As Boolean = Entity("Success") = "1"
            If Entity("End") = "1" Then
                Button1.Text = "Close"
            Else


                lblRecord.Text = Val(lblRecord.Text) + 1
                If bSuccess Then
                    lblImported.Text = Val(lblImported.Text) + 1
                    lblName.Text = Entity("DisplayName")
                Else

                    lblDuplicates.Text = Val(lblDuplicates.Text) + 1

                End If
            End If

        End If
    End Sub
    Function GetVar(ByVal rd As String, ByVal Var As Object, Optional ByRef DefOrName As String = "") As String


        Dim StrVal As String
        Dim holder As String = ""
        Dim pos As Long
        Dim length As Long
        Dim value As String
        Dim cseq As String
        Dim j As Integer
        Dim k As Integer


        '====================================================================
        ' For easy calling of function - just give name as a string
        ' NOTE - cannot call GetVar(Text1) because Text1 is an object
        ' in this case - use GetVar(Text1.Text)
        '====================================================================

        StrVal = Var & ""

        '====================================================================
        ' Not string then assume Integer
        '====================================================================

        If VarType(Var) = vbInteger Then

            '====================================================================
            ' Get Integer count of variable we want
            '====================================================================

            k = Var

            '====================================================================
            ' Throw away characters until we find the one we want
            '====================================================================

            For pos = 1 To Len(rd)

                If Mid(rd, pos, 1) = "{" Then
                    j = j + 1
                    If j = 1 Then
                        k = k - 1
                    End If
                    If k <= 0 Then Exit For

                ElseIf Mid(rd, pos, 1) = "}" Then
                    j = j - 1

                End If

            Next pos

            '====================================================================
            ' If the Integer variable is not present just return an empty string
            '====================================================================

            If pos > Len(rd) Then
                GetVar = ""
                DefOrName = ""
                Exit Function
            End If

            '====================================================================
            ' Find start of variable name
            '====================================================================

            StrVal = Mid(rd, pos + 1, 60)

            If InStr(StrVal & "(", "(") < InStr(StrVal & "=", "=") Then
                StrVal = Mid(StrVal, 1, InStr(StrVal & "(", "(") - 1)
            Else
                StrVal = Mid(StrVal, 1, InStr(StrVal & "=", "=") - 1)
            End If

            DefOrName = StrVal

        End If


        '====================================================================
        ' Look for type identifier, assume string
        '====================================================================

        pos = InStr(1, rd, "{" & UCase(StrVal) & "(", CompareMethod.Text)

        If pos > 0 Then
            '====================================================================
            ' If we find it then pick up the next 10 characters to establish length
            '====================================================================

            cseq = Mid(rd, pos + Len(StrVal) + 2, 10)

            length = Val(cseq)

            If length <> 0 Then
                value = "S"
            Else
                value = Mid(cseq, 1, 1)
                length = Val(Mid(cseq, 2))

            End If

            cseq = Mid(rd, pos + Len(StrVal) + InStr(cseq & "=", "=") + 2, length)

            Select Case value
                Case "D"
                    holder = CStr(CDate(cseq))
                Case "N"
                    holder = CStr(Val(cseq))
                Case Else
                    holder = cseq
            End Select

        Else

            '====================================================================
            ' String of type String
            '====================================================================

            pos = InStr(1, rd, "{" & UCase(StrVal) & "=", CompareMethod.Text)

            If pos > 0 Then
                cseq = Mid(rd, pos + Len(StrVal) + 2)
                holder = Mid(cseq, 1, InStr(cseq & "}", "}") - 1)
            ElseIf VarType(Var) <> vbInteger Then
                If VarType(DefOrName) <> VariantType.Error Then holder = DefOrName

            End If

        End If

        '====================================================================
        ' Return string found between braces to calling routine
        '====================================================================

        GetVar = holder

        Exit Function

    End Function

End Class

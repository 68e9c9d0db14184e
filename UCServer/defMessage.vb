Partial Class defMessage
    Inherits defBase

    Public Overrides Function ProcessOther(ByRef Msg As QueueMessage) As Response
        On Error GoTo ErrHandler

        Dim oResponse As Response
        Dim oNewMsg As QueueMessage
        Dim sUserId As String
        Dim sMessageId As String
        Dim sFolderId As String
        Dim sDestination As String
        Dim sDestinations() As String
        Dim sDest As String
        Dim oMessage As dbEntity
        Dim nSend As Integer
        Dim nNoSend As Integer

        ' The acting user comes from the TCP session, not from the message. It decides whose
        ' folders are used.
        sUserId = Msg.m_TcpSession.m_Session("UserId")
        'Operations:
        'CREATEANDSEND - create message and add to outbox
        'SETANDSEND - amend draft message properties and add to outbox
        'SEND - sends a draft message without amending it

        Select Case Msg("Command", "", True)
            Case "CREATEANDSEND"
                ' The creator is forced to the session user before the create runs.
                Msg.Packet.Value("Values\CreateUserId") = sUserId
                oResponse = ProcessCreate(Msg)
                If oResponse.Result <> "SUCCESS" Then
                    ProcessOther = oResponse
                    Exit Function
                End If

                ' Sending is done by calling ProcessOther again with a Send command for the new
                ' Id. The new message shares the original TCP session, so Send resolves the same
                ' user's Sent folder.
                oNewMsg = New QueueMessage("<Packet><Command>Send</Command><Id>" & oResponse.Packet.Value("Id") & "</Id></Packet>")
                oNewMsg.m_TcpSession = Msg.m_TcpSession
                ProcessOther = ProcessOther(oNewMsg)

                Exit Function

            Case "SETANDSEND"

                oResponse = ProcessSet(Msg)
                ' The message Id is read from Id, falling back to Filter\Id. It is read before the
                ' result check but is only used after a successful set.
                sMessageId = Msg("Id", Msg("Filter\Id", Nothing))
                If oResponse.Result <> "SUCCESS" Then
                    ProcessOther = oResponse
                    Exit Function
                End If
                ' The Id is escaped because it is placed inside hand-built XML.
                oNewMsg = New QueueMessage("<Packet><Command>Send</Command><Id>" & System.Security.SecurityElement.Escape(sMessageId) & "</Id></Packet>")
                oNewMsg.m_TcpSession = Msg.m_TcpSession
                ProcessOther = ProcessOther(oNewMsg)
                Exit Function

            Case "SEND"
                sMessageId = Msg("Id", Nothing)

                sFolderId = GetFolderId(sUserId, "FS")

                '2]Move to sent folder
                oNewMsg = New QueueMessage("<Packet><Id>" & System.Security.SecurityElement.Escape(sMessageId) & "</Id><Values><FolderId>" & sFolderId & "</FolderId></Values></Packet>")

                ' The message is moved to the user's Sent folder and stamped as sent before any
                ' delivery is tried. This stays in place even if every destination fails.
                oNewMsg.Packet.Value("Values\Sent") = Now
                ProcessSet(oNewMsg)

                ' The entity is reloaded after the update, so SendMessage sees the stored
                ' Destination and the new folder.
                oMessage = gDefMessage.GetEntity(sMessageId)

                sDestination = oMessage.Value("Destination", "")

                ' Destinations are separated by semicolons, and entries that are blank after
                ' trimming are ignored. For example, "a; ;b" gives two delivery attempts.
                sDestinations = sDestination.Split(";"c)

                For Each sDest In sDestinations
                    sDest = Trim(sDest)
                    If Len(sDest) > 0 Then
                        If SendMessage(sDest, oMessage) Then
                            nSend += 1
                        Else
                            nNoSend += 1
                        End If
                    End If
                Next

                ' A single failed destination makes the whole send fail, even if others were
                ' delivered. No non-blank destination at all gives MISSINGPARAMETER.
                If nNoSend > 0 Then
                    Return New Response("FAILURE", "NODESTINATION")
                ElseIf nSend > 0 Then
                    Return New Response("SUCCESS")
                Else
                    Return New Response("FAILURE", "MISSINGPARAMETER")
                End If

            Case Else
                Return New Response("FAILURE", "COMMANDNOTSUPPORTED")
        End Select

        Return New Response("SUCCESS")
ErrHandler:
        DealError(Err.Description & "  @  defMessage.ProcessOther")
        ' After an error is reported, execution resumes at the statement after the one that
        ' failed.
        Resume Next
    End Function

    '--------------------------------------------------------------------------
    Public Overrides Sub ProcessCustom(sCommand As String, ByRef Msg As QueueMessage)
        On Error GoTo ErrHandler

        ' PRECREATE fills defaults before a message is stored. Created is always overwritten,
        ' while the other fields are set only when the caller left them out.
        If sCommand = "PRECREATE" Then
            Msg.Packet.Value("Values\Created") = Now

            If Not Msg.Packet.HasValue("Values\ThreadMessageId") Then
                ' Without a supplied ThreadMessageId, the message gets a fresh GUID and so starts
                ' its own thread.
                Msg.Packet.Value("Values\ThreadMessageId") = GetGuid()
            End If

            If Not Msg.Packet.HasValue("Values\Unread") Then
                Msg.Packet.Value("Values\Unread") = 0
            End If

            If Not Msg.Packet.HasValue("Values\ClassType") Then
                Msg.Packet.Value("Values\ClassType") = "MT"
            End If

            ' The draft folder is only chosen when the session has a user. Without one, FolderId
            ' stays unset. In that case CreateUserId is overwritten with the session user, but
            ' UserId is only filled when absent.
            If Not Msg.Packet.HasValue("Values\FolderId") Then
                Dim sUserId As String
                Dim sFolderId As String

                sUserId = Msg.m_TcpSession.m_Session("UserId")
                'If the session has a user, put the message in the user's draft folder
                If Len(sUserId) > 0 Then
                    sFolderId = GetFolderId(sUserId, "FD")
                    Msg.Packet.Value("Values\CreateUserId") = sUserId
                    If Not Msg.Packet.HasValue("Values\UserId") Then
                        Msg.Packet.Value("Values\UserId") = sUserId
                    End If
                    Msg.Packet.Value("Values\FolderId") = sFolderId
                End If
            End If
        End If

        Exit Sub
ErrHandler:
        DealError(Err.Description & "  @  defMessage.ProcessCustom")
        Resume Next
    End Sub

    '--------------------------------------------------------------------------
    Private Function GetFolderId(sUserId As String, sClassType As String)
        On Error GoTo ErrHandler

        Dim oFolder As dbEntity
        Dim oNewMsg As QueueMessage
        Dim oResponse As Response
        Dim sFolderName As String

        ' An existing folder is looked up by user and class type, so each user gets one folder per
        ' class type.
        oFolder = gDefFolder.GetEntity("UserId", sUserId, "ClassType", sClassType)

        If oFolder IsNot Nothing Then
            Return oFolder.Id
        End If

        '2]Create the user's folder
        Select Case UCase(sClassType)
            Case "FI"
                sFolderName = "Inbox"
            Case "FS"
                sFolderName = "Sent"
            Case "FD"
                sFolderName = "Draft"
            Case "FX"
                sFolderName = "Deleted"
            Case Else
                sFolderName = QT("Unknown")
        End Select

        oNewMsg = New QueueMessage("<Packet><Values><UserId>" & sUserId & "</UserId><ClassType>" & sClassType & "</ClassType><Name>" & sFolderName & "</Name></Values></Packet>")
        ' The folder is created through the folder definition's own create path. The new Id comes
        ' from its response, or an empty string if the response has none.
        oResponse = gDefFolder.ProcessCreate(oNewMsg)
        Return oResponse.Packet.Value("Id", "")

ErrHandler:
        DealError(Err.Description & "  @  defMessage.GetFolderId")
        Resume Next
    End Function

End Class

Partial Class defLive
    Inherits defBase

    Public Overrides Sub Init()

    End Sub

    '--------------------------------------------------------------------------
    Public Overrides Sub PreProcessGet(Msg As QueueMessage)
        On Error GoTo ErrHandler

        MyBase.PreProcessGet(Msg)

        ' Only the CONNECTION and CALL definitions get connection-based filtering; every other
        ' definition keeps the filter as the base class left it.
        If Name <> "CONNECTION" And Name <> "CALL" Then
            Exit Sub
        End If

        With Msg
            ' A request that carries NoPolicy keeps its filter untouched, and no Exists value is
            ' written for it.
            If .HasValue("NoPolicy") Then
                Exit Sub
            End If
        End With

        Dim oFilter As dbPacket
        oFilter = Msg.SubPacket("Filter")

        Dim sAsUser As String

        sAsUser = Msg.Packet.Value("AsUser", "")

        Dim sExists As String
        Dim sClassType As String
        Dim sContactTel As String
        Dim sUserIds As String
        Dim sDeviceIds As String
        Dim sNotUserIds As String
        Dim sNotDeviceIds As String

        sContactTel = ""
        sExists = ""
        sClassType = ""

        sUserIds = ""
        sDeviceIds = ""
        sNotUserIds = ""
        sNotDeviceIds = ""

        If Len(sUserIds) > 0 And Len(sDeviceIds) > 0 Then
            sUserIds = " and ( Connection.UserId in (" & Left(sUserIds, Len(sUserIds) - 2) & ")"
            sDeviceIds = " or Connection.DeviceId in (" & Left(sDeviceIds, Len(sDeviceIds) - 2) & ") )"

        ElseIf Len(sUserIds) > 0 Then
            sUserIds = " and Connection.UserId in (" & Left(sUserIds, Len(sUserIds) - 2) & ")"

        ElseIf Len(sDeviceIds) > 0 Then
            sDeviceIds = " and Connection.DeviceId in (" & Left(sDeviceIds, Len(sDeviceIds) - 2) & ")"
        End If

        If Len(sNotUserIds) > 0 Then
            sNotUserIds = " and Connection.UserId not in (" & Left(sNotUserIds, Len(sNotUserIds) - 2) & ")"
        End If

        If Len(sNotDeviceIds) > 0 Then
            sNotDeviceIds = " and Connection.DeviceId not in (" & Left(sNotDeviceIds, Len(sNotDeviceIds) - 2) & ")"
        End If

        If Len(sUserIds & sDeviceIds & sNotUserIds & sNotDeviceIds) > 0 Then
            sExists = " AND " & IIf(Name = "CALL", " EXISTS (SELECT * FROM CONNECTION WHERE CALL.ID = CONNECTION.CALLID ", "(") & sUserIds & sDeviceIds & sNotUserIds & sNotDeviceIds

            If UCase(Left(sExists, 10)) = " AND ( AND" Then
                sExists = " AND (" & Mid(sExists, 11)
            End If

        End If

        Dim oCondition As dbPacket
        Dim oElement As dbPacket
        Dim oClone As dbPacket
        Dim i As Integer
        Dim j As Integer

        sUserIds = ""
        sDeviceIds = ""
        i = 1
        ' The filter is walked by index because elements are removed inside the loop. After each
        ' removal, i is stepped back so that the element which slides into the freed slot is still
        ' visited. For example, with [ContactTel, X], ContactTel is replaced and the filter
        ' becomes [X, Condition]; i drops to 0, then returns to 1 and lands on X.
        While i <= oFilter.Count
            oElement = oFilter.Item(i)
            If UCase(oElement.Name) = "CONTACTTEL" Then
                ' A ContactTel filter becomes an Or condition on CallerTel and CalledTel. It is
                ' appended at the end under the name Condition, so the loop does not match it
                ' again.
                oCondition = New dbPacket("Condition")
                oCondition.Attribute("Operator") = "Or"
                oClone = oElement.Clone("CallerTel")
                oCondition.Append(oClone)
                oClone = oElement.Clone("CalledTel")
                oCondition.Append(oClone)
                oFilter.Append(oCondition)
                oFilter.Remove(oElement)
                i -= 1

            ElseIf UCase(oElement.Name) = "CONDITION.OR" Then
                j = 1
                While j <= oElement.Count

                    oCondition = oElement.Item(j)
                    If UCase(oCondition.Name) = "CONNECTION.USERID" Then
                        ' A value is skipped when its quoted, escaped form is already in the list.
                        ' Each value is stored as 'value', with a trailing comma and space.
                        If InStr(sUserIds, "'" & SqlText(oCondition.InnerText)) = 0 Then
                            sUserIds = sUserIds & "'" & SqlText(oCondition.InnerText) & "', "
                        End If
                        oElement.Remove(oCondition)
                    ElseIf UCase(oCondition.Name) = "CONNECTION.DEVICEID" Then
                        If InStr(sDeviceIds, "'" & SqlText(oCondition.InnerText)) = 0 Then
                            sDeviceIds = sDeviceIds & "'" & SqlText(oCondition.InnerText) & "', "
                        End If
                        oElement.Remove(oCondition)
                    Else
                        j += 1
                    End If
                End While

            ElseIf UCase(oElement.Name) = "CONNECTION" Then
                j = 1
                While j <= oElement.Count
                    oCondition = oElement.Item(j)

                    Select Case UCase(oCondition.Name)
                        Case "USERID"
                            If InStr(sUserIds, "'" & SqlText(oCondition.InnerText)) = 0 Then
                                sUserIds = sUserIds & "'" & SqlText(oCondition.InnerText) & "', "
                            End If
                            oElement.Remove(oCondition)

                        Case "DEVICEID"
                            If InStr(sDeviceIds, "'" & SqlText(oCondition.InnerText)) = 0 Then
                                sDeviceIds = sDeviceIds & "'" & SqlText(oCondition.InnerText) & "', "
                            End If
                            oElement.Remove(oCondition)

                        Case "CLASSTYPE"
                            ' If several ClassType children appear, only the last one is kept.
                            sClassType = oCondition.InnerText
                            oElement.Remove(oCondition)

                        Case "CONTACTTEL"
                            ' A comma-separated list is turned into quoted SQL values, and only
                            ' the last ContactTel child is kept. For example, 123,456 becomes
                            ' '123','456', and the trailing ", " is cut off later.
                            sContactTel = "'" & Replace(SqlText(oCondition.InnerText), ",", "','") & "', "
                            oElement.Remove(oCondition)

                        Case Else
                            j += 1
                    End Select
                End While
                oFilter.Remove(oElement)
                i -= 1
            End If

            i += 1
        End While

        If Len(sUserIds) > 0 Then
            ' Left(..., Len - 2) strips the trailing ", " left by the collection loop. For
            ' example, "'u1', 'u2', " becomes "'u1', 'u2'". Each list is joined with "and", so
            ' user, device and telephone conditions must all hold.
            sUserIds = " and Connection.UserId in (" & Left(sUserIds, Len(sUserIds) - 2) & ") "
        End If

        If Len(sDeviceIds) > 0 Then
            sDeviceIds = " and Connection.DeviceId in (" & Left(sDeviceIds, Len(sDeviceIds) - 2) & ") "
        End If

        If Len(sContactTel) > 0 Then
            sContactTel = " and Connection.ContactTel in (" & Left(sContactTel, Len(sContactTel) - 2) & ") "
        End If

        If Len(sUserIds & sDeviceIds & sContactTel) > 0 Then
            If Len(sExists) = 0 Then
                ' For CALL, the conditions go inside an EXISTS subquery that is correlated on
                ' CALL.ID = CONNECTION.CALLID. For CONNECTION, they go inside a plain parenthesis.
                sExists = " AND " & IIf(Name = "CALL", " EXISTS (SELECT * FROM CONNECTION WHERE CALL.ID = CONNECTION.CALLID ", "(") & sUserIds & sDeviceIds & sContactTel
                ' With the plain parenthesis, the text starts " AND ( and Connection...". Dropping
                ' the first 10 characters and re-adding " AND (" removes the "and" that would
                ' otherwise follow the open bracket. The CALL text starts " AND  EXISTS", so it
                ' never matches.
                If UCase(Left(sExists, 10)) = " AND ( AND" Then sExists = " AND (" & Mid(sExists, 11)
            Else
                sExists = sExists & sUserIds & sDeviceIds & sContactTel
            End If
            ' ClassType only narrows the subquery when at least one user, device or telephone
            ' condition was found. On its own it is dropped.
            If Len(sClassType) > 0 Then
                sExists = sExists & " AND CONNECTION.CLASSTYPE = '" & SqlText(sClassType) & "' "
            End If
        End If
        If Len(sExists) > 0 Then
            ' This closes the bracket opened by either "(" or "EXISTS (".
            sExists = sExists & ") "
        End If

        'Add the search conditions to the parameters
        Msg.Packet.Value("Exists") = sExists

        'Limit search to external calls
        If Name = "CALL" Then
            ' A value the caller supplied for External or Recorded wins. Otherwise the stored
            ' setting is used, with an empty default.
            oFilter.Value("External") = oFilter.Value("External", GetSetting("External", ""))
            oFilter.Value("Recorded") = oFilter.Value("Recorded", GetSetting("Recorded", ""))
        End If

        Exit Sub
ErrHandler:
        DealError(Err.Description & "  @  defLive.PreProcessGet")
        ' After an error is reported, execution resumes at the statement after the one that
        ' failed.
        Resume Next
    End Sub

    '--------------------------------------------------------------------------
    Private Shared Function SqlText(sValue As String) As String
        ' Doubling single quotes lets a value sit inside a SQL string literal. For example, O'Neil
        ' becomes O''Neil.
        Return Replace(sValue, "'", "''")
    End Function

End Class

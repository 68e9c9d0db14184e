Class dbEntityArray
    ''' <summary>
    ''' Entities keyed by their Id. Every member here locks on this dictionary itself, so other code
    ''' in the assembly that reaches it through Friend access should take the same lock.
    ''' </summary>
    Friend m_Dictionary As New Dictionary(Of String, dbEntity)
    ''' <summary>
    ''' Stored in upper case and handed to each entity this array creates.
    ''' </summary>
    Private m_Type As String

    ''' <summary>
    ''' A null reader leaves the array empty. Otherwise each row becomes an entity and goes through
    ''' Add, so rows that share an Id merge into one entry.
    ''' </summary>
    Sub New(ByVal sType As String, ByVal rdr As SqlClient.SqlDataReader)
        m_Type = UCase(sType)
        If rdr Is Nothing Then Exit Sub

        Dim it As dbEntity
        Do While rdr.Read
            it = New dbEntity(m_Type, rdr)
            Add(it)
        Loop
    End Sub

    Public ReadOnly Property Count()
        Get
            On Error GoTo ErrorHandler
            Count = m_Dictionary.Count

            Exit Property
ErrorHandler:
            DealError(Err.Description & "  @  dbEntityArray.Count")
            Resume Next
        End Get
    End Property

    ''' <summary>
    ''' When the Id is already present, the newcomer's XML overwrites the stored entity's XML. The
    ''' caller's reference is then switched to the stored instance, so the caller and the dictionary
    ''' end up holding the same object for that Id.
    ''' </summary>
    Public Sub Add(ByRef _Entity As dbEntity)
        On Error GoTo ErrorHandler

        SyncLock m_Dictionary
            If m_Dictionary.ContainsKey(_Entity.Id) = True Then
                m_Dictionary.Item(_Entity.Id).XmlElement("") = _Entity.XmlElement("")
                _Entity = m_Dictionary.Item(_Entity.Id)
            Else
                m_Dictionary.Add(_Entity.Id, _Entity)
            End If
        End SyncLock

        Return

ErrorHandler:
        DealError(Err.Description & "  @  dbEntityArray.Add")
        Resume Next
    End Sub

    Public Function AddNew(Optional sId As String = "", Optional ByVal xValues As dbPacket = Nothing) As dbEntity
        On Error GoTo ErrorHandler

        AddNew = New dbEntity(m_Type, xValues)

        ' An empty sId falls back to a fresh GUID from GetGuid, so the entity always enters Add
        ' with a non-empty key.
        AddNew.Item("Id", Nothing) = IIf(Len(sId) > 0, sId, GetGuid(False))
        ' Add takes its argument ByRef, so if the Id clashes with an existing one, the return
        ' value becomes the stored entity rather than the one built above.
        Add(AddNew)
        Exit Function

ErrorHandler:
        DealError(Err.Description & "  @  dbEntityArray.AddNew")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the stored instance itself, not a copy, or Nothing when the Id is absent.
    ''' </summary>
    Public Function GetEntity(ByVal sId As String) As dbEntity
        Try
            SyncLock m_Dictionary
                If m_Dictionary.ContainsKey(sId) Then
                    GetEntity = m_Dictionary(sId)
                End If
            End SyncLock

        Catch notfound As Collections.Generic.KeyNotFoundException
            'THIS IS NOT AN ERROR
        Catch ex As Exception
            DealError(ex.Message & "  @  dbEntityArray.GetEntity")
        End Try
    End Function

    ''' <summary>
    ''' Scans in dictionary order and returns a clone of the first entity that passes the filter, so
    ''' changes to the result do not reach the stored entity.
    ''' </summary>
    Public Function GetEntity(ByVal xFilter As dbPacket) As dbEntity
        Try
            SyncLock m_Dictionary
                For Each it As dbEntity In m_Dictionary.Values
                    If it.TestFilter(xFilter, False) Then
                        Return it.Clone
                    End If
                Next
            End SyncLock
            Return Nothing

        Catch notfound As Collections.Generic.KeyNotFoundException
            'THIS IS NOT AN ERROR
        Catch ex As Exception
            DealError(ex.Message & "  @  dbEntityArray.GetEntity2")
        End Try
    End Function

    ''' <summary>
    ''' True only when an entry with that exact Id existed and was removed.
    ''' </summary>
    Public Function Remove(ByVal sId As String) As Boolean
        On Error GoTo ErrorHandler

        Dim bRemoved As Boolean = False

        SyncLock m_Dictionary
            If m_Dictionary.ContainsKey(sId) Then
                m_Dictionary.Remove(sId)
                bRemoved = True
            End If
        End SyncLock

        Return bRemoved
ErrorHandler:
        DealError(Err.Description & "  @  dbEntityArray.Remove")
        Resume Next
    End Function

    ''' <summary>
    ''' A missing Id yields an empty string, not sDefault; sDefault only reaches the entity's Item
    ''' lookup when the Id exists. With ToUpper set, a stored "abc" comes back as "ABC".
    ''' </summary>
    Public Function GetValue(ByVal sId As String, ByRef sValName As String, ByVal sDefault As String, Optional ToUpper As Boolean = False) As String
        On Error GoTo ErrorHandler

        GetValue = ""

        SyncLock m_Dictionary
            If m_Dictionary.ContainsKey(sId) Then
                If ToUpper Then
                    GetValue = UCase(m_Dictionary(sId).Item(sValName, sDefault))
                Else
                    GetValue = m_Dictionary(sId).Item(sValName, sDefault)
                End If
            End If
        End SyncLock

        Return GetValue
ErrorHandler:
        DealError(Err.Description & "  @  dbEntityArray.GetValue")
        Resume Next
    End Function

    ''' <summary>
    ''' Same lookup, but with no default and no case change; a missing Id still gives an empty
    ''' string.
    ''' </summary>
    Public Function GetValue(ByVal sId As String, ByRef sValName As String) As Object
        On Error GoTo ErrorHandler

        GetValue = ""

        SyncLock m_Dictionary
            If m_Dictionary.ContainsKey(sId) Then
                GetValue = m_Dictionary(sId).Item(sValName, Nothing)
            End If
        End SyncLock

        Return GetValue
ErrorHandler:
        DealError(Err.Description & "  @  dbEntityArray.GetValue")
        Resume Next
    End Function

    ''' <summary>
    ''' Gives the same result as the Id overload of GetEntity, written in the error-handler style.
    ''' </summary>
    Public Function GetItem(ByVal sId As String) As dbEntity
        On Error GoTo ErrorHandler

        GetItem = Nothing

        SyncLock m_Dictionary
            If m_Dictionary.ContainsKey(sId) Then
                GetItem = m_Dictionary(sId)
            End If
        End SyncLock
        Exit Function

ErrorHandler:
        DealError(Err.Description & "  @  dbEntityArray.GetItem")
        Resume Next
    End Function

    ''' <summary>
    ''' Unlike the filter overload of GetEntity, this hands back the stored instance itself, so
    ''' callers edit the live entry. Returns Nothing if no entity passes.
    ''' </summary>
    Public Function GetItem(ByVal xFilter As dbPacket) As dbEntity
        Try
            GetItem = Nothing

            SyncLock m_Dictionary
                For Each it As dbEntity In m_Dictionary.Values
                    If it.TestFilter(xFilter, False) Then
                        Return it
                    End If
                Next
            End SyncLock

        Catch notfound As Collections.Generic.KeyNotFoundException
            'THIS IS NOT AN ERROR
        Catch ex As Exception
            DealError(ex.Message & "  @  dbEntityArray.GetItem2")
        End Try
    End Function
End Class

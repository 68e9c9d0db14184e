''' <summary>
''' Snapshots of the cache: the entities that meet a filter, with the named fields, sorted and
''' paged.
''' </summary>
Partial Class dbEntityArray

	' sFields "Id,Name" ("" for all), sSort "Name" or "Name Desc", iStart 1-based.
	Public Function GetEntities(ByVal xFilter As dbPacket, ByVal sFields As String, ByVal sSort As String, ByVal iStart As Integer, ByVal iCount As Integer) As dbPacket
		Dim aFound As New List(Of dbEntity)
		Dim xEntities As New dbPacket("Entities")
		Dim xFields As New dbPacket("Fields", sFields)
		Dim sSortField As String = Trim(Left(sSort & " ", InStr(sSort & " ", " ") - 1))
		Dim bDescending As Boolean = (InStr(sSort, " desc", CompareMethod.Text) > 0)

		On Error GoTo ErrorHandler
		SyncLock m_Dictionary
			For Each it As dbEntity In m_Dictionary.Values
				If it.TestFilter(xFilter, False) Then aFound.Add(it)
			Next
			If Len(sSortField) > 0 Then
				' Insertion sort keeps equal entries in dictionary order
				For i As Integer = 1 To aFound.Count - 1
					Dim oThis As dbEntity = aFound(i)
					Dim j As Integer = i - 1
					While j >= 0 AndAlso IIf(bDescending, -1, 1) * StrComp(aFound(j)(sSortField, "") & "", oThis(sSortField, "") & "", CompareMethod.Text) > 0
						aFound(j + 1) = aFound(j)
						j -= 1
					End While
					aFound(j + 1) = oThis
				Next
			End If
			For i As Integer = Math.Max(iStart, 1) - 1 To Math.Min(aFound.Count, Math.Max(iStart, 1) - 1 + iCount) - 1
				Dim xValues As dbPacket = Monitor.EntityValues(aFound(i), xFields)
				xValues.Rename(m_Type)
				xEntities.Append(xValues)
			Next
		End SyncLock
		Return xEntities

ErrorHandler:
		DealError(Err.Description & "  @  dbEntityArray.GetEntities")
		Resume Next
	End Function
End Class

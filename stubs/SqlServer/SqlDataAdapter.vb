' Stands in for SQL Server's client (System.Data.SqlClient.SqlDataAdapter and SqlCommandBuilder),
' over SQLite. Fill reads a select into the DataSet's table "Table" with typed columns; the
' builder's DELETE is keyed on the base table's primary key; Update runs it for each deleted row.
Namespace Global.System.Data.SqlClient

	Public Class SqlDataAdapter
		Friend SelectCommand As SqlCommand
		Public Property DeleteCommand As SqlCommand

		Public Sub New(sSql As String, oConn As SqlConnection)
			SelectCommand = New SqlCommand(sSql, oConn)
		End Sub

		Public Function Fill(oDs As DataSet) As Integer
			Dim oTable As New DataTable("Table")
			Dim oReader As SqlDataReader = SelectCommand.ExecuteReader()
			Dim aValues() As Object
			Dim oType As Type
			Try
				While oReader.Read()
					If oTable.Columns.Count = 0 Then
						For i As Integer = 0 To oReader.FieldCount - 1
							oTable.Columns.Add(oReader.GetName(i), TSqlToSqlite.ClrType(oReader.DeclType(i)))
						Next
					End If
					ReDim aValues(oReader.FieldCount - 1)
					For i As Integer = 0 To aValues.Length - 1
						aValues(i) = oReader.GetValue(i)
						oType = oTable.Columns(i).DataType
						If oType IsNot GetType(Object) AndAlso Not IsDBNull(aValues(i)) AndAlso aValues(i).GetType() IsNot oType Then aValues(i) = DBNull.Value
					Next
					oTable.Rows.Add(aValues)
				End While
				If oTable.Columns.Count = 0 Then
					For i As Integer = 0 To oReader.FieldCount - 1
						oTable.Columns.Add(oReader.GetName(i), TSqlToSqlite.ClrType(oReader.DeclType(i)))
					Next
				End If
			Finally
				oReader.Close()
			End Try
			oTable.AcceptChanges()
			oDs.Tables.Add(oTable)
			Return oTable.Rows.Count
		End Function

		' Runs the DeleteCommand for each deleted row of "Table", with the row's original values.
		Public Function Update(oDs As DataSet) As Integer
			Dim iCount As Integer = 0
			For Each oRow As DataRow In oDs.Tables("Table").Rows
				If oRow.RowState <> DataRowState.Deleted Then Continue For
				For Each oParam As SqlParameter In DeleteCommand.Parameters.Items
					oParam.Value = oRow(oParam.SourceColumn, DataRowVersion.Original)
				Next
				If DeleteCommand.ExecuteNonQuery() = 0 Then
					Throw New DBConcurrencyException("Concurrency violation: the DeleteCommand affected 0 of the expected 1 records.")
				End If
				iCount += 1
			Next
			oDs.AcceptChanges()
			Return iCount
		End Function

		Public Sub Dispose()
		End Sub
	End Class

	Public Class SqlCommandBuilder
		Private m_Adapter As SqlDataAdapter

		Public Sub New(oAdapter As SqlDataAdapter)
			m_Adapter = oAdapter
		End Sub

		' DELETE FROM [T] WHERE (([Key] = @p1) AND …) for the select's base table.
		Public Function GetDeleteCommand() As SqlCommand
			Dim oSelect As SqlCommand = m_Adapter.SelectCommand
			Dim sTable As String = TSqlToSqlite.BaseTable(oSelect.CommandText)
			Dim aKey As List(Of String)
			Dim oLite As Global.Microsoft.Data.Sqlite.SqliteConnection = oSelect.Connection.OpenSqlite()
			Try
				aKey = TSqlToSqlite.PrimaryKey(oLite, sTable)
			Finally
				oLite.Dispose()
			End Try
			If aKey.Count = 0 Then
				Throw New InvalidOperationException("Dynamic SQL generation for the DeleteCommand is not supported against a SelectCommand that does not return any key column information.")
			End If
			Dim oDelete As New SqlCommand("", oSelect.Connection)
			Dim aWhere As New List(Of String)
			For i As Integer = 0 To aKey.Count - 1
				aWhere.Add("([" & aKey(i).Replace("]", "]]") & "] = @p" & (i + 1) & ")")
				oDelete.Parameters.AddWithValue("@p" & (i + 1), Nothing).SourceColumn = aKey(i)
			Next
			oDelete.CommandText = "DELETE FROM [" & sTable.Replace("]", "]]") & "] WHERE (" & String.Join(" AND ", aWhere) & ")"
			Return oDelete
		End Function

		Public Sub Dispose()
		End Sub
	End Class

End Namespace

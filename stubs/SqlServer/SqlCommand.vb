' Stands in for SQL Server's client (System.Data.SqlClient.SqlCommand), over SQLite.
' The T-SQL text is turned into SQLite's dialect (TSqlToSqlite.vb) and run on a SQLite
' connection opened for this one execution; a reader keeps it until it is closed.
Namespace Global.System.Data.SqlClient

	Public Class SqlCommand
		Public Property CommandText As String = ""
		Public Property Connection As SqlConnection
		Public Property CommandTimeout As Integer = 30
		Public ReadOnly Property Parameters As New SqlParameterCollection

		Public Sub New()
		End Sub

		Public Sub New(sSql As String, oConn As SqlConnection)
			CommandText = sSql
			Connection = oConn
		End Sub

		Public Function ExecuteReader() As SqlDataReader
			Dim oLite As Global.Microsoft.Data.Sqlite.SqliteConnection = Nothing
			Dim oCmd As Global.Microsoft.Data.Sqlite.SqliteCommand = Prepare(oLite)
			Try
				If oCmd Is Nothing Then Return New SqlDataReader(oLite, Nothing, Nothing)
				Return New SqlDataReader(oLite, oCmd, oCmd.ExecuteReader())
			Catch
				If oCmd IsNot Nothing Then oCmd.Dispose()
				oLite.Dispose()
				Throw
			End Try
		End Function

		Public Function ExecuteNonQuery() As Integer
			Dim oLite As Global.Microsoft.Data.Sqlite.SqliteConnection = Nothing
			Dim oCmd As Global.Microsoft.Data.Sqlite.SqliteCommand = Prepare(oLite)
			Try
				If oCmd Is Nothing Then Return -1
				Return oCmd.ExecuteNonQuery()
			Finally
				If oCmd IsNot Nothing Then oCmd.Dispose()
				oLite.Dispose()
			End Try
		End Function

		' The first column of the first row, typed like a reader's value; Nothing when no row comes back.
		Public Function ExecuteScalar() As Object
			Dim oReader As SqlDataReader = ExecuteReader()
			Try
				If oReader.FieldCount > 0 AndAlso oReader.Read() Then Return oReader.GetValue(0)
				Return Nothing
			Finally
				oReader.Close()
			End Try
		End Function

		Public Sub Dispose()
		End Sub

		' Opens the SQLite connection, translates the text (doing CREATE DATABASE on the folder)
		' and binds the parameters. Nothing when no statement is left to run.
		Private Function Prepare(ByRef oLite As Global.Microsoft.Data.Sqlite.SqliteConnection) As Global.Microsoft.Data.Sqlite.SqliteCommand
			If Connection Is Nothing Then Throw New InvalidOperationException("Connection property has not been initialized.")
			oLite = Connection.OpenSqlite()
			Try
				Dim sSql As String = TSqlToSqlite.Translate(CommandText, Connection, oLite)
				If sSql = "" Then Return Nothing
				Dim oCmd As Global.Microsoft.Data.Sqlite.SqliteCommand = oLite.CreateCommand()
				oCmd.CommandText = sSql
				oCmd.CommandTimeout = CommandTimeout
				For Each oParam As SqlParameter In Parameters.Items
					oCmd.Parameters.AddWithValue(oParam.ParameterName, TSqlToSqlite.ToSqlite(oParam.Value))
				Next
				Return oCmd
			Catch
				oLite.Dispose()
				Throw
			End Try
		End Function
	End Class

End Namespace

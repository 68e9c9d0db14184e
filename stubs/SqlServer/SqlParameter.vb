' Stands in for SQL Server's client (System.Data.SqlClient.SqlParameter and
' SqlParameterCollection), over SQLite: @name parameters are bound by name on the SQLite command.
Namespace Global.System.Data.SqlClient

	Public Class SqlParameter
		Public Property ParameterName As String
		Public Property Value As Object
		' The row column whose original value an adapter's DELETE binds here.
		Friend SourceColumn As String
	End Class

	Public Class SqlParameterCollection
		Friend ReadOnly Items As New List(Of SqlParameter)

		Public Function AddWithValue(sName As String, oValue As Object) As SqlParameter
			Dim oParam As New SqlParameter With {.ParameterName = sName, .Value = oValue}
			Items.Add(oParam)
			Return oParam
		End Function
	End Class

End Namespace

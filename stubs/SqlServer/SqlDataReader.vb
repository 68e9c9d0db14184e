' Stands in for SQL Server's client (System.Data.SqlClient.SqlDataReader), over SQLite.
' Values come back typed by the column's declared type, as SQL Server gives them: uniqueidentifier
' as Guid, datetime as DateTime, bit as Boolean, int as Int32 (see TSqlToSqlite.FromSqlite).
' Closing the reader closes the SQLite connection its command opened.
Namespace Global.System.Data.SqlClient

	Public Class SqlDataReader
		Private m_Lite As Global.Microsoft.Data.Sqlite.SqliteConnection
		Private m_Cmd As Global.Microsoft.Data.Sqlite.SqliteCommand
		Private m_Reader As Global.Microsoft.Data.Sqlite.SqliteDataReader
		Private m_Decl() As String

		Friend Sub New(oLite As Global.Microsoft.Data.Sqlite.SqliteConnection, oCmd As Global.Microsoft.Data.Sqlite.SqliteCommand, oReader As Global.Microsoft.Data.Sqlite.SqliteDataReader)
			m_Lite = oLite
			m_Cmd = oCmd
			m_Reader = oReader
		End Sub

		Public Function Read() As Boolean
			Return m_Reader IsNot Nothing AndAlso m_Reader.Read()
		End Function

		Public ReadOnly Property HasRows As Boolean
			Get
				Return m_Reader IsNot Nothing AndAlso m_Reader.HasRows
			End Get
		End Property

		Public ReadOnly Property FieldCount As Integer
			Get
				If m_Reader Is Nothing Then Return 0
				Return m_Reader.FieldCount
			End Get
		End Property

		Public Function GetName(i As Integer) As String
			Return m_Reader.GetName(i)
		End Function

		Public Function GetValue(i As Integer) As Object
			Return TSqlToSqlite.FromSqlite(m_Reader.GetValue(i), DeclType(i))
		End Function

		Default Public ReadOnly Property Item(i As Integer) As Object
			Get
				Return GetValue(i)
			End Get
		End Property

		Default Public ReadOnly Property Item(sName As String) As Object
			Get
				Return GetValue(m_Reader.GetOrdinal(sName))
			End Get
		End Property

		Public Sub Close()
			If m_Reader IsNot Nothing Then m_Reader.Dispose()
			If m_Cmd IsNot Nothing Then m_Cmd.Dispose()
			If m_Lite IsNot Nothing Then m_Lite.Dispose()
			m_Reader = Nothing
			m_Cmd = Nothing
			m_Lite = Nothing
		End Sub

		' The declared type of a column ("" for an expression), lower case and without its size.
		Friend Function DeclType(i As Integer) As String
			If m_Decl Is Nothing Then
				ReDim m_Decl(m_Reader.FieldCount - 1)
				For x As Integer = 0 To m_Decl.Length - 1
					m_Decl(x) = TSqlToSqlite.DeclaredType(m_Reader, x)
				Next
			End If
			Return m_Decl(i)
		End Function
	End Class

End Namespace

' Stands in for SQL Server's client (System.Data.SqlClient.SqlConnection), over SQLite.
' Server= names a folder (the Machine\DbInstance setting); each database is the SQLite file
' <folder>/<name>.db in it. "Master" is the folder itself: it lists (sys.databases) and creates
' (CREATE DATABASE) the databases. Each command opens a SQLite connection of its own, so one
' SqlConnection serves commands from several threads at once.
Namespace Global.System.Data.SqlClient

	Public Class SqlConnection
		Public Property ConnectionString As String = ""
		Private m_State As Global.System.Data.ConnectionState = Global.System.Data.ConnectionState.Closed
		Friend Folder As String = ""
		Friend DatabaseName As String = ""
		Private m_File As String

		Public ReadOnly Property State As Global.System.Data.ConnectionState
			Get
				Return m_State
			End Get
		End Property

		Public Sub Open()
			Dim sPart As String
			Dim iEq As Integer
			For Each sPart In ConnectionString.Split(";"c)
				iEq = sPart.IndexOf("="c)
				If iEq < 0 Then Continue For
				Select Case sPart.Substring(0, iEq).Trim().ToUpperInvariant()
					Case "SERVER", "DATA SOURCE"
						Folder = sPart.Substring(iEq + 1).Trim().Replace("\"c, Global.System.IO.Path.DirectorySeparatorChar)
					Case "DATABASE", "INITIAL CATALOG"
						DatabaseName = sPart.Substring(iEq + 1).Trim()
				End Select
			Next
			If Folder = "" Then Throw New InvalidOperationException("The ConnectionString property has not been initialized.")
			Global.System.IO.Directory.CreateDirectory(Folder)
			m_File = If(IsMaster, Nothing, FindFile(DatabaseName))
			If Not IsMaster AndAlso m_File Is Nothing Then
				Throw New InvalidOperationException("Cannot open database """ & DatabaseName & """ requested by the login. The login failed.")
			End If
			m_State = Global.System.Data.ConnectionState.Open
		End Sub

		Public Sub Close()
			m_State = Global.System.Data.ConnectionState.Closed
		End Sub

		Friend ReadOnly Property IsMaster As Boolean
			Get
				Return DatabaseName = "" OrElse String.Equals(DatabaseName, "master", StringComparison.OrdinalIgnoreCase)
			End Get
		End Property

		' The file of a database in this folder, matched without regard to case; Nothing if none.
		Friend Function FindFile(sName As String) As String
			For Each sFile As String In Global.System.IO.Directory.GetFiles(Folder, "*.db")
				If String.Equals(Global.System.IO.Path.GetFileNameWithoutExtension(sFile), sName, StringComparison.OrdinalIgnoreCase) Then Return sFile
			Next
			Return Nothing
		End Function

		' Names of the databases in the folder (with master), for sys.databases.
		Friend Function DatabaseNames() As List(Of String)
			Dim aNames As New List(Of String) From {"master"}
			For Each sFile As String In Global.System.IO.Directory.GetFiles(Folder, "*.db")
				aNames.Add(Global.System.IO.Path.GetFileNameWithoutExtension(sFile))
			Next
			Return aNames
		End Function

		' CREATE DATABASE: a new SQLite file, in WAL mode so that readers and a writer overlap.
		Friend Sub CreateDatabase(sName As String)
			If FindFile(sName) IsNot Nothing Then Throw New InvalidOperationException("Database '" & sName & "' already exists. Choose a different database name.")
			Using oLite As New Global.Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & Global.System.IO.Path.Combine(Folder, sName & ".db") & ";Mode=ReadWriteCreate;Pooling=False")
				oLite.Open()
				Using oCmd As Global.Microsoft.Data.Sqlite.SqliteCommand = oLite.CreateCommand()
					oCmd.CommandText = "PRAGMA journal_mode=WAL"
					oCmd.ExecuteNonQuery()
				End Using
			End Using
		End Sub

		' A SQLite connection of its own for one command; master is an empty in-memory database.
		Friend Function OpenSqlite() As Global.Microsoft.Data.Sqlite.SqliteConnection
			If m_State <> Global.System.Data.ConnectionState.Open Then Throw New InvalidOperationException("The connection's current state is closed.")
			Dim oLite As Global.Microsoft.Data.Sqlite.SqliteConnection
			If IsMaster Then
				oLite = New Global.Microsoft.Data.Sqlite.SqliteConnection("Data Source=:memory:")
			Else
				oLite = New Global.Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & m_File & ";Mode=ReadWrite;Pooling=False")
			End If
			oLite.Open()
			Return oLite
		End Function
	End Class

End Namespace

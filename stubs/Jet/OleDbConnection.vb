' Stand-in for System.Data.OleDb.OleDbConnection with the Microsoft Jet 4.0 (Access) provider,
' which Mono does not have. A "Jet database" file here is a plain SQL script (CREATE TABLE and
' INSERT statements). Open loads it into an in-memory SQLite database, and the commands of this
' connection run against that copy; nothing is written back to the file.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection

        Public Property ConnectionString As String = ""

        ' The SQLite copy of the file; Nothing until Open has loaded it.
        Friend Db As Global.Microsoft.Data.Sqlite.SqliteConnection

        Public ReadOnly Property State As Global.System.Data.ConnectionState
            Get
                If Db Is Nothing Then Return Global.System.Data.ConnectionState.Closed
                Return Global.System.Data.ConnectionState.Open
            End Get
        End Property

        Public Sub Open()
            ' A missing file throws "Could not find file '…'", as Jet does.
            Dim sScript As String = Global.System.IO.File.ReadAllText(DataSource())
            Dim oDb As New Global.Microsoft.Data.Sqlite.SqliteConnection("Data Source=:memory:")
            oDb.Open()
            Using oCmd As Global.Microsoft.Data.Sqlite.SqliteCommand = oDb.CreateCommand()
                oCmd.CommandText = TextWithoutCase(sScript)
                oCmd.ExecuteNonQuery()
            End Using
            Db = oDb
        End Sub

        Public Sub Close()
            If Db IsNot Nothing Then Db.Dispose()
            Db = Nothing
        End Sub

        ''' <summary>
        ''' The file named by the "Data Source" key. The other keys (Provider, the Jet password)
        ''' have nothing to do on a plain script.
        ''' </summary>
        Private Function DataSource() As String
            For Each sPart As String In ConnectionString.Split(";"c)
                Dim i As Integer = sPart.IndexOf("="c)
                If i > 0 AndAlso String.Equals(sPart.Substring(0, i).Trim(), "Data Source", Global.System.StringComparison.OrdinalIgnoreCase) Then
                    Return sPart.Substring(i + 1).Trim()
                End If
            Next
            Throw New Global.System.ArgumentException("The connection string names no Data Source.")
        End Function

        ''' <summary>
        ''' Jet compares text without regard to case; SQLite does so only for columns declared
        ''' COLLATE NOCASE, so each text column of a CREATE TABLE gets it. For example
        ''' "Title TEXT(50)" becomes "Title TEXT(50) COLLATE NOCASE".
        ''' </summary>
        Private Shared Function TextWithoutCase(ByVal sScript As String) As String
            Const Options As Global.System.Text.RegularExpressions.RegexOptions = Global.System.Text.RegularExpressions.RegexOptions.IgnoreCase
            Return Global.System.Text.RegularExpressions.Regex.Replace(sScript, "CREATE\s+TABLE[^;]*",
                Function(m As Global.System.Text.RegularExpressions.Match) Global.System.Text.RegularExpressions.Regex.Replace(m.Value,
                    "([(,]\s*(?:\[[^\]]*\]|\w+)\s+(?:TEXT|MEMO|CHAR|VARCHAR)\b(?:\s*\(\s*\d+\s*\))?)", "$1 COLLATE NOCASE", Options), Options)
        End Function

    End Class

End Namespace

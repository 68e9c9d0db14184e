' Stands in for SQL Server's client (System.Data.SqlClient), over SQLite: this part turns the
' T-SQL that the server emits into SQLite's dialect, and SQLite's values into SQL Server's types.
'  - [brackets] -> "quotes"; N'text' -> 'text'; comments dropped
'  - CREATE DATABASE x [ON (...) LOG ON (...)] -> a new file in the folder; sys.databases -> a temp table
'  - CREATE TABLE: text and uniqueidentifier columns compare without regard to case (COLLATE NOCASE);
'    (max) sizes dropped
'  - TOP n -> LIMIT n; CAST(x AS uniqueidentifier|datetime|smalldatetime|int|varchar...);
'    CONVERT(char(n), d, 111); NEWID(); + between strings -> ||
'  - literals: GUIDs to lower case without braces, yyyy/MM/dd[ HH:mm:ss] to yyyy-MM-dd HH:mm:ss,
'    'TRUE'/'FALSE' bound to a bit column to 1/0
Namespace Global.System.Data.SqlClient

	Friend Module TSqlToSqlite

		' A token: S string literal, I identifier, W word, N number, O operator or punctuation, R SQLite text.
		Private Class Tok
			Public Kind As Char
			Public Text As String
			Public IsText As Boolean        ' R text that yields a string (for + concatenation)
			Public Sub New(cKind As Char, sText As String, Optional bIsText As Boolean = False)
				Kind = cKind
				Text = sText
				IsText = bIsText
			End Sub
			Public Function Is_(sText As String) As Boolean
				Return (Kind = "W"c OrElse Kind = "O"c) AndAlso String.Equals(Text, sText, StringComparison.OrdinalIgnoreCase)
			End Function
		End Class

		Private ReadOnly GuidText As New Global.System.Text.RegularExpressions.Regex("^\{?[0-9a-fA-F]{8}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{12}\}?$")
		Private ReadOnly DateText As New Global.System.Text.RegularExpressions.Regex("^\d{4}[/-]\d{1,2}[/-]\d{1,2}( \d{1,2}:\d{1,2}(:\d{1,2})?)?$")
		Private ReadOnly DateForms() As String = {"yyyy/M/d H:m:s", "yyyy/M/d H:m", "yyyy/M/d", "yyyy-M-d H:m:s", "yyyy-M-d H:m", "yyyy-M-d"}
		Private Const NewIdSql As String = "(lower(hex(randomblob(4)))||'-'||lower(hex(randomblob(2)))||'-4'||substr(lower(hex(randomblob(2))),2)||'-'||substr('89ab',1+abs(random())%4,1)||substr(lower(hex(randomblob(2))),2)||'-'||lower(hex(randomblob(6))))"
		Private ReadOnly TextTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname", "uniqueidentifier"}
		Private ReadOnly Compares As New HashSet(Of String) From {"=", "<>", "!="}
		Private ReadOnly PlusBreaks As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
			"(", ")", ",", "=", "<>", "!=", "<", ">", "<=", ">=", "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "ON", "AS", "WHEN",
			"THEN", "ELSE", "END", "CASE", "BY", "HAVING", "SET", "VALUES", "IN", "LIKE", "IS", "INTO", "JOIN", "UNION"}
		Private ReadOnly BitColumns As New Dictionary(Of String, KeyValuePair(Of Long, HashSet(Of String)))

		' The whole batch as SQLite text ("" when nothing is left to run).
		Friend Function Translate(sSql As String, oConn As SqlConnection, oLite As Global.Microsoft.Data.Sqlite.SqliteConnection) As String
			Dim aOut As New List(Of String)
			Dim aStmt As New List(Of Tok)
			Dim aAll As List(Of Tok) = Tokenize(sSql)
			aAll.Add(New Tok("O"c, ";"))
			For Each oTok As Tok In aAll
				If Not oTok.Is_(";") Then
					aStmt.Add(oTok)
					Continue For
				End If
				If aStmt.Count = 0 Then Continue For
				If aStmt.Count > 2 AndAlso aStmt(0).Is_("CREATE") AndAlso aStmt(1).Is_("DATABASE") Then
					oConn.CreateDatabase(aStmt(2).Text)
				Else
					aOut.Add(Rewrite(aStmt, oConn, oLite))
				End If
				aStmt = New List(Of Tok)
			Next
			Return String.Join(";" & vbLf, aOut)
		End Function

		' A parameter's value as SQLite takes it.
		Friend Function ToSqlite(oValue As Object) As Object
			If oValue Is Nothing OrElse IsDBNull(oValue) Then Return DBNull.Value
			If TypeOf oValue Is Guid Then Return oValue.ToString()
			If TypeOf oValue Is Date Then Return CDate(oValue).ToString("yyyy-MM-dd HH:mm:ss", Global.System.Globalization.CultureInfo.InvariantCulture)
			If TypeOf oValue Is Boolean Then Return If(CBool(oValue), 1, 0)
			If TypeOf oValue Is String Then Return NormalLiteral(CStr(oValue))
			Return oValue
		End Function

		' A stored value typed as SQL Server types its column (sDecl from DeclaredType).
		Friend Function FromSqlite(oValue As Object, sDecl As String) As Object
			If oValue Is Nothing OrElse IsDBNull(oValue) Then Return DBNull.Value
			Dim sText As String = TryCast(oValue, String)
			Select Case sDecl
				Case "uniqueidentifier"
					Dim gValue As Guid
					If sText IsNot Nothing AndAlso Guid.TryParse(sText, gValue) Then Return gValue
				Case "datetime", "smalldatetime", "datetime2", "date"
					Dim dValue As Date
					If sText IsNot Nothing AndAlso sText.Length = 0 Then Return New Date(1900, 1, 1)
					If Date.TryParse(sText.Replace("/"c, "-"c), Global.System.Globalization.CultureInfo.InvariantCulture, Global.System.Globalization.DateTimeStyles.None, dValue) Then Return dValue
				Case "bit"
					If sText IsNot Nothing Then Return sText = "1" OrElse String.Equals(sText, "true", StringComparison.OrdinalIgnoreCase)
					Return CDbl(oValue) <> 0
				Case "int", "smallint", "tinyint", "bigint", "float", "real", "decimal", "numeric", "money"
					If sText IsNot Nothing AndAlso sText.Length = 0 Then oValue = 0
					Try
						Return Convert.ChangeType(oValue, ClrType(sDecl), Global.System.Globalization.CultureInfo.InvariantCulture)
					Catch
					End Try
				Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname"
					Return Convert.ToString(oValue, Global.System.Globalization.CultureInfo.InvariantCulture)
				Case ""
					If TypeOf oValue Is Long AndAlso CLng(oValue) >= Integer.MinValue AndAlso CLng(oValue) <= Integer.MaxValue Then Return CInt(oValue)
			End Select
			Return oValue
		End Function

		' The .NET type of a declared column type, for a filled DataTable.
		Friend Function ClrType(sDecl As String) As Type
			Select Case sDecl
				Case "uniqueidentifier" : Return GetType(Guid)
				Case "datetime", "smalldatetime", "datetime2", "date" : Return GetType(Date)
				Case "bit" : Return GetType(Boolean)
				Case "int" : Return GetType(Integer)
				Case "smallint" : Return GetType(Short)
				Case "tinyint" : Return GetType(Byte)
				Case "bigint" : Return GetType(Long)
				Case "float", "real" : Return GetType(Double)
				Case "decimal", "numeric", "money" : Return GetType(Decimal)
				Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname" : Return GetType(String)
			End Select
			Return GetType(Object)
		End Function

		' The declared type of a result column, lower case without its size; "" for an expression.
		Friend Function DeclaredType(oReader As Global.Microsoft.Data.Sqlite.SqliteDataReader, i As Integer) As String
			Dim sType As String = ""
			Try
				sType = oReader.GetDataTypeName(i).ToLowerInvariant()
			Catch
			End Try
			If sType.IndexOf("("c) >= 0 Then sType = sType.Substring(0, sType.IndexOf("("c))
			sType = sType.Trim()
			If sType = "integer" OrElse sType = "blob" Then Return ""
			Return sType
		End Function

		' Fills the temp table sys_databases of a SQLite connection with the folder's databases.
		Friend Sub AddSysDatabases(oConn As SqlConnection, oLite As Global.Microsoft.Data.Sqlite.SqliteConnection)
			Using oCmd As Global.Microsoft.Data.Sqlite.SqliteCommand = oLite.CreateCommand()
				oCmd.CommandText = "CREATE TEMP TABLE IF NOT EXISTS sys_databases (name text COLLATE NOCASE, database_id integer); DELETE FROM sys_databases"
				oCmd.ExecuteNonQuery()
				oCmd.CommandText = "INSERT INTO sys_databases VALUES (@name, @id)"
				Dim aNames As List(Of String) = oConn.DatabaseNames()
				For i As Integer = 0 To aNames.Count - 1
					oCmd.Parameters.Clear()
					oCmd.Parameters.AddWithValue("@name", aNames(i))
					oCmd.Parameters.AddWithValue("@id", i + 1)
					oCmd.ExecuteNonQuery()
				Next
			End Using
		End Sub

		' The columns of a table that make its primary key, in key order.
		Friend Function PrimaryKey(oLite As Global.Microsoft.Data.Sqlite.SqliteConnection, sTable As String) As List(Of String)
			Dim aKey As New SortedList(Of Long, String)
			Using oCmd As Global.Microsoft.Data.Sqlite.SqliteCommand = oLite.CreateCommand()
				oCmd.CommandText = "PRAGMA table_info(""" & sTable.Replace("""", """""") & """)"
				Using oReader As Global.Microsoft.Data.Sqlite.SqliteDataReader = oCmd.ExecuteReader()
					While oReader.Read()
						If oReader.GetInt64(5) > 0 Then aKey.Add(oReader.GetInt64(5), oReader.GetString(1))
					End While
				End Using
			End Using
			Return New List(Of String)(aKey.Values)
		End Function

		' The base table of a "select … from T …" statement.
		Friend Function BaseTable(sSql As String) As String
			Dim aToks As List(Of Tok) = Tokenize(sSql)
			For i As Integer = 0 To aToks.Count - 2
				If aToks(i).Is_("FROM") Then Return aToks(i + 1).Text
			Next
			Return ""
		End Function

		Private Function Tokenize(sSql As String) As List(Of Tok)
			Dim aToks As New List(Of Tok)
			Dim i As Integer = 0
			Dim n As Integer = sSql.Length
			Dim c As Char
			Dim iStart As Integer
			Dim oText As Global.System.Text.StringBuilder
			While i < n
				c = sSql(i)
				If Char.IsWhiteSpace(c) Then
					i += 1
				ElseIf c = "-"c AndAlso i + 1 < n AndAlso sSql(i + 1) = "-"c Then
					While i < n AndAlso sSql(i) <> vbLf
						i += 1
					End While
				ElseIf c = "/"c AndAlso i + 1 < n AndAlso sSql(i + 1) = "*"c Then
					i = sSql.IndexOf("*/", i + 2, StringComparison.Ordinal)
					i = If(i < 0, n, i + 2)
				ElseIf c = "'"c OrElse c = "["c OrElse c = """"c Then
					' 'string', [identifier] or "identifier", with the closing mark doubled inside
					Dim cEnd As Char = If(c = "["c, "]"c, c)
					oText = New Global.System.Text.StringBuilder
					i += 1
					While i < n
						If sSql(i) = cEnd Then
							If i + 1 < n AndAlso sSql(i + 1) = cEnd Then
								oText.Append(cEnd)
								i += 2
								Continue While
							End If
							Exit While
						End If
						oText.Append(sSql(i))
						i += 1
					End While
					i += 1
					aToks.Add(New Tok(If(c = "'"c, "S"c, "I"c), oText.ToString()))
				ElseIf (c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sSql(i + 1) = "'"c Then
					i += 1
				ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
					iStart = i
					While i < n AndAlso (Char.IsLetterOrDigit(sSql(i)) OrElse sSql(i) = "_"c OrElse sSql(i) = "@"c OrElse sSql(i) = "#"c OrElse sSql(i) = "$"c)
						i += 1
					End While
					aToks.Add(New Tok("W"c, sSql.Substring(iStart, i - iStart)))
				ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sSql(i + 1))) Then
					iStart = i
					While i < n AndAlso (Char.IsDigit(sSql(i)) OrElse sSql(i) = "."c)
						i += 1
					End While
					aToks.Add(New Tok("N"c, sSql.Substring(iStart, i - iStart)))
				ElseIf i + 1 < n AndAlso Array.IndexOf({"<>", "<=", ">=", "!=", "||"}, sSql.Substring(i, 2)) >= 0 Then
					aToks.Add(New Tok("O"c, sSql.Substring(i, 2)))
					i += 2
				Else
					aToks.Add(New Tok("O"c, c.ToString()))
					i += 1
				End If
			End While
			Return aToks
		End Function

		Private Function ToText(aToks As List(Of Tok)) As String
			Dim oText As New Global.System.Text.StringBuilder
			For Each oTok As Tok In aToks
				If oText.Length > 0 Then oText.Append(" "c)
				Select Case oTok.Kind
					Case "S"c : oText.Append("'").Append(oTok.Text.Replace("'", "''")).Append("'")
					Case "I"c : oText.Append("""").Append(oTok.Text.Replace("""", """""")).Append("""")
					Case Else : oText.Append(oTok.Text)
				End Select
			Next
			Return oText.ToString()
		End Function

		' One statement in SQLite's dialect.
		Private Function Rewrite(aStmt As List(Of Tok), oConn As SqlConnection, oLite As Global.Microsoft.Data.Sqlite.SqliteConnection) As String
			Dim bSys As Boolean = False
			BitLiterals(aStmt, BitColumnsOf(oLite))
			If aStmt.Count > 2 AndAlso aStmt(0).Is_("CREATE") AndAlso aStmt(1).Is_("TABLE") Then CaseFreeColumns(aStmt)
			aStmt = Functions(aStmt, bSys)
			aStmt = Concatenation(aStmt)
			aStmt = TopToLimit(aStmt)
			If bSys Then AddSysDatabases(oConn, oLite)
			Return ToText(aStmt)
		End Function

		' GUID and date literals in the form the store keeps them.
		Private Function NormalLiteral(sText As String) As String
			Dim dValue As Date
			If GuidText.IsMatch(sText) Then Return sText.Trim("{"c, "}"c).ToLowerInvariant()
			If DateText.IsMatch(sText) AndAlso Date.TryParseExact(sText, DateForms, Global.System.Globalization.CultureInfo.InvariantCulture, Global.System.Globalization.DateTimeStyles.None, dValue) Then
				Return dValue.ToString("yyyy-MM-dd HH:mm:ss", Global.System.Globalization.CultureInfo.InvariantCulture)
			End If
			Return sText
		End Function

		' Names of the bit columns of a database, read again when its schema changes.
		Private Function BitColumnsOf(oLite As Global.Microsoft.Data.Sqlite.SqliteConnection) As HashSet(Of String)
			Dim lVersion As Long
			Dim aBits As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
			Dim aTables As New List(Of String)
			Using oCmd As Global.Microsoft.Data.Sqlite.SqliteCommand = oLite.CreateCommand()
				oCmd.CommandText = "PRAGMA schema_version"
				lVersion = CLng(oCmd.ExecuteScalar())
				SyncLock BitColumns
					If BitColumns.ContainsKey(oLite.DataSource) AndAlso BitColumns(oLite.DataSource).Key = lVersion Then Return BitColumns(oLite.DataSource).Value
				End SyncLock
				oCmd.CommandText = "SELECT name FROM sqlite_master WHERE type='table'"
				Using oReader As Global.Microsoft.Data.Sqlite.SqliteDataReader = oCmd.ExecuteReader()
					While oReader.Read()
						aTables.Add(oReader.GetString(0))
					End While
				End Using
				For Each sTable As String In aTables
					oCmd.CommandText = "PRAGMA table_info(""" & sTable.Replace("""", """""") & """)"
					Using oReader As Global.Microsoft.Data.Sqlite.SqliteDataReader = oCmd.ExecuteReader()
						While oReader.Read()
							If oReader.GetString(2).StartsWith("bit", StringComparison.OrdinalIgnoreCase) Then aBits.Add(oReader.GetString(1))
						End While
					End Using
				Next
			End Using
			SyncLock BitColumns
				BitColumns(oLite.DataSource) = New KeyValuePair(Of Long, HashSet(Of String))(lVersion, aBits)
			End SyncLock
			Return aBits
		End Function

		' 'TRUE'/'FALSE' compared with, set into or inserted into a bit column become 1/0.
		Private Sub BitLiterals(aStmt As List(Of Tok), aBits As HashSet(Of String))
			Dim aInsertCols As New List(Of String)
			Dim iCol As Integer = -1
			Dim iDepth As Integer = 0
			Dim bValues As Boolean = False
			Dim oTok As Tok
			For i As Integer = 0 To aStmt.Count - 1
				oTok = aStmt(i)
				' INSERT INTO T (columns) VALUES (values), …: follow the column of each value
				If aStmt(0).Is_("INSERT") Then
					If oTok.Is_("VALUES") Then
						bValues = True
					ElseIf oTok.Is_("(") Then
						iDepth += 1
						If iDepth = 1 Then iCol = 0
					ElseIf oTok.Is_(")") Then
						iDepth -= 1
					ElseIf oTok.Is_(",") AndAlso iDepth = 1 Then
						iCol += 1
					ElseIf iDepth = 1 AndAlso Not bValues AndAlso (oTok.Kind = "W"c OrElse oTok.Kind = "I"c) Then
						If aInsertCols.Count = iCol Then aInsertCols.Add(oTok.Text) Else aInsertCols(iCol) = oTok.Text
					End If
				End If
				If oTok.Kind <> "S"c Then Continue For
				If Not (String.Equals(oTok.Text, "true", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(oTok.Text, "false", StringComparison.OrdinalIgnoreCase)) Then Continue For
				If (i >= 2 AndAlso Compares.Contains(aStmt(i - 1).Text) AndAlso aStmt(i - 1).Kind = "O"c AndAlso IsColumn(aStmt(i - 2), aBits)) OrElse
				   (i + 2 < aStmt.Count AndAlso Compares.Contains(aStmt(i + 1).Text) AndAlso aStmt(i + 1).Kind = "O"c AndAlso IsColumn(aStmt(i + 2), aBits)) OrElse
				   (bValues AndAlso iDepth = 1 AndAlso iCol < aInsertCols.Count AndAlso aBits.Contains(aInsertCols(iCol)) AndAlso (aStmt(i - 1).Is_(",") OrElse aStmt(i - 1).Is_("(")) AndAlso (aStmt(i + 1).Is_(",") OrElse aStmt(i + 1).Is_(")"))) Then
					aStmt(i) = New Tok("N"c, If(String.Equals(oTok.Text, "true", StringComparison.OrdinalIgnoreCase), "1", "0"))
				End If
			Next
		End Sub

		Private Function IsColumn(oTok As Tok, aBits As HashSet(Of String)) As Boolean
			Return (oTok.Kind = "W"c OrElse oTok.Kind = "I"c) AndAlso aBits.Contains(oTok.Text)
		End Function

		' CREATE TABLE: COLLATE NOCASE after each text or uniqueidentifier column type; no CLUSTERED.
		Private Sub CaseFreeColumns(aStmt As List(Of Tok))
			aStmt.RemoveAll(Function(t) t.Is_("CLUSTERED") OrElse t.Is_("NONCLUSTERED"))
			Dim i As Integer = aStmt.FindIndex(Function(t) t.Is_("(")) + 1
			Dim iDepth As Integer
			Dim iAt As Integer
			While i > 0 AndAlso i + 1 < aStmt.Count
				' i is at the start of a column or constraint
				If (aStmt(i).Kind = "W"c OrElse aStmt(i).Kind = "I"c) AndAlso aStmt(i + 1).Kind = "W"c AndAlso TextTypes.Contains(aStmt(i + 1).Text) AndAlso
				   Not (aStmt(i).Is_("CONSTRAINT") OrElse aStmt(i).Is_("PRIMARY") OrElse aStmt(i).Is_("UNIQUE") OrElse aStmt(i).Is_("FOREIGN") OrElse aStmt(i).Is_("CHECK")) Then
					iAt = i + 2
					If iAt + 2 < aStmt.Count AndAlso aStmt(iAt).Is_("(") AndAlso aStmt(iAt + 1).Is_("max") Then aStmt.RemoveRange(iAt, 3)
					If iAt < aStmt.Count AndAlso aStmt(iAt).Is_("(") Then iAt = CloseOf(aStmt, iAt) + 1
					aStmt.Insert(iAt, New Tok("R"c, "COLLATE NOCASE"))
				End If
				' on to the next top-level comma
				iDepth = 0
				While i < aStmt.Count
					If aStmt(i).Is_("(") Then
						iDepth += 1
					ElseIf aStmt(i).Is_(")") Then
						If iDepth = 0 Then Exit Sub
						iDepth -= 1
					ElseIf aStmt(i).Is_(",") AndAlso iDepth = 0 Then
						Exit While
					End If
					i += 1
				End While
				i += 1
			End While
		End Sub

		' Index of the ")" that closes the "(" at iOpen.
		Private Function CloseOf(aToks As List(Of Tok), iOpen As Integer) As Integer
			Dim iDepth As Integer = 0
			For i As Integer = iOpen To aToks.Count - 1
				If aToks(i).Is_("(") Then iDepth += 1
				If aToks(i).Is_(")") Then
					iDepth -= 1
					If iDepth = 0 Then Return i
				End If
			Next
			Return aToks.Count - 1
		End Function

		' Literals, NEWID(), CAST(), CONVERT() and sys.databases.
		Private Function Functions(aToks As List(Of Tok), ByRef bSys As Boolean) As List(Of Tok)
			Dim aOut As New List(Of Tok)
			Dim i As Integer = 0
			Dim iClose As Integer
			Dim aArgs As List(Of List(Of Tok))
			Dim oTok As Tok
			While i < aToks.Count
				oTok = aToks(i)
				If oTok.Kind = "S"c Then
					aOut.Add(New Tok("S"c, NormalLiteral(oTok.Text)))
				ElseIf oTok.Is_("sys") AndAlso i + 2 < aToks.Count AndAlso aToks(i + 1).Is_(".") AndAlso aToks(i + 2).Is_("databases") Then
					aOut.Add(New Tok("I"c, "sys_databases"))
					bSys = True
					i += 2
				ElseIf oTok.Kind = "W"c AndAlso i + 1 < aToks.Count AndAlso aToks(i + 1).Is_("(") AndAlso (oTok.Is_("NEWID") OrElse oTok.Is_("CAST") OrElse oTok.Is_("CONVERT")) Then
					iClose = CloseOf(aToks, i + 1)
					aArgs = Arguments(aToks.GetRange(i + 2, iClose - i - 2))
					If oTok.Is_("NEWID") Then
						aOut.Add(New Tok("R"c, NewIdSql))
					ElseIf oTok.Is_("CAST") Then
						Dim aInner As List(Of Tok) = aToks.GetRange(i + 2, iClose - i - 2)
						Dim iAs As Integer = aInner.FindLastIndex(Function(t) t.Is_("AS"))
						aOut.Add(CastTo(Functions(aInner.GetRange(0, iAs), bSys), aInner.GetRange(iAs + 1, aInner.Count - iAs - 1), Nothing))
					Else
						aOut.Add(CastTo(Functions(aArgs(1), bSys), aArgs(0), If(aArgs.Count > 2, aArgs(2), Nothing)))
					End If
					i = iClose
				Else
					aOut.Add(oTok)
				End If
				i += 1
			End While
			Return aOut
		End Function

		' The top-level comma-separated arguments of a call.
		Private Function Arguments(aToks As List(Of Tok)) As List(Of List(Of Tok))
			Dim aArgs As New List(Of List(Of Tok)) From {New List(Of Tok)}
			Dim iDepth As Integer = 0
			For Each oTok As Tok In aToks
				If oTok.Is_("(") Then iDepth += 1
				If oTok.Is_(")") Then iDepth -= 1
				If oTok.Is_(",") AndAlso iDepth = 0 Then
					aArgs.Add(New List(Of Tok))
				Else
					aArgs(aArgs.Count - 1).Add(oTok)
				End If
			Next
			Return aArgs
		End Function

		' CAST(x AS type) and CONVERT(type, x[, style]) in SQLite's terms.
		Private Function CastTo(aExpr As List(Of Tok), aType As List(Of Tok), aStyle As List(Of Tok)) As Tok
			Dim sX As String = "(" & ToText(aExpr) & ")"
			Dim sType As String = aType(0).Text.ToLowerInvariant()
			Dim iLen As Integer = 0
			Dim sOut As String
			If aType.Count > 2 AndAlso aType(1).Is_("(") AndAlso aType(2).Kind = "N"c Then iLen = CInt(aType(2).Text)
			Select Case sType
				Case "uniqueidentifier"
					Return New Tok("R"c, "lower(trim(" & sX & ",'{}'))")
				Case "datetime", "smalldatetime", "datetime2", "date"
					Return New Tok("R"c, "datetime(replace(" & sX & ",'/','-'))")
				Case "int", "bigint", "smallint", "tinyint", "bit"
					Return New Tok("R"c, "CAST(" & sX & " AS INTEGER)")
				Case "float", "real", "decimal", "numeric", "money"
					Return New Tok("R"c, "CAST(" & sX & " AS REAL)")
				Case "char", "varchar", "nchar", "nvarchar", "text", "ntext"
					sOut = "CAST(" & sX & " AS TEXT)"
					If aStyle IsNot Nothing AndAlso aStyle.Count = 1 Then
						Select Case aStyle(0).Text
							Case "111" : sOut = "strftime('%Y/%m/%d',replace(" & sX & ",'/','-'))"
							Case "101" : sOut = "strftime('%m/%d/%Y',replace(" & sX & ",'/','-'))"
							Case "103" : sOut = "strftime('%d/%m/%Y',replace(" & sX & ",'/','-'))"
							Case "112" : sOut = "strftime('%Y%m%d',replace(" & sX & ",'/','-'))"
							Case "108" : sOut = "strftime('%H:%M:%S',replace(" & sX & ",'/','-'))"
							Case "120", "121" : sOut = "strftime('%Y-%m-%d %H:%M:%S',replace(" & sX & ",'/','-'))"
						End Select
					End If
					If iLen > 0 Then sOut = "substr(" & sOut & ",1," & iLen & ")"
					Return New Tok("R"c, sOut, True)
			End Select
			Return New Tok("R"c, "CAST(" & sX & " AS " & ToText(aType) & ")")
		End Function

		' + in a run of terms that holds a string becomes ||.
		Private Function Concatenation(aToks As List(Of Tok)) As List(Of Tok)
			Dim aRuns As New Stack(Of List(Of Integer))
			aRuns.Push(New List(Of Integer))
			For i As Integer = 0 To aToks.Count
				If i = aToks.Count OrElse ((aToks(i).Kind = "W"c OrElse aToks(i).Kind = "O"c) AndAlso PlusBreaks.Contains(aToks(i).Text)) Then
					Dim aRun As List(Of Integer) = aRuns.Peek()
					If aRun.Exists(Function(k) IsString(aToks, k - 1) OrElse IsString(aToks, k + 1)) Then
						For Each k As Integer In aRun
							aToks(k) = New Tok("O"c, "||")
						Next
					End If
					aRun.Clear()
					If i < aToks.Count AndAlso aToks(i).Is_("(") Then aRuns.Push(New List(Of Integer))
					If i < aToks.Count AndAlso aToks(i).Is_(")") AndAlso aRuns.Count > 1 Then aRuns.Pop()
				ElseIf aToks(i).Is_("+") Then
					aRuns.Peek().Add(i)
				End If
			Next
			Return aToks
		End Function

		Private Function IsString(aToks As List(Of Tok), i As Integer) As Boolean
			Return i >= 0 AndAlso i < aToks.Count AndAlso (aToks(i).Kind = "S"c OrElse aToks(i).IsText)
		End Function

		' SELECT [DISTINCT] TOP n … -> SELECT [DISTINCT] … LIMIT n, at the end of that select.
		Private Function TopToLimit(aToks As List(Of Tok)) As List(Of Tok)
			Dim aOut As New List(Of Tok)
			Dim aOpen As New Stack(Of KeyValuePair(Of Integer, String))
			Dim iDepth As Integer = 0
			Dim i As Integer = 0
			Dim j As Integer
			While i < aToks.Count
				If aToks(i).Is_("(") Then
					iDepth += 1
				ElseIf aToks(i).Is_(")") Then
					If aOpen.Count > 0 AndAlso aOpen.Peek().Key = iDepth Then aOut.Add(New Tok("R"c, "LIMIT " & aOpen.Pop().Value))
					iDepth -= 1
				ElseIf aToks(i).Is_("SELECT") Then
					aOut.Add(aToks(i))
					j = i + 1
					If j < aToks.Count AndAlso (aToks(j).Is_("DISTINCT") OrElse aToks(j).Is_("ALL")) Then
						aOut.Add(aToks(j))
						j += 1
					End If
					If j + 1 < aToks.Count AndAlso aToks(j).Is_("TOP") Then
						If aToks(j + 1).Is_("(") Then
							aOpen.Push(New KeyValuePair(Of Integer, String)(iDepth, aToks(j + 2).Text))
							j += 4
						Else
							aOpen.Push(New KeyValuePair(Of Integer, String)(iDepth, aToks(j + 1).Text))
							j += 2
						End If
					End If
					i = j
					Continue While
				End If
				aOut.Add(aToks(i))
				i += 1
			End While
			While aOpen.Count > 0
				aOut.Add(New Tok("R"c, "LIMIT " & aOpen.Pop().Value))
			End While
			Return aOut
		End Function

	End Module

End Namespace

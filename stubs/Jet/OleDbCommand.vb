' Stand-in for System.Data.OleDb.OleDbCommand of the Jet stand-in (see OleDbConnection.vb). It
' runs Jet SQL on the connection's SQLite copy of the file.
Namespace Global.System.Data.OleDb

    Public Class OleDbCommand

        Private ReadOnly m_Sql As String
        Private ReadOnly m_Conn As OleDbConnection

        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            m_Sql = cmdText
            m_Conn = connection
        End Sub

        ''' <summary>
        ''' The rows are read at once, so the reader stays usable after Dispose and while other
        ''' commands run on the same connection.
        ''' </summary>
        Public Function ExecuteReader() As OleDbDataReader
            SyncLock m_Conn
                Using oCmd As Global.Microsoft.Data.Sqlite.SqliteCommand = Prepare()
                    Using oReader As Global.Microsoft.Data.Sqlite.SqliteDataReader = oCmd.ExecuteReader()
                        Return New OleDbDataReader(oReader)
                    End Using
                End Using
            End SyncLock
        End Function

        ''' <summary>
        ''' The first column of the first row, or Nothing when there is no row.
        ''' </summary>
        Public Function ExecuteScalar() As Object
            Dim oReader As OleDbDataReader = ExecuteReader()
            If oReader.Read() AndAlso oReader.FieldCount > 0 Then Return oReader.GetValue(0)
            Return Nothing
        End Function

        Public Function ExecuteNonQuery() As Integer
            SyncLock m_Conn
                Using oCmd As Global.Microsoft.Data.Sqlite.SqliteCommand = Prepare()
                    Return oCmd.ExecuteNonQuery()
                End Using
            End SyncLock
        End Function

        ' Nothing is held between calls.
        Public Sub Dispose()
        End Sub

        ''' <summary>
        ''' Jet takes each parameter marker, "?" or "@name", as the next parameter in order. Each
        ''' marker outside quotes and brackets becomes @p1, @p2, … and gets the value at that
        ''' position. For example "where English = @English" becomes "where English = @p1".
        ''' </summary>
        Private Function Prepare() As Global.Microsoft.Data.Sqlite.SqliteCommand
            If m_Conn Is Nothing OrElse m_Conn.Db Is Nothing Then Throw New Global.System.InvalidOperationException("The connection is not open.")
            Dim n As Integer = 0
            Dim oCmd As Global.Microsoft.Data.Sqlite.SqliteCommand = m_Conn.Db.CreateCommand()
            oCmd.CommandText = Global.System.Text.RegularExpressions.Regex.Replace(m_Sql, "'[^']*'|""[^""]*""|\[[^\]]*\]|\?|@\w+",
                Function(m As Global.System.Text.RegularExpressions.Match)
                    If m.Value <> "?" AndAlso Not m.Value.StartsWith("@") Then Return m.Value
                    n += 1
                    Return "@p" & n
                End Function)
            For i As Integer = 0 To Parameters.Values.Count - 1
                oCmd.Parameters.AddWithValue("@p" & (i + 1), Parameters.Values(i))
            Next
            Return oCmd
        End Function

    End Class

End Namespace

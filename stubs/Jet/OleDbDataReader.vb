' Stand-in for System.Data.OleDb.OleDbDataReader of the Jet stand-in (see OleDbConnection.vb). It
' holds the rows of one result, read at once, with values typed as Jet returns them.
Namespace Global.System.Data.OleDb

    Public Class OleDbDataReader

        Private ReadOnly m_Names As New Global.System.Collections.Generic.List(Of String)
        Private ReadOnly m_Rows As New Global.System.Collections.Generic.List(Of Object())
        Private m_Row As Integer = -1

        Friend Sub New(ByVal oReader As Global.Microsoft.Data.Sqlite.SqliteDataReader)
            For i As Integer = 0 To oReader.FieldCount - 1
                m_Names.Add(oReader.GetName(i))
            Next
            Do While oReader.Read()
                Dim aRow(oReader.FieldCount - 1) As Object
                For i As Integer = 0 To oReader.FieldCount - 1
                    aRow(i) = JetValue(oReader, i)
                Next
                m_Rows.Add(aRow)
            Loop
        End Sub

        ''' <summary>
        ''' SQLite gives whole numbers as Int64 and yes/no columns as numbers. Jet gives a Long
        ''' Integer column as Int32 and a YESNO (BIT) column as Boolean.
        ''' </summary>
        Private Shared Function JetValue(ByVal oReader As Global.Microsoft.Data.Sqlite.SqliteDataReader, ByVal i As Integer) As Object
            If oReader.IsDBNull(i) Then Return Global.System.DBNull.Value
            Dim oValue As Object = oReader.GetValue(i)
            Dim sType As String = oReader.GetDataTypeName(i).ToUpperInvariant()
            If sType.Contains("BIT") OrElse sType.Contains("YESNO") OrElse sType.Contains("BOOL") Then Return oReader.GetInt64(i) <> 0
            If TypeOf oValue Is Long AndAlso CLng(oValue) >= Integer.MinValue AndAlso CLng(oValue) <= Integer.MaxValue Then Return CInt(oValue)
            Return oValue
        End Function

        Public Function Read() As Boolean
            If m_Row < m_Rows.Count Then m_Row += 1
            Return m_Row < m_Rows.Count
        End Function

        Public ReadOnly Property HasRows As Boolean
            Get
                Return m_Rows.Count > 0
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return m_Names.Count
            End Get
        End Property

        Public Function GetName(ByVal ordinal As Integer) As String
            Return m_Names(ordinal)
        End Function

        Public Function GetValue(ByVal ordinal As Integer) As Object
            If m_Row < 0 OrElse m_Row >= m_Rows.Count Then Throw New Global.System.InvalidOperationException("No data exists for the row/column.")
            Return m_Rows(m_Row)(ordinal)
        End Function

        ''' <summary>
        ''' The value of the named column of the current row; names are matched without regard to
        ''' case, and an unknown name throws IndexOutOfRangeException.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                For i As Integer = 0 To m_Names.Count - 1
                    If String.Equals(m_Names(i), name, Global.System.StringComparison.OrdinalIgnoreCase) Then Return GetValue(i)
                Next
                Throw New Global.System.IndexOutOfRangeException(name)
            End Get
        End Property

        ' Past the last row: Read gives False from now on.
        Public Sub Close()
            m_Row = m_Rows.Count
        End Sub

    End Class

End Namespace

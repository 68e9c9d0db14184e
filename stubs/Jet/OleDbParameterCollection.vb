' Stand-in for System.Data.OleDb.OleDbParameterCollection of the Jet stand-in (see
' OleDbConnection.vb). Jet binds parameters by position, whatever their names, so only the
' values are kept, in the order they were added.
Namespace Global.System.Data.OleDb

    Public Class OleDbParameterCollection

        Friend ReadOnly Values As New Global.System.Collections.Generic.List(Of Object)

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(If(value, Global.System.DBNull.Value))
        End Sub

    End Class

End Namespace

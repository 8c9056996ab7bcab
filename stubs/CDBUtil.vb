' Stand-in for the maker's POSMySQL library (POSMySQL.POSControl.CDBUtil): only the member the
' module calls.
Namespace POSMySQL.POSControl
    Public Class CDBUtil
        ''' <summary>
        ''' Runs sql on the caller's open connection and returns every row it yields in a new table.
        ''' An error reaches the caller as an exception.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal conn As MySqlConnection) As DataTable
            Dim dtTable As New DataTable()
            Using adapter As New MySqlDataAdapter(sql, conn)
                adapter.Fill(dtTable)
            End Using
            Return dtTable
        End Function
    End Class
End Namespace

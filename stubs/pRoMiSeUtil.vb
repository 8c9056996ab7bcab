' Stand-in for the maker's pRoMiSeUtil library: only the member the module calls.
Namespace pRoMiSeUtil
    Public Class pRoMiSeUtil
        ''' <summary>
        ''' A quoted MySQL date literal, 'yyyy-MM-dd', whatever the culture.
        ''' </summary>
        Public Shared Function FormatDateForMySQL(ByVal d As Date) As String
            Return "'" & d.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function
    End Class
End Namespace

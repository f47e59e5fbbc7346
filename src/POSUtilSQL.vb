Namespace Global.POSDBSQLFront

    Public Class POSUtilSQL

        ' A quoted MySQL date literal, 'yyyy-MM-dd', whatever the culture.
        Public Shared Function FormatDateForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        ' A quoted MySQL datetime literal, 'yyyy-MM-dd HH:mm:ss', whatever the culture.
        Public Shared Function FormatDateTimeForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

    End Class

End Namespace

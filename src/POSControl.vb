Imports pRoMiSeUtil.pRoMiSeUtil
Imports MySql.Data.MySqlClient

Namespace Global.POSMySQL

    Public Class POSControl

        Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection) As Date
            ' Reads the database server's clock, not the local clock, from the single cell of the
            ' result.
            Return CDate(dbUtil.List("SELECT NOW()", conn).Rows(0)(0))
        End Function

        Public Shared Sub InsertErrorDetail(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal errorDetail As String)
            ' The error text goes in as a parameter, so quotes in it cannot break the statement;
            ' ErrorTime is the server's NOW().
            dbUtil.sqlExecute("INSERT INTO ErrorDetail (ErrorTime, ErrorDetail) VALUES (NOW(), @p0)", conn, Nothing, {errorDetail})
        End Sub

    End Class

End Namespace

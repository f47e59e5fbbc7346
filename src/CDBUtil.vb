Imports MySql.Data.MySqlClient

Namespace Global.pRoMiSeUtil.pRoMiSeUtil

    ' Runs SQL on a MySqlConnection; values of new SQL go in as @p0, @p1, ... in the order given.
    Public Class CDBUtil

        ''' <summary>
        ''' Returns the row count from ExecuteNonQuery. When trans is given, the statement runs
        ''' inside that transaction, so it commits or rolls back with it.
        ''' </summary>
        Public Function sqlExecute(ByVal sql As String, ByVal conn As MySqlConnection, _
                    Optional ByVal trans As MySqlTransaction = Nothing, Optional ByVal values() As Object = Nothing) As Integer
            Using cmd As MySqlCommand = MakeCommand(sql, conn, trans, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' The adapter fills a new DataTable; an empty result gives a table with columns and no
        ''' rows.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal conn As MySqlConnection, Optional ByVal values() As Object = Nothing) As DataTable
            Dim dt As New DataTable
            Using cmd As MySqlCommand = MakeCommand(sql, conn, Nothing, values), adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        Private Function MakeCommand(ByVal sql As String, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, conn, trans)
            If values IsNot Nothing Then
                ' Position i becomes @pi, so the placeholders in the SQL must match the array
                ' order. One value can be used by several placeholders, as the tests do with @p0.
                For index As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & index, values(index))
                Next
            End If
            Return cmd
        End Function

    End Class

End Namespace

Imports pRoMiSeUtil.pRoMiSeUtil
Imports MySql.Data.MySqlClient

Namespace Global.POSMySQL

    ' The SQL of POSCalculateTransactionTime. The dates come as literals from FormatDateForMySQL; the shop id is a parameter.
    Public Class CalculateTransactionTimeMySQL

        ''' <summary>
        ''' INSERT matches values to these columns by position, so this order must match the
        ''' argument order of GenerateStringForOrderCalculateTime.
        ''' </summary>
        Private Const OrderCalculateTimeColumns As String = "TransactionID, ComputerID, SaleMode, SaleDate, ShopID, OpenTime, PaidTime, " & _
                    "FirstOrderTime, FirstSendToKDSTime, FirstFinishTime, LastFinishTime, UpdateDate"

        Private Shared Function ShopDateCondition(ByVal startSaleDateFormat As String, ByVal endSaleDateFormat As String) As String
            ' Uses the alias o, so every query that includes this must name OrderTransaction or
            ' OrderTransactionTimeDetail as o. The shop id is always @p0, so callers pass {shopID}
            ' as the only value. The dates are pasted in as they are, so they must already be
            ' quoted literals. Both ends are inclusive: with start '2026-03-01' and end
            ' '2026-03-02', both days match.
            Return " WHERE o.ShopID = @p0 AND o.SaleDate >= " & startSaleDateFormat & " AND o.SaleDate <= " & endSaleDateFormat
        End Function

        Public Shared Function GetOrderTransactionDetail(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                    ByVal startSaleDateFormat As String, ByVal endSaleDateFormat As String, ByVal shopID As Integer) As DataTable
            ' Returns one row for each transaction of the shop in the range, including
            ' transactions that have no items.
            Return dbUtil.List("SELECT o.TransactionID, o.ComputerID, o.SaleMode, o.SaleDate, o.ShopID, o.OpenTime, o.PaidTime " & _
                               "FROM OrderTransaction o" & ShopDateCondition(startSaleDateFormat, endSaleDateFormat), conn, {shopID})
        End Function

        ' One row for each transaction that has items, with the times that selectTimes works out over them.
        Private Shared Function GetItemTimes(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal selectTimes As String, _
                    ByVal startSaleDateFormat As String, ByVal endSaleDateFormat As String, ByVal shopID As Integer) As DataTable
            ' Because of the INNER JOIN, transactions without OrderDetail rows get no row here.
            ' Grouping by TransactionID and ComputerID makes the aggregates span the items of one
            ' transaction. MIN and MAX skip NULLs, and the result is NULL only when every item
            ' lacks that time.
            Return dbUtil.List("SELECT d.TransactionID, d.ComputerID, " & selectTimes & " FROM OrderDetail d INNER JOIN OrderTransaction o " & _
                               "ON o.TransactionID = d.TransactionID AND o.ComputerID = d.ComputerID" & _
                               ShopDateCondition(startSaleDateFormat, endSaleDateFormat) & " GROUP BY d.TransactionID, d.ComputerID", conn, {shopID})
        End Function

        Public Shared Function GetFirstOrderTimeForCalculateTime(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                    ByVal startSaleDateFormat As String, ByVal endSaleDateFormat As String, ByVal shopID As Integer) As DataTable
            ' For items ordered at +5, +2 and +30 minutes, this gives +2.
            Return GetItemTimes(dbUtil, conn, "MIN(d.OrderTime) AS FirstOrderTime", startSaleDateFormat, endSaleDateFormat, shopID)
        End Function

        Public Shared Function GetFirstSendToKDSTimeForOrderForCalculateTime(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                    ByVal startSaleDateFormat As String, ByVal endSaleDateFormat As String, ByVal shopID As Integer) As DataTable
            ' Items with no send time are skipped; in the tests, sends at +6, +10 and NULL give
            ' +6.
            Return GetItemTimes(dbUtil, conn, "MIN(d.SendToKDSTime) AS FirstSendToKDSTime", startSaleDateFormat, endSaleDateFormat, shopID)
        End Function

        Public Shared Function GetFinishTimeInKDSForCalculateTime(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                    ByVal startSaleDateFormat As String, ByVal endSaleDateFormat As String, ByVal shopID As Integer) As DataTable
            ' For finish times of +20, +15 and NULL, this gives a first finish of +15 and a last
            ' finish of +20.
            Return GetItemTimes(dbUtil, conn, "MIN(d.KDSFinishTime) AS FirstFinishTime, MAX(d.KDSFinishTime) AS LastFinishTime", _
                                startSaleDateFormat, endSaleDateFormat, shopID)
        End Function

        Public Shared Sub DeleteOrderCalculateTime(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, _
                    ByVal startSaleDateFormat As String, ByVal endSaleDateFormat As String, ByVal shopID As Integer)
            ' The multi-table DELETE form keeps the alias o that ShopDateCondition needs. Running
            ' inside trans lets the removal be undone together with failed inserts, as the
            ' rollback test shows.
            dbUtil.sqlExecute("DELETE o FROM OrderTransactionTimeDetail o" & ShopDateCondition(startSaleDateFormat, endSaleDateFormat), _
                              conn, trans, {shopID})
        End Sub

        ' One row of OrderTransactionTimeDetail, in the order of OrderCalculateTimeColumns; the times come as literals or NULL.
        Public Shared Function GenerateStringForOrderCalculateTime(ByVal transactionID As Integer, ByVal computerID As Integer, _
                    ByVal saleMode As Integer, ByVal saleDateFormat As String, ByVal shopID As Integer, _
                    ByVal openTimeFormat As String, ByVal paidTimeFormat As String, ByVal firstOrderTimeFormat As String, _
                    ByVal firstSendToKDSTimeFormat As String, ByVal firstFinishTimeFormat As String, _
                    ByVal lastFinishTimeFormat As String, ByVal updateDateFormat As String) As String
            ' String.Join writes each argument through ToString, so the integers appear bare. The
            ' time arguments must already be quoted literals or the text NULL, for example (1, 1,
            ' 2, '2026-03-01', 1, '2026-03-01 10:00:00', ..., NULL, ...).
            Return "(" & String.Join(", ", transactionID, computerID, saleMode, saleDateFormat, shopID, openTimeFormat, paidTimeFormat, _
                                     firstOrderTimeFormat, firstSendToKDSTimeFormat, firstFinishTimeFormat, lastFinishTimeFormat, updateDateFormat) & ")"
        End Function

        Public Shared Sub InsertGroupOfOrderCalculateTime(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, _
                    ByVal orderCalculateTimeRows As String)
            ' The values are written inline, not as parameters. orderCalculateTimeRows must hold
            ' at least one comma-joined row group, or the statement ends at VALUES.
            dbUtil.sqlExecute("INSERT INTO OrderTransactionTimeDetail (" & OrderCalculateTimeColumns & ") VALUES " & orderCalculateTimeRows, conn, trans)
        End Sub

    End Class

End Namespace

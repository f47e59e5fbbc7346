Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL
Imports Calc = POSCalculateTransactionTime.POSCalculateTransactionTime

' Runs against the database of POS_CONNECTION_STRING (db.sh makes it) and empties its tables before each test.
Public Class CalculateTransactionTimeTests
    Implements IDisposable

    Private ReadOnly dbUtil As New CDBUtil
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test opens its own connection and closes
    ''' it in Dispose.
    ''' </summary>
    Private ReadOnly conn As New MySqlConnection(If(Environment.GetEnvironmentVariable("POS_CONNECTION_STRING"),
                                                    "Server=localhost;Database=pos;Uid=pos;Pwd=pos;SslMode=Disabled"))
    Private ReadOnly day1 As Date = #3/1/2026#
    ''' <summary>
    ''' Recalculated rows get an UpdateDate near the current time, so this old value marks rows that
    ''' a call left untouched.
    ''' </summary>
    Private ReadOnly oldUpdateDate As Date = #1/1/2000#
    Private resultText As String = Nothing

    Public Sub New()
        conn.Open()
        ' Emptying all four tables makes each test start from no data, whatever earlier tests left
        ' behind.
        For Each table In {"OrderTransaction", "OrderDetail", "OrderTransactionTimeDetail", "ErrorDetail"}
            dbUtil.sqlExecute("DELETE FROM " & table, conn)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        conn.Dispose()
    End Sub

    ' Opened at 10:00 and paid at 11:00 of its sale date.
    Private Sub AddTransaction(transactionID As Integer, shopID As Integer, saleDate As Date)
        ' Values follow the table's column order: TransactionID, ComputerID 1, SaleMode 2,
        ' SaleDate, ShopID, then open and paid times at +10 and +11 hours.
        dbUtil.sqlExecute("INSERT INTO OrderTransaction VALUES (@p0, 1, 2, @p1, @p2, @p3, @p4)", conn, Nothing,
                          {transactionID, saleDate, shopID, saleDate.AddHours(10), saleDate.AddHours(11)})
    End Sub

    Private Sub AddItem(transactionID As Integer, itemID As Integer, orderTime As Object, sendTime As Object, finishTime As Object)
        ' The item id goes first and the transaction id second, in the table's column order. The
        ' times accept DBNull.Value for steps that never happened.
        dbUtil.sqlExecute("INSERT INTO OrderDetail VALUES (@p0, @p1, 1, @p2, @p3, @p4)", conn, Nothing,
                          {itemID, transactionID, orderTime, sendTime, finishTime})
    End Sub

    ' A row calculated long ago, with no times.
    Private Sub AddOldDetailRow(transactionID As Integer, shopID As Integer, saleDate As Date)
        dbUtil.sqlExecute("INSERT INTO OrderTransactionTimeDetail (TransactionID, ComputerID, SaleMode, SaleDate, ShopID, UpdateDate) " &
                          "VALUES (@p0, 1, 2, @p1, @p2, @p3)", conn, Nothing, {transactionID, saleDate, shopID, oldUpdateDate})
    End Sub

    Private Function Detail(shopID As Integer) As DataRow()
        ' Ordering by TransactionID lets the tests index rows by position.
        Return dbUtil.List("SELECT * FROM OrderTransactionTimeDetail WHERE ShopID = @p0 ORDER BY TransactionID", conn, {shopID}).Select()
    End Function

    Private Function TransactionIDs(rows As DataRow()) As Integer()
        Return rows.Select(Function(row) CInt(row("TransactionID"))).ToArray()
    End Function

    <Fact>
    Public Sub CalculatesTheTimesOfEachTransactionOfTheShopInTheRange()
        ' Expected values: order times +5, +2, +30 give +2; sends +6, +10, NULL give +6; finishes
        ' +20, +15, NULL give +15 first and +20 last.
        Dim t = day1.AddHours(10)
        AddTransaction(1, 1, day1)
        AddItem(1, 1, t.AddMinutes(5), t.AddMinutes(6), t.AddMinutes(20))
        AddItem(1, 2, t.AddMinutes(2), t.AddMinutes(10), t.AddMinutes(15))
        AddItem(1, 3, t.AddMinutes(30), DBNull.Value, DBNull.Value)
        ' Transaction 2 is in range but has no items, so its item times stay NULL. Transaction 3
        ' belongs to another shop, and transaction 4 falls after the end date, so neither is
        ' computed.
        AddTransaction(2, 1, day1.AddDays(1))
        AddTransaction(3, 2, day1)
        AddTransaction(4, 1, day1.AddDays(2))

        Assert.True(Calc.CalculateAllTransactionProcessTime(dbUtil, conn, 1, day1, day1.AddDays(1), resultText))
        Assert.Equal("", resultText)

        Dim rows = Detail(1)
        Assert.Equal({1, 2}, TransactionIDs(rows))
        Assert.Equal({day1, t, t.AddHours(1), t.AddMinutes(2), t.AddMinutes(6), t.AddMinutes(15), t.AddMinutes(20)},
                     {"SaleDate", "OpenTime", "PaidTime", "FirstOrderTime", "FirstSendToKDSTime", "FirstFinishTime", "LastFinishTime"}.
                     Select(Function(column) CDate(rows(0)(column))))
        Assert.Equal(day1.AddDays(1).AddHours(11), CDate(rows(1)("PaidTime")))
        Assert.True(IsDBNull(rows(1)("FirstOrderTime")) AndAlso IsDBNull(rows(1)("LastFinishTime")))
        Assert.InRange(CDate(rows(1)("UpdateDate")), Now.AddMinutes(-1), Now.AddMinutes(1))
        Assert.Empty(Detail(2))
    End Sub

    <Fact>
    Public Sub OneDayFormAndARangeWithNoTransaction()
        AddTransaction(1, 1, day1)
        AddTransaction(2, 1, day1.AddDays(1))
        ' The single-day form with the second day picks up only transaction 2.
        Assert.True(Calc.CalculateAllTransactionProcessTime(dbUtil, conn, 1, day1.AddDays(1), resultText))
        Assert.Equal({2}, TransactionIDs(Detail(1)))

        AddOldDetailRow(3, 1, day1.AddDays(2))
        AddOldDetailRow(4, 2, day1.AddDays(2))
        ' No transactions fall in this range. The old shop 1 row 3 is still deleted and the call
        ' still succeeds, while the shop 2 row 4 is kept.
        Assert.True(Calc.CalculateAllTransactionProcessTime(dbUtil, conn, 1, day1.AddDays(2), day1.AddDays(3), resultText))
        Assert.Equal({2}, TransactionIDs(Detail(1)))
        Assert.Equal({4}, TransactionIDs(Detail(2)))
    End Sub

    <Fact>
    Public Sub AFailureInsideTheTransactionRollsBackAndStoresTheError()
        AddTransaction(1, 1, day1)
        ' Row 5 would be deleted by the run. Row 1 of shop 2 collides with the new row for
        ' transaction 1 on the same ComputerID, which forces a duplicate entry error.
        AddOldDetailRow(5, 1, day1)
        AddOldDetailRow(1, 2, day1)

        Assert.False(Calc.CalculateAllTransactionProcessTime(dbUtil, conn, 1, day1, resultText))
        Assert.StartsWith("Insert Data To OrderTransactionTimeDetail For ShopID = 1, StartSaleDate = 01/03/2026", resultText)
        Assert.Contains("Duplicate entry", resultText)
        ' Row 5 surviving shows that the delete was rolled back with the failed insert.
        Assert.Equal({5}, TransactionIDs(Detail(1)))
        Assert.Equal(resultText, CStr(dbUtil.List("SELECT ErrorDetail FROM ErrorDetail", conn).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ManyTransactionsLandWholeThroughSeveralInsertBlocks()
        Dim t = day1.AddHours(10)
        ' Inserts 1700 transactions, one for each number in the sequence table, and one item for
        ' each with every time set to t.
        dbUtil.sqlExecute("INSERT INTO OrderTransaction SELECT seq, 1, 2, @p0, 1, @p1, @p2 FROM seq_1_to_1700", conn, Nothing, {day1, t, t})
        dbUtil.sqlExecute("INSERT INTO OrderDetail SELECT 1, seq, 1, @p0, @p0, @p0 FROM seq_1_to_1700", conn, Nothing, {t})

        Assert.True(Calc.CalculateAllTransactionProcessTime(dbUtil, conn, 1, day1, resultText))
        Dim rows = Detail(1)
        ' All 1700 ids come back, so splitting the rows into several INSERT statements loses none.
        Assert.Equal(Enumerable.Range(1, 1700), TransactionIDs(rows))
        Assert.All(rows, Sub(row) Assert.Equal(t, CDate(row("LastFinishTime"))))
    End Sub

    <Fact>
    Public Sub CalculatesOnlyTheShopDaysNotCalculatedYet()
        AddTransaction(1, 1, day1)
        AddTransaction(2, 1, day1.AddDays(1))
        AddTransaction(3, 1, day1.AddDays(2))
        AddTransaction(4, 2, day1)
        AddTransaction(5, 2, day1.AddDays(2))
        AddOldDetailRow(2, 1, day1.AddDays(1))

        Calc.CheckAndCalculateTransactionProcessTimeForShopNotCalculateYet(dbUtil, conn, "1,2",
                FormatDateForMySQL(day1), FormatDateForMySQL(day1.AddDays(2)), "77")

        Dim rows = Detail(1)
        Assert.Equal({1, 2, 3}, TransactionIDs(rows))
        ' Transaction 2's shop day already had a row, so it is left as it was, with its old
        ' UpdateDate and a NULL OpenTime. The days of transactions 1 and 3 had no rows, so they
        ' are computed.
        Assert.Equal(oldUpdateDate, CDate(rows(1)("UpdateDate")))
        Assert.True(IsDBNull(rows(1)("OpenTime")))
        Assert.False(IsDBNull(rows(2)("OpenTime")))
        Assert.Equal({4, 5}, TransactionIDs(Detail(2)))
        ' The helper tables named with the last argument's text, "77", must not remain after the
        ' call. COUNT(*) comes back as a Long, so the expected value is 0L.
        Assert.Equal(0L, dbUtil.List("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = DATABASE() " &
                                     "AND table_name IN ('CheckDateForCalTime77', 'CheckDateForCalculateTime77')", conn).Rows(0)(0))
    End Sub

End Class

Imports POSMySQL
Imports POSMySQL.POSControl
Imports POSDBSQLFront.POSUtilSQL
Imports pRoMiSeUtil.pRoMiSeUtil
Imports MySql.Data.MySqlClient
''' <summary>
''' Builds per-order timing records (open, paid, first order, first KDS send, first and last KDS
''' finish) for a shop over a sale-date range and replaces that range's stored rows with them. The
''' range overload reads the orders plus three timing lookup tables and matches each order to them
''' in memory by TransactionID and ComputerID. It assembles SQL value tuples in blocks, then deletes
''' and inserts inside one serializable transaction. The single-date overload delegates to it. The
''' check routine lists every shop/date pair in a range, finds pairs with no rows in
''' OrderTransactionTimeDetail, and runs the single-date calculation for each.
''' </summary>
Public Class POSCalculateTransactionTime

    Public Shared Function CalculateAllTransactionProcessTime(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal shopID As Integer, _
                ByVal saleDate As Date, ByRef resultText As String) As Boolean

        ' Passes the same date as both start and end, so the range is exactly one sale day.
        Return CalculateAllTransactionProcessTime(dbUtil, conn, shopID, saleDate, saleDate, resultText)

    End Function

    Public Shared Function CalculateAllTransactionProcessTime(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal shopID As Integer, _
                ByVal startSaleDate As Date, ByVal endSaleDate As Date, ByRef resultText As String) As Boolean

        Dim errorDetail As String = ""
        Dim dr() As DataRow
        Dim trans As MySqlTransaction
        Dim dtFirstTimeSendToKDS As DataTable
        Dim dtFinishTimeInKDS As DataTable
        Dim dtFirstOrderTime As DataTable
        Dim startSaleDateFormat As String
        Dim endSaleDateFormat As String
        Dim firstOrderTimeFormat As String
        Dim firstSendToKDSTimeFormat As String
        Dim firstFinishTimeFormat As String
        Dim lastFinishTimeFormat As String
        Dim openTimeFormat As String
        Dim paidTimeFormat As String
        Dim systemDateFormat As String
        Dim dtOrderCalculateTime As DataTable
        Dim sbOrderCalculateTime() As Text.StringBuilder = {}
        Dim orderCalculateTimeRows As String
        Dim loopIndex As Integer

        ' Formatted once and reused by every query and by the delete, so reads and delete cover
        ' the same range.
        startSaleDateFormat = FormatDateForMySQL(startSaleDate)
        endSaleDateFormat = FormatDateForMySQL(endSaleDate)

        Try

            dtOrderCalculateTime = CalculateTransactionTimeMySQL.GetOrderTransactionDetail(dbUtil, conn, startSaleDateFormat, endSaleDateFormat, shopID)

            ' With no orders in the range, the delete still runs so stale rows are cleared, and
            ' the call reports success.
            If dtOrderCalculateTime.Rows.Count = 0 Then
                trans = conn.BeginTransaction(IsolationLevel.Serializable)
                Try
                    ' errorDetail is set before the delete so a failure message names the step,
                    ' shop and dates.
                    errorDetail = "Delete Data To OrderTransactionTimeDetail For ShopID = " & shopID & _
                                  ", StartSaleDate = " & Format(startSaleDate, "dd/MM/yyyy") & _
                                  ", EndSaleDate = " & Format(endSaleDate, "dd/MM/yyyy")
                    CalculateTransactionTimeMySQL.DeleteOrderCalculateTime(dbUtil, conn, trans, startSaleDateFormat, endSaleDateFormat, shopID)
                    trans.Commit()
                Catch ex As Exception
                    trans.Rollback()
                    errorDetail = errorDetail & vbLf & ex.ToString
                    InsertErrorDetail(dbUtil, conn, errorDetail)
                    resultText = errorDetail
                    Return False
                End Try
                Return True
            End If

            ' Each lookup table is loaded once for the whole range and later matched per order
            ' with DataTable.Select, so the loop makes no further queries.
            dtFirstTimeSendToKDS = CalculateTransactionTimeMySQL.GetFirstSendToKDSTimeForOrderForCalculateTime(dbUtil, conn, startSaleDateFormat, endSaleDateFormat, shopID)
            dtFinishTimeInKDS = CalculateTransactionTimeMySQL.GetFinishTimeInKDSForCalculateTime(dbUtil, conn, startSaleDateFormat, endSaleDateFormat, shopID)
            dtFirstOrderTime = CalculateTransactionTimeMySQL.GetFirstOrderTimeForCalculateTime(dbUtil, conn, startSaleDateFormat, endSaleDateFormat, shopID)
            ' Server time, taken once, is passed for every row built in this run.
            systemDateFormat = FormatDateTimeForMySQL(GetServerCurrentDateTime(dbUtil, conn))

            Dim orderRowCount As Integer
            Dim blockIndex As Integer

            ' Always true at this point because the empty case returned above; it creates the
            ' first StringBuilder block.
            If dtOrderCalculateTime.Rows.Count > 0 Then
                ReDim Preserve sbOrderCalculateTime(0)
                sbOrderCalculateTime(0) = New Text.StringBuilder
            End If
            orderRowCount = 0
            For loopIndex = 0 To dtOrderCalculateTime.Rows.Count - 1
                ' A missing value becomes the unquoted SQL keyword NULL rather than a formatted
                ' date.
                If IsDBNull(dtOrderCalculateTime.Rows(loopIndex)("OpenTime")) Then
                    openTimeFormat = "NULL"
                Else
                    openTimeFormat = FormatDateTimeForMySQL(dtOrderCalculateTime.Rows(loopIndex)("OpenTime"))
                End If
                If IsDBNull(dtOrderCalculateTime.Rows(loopIndex)("PaidTime")) Then
                    paidTimeFormat = "NULL"
                Else
                    paidTimeFormat = FormatDateTimeForMySQL(dtOrderCalculateTime.Rows(loopIndex)("PaidTime"))
                End If

                firstOrderTimeFormat = "NULL"
                ' The filter uses the raw numeric IDs of the current order; only the first
                ' matching row is read.
                dr = dtFirstOrderTime.Select("TransactionID = " & dtOrderCalculateTime.Rows(loopIndex)("TransactionID") & " AND ComputerID = " & dtOrderCalculateTime.Rows(loopIndex)("ComputerID"))
                If dr.Count <> 0 Then
                    If Not IsDBNull(dr(0)("FirstOrderTime")) Then
                        firstOrderTimeFormat = FormatDateTimeForMySQL(dr(0)("FirstOrderTime"))
                    End If
                End If

                firstSendToKDSTimeFormat = "NULL"
                dr = dtFirstTimeSendToKDS.Select("TransactionID = " & dtOrderCalculateTime.Rows(loopIndex)("TransactionID") & " AND ComputerID = " & dtOrderCalculateTime.Rows(loopIndex)("ComputerID"))
                If dr.Count <> 0 Then
                    If Not IsDBNull(dr(0)("FirstSendToKDSTime")) Then
                        firstSendToKDSTimeFormat = FormatDateTimeForMySQL(dr(0)("FirstSendToKDSTime"))
                    End If
                End If

                ' Both finish times come from the same lookup row, and each stays NULL on its own
                ' if its column is null.
                firstFinishTimeFormat = "NULL"
                lastFinishTimeFormat = "NULL"
                dr = dtFinishTimeInKDS.Select("TransactionID = " & dtOrderCalculateTime.Rows(loopIndex)("TransactionID") & " AND ComputerID = " & dtOrderCalculateTime.Rows(loopIndex)("ComputerID"))
                If dr.Count <> 0 Then
                    If Not IsDBNull(dr(0)("FirstFinishTime")) Then
                        firstFinishTimeFormat = FormatDateTimeForMySQL(dr(0)("FirstFinishTime"))
                    End If
                    If Not IsDBNull(dr(0)("LastFinishTime")) Then
                        lastFinishTimeFormat = FormatDateTimeForMySQL(dr(0)("LastFinishTime"))
                    End If
                End If

                ' The check runs before the append, so each block takes 801 tuples before a new
                ' one starts; for example 2000 orders give blocks of 801, 801 and 398. This caps
                ' the size of each insert statement.
                If orderRowCount > 800 Then
                    ReDim Preserve sbOrderCalculateTime(sbOrderCalculateTime.Length)
                    sbOrderCalculateTime(sbOrderCalculateTime.Length - 1) = New Text.StringBuilder
                    orderRowCount = 0
                End If

                ' Every tuple is followed by ", ", and the trailing separator is stripped before
                ' insert.
                sbOrderCalculateTime(sbOrderCalculateTime.Length - 1).Append( _
                CalculateTransactionTimeMySQL.GenerateStringForOrderCalculateTime( _
                                        CInt(dtOrderCalculateTime.Rows(loopIndex)("TransactionID")), _
                                        CInt(dtOrderCalculateTime.Rows(loopIndex)("ComputerID")), _
                                        CInt(dtOrderCalculateTime.Rows(loopIndex)("SaleMode")), _
                                        FormatDateForMySQL(CDate(dtOrderCalculateTime.Rows(loopIndex)("SaleDate"))), _
                                        CInt(dtOrderCalculateTime.Rows(loopIndex)("ShopID")), _
                                        openTimeFormat, _
                                        paidTimeFormat, _
                                        firstOrderTimeFormat, _
                                        firstSendToKDSTimeFormat, _
                                        firstFinishTimeFormat, _
                                        lastFinishTimeFormat, _
                                        systemDateFormat) & ", ")

                orderRowCount += 1
            Next

            ' Delete and inserts share one transaction, so if any insert fails the rollback also
            ' undoes the delete and the earlier rows remain.
            trans = conn.BeginTransaction(IsolationLevel.Serializable)
            Try
                errorDetail = "Delete Data To OrderTransactionTimeDetail For ShopID = " & shopID & _
                              ", StartSaleDate = " & Format(startSaleDate, "dd/MM/yyyy") & _
                              ", EndSaleDate = " & Format(endSaleDate, "dd/MM/yyyy")
                CalculateTransactionTimeMySQL.DeleteOrderCalculateTime(dbUtil, conn, trans, startSaleDateFormat, endSaleDateFormat, shopID)

                ' Updated before the insert loop so the logged message shows whether the delete or
                ' the insert failed.
                errorDetail = "Insert Data To OrderTransactionTimeDetail For ShopID = " & shopID & _
                              ", StartSaleDate = " & Format(startSaleDate, "dd/MM/yyyy") & _
                              ", EndSaleDate = " & Format(endSaleDate, "dd/MM/yyyy")
                For blockIndex = 0 To sbOrderCalculateTime.Length - 1
                    orderCalculateTimeRows = sbOrderCalculateTime(blockIndex).ToString
                    If orderCalculateTimeRows <> "" Then
                        ' Drops the final ", " so the block is a valid comma-separated list of
                        ' tuples.
                        orderCalculateTimeRows = Mid(orderCalculateTimeRows, 1, Len(orderCalculateTimeRows) - 2)
                        CalculateTransactionTimeMySQL.InsertGroupOfOrderCalculateTime(dbUtil, conn, trans, orderCalculateTimeRows)
                    End If
                Next

                trans.Commit()
            Catch ex As Exception
                ' The rollback comes before the error is logged, so the log entry is written
                ' outside this transaction.
                trans.Rollback()
                errorDetail = errorDetail & vbLf & ex.ToString
                InsertErrorDetail(dbUtil, conn, errorDetail)
                resultText = errorDetail
                Return False
            End Try

        Catch ex As Exception
            ' Failures while reading data land here; unlike the transaction failures, they are
            ' returned but not passed to InsertErrorDetail.
            resultText = ex.ToString
            Return False
        End Try

        ' A successful run clears any text the caller passed in.
        resultText = ""
        Return True

    End Function

    ''' <summary>
    ''' startSaleDate and endSaleDate are already SQL date literals, placed straight into
    ''' statements. groupOfShopID is a comma-separated list used both for splitting and in an IN
    ''' clause. reportID suffixes the scratch table names so each report has its own tables.
    ''' </summary>
    Public Shared Sub CheckAndCalculateTransactionProcessTimeForShopNotCalculateYet(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                    ByVal groupOfShopID As String, ByVal startSaleDate As String, ByVal endSaleDate As String, ByVal reportID As String)
        Dim dtCheck As DataTable
        Dim sqlStatement As String
        Dim loopIndex As Integer
        Dim currentSaleDate, checkStartSaleDate, checkEndSaleDate As Date
        Dim sbInsertSaleDate As Text.StringBuilder
        Dim arrShopID() As String
        Dim sResultText As String

        ' Dropping first means the read-back below sees only the one row inserted now.
        sqlStatement = "Drop Table If Exists CheckDateForCalTime" & reportID & "; "
        dbUtil.sqlExecute(sqlStatement, conn)
        sqlStatement = "Create Table If Not Exists CheckDateForCalTime" & reportID & "(StartCheckDate date, EndCheckDate date); "
        dbUtil.sqlExecute(sqlStatement, conn)

        ' The database converts the literal strings into date columns, which are then read back as
        ' Date values for the loop.
        sqlStatement = "INSERT INTO CheckDateForCalTime" & reportID & "(StartCheckDate, EndCheckDate) VALUES(" & _
                        startSaleDate & ", " & endSaleDate & ") "
        dbUtil.sqlExecute(sqlStatement, conn)

        sqlStatement = "Select * From CheckDateForCalTime" & reportID
        dtCheck = dbUtil.List(sqlStatement, conn)

        ' Only the single inserted row is read.
        checkStartSaleDate = CDate(dtCheck.Rows(0)("StartCheckDate"))
        checkEndSaleDate = CDate(dtCheck.Rows(0)("EndCheckDate"))

        ' This scratch table is needed only to get the two Date values, so it is removed at once.
        sqlStatement = "Drop Table If Exists CheckDateForCalTime" & reportID & "; "
        dbUtil.sqlExecute(sqlStatement, conn)

        sqlStatement = "Drop Table If Exists CheckDateForCalculateTime" & reportID & "; "
        dbUtil.sqlExecute(sqlStatement, conn)

        ' The index on (ShopID, SaleDate) matches the join columns of the lookup below.
        sqlStatement = "Create Table If Not Exists CheckDateForCalculateTime" & reportID & "(ShopID int, SaleDate date, Index SaleShopIndex(ShopID,SaleDate)); "
        dbUtil.sqlExecute(sqlStatement, conn)

        ' Each shop ID text is inserted as-is into a tuple.
        arrShopID = Split(groupOfShopID, ",")
        For loopIndex = 0 To arrShopID.Length - 1
            sbInsertSaleDate = New Text.StringBuilder
            currentSaleDate = checkStartSaleDate
            ' The range is inclusive, so 1st to 3rd gives three rows per shop. If the end is
            ' before the start, no tuples are built and the insert is skipped.
            Do While currentSaleDate <= checkEndSaleDate
                sbInsertSaleDate.Append("(" & arrShopID(loopIndex) & ", " & FormatDateForMySQL(currentSaleDate) & "), ")
                currentSaleDate = currentSaleDate.AddDays(1)
            Loop
            sqlStatement = sbInsertSaleDate.ToString
            If sqlStatement <> "" Then
                sqlStatement = "INSERT INTO CheckDateForCalculateTime" & reportID & "(ShopID, SaleDate) VALUES " & Mid(sqlStatement, 1, Len(sqlStatement) - 2)
                dbUtil.sqlExecute(sqlStatement, conn)
            End If
        Next

        ' The left join keeps every shop/date pair, and the IS NULL filter leaves only pairs that
        ' have no calculated rows yet.
        sqlStatement = "Select c.ShopID, c.SaleDate From CheckDateForCalculateTime" & reportID & " c LEFT OUTER JOIN " & _
                       "(Select Distinct SaleDate, ShopID From OrderTransactionTimeDetail " & _
                        " Where ShopID IN (" & groupOfShopID & ") AND SaleDate >= " & _
                        startSaleDate & " AND SaleDate <= " & endSaleDate & ") ot  ON c.SaleDate = ot.SaleDate AND c.ShopID = ot.ShopID " & _
                        " Where ot.SaleDate IS NULL "
        dtCheck = dbUtil.List(sqlStatement, conn)

        sResultText = ""
        For loopIndex = 0 To dtCheck.Rows.Count - 1
            ' Each result is ignored and sResultText is overwritten, so one failing shop/date does
            ' not stop the rest.
            CalculateAllTransactionProcessTime(dbUtil, conn, dtCheck.Rows(loopIndex)("ShopID"), CDate(dtCheck.Rows(loopIndex)("SaleDate")), sResultText)
        Next

        ' Removes the pair list once every missing pair has been processed.
        sqlStatement = "Drop Table If Exists CheckDateForCalculateTime" & reportID & "; "
        dbUtil.sqlExecute(sqlStatement, conn)

    End Sub

End Class

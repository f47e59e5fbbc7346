Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL
Imports Calc = POSCalculateTransactionTime.POSCalculateTransactionTime

' A caller of the library: calc SHOPID START [END] | check SHOPIDS START END, the dates as yyyy-MM-dd.
Module Program

    ''' <summary>
    ''' Returns 2 for bad arguments, 1 when the calculation reports failure and 0 otherwise. A date
    ''' that is not in yyyy-MM-dd form makes ParseExact throw before any database work starts.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length < 3 OrElse (args(0) <> "calc" AndAlso args(0) <> "check") Then
            Console.Error.WriteLine("usage: calc SHOPID START [END] | check SHOPIDS START END")
            Return 2
        End If
        Dim startSaleDate = Date.ParseExact(args(2), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        ' With no END argument, the end equals the start, so the range is a single day.
        Dim endSaleDate = If(args.Length > 3, Date.ParseExact(args(3), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), startSaleDate)
        Dim dbUtil As New CDBUtil
        ' The connection string comes from POS_CONNECTION_STRING when it is set, and from the
        ' local default otherwise; the tests use the same rule.
        Using conn As New MySqlConnection(If(Environment.GetEnvironmentVariable("POS_CONNECTION_STRING"),
                                             "Server=localhost;Database=pos;Uid=pos;Pwd=pos;SslMode=Disabled"))
            conn.Open()
            If args(0) = "check" Then
                ' For check, the shop list in args(1) is passed on as text, and the dates go as
                ' quoted literals rather than as Date values.
                Calc.CheckAndCalculateTransactionProcessTimeForShopNotCalculateYet(dbUtil, conn, args(1),
                        FormatDateForMySQL(startSaleDate), FormatDateForMySQL(endSaleDate), "Example")
                Return 0
            End If
            Dim resultText As String = ""
            Dim result As Boolean
            ' The overload without an end date covers only the start day; the tests show it
            ' computes just that day.
            If args.Length > 3 Then
                result = Calc.CalculateAllTransactionProcessTime(dbUtil, conn, CInt(args(1)), startSaleDate, endSaleDate, resultText)
            Else
                result = Calc.CalculateAllTransactionProcessTime(dbUtil, conn, CInt(args(1)), startSaleDate, resultText)
            End If
            ' Boolean & String prints, for example, "True " with an empty resultText on success,
            ' or "False" followed by the error text.
            Console.WriteLine(result & " " & resultText)
            Return If(result, 0, 1)
        End Using
    End Function

End Module

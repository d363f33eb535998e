' Runs the library's five reports as a caller does:
' dotnet run --project examples/HistoryReportExample -- SHOPID FROM TO [TRANSID COMPUTERID]
Module Program
    Sub Main(args As String())
        ' Arguments are positional. A missing one throws IndexOutOfRangeException, a non-numeric
        ' shop ID fails in CInt, and dates not written exactly as yyyy-MM-dd make ParseExact throw
        ' FormatException.
        Dim shopID As Integer = CInt(args(0))
        Dim dateFrom As Date = Date.ParseExact(args(1), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim dateTo As Date = Date.ParseExact(args(2), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim dbUtil As New CDBUtil
        Dim report As DataTable = Nothing
        Dim resultText As String = ""
        Dim ok As Boolean

        ' HISTORY_REPORT_DB overrides the connection string. When it is unset, the local default
        ' is used, the same one the tests fall back to. All five reports share this one open
        ' connection.
        Using conn As New MySqlConnection(If(Environment.GetEnvironmentVariable("HISTORY_REPORT_DB"),
                                             "Server=localhost;Database=history_report;Uid=history;Pwd=history"))
            conn.Open()

            ' Dates go in as separate day, month and year parts. The table and any error text come
            ' back through the last two arguments, and each later call overwrites report.
            ok = POSTransactionHistoryReport.CreateChangePromotionHistoryReport(dbUtil, conn, New Integer() {}, {shopID},
                    dateFrom.Day, dateFrom.Month, dateFrom.Year, dateTo.Day, dateTo.Month, dateTo.Year, "1", report, resultText)
            Show("Change promotion history", ok, report, resultText)

            ok = POSTransactionHistoryReport.CreateHistoryOrderReportByDate(dbUtil, conn, {shopID},
                    dateFrom.Day, dateFrom.Month, dateFrom.Year, dateTo.Day, dateTo.Month, dateTo.Year,
                    True, True, True, 1, "1", report, resultText)
            Show("History of orders by date", ok, report, resultText)

            ' The per-transaction report runs only when both TRANSID and COMPUTERID are given.
            If args.Length >= 5 Then
                ok = POSTransactionHistoryReport.CreateHistoryOrderReportByTransaction(dbUtil, conn, CInt(args(3)), CInt(args(4)),
                        True, True, True, 1, "1", report, resultText)
                Show("History of orders of transaction " & args(3) & "/" & args(4), ok, report, resultText)
            End If

            Dim fSystemType As Integer = HistoryReportSQL.GetFrontSystemType(dbUtil, conn)
            ' The two SQL reports return their table directly, so Show gets True and no text. The
            ' upper bound is the day after TO, so a TO of 2026-12-01 passes '2026-12-02'.
            Show("Print bill detail", True, HistoryReportSQL.CreatePrintBillDetailReport(dbUtil, conn, shopID,
                    pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(dateFrom), pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(dateTo.AddDays(1)),
                    fSystemType, 1, POSPOS_PRINT_BILL, 1), "")
            ' This report takes the single day FROM; TO plays no part in it.
            Show("Order book record", True, HistoryReportSQL.CreateOrderBookRecordReport(dbUtil, conn, shopID,
                    pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(dateFrom), fSystemType, 1), "")
        End Using
    End Sub

    Private Sub Show(title As String, ok As Boolean, report As DataTable, resultText As String)
        Console.WriteLine("== " & title)
        If Not ok Then
            Console.WriteLine(resultText)
            Return
        End If
        For Each row As DataRow In report.Rows
            Console.WriteLine(String.Join(vbTab, row.ItemArray))
        Next
    End Sub
End Module

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Every test starts from the tables of src/schema.sql, empty, in the database of HISTORY_REPORT_DB.
Public Class ReportTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the constructor and Dispose wrap every test.
    ''' Because parallel runs are off for the assembly, no two tests rebuild the shared database at
    ''' once.
    ''' </summary>
    Private ReadOnly conn As New MySqlConnection(If(Environment.GetEnvironmentVariable("HISTORY_REPORT_DB"),
                                                    "Server=localhost;Database=history_report;Uid=history;Pwd=history"))
    Private ReadOnly db As New CDBUtil
    ''' <summary>
    ''' The report calls fill these through their last two arguments. resultText also serves as the
    ''' failure message of each Assert.True.
    ''' </summary>
    Private report As DataTable
    Private resultText As String

    Public Sub New()
        ' This makes culture-dependent text that the asserts compare, such as "01 December 2026"
        ' and "1,234.5", come out the same on any machine.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        conn.Open()
        ' Drops and recreates the database named in the connection string, then selects it, so
        ' each test starts with no rows. The account must be allowed to drop and create databases.
        db.sqlExecute("DROP DATABASE IF EXISTS `" & conn.Database & "`; CREATE DATABASE `" & conn.Database & "`; USE `" & conn.Database & "`;", conn)
        db.sqlExecute(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")), conn)
        Insert("Staffs", "StaffID, StaffCode, StaffFirstName, StaffLastName", 1, "S01", "Anna", "Lee")
        Insert("Staffs", "StaffID, StaffCode, StaffFirstName, StaffLastName", 2, "S02", "Ben", "Kim")
        Insert("ComputerName", "ComputerID, ComputerName", 5, "POS5")
        Insert("TableNo", "TableID, TableName", 1, "T1")
        Insert("TableNo", "TableID, TableName", 2, "T2")
        ' Receipt numbers in these tests use this header, so receipt 45 of December 2026 becomes
        ' "A202612/000045". The exception is FrontSystemTypePicksTheReceiptHeader, which adds
        ' header "B" for computer 3.
        Insert("DocumentType", "DocumentTypeID, ShopID, LangID, ComputerID, DocumentTypeHeader", 1, 0, 1, 0, "A")
        ' Functions 8, 10, 7 and 23 supply the operation codes and names the reports show. Other
        ' IDs, such as 24 and 99, have no row.
        Insert("FrontFunctionDescription", "FrontFunctionID, FrontFunctionCode, Description, Description_TH", 8, "MV T", "Move table", "ย้ายโต๊ะ")
        Insert("FrontFunctionDescription", "FrontFunctionID, FrontFunctionCode, Description, Description_TH", 10, "MV OR", "Move order", "ย้ายรายการ")
        Insert("FrontFunctionDescription", "FrontFunctionID, FrontFunctionCode, Description, Description_TH", 7, "V OR", "Void order", "ยกเลิกรายการ")
        Insert("FrontFunctionDescription", "FrontFunctionID, FrontFunctionCode, Description, Description_TH", 23, "ADD-CFG", "Add discount", "เพิ่มส่วนลด")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        conn.Close()
    End Sub

    Private Sub Insert(table As String, columns As String, ParamArray values() As Object)
        Using cmd As New MySqlCommand("INSERT INTO " & table & " (" & columns & ") VALUES (" &
                                      String.Join(", ", Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i)) & ")", conn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns one column as strings in row order; CStr turns 30 into "30" and throws on a DBNull
    ''' cell, so compared columns must be filled.
    ''' </summary>
    Private Shared Function Col(dt As DataTable, name As String) As String()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(name))).ToArray()
    End Function

    ''' <summary>
    ''' Every transaction is on computer 1, document type 1 and December 2026, so receipt 45 prints
    ''' as "A202612/000045". A receiptID of 0 is shown by the reports as
    ''' "(TransactionID/ComputerID)", e.g. "(21/1)".
    ''' </summary>
    Private Sub AddTransaction(table As String, transID As Integer, shopID As Integer, saleDate As String, receiptID As Integer,
                               Optional tableID As Integer = 0, Optional statusID As Integer = 2, Optional closeComputerID As Integer = 0)
        Insert(table, "TransactionID, ComputerID, ShopID, SaleDate, DocType, ReceiptYear, ReceiptMonth, ReceiptID, TableID, TransactionStatusID, CloseComputerID",
               transID, 1, shopID, saleDate, 1, 2026, 12, receiptID, tableID, statusID, closeComputerID)
    End Sub

    ''' <summary>
    ''' Each change is made by staff 1 on computer 5 (POS5) with the note "note &lt;transID&gt;", so
    ''' rows can be matched to transactions by their note.
    ''' </summary>
    Private Sub AddPromotionChange(transID As Integer, changeTime As String, functionID As Integer, discountType As Integer,
                                   Optional priceGroup As Integer = 2, Optional percent As Decimal = 0, Optional amount As Decimal = 0)
        Insert("HistoryOfChangePromotionDetail", "TransactionID, ComputerID, DiscountTypeID, PriceGroupID, OtherPercentDiscount, OtherAmountDiscount, " &
               "ChangeStaffID, ChangeDateTime, ChangeComputerID, FrontFunctionID, HistoryNote", transID, 1, discountType, priceGroup, percent, amount,
               1, changeTime, 5, functionID, "note " & transID)
    End Sub

    Private Function PromotionReport() As DataTable
        Assert.True(POSTransactionHistoryReport.CreateChangePromotionHistoryReport(db, conn, New Integer() {}, {1}, 1, 12, 2026, 2, 12, 2026,
                                                                                   "1", report, resultText), resultText)
        Return report
    End Function

    ' Shop 1: transaction 20 (receipt 45, table T1) moves its table and an order to 21 (no receipt, T2)
    ' on 1 and 2 December, and an order of 21 is voided. Shop 2's transaction 22 has a void too.
    Private Sub AddOrderHistory()
        ' Transaction 20 has receipt 45 on table T1 and 21 has no receipt on T2. 22 belongs to
        ' shop 2 and must stay out of shop 1's results.
        AddTransaction("OrderTransaction", 20, 1, "2026-12-01", 45, 1)
        AddTransaction("OrderTransaction", 21, 1, "2026-12-01", 0, 2)
        AddTransaction("OrderTransaction", 22, 2, "2026-12-01", 0, 2)
        Insert("Products", "ProductID, ProductName", 7, "Rice")
        Insert("HistoryOfMoveTable", "TransactionID, ComputerID, TableID, ToTransactionID, ToComputerID, ToTableID, MoveStaffID, MoveDateTime, " &
               "MoveComputerID, FrontFunctionID", 20, 1, 1, 21, 1, 2, 1, "2026-12-01 09:05", 5, 8)
        Insert("HistoryOfMoveOrderDetail", "TransactionID, ComputerID, TableID, ProductID, OrderAmount, ToTransactionID, ToComputerID, ToTableID, " &
               "MoveAmount, MoveStaffID, MoveDateTime, MoveComputerID, FrontFunctionID", 20, 1, 1, 7, 1234.5, 21, 1, 2, 3, 1, "2026-12-02 10:30", 5, 10)
        For Each transID In {21, 22}
            ' The note has spaces on both sides, and the report shows it trimmed as "broken".
            Insert("HistoryOfChangeDetailSubmitOrder", "TransactionID, ComputerID, TableID, ProductID, ProductName, OrderAmount, StaffID, " &
                   "ChangeDateTime, ChangeComputerID, FrontFunctionID, HistoryNote", transID, 1, 2, 7, "Rice", 2, 2, "2026-12-02 11:00", 5, 7, " broken ")
        Next
    End Sub

    ''' <summary>
    ''' The range is fixed at 1 to 2 December 2026. Each flag switches one kind of history, and
    ''' langID 2 picks the Thai descriptions.
    ''' </summary>
    Private Function OrderReportByDate(shops As Integer(), Optional moveTable As Boolean = True, Optional moveOrder As Boolean = True,
                                       Optional deleteOrder As Boolean = True, Optional langID As Integer = 1) As DataTable
        Assert.True(POSTransactionHistoryReport.CreateHistoryOrderReportByDate(db, conn, shops, 1, 12, 2026, 2, 12, 2026,
                                                                               moveTable, moveOrder, deleteOrder, langID, "1", report, resultText), resultText)
        Return report
    End Function

    Private Sub AssertOrderHistoryOfShop1(dt As DataTable)
        ' Each day opens with a header row that holds the date as text, FromTransactionID -1 and
        ' empty other columns. Rows under it show only the time: a header and 09:05 for 1
        ' December, then a header, 10:30 and 11:00.
        Assert.Equal({"01 December 2026", "09:05", "02 December 2026", "10:30", "11:00"}, Col(dt, "MoveDateTime"))
        Assert.Equal({-1, 20, -1, 20, 21}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("FromTransactionID"))))
        Assert.Equal({"", "MV T", "", "MV OR", "V OR"}, Col(dt, "OperationCode"))
        Assert.Equal({"", "Move table", "", "Move order", "Void order"}, Col(dt, "FrontFunctionName"))
        ' A side with a receipt shows as "#A/45", one without as "(21/1)". The void of 21 has only
        ' a From side.
        Assert.Equal({"", "#A/45", "", "#A/45", "(21/1)"}, Col(dt, "MoveFromReference"))
        Assert.Equal({"", "(21/1)", "", "(21/1)", ""}, Col(dt, "MoveToReference"))
        Assert.Equal({"", "A202612/000045", "", "A202612/000045", ""}, Col(dt, "FromReceiptNo"))
        Assert.Equal({-1, -1, -1, -1, -1}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ToReceiptID"))))
        Assert.Equal({"", "T1", "", "T1", "T2"}, Col(dt, "FromTableName"))
        Assert.Equal({"", "T2", "", "T2", ""}, Col(dt, "ToTableName"))
        ' A table move shows product "-", and only the order move has a MoveAmount. OriginalAmount
        ' is grouped and drops trailing zeros (1234.5 becomes "1,234.5").
        Assert.Equal({"", "-", "", "Rice", "Rice"}, Col(dt, "ProductName"))
        Assert.Equal({"", "", "", "1,234.5", "2"}, Col(dt, "OriginalAmount"))
        Assert.Equal({"", "", "", "3", ""}, Col(dt, "MoveAmount"))
        Assert.Equal({"", "Anna Lee", "", "Anna Lee", "Ben Kim"}, Col(dt, "MoveStaffName"))
        Assert.Equal({"", "POS5", "", "POS5", "POS5"}, Col(dt, "MoveComputerName"))
        Assert.Equal({"", "", "", "", "broken"}, Col(dt, "HistoryNote"))
    End Sub

    <Fact>
    Public Sub ChangePromotionHistoryReportListsTheShopsChangesInTimeOrder()
        ' Only 10 and 11 qualify. 12 is in shop 2, and 13 has a sale date of 30 November although
        ' its change is dated 1 December, so the range applies to the sale date. 11 sits in
        ' OrderTransactionFront and is still read.
        AddTransaction("OrderTransaction", 10, 1, "2026-12-01", 45)
        AddTransaction("OrderTransactionFront", 11, 1, "2026-12-02", 0)
        AddTransaction("OrderTransaction", 12, 2, "2026-12-01", 46)
        AddTransaction("OrderTransaction", 13, 1, "2026-11-30", 47)
        Insert("PromotionPriceGroup", "PriceGroupID, PromotionPriceName", 3, "Happy hour")
        For Each transID In {10, 12, 13}
            AddPromotionChange(transID, "2026-12-01 10:00", 23, 1)
        Next
        AddPromotionChange(11, "2026-12-01 09:00", 23, 1, 3)

        Dim dt = PromotionReport()

        Assert.Equal("", resultText)
        ' Rows follow change time, so 09:00 comes before 10:00 regardless of transaction ID.
        Assert.Equal({"(11/1)", "A202612/000045"}, Col(dt, "ReceiptNo"))
        Assert.Equal({"ADD-CFG", "ADD-CFG"}, Col(dt, "OperationCode"))
        ' Price group 3 has a row in PromotionPriceGroup and shows its name. Price group 2 has
        ' none, and that discount-type-1 row shows a fixed label ending in "(2)".
        Assert.Equal({"Happy hour", "ส่วนลดสมาชิก (2)"}, Col(dt, "PromotionName"))
        ' This report puts two spaces between first and last name; the order report uses one.
        Assert.Equal({"Anna  Lee", "Anna  Lee"}, Col(dt, "ChangeStaffName"))
        Assert.Equal({"POS5", "POS5"}, Col(dt, "ChangeComputerName"))
        Assert.Equal({"note 11", "note 10"}, Col(dt, "HistoryNote"))
        Assert.Equal(New Date(2026, 12, 1, 10, 0, 0), dt.Rows(1)("ChangeDateTime"))
    End Sub

    <Fact>
    Public Sub PromotionNameAndOperationCodeFollowTheirRules()
        AddTransaction("OrderTransaction", 10, 1, "2026-12-01", 45)
        Insert("PromotionPriceGroup", "PriceGroupID, PromotionPriceName", 3, "Happy hour")
        AddPromotionChange(10, "2026-12-01 10:00", 23, 1, 3)
        ' Function 24 has no FrontFunctionDescription row, yet its code comes out as "RDISC".
        ' Function 99 on the next line gets an empty code.
        AddPromotionChange(10, "2026-12-01 10:01", 24, 3)
        AddPromotionChange(10, "2026-12-01 10:02", 99, 4)
        AddPromotionChange(10, "2026-12-01 10:03", 23, 5)
        ' With discount type 6, the 10 percent wins over the amount of 50. With the percentage at
        ' 0, the next row shows the amount with two decimals, "50.00".
        AddPromotionChange(10, "2026-12-01 10:04", 23, 6, 0, 10, 50)
        AddPromotionChange(10, "2026-12-01 10:05", 23, 6, 0, 0, 50)
        AddPromotionChange(10, "2026-12-01 10:06", 23, 2)

        Dim dt = PromotionReport()

        Assert.Equal({"Happy hour", "ส่วนลดพนักงาน (2)", "ส่วนลดคูปอง (2)", "ส่วนลด voucher (2)", "ส่วนลดอื่น ๆ 10 %",
                      "ส่วนลดอื่น ๆ 50.00 บาท", ""}, Col(dt, "PromotionName"))
        Assert.Equal({"ADD-CFG", "RDISC", "", "ADD-CFG", "ADD-CFG", "ADD-CFG", "ADD-CFG"}, Col(dt, "OperationCode"))
    End Sub

    <Fact>
    Public Sub FrontSystemTypePicksTheReceiptHeader()
        ' Adds a second header "B" for computer 3, the computer that transaction 10 is closed on.
        Insert("DocumentType", "DocumentTypeID, ShopID, LangID, ComputerID, DocumentTypeHeader", 1, 0, 1, 3, "B")
        AddTransaction("OrderTransaction", 10, 1, "2026-12-01", 45, closeComputerID:=3)
        AddPromotionChange(10, "2026-12-01 10:00", 23, 1)

        ' With no Property row, the receipt takes the closing computer's header, "B".
        Assert.Equal({"B202612/000045"}, Col(PromotionReport(), "ReceiptNo"))
        ' Once FrontSystemType 0 is stored, the same receipt takes the ComputerID 0 header "A".
        Insert("Property", "FrontSystemType", 0)
        Assert.Equal({"A202612/000045"}, Col(PromotionReport(), "ReceiptNo"))
    End Sub

    <Fact>
    Public Sub HistoryOrderReportByDateGroupsTheShopsRowsUnderDateRows()
        AddOrderHistory()

        Dim dt = OrderReportByDate({1})

        Assert.Equal("", resultText)
        AssertOrderHistoryOfShop1(dt)

        ' An order moved from table T1 to no table is listed as well.
        Insert("HistoryOfMoveOrderDetail", "TransactionID, ComputerID, TableID, ProductID, OrderAmount, ToTransactionID, ToComputerID, ToTableID, " &
               "MoveAmount, MoveStaffID, MoveDateTime, MoveComputerID, FrontFunctionID", 20, 1, 1, 7, 1, 21, 1, 0, 1, 1, "2026-12-02 10:45", 5, 10)
        ' The move to ToTableID 0 is still listed, with an empty ToTableName, at 10:45 between
        ' 10:30 and 11:00.
        dt = OrderReportByDate({1})
        Assert.Equal({"01 December 2026", "09:05", "02 December 2026", "10:30", "10:45", "11:00"}, Col(dt, "MoveDateTime"))
        Assert.Equal({"", "T1", "", "T1", "T1", "T2"}, Col(dt, "FromTableName"))
        Assert.Equal({"", "T2", "", "T2", "", ""}, Col(dt, "ToTableName"))
    End Sub

    <Fact>
    Public Sub HistoryOrderReportByTransactionKeepsToTheTransactionAndMovesIntoIt()
        AddOrderHistory()

        ' No dates are given. The report for transaction 21 on computer 1 lists the moves from 20
        ' into 21 and 21's own void (shop 1's five rows), and leaves out 22's void.
        Assert.True(POSTransactionHistoryReport.CreateHistoryOrderReportByTransaction(db, conn, 21, 1, True, True, True, 1, "1",
                                                                                      report, resultText), resultText)

        AssertOrderHistoryOfShop1(report)
    End Sub

    <Fact>
    Public Sub EachViewFlagOfTheOrderReportLeavesOutItsRows()
        AddOrderHistory()

        ' With one flag on, only that kind of row remains, under the header of its day. Days left
        ' without rows get no header.
        Assert.Equal({"", "MV T"}, Col(OrderReportByDate({1}, True, False, False), "OperationCode"))
        Assert.Equal({"", "MV OR"}, Col(OrderReportByDate({1}, False, True, False), "OperationCode"))
        Assert.Equal({"", "V OR"}, Col(OrderReportByDate({1}, False, False, True), "OperationCode"))
    End Sub

    <Fact>
    Public Sub OrderReportReadsThaiNamesHidesFunctionsAndNamesOtherProducts()
        AddOrderHistory()
        ' Hiding function 8 removes the table move and, with it, the 1 December header.
        db.sqlExecute("UPDATE FrontFunctionDescription SET DisplayInReport = 0 WHERE FrontFunctionID = 8", conn)
        ' ProductID 0 with OtherProductName "Extra" shows that name. This row has no
        ' MoveComputerID.
        Insert("HistoryOfMoveOrderDetail", "TransactionID, ComputerID, TableID, ProductID, OtherProductName, OrderAmount, ToTransactionID, " &
               "ToComputerID, ToTableID, MoveAmount, MoveStaffID, MoveDateTime, FrontFunctionID", 20, 1, 1, 0, "Extra", 1, 21, 1, 2, 1, 1, "2026-12-02 10:40", 10)

        Dim dt = OrderReportByDate({1}, langID:=2)

        Assert.Equal({"", "MV OR", "MV OR", "V OR"}, Col(dt, "OperationCode"))
        Assert.Equal({"", "ย้ายรายการ", "ย้ายรายการ", "ยกเลิกรายการ"}, Col(dt, "FrontFunctionName"))
        Assert.Equal({"", "Rice", "Extra", "Rice"}, Col(dt, "ProductName"))
    End Sub

    <Fact>
    Public Sub OrderReportErrorsReachTheCaller()
        AddOrderHistory()

        ' An empty shop list is not an error: the call succeeds and returns no rows.
        Assert.Equal(0, OrderReportByDate(New Integer() {}).Rows.Count)
        ' 31 February is not a valid date, and the exception reaches the caller instead of
        ' becoming a False result.
        Assert.Throws(Of ArgumentOutOfRangeException)(
            Function() POSTransactionHistoryReport.CreateHistoryOrderReportByDate(db, conn, {1}, 31, 2, 2026, 2, 12, 2026,
                                                                                  True, True, True, 1, "1", report, resultText))
        ' A missing table makes the call return False, with the database error naming the table in
        ' resultText.
        db.sqlExecute("DROP TABLE HistoryOfMoveTable", conn)
        Assert.False(POSTransactionHistoryReport.CreateHistoryOrderReportByDate(db, conn, {1}, 1, 12, 2026, 2, 12, 2026,
                                                                                True, True, True, 1, "1", report, resultText))
        Assert.Contains("HistoryOfMoveTable", resultText)
    End Sub

    <Fact>
    Public Sub PrintBillDetailReportListsEachPrintOfBillsPrintedOftenEnough()
        AddTransaction("OrderTransaction", 30, 1, "2026-12-01", 46)
        AddTransaction("OrderTransaction", 31, 1, "2026-12-01", 47)
        AddTransaction("OrderTransaction", 32, 2, "2026-12-01", 48)
        ' Each tuple gives TransactionID, PrintStaffID, PrintDateTime and FrontFunctionID. 30 is
        ' printed by staff 1 and 2 with function 3, once with function 4 and once on 30 November.
        ' 31 is printed once, and 32 three times in shop 2.
        For Each printRow In {(30, 1, "2026-12-01 12:00", 3), (30, 2, "2026-12-01 13:00", 3), (30, 1, "2026-12-01 14:00", 4),
                           (31, 1, "2026-12-01 12:00", 3), (32, 1, "2026-12-01 12:00", 3), (32, 1, "2026-12-01 12:30", 3), (32, 1, "2026-12-01 12:40", 3),
                           (30, 1, "2026-11-30 12:00", 3)}
            Insert("HistoryOfPrintBillDetail", "TransactionID, ComputerID, PrintStaffID, PrintDateTime, FrontFunctionID",
                   printRow.Item1, 1, printRow.Item2, printRow.Item3, printRow.Item4)
        Next

        ' POSPOS_PRINT_BILL is 3, the function of the listed prints. The last argument, 3, is a
        ' threshold, so 31 with one print is left out.
        Dim dt = HistoryReportSQL.CreatePrintBillDetailReport(db, conn, 1, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(New Date(2026, 12, 1)),
                                                              pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(New Date(2026, 12, 2)),
                                                              HistoryReportSQL.GetFrontSystemType(db, conn), 1, POSPOS_PRINT_BILL, 3)

        ' Only 30's two function-3 prints of 1 December are listed, one row per print in time
        ' order, each with TotalNoPrint 3.
        Assert.Equal({"S01", "S02"}, Col(dt, "StaffCode"))
        Assert.Equal({"30", "30"}, Col(dt, "TransactionID"))
        Assert.Equal({"3", "3"}, Col(dt, "TotalNoPrint"))
        Assert.Equal({"A", "A"}, Col(dt, "DocumentTypeHeader"))
        Assert.Equal(New Date(2026, 12, 1, 13, 0, 0), dt.Rows(1)("PrintDateTime"))
    End Sub

    <Fact>
    Public Sub OrderBookRecordReportListsTheDaysBookNumbersByTableAndReceipt()
        ' The arguments after the receipt are table and status. 41 has status 1, front transaction
        ' 42 has status 11 and 43 has status 99. 44 is in shop 2, and 45 falls on 2 December.
        AddTransaction("OrderTransaction", 40, 1, "2026-12-01", 47, 2)
        AddTransaction("OrderTransaction", 41, 1, "2026-12-01", 0, 1, 1)
        AddTransaction("OrderTransactionFront", 42, 1, "2026-12-01", 0, 1, 11)
        AddTransaction("OrderTransaction", 43, 1, "2026-12-01", 48, 1, 99)
        AddTransaction("OrderTransaction", 44, 2, "2026-12-01", 49, 1)
        AddTransaction("OrderTransaction", 45, 1, "2026-12-02", 50, 1)
        For Each book In {(40, "B2", 2), (40, "B1", 1), (41, "B9", 1), (43, "B5", 1), (44, "B6", 1), (45, "B7", 1)}
            Insert("OrderBookRecord", "TransactionID, ComputerID, OrderBookNo, OrderNumber", book.Item1, 1, book.Item2, book.Item3)
        Next
        Insert("OrderBookRecordFront", "TransactionID, ComputerID, OrderBookNo, OrderNumber", 42, 1, "B3", 4)

        Dim dt = HistoryReportSQL.CreateOrderBookRecordReport(db, conn, 1, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(New Date(2026, 12, 1)),
                                                              HistoryReportSQL.GetFrontSystemType(db, conn), 1)

        ' 43 (status 99), 44 (shop 2) and 45 (2 December) are left out. T1 comes before T2, and
        ' 40's books follow order number, B1 before B2, although B2 was inserted first.
        Assert.Equal({"42", "41", "40", "40"}, Col(dt, "TransactionID"))
        Assert.Equal({"B3", "B9", "B1", "B2"}, Col(dt, "OrderBookNo"))
        Assert.Equal({"4", "1", "1", "2"}, Col(dt, "OrderNumber"))
        Assert.Equal({"T1", "T1", "T2", "T2"}, Col(dt, "TableName"))
    End Sub
End Class

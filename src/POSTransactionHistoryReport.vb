' Builds two POS history reports as DataTables from rows that HistoryReportSQL returns: a
' change-promotion history and a move, combine, discount and delete order history. Each public
' function turns its date range or transaction key into query arguments, reads the front system
' type once, runs the matching query and then reshapes the raw rows into a table with fixed
' columns. A structure builder creates the columns and an insert helper fills each row, so column
' names must agree between the two. Errors raised inside the Try come back as False, with the
' exception text in resultText. Raw rows are edited in place when NULL cells are replaced by empty
' strings.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
''' <summary>
''' Every member is Shared and the class keeps no state between calls. Each public function takes
''' the caller's CDBUtil and MySqlConnection and returns its table and message through ByRef
''' parameters.
''' </summary>
Public Class POSTransactionHistoryReport
    ''' <summary>
    ''' Discount type IDs are compared against the DiscountTypeID column only when a
    ''' change-promotion row has no PromotionPriceName. An ID that is not listed here gives an empty
    ''' promotion name.
    ''' </summary>
    Private Const DISCOUNTTYPE_MEMBER As Integer = 1         ' ส่วนลดสมาชิก
    Private Const DISCOUNTTYPE_STAFF As Integer = 3          ' ส่วนลดพนักงาน
    Private Const DISCOUNTTYPE_COUPON As Integer = 4         ' ส่วนลดคูปอง
    Private Const DISCOUNTTYPE_VOUCHER As Integer = 5         ' ส่วนลด voucher
    Private Const DISCOUNTTYPE_OTHER As Integer = 6           ' ส่วนลดอื่น ๆ

    'BEGIN: Change promotion history report section ---------------------------------------
    Public Shared Function CreateChangePromotionHistoryReport(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                              ByVal frontFunction() As Integer, ByVal shopID() As Integer, _
                                                              ByVal dayFrom As Integer, ByVal monthFrom As Integer, ByVal yearFrom As Integer, _
                                                              ByVal dayTo As Integer, ByVal monthTo As Integer, ByVal yearTo As Integer, _
                                                              ByVal reportID As String, _
                                                              ByRef dtHistoryReport As DataTable, _
                                                              ByRef resultText As String) As Boolean
        ' The dates and lookups are built before the Try. An invalid day, month or year throws to
        ' the caller instead of returning False.
        Dim dateFrom As Date = New Date(yearFrom, monthFrom, dayFrom)
        ' Holds the raw rows from the change-promotion query. Its DBNull cells are overwritten
        ' with empty strings in place before the values are copied into the report table.
        Dim dtChangePromoHist As DataTable

        ' Only day, month and year go into these dates, so each Date carries a midnight time
        ' before it is formatted as MySQL text for the query.
        Dim strDatefrom As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(dateFrom)

        Dim strDateTo As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(New Date(yearTo, monthTo, dayTo))

        ' The front system type is read once and passed to the query. The front function table is
        ' loaded once, so ReturnOptCode can resolve each row's operation code from memory instead
        ' of querying per row.
        Dim frontSystemType As Integer = HistoryReportSQL.GetFrontSystemType(dbUtil, conn)
        Dim dtbFrontFunction As DataTable = HistoryReportSQL.ListFrontFunctionData(dbUtil, conn)
        Dim rowcnt As Integer
        Dim optCode As String
        Dim receiptNo As String
        Dim staffname As String

        Dim dtChangeTime As DateTime

        Try
            dtChangePromoHist = HistoryReportSQL.CreateHistoryOfChangePromotionReport(dbUtil, conn, frontFunction, shopID, _
                                                                       strDatefrom, strDateTo, frontSystemType, reportID)

            ' The output table is created only after the query returns. If the query throws,
            ' dtHistoryReport keeps whatever the caller passed in.
            dtHistoryReport = CreateChangePromotionHistoryDataTableStructure()
            ' A query with zero rows gives an empty table that still has all its columns, and the
            ' function returns True.
            For rowcnt = 0 To dtChangePromoHist.Rows.Count - 1
                ' FrontFunctionID goes to an Integer parameter, so a NULL in that column throws
                ' and the whole report returns False.
                optCode = ReturnOptCode(dtbFrontFunction, dtChangePromoHist.Rows(rowcnt)("FrontFunctionID"))

                ' A ReceiptID of 0 is shown as the transaction key instead of a receipt number.
                ' For example, TransactionID 15 on ComputerID 2 becomes "(15/2)". Otherwise the
                ' number is built by GetReceiptHeader from the header, year, month and ID.
                If dtChangePromoHist.Rows(rowcnt)("ReceiptID") = 0 Then
                    receiptNo = "(" & dtChangePromoHist.Rows(rowcnt)("TransactionID") & "/" & dtChangePromoHist.Rows(rowcnt)("ComputerID") & ")"
                Else
                    ' A NULL header is replaced by an empty string before it is read into the
                    ' String receiptNo and passed on as the prefix argument.
                    If (IsDBNull(dtChangePromoHist.Rows(rowcnt)("DocumentTypeHeader"))) Then
                        dtChangePromoHist.Rows(rowcnt)("DocumentTypeHeader") = ""
                    End If
                    receiptNo = dtChangePromoHist.Rows(rowcnt)("DocumentTypeHeader")
                    receiptNo = pRoMiSeUtil.pRoMiSeUtil.GetReceiptHeader(receiptNo,
                                                                         dtChangePromoHist.Rows(rowcnt)("ReceiptYear"),
                                                                         dtChangePromoHist.Rows(rowcnt)("ReceiptMonth"),
                                                                         dtChangePromoHist.Rows(rowcnt)("ReceiptID"))
                End If
                ' PromotionPriceName wins when present. Otherwise a label is built from the
                ' discount type with PriceGroupID in parentheses. For example, a staff discount
                ' with PriceGroupID 7 gives "ส่วนลดพนักงาน (7)".
                Dim promoName As String
                If Not IsDBNull(dtChangePromoHist.Rows(rowcnt)("PromotionPriceName")) Then
                    promoName = dtChangePromoHist.Rows(rowcnt)("PromotionPriceName")
                Else
                    Select Case dtChangePromoHist.Rows(rowcnt)("DiscountTypeID")
                        Case DISCOUNTTYPE_MEMBER 'ส่วนลดสมาชิก
                            promoName = "ส่วนลดสมาชิก (" & dtChangePromoHist.Rows(rowcnt)("PriceGroupID") & ")"
                        Case DISCOUNTTYPE_STAFF ' ส่วนลดพนักงาน
                            promoName = "ส่วนลดพนักงาน (" & dtChangePromoHist.Rows(rowcnt)("PriceGroupID") & ")"
                        Case DISCOUNTTYPE_COUPON ' ส่วนลดคูปอง
                            promoName = "ส่วนลดคูปอง (" & dtChangePromoHist.Rows(rowcnt)("PriceGroupID") & ")"
                        Case DISCOUNTTYPE_VOUCHER ' ส่วนลด voucher
                            promoName = "ส่วนลด voucher (" & dtChangePromoHist.Rows(rowcnt)("PriceGroupID") & ")"
                        Case DISCOUNTTYPE_OTHER ' ส่วนลดอื่น ๆ
                            ' For the other-discount type, the percent is shown when it is
                            ' non-zero, else the amount. A percent of 12.5 gives "ส่วนลดอื่น ๆ
                            ' 12.5 %", and a percent of 10 gives "… 10 %" because the ## places
                            ' are optional. A percent of 0 with an amount of 1500 gives
                            ' "ส่วนลดอื่น ๆ 1,500.00 บาท".
                            If dtChangePromoHist.Rows(rowcnt)("OtherPercentDiscount") <> 0 Then
                                promoName = "ส่วนลดอื่น ๆ " & Format(dtChangePromoHist.Rows(rowcnt)("OtherPercentDiscount"), "#,##0.##") & " %"
                            Else
                                promoName = "ส่วนลดอื่น ๆ " & Format(dtChangePromoHist.Rows(rowcnt)("OtherAmountDiscount"), "#,##0.00") & " บาท"
                            End If
                        Case Else
                            promoName = ""
                    End Select
                End If
                ' These NULL replacements write into the raw row, so the same cells can be passed
                ' straight to the String parameters of the insert helper. A DBNull passed there
                ' would fail to convert.
                If IsDBNull(dtChangePromoHist.Rows(rowcnt)("TableName")) Then
                    dtChangePromoHist.Rows(rowcnt)("TableName") = ""
                End If
                If IsDBNull(dtChangePromoHist.Rows(rowcnt)("ChangeStaffCode")) Then
                    dtChangePromoHist.Rows(rowcnt)("ChangeStaffCode") = ""
                End If
                If IsDBNull(dtChangePromoHist.Rows(rowcnt)("ChangeStaffFirstName")) Then
                    dtChangePromoHist.Rows(rowcnt)("ChangeStaffFirstName") = ""
                End If
                If IsDBNull(dtChangePromoHist.Rows(rowcnt)("ChangeStaffLastName")) Then
                    dtChangePromoHist.Rows(rowcnt)("ChangeStaffLastName") = ""
                End If
                ' First and last name are joined by two spaces. When both are missing, the staff
                ' name is just those two spaces.
                staffname = dtChangePromoHist.Rows(rowcnt)("ChangeStaffFirstName") & "  " & dtChangePromoHist.Rows(rowcnt)("ChangeStaffLastName")

                If IsDBNull(dtChangePromoHist.Rows(rowcnt)("ComputerName")) Then
                    dtChangePromoHist.Rows(rowcnt)("ComputerName") = ""
                End If

                ' A NULL change time becomes Date.MinValue, because the report column is typed
                ' DateTime and the insert helper takes a non-nullable DateTime.
                If Not IsDBNull(dtChangePromoHist.Rows(rowcnt)("ChangeDateTime")) Then
                    dtChangeTime = dtChangePromoHist.Rows(rowcnt)("ChangeDateTime")
                Else
                    dtChangeTime = Date.MinValue
                End If
                If IsDBNull(dtChangePromoHist.Rows(rowcnt)("HistoryNote")) Then
                    dtChangePromoHist.Rows(rowcnt)("HistoryNote") = ""
                End If

                ' TransactionID, ComputerID, ReceiptID, TableID and DiscountTypeID are not checked
                ' for NULL and go to Integer parameters. A NULL in any of them ends the loop and
                ' the report returns False.
                Call InsertDataIntoChangePromoHistoryDataTable(dtHistoryReport, dtChangePromoHist.Rows(rowcnt)("TransactionID"), _
                                                          dtChangePromoHist.Rows(rowcnt)("ComputerID"), _
                                                          dtChangePromoHist.Rows(rowcnt)("ReceiptID"), _
                                                          receiptNo, _
                                                          dtChangePromoHist.Rows(rowcnt)("TableID"), _
                                                          dtChangePromoHist.Rows(rowcnt)("TableName"), _
                                                          dtChangePromoHist.Rows(rowcnt)("FrontFunctionID"), _
                                                          optCode, _
                                                          dtChangePromoHist.Rows(rowcnt)("ChangeStaffCode"), _
                                                          staffname, _
                                                          dtChangeTime, _
                                                          dtChangePromoHist.Rows(rowcnt)("ComputerName"), _
                                                          promoName, dtChangePromoHist.Rows(rowcnt)("DiscountTypeID") _
                                                          , dtChangePromoHist.Rows(rowcnt)("HistoryNote"))
            Next
            ' resultText is empty on success. On failure it holds ex.ToString, which includes the
            ' exception type, message and stack trace.
            resultText = ""
            CreateChangePromotionHistoryReport = True
        Catch ex As Exception
            ' On failure dtHistoryReport stays assigned if it was already created, and holds the
            ' rows added before the exception.
            resultText = ex.ToString
            CreateChangePromotionHistoryReport = False
        End Try
    End Function

    ''' <summary>
    ''' Defines the change-promotion report columns. These names must match those written in
    ''' InsertDataIntoChangePromoHistoryDataTable, because assigning to an unknown column name on a
    ''' DataRow throws.
    ''' </summary>
    Private Shared Function CreateChangePromotionHistoryDataTableStructure() As DataTable
        Dim dtResult As New DataTable

        dtResult.Columns.Clear()
        dtResult.Columns.Add("TransactionID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("ComputerID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("ReceiptID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("ReceiptNo", Type.GetType("System.String"))
        dtResult.Columns.Add("TableID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("TableName", Type.GetType("System.String"))
        dtResult.Columns.Add("FrontFunctionID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("OperationCode", Type.GetType("System.String"))

        dtResult.Columns.Add("ChangeStaffCode", Type.GetType("System.String"))
        dtResult.Columns.Add("ChangeStaffName", Type.GetType("System.String"))
        ' ChangeDateTime is a real DateTime here, unlike the order report, which stores
        ' preformatted text for dates and times.
        dtResult.Columns.Add("ChangeDateTime", Type.GetType("System.DateTime"))
        dtResult.Columns.Add("ChangeComputerName", Type.GetType("System.String"))
        dtResult.Columns.Add("PromotionName", Type.GetType("System.String"))
        dtResult.Columns.Add("DiscountType", Type.GetType("System.Int32"))
        dtResult.Columns.Add("HistoryNote", Type.GetType("System.String"))

        CreateChangePromotionHistoryDataTableStructure = dtResult
    End Function

    ''' <summary>
    ''' Copies one set of already cleaned values into a new row of dtHistory. The table must have
    ''' the columns from CreateChangePromotionHistoryDataTableStructure.
    ''' </summary>
    Private Shared Sub InsertDataIntoChangePromoHistoryDataTable(ByVal dtHistory As DataTable, _
                                                ByVal transID As Integer, ByVal transComID As Integer, _
                                                ByVal receiptID As Integer, ByVal receiptNo As String, _
                                                ByVal tableID As Integer, _
                                                ByVal tableName As String, ByVal frontFunctionID As Integer, _
                                                ByVal optCode As String, ByVal changeStaffCode As String, _
                                                ByVal changeStaff As String, ByVal changeDateTime As DateTime, _
                                                ByVal changeComName As String, ByVal promoName As String, _
                                                ByVal discountType As Integer, ByVal historyNote As String)
        Dim newRow As DataRow

        newRow = dtHistory.NewRow()
        newRow.Item("OperationCode") = optCode
        newRow.Item("TransactionID") = transID
        newRow.Item("ComputerID") = transComID
        newRow.Item("ReceiptID") = receiptID
        newRow.Item("ReceiptNo") = receiptNo
        newRow.Item("TableID") = tableID
        newRow.Item("TableName") = tableName
        newRow.Item("ChangeStaffCode") = changeStaffCode
        newRow.Item("ChangeStaffName") = changeStaff
        newRow.Item("ChangeDateTime") = changeDateTime
        newRow.Item("ChangeComputerName") = changeComName
        newRow.Item("PromotionName") = promoName
        newRow.Item("DiscountType") = discountType
        newRow.Item("FrontFunctionID") = frontFunctionID
        newRow.Item("HistoryNote") = historyNote
        ' NewRow only creates a detached row with the table's schema. The row becomes part of the
        ' report here.
        dtHistory.Rows.Add(newRow)
    End Sub

    ''' <summary>
    ''' Resolves an operation code in three steps. It uses FrontFunctionCode from the front function
    ''' table when the ID is listed there, falls back to the hard-coded codes below otherwise, and
    ''' returns an empty string for any ID in neither.
    ''' </summary>
    Private Shared Function ReturnOptCode(ByVal dtFrontFunction As DataTable, ByVal frontFunctionID As Integer) As String
        Dim dr() As DataRow

        ' The filter is built by concatenating the integer ID, so ID 5 gives "FrontFunctionID =
        ' 5". When several rows match, the first one is used.
        dr = dtFrontFunction.Select("FrontFunctionID = " & frontFunctionID)

        ' The fallback codes apply only when the table has no row for the ID. The POSPOS_
        ' constants come from the imported POSMySQL.POSControl.
        If dr.Length = 0 Then
            Select Case frontFunctionID
                Case POSPOS_DISCOUNT_ORDER
                    ReturnOptCode = "D OR"  ' Discount order
                Case POSPOS_DELETE_ORDER
                    ReturnOptCode = "E OR"  ' Delete order
                Case POSPOS_PRINT_BILL
                    ReturnOptCode = "P BILL"  ' Print bill
                Case POSPOS_PRINT_FULL_BILL
                    ReturnOptCode = "P RECPT"  ' Print full bill
                Case POSPOS_INCREASE_RECEIPT_PRINT_COUNT
                    ReturnOptCode = "RE RECPT"  ' Increase receipt print count
                Case POSPOS_CHANGE_DISCOUNT
                    ReturnOptCode = "DN OR"  ' Change discount order -> Discount order new
                Case POSPOS_VOID_ORDER
                    ReturnOptCode = "V OR"  ' Void Order
                Case POSPOS_MOVE_TABLE
                    ReturnOptCode = "MV T"  '  Move table
                Case POSPOS_COMBINE_TABLE
                    ReturnOptCode = "CM T"  ' Combine table
                Case POSPOS_MOVE_ORDER
                    ReturnOptCode = "MV OR"  ' Move order
                Case POSPOS_MOVE_TABLE_ALL_ORDER
                    ReturnOptCode = "MT TA"  ' Move table all order
                Case POSPOS_COMBINE_TABLE_ALL_ORDER
                    ReturnOptCode = "CM TA"  ' Combine table all order
                Case POSPOS_COMBINE_ORDER_QTY
                    ReturnOptCode = "MV ORA"  ' Combine order amount
                Case POSPOS_RESERVE_TABLE_ONE_ORDER_NO
                    ReturnOptCode = "RE O"  ' Reserve table one order no.
                Case POSPOS_RESERVE_TABLE_ONE_ORDER_PC
                    ReturnOptCode = "RE O PC"  ' Reserve table one order PC.

                    ' Productivity Enhance
                Case POSPOS_PRODUCTIVITY_ENHANCE
                    ReturnOptCode = "PRO"  ' Productivity Enhance
                Case POSPOS_PRODUCTIVITY_ENHANCE_VO
                    ReturnOptCode = "PVO"  ' Void Order
                Case POSPOS_PRODUCTIVITY_ENHANCE_EO
                    ReturnOptCode = "PEO"  ' Delete order
                Case POSPOS_PRODUCTIVITY_ENHANCE_DO
                    ReturnOptCode = "O DRA"  ' Discount order

                Case 20
                    ReturnOptCode = "P FULL"  ' Print full bill
                Case 21
                    ReturnOptCode = "R FULL"  ' Increase Receipt Print Count
                Case POSPOS_MOVE_RECEIPT
                    ReturnOptCode = "V TRANS"  ' Move receipt to the other staff

                Case POSPOS_ADD_DISCOUNT
                    ReturnOptCode = "ADISC"  ' Add Discount
                Case POSPOS_REDUCE_DISCOUNT
                    ReturnOptCode = "RDISC"  ' Reduce Discount

                Case POSPOS_DISCOUNT_ORDER_AMOUNT
                    ReturnOptCode = "D ORA"
                Case POSPOS_VOID_ORDER_AMOUNT
                    ReturnOptCode = "V ORA"
                Case Else
                    ReturnOptCode = ""
            End Select
        Else
            ' FrontFunctionCode is read as a String, so a NULL code in a matching row throws. That
            ' exception surfaces as a False result from the calling report.
            ReturnOptCode = dr(0)("FrontFunctionCode")
        End If
    End Function

    'END:  Change promotion history report section-----------------------------------------

#Region "History of move/delete order report"
    ''' <summary>
    ''' Produces the order history for a set of shops over a date range. The three view flags and
    ''' reportID are passed to the query, which decides which operations come back. langID selects
    ''' the description column used for the function name.
    ''' </summary>
    Public Shared Function CreateHistoryOrderReportByDate( _
        ByVal dbUtil As CDBUtil, _
        ByVal conn As MySqlConnection, _
        ByVal shopID() As Integer, _
        ByVal dayFrom As Integer, _
        ByVal monthFrom As Integer, _
        ByVal yearFrom As Integer, _
        ByVal dayTo As Integer, _
        ByVal monthTo As Integer, _
        ByVal yearTo As Integer, _
        ByVal viewMoveTable As Boolean, _
        ByVal viewMoveOrder As Boolean, _
        ByVal viewDeleteOrder As Boolean, _
        ByVal langID As Integer, _
        ByVal reportID As String, _
        ByRef dtHistoryReport As DataTable, ByRef resultText As String) As Boolean

        Dim dateFrom As Date = New Date(yearFrom, monthFrom, dayFrom)
        Dim dtHistRawData As DataTable

        Dim strDatefrom As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(dateFrom)

        Dim strDateTo As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(New Date(yearTo, monthTo, dayTo))

        ' Like the date conversion, this lookup sits outside the Try, so a database error here
        ' propagates to the caller instead of giving False.
        Dim frontSystemType As Integer = HistoryReportSQL.GetFrontSystemType(dbUtil, conn)

        Try
            dtHistRawData = HistoryReportSQL.CreateHistoryOfOrderReportByDate( _
            dbUtil, conn, shopID, strDatefrom, strDateTo, frontSystemType, reportID, viewMoveTable, viewMoveOrder, viewDeleteOrder)

            ' All reshaping happens in CreateHistoryOrderReportDataTable inside the Try. A NULL or
            ' missing column in the raw data therefore yields False with the exception text.
            dtHistoryReport = CreateHistoryOrderReportDataTable(dtHistRawData, langID)

            resultText = ""
            Return True
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Produces the same order history for a single transaction, identified by TransactionID and
    ''' ComputerID, instead of by shop and date range.
    ''' </summary>
    Public Shared Function CreateHistoryOrderReportByTransaction( _
        ByVal dbUtil As CDBUtil, _
        ByVal conn As MySqlConnection, _
        ByVal transID As Integer, _
        ByVal transComID As Integer, _
        ByVal viewMoveTable As Boolean, _
        ByVal viewMoveOrder As Boolean, _
        ByVal viewDeleteOrder As Boolean, _
        ByVal langID As Integer, _
        ByVal reportID As String, _
        ByRef dtHistoryReport As DataTable, ByRef resultText As String) As Boolean

        Dim dtMoveOrderHist As DataTable

        ' This lookup is outside the Try, so its failures reach the caller as exceptions.
        Dim frontSystemType As Integer = HistoryReportSQL.GetFrontSystemType(dbUtil, conn)


        Try
            dtMoveOrderHist = HistoryReportSQL.CreateHistoryOfOrderReportByTransaction(dbUtil, conn, transID, transComID, _
                                                                       frontSystemType, reportID, _
                                                                       viewMoveTable, viewMoveOrder, viewDeleteOrder)
            ' The date header rows still apply here, so a transaction whose history spans several
            ' days gets one header per day.
            dtHistoryReport = CreateHistoryOrderReportDataTable(dtMoveOrderHist, langID)
            resultText = ""
            Return True
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Defines the order report columns. MoveDateTime and the amounts are strings because the table
    ''' mixes date header rows with detail rows. Header rows hold a long date, and detail rows hold
    ''' an HH:mm time and formatted quantities.
    ''' </summary>
    Private Shared Function CreateHistoryOrderDataTableStructure() As DataTable
        Dim dtResult As New DataTable

        dtResult.Columns.Clear()
        dtResult.Columns.Add("FromTransactionID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("FromComputerID", Type.GetType("System.Int32"))

        dtResult.Columns.Add("ToTransactionID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("ToComputerID", Type.GetType("System.Int32"))

        dtResult.Columns.Add("FromTableName", Type.GetType("System.String"))
        dtResult.Columns.Add("ToTableName", Type.GetType("System.String"))
        dtResult.Columns.Add("FromReceiptNo", Type.GetType("System.String"))
        dtResult.Columns.Add("ToReceiptNo", Type.GetType("System.String"))
        dtResult.Columns.Add("FromReceiptID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("ToReceiptID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("FrontFunctionID", Type.GetType("System.Int16"))
        dtResult.Columns.Add("FrontFunctionName", Type.GetType("System.String"))
        dtResult.Columns.Add("OperationCode", Type.GetType("System.String"))

        dtResult.Columns.Add("MoveStaffCode", Type.GetType("System.String"))
        dtResult.Columns.Add("MoveStaffName", Type.GetType("System.String"))
        dtResult.Columns.Add("MoveComputerName", Type.GetType("System.String"))
        dtResult.Columns.Add("MoveDateTime", Type.GetType("System.String"))
        dtResult.Columns.Add("ProductName", Type.GetType("System.String"))
        dtResult.Columns.Add("OriginalAmount", Type.GetType("System.String"))
        dtResult.Columns.Add("MoveAmount", Type.GetType("System.String"))
        dtResult.Columns.Add("MoveFromReference", Type.GetType("System.String"))
        dtResult.Columns.Add("MoveToReference", Type.GetType("System.String"))
        dtResult.Columns.Add("HistoryNote", Type.GetType("System.String"))

        CreateHistoryOrderDataTableStructure = dtResult
    End Function

    ''' <summary>
    ''' Writes one order report row. Date header rows pass -1 for every ID and empty strings for
    ''' every text field except MoveDateTime.
    ''' </summary>
    Private Shared Sub InsertDataIntoHistoryOrderDataTable( _
            ByVal dtHistory As DataTable, _
            ByVal fromTransID As Integer, _
            ByVal fromComID As Integer, _
            ByVal toTransID As Integer, _
            ByVal toComID As Integer, _
            ByVal fromTableName As String, _
            ByVal toTableName As String, _
            ByVal fromReceiptNo As String, _
            ByVal toReceiptNo As String, _
            ByVal fromReceiptID As Integer, _
            ByVal toReceiptID As Integer, _
            ByVal frontFunctionID As Integer, _
            ByVal frontFunctionName As String, _
            ByVal optCode As String, _
            ByVal moveStaffCode As String, _
            ByVal moveStaffName As String, _
            ByVal moveDateTime As String, _
            ByVal moveComputerName As String, _
            ByVal productName As String, _
            ByVal originalAmount As String, _
            ByVal moveAmount As String, _
            ByVal moveFromRef As String, _
            ByVal moveToRef As String, _
            ByVal historyNote As String)

        Dim newRow As DataRow

        newRow = dtHistory.NewRow()
        newRow.Item("OperationCode") = optCode
        newRow.Item("FromTableName") = fromTableName
        newRow.Item("ToTableName") = toTableName
        newRow.Item("FromReceiptNo") = fromReceiptNo
        newRow.Item("ToReceiptNo") = toReceiptNo
        newRow.Item("FromReceiptID") = fromReceiptID
        newRow.Item("ToReceiptID") = toReceiptID
        newRow.Item("ProductName") = productName
        newRow.Item("OriginalAmount") = originalAmount
        newRow.Item("MoveAmount") = moveAmount
        newRow.Item("MoveStaffCode") = moveStaffCode
        newRow.Item("MoveStaffName") = moveStaffName
        newRow.Item("MoveDateTime") = moveDateTime
        newRow.Item("MoveComputerName") = moveComputerName
        newRow.Item("MoveFromReference") = moveFromRef
        newRow.Item("MoveToReference") = moveToRef

        newRow.Item("FromTransactionID") = fromTransID
        newRow.Item("FromComputerID") = fromComID
        newRow.Item("ToTransactionID") = toTransID
        newRow.Item("ToComputerID") = toComID

        newRow.Item("FrontFunctionID") = frontFunctionID
        newRow.Item("FrontFunctionName") = frontFunctionName
        newRow.Item("HistoryNote") = historyNote
        dtHistory.Rows.Add(newRow)
    End Sub

    ''' <summary>
    ''' Converts raw history rows into report rows, inserting a date header row before the first
    ''' detail row of each new day. The raw table is edited in place where receipt header cells are
    ''' NULL.
    ''' </summary>
    Private Shared Function CreateHistoryOrderReportDataTable(ByVal dtHistRawData As DataTable, ByVal displayLangID As Integer) As DataTable
        Dim dtHistOrderReport As DataTable
        Dim rowcnt As Integer
        Dim i As Integer
        Dim dtMoveTime As Date
        Dim prevDate As Date
        Dim originalAmount As String
        Dim moveAmount As String
        Dim prodName As String
        Dim frontFunctionName As String
        Dim fromReceiptNo As String
        Dim fromTableName As String
        Dim toReceiptNo As String
        Dim toTableName As String
        Dim moveDateTime As String
        Dim optCode As String
        Dim moveStaffCode As String
        Dim moveStaffName As String
        Dim moveComp As String
        Dim fromRef As String
        Dim fromReceiptID As Integer
        Dim toRef As String
        Dim toReceiptID As Integer
        Dim prodNameCol As String = "Description"

        Dim histNote As String

        dtHistOrderReport = CreateHistoryOrderDataTableStructure()

        ' prevDate starts one day before the first row's date, so the first row is certain to get
        ' a header. For a first row on day D, prevDate is set to D minus one. With no rows,
        ' prevDate keeps its default and the loop below does not run.
        If dtHistRawData.Rows.Count > 0 Then
            dtMoveTime = dtHistRawData.Rows(0)("MoveDateTime")
            prevDate = dtMoveTime.Date.AddDays(-1)
        End If

        ' When displayLangID is 2, the name column switches to Description_TH, but only if the raw
        ' table has it; the name match ignores case. Otherwise Description stays. The value read
        ' this way fills FrontFunctionName, not the product name.
        If displayLangID = 2 Then
            For i = 0 To dtHistRawData.Columns.Count - 1
                If UCase(dtHistRawData.Columns(i).ColumnName) = "DESCRIPTION_TH" Then
                    prodNameCol = "Description_TH"
                End If
            Next
        End If

        ' MoveDateTime is cast to Date without a NULL check, so a NULL move time throws.
        For rowcnt = 0 To dtHistRawData.Rows.Count - 1
            dtMoveTime = dtHistRawData.Rows(rowcnt)("MoveDateTime")
            ' A header row is added each time a row's day differs from the previous row's day, so
            ' rows that are not ordered by time produce repeated headers. The month name in the
            ' header follows the current culture.
            If prevDate <> dtMoveTime.Date Then
                prevDate = dtMoveTime.Date
                moveDateTime = Format(prevDate, "dd MMMM yyyy")
                Call InsertDataIntoHistoryOrderDataTable(dtHistOrderReport, -1, -1, -1, -1, "", "", "", "", _
                                                    -1, -1, -1, "", _
                                                    "", "", "", moveDateTime, "", "", "", "", "", "", "")
            End If
            If Not IsDBNull(dtHistRawData.Rows(rowcnt)("TableName")) Then
                fromTableName = dtHistRawData.Rows(rowcnt)("TableName")
            Else
                fromTableName = ""
            End If

            If Not IsDBNull(dtHistRawData.Rows(rowcnt)("ToTableName")) Then
                toTableName = dtHistRawData.Rows(rowcnt)("ToTableName")
            Else
                toTableName = ""
            End If

            ' The code is taken straight from FrontFunctionCode, not through ReturnOptCode, so
            ' this report has no fallback codes and throws on a NULL code.
            optCode = dtHistRawData.Rows(rowcnt)("FrontFunctionCode")
            If Not IsDBNull(dtHistRawData.Rows(rowcnt)(prodNameCol)) Then
                frontFunctionName = dtHistRawData.Rows(rowcnt)(prodNameCol)
            Else
                frontFunctionName = ""
            End If
            ' Move-order and combine-quantity rows show the product with both the original and the
            ' moved amount. Discount, change-discount and void rows show only the original amount.
            ' All other rows show "-" with empty amounts. For example, OrderAmount 3 and
            ' MoveAmount 1.5 become "3" and "1.5".
            Select Case dtHistRawData.Rows(rowcnt)("FrontFunctionID")
                Case POSPOS_MOVE_ORDER, POSPOS_COMBINE_ORDER_QTY

                    prodName = dtHistRawData.Rows(rowcnt)("ProductName")
                    originalAmount = Format(dtHistRawData.Rows(rowcnt)("OrderAmount"), "#,##0.##")
                    moveAmount = Format(dtHistRawData.Rows(rowcnt)("MoveAmount"), "#,##0.##")

                Case POSPOS_CHANGE_DISCOUNT, POSPOS_DISCOUNT_ORDER, POSPOS_DISCOUNT_ORDER_AMOUNT, POSPOS_VOID_ORDER, POSPOS_VOID_ORDER_AMOUNT
                    prodName = dtHistRawData.Rows(rowcnt)("ProductName")
                    originalAmount = Format(dtHistRawData.Rows(rowcnt)("OrderAmount"), "#,##0.##")
                    moveAmount = ""
                Case Else
                    prodName = "-"
                    originalAmount = ""
                    moveAmount = ""
            End Select

            ' On the source side, a receipt ID of 0 gives the reference
            ' "(TransactionID/ComputerID)", a receipt ID of -1 and an empty receipt number.
            ' Otherwise the reference is "#" plus the header and receipt ID, so header "INV" with
            ' receipt 120 gives "#INV/120".
            If dtHistRawData.Rows(rowcnt)("FromReceiptID") = 0 Then
                fromRef = "(" & dtHistRawData.Rows(rowcnt)("TransactionID") & "/" & dtHistRawData.Rows(rowcnt)("ComputerID") & ")"
                fromReceiptID = -1
                fromReceiptNo = ""
            Else
                If (IsDBNull(dtHistRawData.Rows(rowcnt)("FromDocumentTypeHeader"))) Then
                    dtHistRawData.Rows(rowcnt)("FromDocumentTypeHeader") = ""
                End If

                fromRef = "#" & dtHistRawData.Rows(rowcnt)("FromDocumentTypeHeader") & "/" & dtHistRawData.Rows(rowcnt)("FromReceiptID")
                fromReceiptID = dtHistRawData.Rows(rowcnt)("FromReceiptID")

                fromReceiptNo = pRoMiSeUtil.pRoMiSeUtil.GetReceiptHeader(dtHistRawData.Rows(rowcnt)("FromDocumentTypeHeader") _
                                                                         , dtHistRawData.Rows(rowcnt)("FromReceiptYear") _
                                                                         , dtHistRawData.Rows(rowcnt)("FromReceiptMonth") _
                                                                         , dtHistRawData.Rows(rowcnt)("FromReceiptID"))
            End If

            ' Discount-order, change-discount and void-order rows have their destination fields
            ' blanked regardless of ToReceiptID. The amount variants of discount and void are not
            ' in this list, so they go through the ToReceiptID check below.
            Select Case dtHistRawData.Rows(rowcnt)("FrontFunctionID")
                Case POSPOS_DISCOUNT_ORDER, POSPOS_CHANGE_DISCOUNT, POSPOS_VOID_ORDER
                    toRef = ""
                    toReceiptID = -1
                    toReceiptNo = ""
                Case Else
                    ' A destination receipt ID of 0 is shown as "(ToTransactionID/ToComputerID)".
                    ' Otherwise the reference and receipt number are built from the To columns,
                    ' the same way as the source side.
                    If dtHistRawData.Rows(rowcnt)("ToReceiptID") = 0 Then
                        toRef = "(" & dtHistRawData.Rows(rowcnt)("ToTransactionID") & "/" & dtHistRawData.Rows(rowcnt)("ToComputerID") & ")"
                        toReceiptID = -1
                        toReceiptNo = ""
                    Else
                        If (IsDBNull(dtHistRawData.Rows(rowcnt)("ToDocumentTypeHeader"))) Then
                            dtHistRawData.Rows(rowcnt)("ToDocumentTypeHeader") = ""
                        End If

                        toRef = "#" & dtHistRawData.Rows(rowcnt)("ToDocumentTypeHeader") & "/" & dtHistRawData.Rows(rowcnt)("ToReceiptID")
                        toReceiptID = dtHistRawData.Rows(rowcnt)("ToReceiptID")
                        toReceiptNo = pRoMiSeUtil.pRoMiSeUtil.GetReceiptHeader(dtHistRawData.Rows(rowcnt)("ToDocumentTypeHeader") _
                                                                               , dtHistRawData.Rows(rowcnt)("ToReceiptYear") _
                                                                               , dtHistRawData.Rows(rowcnt)("ToReceiptMonth") _
                                                                               , dtHistRawData.Rows(rowcnt)("ToReceiptID"))
                    End If
            End Select

            ' Detail rows carry only the time, because the date appears in the header row above
            ' them.
            moveDateTime = Format(dtMoveTime, "HH:mm")
            ' MoveStaffCode is read as a String with no NULL check, so a NULL code throws. The
            ' names are joined with a single space, unlike the two spaces used in the
            ' change-promotion report.
            moveStaffCode = dtHistRawData.Rows(rowcnt)("MoveStaffCode")
            moveStaffName = dtHistRawData.Rows(rowcnt)("MoveStaffFirstName") & " " & dtHistRawData.Rows(rowcnt)("MoveStaffLastName")
            If Not IsDBNull(dtHistRawData.Rows(rowcnt)("ComputerName")) Then
                moveComp = dtHistRawData.Rows(rowcnt)("ComputerName")
            Else
                moveComp = ""
            End If
            ' The history note is trimmed here, whereas the change-promotion report copies its
            ' note untrimmed.
            If Not IsDBNull(dtHistRawData.Rows(rowcnt)("HistoryNote")) Then
                histNote = Trim(dtHistRawData.Rows(rowcnt)("HistoryNote"))
            Else
                histNote = ""
            End If

            ' ToTransactionID and ToComputerID are passed even for rows whose destination fields
            ' were blanked. A NULL in either one throws on conversion to Integer.
            Call InsertDataIntoHistoryOrderDataTable(dtHistOrderReport, _
                                                    dtHistRawData.Rows(rowcnt)("TransactionID"), _
                                                    dtHistRawData.Rows(rowcnt)("ComputerID"), _
                                                    dtHistRawData.Rows(rowcnt)("ToTransactionID"), _
                                                    dtHistRawData.Rows(rowcnt)("ToComputerID"), _
                                                    fromTableName, _
                                                    toTableName, _
                                                    fromReceiptNo, _
                                                    toReceiptNo, _
                                                    fromReceiptID, _
                                                    toReceiptID, _
                                                    dtHistRawData.Rows(rowcnt)("FrontFunctionID"), _
                                                    frontFunctionName, _
                                                    optCode, _
                                                    moveStaffCode, _
                                                    moveStaffName, _
                                                    moveDateTime, _
                                                    moveComp, _
                                                    prodName, _
                                                    originalAmount, _
                                                    moveAmount, _
                                                    fromRef, _
                                                    toRef, _
                                                    histNote)
        Next

        ' When there are no raw rows, the returned table has all its columns and no rows, header
        ' rows included.
        Return dtHistOrderReport
    End Function

#End Region
End Class

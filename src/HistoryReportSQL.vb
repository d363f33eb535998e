Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient

''' <summary>
''' Groups shared report builders that all follow one pattern. Each one stages data in work tables
''' in the MySQL database and names every work table with a caller-given suffix. A work table is
''' dropped and recreated before use, then filled by INSERT…SELECT statements run through
''' dbUtil.sqlExecute. The builder reads its result once with dbUtil.List and then drops the work
''' tables. Every statement runs on the single objCnn passed in, in the order written.
''' </summary>
Public Class HistoryReportSQL
    ''' <summary>
    ''' Returns one row per recorded promotion or discount change for transactions of the given
    ''' shops and sale dates, ordered by ChangeDateTime. Each row carries the changing staff,
    ''' receipt details, table name, price group name and computer name. reportID is appended to
    ''' every work table name, so two runs with different suffixes use separate tables.
    ''' </summary>
    Public Shared Function CreateHistoryOfChangePromotionReport(ByVal dbUtil As CDBUtil, _
                                                           ByVal objCnn As MySqlConnection, _
                                                           ByVal frontFunctionID() As Integer, _
                                                           ByVal shopID() As Integer, _
                                                           ByVal startSaleDate As String, _
                                                           ByVal endSaleDate As String, _
                                                           ByVal fSystemType As Integer, _
                                                           ByVal reportID As String) As DataTable
        ' tempSQL is reused for two things: first it holds the shop condition, and later the
        ' document type rule once the transaction selection no longer needs the shop condition.
        Dim sql, addOnWhere, promoDiscWhere, tempSQL As String
        Dim dt As DataTable

        Dim i As Integer

        'Construct SQL Statement for Sale Date        

        addOnWhere = ""


        ' The date bounds are spliced into the SQL unquoted, so the caller must pass a ready SQL
        ' expression such as a quoted date literal. An empty string leaves that side of the range
        ' open. The clause starts with AND because it is appended after the shop condition.
        If startSaleDate <> "" Then
            addOnWhere = " AND SaleDate >= " & startSaleDate & " "
        End If

        If endSaleDate <> "" Then
            addOnWhere = addOnWhere & " AND SaleDate <= " & endSaleDate & " "
        End If

        ' Builds the shop condition. One ID gives "ShopID = n". For several IDs, for example {3,
        ' 5}, the loop builds "3, 5, " and Mid trims the last two characters, giving "ShopID IN
        ' (3, 5)". An empty array leaves tempSQL empty, which falls through to "ShopID <> 0", so
        ' every shop with a nonzero ID is included.
        If shopID.Length = 1 Then
            tempSQL = " ShopID = " & shopID(0) & " "
        Else
            tempSQL = ""
            For i = 0 To shopID.Length - 1
                tempSQL = tempSQL & shopID(i) & ", "
            Next
            If tempSQL <> "" Then
                tempSQL = " ShopID IN (" & Mid(tempSQL, 1, Len(tempSQL) - 2) & ") "
            Else
                tempSQL = " ShopID <> 0 "
            End If
        End If

        ' Builds the function filter the same way, already prefixed with AND. An empty array
        ' yields a single space, which applies no FrontFunctionID condition at all, so changes of
        ' every function are kept.
        If frontFunctionID.Length = 1 Then
            promoDiscWhere = " AND FrontFunctionID = " & frontFunctionID(0)
        Else
            promoDiscWhere = ""
            For i = 0 To frontFunctionID.Length - 1
                promoDiscWhere = promoDiscWhere & frontFunctionID(i) & ", "
            Next
            If promoDiscWhere <> "" Then
                promoDiscWhere = " AND FrontFunctionID IN (" & Mid(promoDiscWhere, 1, Len(promoDiscWhere) - 2) & ") "
            Else
                promoDiscWhere = " "
            End If
        End If

        ' Dropping first ensures that rows left by an earlier run that stopped before its cleanup
        ' cannot join this run. The following Create If Not Exists therefore always makes a fresh,
        ' empty table.
        sql = "Drop Table If Exists SelectTransactionTemp" & reportID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists SelectTransactionTemp" & reportID & " (TransactionID int NOT NULL, " & _
                "ComputerID int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        ' Candidate transactions are collected from both OrderTransaction and
        ' OrderTransactionFront using the same shop and date filter. The two-column table has no
        ' key, so nothing here removes a pair that appears in both sources.
        sql = "Insert INTO SelectTransactionTemp" & reportID & " Select TransactionID, ComputerID From " & _
                    "OrderTransaction Where " & tempSQL & addOnWhere
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Insert INTO SelectTransactionTemp" & reportID & " Select TransactionID, ComputerID From " & _
                    "OrderTransactionFront Where " & tempSQL & addOnWhere
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists ChangePromoTemp" & reportID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists ChangePromoTemp" & reportID & " (TransactionID int NOT NULL, " & _
                "ComputerID int NOT NULL, DiscountTypeID int NOT NULL, " & _
                " LinkID int NOT NULL, VoucherID int NOT NULL, PriceGroupID int NOT NULL, " & _
                " OtherPercentDiscount decimal(10,4), OtherAmountDiscount decimal(18,4), " & _
                "ChangeStaffID int NOT NULL, " & _
                " ChangeStaffCode varchar(20) NULL, ChangeStaffFirstName varchar(50), ChangeStaffLastName varchar(50), " & _
                " ChangeDateTime datetime, ChangeComputerID int NOT NULL, FrontFunctionID int NOT NULL, " & _
                " HistoryNote text NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        ' Copies each change-history row whose TransactionID and ComputerID both match a selected
        ' transaction, and joins Staffs for the code and names. Because this is an inner join, a
        ' change whose ChangeStaffID has no Staffs row is not reported. promoDiscWhere then
        ' narrows the rows by FrontFunctionID.
        sql = "Insert INTO ChangePromoTemp" & reportID & "(TransactionID, ComputerID, DiscountTypeID, " & _
                    "LinkID, VoucherID, PriceGroupID, OtherPercentDiscount, OtherAmountDiscount, " & _
                    "ChangeStaffID, ChangeStaffCode, ChangeStaffFirstName, ChangeStaffLastName, " & _
                    "ChangeDateTime, ChangeComputerID, FrontFunctionID, HistoryNote) " & _
                    "Select hc.TransactionID, hc.ComputerID, hc.DiscountTypeID, hc.LinkID, hc.VoucherID, " & _
                    " hc.PriceGroupID, hc.OtherPercentDiscount, hc.OtherAmountDiscount, hc.ChangeStaffID, " & _
                    " s.StaffCode, s.StaffFirstName, s.StaffLastName, hc.ChangeDateTime, hc.ChangeComputerID, " & _
                    " hc.FrontFunctionID, hc.HistoryNote From SelectTransactionTemp" & reportID & " ot, HistoryOfChangePromotionDetail hc, " & _
                    " Staffs s Where ot.TransactionID = hc.TransactionID AND ot.ComputerID = hc.ComputerID AND " & _
                    " s.StaffID = hc.ChangeStaffID " & promoDiscWhere

        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists ChangeTransactionDetailTemp" & reportID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        ' Holds receipt details per changed transaction. The final select reaches ChangePromoTemp
        ' only through this table, so a transaction that gets no row here drops out of the result.
        sql = "Create Table If Not Exists ChangeTransactionDetailTemp" & reportID & " (TransactionID int NOT NULL, " & _
                "ComputerID int NOT NULL, DocType int NOT NULL, " & _
                " ReceiptYear int NOT NULL, ReceiptMonth tinyint NOT NULL, ReceiptID int NOT NULL, " & _
                " DocumentTypeHeader varchar(20) NULL, TransactionStatusID int NOT NULL, SaleDate Date NULL, " & _
                " ShopID int NOT NULL, TableID int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        ' Indexes the join key used by the final select. The table was just recreated, so adding
        ' an index of this name cannot clash with an existing one.
        sql = "ALTER TABLE ChangeTransactionDetailTemp" & reportID & " ADD INDEX ChangeTransDetailIndex " & _
                "(TransactionID, ComputerID);"
        dbUtil.sqlExecute(sql, objCnn)

        ' Chooses which DocumentType rows supply the header. Value 0 uses rows stored with
        ' ComputerID 0, and 1 uses the rows of the computer that closed the transaction
        ' (ot.CloseComputerID). Any other value applies no computer filter, so every DocumentType
        ' row matching the doc type, shop 0 and language 1 can join.
        If fSystemType = 0 Then
            tempSQL = " AND dt.ComputerID = 0 "
        ElseIf fSystemType = 1 Then
            tempSQL = " AND dt.ComputerID = ot.CloseComputerID "
        Else
            tempSQL = " "
        End If

        ' First of three inserts that split transactions by receipt state; this one takes
        ' transactions with a nonzero ReceiptID and reads DocumentTypeHeader from DocumentType.
        ' Together the three inserts give detail rows to changed transactions with or without a
        ' receipt, and even to those missing from OrderTransaction. A receipted transaction with
        ' no matching DocumentType row gets no row at all.
        sql = "Insert INTO ChangeTransactionDetailTemp" & reportID & "(TransactionID, ComputerID, DocType, " & _
              "ReceiptYear, ReceiptMonth, ReceiptID, DocumentTypeHeader, TransactionStatusID, " & _
              "SaleDate, ShopID, TableID) " & _
              "Select Distinct mt.TransactionID, mt.ComputerID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, " & _
              " ot.ReceiptID, dt.DocumentTypeHeader, ot.TransactionStatusID, ot.SaleDate, ot.ShopID, ot.TableID " & _
              "From ChangePromoTemp" & reportID & " mt, OrderTransaction ot, DocumentType dt Where " & _
              "mt.TransactionID = ot.TransactionID AND mt.ComputerID = ot.ComputerID AND " & _
              " ot.DocType = dt.DocumentTypeID AND dt.ShopID = 0 AND dt.LangID = 1 " & tempSQL & _
              " AND ot.ReceiptID <> 0 "
        dbUtil.sqlExecute(sql, objCnn)

        ' Transactions with ReceiptID 0 skip the DocumentType lookup and store an empty header
        ' instead.
        sql = "Insert INTO ChangeTransactionDetailTemp" & reportID & "(TransactionID, ComputerID, DocType, " & _
              "ReceiptYear, ReceiptMonth, ReceiptID, DocumentTypeHeader, TransactionStatusID, " & _
              "SaleDate, ShopID, TableID) " & _
              "Select Distinct mt.TransactionID, mt.ComputerID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, " & _
              " ot.ReceiptID, '', ot.TransactionStatusID, ot.SaleDate, ot.ShopID, ot.TableID " & _
              "From ChangePromoTemp" & reportID & " mt, OrderTransaction ot Where " & _
              "mt.TransactionID = ot.TransactionID AND mt.ComputerID = ot.ComputerID AND " & _
              " ot.ReceiptID = 0 "
        dbUtil.sqlExecute(sql, objCnn)

        ' The LEFT JOIN combined with "ot.TransactionID Is NULL" keeps only changed transactions
        ' absent from OrderTransaction. They get zero receipt fields, status -1, a NULL sale date,
        ' shop 0 and table 0, so their change rows still reach the report.
        sql = "Insert INTO ChangeTransactionDetailTemp" & reportID & "(TransactionID, ComputerID, DocType, " & _
              "ReceiptYear, ReceiptMonth, ReceiptID, DocumentTypeHeader, TransactionStatusID, " & _
              "SaleDate, ShopID, TableID) " & _
              "Select Distinct mt.TransactionID, mt.ComputerID, 0,0,0,0, '', -1, NULL, 0, 0 " & _
              "From ChangePromoTemp" & reportID & " mt LEFT OUTER JOIN OrderTransaction ot ON " & _
              " mt.TransactionID = ot.TransactionID AND mt.ComputerID = ot.ComputerID Where " & _
              "ot.TransactionID Is NULL "
        dbUtil.sqlExecute(sql, objCnn)

        ' Returns every ChangePromoTemp column plus the receipt fields. The outer joins keep a row
        ' even when its table, change computer or price group has no name, leaving those columns
        ' NULL. Rows come back in ChangeDateTime order.
        sql = "Select cp.*, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, ot.DocumentTypeHeader, " & _
                " ot.TransactionStatusID, ot.SaleDate, ot.ShopID, ot.TableID, t.TableName, " & _
                " pg.PromotionPriceName, c.ComputerName From ChangeTransactionDetailTemp" & reportID & " ot JOIN " & _
                "ChangePromoTemp" & reportID & " cp ON " & _
                " ot.TransactionID = cp.TransactionID AND ot.ComputerID = cp.ComputerID " & _
                " LEFT OUTER JOIN TableNo t ON ot.TableID = t.TableID LEFT OUTER JOIN ComputerName c " & _
                " ON c.ComputerID = cp.ChangeComputerID LEFT OUTER JOIN " & _
                " PromotionPriceGroup pg ON pg.PriceGroupID = cp.PriceGroupID " & _
                " Order by cp.ChangeDateTime "

        ' The rows are read here, before the work tables they come from are dropped below.
        dt = dbUtil.List(sql, objCnn)

        sql = "Drop Table If Exists ChangePromoTemp" & reportID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists ChangeTransactionDetailTemp" & reportID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        Return dt

    End Function

    ''' <summary>
    ''' Reads FrontSystemType from the first row of Property; this is the value callers pass as
    ''' fSystemType to the report builders. An empty Property table yields 1, which selects the
    ''' CloseComputerID document type rule. The Item value is converted to Integer on return.
    ''' </summary>
    Public Shared Function GetFrontSystemType(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        Dim dt As DataTable
        Dim sql As String

        sql = "Select * From Property "

        dt = dbUtil.List(sql, objCnn)

        If dt.Rows.Count = 0 Then
            Return 1
        End If

        Return dt.Rows(0).Item("FrontSystemType")

    End Function

    ''' <summary>
    ''' Returns every row of FrontFunctionDescription without a filter. The order-history report
    ''' joins this same table but keeps only rows with DisplayInReport &gt; 0.
    ''' </summary>
    Public Shared Function ListFrontFunctionData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim dt As DataTable
        Dim sql As String

        sql = "Select * From FrontFunctionDescription "

        dt = dbUtil.List(sql, objCnn)

        Return dt

    End Function

    ''' <summary>
    ''' Fills SelectTransactionTemp with the transactions of the chosen shops and sale dates, then
    ''' hands off to CreateHistoryOfOrderReport, which reads that table. posComID is the suffix for
    ''' the work tables of both steps, so it must be the same in both.
    ''' </summary>
    Public Shared Function CreateHistoryOfOrderReportByDate(ByVal dbUtil As CDBUtil, _
                                                           ByVal objCnn As MySqlConnection, _
                                                           ByVal shopID() As Integer, _
                                                           ByVal startSaleDate As String, _
                                                           ByVal endSaleDate As String, _
                                                           ByVal fSystemType As Integer, _
                                                           ByVal posComID As String, _
                                                           ByVal viewMoveTable As Boolean, _
                                                           ByVal viewMoveOrder As Boolean, _
                                                           ByVal viewDeleteOrder As Boolean) As DataTable
        Dim sql, addOnWhere As String

        Dim i As Integer

        'Construct SQL Statement for Sale Date        

        addOnWhere = ""

        ' An empty shop array returns an empty DataTable immediately, before any work table is
        ' touched. One shop gives "ShopID = n". Several shops build "a, b, " and Mid trims the
        ' trailing ", " to form an IN list.
        Select Case shopID.Length
            Case 0
                Return New DataTable
            Case 1
                addOnWhere = " ShopID = " & shopID(0) & " "
            Case Else
                addOnWhere = ""
                For i = 0 To shopID.Length - 1
                    addOnWhere = addOnWhere & shopID(i) & ", "
                Next
                addOnWhere = " ShopID IN (" & Mid(addOnWhere, 1, Len(addOnWhere) - 2) & ") "
        End Select

        ' The date bounds follow the shop condition and are pasted in unquoted, so they must
        ' already be valid SQL expressions. An empty string leaves that side of the range open.
        If startSaleDate <> "" Then
            addOnWhere = addOnWhere & " AND SaleDate >= " & startSaleDate & " "
        End If

        If endSaleDate <> "" Then
            addOnWhere = addOnWhere & " AND SaleDate <= " & endSaleDate & " "
        End If

        sql = "Drop Table If Exists SelectTransactionTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists SelectTransactionTemp" & posComID & " (TransactionID int NOT NULL, " & _
                "ComputerID int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        ' Both OrderTransaction and OrderTransactionFront feed the selection with the same
        ' condition. The explicit column list matches the two-column table created just above.
        sql = "Insert INTO SelectTransactionTemp" & posComID & "(TransactionID, ComputerID) Select TransactionID, ComputerID From " & _
                    "OrderTransaction Where " & addOnWhere
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Insert INTO SelectTransactionTemp" & posComID & "(TransactionID, ComputerID) Select TransactionID, ComputerID From " & _
                    "OrderTransactionFront Where " & addOnWhere
        dbUtil.sqlExecute(sql, objCnn)

        Return CreateHistoryOfOrderReport(dbUtil, objCnn, fSystemType, posComID, _
                                                   viewMoveTable, viewMoveOrder, viewDeleteOrder)

    End Function

    ''' <summary>
    ''' Runs the order-history report for one transaction. SelectTransactionTemp is rebuilt to hold
    ''' exactly the pair (transID, transComID) before CreateHistoryOfOrderReport reads it with the
    ''' same posComID.
    ''' </summary>
    Public Shared Function CreateHistoryOfOrderReportByTransaction(ByVal dbUtil As CDBUtil, _
                                                           ByVal objCnn As MySqlConnection, _
                                                           ByVal transID As Integer, _
                                                           ByVal transComID As Integer, _
                                                           ByVal fSystemType As Integer, _
                                                           ByVal posComID As String, _
                                                           ByVal viewMoveTable As Boolean, _
                                                           ByVal viewMoveOrder As Boolean, _
                                                           ByVal viewDeleteOrder As Boolean) As DataTable


        Dim sql As String

        sql = "Drop Table If Exists SelectTransactionTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists SelectTransactionTemp" & posComID & " (TransactionID int NOT NULL, " & _
                "ComputerID int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        ' No column list is given, so the two values fill TransactionID and ComputerID in table
        ' order. Both are integers and are spliced in as numbers.
        sql = "Insert INTO SelectTransactionTemp" & posComID & " VALUES(" & _
                transID & ", " & transComID & ")"

        dbUtil.sqlExecute(sql, objCnn)

        Return CreateHistoryOfOrderReport(dbUtil, objCnn, fSystemType, posComID, _
                                                   viewMoveTable, viewMoveOrder, viewDeleteOrder)
    End Function

    ''' <summary>
    ''' Builds move-table, move-order and delete-order history for the transactions already in
    ''' SelectTransactionTemp with this suffix, so the caller must fill that table first. Each view
    ''' flag decides whether its work table is created, filled, merged into the result and dropped.
    ''' Returns the merged events with FrontFunctionDescription columns and the computer name,
    ''' ordered by MoveDateTime.
    ''' </summary>
    Private Shared Function CreateHistoryOfOrderReport(ByVal dbUtil As CDBUtil, _
                                                           ByVal objCnn As MySqlConnection, _
                                                           ByVal fSystemType As Integer, _
                                                           ByVal posComID As String, _
                                                           ByVal viewMoveTable As Boolean, _
                                                           ByVal viewMoveOrder As Boolean, _
                                                           ByVal viewDeleteOrder As Boolean) As DataTable
        Dim sql As String
        Dim joinOrderCon As String
        Dim detailSQL As String

        If viewMoveTable = True Then

            sql = "Drop Table If Exists MoveTableTemp" & posComID & ";"
            dbUtil.sqlExecute(sql, objCnn)

            sql = "Create Table If Not Exists MoveTableTemp" & posComID & " (TransactionID int NOT NULL, " & _
                    "ComputerID int NOT NULL, TableID int NOT NULL, " & _
                    " TableName varchar(100), ToTransactionID int NOT NULL, ToComputerID int NOT NULL, " & _
                    " ToTableID int NOT NULL, ToTableName varchar(100), MoveStaffID int NOT NULL, " & _
                    " MoveStaffCode varchar(20) NULL, MoveStaffFirstName varchar(50), MoveStaffLastName varchar(50), " & _
                    " MoveDateTime datetime, MoveComputerID int, FrontFunctionID int NOT NULL, HistoryNote text NULL); "
            dbUtil.sqlExecute(sql, objCnn)

            ' A move matches when the selected transaction is either its source or its
            ' destination. If both the source and destination pairs are selected, the same history
            ' row joins twice, and Select Distinct below collapses the two copies into one.
            joinOrderCon = "((ot.TransactionID = hmt.TransactionID AND ot.ComputerID = hmt.ComputerID) " & _
                           "OR (ot.TransactionID = hmt.ToTransactionID AND ot.ComputerID = hmt.ToComputerID))"

            ' Inner joins to Staffs and twice to TableNo (t1 for the source table, t2 for the
            ' destination) mean a move is kept only if its staff and both tables exist there. The
            ' names are captured now, so later steps need no further TableNo lookup for table
            ' moves.
            sql = "Insert INTO MoveTableTemp" & posComID & " Select Distinct hmt.TransactionID, hmt.ComputerID, hmt.TableID, t1.TableName, hmt.ToTransactionID, " & _
                 " hmt.ToComputerID, hmt.ToTableID, t2.TableName, hmt.MoveStaffID, s.StaffCode, " & _
                 " s.StaffFirstName, s.StaffLastName, hmt.MoveDateTime, hmt.MoveComputerID, hmt.FrontFunctionID, hmt.HistoryNote " & _
                 "From SelectTransactionTemp" & posComID & " ot, HistoryOfMoveTable hmt, " & _
                 "Staffs s,  TableNo t1, TableNo t2" & _
                 " Where " & joinOrderCon & " AND " & _
                 " s.StaffID = hmt.MoveStaffID AND t1.TableID = hmt.TableID AND t2.TableID = hmt.ToTableID "
            dbUtil.sqlExecute(sql, objCnn)
        End If

        If viewMoveOrder = True Then

            sql = "Drop Table If Exists MoveOrderTemp" & posComID & ";"
            dbUtil.sqlExecute(sql, objCnn)

            sql = "Create Table If Not Exists MoveOrderTemp" & posComID & " (TransactionID int NOT NULL, " & _
                    "ComputerID int NOT NULL, TableID int NOT NULL, ProductID int NOT NULL, " & _
                    " ProductName varchar(100), OrderAmount decimal(18,4), ToTransactionID int NOT NULL, " & _
                    " ToComputerID int NOT NULL, ToTableID int NOT NULL, MoveAmount decimal(18,4), MoveStaffID int NOT NULL, " & _
                    " MoveStaffCode varchar(20) NULL, MoveStaffFirstName varchar(50), MoveStaffLastName varchar(50), " & _
                    " MoveDateTime datetime, MoveComputerID int, FrontFunctionID int NOT NULL, HistoryNote text NULL); "
            dbUtil.sqlExecute(sql, objCnn)

            ' Move-order rows use the same either-side match as table moves.
            joinOrderCon = "((ot.TransactionID = hmo.TransactionID AND ot.ComputerID = hmo.ComputerID) " & _
                           "OR (ot.TransactionID = hmo.ToTransactionID AND ot.ComputerID = hmo.ToComputerID))"

            ' The move-order rows are split between two inserts on ProductID. Nonzero IDs take
            ' ProductName from Products, while ProductID 0 (the next insert) uses the history
            ' row's own OtherProductName. Both inserts keep only FrontFunctionID 10 or 13, and
            ' their ProductID conditions never overlap.
            sql = "Insert INTO MoveOrderTemp" & posComID & " Select Distinct hmo.TransactionID, hmo.ComputerID, hmo.TableID, hmo.ProductID, p.ProductName, " & _
                " hmo.OrderAmount, hmo.ToTransactionID, hmo.ToComputerID, hmo.ToTableID, hmo.MoveAmount, " & _
                " hmo.MoveStaffID, s.StaffCode, s.StaffFirstName, s.StaffLastName, hmo.MoveDateTime, hmo.MoveComputerID, " & _
                " hmo.FrontFunctionID, hmo.HistoryNote From SelectTransactionTemp" & posComID & " ot, HistoryOfMoveOrderDetail hmo, " & _
                " Staffs s, Products p Where " & joinOrderCon & " AND " & _
                " s.StaffID = hmo.MoveStaffID AND p.ProductID = hmo.ProductID AND hmo.ProductID <> 0 AND " & _
                " hmo.FrontFunctionID IN (10, 13) "
            dbUtil.sqlExecute(sql, objCnn)

            sql = "Insert INTO MoveOrderTemp" & posComID & " Select Distinct hmo.TransactionID, hmo.ComputerID, hmo.TableID, hmo.ProductID, hmo.OtherProductName, " & _
                 " hmo.OrderAmount, hmo.ToTransactionID, hmo.ToComputerID, hmo.ToTableID, hmo.MoveAmount, " & _
                 " hmo.MoveStaffID, s.StaffCode, s.StaffFirstName, s.StaffLastName, hmo.MoveDateTime, hmo.MoveComputerID, " & _
                 " hmo.FrontFunctionID, hmo.HistoryNote From SelectTransactionTemp" & posComID & " ot, HistoryOfMoveOrderDetail hmo, " & _
                 " Staffs s Where " & joinOrderCon & " AND " & _
                 " s.StaffID = hmo.MoveStaffID AND hmo.ProductID = 0 AND " & _
                 " hmo.FrontFunctionID IN (10, 13) "
            dbUtil.sqlExecute(sql, objCnn)
        End If

        If viewDeleteOrder = True Then


            sql = "Drop Table If Exists DeleteOrderTemp" & posComID & ";"
            dbUtil.sqlExecute(sql, objCnn)

            ' One row per matching detail change. OrderAmount from
            ' HistoryOfChangeDetailSubmitOrder is stored here as DeleteAmount, and later written
            ' back into the report's OrderAmount column.
            sql = "Create Table If Not Exists DeleteOrderTemp" & posComID & " (TransactionID int NOT NULL, " & _
                    "ComputerID int NOT NULL, TableID int NOT NULL, ProductID int NOT NULL, " & _
                    " ProductName varchar(100), DeleteAmount decimal(10,4) NOT NULL, DeleteStaffID int NOT NULL, " & _
                    " DeleteStaffCode varchar(20) NULL, DeleteStaffFirstName varchar(50), DeleteStaffLastName varchar(50), " & _
                    " DeleteDateTime datetime, DeleteComputerID int, FrontFunctionID int NOT NULL, HistoryNote text NULL); "
            dbUtil.sqlExecute(sql, objCnn)

            ' The FrontFunctionID list used for HistoryOfChangeDetailSubmitOrder. Editing this
            ' string changes which detail changes appear under the delete view.
            detailSQL = "1, 7, 6, 27, 28"

            ' Unlike the move inserts, this one matches only the transaction the change belongs to
            ' and has no Distinct. Each history row is therefore copied once per matching pair in
            ' SelectTransactionTemp.
            sql = "Insert INTO DeleteOrderTemp" & posComID & " " & _
            "Select hcs.TransactionID, hcs.ComputerID, hcs.TableID, hcs.ProductID, hcs.ProductName, " & _
            " hcs.OrderAmount, hcs.StaffID, s.StaffCode, s.StaffFirstName, s.StaffLastName, hcs.ChangeDateTime, hcs.ChangeComputerID, " & _
            " hcs.FrontFunctionID, hcs.HistoryNote " & _
            "From SelectTransactionTemp" & posComID & " ot, HistoryOfChangeDetailSubmitOrder hcs, Staffs s " & _
            "Where ot.TransactionID = hcs.TransactionID AND ot.ComputerID = hcs.ComputerID AND " & _
            " s.StaffID = hcs.StaffID AND hcs.FrontFunctionID IN (" & detailSQL & ") "
            dbUtil.sqlExecute(sql, objCnn)
        End If
        ' The selection is emptied and refilled from the history work tables. This makes the
        ' receipt lookup below cover every transaction touched by a kept event, including
        ' destinations outside the original shop and date filter. For example, a move from
        ' transaction 5 to 9 found through 5 puts both 5 and 9 here. With no flag set, the table
        ' stays empty.
        sql = "Delete From SelectTransactionTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        If viewMoveTable = True Then
            sql = "Insert INTO SelectTransactionTemp" & posComID & " Select TransactionID, ComputerID From MoveTableTemp" & posComID
            dbUtil.sqlExecute(sql, objCnn)

            sql = "Insert INTO SelectTransactionTemp" & posComID & " Select ToTransactionID, ToComputerID From MoveTableTemp" & posComID
            dbUtil.sqlExecute(sql, objCnn)
        End If

        If viewMoveOrder = True Then
            sql = "Insert INTO SelectTransactionTemp" & posComID & " Select TransactionID, ComputerID From MoveOrderTemp" & posComID
            dbUtil.sqlExecute(sql, objCnn)

            sql = "Insert INTO SelectTransactionTemp" & posComID & " Select ToTransactionID, ToComputerID From MoveOrderTemp" & posComID
            dbUtil.sqlExecute(sql, objCnn)
        End If

        If viewDeleteOrder = True Then
            sql = "Insert INTO SelectTransactionTemp" & posComID & " Select TransactionID, ComputerID From DeleteOrderTemp" & posComID
            dbUtil.sqlExecute(sql, objCnn)
        End If

        ' MoveTransTemp keeps each (TransactionID, ComputerID) once; after the refills above,
        ' SelectTransactionTemp can hold the same pair many times.
        sql = "Drop Table If Exists MoveTransTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists MoveTransTemp" & posComID & " (TransactionID int NOT NULL, " & _
                "ComputerID int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Insert INTO MoveTransTemp" & posComID & " Select Distinct TransactionID, ComputerID From SelectTransactionTemp" & posComID
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists MoveTransactionDetailTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        ' Holds receipt details for every involved transaction, filled with the same three-way
        ' split as the promotion report. Receipted rows get a DocumentType header, ReceiptID 0
        ' rows get an empty header, and pairs missing from OrderTransaction get zeros, status -1
        ' and a NULL sale date. History rows are later inner-joined to this table, so only pairs
        ' present here reach the result.
        sql = "Create Table If Not Exists MoveTransactionDetailTemp" & posComID & " (TransactionID int NOT NULL, " & _
                "ComputerID int NOT NULL, DocType int NOT NULL, " & _
                " ReceiptYear int NOT NULL, ReceiptMonth tinyint NOT NULL, ReceiptID int NOT NULL, " & _
                " DocumentTypeHeader varchar(20) NULL, TransactionStatusID int NOT NULL, SaleDate Date NULL, " & _
                " ShopID int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "ALTER TABLE MoveTransactionDetailTemp" & posComID & " ADD INDEX MoveTransDetailIndex " & _
                "(TransactionID, ComputerID);"
        dbUtil.sqlExecute(sql, objCnn)

        ' Applies the same document type rule as before: 0 uses DocumentType rows of computer 0, 1
        ' uses those of ot.CloseComputerID, and any other value applies no computer filter.
        ' joinOrderCon is reused here after its earlier role as the move match condition.
        If fSystemType = 0 Then
            joinOrderCon = " AND dt.ComputerID = 0 "
        ElseIf fSystemType = 1 Then
            joinOrderCon = " AND dt.ComputerID = ot.CloseComputerID "
        Else
            joinOrderCon = " "
        End If

        sql = "Insert INTO MoveTransactionDetailTemp" & posComID & " Select mt.TransactionID, mt.ComputerID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, " & _
              " ot.ReceiptID, dt.DocumentTypeHeader, ot.TransactionStatusID, ot.SaleDate, ot.ShopID " & _
              "From MoveTransTemp" & posComID & " mt, OrderTransaction ot, DocumentType dt Where " & _
              "mt.TransactionID = ot.TransactionID AND mt.ComputerID = ot.ComputerID AND " & _
              " ot.DocType = dt.DocumentTypeID AND dt.ShopID = 0 AND dt.LangID = 1 " & joinOrderCon & _
              " AND ot.ReceiptID <> 0 "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Insert INTO MoveTransactionDetailTemp" & posComID & " Select mt.TransactionID, mt.ComputerID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, " & _
              " ot.ReceiptID, '', ot.TransactionStatusID, ot.SaleDate, ot.ShopID " & _
              "From MoveTransTemp" & posComID & " mt, OrderTransaction ot Where " & _
              "mt.TransactionID = ot.TransactionID AND mt.ComputerID = ot.ComputerID AND " & _
              " ot.ReceiptID = 0 "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Insert INTO MoveTransactionDetailTemp" & posComID & " Select mt.TransactionID, mt.ComputerID, 0,0,0,0, '', -1, NULL, 0 " & _
              "From MoveTransTemp" & posComID & " mt LEFT OUTER JOIN OrderTransaction ot ON " & _
              " mt.TransactionID = ot.TransactionID AND mt.ComputerID = ot.ComputerID Where " & _
              "ot.TransactionID Is NULL "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists GenerateHistoryReportTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        ' Gives all three event kinds one shared layout, which the final select reads. From*
        ' columns describe the source transaction and To* the destination. Events without a
        ' destination fill the To* columns with zeros, empty strings or NULL.
        sql = "Create Table If Not Exists GenerateHistoryReportTemp" & posComID & " (TransactionID int NOT NULL, " & _
                "ComputerID int NOT NULL, TableName varchar(100) NULL, " & _
                " ToTransactionID int NOT NULL, ToComputerID int NOT NULL, ToTableName varchar(100) NULL, " & _
                " MoveStaffCode varchar(50) NULL, MoveStaffFirstName varchar(100) NULL, " & _
                " MoveStaffLastName varchar(100), MoveDateTime datetime NULL, MoveComputerID int, " & _
                "FrontFunctionID int NOT NULL, " & _
                " ProductName varchar(100), OrderAmount decimal(18,4), MoveAmount decimal(18,4), " & _
                " FromDocType int NOT NULL, FromReceiptYear int NOT NULL, FromReceiptMonth tinyint NOT NULL, " & _
                " FromReceiptID int NOT NULL,  FromDocumentTypeHeader varchar(20), FromTransactionStatusID tinyint, FromSaleDate date NULL, " & _
                " ToDocType int NOT NULL, ToReceiptYear int NOT NULL, ToReceiptMonth tinyint NOT NULL, " & _
                " ToReceiptID int NOT NULL, ToDocumentTypeHeader varchar(20), ToTransactionStatusID tinyint, ToSaleDate date NULL, " & _
                " HistoryNote text NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        ' Move-order rows need receipt details for both sides, so MoveTransactionDetailTemp is
        ' joined twice: ot1 for the source and ot2 for the destination. This first insert covers
        ' moves where both table IDs are nonzero, with names from inner joins on TableNo.
        If viewMoveOrder = True Then
            sql = "Insert INTO GenerateHistoryReportTemp" & posComID & "(TransactionID, ComputerID, TableName, " & _
                  " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " & _
                  " MoveDateTime, MoveComputerID, FrontFunctionID, ProductName, OrderAmount, MoveAmount, FromDocType, " & _
                  " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " & _
                  " FromTransactionStatusID, FromSaleDate, ToDocType, " & _
                  " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " & _
                  " ToTransactionStatusID, ToSaleDate, HistoryNote) " & _
                  "Select  mt.TransactionID, mt.ComputerID, t1.TableName, mt.ToTransactionID, mt.ToComputerID, " & _
                  " t2.TableName as ToTableName, mt.MoveStaffCode, mt.MoveStaffFirstName, mt.MoveStaffLastName, " & _
                  " mt.MoveDateTime, mt.MoveComputerID, mt.FrontFunctionID, mt.ProductName, mt.OrderAmount, mt.MoveAmount, " & _
                  " ot1.DocType as FromDocType, ot1.ReceiptYear as FromReceiptYear, ot1.ReceiptMonth as FromReceiptMonth, " & _
                  " ot1.ReceiptID as FromReceiptID, ot1.DocumentTypeHeader as FromDocumentTypeHeader, " & _
                  " ot1.TransactionStatusID as FromTransactionStatusID, ot1.SaleDate as FromSaleDate, " & _
                  " ot2.DocType as ToDocType, ot2.ReceiptYear as ToReceiptYear, ot2.ReceiptMonth as ToReceiptMonth, " & _
                  " ot2.ReceiptID as ToReceiptID, ot2.DocumentTypeHeader as ToDocumentTypeHeader, " & _
                  " ot2.TransactionStatusID as ToTransactionStatusID, ot2.SaleDate as ToSaleDate, mt.HistoryNote From MoveOrderTemp" & posComID & " mt, MoveTransactionDetailTemp" & posComID & " ot1, " & _
                  " TableNo t1, TableNo t2, MoveTransactionDetailTemp" & posComID & " ot2 Where " & _
                  "mt.TransactionID = ot1.TransactionID AND mt.ComputerID = ot1.ComputerID AND " & _
                  " t1.TableID = mt.TableID AND t2.TableID = mt.ToTableID AND mt.TableID <> 0 AND mt.ToTableID <> 0 AND " & _
                  " mt.ToTransactionID = ot2.TransactionID AND mt.ToComputerID = ot2.ComputerID "
            dbUtil.sqlExecute(sql, objCnn)
            ' Moves where either table ID is 0 would be lost under inner TableNo joins, so this
            ' insert looks up names with scalar subqueries. These return NULL when TableNo has no
            ' such TableID. The WHERE conditions of the two inserts are mutually exclusive, so no
            ' move-order row is inserted twice.
            sql = "Insert INTO GenerateHistoryReportTemp" & posComID & "(TransactionID, ComputerID, TableName, " & _
                  " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " & _
                  " MoveDateTime, MoveComputerID, FrontFunctionID, ProductName, OrderAmount, MoveAmount, FromDocType, " & _
                  " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " & _
                  " FromTransactionStatusID, FromSaleDate, ToDocType, " & _
                  " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " & _
                  " ToTransactionStatusID, ToSaleDate, HistoryNote) " & _
                  "Select  mt.TransactionID, mt.ComputerID, (Select TableName From TableNo Where TableID = mt.TableID), mt.ToTransactionID, mt.ToComputerID, (Select TableName From TableNo Where TableID = mt.ToTableID) as ToTableName, " & _
                  "mt.MoveStaffCode, mt.MoveStaffFirstName, mt.MoveStaffLastName, " & _
                  " mt.MoveDateTime, mt.MoveComputerID, mt.FrontFunctionID, mt.ProductName, mt.OrderAmount, mt.MoveAmount, " & _
                  " ot1.DocType as FromDocType, ot1.ReceiptYear as FromReceiptYear, ot1.ReceiptMonth as FromReceiptMonth, " & _
                  " ot1.ReceiptID as FromReceiptID, ot1.DocumentTypeHeader as FromDocumentTypeHeader, " & _
                  " ot1.TransactionStatusID as FromTransactionStatusID, ot1.SaleDate as FromSaleDate, " & _
                  " ot2.DocType as ToDocType, ot2.ReceiptYear as ToReceiptYear, ot2.ReceiptMonth as ToReceiptMonth, " & _
                  " ot2.ReceiptID as ToReceiptID, ot2.DocumentTypeHeader as ToDocumentTypeHeader, " & _
                  " ot2.TransactionStatusID as ToTransactionStatusID, ot2.SaleDate as ToSaleDate, mt.HistoryNote From MoveOrderTemp" & posComID & " mt, MoveTransactionDetailTemp" & posComID & " ot1, " & _
                  " MoveTransactionDetailTemp" & posComID & " ot2 Where " & _
                  "mt.TransactionID = ot1.TransactionID AND mt.ComputerID = ot1.ComputerID AND " & _
                  " (mt.TableID = 0 OR mt.ToTableID = 0) AND mt.ToTransactionID = ot2.TransactionID AND " & _
                  " mt.ToComputerID = ot2.ComputerID "
            dbUtil.sqlExecute(sql, objCnn)
        End If

        If viewMoveTable = True Then
            ' Table moves already carry both table names from MoveTableTemp, so only the two
            ' receipt detail joins are needed. The product and amount columns are filled with ''
            ' and 0.
            sql = "Insert INTO GenerateHistoryReportTemp" & posComID & "(TransactionID, ComputerID, TableName, " & _
                  " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " & _
                  " MoveDateTime, MoveComputerID, FrontFunctionID, ProductName, OrderAmount, MoveAmount, FromDocType, " & _
                  " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " & _
                  " FromTransactionStatusID, FromSaleDate, ToDocType, " & _
                  " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " & _
                  " ToTransactionStatusID, ToSaleDate, HistoryNote) " & _
                  "Select mt.TransactionID, mt.ComputerID, mt.TableName, mt.ToTransactionID, mt.ToComputerID, mt.ToTableName, " & _
                  "mt.MoveStaffCode, mt.MoveStaffFirstName, mt.MoveStaffLastName, mt.MoveDateTime, " & _
                  " mt.MoveComputerID, mt.FrontFunctionID, '' as ProductName, 0 as OrderAmount, 0 as MoveAmount,  " & _
                  " ot1.DocType as FromDocType, ot1.ReceiptYear as FromReceiptYear, ot1.ReceiptMonth as FromReceiptMonth, " & _
                  " ot1.ReceiptID as FromReceiptID, ot1.DocumentTypeHeader as FromDocumentTypeHeader, " & _
                  " ot1.TransactionStatusID as FromTransactionStatusID, ot1.SaleDate as FromSaleDate, " & _
                  " ot2.DocType as ToDocType, ot2.ReceiptYear as ToReceiptYear, ot2.ReceiptMonth as ToReceiptMonth, " & _
                  " ot2.ReceiptID as ToReceiptID, ot2.DocumentTypeHeader as ToDocumentTypeHeader, " & _
                  " ot2.TransactionStatusID as ToTransactionStatusID, ot2.SaleDate as ToSaleDate, mt.HistoryNote From MoveTableTemp" & posComID & " mt, MoveTransactionDetailTemp" & posComID & " ot1, " & _
                  " MoveTransactionDetailTemp" & posComID & " ot2 Where " & _
                  "mt.TransactionID = ot1.TransactionID AND mt.ComputerID = ot1.ComputerID AND " & _
                  " mt.ToTransactionID = ot2.TransactionID AND mt.ToComputerID = ot2.ComputerID "
            dbUtil.sqlExecute(sql, objCnn)
        End If

        ' Delete events have no destination, so every To* column is a constant, and DeleteAmount
        ' goes into OrderAmount. The two inserts split on TableID: a nonzero ID takes TableName
        ' from TableNo, while 0 writes an empty name. A nonzero TableID missing from TableNo is
        ' therefore not reported.
        If viewDeleteOrder = True Then
            'Case Delete entire kiosk
            sql = "Insert INTO GenerateHistoryReportTemp" & posComID & "(TransactionID, ComputerID, TableName, " & _
                  " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " & _
                  " MoveDateTime, MoveComputerID, FrontFunctionID, ProductName, OrderAmount, MoveAmount, FromDocType, " & _
                  " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " & _
                  " FromTransactionStatusID, FromSaleDate, ToDocType, " & _
                  " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " & _
                  " ToTransactionStatusID, ToSaleDate, HistoryNote) " & _
                  "Select dt.TransactionID, dt.ComputerID, t.TableName, 0 as ToTransactionID, 0 as ToComputerID, " & _
                  " '' as ToTableName, dt.DeleteStaffCode, dt.DeleteStaffFirstName, dt.DeleteStaffLastName, " & _
                  " dt.DeleteDateTime, dt.DeleteComputerID, dt.FrontFunctionID, dt.ProductName, DeleteAmount as OrderAmount, 0 as MoveAmount,  " & _
                  " ot.DocType as FromDocType, ot.ReceiptYear as FromReceiptYear, ot.ReceiptMonth as FromReceiptMonth, " & _
                  " ot.ReceiptID as FromReceiptID, ot.DocumentTypeHeader as FromDocumentTypeHeader, " & _
                  " ot.TransactionStatusID as FromTransactionStatusID, ot.SaleDate as FromSaleDate, " & _
                  " 0 as ToDocType, 0 as ToReceiptYear, 0 as ToReceiptMonth, 0 as ToReceiptID, " & _
                  "'' as ToDocumentTypeHeader, " & _
                  " 0 as ToTransactionStatusID, NULL as ToSaleDate, dt.HistoryNote From DeleteOrderTemp" & posComID & " dt, MoveTransactionDetailTemp" & posComID & " ot, TableNo t Where " & _
                  "dt.TransactionID = ot.TransactionID AND dt.ComputerID = ot.ComputerID AND " & _
                  " dt.TableID = t.TableID AND dt.TableID <> 0 "
            dbUtil.sqlExecute(sql, objCnn)

            'Case Delete Order
            sql = "Insert INTO GenerateHistoryReportTemp" & posComID & "(TransactionID, ComputerID, TableName, " & _
                  " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " & _
                  " MoveDateTime, MoveComputerID, FrontFunctionID, ProductName, OrderAmount, MoveAmount, FromDocType, " & _
                  " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " & _
                  " FromTransactionStatusID, FromSaleDate, ToDocType, " & _
                  " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " & _
                  " ToTransactionStatusID, ToSaleDate, HistoryNote) " & _
                  "Select dt.TransactionID, dt.ComputerID, '' as TableName, 0 as ToTransactionID, 0 as ToComputerID, " & _
                  " '' as ToTableName, dt.DeleteStaffCode, dt.DeleteStaffFirstName, dt.DeleteStaffLastName, " & _
                  " dt.DeleteDateTime, dt.DeleteComputerID, dt.FrontFunctionID, dt.ProductName, DeleteAmount as OrderAmount, 0 as MoveAmount,  " & _
                  " ot.DocType as FromDocType, ot.ReceiptYear as FromReceiptYear, ot.ReceiptMonth as FromReceiptMonth, " & _
                  " ot.ReceiptID as FromReceiptID, ot.DocumentTypeHeader as FromDocumentTypeHeader, " & _
                  " ot.TransactionStatusID as FromTransactionStatusID, ot.SaleDate as FromSaleDate, " & _
                  " 0 as ToDocType, 0 as ToReceiptYear, 0 as ToReceiptMonth, 0 as ToReceiptID, " & _
                  "'' as ToDocumentTypeHeader, " & _
                  " 0 as ToTransactionStatusID, NULL as ToSaleDate, dt.HistoryNote From DeleteOrderTemp" & posComID & " dt, MoveTransactionDetailTemp" & posComID & " ot " & _
                  "Where " & _
                  "dt.TransactionID = ot.TransactionID AND dt.ComputerID = ot.ComputerID AND " & _
                  " dt.TableID = 0 "
            dbUtil.sqlExecute(sql, objCnn)
        End If

        ' The inner join on FrontFunctionDescription with DisplayInReport > 0 drops any event
        ' whose function has no description row or is hidden. The LEFT JOIN on ComputerName keeps
        ' events whose MoveComputerID has no name, leaving ComputerName NULL.
        sql = "Select g.*, ff.*, c.ComputerName From GenerateHistoryReportTemp" & posComID & " g JOIN FrontFunctionDescription ff " & _
             " ON " & _
             " g.FrontFunctionID = ff.FrontFunctionID " & _
             " LEFT OUTER JOIN ComputerName c ON c.ComputerID = g.MoveComputerID Where ff.DisplayInReport > 0 " & _
             " Order by MoveDateTime "

        Dim dt As DataTable

        dt = dbUtil.List(sql, objCnn)

        ' Work tables are dropped only after the rows have been read. The optional tables are
        ' dropped only when their flag caused them to be created, while MoveTransTemp and
        ' MoveTransactionDetailTemp are always dropped.
        sql = "Drop Table If Exists GenerateHistoryReportTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists SelectTransactionTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        If viewMoveTable = True Then
            sql = "Drop Table If Exists MoveTableTemp" & posComID & ";"
            dbUtil.sqlExecute(sql, objCnn)
        End If

        If viewMoveOrder = True Then
            sql = "Drop Table If Exists MoveOrderTemp" & posComID & ";"
            dbUtil.sqlExecute(sql, objCnn)
        End If

        sql = "Drop Table If Exists MoveTransactionDetailTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists MoveTransTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        If viewDeleteOrder = True Then
            sql = "Drop Table If Exists DeleteOrderTemp" & posComID & ";"
            dbUtil.sqlExecute(sql, objCnn)
        End If

        Return dt

    End Function

    ''' <summary>
    ''' Lists print events of one FrontFunctionID within the print time range, for one shop's
    ''' transactions whose total print count for that function is at least noPrintBill. Each row
    ''' carries the transaction's receipt details, the print time, the printing staff and
    ''' TotalNoPrint, ordered by PrintDateTime.
    ''' </summary>
    Public Shared Function CreatePrintBillDetailReport(dbUtil As CDBUtil, objCnn As MySqlConnection, _
                                                       shopID As Integer, _
                                                       startDate As String, _
                                                       endDate As String, _
                                                       fSystemType As Integer, _
                                                       posComID As Integer, _
                                                       frontFunctionID As Integer, _
                                                       noPrintBill As Integer) As DataTable
        Dim sql As String
        Dim searchDate As String
        Dim joinOrderCon As String

        searchDate = ""
        ' These bounds filter on PrintDateTime, not sale date, and are spliced in raw, so they
        ' must be valid SQL expressions. An empty string leaves that side open. The shop filter is
        ' applied only in the final select.
        If startDate <> "" Then
            searchDate = " AND PrintDateTime >= " & startDate & " "
        End If

        If endDate <> "" Then
            searchDate = searchDate & " AND PrintDateTime <= " & endDate & " "
        End If

        sql = "Drop Table If Exists " & _
              " SelectPrintBillDetailTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists SelectPrintBillDetailTemp" & posComID & " (TransactionID int NOT NULL, " & _
                "ComputerID int NOT NULL, PrintDateTime dateTime, " & _
                " PrintStaffID int NOT NULL, FrontFunctionID int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "ALTER TABLE SelectPrintBillDetailTemp" & posComID & " ADD INDEX SelectPrintBillIndex" & _
              " (TransactionID, ComputerID);"
        dbUtil.sqlExecute(sql, objCnn)

        ' Stores one row per print event in the range. A bill printed twice in the range
        ' contributes two rows, and each becomes a separate result row.
        sql = "Insert INTO SelectPrintBillDetailTemp" & posComID & " " & _
                "Select TransactionID, ComputerID, PrintDateTime, PrintStaffID, FrontFunctionID " & _
                "From HistoryOfPrintBillDetail Where " & _
                "FrontFunctionID = " & frontFunctionID & searchDate
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists " & _
             " SelectTransactionTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists SelectTransactionTemp" & posComID & " (TransactionID int NOT NULL, ComputerID int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        ' Distinct reduces the print events to the set of transactions, so the counting and detail
        ' lookups below run once per transaction.
        sql = "Insert INTO SelectTransactionTemp" & posComID & " Select Distinct TransactionID, ComputerID From SelectPrintBillDetailTemp" & posComID
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists " & _
              " TotalNoPrintTransactionTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists TotalNoPrintTransactionTemp" & posComID & " (TransactionID int NOT NULL, " & _
                "ComputerID int NOT NULL, TotalNoPrint int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "ALTER TABLE TotalNoPrintTransactionTemp" & posComID & " ADD INDEX TotalNoPrintTransactionIndex" & _
              " (TransactionID, ComputerID);"
        dbUtil.sqlExecute(sql, objCnn)

        ' Counts the transaction's print events for this function across all of
        ' HistoryOfPrintBillDetail, not just inside the date range. Example: a bill printed 3
        ' times with one print in the range gives one result row with TotalNoPrint 3, which passes
        ' noPrintBill = 2.
        sql = "Insert INTO TotalNoPrintTransactionTemp" & posComID & " " & _
              "Select st.TransactionID, st.ComputerID, Count(hb.TransactionID) " & _
              "From HistoryOfPrintBillDetail hb, SelectTransactionTemp" & posComID & " st " & _
              "Where FrontFunctionID = " & frontFunctionID & " AND hb.TransactionID = st.TransactionID AND " & _
              " hb.ComputerID = st.ComputerID Group by st.TransactionID, st.ComputerID "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists PrintTransactionDetailTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists PrintTransactionDetailTemp" & posComID & " (TransactionID int NOT NULL, " & _
                "ComputerID int NOT NULL, DocType int NOT NULL, " & _
                " ReceiptYear int NOT NULL, ReceiptMonth tinyint NOT NULL, ReceiptID int NOT NULL, " & _
                " DocumentTypeHeader varchar(20) NULL, TransactionStatusID int NOT NULL, SaleDate Date NULL, " & _
                " ShopID int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "ALTER TABLE PrintTransactionDetailTemp" & posComID & " ADD INDEX PrintTransDetailIndex" & _
              " (TransactionID, ComputerID);"
        dbUtil.sqlExecute(sql, objCnn)

        ' Applies the same document type rule as the other reports.
        If fSystemType = 0 Then
            joinOrderCon = " AND dt.ComputerID = 0 "
        ElseIf fSystemType = 1 Then
            joinOrderCon = " AND dt.ComputerID = ot.CloseComputerID "
        Else
            joinOrderCon = " "
        End If

        ' Fills receipt details with the same three-way split as the history reports. Transactions
        ' missing from OrderTransaction get ShopID 0, so the final shop filter keeps them only
        ' when shopID is 0.
        sql = "Insert INTO PrintTransactionDetailTemp" & posComID & " Select st.TransactionID, st.ComputerID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, " & _
              " ot.ReceiptID, dt.DocumentTypeHeader, ot.TransactionStatusID, ot.SaleDate, ot.ShopID " & _
              "From SelectTransactionTemp" & posComID & " st, OrderTransaction ot, DocumentType dt Where " & _
              "st.TransactionID = ot.TransactionID AND st.ComputerID = ot.ComputerID AND " & _
              " ot.DocType = dt.DocumentTypeID AND dt.ShopID = 0 AND dt.LangID = 1 " & joinOrderCon & _
              " AND ot.ReceiptID <> 0 "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Insert INTO PrintTransactionDetailTemp" & posComID & " Select st.TransactionID, st.ComputerID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, " & _
              " ot.ReceiptID, '', ot.TransactionStatusID, ot.SaleDate, ot.ShopID " & _
              "From SelectTransactionTemp" & posComID & " st, OrderTransaction ot Where " & _
              "st.TransactionID = ot.TransactionID AND st.ComputerID = ot.ComputerID AND " & _
              " ot.ReceiptID = 0 "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Insert INTO PrintTransactionDetailTemp" & posComID & " Select st.TransactionID, st.ComputerID, 0,0,0,0, '', -1, NULL, 0 " & _
              "From SelectTransactionTemp" & posComID & " st LEFT OUTER JOIN OrderTransaction ot ON " & _
              " st.TransactionID = ot.TransactionID AND st.ComputerID = ot.ComputerID Where " & _
              "ot.TransactionID Is NULL "
        dbUtil.sqlExecute(sql, objCnn)

        ' The final select inner-joins Staffs, the print counts and the receipt details, and
        ' filters on the ShopID taken from OrderTransaction. Every selected transaction has at
        ' least one counted print, so a noPrintBill of 0 or 1 keeps every print event of the shop
        ' whose staff exists in Staffs.
        sql = "Select ot.*, st.PrintDateTime, st.FrontFunctionID, s.StaffID, s.StaffCode, s.StaffFirstName, " & _
              " s.StaffLastName, tn.TotalNoPrint From SelectPrintBillDetailTemp" & posComID & " st, Staffs s, TotalNoPrintTransactionTemp" & posComID & " tn, " & _
              " PrintTransactionDetailTemp" & posComID & " ot " & _
              "Where st.TransactionID = tn.TransactionID AND st.ComputerID = tn.ComputerID AND " & _
              " st.TransactionID = ot.TransactionID AND st.ComputerID = ot.ComputerID AND " & _
              " st.PrintStaffID = s.StaffID AND ot.ShopID = " & shopID & " AND tn.TotalNoPrint >= " & _
              noPrintBill & " Order by st.PrintDateTime "

        Dim dt As DataTable

        dt = dbUtil.List(sql, objCnn)

        sql = "Drop Table If Exists " & _
                 " SelectPrintBillDetailTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists " & _
             " SelectTransactionTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists " & _
             " TotalNoPrintTransactionTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists PrintTransactionDetailTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        Return dt

    End Function

    ''' <summary>
    ''' Lists order book numbers for one shop's transactions on one sale date whose status is in a
    ''' fixed list, with receipt details and table name. Transactions come from both
    ''' OrderTransaction and OrderTransactionFront, and each is matched against the order book table
    ''' of its own source. Rows are sorted by table name, receipt ID, book number and order number.
    ''' </summary>
    Public Shared Function CreateOrderBookRecordReport(dbUtil As CDBUtil, objCnn As MySqlConnection, _
                                          shopID As Integer, _
                                          viewDate As String, _
                                          fSystemType As Integer, _
                                          posComID As Integer) As DataTable
        Dim sql, transCon, joinOrderCon As String

        ' A fixed TransactionStatusID list, applied to all three transaction inserts below.
        transCon = " AND ot.TransactionStatusID IN (2, 1,11,6, 5, 8, 12, 13)"

        sql = "Drop Table If Exists OrderBookTransactionDetailTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists OrderBookTransactionDetailTemp" & posComID & " (TransactionID int NOT NULL, " & _
                "ComputerID int NOT NULL, DocType int NOT NULL, " & _
                " ReceiptYear int NOT NULL, ReceiptMonth tinyint NOT NULL, ReceiptID int NOT NULL, " & _
                " DocumentTypeHeader varchar(20) NULL, TransactionStatusID int NOT NULL, SaleDate Date NULL, " & _
                " ShopID int NOT NULL, TableID int NOT NULL, TableName varchar(100) NULL, " & _
                " InFrontTable tinyint NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "ALTER TABLE OrderBookTransactionDetailTemp" & posComID & " ADD INDEX MoveTransDetailIndex " & _
                "(TransactionID, ComputerID);"
        dbUtil.sqlExecute(sql, objCnn)

        ' Applies the same document type rule as the other reports; any other fSystemType adds no
        ' condition.
        If fSystemType = 0 Then
            joinOrderCon = " AND dt.ComputerID = 0 "
        ElseIf fSystemType = 1 Then
            joinOrderCon = " AND dt.ComputerID = ot.CloseComputerID "
        Else
            joinOrderCon = ""
        End If

        ' Inserts receipted transactions from OrderTransaction. joinOrderCon and transCon sit in
        ' the ON clause of the inner DocumentType join, where they filter rows just as they would
        ' in WHERE. viewDate is compared for equality and spliced in raw, so it must be a valid
        ' SQL date expression. InFrontTable 0 marks these rows.
        sql = "Insert INTO OrderBookTransactionDetailTemp" & posComID & " Select ot.TransactionID, ot.ComputerID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, " & _
                " ot.ReceiptID, dt.DocumentTypeHeader, ot.TransactionStatusID, ot.SaleDate, ot.ShopID, " & _
                " ot.TableID, t.TableName, 0 " & _
                "From OrderTransaction ot JOIN DocumentType dt ON ot.DocType = dt.DocumentTypeID" & _
                " AND dt.ShopID = 0 AND dt.LangID = 1 " & joinOrderCon & transCon & _
                " LEFT OUTER JOIN TableNo t ON ot.TableID = t.TableID Where " & _
                " ot.ReceiptID <> 0 AND ot.ShopID = " & shopID & _
                " AND ot.SaleDate = " & viewDate
        dbUtil.sqlExecute(sql, objCnn)

        ' Inserts ReceiptID 0 rows of OrderTransaction with an empty header. The LEFT JOIN on
        ' TableNo keeps transactions whose table has no row there, leaving TableName NULL.
        sql = "Insert INTO OrderBookTransactionDetailTemp" & posComID & " Select ot.TransactionID, ot.ComputerID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, " & _
                " ot.ReceiptID, '', ot.TransactionStatusID, ot.SaleDate, ot.ShopID, " & _
                " ot.TableID, t.TableName, 0 " & _
                "From OrderTransaction ot LEFT OUTER JOIN TableNo t ON ot.TableID = t.TableID Where " & _
                "ot.ReceiptID = 0 AND ot.ShopID = " & shopID & " AND ot.SaleDate = " & viewDate & transCon
        dbUtil.sqlExecute(sql, objCnn)

        ' Inserts every OrderTransactionFront row of that shop, date and status list, whatever its
        ' ReceiptID, with InFrontTable 1 and an empty header; no DocumentType lookup is made.
        sql = "Insert INTO OrderBookTransactionDetailTemp" & posComID & " Select ot.TransactionID, ot.ComputerID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, " & _
                " ot.ReceiptID, '', ot.TransactionStatusID, ot.SaleDate, ot.ShopID, " & _
                " ot.TableID, t.TableName, 1 " & _
                "From OrderTransactionFront ot LEFT OUTER JOIN TableNo t ON ot.TableID = t.TableID Where " & _
                "ot.ShopID = " & shopID & " AND ot.SaleDate = " & viewDate & transCon
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists OrderBookRecordTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists OrderBookRecordTemp" & posComID & " (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, " & _
                " OrderBookNo varchar(50) NULL, OrderNumber int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        ' InFrontTable sends each transaction to the matching order book table: 0 reads
        ' OrderBookRecord and 1 (next insert) reads OrderBookRecordFront.
        sql = "Insert INTO OrderBookRecordTemp" & posComID & " Select ob.TransactionID, ob.ComputerID, ob.OrderDetailID, ob.OrderBookNo, ob.OrderNumber From OrderBookTransactionDetailTemp" & posComID & " ot, OrderBookRecord ob " & _
                "Where ot.InFrontTable = 0 AND " & _
                "ot.TransactionID = ob.TransactionID AND " & _
                "ot.ComputerID = ob.ComputerID "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Insert INTO OrderBookRecordTemp" & posComID & " Select ob.TransactionID, ob.ComputerID, ob.OrderDetailID, ob.OrderBookNo, ob.OrderNumber From OrderBookTransactionDetailTemp" & posComID & " ot, OrderBookRecordFront ob " & _
                "Where ot.InFrontTable = 1 AND " & _
                "ot.TransactionID = ob.TransactionID AND " & _
                "ot.ComputerID = ob.ComputerID "
        dbUtil.sqlExecute(sql, objCnn)

        ' The inner join keeps only transactions with at least one order book record, and Distinct
        ' removes repeated rows. In MySQL's ascending order, transactions with a NULL TableName
        ' sort first.
        sql = "Select Distinct ot.TransactionID, ot.ComputerID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, " & _
                " ot.ReceiptID, ot.DocumentTypeHeader, ot.TransactionStatusID, ot.SaleDate, ot.ShopID, " & _
                " ot.TableID, ot.TableName, ob.OrderBookNo, ob.OrderNumber From OrderBookTransactionDetailTemp" & posComID & " ot, " & _
                "OrderBookRecordTemp" & posComID & " ob Where " & _
                "ot.TransactionID = ob.TransactionID AND " & _
                "ot.ComputerID = ob.ComputerID Order by ot.TableName, ot.ReceiptID, ob.OrderBookNo, ob.OrderNumber "

        Dim dt As DataTable

        dt = dbUtil.List(sql, objCnn)

        ' Both work tables are dropped only after the result has been read.
        sql = "Drop Table If Exists OrderBookTransactionDetailTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists OrderBookRecordTemp" & posComID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        Return dt
    End Function
End Class

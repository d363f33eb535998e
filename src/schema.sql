-- The tables that the report SQL reads, with just the columns it names.
CREATE TABLE IF NOT EXISTS OrderTransaction (TransactionID int NOT NULL, ComputerID int NOT NULL,
  ShopID int NOT NULL DEFAULT 0, SaleDate date, DocType int NOT NULL DEFAULT 0,
  ReceiptYear int NOT NULL DEFAULT 0, ReceiptMonth int NOT NULL DEFAULT 0, ReceiptID int NOT NULL DEFAULT 0,
  TransactionStatusID int NOT NULL DEFAULT 0, TableID int NOT NULL DEFAULT 0, CloseComputerID int NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS OrderTransactionFront LIKE OrderTransaction;
CREATE TABLE IF NOT EXISTS HistoryOfChangePromotionDetail (TransactionID int NOT NULL, ComputerID int NOT NULL,
  DiscountTypeID int NOT NULL DEFAULT 0, LinkID int NOT NULL DEFAULT 0, VoucherID int NOT NULL DEFAULT 0,
  PriceGroupID int NOT NULL DEFAULT 0, OtherPercentDiscount decimal(10,4) NOT NULL DEFAULT 0,
  OtherAmountDiscount decimal(18,4) NOT NULL DEFAULT 0, ChangeStaffID int NOT NULL DEFAULT 0,
  ChangeDateTime datetime, ChangeComputerID int NOT NULL DEFAULT 0, FrontFunctionID int NOT NULL DEFAULT 0,
  HistoryNote text);
CREATE TABLE IF NOT EXISTS Staffs (StaffID int NOT NULL, StaffCode varchar(20), StaffFirstName varchar(50), StaffLastName varchar(50));
CREATE TABLE IF NOT EXISTS DocumentType (DocumentTypeID int NOT NULL, ShopID int NOT NULL DEFAULT 0, LangID int NOT NULL DEFAULT 1,
  ComputerID int NOT NULL DEFAULT 0, DocumentTypeHeader varchar(20));
CREATE TABLE IF NOT EXISTS TableNo (TableID int NOT NULL, TableName varchar(100));
CREATE TABLE IF NOT EXISTS ComputerName (ComputerID int NOT NULL, ComputerName varchar(100));
CREATE TABLE IF NOT EXISTS PromotionPriceGroup (PriceGroupID int NOT NULL, PromotionPriceName varchar(100));
CREATE TABLE IF NOT EXISTS Property (FrontSystemType int NOT NULL);
CREATE TABLE IF NOT EXISTS FrontFunctionDescription (FrontFunctionID int NOT NULL, FrontFunctionCode varchar(20),
  Description varchar(100), Description_TH varchar(100), DisplayInReport int NOT NULL DEFAULT 1);
CREATE TABLE IF NOT EXISTS HistoryOfMoveTable (TransactionID int NOT NULL, ComputerID int NOT NULL, TableID int NOT NULL DEFAULT 0,
  ToTransactionID int NOT NULL, ToComputerID int NOT NULL, ToTableID int NOT NULL DEFAULT 0,
  MoveStaffID int NOT NULL DEFAULT 0, MoveDateTime datetime, MoveComputerID int NOT NULL DEFAULT 0,
  FrontFunctionID int NOT NULL DEFAULT 0, HistoryNote text);
CREATE TABLE IF NOT EXISTS HistoryOfMoveOrderDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, TableID int NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0, OtherProductName varchar(100), OrderAmount decimal(18,4) NOT NULL DEFAULT 0,
  ToTransactionID int NOT NULL, ToComputerID int NOT NULL, ToTableID int NOT NULL DEFAULT 0,
  MoveAmount decimal(18,4) NOT NULL DEFAULT 0, MoveStaffID int NOT NULL DEFAULT 0, MoveDateTime datetime,
  MoveComputerID int NOT NULL DEFAULT 0, FrontFunctionID int NOT NULL DEFAULT 0, HistoryNote text);
CREATE TABLE IF NOT EXISTS Products (ProductID int NOT NULL, ProductName varchar(100));
CREATE TABLE IF NOT EXISTS HistoryOfChangeDetailSubmitOrder (TransactionID int NOT NULL, ComputerID int NOT NULL,
  TableID int NOT NULL DEFAULT 0, ProductID int NOT NULL DEFAULT 0, ProductName varchar(100),
  OrderAmount decimal(18,4) NOT NULL DEFAULT 0, StaffID int NOT NULL DEFAULT 0, ChangeDateTime datetime,
  ChangeComputerID int NOT NULL DEFAULT 0, FrontFunctionID int NOT NULL DEFAULT 0, HistoryNote text);
CREATE TABLE IF NOT EXISTS HistoryOfPrintBillDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, PrintDateTime datetime,
  PrintStaffID int NOT NULL DEFAULT 0, FrontFunctionID int NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS OrderBookRecord (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL DEFAULT 0,
  OrderBookNo varchar(50), OrderNumber int NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS OrderBookRecordFront LIKE OrderBookRecord;

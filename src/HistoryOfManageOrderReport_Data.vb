''' <summary>
''' A plain container of public fields with no methods. It pairs a source and a destination
''' transaction ID, computer ID and table name with staff details, product, original and moved
''' amounts, references, dates and a note.
''' </summary>
Friend Class HistoryOfManageOrderReport_Data
    Public FromTransactionID As Integer
    Public FromComputerID As Integer
    Public FromTableName As String
    Public ToTransactionID As Integer
    Public ToComputerID As Integer
    Public ToTableName As String
    Public FrontFunctionID As Integer
    Public OperationCode As String
    Public MoveStaffCode As String
    Public MoveStaffFirstName As String
    Public MoveStaffLastName As String
    Public MoveDateTime As String
    Public ProductName As String
    Public OriginalAmount As Decimal
    Public MoveAmount As Decimal
    Public MoveFromRef As String
    Public MoveToRef As String
    Public MoveDate As Date
    Public HistoryNote As String
End Class

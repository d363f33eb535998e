' Stand-in for the maker's POSMySQL library, which can't be had: the front-function IDs that the
' report code reads unqualified through Imports POSMySQL.POSControl.
Namespace POSMySQL.POSControl
    Public Module POSPOSConstants
        Public Const POSPOS_DISCOUNT_ORDER As Integer = 1
        Public Const POSPOS_DELETE_ORDER As Integer = 2
        Public Const POSPOS_PRINT_BILL As Integer = 3
        Public Const POSPOS_PRINT_FULL_BILL As Integer = 4
        Public Const POSPOS_INCREASE_RECEIPT_PRINT_COUNT As Integer = 5
        Public Const POSPOS_CHANGE_DISCOUNT As Integer = 6
        Public Const POSPOS_VOID_ORDER As Integer = 7
        Public Const POSPOS_MOVE_TABLE As Integer = 8
        Public Const POSPOS_COMBINE_TABLE As Integer = 9
        Public Const POSPOS_MOVE_ORDER As Integer = 10
        Public Const POSPOS_MOVE_TABLE_ALL_ORDER As Integer = 11
        Public Const POSPOS_COMBINE_TABLE_ALL_ORDER As Integer = 12
        Public Const POSPOS_COMBINE_ORDER_QTY As Integer = 13
        Public Const POSPOS_RESERVE_TABLE_ONE_ORDER_NO As Integer = 14
        Public Const POSPOS_RESERVE_TABLE_ONE_ORDER_PC As Integer = 15
        Public Const POSPOS_PRODUCTIVITY_ENHANCE As Integer = 16
        Public Const POSPOS_PRODUCTIVITY_ENHANCE_VO As Integer = 17
        Public Const POSPOS_PRODUCTIVITY_ENHANCE_EO As Integer = 18
        Public Const POSPOS_PRODUCTIVITY_ENHANCE_DO As Integer = 19
        Public Const POSPOS_MOVE_RECEIPT As Integer = 22
        Public Const POSPOS_ADD_DISCOUNT As Integer = 23
        Public Const POSPOS_REDUCE_DISCOUNT As Integer = 24
        Public Const POSPOS_DISCOUNT_ORDER_AMOUNT As Integer = 27
        Public Const POSPOS_VOID_ORDER_AMOUNT As Integer = 28
    End Module
End Namespace

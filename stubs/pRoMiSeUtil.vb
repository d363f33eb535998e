' Stand-in for the maker's pRoMiSeUtil library, which can't be had: the date and receipt-number
' formatting that the report code calls.
Namespace pRoMiSeUtil
    Public Class pRoMiSeUtil
        ''' <summary>A quoted MySQL date literal, pasted straight into SQL: '2026-12-01'.</summary>
        Public Shared Function FormatDateForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>Header, year, two-digit month, "/", six-digit ID: "A202612/000045".</summary>
        Public Shared Function GetReceiptHeader(ByVal header As String, ByVal year As Integer, _
                                                ByVal month As Integer, ByVal id As Integer) As String
            Return header & year & month.ToString("00") & "/" & id.ToString("000000")
        End Function
    End Class
End Namespace

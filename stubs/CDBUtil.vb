' Stand-in for the maker's POSMySQL library (POSMySQL.POSControl.CDBUtil), which can't be had:
' runs SQL on the caller's open MySqlConnection with MySql.Data.

Namespace POSMySQL.POSControl
    Public Class CDBUtil
        Public Sub sqlExecute(ByVal sql As String, ByVal conn As MySqlConnection)
            Using cmd As New MySqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Function List(ByVal sql As String, ByVal conn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(sql, conn)
                adapter.Fill(dt)
            End Using
            Return dt
        End Function
    End Class
End Namespace

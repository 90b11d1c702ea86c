' Stand-in for CDBUtil of the maker's POSMySQL library, which can't be had: only the members that belteRia calls.
Imports System.Data
Imports MySqlConnector

Namespace POSMySQL.POSControl
    Public Class CDBUtil
        Public Sub sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection)
            Using cmd As New MySqlCommand(sql, objCnn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(sql, objCnn)
                adapter.Fill(dt)
            End Using
            Return dt
        End Function
    End Class
End Namespace

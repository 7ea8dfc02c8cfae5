' Stand-in for POSMySQL.POSControl.CDBUtil, the POS program maker's database helper, which no registry
' serves. Written from its callers in src/: List fills a DataTable from a query and sqlExecute runs
' statement text (often several statements separated by ";") and returns the rows affected, both over
' MySql.Data, with or without the caller's transaction.
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl

    Public Class CDBUtil

        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection) As DataTable
            Return List(sql, cnn, Nothing)
        End Function

        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction) As DataTable
            Dim table As New DataTable
            Using cmd As New MySqlCommand(sql, cnn, trans), adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(table)
            End Using
            Return table
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection) As Integer
            Return sqlExecute(sql, cnn, Nothing)
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction) As Integer
            Using cmd As New MySqlCommand(sql, cnn, trans)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

    End Class

End Namespace

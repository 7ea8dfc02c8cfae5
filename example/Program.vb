' A caller's part: exports every shop's pending transfer orders.
' Arguments: a MySQL connection string, and the folder for the files, ending with a separator.
Imports MySql.Data.MySqlClient

Module Program
    Sub Main(args As String())
        Using cnn As New MySqlConnection(args(0))
            cnn.Open()
            Dim resultText As String = ""
            Dim result As Boolean = POSInterface.Export.TransferOrder(New POSMySQL.POSControl.CDBUtil, cnn, -1, Nothing, Nothing, args(1), resultText)
            Console.WriteLine(result)
            Console.WriteLine(resultText)
        End Using
    End Sub
End Module

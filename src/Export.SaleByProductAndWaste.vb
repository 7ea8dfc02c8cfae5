' Exports pending waste and sale-by-product records into tab-separated text files, one per shop
' and day, then flags source rows as exported. Both functions take the same path: query the shops
' that have pending rows, load each shop's transactions through helper functions, append one line
' per transaction to a file named from "MVT", the shop info and today's date, then run an update.
' Because they build the same file name, both exports on one day append to the same file. Any
' exception stops the loop and is returned through resultText with False.
Imports System.IO
Imports MySql.Data.MySqlClient
Imports System.Globalization
Imports POSMySQL.POSControl
Imports CLRUtility
Imports System.Data.DataRow
Imports System.Data.DataTable

Partial Public Class Export
   ''' <summary>
   ''' Fetches shops with pending waste rows in the date range (category argument "11"). Returns
   ''' True when no shop has rows.
   ''' </summary>
   Public Shared Function WasteFinishGood(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal fromDate As Date, ByVal toDate As Date, ByVal currentPath As String, ByRef resultText As String) As [Boolean]
      Dim invCulture As CultureInfo = CultureInfo.InvariantCulture
      Dim fileName As String = ""
      Dim lstTrans As New List(Of Ordertransaction)()
      Dim dtGroupShop As New DataTable()
      Dim strSQLUpdate As String = ""

      Try
        dtGroupShop = GetTransactionFinishWateNotSendToERP(objDB, objCnn, shopID,fromDate,toDate, "11")
        If dtGroupShop.Rows.Count > 0 Then
          For i = 0 To dtGroupShop.Rows.Count - 1
            lstTrans = GetWasteFinishGood(objDB, objCnn, dtGroupShop.Rows(i)("ShopID"), fromDate, toDate, strSQLUpdate)
            If lstTrans.Count > 0 Then
              fileName = "MVT" + GetShopInfo(objDB, objCnn, dtGroupShop.Rows(i)("ShopID")) + DateTime.Now.ToString("yyyyMMdd", invCulture)
              ' FileMode.Append makes a rerun on the same day add lines rather than replace them.
              ' The path is joined by plain concatenation, so currentPath must end with its own
              ' separator.
              Dim fs As New FileStream(currentPath & fileName + ".txt", FileMode.Append, FileAccess.Write, FileShare.Write)

              Dim sw As New StreamWriter(fs)

              For j As Integer = 0 To lstTrans.Count - 1

                If lstTrans(j).xDataType = 0 Then
                  ' Columns are shop code, record type "4", transaction number, queue name, sale
                  ' date as yyyyMMdd, and amount with three decimals and no grouping (1234.5
                  ' becomes 1234.500), then four empty columns and CRLF. Items whose xDataType is
                  ' neither 0 nor 1 write nothing.
                  sw.Write(lstTrans(j).ShopCode.ToString & vbTab & "4" & vbTab & lstTrans(j).TransactionNumber.ToString & vbTab & lstTrans(j).QueueName.ToString & vbTab & lstTrans(j).SaleDate.ToString("yyyyMMdd", invCulture) & vbTab & Format(lstTrans(j).ReceiptTotalAmount, "###0.000").ToString & vbTab & vbTab & vbTab & vbTab & vbCrLf)
                ElseIf lstTrans(j).xDataType = 1 Then
                  sw.Write(lstTrans(j).ShopCode.ToString & vbTab & "5" & vbTab & lstTrans(j).TransactionNumber.ToString & vbTab & lstTrans(j).QueueName.ToString & vbTab & lstTrans(j).SaleDate.ToString("yyyyMMdd", invCulture) & vbTab & Format(lstTrans(j).ReceiptTotalAmount, "###0.000").ToString & vbTab & vbTab & vbTab & vbTab & vbCrLf)
                End If

              Next

              sw.Close()
              ' Runs only when this shop had transactions. It sets every row still at 0, not only
              ' this shop's.
              objDB.sqlExecute("update sap_reportfinishwate set alreadyexporttoerp=1 where alreadyexporttoerp=0", objCnn)

            End If
          Next i
        End If
        Return True
      Catch ex As Exception
        ' Files already written and updates already run stay in place.
        resultText = ex.ToString
        Return False
      End Try
    End Function


    ''' <summary>
    ''' Same flow as the waste export, with record type "3" and no date filtering in the shown
    ''' calls.
    ''' </summary>
    Public Shared Function SaleByProduct(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal fromDate As Date, ByVal toDate As Date, ByVal currentPath As String, NotInOneProductPerOneMaterial As Boolean, ByRef resultText As String) As [Boolean]
      Dim invCulture As CultureInfo = CultureInfo.InvariantCulture
      Dim fileName As String = ""
      Dim lstTrans As New List(Of Ordertransaction)()
      Dim dtGroupShop As New DataTable()
      Try
        dtGroupShop = GetSaleByProductNotSendToERP(objDB, objCnn, shopID)
        If dtGroupShop.Rows.Count > 0 Then

          For i = 0 To dtGroupShop.Rows.Count - 1
            lstTrans = GetSaleByProduct(objDB, objCnn, dtGroupShop.Rows(i)("ShopID"), NotInOneProductPerOneMaterial)
            If lstTrans.Count > 0 Then
              fileName = "MVT" + GetShopInfo(objDB, objCnn, dtGroupShop.Rows(i)("ShopID")) + DateTime.Now.ToString("yyyyMMdd", invCulture)
              Dim fs As New FileStream(currentPath & fileName + ".txt", FileMode.Append, FileAccess.Write, FileShare.Write)
              Dim sw As New StreamWriter(fs)
              For j As Integer = 0 To lstTrans.Count - 1
                sw.Write(lstTrans(j).ShopCode.ToString & vbTab & "3" & vbTab & lstTrans(j).TransactionNumber.ToString & vbTab & lstTrans(j).QueueName.ToString & vbTab & lstTrans(j).SaleDate.ToString("yyyyMMdd", invCulture) & vbTab & Format(lstTrans(j).ReceiptTotalAmount, "###0.000").ToString & vbTab & vbTab & vbTab & vbTab & vbCrLf)
              Next
              sw.Close()
            End If
            ' This update runs for every shop in the loop, even when the shop's list was empty.
            objDB.sqlExecute("update sap_salereportproductbydate set alreadyexporttoerp=1 where alreadyexporttoerp=0", objCnn)
          Next i
        End If

        Return True
      Catch ex As Exception
        resultText = ex.ToString
        Return False
      End Try
    End Function
  End Class

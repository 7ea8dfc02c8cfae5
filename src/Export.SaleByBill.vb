' Copies sale transactions that have not yet gone to the ERP into the staging table
' sap_salereportbybatch, one row per order detail line. It then writes every still-unexported
' staged group into a pipe-delimited text file with an empty ".OK" marker beside it, and flags the
' staged rows as exported. The staging table's alreadyexporttoerp column links the two stages, so
' the steps must run in order: batched inserts, the mapping insert, file writing, then the flag
' update. Stage one runs only when there are pending transactions, but the file stage always runs,
' so rows left unexported by an earlier failed run are written out too. The function returns True
' or False, and on failure resultText receives the exception text.
Imports System.Globalization
Imports System.Math
Imports System.IO
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl


Partial Public Class Export

#Region "Members"

    ''' <summary>
    ''' Has no As clause, so it returns Object holding a Boolean; resultText is assigned only when
    ''' an exception is caught, so callers should check the return value first.
    ''' </summary>
    Public Shared Function SaleByBill(ByVal objDB As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer, ByVal currentPath As String, ByRef resultText As String)
        Dim strSQL, fileName, line, temp As String
        Dim invCulture As CultureInfo = CultureInfo.InvariantCulture
        fileName = ""
        Dim objOrderTransactionList As New List(Of Ordertransaction)
        Dim dt As New DataTable
        Dim dtTrans_ As New DataTable
        line = ""
        Dim i As Integer
        Dim retVal As Object
        Dim total, netSale As Decimal
        total = 0
        netSale = 0
        Dim ean, fileName_ As String
        ean = ""
        fileName_ = ""
        temp = ""
        Dim fs As IO.FileStream
        Dim sw As IO.StreamWriter
        Dim okFile As IO.FileStream
        Dim seriesNo As Integer = 0
        Dim referenceNo As String = ""
        Dim saleDate As DateTime = Nothing
        Dim sqlBuild As New System.Text.StringBuilder
        Dim sql As String = ""
        Dim iRow As Integer = 0
        ' Header line with 39 pipe-separated column names; the body loop below writes the same 39
        ' fields in the same order, so a column added here must also be added there.
        line = "div_code|area_code|series_no|reference|date_created|type|terminal_no|tax_rate|pay_type|credit_card|cash|voucher|voucher_pc|cn_note|ohter|remark|account_no|lin|part_no|ean_prod|quantity|foc_qty|unit_price|rsp_price|price|condition_type|pc_di|amount|calculate_type|disc_item|total|correct|status|invoice_no|purch_date|vat_amt|disc_ord|ref_inv|ref_batch"
        Try
            ' Each returned row supplies only a ShopID; GetTransactionSaleByBill is called once
            ' per row with that ShopID.
            dtTrans_ = GetTransactionNotSendToERP(objDB, objCnn, shopID)
            If dtTrans_.Rows.Count > 0 Then
                For i = 0 To dtTrans_.Rows.Count - 1
                    ' Each returned transaction carries its own OrderDetail list; transactions
                    ' with no detail lines produce no staged rows.
                    objOrderTransactionList = GetTransactionSaleByBill(objDB, objCnn, dtTrans_.Rows(i)("ShopID"))
                    If objOrderTransactionList.Count > 0 Then
                        For j As Integer = 0 To objOrderTransactionList.Count - 1
                            If objOrderTransactionList(j).OrderDetail.Count > 0 Then
                                For n As Integer = 0 To objOrderTransactionList(j).OrderDetail.Count - 1
                                    ' Counts the statements buffered in sqlBuild since the last
                                    ' flush.
                                    iRow = iRow + 1
                                    ' One INSERT per detail line. Transaction-level values such as
                                    ' payment amounts, VAT percent, codes and batch number repeat
                                    ' on every line of the same transaction. Text values pass
                                    ' through MySqlHelper.EscapeString, while numbers and dates
                                    ' are concatenated directly. netSale, seriesNo and ean are
                                    ' never changed after they are set above, so they always
                                    ' insert 0, 0 and an empty string. Amounts use "###0.00"
                                    ' (1234.5 becomes "1234.50"), and the detail Amount uses
                                    ' "###0", so 2.6 becomes "3".
                                    sqlBuild.Append("insert into sap_salereportbybatch(transactionid,computerid,shopid,saledate,div_code,area_code,series_no,reference,date_created,type,terminal_no,tax_rate,pay_type,credit_card,cash,voucher,voucher_pc,cn_note,ohter,remark,account_no,lin,part_no,ean_prod,quantity,foc_qty,unit_price,rsp_price,price,condition_type,pc_di,amount,calculate_type,disc_item,total,correct,status,invoice_no,purch_date,vat_amt,disc_ord,ref_inv,ref_batch)")
                                    sqlBuild.Append("values(" & objOrderTransactionList(j).TransactionID & "," & objOrderTransactionList(j).ComputerID & "," & objOrderTransactionList(j).ShopID & "," &
                                        CLRUtility.Utilitys.FormatDate(objOrderTransactionList(j).SaleDate) & ",'TH0408T4','" &
                                        MySqlHelper.EscapeString(objOrderTransactionList(j).ShopCode.ToString) & "','" &
                                        MySqlHelper.EscapeString(objOrderTransactionList(j).Series_No.ToString) & "','" &
                                        MySqlHelper.EscapeString(objOrderTransactionList(j).TransactionNumber.ToString) & "','" &
                                        objOrderTransactionList(j).SaleDate.ToString("yyyyMMdd", invCulture) & "','" &
                                        MySqlHelper.EscapeString(objOrderTransactionList(j).TransactionStatusName.ToString) & "','" &
                                        objOrderTransactionList(j).ComputerID.ToString & "','" &
                                        Format(objOrderTransactionList(j).VATPercent, "###0.00").ToString & "','" &
                                        MySqlHelper.EscapeString(objOrderTransactionList(j).PayTypeCode.ToString) & "','" &
                                        Format(objOrderTransactionList(j).CreditAmount, "###0.00").ToString & "','" &
                                        Format(objOrderTransactionList(j).CashAmount, "###0.00").ToString & "','" &
                                        Format(objOrderTransactionList(j).OrderDetail(n).Voucher, "###0.00").ToString & "','" &
                                        netSale.ToString & "','','','','" &
                                        MySqlHelper.EscapeString(objOrderTransactionList(j).CustomerCode.ToString) & "','" &
                                        MySqlHelper.EscapeString(objOrderTransactionList(j).Line.ToString) & "','" &
                                        MySqlHelper.EscapeString(objOrderTransactionList(j).OrderDetail(n).ProductCode.ToString) & "','','" &
                                        Format(objOrderTransactionList(j).OrderDetail(n).Amount, "###0").ToString & "','" &
                                        objOrderTransactionList(j).FOCQty.ToString & "','" &
                                        Format(objOrderTransactionList(j).OrderDetail(n).PricePerUnitExcludeVAT, "###0.00").ToString & "','" &
                                        Format(objOrderTransactionList(j).OrderDetail(n).PricePerUnitIncludeVAT, "###0.00").ToString & "','" &
                                        Format(objOrderTransactionList(j).OrderDetail(n).Price, "###0.00").ToString & "','" &
                                        MySqlHelper.EscapeString(objOrderTransactionList(j).ConditionType.ToString) & "','" &
                                        seriesNo.ToString & "','" &
                                        Format(objOrderTransactionList(j).OrderDetail(n).TotalDiscount, "###0.00").ToString & "','I','" &
                                        Format(objOrderTransactionList(j).OrderDetail(n).ItemDiscount, "###0.00").ToString & "','" &
                                        Format(objOrderTransactionList(j).OrderDetail(n).SalePriceExcludeVAT, "###0.00").ToString & "','" &
                                        Format(objOrderTransactionList(j).OrderDetail(n).TotalPriceExcludeVAT, "###0.00").ToString & "','C','" &
                                        MySqlHelper.EscapeString(objOrderTransactionList(j).BatchNumber.ToString) & "','" &
                                        objOrderTransactionList(j).SaleDate.ToString("yyyyMMdd", invCulture) & "','" &
                                        Format(objOrderTransactionList(j).OrderDetail(n).VATAmount, "###0.00").ToString & "','" &
                                        Format(objOrderTransactionList(j).OrderDetail(n).OtherDiscount, "###0.00").ToString & "','" &
                                        MySqlHelper.EscapeString(ean.ToString) & "','" &
                                        MySqlHelper.EscapeString(objOrderTransactionList(j).Ref_Batch.ToString) & "');")
                                    ' Flushes the buffer every 1000 statements so that no single
                                    ' command grows without limit. For example, 2,500 detail lines
                                    ' give two flushes of 1000 here and a final 500 at the flush
                                    ' after the loops.
                                    If iRow >= 1000 Then
                                        sql = sqlBuild.ToString
                                        If sql <> "" Then
                                            ' The whole buffer is sent as one multi-statement
                                            ' command through objDB.sqlExecute.
                                            objDB.sqlExecute(sql, objCnn)
                                        End If
                                        ' Starts a fresh builder so already executed statements
                                        ' are not sent again.
                                        sqlBuild = New System.Text.StringBuilder
                                        iRow = 0
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
                ' Sends whatever is left after the last full batch of 1000; an empty buffer is
                ' skipped.
                sql = sqlBuild.ToString
                If sql <> "" Then
                    objDB.sqlExecute(sql, objCnn)
                End If
                ' Records the distinct transaction keys of every staged row that is still
                ' unexported, including rows staged by earlier runs. It must follow the final
                ' flush so it sees this run's rows, and it must precede the flag update at the
                ' end.
                sql = "insert into sap_mappingordertransaction(transactionid,computerid,shopid,saledate)select distinct transactionid,computerid,shopid,saledate from sap_salereportbybatch where alreadyexporttoerp=0;"
                objDB.sqlExecute(sql, objCnn)
            End If

            ' strFilter, dtTrans and oldShopID serve the file-writing stage, which runs whether or
            ' not stage one found anything.
            Dim strFilter As String = ""
            Dim dtTrans As New DataTable
            Dim oldShopID As Integer = 0

            ' Each distinct shopid/saledate/date_created combination becomes one output group, and
            ' the group decides the file name.
            dt = objDB.List("SELECT DISTINCT shopid,saledate,date_created FROM sap_salereportbybatch WHERE alreadyexporttoerp=0 ORDER BY shopid,saledate,reference,invoice_no,lin", objCnn)
            ' Loads all unexported rows once and filters them in memory per group instead of
            ' querying for each group.
            dtTrans = objDB.List("select * from sap_salereportbybatch where alreadyexporttoerp=0 ORDER BY shopid,saledate,TYPE,pay_type,reference,invoice_no,lin", objCnn)
            If dt.Rows.Count > 0 Then
                For k As Integer = 0 To dt.Rows.Count - 1
                    ' The file name is "POS", then the GetShopInfo result for the shop, then "."
                    ' and the date_created value. currentPath is concatenated directly, so it must
                    ' already end with a path separator.
                    fileName = "POS" & GetShopInfo(objDB, objCnn, dt.Rows(k)("shopid")) & "." & dt.Rows(k)("date_created")
                    ' Opens in Append mode, so an existing file of the same name keeps its content
                    ' and new rows are added after it.
                    fs = New FileStream(currentPath & fileName, FileMode.Append, FileAccess.Write, FileShare.Write)
                    sw = New StreamWriter(fs)
                    ' Writes the header only when shop or sale date differs from the previous
                    ' group. saleDate starts as DateTime.MinValue and oldShopID as 0, so the first
                    ' group gets a header unless its shop is 0 and its date is MinValue. A group
                    ' that shares shop and sale date with the previous one but has a different
                    ' date_created goes to its own file without a header line.
                    If saleDate <> dt.Rows(k)("saledate") Or oldShopID <> dt.Rows(k)("shopid") Then
                        sw.Write(line & vbCrLf)
                        saleDate = dt.Rows(k)("saledate")
                        oldShopID = dt.Rows(k)("shopid")
                    End If

                    'Create Detail row
                    strFilter = "shopid=" & dt.Rows(k)("shopid") & " and date_created='" & dt.Rows(k)("date_created") & "'"
                    ' Filters on shopid and the quoted date_created text rather than saledate, so
                    ' a file receives every unexported row with that creation value for the shop.
                    Dim dr() As DataRow = dtTrans.Select(strFilter)
                    ' GetUpperBound(0) is -1 for an empty array, so this test means at least one
                    ' matching row.
                    If dr.GetUpperBound(0) >= 0 Then
                        For t As Integer = 0 To dr.Length - 1
                            'Create Body row
                            If Not IsDBNull(dr(t).Item("div_code")) Then
                                sw.Write(dr(t).Item("div_code") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("area_code")) Then
                                sw.Write(dr(t).Item("area_code") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("series_no")) Then
                                sw.Write(dr(t).Item("series_no") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("reference")) Then
                                sw.Write(dr(t).Item("reference") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("date_created")) Then
                                sw.Write(dr(t).Item("date_created") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("type")) Then
                                sw.Write(dr(t).Item("type") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("terminal_no")) Then
                                sw.Write(dr(t).Item("terminal_no") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("tax_rate")) Then
                                sw.Write(dr(t).Item("tax_rate") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("pay_type")) Then
                                sw.Write(dr(t).Item("pay_type") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("credit_card")) Then
                                sw.Write(dr(t).Item("credit_card") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("cash")) Then
                                sw.Write(dr(t).Item("cash") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("voucher")) Then
                                sw.Write(dr(t).Item("voucher") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("voucher_pc")) Then
                                sw.Write(dr(t).Item("voucher_pc") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("cn_note")) Then
                                sw.Write(dr(t).Item("cn_note") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("ohter")) Then
                                sw.Write(dr(t).Item("ohter") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("remark")) Then
                                sw.Write(dr(t).Item("remark") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("account_no")) Then
                                sw.Write(dr(t).Item("account_no") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("lin")) Then
                                sw.Write(dr(t).Item("lin") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("part_no")) Then
                                sw.Write(dr(t).Item("part_no") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("ean_prod")) Then
                                sw.Write(dr(t).Item("ean_prod") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("quantity")) Then
                                sw.Write(dr(t).Item("quantity") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("foc_qty")) Then
                                sw.Write(dr(t).Item("foc_qty") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("unit_price")) Then
                                sw.Write(dr(t).Item("unit_price") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("rsp_price")) Then
                                sw.Write(dr(t).Item("rsp_price") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("price")) Then
                                sw.Write(dr(t).Item("price") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("condition_type")) Then
                                sw.Write(dr(t).Item("condition_type") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("pc_di")) Then
                                sw.Write(dr(t).Item("pc_di") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("amount")) Then
                                sw.Write(dr(t).Item("amount") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("calculate_type")) Then
                                sw.Write(dr(t).Item("calculate_type") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("disc_item")) Then
                                sw.Write(dr(t).Item("disc_item") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("total")) Then
                                sw.Write(dr(t).Item("total") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("correct")) Then
                                sw.Write(dr(t).Item("correct") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("status")) Then
                                sw.Write(dr(t).Item("status") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("invoice_no")) Then
                                sw.Write(dr(t).Item("invoice_no") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("purch_date")) Then
                                sw.Write(dr(t).Item("purch_date") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("vat_amt")) Then
                                sw.Write(dr(t).Item("vat_amt") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("disc_ord")) Then
                                sw.Write(dr(t).Item("disc_ord") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("ref_inv")) Then
                                sw.Write(dr(t).Item("ref_inv") & "|")
                            Else
                                sw.Write("|")
                            End If
                            If Not IsDBNull(dr(t).Item("ref_batch")) Then
                                ' The last field ends the line with CRLF instead of a pipe,
                                ' matching the header's layout.
                                sw.Write(dr(t).Item("ref_batch") & vbCrLf)
                            Else
                                sw.Write(vbCrLf)
                            End If
                        Next
                    End If
                    ' Closing the writer flushes its buffer and also closes the underlying
                    ' FileStream, so the file is complete before the marker is created.
                    sw.Close()

                    If IO.File.Exists(currentPath & fileName) Then
                        okFile = New FileStream(currentPath & fileName & ".OK", FileMode.Append, FileAccess.Write, FileShare.Write)
                        okFile.Close()
                    End If

                Next
                '--- update export status
                strSQL = "update sap_salereportbybatch set alreadyexporttoerp=1 where alreadyexporttoerp=0"
                ' Flags all unexported rows in one statement after every file is written. If an
                ' exception occurs earlier, nothing is flagged, and the next run writes those rows
                ' again, appending them to the same files.
                objDB.sqlExecute(strSQL, objCnn)
            End If
            ' Reached only when every step above finished without an exception.
            retVal = True
        Catch ex As Exception
            ' Stores the full exception text, including the stack trace, for the caller; any
            ' inserts and files completed before the failure are kept.
            resultText = ex.ToString
            retVal = False
        End Try
        Return retVal
    End Function

#End Region

End Class

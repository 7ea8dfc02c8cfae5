Imports System.Globalization
Imports System.IO
Imports MySql.Data.MySqlClient
Imports System.Text
Imports CLRUtility.Utilitys

Partial Public Class Export

#Region "Sap, function for export sale order by bill or by product"

    ''' <summary>
    ''' Turns every unsent bill line into a row of sap_salereportbybatch, then records each exported
    ''' bill in sap_mappingordertransaction and flags the rows as exported. Rows come from
    ''' GetTransactionSaleByBill, which also advances the MaxSDDocument counters, so every call uses
    ''' up document numbers. The function declares no return type, so its True or False comes back
    ''' as Object.
    ''' </summary>
    Public Shared Function GenerateSaleByBillForManual(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal currentPath As String, ByRef resultText As String)
        Dim errorMessage As String
        errorMessage = ""
        Dim exporttransactionList As New List(Of Ordertransaction)
        Dim dtShopCodeAndLine As New DataTable
        Dim dt As New DataTable
        Dim strSQL As String = ""
        ' i walks the shop rows and k counts the insert statements waiting in strInsert.
        Dim i, k As Integer
        Dim strInsert As New StringBuilder
        Dim strValue, sqlExecute As String
        Dim totalPromotion As Decimal = 0
        Dim commentPromotion As Decimal = 0
        Dim ProductCode As String = ""
        Dim StockCode As String = ""
        Dim msg As String = ""
        Dim sliptBatch As Integer = 0
        Dim BuyXGetY As String = ""
        Dim saledate As Date = Nothing
        Try
            ' Each returned row drives one GetTransactionSaleByBill call for its ShopID. A shop
            ' that appears in more than one row is fetched and inserted again for each row, and
            ' uses up further document numbers each time.
            dtShopCodeAndLine = GetTransactionNotSendToERP(objDB, objCnn, shopID)
            If dtShopCodeAndLine.Rows.Count > 0 Then
                For i = 0 To dtShopCodeAndLine.Rows.Count - 1
                    'if case is manual
                    exporttransactionList = GetTransactionSaleByBill(objDB, objCnn, dtShopCodeAndLine.Rows(i)("ShopID"))
                    ' GetTransactionSaleByBill gives each Ordertransaction exactly one
                    ' Orderdetail, so the inner loop builds one insert statement per bill line.
                    If exporttransactionList.Count > 0 Then
                        For j As Integer = 0 To exporttransactionList.Count - 1
                            If exporttransactionList(j).OrderDetail.Count > 0 Then
                                For f As Integer = 0 To exporttransactionList(j).OrderDetail.Count - 1
                                    ' k counts statements across all shops and is not reset
                                    ' between them. It starts at 0 and returns to 0 after each
                                    ' flush.
                                    k = k + 1
                                    ' The 43 listed columns are filled in order by the values
                                    ' below. alreadyexporttoerp is not set here, so the later
                                    ' steps, which look for alreadyexporttoerp=0, depend on that
                                    ' column's default value.
                                    strInsert.Append("insert into sap_salereportbybatch(transactionid,computerid,shopid,saledate,div_code,area_code,series_no,reference,date_created,type,terminal_no,tax_rate,pay_type,credit_card,cash,voucher,voucher_pc,cn_note,ohter,remark,account_no,lin,part_no,ean_prod,quantity,foc_qty,unit_price,rsp_price,price,condition_type,pc_di,amount,calculate_type,disc_item,total,correct,status,invoice_no,purch_date,vat_amt,disc_ord,ref_inv,ref_batch)")
                                    ' Money fields use "###0.00", so a VAT percent of 7 is written
                                    ' as "7.00". Quantity uses "###0" and is rounded to a whole
                                    ' number. voucher_pc and pc_di are always "0" and ref_inv is
                                    ' always empty, because commentPromotion, sliptBatch and
                                    ' BuyXGetY never change. BatchNumber goes to invoice_no and
                                    ' Line goes to lin. SaleDate is stored in saledate and also as
                                    ' yyyyMMdd text in date_created and purch_date. Each statement
                                    ' ends with ";", so a batch is sent as one multi-statement
                                    ' string.
                                    strInsert.Append("values(" & exporttransactionList(j).TransactionID & "," & exporttransactionList(j).ComputerID & "," & exporttransactionList(j).ShopID & "," & FormatDate(exporttransactionList(j).SaleDate) & ",'TH0408T4','" & exporttransactionList(j).ShopCode.ToString & "','" & exporttransactionList(j).Series_No.ToString & "','" & exporttransactionList(j).TransactionNumber.ToString & "','" & exporttransactionList(j).SaleDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & "','" & exporttransactionList(j).TransactionStatusName.ToString & "','" & exporttransactionList(j).ComputerID.ToString & "','" & Format(exporttransactionList(j).VATPercent, "###0.00").ToString & "','" & exporttransactionList(j).PayTypeCode.ToString & "','" & Format(exporttransactionList(j).CreditAmount, "###0.00").ToString & "','" & Format(exporttransactionList(j).CashAmount, "###0.00").ToString & "','" & Format(exporttransactionList(j).OrderDetail(f).Voucher, "###0.00").ToString & "','" & commentPromotion.ToString & "','','','','" & exporttransactionList(j).CustomerCode.ToString & "','" & exporttransactionList(j).Line.ToString & "','" & exporttransactionList(j).OrderDetail(f).ProductCode.ToString & "','','" & Format(exporttransactionList(j).OrderDetail(f).Amount, "###0").ToString & "','" & exporttransactionList(j).FOCQty.ToString & "','" & Format(exporttransactionList(j).OrderDetail(f).PricePerUnitExcludeVAT, "###0.00").ToString & "','" & Format(exporttransactionList(j).OrderDetail(f).PricePerUnitIncludeVAT, "###0.00").ToString & "','" & Format(exporttransactionList(j).OrderDetail(f).Price, "###0.00").ToString & "','" & exporttransactionList(j).ConditionType.ToString & "','" & sliptBatch.ToString & "','" & Format(exporttransactionList(j).OrderDetail(f).TotalDiscount, "###0.00").ToString & "','I','" & Format(exporttransactionList(j).OrderDetail(f).ItemDiscount, "###0.00").ToString & "','" & Format(exporttransactionList(j).OrderDetail(f).SalePriceExcludeVAT, "###0.00").ToString & "','" & Format(exporttransactionList(j).OrderDetail(f).TotalPriceExcludeVAT, "###0.00").ToString & "','C','" & exporttransactionList(j).BatchNumber.ToString & "','" & exporttransactionList(j).SaleDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & "','" & Format(exporttransactionList(j).OrderDetail(f).VATAmount, "###0.00").ToString & "','" & Format(exporttransactionList(j).OrderDetail(f).OtherDiscount, "###0.00").ToString & "','" & BuyXGetY.ToString & "','" & exporttransactionList(j).Ref_Batch.ToString & "');")
                                    ' Statements are sent in batches of 1000. For example, 2350
                                    ' lines are sent as 1000, then 1000, then the last 350 after
                                    ' the loops end.
                                    If k >= 1000 Then
                                        strValue = strInsert.ToString
                                        If strValue <> "" Then
                                            objDB.sqlExecute(strValue, objCnn)
                                        End If
                                        ' A fresh builder starts the next batch. Reusing the old
                                        ' text would send the flushed rows a second time.
                                        strInsert = New StringBuilder
                                        k = 0
                                    End If

                                Next
                            End If
                        Next
                    End If
                Next

                'Insert last records
                strValue = strInsert.ToString
                ' The string is empty when no line was built or when the line count was an exact
                ' multiple of 1000. In that case nothing is sent.
                If strValue <> "" Then
                    objDB.sqlExecute(strValue, objCnn)
                End If
                'save maping order transaction to export to sap
                sqlExecute = "insert into sap_mappingordertransaction(transactionid,computerid,shopid,saledate)select distinct transactionid,computerid,shopid,saledate from sap_salereportbybatch where alreadyexporttoerp=0;"
                ' The mapping takes every row still flagged 0, including rows left unflagged by an
                ' earlier call. DISTINCT keeps one row per bill rather than one per line. This
                ' insert must run before the update that sets the flag to 1, because afterwards no
                ' rows would match.
                objDB.sqlExecute(sqlExecute, objCnn)

                'update 
                objDB.sqlExecute("update sap_salereportbybatch set alreadyexporttoerp=1 where alreadyexporttoerp=0", objCnn)

            End If
            ' True is also returned when no shop had unsent transactions.
            Return True
        Catch ex As Exception
            ' Exception.ToString gives the exception type, message and stack trace.
            resultText = ex.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes rows of sap_salereportbybatch to pipe-delimited text files, one file per shop info
    ''' and date_created value, for one shop (or all shops when shopID is -1) and an optional sale
    ''' date range. Each file is followed by an empty ".OK" marker file. Rows are chosen regardless
    ''' of alreadyexporttoerp and files are opened for append, so a rerun adds the same lines again.
    ''' Returns True, or False with the exception text in resultText.
    ''' </summary>
    Public Shared Function WriteFileSaleByBillForManual(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal fromDate As Date, ByVal toDate As Date, ByVal currentPath As String, ByRef resultText As String)
        Dim errorMessage As String
        errorMessage = ""
        Dim exporttransactionList As New List(Of Ordertransaction)
        Dim dtShopAndAreaCode As New DataTable
        Dim dt As New DataTable
        Dim dtTemp As New DataTable
        Dim strSQL As String = ""
        Dim FileName As String = ""
        Dim i As Integer
        Dim strInsert As New StringBuilder
        Dim totalPromotion As Decimal = 0
        Dim commentPromotion As Decimal = 0
        Dim ProductCode As String = ""
        Dim StockCode As String = ""
        Dim msg As String = ""
        Dim sliptBatch As Integer = 0
        Dim BuyXGetY As String = ""
        Dim saledate As Date = Nothing
        ' One writer is opened and closed for each group row of dtShopAndAreaCode.
        Dim ExportFile As IO.StreamWriter '//write file
        Dim columnHeader As String = ""
        Dim WhereCondition As String = ""

        Dim provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        'set where statement
        If shopID <> -1 Then
            ' A shopID of -1 means all shops. The condition starts with " And" so that it can
            ' follow the fixed "where 0=0".
            WhereCondition = WhereCondition & " And shopid=" & shopID
        End If
        ' A Date left as Nothing equals Date.MinValue, so passing Nothing for either date drops
        ' the date filter. Both bounds are inclusive.
        If fromDate <> Nothing And toDate <> Nothing Then
            WhereCondition = WhereCondition & " And saledate>=" & FormatDate(fromDate) & " and saledate<=" & FormatDate(toDate)
        End If
        'end set where statement
        columnHeader = "div_code|area_code|series_no|reference|date_created|type|terminal_no|tax_rate|pay_type|credit_card|cash|voucher|voucher_pc|cn_note|ohter|remark|account_no|lin|part_no|ean_prod|quantity|foc_qty|unit_price|rsp_price|price|condition_type|pc_di|amount|calculate_type|disc_item|total|correct|status|invoice_no|purch_date|vat_amt|disc_ord|ref_inv|ref_batch"
        Dim strMatching, getAreaCode As String
        getAreaCode = ""
        strMatching = ""
        Dim dtResult As New DataTable
        ' cur_shopID starts at 0 and saledate starts at Date.MinValue, so the first group always
        ' gets a header line.
        Dim cur_shopID As Integer = 0
        Dim drResult() As DataRow
        Try
            strMatching = ""
            dtResult = New DataTable
            ' Returns one row per distinct shop, area code, sale date and date_created, ordered by
            ' area_code and then saledate. Each row drives one file write.
            dtShopAndAreaCode = objDB.List("select distinct shopid,area_code,saledate,date_created from sap_salereportbybatch where 0=0 " & WhereCondition & " order by area_code,saledate", objCnn)
            ' All matching detail rows are loaded once. They are then split per group in memory
            ' with DataTable.Select, instead of running one query per group.
            dtResult = objDB.List("select * from sap_salereportbybatch where 0=0 " & WhereCondition, objCnn)
            If dtShopAndAreaCode.Rows.Count > 0 Then
                For i = 0 To dtShopAndAreaCode.Rows.Count - 1
                    ' The name is "POS", the GetShopInfo result, a dot, and then date_created,
                    ' which GenerateSaleByBillForManual writes as yyyyMMdd text. currentPath is
                    ' joined without a separator, so it has to end with one.
                    FileName = "POS" & GetShopInfo(objDB, objCnn, dtShopAndAreaCode.Rows(i)("shopid")) & "." & dtShopAndAreaCode.Rows(i)("date_created")
                    ' FileMode.Append creates the file when it is missing and otherwise adds to
                    ' its end, so groups with the same name share one file.
                    ExportFile = New StreamWriter(New FileStream(currentPath & FileName, FileMode.Append, FileAccess.Write, FileShare.Write)) '//write file
                    ' A header line is written only when the sale date or shop differs from the
                    ' previous group. Two consecutive groups with the same shop and date but a
                    ' different area_code go to the same file under one header. A file left by an
                    ' earlier run gets a second header appended.
                    If saledate <> dtShopAndAreaCode.Rows(i)("saledate") Or cur_shopID <> dtShopAndAreaCode.Rows(i)("shopid") Then
                        ExportFile.Write(columnHeader & vbNewLine)
                        ' The tracked date and shop change only when a header is written, and that
                        ' happens exactly when they differ.
                        saledate = dtShopAndAreaCode.Rows(i)("saledate")
                        cur_shopID = dtShopAndAreaCode.Rows(i)("shopid")
                    End If
                    ' Rows are matched on area_code and date_created only. Rows of another shop
                    ' with the same pair are therefore written into this file as well.
                    strMatching = "area_code='" & dtShopAndAreaCode.Rows(i)("area_code") & "' and date_created='" & dtShopAndAreaCode.Rows(i)("date_created") & "'"
                    drResult = dtResult.Select(strMatching)
                    ' GetUpperBound(0) is -1 for an empty array. A group with no matching rows
                    ' writes nothing, but its file is still created.
                    If drResult.GetUpperBound(0) >= 0 Then
                        ' Each row writes the 39 header fields in header order. A NULL field
                        ' writes only its separator, so every line keeps the same column count.
                        ' Non-null values are turned into text by string concatenation, which uses
                        ' the current culture's default format.
                        For j As Integer = 0 To drResult.Length - 1
                            If Not IsDBNull(drResult(j)("div_code")) Then
                                ExportFile.Write(drResult(j)("div_code") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("area_code")) Then
                                ExportFile.Write(drResult(j)("area_code") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("series_no")) Then
                                ExportFile.Write(drResult(j)("series_no") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("reference")) Then
                                ExportFile.Write(drResult(j)("reference") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("date_created")) Then
                                ExportFile.Write(drResult(j)("date_created") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("type")) Then
                                ExportFile.Write(drResult(j)("type") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("terminal_no")) Then
                                ExportFile.Write(drResult(j)("terminal_no") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("tax_rate")) Then
                                ExportFile.Write(drResult(j)("tax_rate") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("pay_type")) Then
                                ExportFile.Write(drResult(j)("pay_type") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("credit_card")) Then
                                ExportFile.Write(drResult(j)("credit_card") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("cash")) Then
                                ExportFile.Write(drResult(j)("cash") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("voucher")) Then
                                ExportFile.Write(drResult(j)("voucher") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("voucher_pc")) Then
                                ExportFile.Write(drResult(j)("voucher_pc") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("cn_note")) Then
                                ExportFile.Write(drResult(j)("cn_note") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("ohter")) Then
                                ExportFile.Write(drResult(j)("ohter") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("remark")) Then
                                ExportFile.Write(drResult(j)("remark") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("account_no")) Then
                                ExportFile.Write(drResult(j)("account_no") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("lin")) Then
                                ExportFile.Write(drResult(j)("lin") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("part_no")) Then
                                ExportFile.Write(drResult(j)("part_no") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("ean_prod")) Then
                                ExportFile.Write(drResult(j)("ean_prod") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("quantity")) Then
                                ExportFile.Write(drResult(j)("quantity") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("foc_qty")) Then
                                ExportFile.Write(drResult(j)("foc_qty") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("unit_price")) Then
                                ExportFile.Write(drResult(j)("unit_price") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("rsp_price")) Then
                                ExportFile.Write(drResult(j)("rsp_price") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("price")) Then
                                ExportFile.Write(drResult(j)("price") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("condition_type")) Then
                                ExportFile.Write(drResult(j)("condition_type") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("pc_di")) Then
                                ExportFile.Write(drResult(j)("pc_di") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("amount")) Then
                                ExportFile.Write(drResult(j)("amount") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("calculate_type")) Then
                                ExportFile.Write(drResult(j)("calculate_type") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("disc_item")) Then
                                ExportFile.Write(drResult(j)("disc_item") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("total")) Then
                                ExportFile.Write(drResult(j)("total") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("correct")) Then
                                ExportFile.Write(drResult(j)("correct") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("status")) Then
                                ExportFile.Write(drResult(j)("status") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("invoice_no")) Then
                                ExportFile.Write(drResult(j)("invoice_no") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("purch_date")) Then
                                ExportFile.Write(drResult(j)("purch_date") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("vat_amt")) Then
                                ExportFile.Write(drResult(j)("vat_amt") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("disc_ord")) Then
                                ExportFile.Write(drResult(j)("disc_ord") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("ref_inv")) Then
                                ExportFile.Write(drResult(j)("ref_inv") & "|")
                            Else
                                ExportFile.Write("|")
                            End If
                            If Not IsDBNull(drResult(j)("ref_batch")) Then
                                ' The last field ends the line instead of adding a separator, so
                                ' lines carry no trailing pipe.
                                ExportFile.Write(drResult(j)("ref_batch") & vbNewLine)
                            Else
                                ExportFile.Write(vbNewLine)
                            End If
                        Next
                    End If
                    ' Closing flushes the writer before the marker is created, so the ".OK" file
                    ' never appears ahead of the data.
                    ExportFile.Close()
                    If File.Exists(currentPath & FileName) Then
                        ' Opening with FileMode.Append and closing at once creates an empty
                        ' marker, or leaves an existing marker unchanged.
                        Dim fs As New FileStream(currentPath & FileName & ".OK", FileMode.Append, FileAccess.Write, FileShare.Write) '//write file
                        fs.Close()
                    End If
                Next
            End If
            ' True is returned even when no rows matched and no file was written.
            Return True
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
    End Function

    'reset maxdocumentid when reexport to sap
    Public Shared Function ResetBatchExportSale(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal fromDate As Date, ByVal toDate As Date, ByRef resultText As String) As Boolean
        ' Deletes the document counters, the bill mappings and the batch rows, in that order, for
        ' the shop or for all shops, so the period can be generated again. Each delete is a
        ' separate statement. If a later one throws, the earlier deletes have already run, and
        ' False is returned with the exception text.
        Dim sqlMaxDoc As String = ""
        Dim where As String = ""
        ' A shopID of -1 skips the shop filter, so every shop is reset.
        If shopID <> -1 Then
            where = where & " and shopid=" & shopID
        End If
        Try
            ' Counters are cleared only for the year and month of fromDate, whatever toDate is.
            ' They are cleared for every SDcode at once, because no SDcode filter is applied.
            ' Afterwards GetTransactionSaleByBill inserts a new counter row holding 1 for that
            ' month, so the running numbers start again at 001.
            sqlMaxDoc = "delete from maxsddocument where documentyear=" & fromDate.Year & " and documentmonth=" & fromDate.Month & where & " ;"
            objDB.sqlExecute(sqlMaxDoc, objCnn)

            ' Mapping rows and batch rows are removed across the whole range from fromDate to
            ' toDate, both ends inclusive, unlike the counter delete above. For example, a range
            ' covering two months removes rows from both months but resets only the first month's
            ' counters.
            sqlMaxDoc = "delete from sap_mappingordertransaction where saledate>=" & FormatDate(fromDate) & " and saledate<=" & FormatDate(toDate) & where & " ;"
            objDB.sqlExecute(sqlMaxDoc, objCnn)

            ' Once these rows are gone, WriteFileSaleByBillForManual finds nothing for the range
            ' until new rows are generated.
            sqlMaxDoc = "delete from sap_salereportbybatch where saledate>=" & FormatDate(fromDate) & " and saledate<=" & FormatDate(toDate) & where & " ;"
            objDB.sqlExecute(sqlMaxDoc, objCnn)

            ' True means all three deletes ran without an exception.
            Return True
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

    End Function

#End Region

End Class

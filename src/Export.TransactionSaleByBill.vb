' Turns the closed-day rows of sap_salereportbybill into a list of Ordertransaction objects for
' export, one per report row, each holding a single Orderdetail. It first reads the shop's mapping
' row, the report rows and a per-bill VAT difference between the report and the POS bill, then
' picks one line per bill to absorb that difference. A single loop then fills prices, discounts,
' free quantities, cash or credit amounts and a batch number for each row. The batch number ends
' in a running number kept per shop, month and type in MaxSDDocument, which this code reads and
' updates as it goes. Line counters and "current bill" variables carry from one row to the next,
' so the result depends on the query's sort order.
Imports CLRUtility
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient


Partial Public Class Export

    ''' <summary>
    ''' Returns rows in the same order as the main query, and writes to MaxSDDocument while it
    ''' builds them, so each call can advance the stored document counters.
    ''' </summary>
    Private Shared Function GetTransactionSaleByBill(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As List(Of Ordertransaction)
        Dim sql As String = ""
        Dim dtSap_Order As New DataTable
        Dim dtSap_Orderdetail As New DataTable
        Dim dt_Summary As New DataTable
        Dim dtShopCode As New DataTable
        Dim dtOrderdetail_Another As New DataTable
        Dim objdt_Summary_Temp As New DataTable
        Dim dtOrderTranCustomer As New DataTable
        Dim objdtRunno As DataTable
        Dim filter As String = ""
        Dim cul As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        ' The mapping row supplies the service charge product code and the customer code; at least
        ' one row must exist because Rows(0) is read below without a count check.
        dtShopCode = objDB.List("select * from SAP_MappingCustomerCode where shopid=" & shopID, objCnn)
        Dim ServicechargeCode As String = CType(dtShopCode.Rows(0)("ServicechargeCode"), String)
        ' A shopID of -1 adds no shop condition, so every shop's rows are read; any other value
        ' restricts all the queries that use filter to that shop.
        If shopID <> -1 Then
            filter = filter & " And ot.ShopID=" & shopID
        End If
        'Start ÍÒÊíØÁÇÔÕ¤èÒÊè§ Vat ¨Ò¡¡Òá¢Í§ Sale
        sql = "select ot.*,CASE WHEN p.productcode IS NULL THEN '" & MySqlHelper.EscapeString(ServicechargeCode) & "' ELSE p.productcode END AS productcode,p.productname from sap_salereportbybill ot INNER JOIN sessionenddaydetail sd ON ot.ShopID=sd.ProductLevelID AND ot.SaleDate=sd.SessionDate AND sd.IsEndDay=1 LEFT JOIN products p on ot.productid=p.productid where 0=0" & filter & " ORDER BY ot.saledate,ot.shopid,ot.receiptid,ot.transactioncode,ot.paytypecode"
        dtSap_Order = objDB.List(sql, objCnn)
        ' Holds only rows that carry VAT and have a product, so a bill's VAT difference can only
        ' be moved onto a line that already has VAT.
        sql = "select ot.*,p.productcode,p.productname from sap_salereportbybill ot inner join products p on ot.productid=p.productid where 0=0 and ot.vat_amt<>0" & filter & " ORDER BY ot.saledate,ot.shopid,ot.receiptid,ot.transactioncode,ot.paytypecode"
        dtSap_Orderdetail = objDB.List(sql, objCnn)
        sql = "select distinct ot.transactionid,ot.computerid from sap_salereportbybill ot inner join products p on ot.productid=p.productid where 0=0" & filter & " ORDER BY ot.saledate,ot.shopid,ot.receiptid,ot.transactioncode,ot.paytypecode"
        dtOrderTranCustomer = objDB.List(sql, objCnn)
        ' For each bill (transactionid plus computerid), diff is the report's summed VAT minus the
        ' POS bill VAT rounded to 2 places, leaving out detail id 999. Example: report lines with
        ' VAT 3.50 and 3.52 against a POS VAT of 7.00 give diff 0.02.
        sql = "select ot.transactionid,ot.computerid, SUM(ot.vat_amt) as vat_sd,round(odt.TransactionVAT,2)as vat_pos, (SUM(ot.vat_amt) -round(odt.TransactionVAT,2))as diff  from  sap_salereportbybill ot,ordertransaction odt where ot.transactionid=odt.transactionid and ot.computerid=odt.computerid " & filter & " and ot.orderdetailid<>999 group by ot.transactionid,ot.computerid "
        objdt_Summary_Temp = objDB.List(sql, objCnn)

        'End
        Dim li_Otrans As New List(Of Ordertransaction)
        Dim li_Odetail As New List(Of Orderdetail)
        Dim Pay As New Paydetail
        ' Fixed values: "01" becomes Series_No on every transaction.
        Dim _VATCode As String = "01"
        Dim SaleOrg As String = "TH0408T4"
        Dim BatchNumber As String = ""
        Dim ShopCode As String = ""
        ' Ref_Batch is never assigned here, so GetReceiptNumber always receives an empty string
        ' for it.
        Dim Ref_Batch As String = ""
        ' Running document numbers for void (V), cash sale (C) and credit sale (K) rows. Each is
        ' loaded from MaxSDDocument and then appended as three digits to the batch number.
        Dim runNo_C As Integer
        Dim runNo_K As Integer
        Dim runNo_V As Integer
        ' Line counters inside the current C, K and V documents; they become ot.Line, padded to
        ' three digits.
        Dim line_Number_C As Integer = 0
        Dim line_Number_K As Integer = 0
        Dim line_Number As Integer = 0
        Dim StrBaht As New Text.StringBuilder
        ' A Date set to Nothing is Date.MinValue, so the first cash or credit row never matches
        ' these and always opens a new document.
        Dim dateOnlyForCcase As Date = Nothing
        Dim dateOnlyForKcase As Date = Nothing
        Dim shopOnlyForCcase As Integer = 0
        Dim shopOnlyForKcase As Integer = 0
        Dim datereportByBill As Date = Nothing
        Dim dateOnlyForVcase As Date = Nothing
        ' The transaction and computer id of the last row that received a running number, whatever
        ' its type; the void branch uses them to tell whether a row belongs to the same bill.
        Dim tPreviousTransID As Integer = 0
        Dim tPreviousComputerID As Integer = 0
        ' The last bill handled, used by the cash and credit branches when a document reaches 150
        ' lines. Every branch sets all of these pairs, not only its own.
        Dim KActiveTransID As Integer = 0
        Dim CActiveTransID As Integer = 0
        Dim KActiveComputerID As Integer = 0
        Dim CActiveComputerID As Integer = 0
        Dim Year As Date = Date.Now
        Dim sNo As Integer = 0
        Dim _i As Integer = 0
        Dim filterSummary As String = ""
        Dim Condition As String = ""
        Dim filterVat As String = ""
        Dim Position As Integer = 0
        Dim Index As Integer = 0
        Dim TotalPrice As Decimal = 0
        ' dt_Summary names, for each bill, the one detail line that takes the bill's VAT
        ' difference, together with that difference.
        dt_Summary.Columns.Add("OrderDetailID", GetType(Integer))
        dt_Summary.Columns.Add("TransactionID", GetType(Integer))
        dt_Summary.Columns.Add("ComputerID", GetType(Integer))
        dt_Summary.Columns.Add("Diff", GetType(Decimal))
        ' For each bill, the last matching VAT line is chosen. Lines with productsettype -6 are
        ' preferred, and any VAT line of the bill is used only when the bill has none. A bill with
        ' no VAT line gets no row, so its difference is not applied anywhere.
        If objdt_Summary_Temp.Rows.Count > 0 Then
            For j = 0 To objdt_Summary_Temp.Rows.Count - 1
                Condition = "transactionid=" & objdt_Summary_Temp.Rows(j)("transactionid") & " and computerid=" & objdt_Summary_Temp.Rows(j)("computerid") & " and productsettype=-6"
                Dim SumOD As DataRow() = dtSap_Orderdetail.Select(Condition)
                If SumOD.GetUpperBound(0) >= 0 Then
                    filterSummary = "transactionid=" & objdt_Summary_Temp.Rows(j)("transactionid") & " and computerid=" & objdt_Summary_Temp.Rows(j)("computerid") & " and productsettype=-6"
                    Dim SumOD1 As DataRow() = dtSap_Orderdetail.Select(filterSummary)
                    If SumOD1.GetUpperBound(0) >= 0 Then
                        ' Only the last element of the match is written, so each bill adds at most
                        ' one row to dt_Summary.
                        For y = 0 To SumOD1.Length - 1
                            If y = SumOD1.Length - 1 Then
                                Dim drn As DataRow = dt_Summary.NewRow()
                                drn("OrderDetailID") = SumOD1(y).Item("OrderDetailID")
                                drn("TransactionID") = SumOD1(y).Item("TransactionID")
                                drn("ComputerID") = SumOD1(y).Item("ComputerID")
                                drn("Diff") = objdt_Summary_Temp.Rows(j)("Diff")
                                dt_Summary.Rows.Add(drn)
                            End If
                        Next
                    End If
                Else
                    ' Fallback when the bill has no productsettype -6 line with VAT: the last
                    ' VAT-bearing line of the bill takes the difference instead.
                    filterSummary = "transactionid=" & objdt_Summary_Temp.Rows(j)("transactionid") & " and computerid=" & objdt_Summary_Temp.Rows(j)("computerid")
                    Dim SumOD1 As DataRow() = dtSap_Orderdetail.Select(filterSummary)
                    If SumOD1.GetUpperBound(0) >= 0 Then
                        For y = 0 To SumOD1.Length - 1
                            If y = SumOD1.Length - 1 Then
                                Dim drn As DataRow = dt_Summary.NewRow()
                                drn("OrderDetailID") = SumOD1(y).Item("OrderDetailID")
                                drn("TransactionID") = SumOD1(y).Item("TransactionID")
                                drn("ComputerID") = SumOD1(y).Item("ComputerID")
                                drn("Diff") = objdt_Summary_Temp.Rows(j)("Diff")
                                dt_Summary.Rows.Add(drn)
                            End If
                        Next
                    End If
                End If
            Next
        End If
        ' Each report row gives one Ordertransaction. When there are no rows, the empty list is
        ' returned and MaxSDDocument is not touched.
        If dtSap_Order.Rows.Count > 0 Then
            For i = 0 To dtSap_Order.Rows.Count - 1
                TotalPrice = 0
                ' A fresh list per row means each Ordertransaction's OrderDetail holds exactly one
                ' item.
                li_Odetail = New List(Of Orderdetail)
                Dim DateSaleDate As Date
                Dim strDate As String = ""
                Dim strMonth As String = ""
                Dim price As String = ""
                Dim Paytype As String = ""
                BatchNumber = ""
                Dim ot As New Ordertransaction
                ' The shop code feeds ShopCode, the batch number, and the receipt and full tax
                ' invoice numbers of this row.
                ShopCode = GetShopInfo(objDB, objCnn, dtSap_Order.Rows(i)("ShopID"))
                ot.ComputerID = dtSap_Order.Rows(i)("computerid")
                ot.TransactionID = dtSap_Order.Rows(i)("transactionid")
                ot.ShopID = dtSap_Order.Rows(i)("shopid")
                ' Service charge rows, meaning rows whose product code equals the mapped service
                ' charge code, including rows with no product, are exported with an empty
                ' ShopCode.
                If ServicechargeCode = dtSap_Order.Rows(i)("productcode") Then
                    ot.ShopCode = ""
                Else
                    ot.ShopCode = ShopCode
                End If
                ot.Series_No = _VATCode
                ' The transaction number is built from the shop code, sale date and receipt id of
                ' the row.
                ot.TransactionNumber = GetReceiptNumber(objDB, objCnn, Ref_Batch, ShopCode, dtSap_Order.Rows(i)("SaleDate"), dtSap_Order.Rows(i)("receiptid"))
                ot.SaleDate = dtSap_Order.Rows(i)("saledate")
                ot.TransactionStatusName = dtSap_Order.Rows(i)("transactioncode")
                ' The VAT rate is fixed at 7 for every row, whatever the product.
                ot.VATPercent = 7
                ot.PayTypeCode = dtSap_Order.Rows(i)("paytypecode")
                Dim Od As New Orderdetail
                Od.ProductID = dtSap_Order.Rows(i)("productID")
                Od.ProductCode = dtSap_Order.Rows(i)("productcode")
                ' Voucher is the bill's total of payments whose paytypeid is neither 1 nor 2. It
                ' is looked up per row, so every line of the same bill carries the same total; it
                ' is 0 when no such payment exists or the sum is null.
                dtOrderdetail_Another = objDB.List("select sum(amount)as amount  from paydetail where paytypeid not in(1,2) and transactionid=" & dtSap_Order.Rows(i)("transactionid") & " and computerid=" & dtSap_Order.Rows(i)("computerid") & " group by transactionid,computerid", objCnn)
                If dtOrderdetail_Another.Rows.Count > 0 Then
                    If Not IsDBNull(dtOrderdetail_Another.Rows(0)("amount")) Then
                        Od.Voucher = dtOrderdetail_Another.Rows(0)("amount")
                    Else
                        Od.Voucher = 0
                    End If
                Else
                    Od.Voucher = 0
                End If


                'Start ÍÒÊíØÁÇÔÕ¤èÒÊè§ Vat ¨Ò¡¡Òá¢Í§ Sale
                filterVat = "orderdetailid=" & dtSap_Order.Rows(i)("orderdetailid") & " and  transactionid=" & dtSap_Order.Rows(i)("transactionid") & " and computerid=" & dtSap_Order.Rows(i)("computerid")
                Dim Vatamount As DataRow() = dt_Summary.Select(filterVat)
                'End

                Od.PricePerUnitExcludeVAT = Math.Round(dtSap_Order.Rows(i)("unit_price_excludevat"), 2)
                Od.PricePerUnitIncludeVAT = Math.Round(dtSap_Order.Rows(i)("rsp_price"), 2)
                Od.ProductPrice = Math.Round(dtSap_Order.Rows(i)("rsp_price"), 2)
                ' Rows with orderstatusid 5 never get the VAT difference from dt_Summary. Their
                ' amounts come straight from the report columns.
                If dtSap_Order.Rows(i).Item("orderstatusid") = 5 Then
                    ' A zero ex-VAT unit price makes the line free of charge: every money field is
                    ' 0, the quantity moves to FOCQty, and Amount is 0.
                    If Od.PricePerUnitExcludeVAT = 0 Then
                        Od.Price = Math.Round(0, 2)
                        Od.ItemDiscount = Math.Round(0, 2)
                        Od.TotalDiscount = Math.Round(0, 2)
                        Od.SalePriceExcludeVAT = Math.Round(0, 2)
                        Od.TotalPriceExcludeVAT = Math.Round(0, 2)
                        Od.VATAmount = Math.Round(0, 2)
                        Od.OtherDiscount = Math.Round(0, 2)
                        ot.FOCQty = dtSap_Order.Rows(i)("quantity")
                        Od.Amount = 0
                        ot.ConditionType = ""
                    Else
                        ' Price is the gross ex-VAT value, unit price times quantity, and is
                        ' compared below with the net correct_excludevat to find a discount.
                        Od.Price = Math.Round(dtSap_Order.Rows(i)("unit_price_excludevat") * dtSap_Order.Rows(i)("quantity"), 2)
                        Od.SalePriceExcludeVAT = Math.Round(dtSap_Order.Rows(i)("correct_excludevat"), 2)
                        Od.TotalPriceExcludeVAT = Math.Round(dtSap_Order.Rows(i)("correct_excludevat"), 2)
                        Od.VATAmount = Math.Round(dtSap_Order.Rows(i)("Vat_amt"), 2)
                        Od.Price = Math.Round(dtSap_Order.Rows(i)("unit_price_excludevat") * dtSap_Order.Rows(i)("quantity"), 2)
                        ' TotalPrice here is the gap between the gross price and the net. Example:
                        ' unit 10.00 × 3 gives Price 30.00; with a net of 25.00 the gap is 5.00.
                        TotalPrice = Od.Price - Od.TotalPriceExcludeVAT
                        ' Only a gap of at least 1 is shown as a discount, so 5.00 becomes
                        ' ItemDiscount and TotalDiscount of 5.00.
                        If TotalPrice >= 1 Then
                            Od.ItemDiscount = Math.Round(TotalPrice, 2)
                            Od.TotalDiscount = Math.Round(TotalPrice, 2)
                        Else
                            Od.ItemDiscount = Math.Round(0, 2)
                            Od.TotalDiscount = Math.Round(0, 2)
                            ' A gap below 1, including a negative one, is folded into Price so
                            ' that Price equals the net. Example: Price 30.00 with net 29.50 gives
                            ' Price 29.50 and no discount; with net 30.40 it gives Price 30.40.
                            Od.Price = Od.Price - TotalPrice
                        End If
                        Od.OtherDiscount = Math.Round(0, 2)
                        ' A net of zero after rounding also marks the line as free: its amounts
                        ' are cleared and the quantity goes to FOCQty.
                        If Od.TotalPriceExcludeVAT = 0 Then
                            Od.Price = Math.Round(0, 2)
                            Od.ItemDiscount = Math.Round(0, 2)
                            Od.TotalDiscount = Math.Round(0, 2)
                            Od.SalePriceExcludeVAT = Math.Round(0, 2)
                            Od.TotalPriceExcludeVAT = Math.Round(0, 2)
                            Od.VATAmount = Math.Round(0, 2)
                            Od.OtherDiscount = Math.Round(0, 2)
                            ot.FOCQty = dtSap_Order.Rows(i)("quantity")
                            Od.Amount = 0
                            ot.ConditionType = ""
                        Else
                            ' A paid line reports its quantity in Amount. ConditionType "ZTNO"
                            ' marks lines that carry a discount.
                            ot.FOCQty = 0
                            Od.Amount = dtSap_Order.Rows(i)("quantity")
                            If Od.ItemDiscount <> 0 Then
                                ot.ConditionType = "ZTNO"
                            Else
                                ot.ConditionType = ""
                            End If
                        End If
                    End If
                Else
                    ' Both productsettype branches apply the same steps. The VAT difference is
                    ' added to the net and taken from VAT, so the line's gross total stays the
                    ' same.
                    If dtSap_Order.Rows(i).Item("productsettype") = -6 Then
                        ' Example: net 49.10 and VAT 3.52 on the chosen line with diff 0.02 become
                        ' net 49.12 and VAT 3.50. The bill's report VAT then equals the POS VAT of
                        ' 7.00.
                        If Vatamount.GetUpperBound(0) >= 0 Then
                            Od.SalePriceExcludeVAT = Math.Round(dtSap_Order.Rows(i).Item("correct_excludevat") + Vatamount(0).Item("Diff"), 2)
                            Od.TotalPriceExcludeVAT = Math.Round(dtSap_Order.Rows(i).Item("correct_excludevat") + Vatamount(0).Item("Diff"), 2)
                            Od.VATAmount = Math.Round(dtSap_Order.Rows(i).Item("Vat_amt") - Vatamount(0).Item("Diff"), 2)
                        Else
                            ' Without a VAT difference the line keeps the report's net and VAT as
                            ' they are.
                            Od.Price = Math.Round(dtSap_Order.Rows(i)("unit_price_excludevat") * dtSap_Order.Rows(i)("quantity"), 2)
                            Od.SalePriceExcludeVAT = Math.Round(dtSap_Order.Rows(i)("correct_excludevat"), 2)
                            Od.TotalPriceExcludeVAT = Math.Round(dtSap_Order.Rows(i)("correct_excludevat"), 2)
                            Od.VATAmount = Math.Round(dtSap_Order.Rows(i)("Vat_amt"), 2)
                        End If
                        ' Price is always recomputed after the VAT step, so the discount is
                        ' measured against the net that already includes any VAT difference.
                        Od.Price = Math.Round(dtSap_Order.Rows(i)("unit_price_excludevat") * dtSap_Order.Rows(i)("quantity"), 2)
                        ' Same discount rule as above. A gap of 1 or more becomes the item
                        ' discount, and a smaller or negative gap is folded into Price.
                        TotalPrice = Od.Price - Od.TotalPriceExcludeVAT
                        If TotalPrice >= 1 Then
                            Od.ItemDiscount = Math.Round(TotalPrice, 2)
                            Od.TotalDiscount = Math.Round(TotalPrice, 2)
                        Else
                            Od.ItemDiscount = Math.Round(0, 2)
                            Od.TotalDiscount = Math.Round(0, 2)
                            Od.Price = Od.Price - TotalPrice
                        End If
                        Od.OtherDiscount = Math.Round(0, 2)
                        ' Zero net after the VAT adjustment turns the line into a free line.
                        If Od.TotalPriceExcludeVAT = 0 Then
                            Od.Price = Math.Round(0, 2)
                            Od.ItemDiscount = Math.Round(0, 2)
                            Od.TotalDiscount = Math.Round(0, 2)
                            Od.SalePriceExcludeVAT = Math.Round(0, 2)
                            Od.TotalPriceExcludeVAT = Math.Round(0, 2)
                            Od.VATAmount = Math.Round(0, 2)
                            Od.OtherDiscount = Math.Round(0, 2)
                            ot.FOCQty = dtSap_Order.Rows(i)("quantity")
                            Od.Amount = 0
                            ot.ConditionType = ""
                        Else
                            ot.FOCQty = 0
                            Od.Amount = dtSap_Order.Rows(i)("quantity")
                            If Od.ItemDiscount <> 0 Then
                                ot.ConditionType = "ZTNO"
                            Else
                                ot.ConditionType = ""
                            End If
                        End If
                    Else


                        ' For other product set types, the same VAT difference handling applies to
                        ' the line chosen for the bill.
                        If Vatamount.GetUpperBound(0) >= 0 Then
                            Od.SalePriceExcludeVAT = Math.Round(dtSap_Order.Rows(i).Item("correct_excludevat") + Vatamount(0).Item("Diff"), 2)
                            Od.TotalPriceExcludeVAT = Math.Round(dtSap_Order.Rows(i).Item("correct_excludevat") + Vatamount(0).Item("Diff"), 2)
                            Od.VATAmount = Math.Round(dtSap_Order.Rows(i).Item("Vat_amt") - Vatamount(0).Item("Diff"), 2)
                        Else
                            Od.Price = Math.Round(dtSap_Order.Rows(i)("unit_price_excludevat") * dtSap_Order.Rows(i)("quantity"), 2)
                            Od.SalePriceExcludeVAT = Math.Round(dtSap_Order.Rows(i)("correct_excludevat"), 2)
                            Od.TotalPriceExcludeVAT = Math.Round(dtSap_Order.Rows(i)("correct_excludevat"), 2)
                            Od.VATAmount = Math.Round(dtSap_Order.Rows(i)("Vat_amt"), 2)
                        End If

                        ' Price is recomputed here too, so a rounding gap below 1 from the VAT
                        ' difference ends up in Price rather than in a discount.
                        Od.Price = Math.Round(dtSap_Order.Rows(i)("unit_price_excludevat") * dtSap_Order.Rows(i)("quantity"), 2)
                        TotalPrice = Od.Price - Od.TotalPriceExcludeVAT
                        If TotalPrice >= 1 Then
                            Od.ItemDiscount = Math.Round(TotalPrice, 2)
                            Od.TotalDiscount = Math.Round(TotalPrice, 2)
                        Else
                            Od.ItemDiscount = Math.Round(0, 2)
                            Od.TotalDiscount = Math.Round(0, 2)
                            Od.Price = Od.Price - TotalPrice
                        End If
                        Od.OtherDiscount = Math.Round(0, 2)
                        ' Same free-of-charge test as the other branches: a zero net clears the
                        ' amounts and moves the quantity to FOCQty.
                        If Od.TotalPriceExcludeVAT = 0 Then
                            Od.Price = Math.Round(0, 2)
                            Od.ItemDiscount = Math.Round(0, 2)
                            Od.TotalDiscount = Math.Round(0, 2)
                            Od.SalePriceExcludeVAT = Math.Round(0, 2)
                            Od.TotalPriceExcludeVAT = Math.Round(0, 2)
                            Od.VATAmount = Math.Round(0, 2)
                            Od.OtherDiscount = Math.Round(0, 2)
                            ot.FOCQty = dtSap_Order.Rows(i)("quantity")
                            Od.Amount = 0
                            ot.ConditionType = ""
                        Else
                            ot.FOCQty = 0
                            Od.Amount = dtSap_Order.Rows(i)("quantity")
                            If Od.ItemDiscount <> 0 Then
                                ot.ConditionType = "ZTNO"
                            Else
                                ot.ConditionType = ""
                            End If
                        End If
                    End If
                End If
                ' The batch number is built as type letter (V for void, else the pay type code),
                ' then shop code, last year digit, month code and a three-digit running number.
                ' Example: pay type C, shop code X01, November 2024 and run 7 give "CX014B007".
                If dtSap_Order.Rows(i)("transactioncode") = "V" Then
                    BatchNumber = BatchNumber & ("V")
                Else
                    BatchNumber = BatchNumber + (dtSap_Order.Rows(i)("paytypecode"))
                End If
                ' The shop code comes from GetShopInfo, not from ot.ShopCode, so service charge
                ' rows also carry it in their batch number.
                BatchNumber = BatchNumber & (ShopCode)
                DateSaleDate = dtSap_Order.Rows(i)("saledate")
                ' The invariant culture makes the year come from the Gregorian calendar whatever
                ' the machine's culture is.
                strDate = DateSaleDate.ToString("yyyy", cul)
                strMonth = DateSaleDate.ToString("MM", cul)
                Dim yy As String = ""
                Dim strMonthDigit As String = ""
                ' Index 3 of the four-digit year is its last digit, so 2024 gives "4".
                ' strMonthDigit is the second character of the month, so "07" gives "7".
                yy = strDate.ToString().Substring(3, 1)
                strMonthDigit = strMonth.ToString().Substring(1, 1)
                BatchNumber = BatchNumber & (yy)
                'ÃËÑÊà´×Í¹
                Select Case strMonth
                    Case "01", "02", "03", "04", "05", "06", "07", "08", "09"
                        BatchNumber = BatchNumber & (strMonthDigit)
                    Case "10"
                        BatchNumber = BatchNumber & ("A")
                    Case "11"
                        BatchNumber = BatchNumber & ("B")
                    Case "12"
                        BatchNumber = BatchNumber & ("C")
                End Select
                ' A void row gets a new document number only when its bill differs from the last
                ' row handled. Rows of the same bill keep runNo_V and count their line on.
                dateOnlyForVcase = dtSap_Order.Rows(i)("saledate")
                If dtSap_Order.Rows(i)("transactioncode") = "V" Then
                    ' tPreviousTransID and tPreviousComputerID are also set by the cash and credit
                    ' branches. "Same bill" here therefore means the same bill as the last exported
                    ' row of any kind.
                    If ot.TransactionID = tPreviousTransID And ot.ComputerID = tPreviousComputerID Then
                        line_Number = line_Number + 1
                        BatchNumber = BatchNumber & runNo_V.ToString().PadLeft(3, "0"c)
                    Else
                        ' Each shop has one MaxSDDocument row per year, month and SD code. An
                        ' existing row is incremented and then read back; a missing one is created
                        ' with 1.
                        objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForVcase.Year & " and documentmonth=" & dateOnlyForVcase.Month & " and SDcode='V' and shopid=" & ot.ShopID, objCnn)
                        If objdtRunno.Rows.Count > 0 Then
                            objDB.sqlExecute("Update MaxSDDocument set MaxSDDocumentID=" & objdtRunno.Rows(0)("MaxSDDocumentID") + 1 & " Where SDCode='V' and documentyear=" & dateOnlyForVcase.Year & " and documentmonth=" & dateOnlyForVcase.Month & "  and shopid=" & ot.ShopID, objCnn)
                            objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForVcase.Year & " and documentmonth=" & dateOnlyForVcase.Month & " and SDcode='V' and shopid=" & ot.ShopID, objCnn)
                            If Not IsDBNull(objdtRunno.Rows(0)("MaxSDDocumentID")) Then
                                runNo_V = objdtRunno.Rows(0)("MaxSDDocumentID")
                            Else
                                runNo_V = 1
                            End If
                        Else
                            objDB.sqlExecute("Insert into MaxSDDocument(documentyear,documentmonth,MaxSDDocumentID,SDcode,shopid)values(" & dateOnlyForVcase.Year & "," & dateOnlyForVcase.Month & ",1,'V'," & ot.ShopID & ");", objCnn)
                            runNo_V = 1
                        End If
                        line_Number = 1
                        CActiveTransID = ot.TransactionID
                        CActiveComputerID = ot.ComputerID
                        KActiveTransID = ot.TransactionID
                        KActiveComputerID = ot.ComputerID
                        tPreviousTransID = ot.TransactionID
                        tPreviousComputerID = ot.ComputerID
                        BatchNumber = BatchNumber & runNo_V.ToString().PadLeft(3, "0"c)
                    End If
                    ' Rows of the same void bill share runNo_V and are numbered 001, 002, and so
                    ' on.
                    ot.Line = line_Number.ToString().PadLeft(3, "0"c)
                    Dim dtOrderTransactionFullTaxInvoice As New DataTable
                    ' At this point tPreviousTransID and tPreviousComputerID hold the current bill.
                    ' A full tax invoice with FullTaxStatus 2 makes its number the reference.
                    ' Otherwise the reference stays empty.
                    dtOrderTransactionFullTaxInvoice = objDB.List("select * from ordertransactionfulltaxinvoice where  transactionid=" & tPreviousTransID & " and computerid=" & tPreviousComputerID & " and FullTaxStatus=2", objCnn)
                    If dtOrderTransactionFullTaxInvoice.Rows.Count > 0 Then
                        ' The reference is built from the invoice date and receipt id of the first
                        ' matching full tax invoice.
                        ot.Ref_Batch = GetFullNumber(objDB, objCnn, "", ShopCode, dtOrderTransactionFullTaxInvoice.Rows(0)("InvoiceDate"), dtOrderTransactionFullTaxInvoice.Rows(0)("receiptid"))
                    Else
                        ot.Ref_Batch = ""
                    End If
                ElseIf dtSap_Order.Rows(i)("transactioncode") = "S" And dtSap_Order.Rows(i)("paytypecode") = "C" Then 'High light
                    ' dateOnlyForCcase starts as Date.MinValue, so the first cash row always opens
                    ' a new document. After that, each new sale date or shop increments that shop's
                    ' counter for the month and restarts the line count.
                    If dtSap_Order.Rows(i)("saledate") <> dateOnlyForCcase Or ot.ShopID <> shopOnlyForCcase Then
                        line_Number_C = 0
                        dateOnlyForCcase = dtSap_Order.Rows(i)("saledate")
                        shopOnlyForCcase = ot.ShopID
                        ' The counter is per shop, year and month, so the first cash day of a
                        ' month gets 1 and later days in the same month get 2, 3, and so on.
                        objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForCcase.Year & " and documentmonth=" & dateOnlyForCcase.Month & " and SDcode='C' and shopid=" & ot.ShopID, objCnn)
                        If objdtRunno.Rows.Count > 0 Then
                            objDB.sqlExecute("Update MaxSDDocument set MaxSDDocumentID=" & objdtRunno.Rows(0)("MaxSDDocumentID") + 1 & " Where SDCode='C' and documentyear=" & dateOnlyForCcase.Year & " and documentmonth=" & dateOnlyForCcase.Month & " and shopid=" & ot.ShopID, objCnn)
                            objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForCcase.Year & " and documentmonth=" & dateOnlyForCcase.Month & " and SDcode='C' and shopid=" & ot.ShopID, objCnn)
                            If Not IsDBNull(objdtRunno.Rows(0)("MaxSDDocumentID")) Then
                                runNo_C = objdtRunno.Rows(0)("MaxSDDocumentID")

                            Else
                                runNo_C = 1
                            End If
                        Else
                            objDB.sqlExecute("Insert into MaxSDDocument(documentyear,documentmonth,MaxSDDocumentID,SDcode,shopid)values(" & dateOnlyForCcase.Year & "," & dateOnlyForCcase.Month & ",1,'C'," & ot.ShopID & ");", objCnn)
                            runNo_C = 1
                        End If
                    Else
                        ' From 150 lines on, a new document is opened only when a new bill starts,
                        ' so one bill is never split across two documents.
                        If line_Number_C >= 150 Then
                            ' Same bill past 150 lines: the stored counter is read again without
                            ' incrementing, so the row stays in the current document.
                            If ot.TransactionID = CActiveTransID And ot.ComputerID = CActiveComputerID Then
                                dateOnlyForCcase = dtSap_Order.Rows(i)("saledate")
                                objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForCcase.Year & " and documentmonth=" & dateOnlyForCcase.Month & " and SDcode='C' and shopid=" & ot.ShopID, objCnn)
                                If objdtRunno.Rows.Count > 0 Then

                                    objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForCcase.Year & " and documentmonth=" & dateOnlyForCcase.Month & " and SDcode='C' and shopid=" & ot.ShopID, objCnn)
                                    If Not IsDBNull(objdtRunno.Rows(0)("MaxSDDocumentID")) Then
                                        runNo_C = objdtRunno.Rows(0)("MaxSDDocumentID")

                                    Else
                                        runNo_C = 1
                                    End If
                                Else
                                    objDB.sqlExecute("Insert into MaxSDDocument(documentyear,documentmonth,MaxSDDocumentID,SDcode,shopid)values(" & dateOnlyForCcase.Year & "," & dateOnlyForCcase.Month & ",1,'C'," & ot.ShopID & ");", objCnn)
                                    runNo_C = 1
                                End If
                            Else
                                ' A different bill after 150 lines: the line count restarts and
                                ' the counter is incremented, opening a new document number for
                                ' the same day.
                                line_Number_C = 0
                                objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForCcase.Year & " and documentmonth=" & dateOnlyForCcase.Month & " and SDcode='C' and shopid=" & ot.ShopID, objCnn)
                                If objdtRunno.Rows.Count > 0 Then
                                    objDB.sqlExecute("Update MaxSDDocument set MaxSDDocumentID=" & objdtRunno.Rows(0)("MaxSDDocumentID") + 1 & " Where SDCode='C' and documentyear=" & dateOnlyForCcase.Year & " and documentmonth=" & dateOnlyForCcase.Month & " and shopid=" & ot.ShopID, objCnn)
                                    objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForCcase.Year & " and documentmonth=" & dateOnlyForCcase.Month & " and SDcode='C' and shopid=" & ot.ShopID, objCnn)
                                    If Not IsDBNull(objdtRunno.Rows(0)("MaxSDDocumentID")) Then
                                        runNo_C = objdtRunno.Rows(0)("MaxSDDocumentID")
                                    Else
                                        runNo_C = 1
                                    End If
                                Else
                                    objDB.sqlExecute("Insert into MaxSDDocument(documentyear,documentmonth,MaxSDDocumentID,SDcode,shopid)values(" & dateOnlyForCcase.Year & "," & dateOnlyForCcase.Month & ",1,'C'," & ot.ShopID & ");", objCnn)
                                    runNo_C = 1
                                End If
                            End If
                        Else
                            ' Under 150 lines the current stored counter is re-read without change
                            ' and the row joins the open document. If the row is missing it is
                            ' created with 1.
                            dateOnlyForCcase = dtSap_Order.Rows(i)("saledate")
                            objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForCcase.Year & " and documentmonth=" & dateOnlyForCcase.Month & " and SDcode='C' and shopid=" & ot.ShopID, objCnn)
                            If objdtRunno.Rows.Count > 0 Then
                                objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForCcase.Year & " and documentmonth=" & dateOnlyForCcase.Month & " and SDcode='C' and shopid=" & ot.ShopID, objCnn)
                                If Not IsDBNull(objdtRunno.Rows(0)("MaxSDDocumentID")) Then
                                    runNo_C = objdtRunno.Rows(0)("MaxSDDocumentID")

                                Else
                                    runNo_C = 1
                                End If
                            Else
                                objDB.sqlExecute("Insert into MaxSDDocument(documentyear,documentmonth,MaxSDDocumentID,SDcode,shopid)values(" & dateOnlyForCcase.Year & "," & dateOnlyForCcase.Month & ",1,'C'," & ot.ShopID & ");", objCnn)
                                runNo_C = 1
                            End If
                        End If
                    End If
                    ' Past 150 lines, a row of the same bill keeps counting, for example 151. A
                    ' row that opened a new document starts again from 1.
                    If line_Number_C >= 150 Then
                        If ot.TransactionID = CActiveTransID And ot.ComputerID = CActiveComputerID Then
                            line_Number_C = line_Number_C + 1
                            ot.Line = line_Number_C.ToString().PadLeft(3, "0"c)
                        Else
                            line_Number_C = 1
                            ot.Line = line_Number_C.ToString().PadLeft(3, "0"c)
                        End If
                    Else
                        line_Number_C = line_Number_C + 1
                        ot.Line = line_Number_C.ToString().PadLeft(3, "0"c)
                    End If
                    ' Every branch records the current bill in all three pairs, so "same bill"
                    ' means the same bill as the last row exported of any type.
                    CActiveTransID = ot.TransactionID
                    CActiveComputerID = ot.ComputerID
                    KActiveTransID = ot.TransactionID
                    KActiveComputerID = ot.ComputerID
                    tPreviousTransID = ot.TransactionID
                    tPreviousComputerID = ot.ComputerID
                    ' Cash sale rows never carry a reference document.
                    BatchNumber = BatchNumber & runNo_C.ToString().PadLeft(3, "0"c)
                    ot.Ref_Batch = ""
                ElseIf dtSap_Order.Rows(i)("transactioncode") = "S" And dtSap_Order.Rows(i)("paytypecode") = "K" Then 'High light
                    ' Credit (K) rows follow the same rules as cash rows, but with their own date,
                    ' shop, line counter and the K counter in MaxSDDocument.
                    If dtSap_Order.Rows(i)("saledate") <> dateOnlyForKcase Or ot.ShopID <> shopOnlyForKcase Then
                        line_Number_K = 0
                        dateOnlyForKcase = dtSap_Order.Rows(i)("saledate")
                        shopOnlyForKcase = ot.ShopID
                        objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForKcase.Year & " and documentmonth=" & dateOnlyForKcase.Month & " and SDcode='K' and shopid=" & ot.ShopID, objCnn)
                        If objdtRunno.Rows.Count > 0 Then
                            objDB.sqlExecute("Update MaxSDDocument set MaxSDDocumentID=" & objdtRunno.Rows(0)("MaxSDDocumentID") + 1 & " Where SDCode='K' And documentyear=" & dateOnlyForKcase.Year & " and documentmonth=" & dateOnlyForKcase.Month & " and shopid=" & ot.ShopID, objCnn)
                            objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForKcase.Year & " and documentmonth=" & dateOnlyForKcase.Month & " and SDcode='K' and shopid=" & ot.ShopID, objCnn)
                            If Not IsDBNull(objdtRunno.Rows(0)("MaxSDDocumentID")) Then
                                runNo_K = objdtRunno.Rows(0)("MaxSDDocumentID")
                            Else
                                runNo_K = 1
                            End If
                        Else
                            objDB.sqlExecute("Insert into MaxSDDocument(documentyear,documentmonth,MaxSDDocumentID,SDcode,shopid)values(" & dateOnlyForKcase.Year & "," & dateOnlyForKcase.Month & ",1,'K'," & ot.ShopID & ");", objCnn)
                            runNo_K = 1
                        End If
                    Else
                        ' From 150 lines on, a K row of the same bill stays in the current
                        ' document; a new bill increments the K counter.
                        If line_Number_K >= 150 Then
                            If ot.TransactionID = KActiveTransID And ot.ComputerID = KActiveComputerID Then
                                dateOnlyForKcase = dtSap_Order.Rows(i)("saledate")
                                objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForKcase.Year & " and documentmonth=" & dateOnlyForKcase.Month & " and SDcode='K' and shopid=" & ot.ShopID, objCnn)
                                If objdtRunno.Rows.Count > 0 Then
                                    objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForKcase.Year & " and documentmonth=" & dateOnlyForKcase.Month & " and SDcode='K' and shopid=" & ot.ShopID, objCnn)
                                    If Not IsDBNull(objdtRunno.Rows(0)("MaxSDDocumentID")) Then
                                        runNo_K = objdtRunno.Rows(0)("MaxSDDocumentID")

                                    Else
                                        runNo_K = 1
                                    End If
                                Else
                                    objDB.sqlExecute("Insert into MaxSDDocument(documentyear,documentmonth,MaxSDDocumentID,SDcode,shopid)values(" & dateOnlyForKcase.Year & "," & dateOnlyForKcase.Month & ",1,'K'," & ot.ShopID & ");", objCnn)
                                    runNo_K = 1
                                End If
                            Else
                                ' A new bill after 150 lines restarts the K line count and takes
                                ' the next K document number.
                                line_Number_K = 0
                                objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForKcase.Year & " and documentmonth=" & dateOnlyForKcase.Month & " and SDcode='K' and shopid=" & ot.ShopID, objCnn)
                                If objdtRunno.Rows.Count > 0 Then
                                    objDB.sqlExecute("Update MaxSDDocument set MaxSDDocumentID=" & objdtRunno.Rows(0)("MaxSDDocumentID") + 1 & " Where SDCode='K' And documentyear=" & dateOnlyForKcase.Year & " and documentmonth=" & dateOnlyForKcase.Month & " and shopid=" & ot.ShopID, objCnn)
                                    objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForKcase.Year & " and documentmonth=" & dateOnlyForKcase.Month & " and SDcode='K' and shopid=" & ot.ShopID, objCnn)
                                    If Not IsDBNull(objdtRunno.Rows(0)("MaxSDDocumentID")) Then
                                        runNo_K = objdtRunno.Rows(0)("MaxSDDocumentID")
                                    Else
                                        runNo_K = 1
                                    End If
                                Else
                                    objDB.sqlExecute("Insert into MaxSDDocument(documentyear,documentmonth,MaxSDDocumentID,SDcode,shopid)values(" & dateOnlyForKcase.Year & "," & dateOnlyForKcase.Month & ",1,'K'," & ot.ShopID & ");", objCnn)
                                    runNo_K = 1
                                End If
                            End If
                        Else
                            ' Under 150 lines the current K counter is re-read without change. A
                            ' missing row is created with 1.
                            dateOnlyForKcase = dtSap_Order.Rows(i)("saledate")
                            objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForKcase.Year & " and documentmonth=" & dateOnlyForKcase.Month & " and SDcode='K' and shopid=" & ot.ShopID, objCnn)
                            If objdtRunno.Rows.Count > 0 Then
                                objdtRunno = objDB.List("select MaxSDDocumentID from MaxSDDocument where documentyear=" & dateOnlyForKcase.Year & " and documentmonth=" & dateOnlyForKcase.Month & " and SDcode='K' and shopid=" & ot.ShopID, objCnn)
                                If Not IsDBNull(objdtRunno.Rows(0)("MaxSDDocumentID")) Then
                                    runNo_K = objdtRunno.Rows(0)("MaxSDDocumentID")
                                Else
                                    runNo_K = 1
                                End If
                            Else
                                objDB.sqlExecute("Insert into MaxSDDocument(documentyear,documentmonth,MaxSDDocumentID,SDcode,shopid)values(" & dateOnlyForKcase.Year & "," & dateOnlyForKcase.Month & ",1,'K'," & ot.ShopID & ");", objCnn)
                                runNo_K = 1
                            End If
                        End If
                    End If
                    ' Line numbering matches the cash branch. Same bill past 150 keeps counting,
                    ' and a new document starts at 1.
                    If line_Number_K >= 150 Then
                        If ot.TransactionID = KActiveTransID And ot.ComputerID = KActiveComputerID Then
                            line_Number_K = line_Number_K + 1
                            ot.Line = line_Number_K.ToString().PadLeft(3, "0"c)
                        Else
                            line_Number_K = 1
                            ot.Line = line_Number_K.ToString().PadLeft(3, "0"c)
                        End If
                    Else
                        line_Number_K = line_Number_K + 1
                        ot.Line = line_Number_K.ToString().PadLeft(3, "0"c)
                    End If
                    ' The K branch also updates the cash and void "current bill" values, so the
                    ' three branches share one notion of the last bill.
                    CActiveTransID = ot.TransactionID
                    CActiveComputerID = ot.ComputerID
                    KActiveTransID = ot.TransactionID
                    KActiveComputerID = ot.ComputerID
                    tPreviousTransID = ot.TransactionID
                    tPreviousComputerID = ot.ComputerID
                    ' Credit sale rows get the three-digit K running number and no reference.
                    BatchNumber = BatchNumber & runNo_K.ToString().PadLeft(3, "0"c)
                    ot.Ref_Batch = ""
                End If
                ' receiptsaleprice goes to CashAmount only for pay type C. Every other pay type
                ' code, including on void rows, puts it in CreditAmount.
                If dtSap_Order.Rows(i)("paytypecode") = "C" Then
                    ot.CashAmount = dtSap_Order.Rows(i)("receiptsaleprice")
                    ot.CreditAmount = 0
                Else
                    ot.CashAmount = 0
                    ot.CreditAmount = dtSap_Order.Rows(i)("receiptsaleprice")
                End If
                ot.BatchNumber = BatchNumber
                ' Every transaction gets the customer code of the mapping row. A null code becomes
                ' an empty string.
                If Not IsDBNull(dtShopCode.Rows(0)("CustomerCode")) Then
                    ot.CustomerCode = CType(dtShopCode.Rows(0)("CustomerCode"), String)
                Else
                    ot.CustomerCode = ""
                End If

                'For Cash and CreditCard
                li_Odetail.Add(Od)
                ot.OrderDetail = li_Odetail
                li_Otrans.Add(ot)
            Next
        End If
        ' The list follows dtSap_Order's sort, one entry per report row, with each entry's detail
        ' list holding its single line.
        Return li_Otrans
    End Function

End Class

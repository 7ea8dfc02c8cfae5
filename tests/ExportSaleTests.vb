''' <summary>
''' Checks the export routines that turn shop 2's sales and waste on closed days into flat files and
''' staging rows. Each test opens a database through OpenWithShop, adds bills and order lines with
''' Bill and Item, and runs one Export method with a target folder and a result text. It then
''' compares the written file with the mapping, batch and counter tables. Only days marked as ended
''' in sessionenddaydetail are picked, and repeated runs are checked to add nothing new. The last
''' test shows a failure coming back as False with the exception's name in the result text.
''' </summary>
Public Class ExportSaleTests

    ''' <summary>
    ''' Expected first line of every bill file. The field indexes read in the VAT-difference test
    ''' count from zero along this header, so part_no is field 18 and vat_amt is field 35.
    ''' </summary>
    Private Const Header As String = "div_code|area_code|series_no|reference|date_created|type|terminal_no|tax_rate|pay_type|credit_card|cash|voucher|voucher_pc|cn_note|ohter|remark|account_no|lin|part_no|ean_prod|quantity|foc_qty|unit_price|rsp_price|price|condition_type|pc_di|amount|calculate_type|disc_item|total|correct|status|invoice_no|purch_date|vat_amt|disc_ord|ref_inv|ref_batch"

    ''' <summary>Shop 2 (S002) with its customer and service charge codes, pay types 1 C and 2 K,
    ''' products 201 to 204 and the closed day 2026-03-05.</summary>
    Private Shared Function OpenWithShop() As MySqlConnection
        Dim cnn = Open()
        Level(cnn, 2, "S002", 1, 1)
        ' Pay type IDs 1 and 2 get the codes C and K. These codes appear in the pay_type field of
        ' the bill rows and name the C and K document counters.
        Insert(cnn, "paytype", "TypeID,PayTypeCode", 1, "C")
        Insert(cnn, "paytype", "TypeID,PayTypeCode", 2, "K")
        ' The last test deletes this row and the export fails. CUST fills account_no, and SVC is
        ' the part number the expected rows give to the service charge line of product 999.
        Insert(cnn, "sap_mappingcustomercode", "ShopID,CustomerCode,ServicechargeCode", 2, "CUST", "SVC")
        ' Product codes are P followed by the ID, so product 201 is exported as P201.
        For id As Integer = 201 To 204
            Insert(cnn, "products", "ProductID,ProductCode", id, "P" & id)
        Next
        ' Only this day is ended, so bills dated 2026-03-06 in later tests are left out unless a
        ' test closes that day as well.
        Insert(cnn, "sessionenddaydetail", "ProductLevelID,SessionDate,IsEndDay", 2, #2026-03-05#, 1)
        Return cnn
    End Function

    ''' <summary>A bill of computer 1 in shop 2, with one payment of its sale price when payTypeID is set.</summary>
    Private Shared Sub Bill(cnn As MySqlConnection, id As Integer, status As Integer, saleDate As Date, vat As Decimal, salePrice As Decimal,
                            Optional payTypeID As Integer = 1, Optional docType As Integer = 0)
        ' ReceiptID equals the bill ID, and ComputerID 1 and ShopID 2 are fixed, so every bill
        ' belongs to the shop set up by OpenWithShop.
        Insert(cnn, "ordertransaction", "TransactionID,ComputerID,ShopID,SaleDate,ReceiptID,DocType,TransactionStatusID,TransactionVAT,ReceiptSalePrice",
               id, 1, 2, saleDate, id, docType, status, vat, salePrice)
        ' A payTypeID of 0 or less makes no payment row. Otherwise there is one row with
        ' PayDetailID 1 that pays the whole salePrice.
        If payTypeID > 0 Then Insert(cnn, "paydetail", "PayDetailID,TransactionID,ComputerID,PayTypeID,Amount", 1, id, 1, payTypeID, salePrice)
    End Sub

    ''' <summary>
    ''' Adds order line lineID of a bill on computer 1 with OrderStatusID 1. Only the VAT-difference
    ''' test passes a set type other than 0 (-6), on the line that then takes the difference.
    ''' </summary>
    Private Shared Sub Item(cnn As MySqlConnection, billID As Integer, lineID As Integer, productID As Integer, quantity As Decimal,
                            unitExcludeVAT As Decimal, unitIncludeVAT As Decimal, totalExcludeVAT As Decimal, vat As Decimal, Optional setType As Integer = 0)
        Insert(cnn, "orderdetail", "OrderDetailID,TransactionID,ComputerID,ProductID,ProductSetType,OrderStatusID,Amount,PricePerUnitExcludeVAT,PricePerUnitIncludeVAT,TotalPriceExcludeVAT,VATAmount",
               lineID, billID, 1, productID, setType, 1, quantity, unitExcludeVAT, unitIncludeVAT, totalExcludeVAT, vat)
    End Sub

    ''' <summary>Bills 1 (cash: two lines, one of them the service charge), 2 (card) and 3 (voided) of 2026-03-05.</summary>
    Private Shared Sub ThreeBills(cnn As MySqlConnection)
        ' Bill 1's VAT of 7.7 equals its line VATs 7 + 0.7, and 110 net + 7.7 = 117.7, so there is
        ' no VAT difference to move.
        Bill(cnn, 1, 2, #2026-03-05#, 7.7D, 117.7D)
        Item(cnn, 1, 1, 201, 2D, 50D, 53.5D, 100D, 7D)
        ' Product 999 is not among products 201 to 204. The expected row exports it as SVC with an
        ' empty area_code.
        Item(cnn, 1, 2, 999, 1D, 10D, 10.7D, 10D, 0.7D)
        Bill(cnn, 2, 2, #2026-03-05#, 1.4D, 21.4D, payTypeID:=2)
        Item(cnn, 2, 1, 202, 1D, 20D, 21.4D, 20D, 1.4D)
        ' Status 4, unlike status 2 on the other bills, gives type V in the expected row and uses
        ' its own V counter.
        Bill(cnn, 3, 4, #2026-03-05#, 3.5D, 53.5D)
        Item(cnn, 3, 1, 201, 1D, 50D, 53.5D, 50D, 3.5D)
    End Sub

    ''' <summary>
    ''' One expected row per order line, in file order. Bill 1 pays by C, so 117.70 lands in cash,
    ''' and bill 2 pays by K, so 21.40 lands in credit_card. The voided bill 3 is still written.
    ''' </summary>
    Private Shared ReadOnly ThreeBillsLines As String() = {
        "TH0408T4|S002|01|S00203260001|20260305|S|1|7.00|C|0.00|117.70|0.00|0||||CUST|001|P201||2|0|50.00|53.50|100.00||0|0.00|I|0.00|100.00|100.00|C|CS00263001|20260305|7.00|0.00||",
        "TH0408T4||01|S00203260001|20260305|S|1|7.00|C|0.00|117.70|0.00|0||||CUST|002|SVC||1|0|10.00|10.70|10.00||0|0.00|I|0.00|10.00|10.00|C|CS00263001|20260305|0.70|0.00||",
        "TH0408T4|S002|01|S00203260002|20260305|S|1|7.00|K|21.40|0.00|0.00|0||||CUST|001|P202||1|0|20.00|21.40|20.00||0|0.00|I|0.00|20.00|20.00|C|KS00263001|20260305|1.40|0.00||",
        "TH0408T4|S002|01|S00203260003|20260305|V|1|7.00|C|0.00|53.50|0.00|0||||CUST|001|P201||1|0|50.00|53.50|50.00||0|0.00|I|0.00|50.00|50.00|C|VS00263001|20260305|3.50|0.00||"}

    <Fact>
    Public Sub SaleByBillWritesTheClosedDaysBillsWithTheirBatchNumbers()
        Using cnn = OpenWithShop()
            ThreeBills(cnn)
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            ' Only shop 2 is exported, and the result text becomes the assertion message if the
            ' call fails.
            Assert.True(Export.SaleByBill(Util, cnn, 2, folder, resultText), resultText)

            ' The sales query orders by bill, not by line, so either line of bill 1 may come first and be 001.
            Dim swapped = {ThreeBillsLines(1).Replace("|002|SVC|", "|001|SVC|"), ThreeBillsLines(0).Replace("|001|P201|", "|002|P201|")}
            ' The file name joins POS, the shop code S002 and the closed day.
            Dim text As String = File.ReadAllText(folder & "POSS002.20260305")
            ' Assert.Contains passes when the whole text equals either ordering. Each ordering is
            ' rendered as the header and the rows joined by CRLF, with a final CRLF.
            Assert.Contains(text, {ThreeBillsLines, swapped.Concat(ThreeBillsLines.Skip(2))}.Select(Function(l) String.Join(vbCrLf, {Header}.Concat(l)) & vbCrLf))
            ' An empty companion file with the extra .OK suffix is expected next to the data file.
            Assert.Equal(0, New FileInfo(folder & "POSS002.20260305.OK").Length)
            ' Each of the codes C, K and V used one number in March 2026, so each counter stands
            ' at 1.
            Assert.Equal({"C 1", "K 1", "V 1"}, Column(cnn, "SELECT CONCAT(SDCode,' ',MaxSDDocumentID) FROM maxsddocument WHERE ShopID=2 AND DocumentYear=2026 AND DocumentMonth=3 ORDER BY 1"))
            ' No row of the batch table is left waiting with alreadyexporttoerp 0.
            Assert.Empty(Query(cnn, "SELECT * FROM sap_salereportbybatch WHERE alreadyexporttoerp=0"))
            ' All three bills, including the voided one, are recorded as mapped.
            Assert.Equal({"1", "2", "3"}, Column(cnn, "SELECT transactionid FROM sap_mappingordertransaction ORDER BY 1"))

            ' A second run finds every bill of the day already mapped, so the file text stays the
            ' same: no rows and no second header are added.
            Assert.True(Export.SaleByBill(Util, cnn, 2, folder, resultText), resultText)
            Assert.Equal(text, File.ReadAllText(folder & "POSS002.20260305"))
        End Using
    End Sub

    <Fact>
    Public Sub SaleByBillMovesTheVATDifferenceAndSplitsDiscounts()
        Using cnn = OpenWithShop()
            ' The bill's VAT of 10.82 is 0.03 less than the line VATs 7.03 + 1.75 + 2.07 + 0 =
            ' 10.85.
            Bill(cnn, 1, 2, #2026-03-05#, 10.82D, 200D)
            ' The expected row shows this line taking the 0.03: its VAT becomes 7.03 - 0.03 = 7.00
            ' and its price 100 + 0.03 = 100.03.
            Item(cnn, 1, 1, 201, 1D, 100D, 107D, 100D, 7.03D, setType:=-6)
            ' Quantity 3 at 10.00 makes 30.00, but the line total is 25.00. The expected row keeps
            ' price 30.00 and shows the 5.00 gap as a ZTNO discount in amount and disc_item.
            Item(cnn, 1, 2, 202, 3D, 10D, 10.7D, 25D, 1.75D)
            ' Here 3 at 10.00 against a total of 29.50 is not split: the expected row has price
            ' 29.50 and no discount.
            Item(cnn, 1, 3, 203, 3D, 10D, 10.7D, 29.5D, 2.07D)
            ' A zero-price line moves its quantity of 2 into foc_qty and shows quantity 0.
            Item(cnn, 1, 4, 204, 2D, 0D, 0D, 0D, 0D)
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            Assert.True(Export.SaleByBill(Util, cnn, 2, folder, resultText), resultText)

            ' part_no: quantity, foc_qty, price, condition_type, amount, disc_item, total, correct, vat_amt
            Dim lines = File.ReadAllLines(folder & "POSS002.20260305").Skip(1).Select(Function(l) l.Split("|"c)).
                ToDictionary(Function(f) f(18), Function(f) String.Join(" ", {f(20), f(21), f(24), f(25), f(27), f(29), f(30), f(31), f(35)}))
            Assert.Equal("1 0 100.03  0.00 0.00 100.03 100.03 7.00", lines("P201"))
            Assert.Equal("3 0 30.00 ZTNO 5.00 5.00 25.00 25.00 1.75", lines("P202"))
            Assert.Equal("3 0 29.50  0.00 0.00 29.50 29.50 2.07", lines("P203"))
            Assert.Equal("0 2 0.00  0.00 0.00 0.00 0.00 0.00", lines("P204"))
        End Using
    End Sub

    <Fact>
    Public Sub GenerateSaleByBillForManualStagesAndWriteFileWritesTheRange()
        Using cnn = OpenWithShop()
            ' Closing 2026-03-06 as well makes both bills eligible, one on each day.
            Insert(cnn, "sessionenddaydetail", "ProductLevelID,SessionDate,IsEndDay", 2, #2026-03-06#, 1)
            Bill(cnn, 1, 2, #2026-03-05#, 7D, 107D)
            Item(cnn, 1, 1, 201, 2D, 50D, 53.5D, 100D, 7D)
            Bill(cnn, 2, 2, #2026-03-06#, 1.4D, 21.4D)
            Item(cnn, 2, 1, 202, 1D, 20D, 21.4D, 20D, 1.4D)
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            ' The manual route only stages: it writes no file, but it marks both bills as exported
            ' and mapped.
            Assert.True(Export.GenerateSaleByBillForManual(Util, cnn, 2, folder, resultText), resultText)

            Assert.Empty(Directory.GetFiles(folder))
            Assert.Equal({"1 1", "2 1"}, Column(cnn, "SELECT CONCAT(transactionid,' ',alreadyexporttoerp) FROM sap_salereportbybatch ORDER BY 1"))
            Assert.Equal({"1", "2"}, Column(cnn, "SELECT transactionid FROM sap_mappingordertransaction ORDER BY 1"))

            ' Writing the range 2026-03-05 to 2026-03-05 produces only that day's file and its .OK
            ' marker, even though bill 2 is staged too.
            Assert.True(Export.WriteFileSaleByBillForManual(Util, cnn, 2, #2026-03-05#, #2026-03-05#, folder, resultText), resultText)

            Assert.Equal({folder & "POSS002.20260305", folder & "POSS002.20260305.OK"}, Directory.GetFiles(folder).Order())
            ' Bill 1 here pays 107.00 in cash with VAT 7.00, so its cash field differs from the
            ' ThreeBills row.
            Assert.Equal({Header, "TH0408T4|S002|01|S00203260001|20260305|S|1|7.00|C|0.00|107.00|0.00|0||||CUST|001|P201||2|0|50.00|53.50|100.00||0|0.00|I|0.00|100.00|100.00|C|CS00263001|20260305|7.00|0.00||"},
                         File.ReadAllLines(folder & "POSS002.20260305"))
        End Using
    End Sub

    <Fact>
    Public Sub ResetBatchExportSaleClearsTheMonthAndRangeSoBillsGoAgain()
        Using cnn = OpenWithShop()
            ThreeBills(cnn)
            Dim folder As String = NewFolder()
            Dim resultText As String = ""
            Assert.True(Export.SaleByBill(Util, cnn, 2, folder, resultText), resultText)
            ' These rows lie outside the reset and must survive it: shop 2's April counter, shop
            ' 3's March counter, and bill 9 of April 1.
            Insert(cnn, "maxsddocument", "ShopID,DocumentYear,DocumentMonth,SDCode,MaxSDDocumentID", 2, 2026, 4, "C", 5)
            Insert(cnn, "maxsddocument", "ShopID,DocumentYear,DocumentMonth,SDCode,MaxSDDocumentID", 3, 2026, 3, "C", 5)
            Insert(cnn, "sap_mappingordertransaction", "transactionid,computerid,shopid,saledate", 9, 1, 2, #2026-04-01#)
            Insert(cnn, "sap_salereportbybatch", "transactionid,computerid,shopid,saledate,alreadyexporttoerp", 9, 1, 2, #2026-04-01#, 1)

            ' Resetting shop 2 for March deletes only its March counters and the mapping and batch
            ' rows dated within the range.
            Assert.True(Export.ResetBatchExportSale(Util, cnn, 2, #2026-03-01#, #2026-03-31#, resultText), resultText)

            Assert.Equal({"2 4", "3 3"}, Column(cnn, "SELECT CONCAT(ShopID,' ',DocumentMonth) FROM maxsddocument ORDER BY 1"))
            Assert.Equal({"9"}, Column(cnn, "SELECT transactionid FROM sap_mappingordertransaction"))
            Assert.Equal({"9"}, Column(cnn, "SELECT transactionid FROM sap_salereportbybatch"))
            ' With the bills unmapped, the export runs again and appends to the existing file. It
            ' now holds two copies of the header plus four rows, 2 * (1 + 4) = 10 lines.
            Assert.True(Export.SaleByBill(Util, cnn, 2, folder, resultText), resultText)
            Assert.Equal(2 * (1 + ThreeBillsLines.Length), File.ReadAllLines(folder & "POSS002.20260305").Length)
        End Using
    End Sub

    <Fact>
    Public Sub SaleByProductWritesClosedDayTotalsOnce()
        ' The flag decides whether finish good 202 is left out, so the same data runs under both
        ' values.
        For Each notInOneProductPerOneMaterial In {True, False}
            Using cnn = OpenWithShop()
                Insert(cnn, "sap_finishgood", "ProductID", 202)
                Bill(cnn, 1, 2, #2026-03-05#, 0D, 0D)
                Item(cnn, 1, 1, 201, 2D, 0D, 0D, 0D, 0D) : Item(cnn, 1, 2, 202, 1D, 0D, 0D, 0D, 0D)
                Bill(cnn, 2, 2, #2026-03-05#, 0D, 0D)
                Item(cnn, 2, 1, 201, 3D, 0D, 0D, 0D, 0D)
                ' Bill 3 falls on the unclosed 2026-03-06, so its 5 units of 201 are not counted.
                Bill(cnn, 3, 2, #2026-03-06#, 0D, 0D)
                Item(cnn, 3, 1, 201, 5D, 0D, 0D, 0D, 0D)
                Dim folder As String = NewFolder()
                Dim resultText As String = ""

                ' The export is called twice to check that the day's totals are staged and written
                ' only once.
                Assert.True(Export.SaleByProduct(Util, cnn, 2, Nothing, Nothing, folder, notInOneProductPerOneMaterial, resultText), resultText)
                Assert.True(Export.SaleByProduct(Util, cnn, 2, Nothing, Nothing, folder, notInOneProductPerOneMaterial, resultText), resultText)

                ' P201 totals 2 + 3 = 5.000 from bills 1 and 2. P202 appears only when the flag is
                ' False.
                Dim expected As New List(Of String) From {Tabbed("S002", "3", "SD20260305", "P201", "20260305", "5.000", "", "", "", "")}
                If Not notInOneProductPerOneMaterial Then expected.Add(Tabbed("S002", "3", "SD20260305", "P202", "20260305", "1.000", "", "", "", ""))
                Assert.Equal(expected, SortedLines(MvtFile(folder, "S002")))
                ' A single mapping row marks shop 2's 2026-03-05 as done.
                Assert.Equal({"2 2026-03-05"}, Column(cnn, "SELECT CONCAT(shopid,' ',saledate) FROM sap_mappingsalebyproduct"))
                Assert.Empty(Query(cnn, "SELECT * FROM sap_salereportproductbydate WHERE alreadyexporttoerp=0"))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub WasteFinishGoodWritesWasteBillsByFinishGood()
        Using cnn = OpenWithShop()
            ' Registers document type 8 with the code WF that starts the expected reference.
            DocType(cnn, 8, 2, "WF")
            Insert(cnn, "sap_finishgood", "ProductID", 202)
            ' Bill 12, with status 11 and document type 8, is the waste bill, and its ID ends the
            ' expected reference.
            Bill(cnn, 12, 11, #2026-03-05#, 0D, 0D, docType:=8)
            Item(cnn, 12, 1, 201, 2D, 0D, 0D, 0D, 0D) : Item(cnn, 12, 2, 202, 1.5D, 0D, 0D, 0D, 0D)
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            ' Shop -1 is passed rather than 2, and the file for S002 is still written.
            Assert.True(Export.WasteFinishGood(Util, cnn, -1, Nothing, Nothing, folder, resultText), resultText)

            ' The non-finish good P201 carries 4 in the second field and the finish good P202
            ' carries 5. The 1.5 units print with three decimals.
            Assert.Equal({Tabbed("S002", "4", "WF0326/000012", "P201", "20260305", "2.000", "", "", "", ""),
                          Tabbed("S002", "5", "WF0326/000012", "P202", "20260305", "1.500", "", "", "", "")},
                         SortedLines(MvtFile(folder, "S002")))
            ' datatype is 1 only for the finish good, and both staged rows are flagged as
            ' exported.
            Assert.Equal({"P201 0 1", "P202 1 1"}, Column(cnn, "SELECT CONCAT(productcode,' ',datatype,' ',alreadyexporttoerp) FROM sap_reportfinishwate ORDER BY 1"))
            Assert.Equal({"12 2026-03-05"}, Column(cnn, "SELECT DISTINCT CONCAT(transactionid,' ',saledate) FROM sap_mappingfinishwate"))
        End Using
    End Sub

    <Fact>
    Public Sub SaleByProductAndWasteFinishGoodStageFractionsUnderACommaCulture()
        Using cnn = OpenWithShop()
            DocType(cnn, 8, 2, "WF")
            Bill(cnn, 1, 2, #2026-03-05#, 0D, 0D)
            Item(cnn, 1, 1, 201, 2.5D, 0D, 0D, 0D, 0D)
            Bill(cnn, 12, 11, #2026-03-05#, 0D, 0D, docType:=8)
            Item(cnn, 12, 1, 202, 1.5D, 0D, 0D, 0D, 0D)
            Dim resultText As String = ""
            Dim culture = Globalization.CultureInfo.CurrentCulture
            ' de-DE writes 2.5 as 2,5, so the staged amounts checked below show that the
            ' quantities reach the database with a decimal point.
            Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Try
                Assert.True(Export.SaleByProduct(Util, cnn, 2, Nothing, Nothing, NewFolder(), False, resultText), resultText)
                Assert.True(Export.WasteFinishGood(Util, cnn, 2, Nothing, Nothing, NewFolder(), resultText), resultText)
            Finally
                ' The culture is restored in Finally so that a failed assertion does not leave
                ' other tests running under de-DE.
                Globalization.CultureInfo.CurrentCulture = culture
            End Try

            ' 2.5 and 1.5 arrive unchanged, shown with the column's four decimals.
            Assert.Equal({"201 2.5000"}, Column(cnn, "SELECT CONCAT_WS(' ',productid,totalamount) FROM sap_salereportproductbydate"))
            Assert.Equal({"202 1.5000"}, Column(cnn, "SELECT CONCAT_WS(' ',productid,totalamount) FROM sap_reportfinishwate"))
        End Using
    End Sub

    <Fact>
    Public Sub SaleByBillOfNoClosedDayMakesNoFile()
        Using cnn = OpenWithShop()
            ' Only 2026-03-05 is closed, so this bill of 2026-03-06 is not exported, yet the call
            ' still returns True.
            Bill(cnn, 1, 2, #2026-03-06#, 7D, 107D)
            Item(cnn, 1, 1, 201, 2D, 50D, 53.5D, 100D, 7D)
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            Assert.True(Export.SaleByBill(Util, cnn, 2, folder, resultText), resultText)

            Assert.Empty(Directory.GetFiles(folder))
            Assert.Empty(Query(cnn, "SELECT * FROM sap_mappingordertransaction"))
        End Using
    End Sub

    <Fact>
    Public Sub SaleByBillWithoutCustomerCodeReturnsFalseWithTheException()
        Using cnn = OpenWithShop()
            ' Removing the customer code mapping makes the export fail once it reaches the bills.
            Util.sqlExecute("DELETE FROM sap_mappingcustomercode", cnn)
            ThreeBills(cnn)
            Dim resultText As String = ""

            Assert.False(Export.SaleByBill(Util, cnn, 2, NewFolder(), resultText))

            ' The exception's type name is passed back in resultText.
            Assert.Contains("IndexOutOfRangeException", resultText)
        End Using
    End Sub

End Class

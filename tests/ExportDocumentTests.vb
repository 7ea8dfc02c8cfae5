''' <summary>
''' Checks the document exports against a live MySQL database: each test empties every table through
''' Open, seeds levels, materials, document types, documents and docdetail lines, calls one Export
''' method, then compares the day's movement file and the AlreadyExportToERP flags. Each Export
''' method takes Util, the connection, a shop ID, from and to dates, the folder and a ByRef result
''' text, and returns True on success. Passing -1 with Nothing dates takes every shop and every
''' date. Tests run one at a time because they share one database.
''' </summary>
Public Class ExportDocumentTests

    ''' <summary>Shops 2 (S002) and 3 (S003), warehouse 10 (WH10) and materials 101 and 102.</summary>
    Private Shared Function OpenWithShops() As MySqlConnection
        Dim cnn = Open()
        ' Shops 2 and 3 get IsShop and IsInv set to 1; WH10 gets neither. Documents later name it
        ' as their ToInvID, so it shows up as the counterpart code in the transfer files.
        Level(cnn, 2, "S002", 1, 1) : Level(cnn, 3, "S003", 1, 1) : Level(cnn, 10, "WH10")
        Insert(cnn, "materials", "MaterialID,MaterialCode", 101, "MAT101")
        Insert(cnn, "materials", "MaterialID,MaterialCode", 102, "MAT102")
        Return cnn
    End Function

    ''' <summary>
    ''' Status 2 is the default because the approved-only test treats 2 as exported and 1 as
    ''' skipped. ToInvID is always 10, and DocumentYear and DocumentMonth come from docDate.
    ''' </summary>
    Private Shared Sub Doc(cnn As MySqlConnection, shopID As Integer, docID As Integer, typeID As Integer, number As Integer, docDate As Date,
                           Optional status As Integer = 2, Optional fromInvID As Integer = 0, Optional exported As Integer = 0)
        Insert(cnn, "document", "DocumentID,ShopID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentNumber,DocumentDate,DocumentStatus,ToInvID,FromInvID,AlreadyExportToERP",
               docID, shopID, typeID, docDate.Year, docDate.Month, number, docDate, status, 10, fromInvID, exported)
    End Sub

    ''' <summary>A docdetail line with the given columns set besides its keys and material.</summary>
    Private Shared Sub Line(cnn As MySqlConnection, shopID As Integer, docID As Integer, lineID As Integer, materialID As Integer, columns As String, ParamArray values() As Object)
        ' CObj makes the key array an Object() so Concat can append the mixed-type values; the
        ' material ID goes into ProductID.
        Insert(cnn, "docdetail", "DocDetailID,DocumentID,ShopID,ProductID," & columns, {CObj(lineID), docID, shopID, materialID}.Concat(values).ToArray())
    End Sub

    ''' <summary>
    ''' Reads the first matching row and throws if the document does not exist.
    ''' </summary>
    Private Shared Function Exported(cnn As MySqlConnection, shopID As Integer, docID As Integer) As Integer
        Return CInt(Query(cnn, "SELECT AlreadyExportToERP FROM document WHERE ShopID=" & shopID & " AND DocumentID=" & docID)(0)(0))
    End Function

    <Fact>
    Public Sub TransferOrderWritesEachShopsApprovedTransfersAndMarksThem()
        Using cnn = OpenWithShops()
            ' Level 4 is not flagged as a shop, and its document 13 is still expected to be marked
            ' exported. Its file is expected to exist but hold no text.
            Level(cnn, 4, "S004")
            DocType(cnn, 3, 2, "TO") : DocType(cnn, 3, 4, "TO")
            Doc(cnn, 2, 11, 3, 5, #2026-03-05#) : Doc(cnn, 2, 12, 3, 6, #2026-03-06#) : Doc(cnn, 4, 13, 3, 7, #2026-03-06#)
            Line(cnn, 2, 11, 1, 101, "UnitSmallAmount", 10D) : Line(cnn, 2, 11, 2, 102, "UnitSmallAmount", 2.5D)
            Line(cnn, 2, 12, 1, 101, "UnitSmallAmount", 1D) : Line(cnn, 2, 12, 2, 102, "UnitSmallAmount", 1234.5D)
            Line(cnn, 4, 13, 1, 101, "UnitSmallAmount", 3D)
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            ' The document header plus the month and two-digit year, then the number padded to six
            ' digits, gives the reference: type 3 header TO, March 2026, number 5 becomes
            ' TO0326/000005.
            Assert.True(Export.TransferOrder(Util, cnn, -1, Nothing, Nothing, folder, resultText), resultText)

            ' Each line holds the shop code, movement type, reference, material code, yyyyMMdd
            ' date, quantity to three decimals and source code, then blank fields; 1234.5 is
            ' written as 1234.500.
            Dim expected As String() = {
                Tabbed("S002", "2", "TO0326/000005", "MAT101", "20260305", "10.000", "WH10", "", ""),
                Tabbed("S002", "2", "TO0326/000005", "MAT102", "20260305", "2.500", "WH10", "", ""),
                Tabbed("S002", "2", "TO0326/000006", "MAT101", "20260306", "1.000", "WH10", "", ""),
                Tabbed("S002", "2", "TO0326/000006", "MAT102", "20260306", "1234.500", "WH10", "", "")}
            Assert.Equal(expected, SortedLines(MvtFile(folder, "S002")))
            Assert.Equal("", File.ReadAllText(MvtFile(folder, "S004")))
            Assert.Equal(3, Query(cnn, "SELECT * FROM document WHERE AlreadyExportToERP=1").Length)

            ' At this point all three documents are marked, so a second run adds nothing and the
            ' file still holds the same four lines.
            Assert.True(Export.TransferOrder(Util, cnn, -1, Nothing, Nothing, folder, resultText), resultText)
            Assert.Equal(expected, SortedLines(MvtFile(folder, "S002")))
        End Using
    End Sub

    <Fact>
    Public Sub ReceiveFromTransferWritesTransferredLessReceived()
        Using cnn = OpenWithShops()
            DocType(cnn, 25, 2, "RT")
            ' Document 21 comes from warehouse 10 and document 22 from shop 3; the expected
            ' movement types are 8 and 2, with WH10 and S003 as the source codes.
            Doc(cnn, 2, 21, 25, 1, #2026-03-05#, fromInvID:=10) : Doc(cnn, 2, 22, 25, 2, #2026-03-05#, fromInvID:=3)
            Line(cnn, 2, 21, 1, 101, "TransferSmallAmount,UnitSmallAmount", 10D, 8D)
            Line(cnn, 2, 21, 2, 102, "TransferSmallAmount,UnitSmallAmount", 5D, 5.5D)
            Line(cnn, 2, 21, 3, 101, "TransferSmallAmount,UnitSmallAmount", 4D, 4D)
            Line(cnn, 2, 22, 1, 101, "TransferSmallAmount,UnitSmallAmount", 3D, 1D)
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            Assert.True(Export.ReceiveFromTransfer(Util, cnn, -1, Nothing, Nothing, folder, resultText), resultText)

            Assert.Equal({Tabbed("S002", "2", "RT0326/000002", "MAT101", "20260305", "2.000", "S003", "", "", ""),
                          Tabbed("S002", "8", "RT0326/000001", "MAT101", "20260305", "2.000", "WH10", "", "", ""),
                          Tabbed("S002", "8", "RT0326/000001", "MAT102", "20260305", "-0.500", "WH10", "", "", "")},
                         SortedLines(MvtFile(folder, "S002")))
            Assert.Equal(1, Exported(cnn, 2, 21))
            Assert.Equal(1, Exported(cnn, 2, 22))
        End Using
    End Sub

    <Fact>
    Public Sub DirectReceiveOrderWritesPriceAmountAndUnitOfApprovedDocumentsOnly()
        Using cnn = OpenWithShops()
            DocType(cnn, 39, 2, "RO")
            ' Document 32 has status 1, so it must be neither written nor marked.
            Doc(cnn, 2, 31, 39, 4, #2026-11-05#) : Doc(cnn, 2, 32, 39, 5, #2026-11-05#, status:=1)
            Line(cnn, 2, 31, 1, 101, "UnitSmallAmount,ProductPricePerUnit,ProductAmount,UnitName", 12D, 12.5D, 3D, "KG")
            Line(cnn, 2, 31, 2, 102, "UnitSmallAmount,ProductPricePerUnit,ProductAmount,UnitName", 0.25D, 1234D, 1.5D, "BOX")
            Line(cnn, 2, 32, 1, 101, "UnitSmallAmount,ProductPricePerUnit,ProductAmount,UnitName", 1D, 1D, 1D, "KG")
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            Assert.True(Export.DirectReceiveOrder(Util, cnn, -1, Nothing, Nothing, folder, resultText), resultText)

            ' Movement type 1 carries UnitSmallAmount as the quantity, ProductPricePerUnit to two
            ' decimals (1234 becomes 1234.00), ProductAmount to three decimals and the UnitName.
            Assert.Equal({Tabbed("S002", "1", "RO1126/000004", "MAT101", "20261105", "12.000", "", "12.50", "3.000", "KG"),
                          Tabbed("S002", "1", "RO1126/000004", "MAT102", "20261105", "0.250", "", "1234.00", "1.500", "BOX")},
                         SortedLines(MvtFile(folder, "S002")))
            Assert.Equal(1, Exported(cnn, 2, 31))
            Assert.Equal(0, Exported(cnn, 2, 32))
        End Using
    End Sub

    <Fact>
    Public Sub CountStockWritesCountedLessBookedNumberedByDay()
        Using cnn = OpenWithShops()
            DocType(cnn, 7, 2, "CS") : DocType(cnn, 30, 2, "CE")
            ' The documents are numbered 40 and 41, but the references end in 000009 and 000021,
            ' which are the days of their dates.
            Doc(cnn, 2, 41, 7, 40, #2026-03-09#) : Doc(cnn, 2, 42, 30, 41, #2026-03-21#)
            Line(cnn, 2, 41, 1, 101, "ProductDiscount,ProductAmount,UnitSmallAmount,UnitName", 12D, 10D, 1D, "KG")
            Line(cnn, 2, 42, 1, 102, "ProductDiscount,ProductAmount,UnitSmallAmount,UnitName", 8D, 10.5D, 6D, "BOX")
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            Assert.True(Export.CountStock(Util, cnn, -1, Nothing, Nothing, folder, resultText), resultText)

            ' The quantity is ProductDiscount less ProductAmount. MAT102 gives 8 - 10.5 = -2.500
            ' and MAT101 gives 12 - 10 = 2.000; UnitSmallAmount and UnitName follow in the last
            ' two fields.
            Assert.Equal({Tabbed("S002", "7", "CE0326/000021", "MAT102", "20260321", "-2.500", "", "", "6.000", "BOX"),
                          Tabbed("S002", "7", "CS0326/000009", "MAT101", "20260309", "2.000", "", "", "1.000", "KG")},
                         SortedLines(MvtFile(folder, "S002")))
            Assert.Equal(1, Exported(cnn, 2, 41))
            Assert.Equal(1, Exported(cnn, 2, 42))
        End Using
    End Sub

    <Fact>
    Public Sub CountStockForExpenseWritesPositiveDifferencesAndMarksNothing()
        Using cnn = OpenWithShops()
            DocType(cnn, 30, 2, "CE")
            Doc(cnn, 2, 51, 30, 1, #2026-03-09#)
            Line(cnn, 2, 51, 1, 101, "ProductDiscount,ProductAmount,UnitSmallAmount,UnitName", 12D, 10D, 1D, "KG")
            Line(cnn, 2, 51, 2, 102, "ProductDiscount,ProductAmount,UnitSmallAmount,UnitName", 8D, 10D, 1D, "KG")
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            Assert.True(Export.CountStockForExpense(Util, cnn, -1, Nothing, Nothing, folder, resultText), resultText)

            ' Type 6 keeps only positive differences: 12 - 10 = 2 is written, while 8 - 10 = -2 is
            ' dropped.
            Assert.Equal({Tabbed("S002", "6", "CE0326/000009", "MAT101", "20260309", "2.000", "", "", "1.000", "KG")},
                         SortedLines(MvtFile(folder, "S002")))
            ' This export leaves the flag at 0, so the same document can still go out through
            ' CountStock.
            Assert.Equal(0, Exported(cnn, 2, 51))
        End Using
    End Sub

    <Fact>
    Public Sub WasteRowMaterialWritesSmallUnitQuantities()
        Using cnn = OpenWithShops()
            DocType(cnn, 101, 2, "WS")
            Doc(cnn, 2, 61, 101, 3, #2026-03-09#)
            Line(cnn, 2, 61, 1, 101, "UnitSmallAmount,ProductAmount", 1.5D, 9D)
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            Assert.True(Export.WasteRowMaterial(Util, cnn, -1, Nothing, Nothing, folder, resultText), resultText)

            ' The quantity is UnitSmallAmount (1.5), not ProductAmount (9), and the price, amount
            ' and unit fields stay blank.
            Assert.Equal({Tabbed("S002", "5", "WS0326/000003", "MAT101", "20260309", "1.500", "", "", "", "")},
                         SortedLines(MvtFile(folder, "S002")))
            Assert.Equal(1, Exported(cnn, 2, 61))
        End Using
    End Sub

    <Fact>
    Public Sub ResetBatchExportDocumentClearsTheRangeOfTheShopGiven()
        Using cnn = OpenWithShops()
            DocType(cnn, 101, 2, "WS") : DocType(cnn, 101, 3, "WS")
            Doc(cnn, 2, 71, 101, 1, #2026-03-09#) : Doc(cnn, 2, 72, 101, 2, #2026-04-01#) : Doc(cnn, 3, 73, 101, 3, #2026-03-09#)
            For Each id In {71, 72}
                Line(cnn, 2, id, 1, 101, "UnitSmallAmount", 1D)
            Next
            Line(cnn, 3, 73, 1, 101, "UnitSmallAmount", 1D)
            ' Each row pairs a shop with a sale date, which makes the inferred array Object(). The
            ' 2026-03-31 row tests that the range end is inclusive, and the 04-01 row sits just
            ' outside it.
            For Each row In {({2, #2026-03-31#}), ({2, #2026-04-01#}), ({3, #2026-03-09#})}
                Insert(cnn, "sap_mappingfinishwate", "transactionid,computerid,shopid,saledate", 1, 1, row(0), row(1))
                Insert(cnn, "sap_reportfinishwate", "transactionid,computerid,shopid,saledate", 1, 1, row(0), row(1))
                Insert(cnn, "sap_mappingsalebyproduct", "shopid,saledate", row(0), row(1))
                Insert(cnn, "sap_salereportproductbydate", "shopid,saledate", row(0), row(1))
            Next
            Dim folder As String = NewFolder()
            Dim resultText As String = ""
            ' This first run marks documents 71, 72 and 73 and writes two lines to S002.
            Assert.True(Export.WasteRowMaterial(Util, cnn, -1, Nothing, Nothing, folder, resultText), resultText)

            Assert.True(Export.ResetBatchExportDocument(Util, cnn, 2, #2026-03-01#, #2026-03-31#, resultText), resultText)

            For Each table In {"sap_mappingfinishwate", "sap_reportfinishwate", "sap_mappingsalebyproduct", "sap_salereportproductbydate"}
                ' The reset is expected to delete only shop 2's rows dated within March; the April
                ' row and shop 3's row stay.
                Assert.Equal({"2 2026-04-01", "3 2026-03-09"}, Column(cnn, "SELECT CONCAT(shopid,' ',saledate) FROM " & table & " ORDER BY 1"))
            Next
            ' Only document 71 is dated in shop 2's range, so only its flag is cleared.
            Assert.Equal({0, 1, 1}, {Exported(cnn, 2, 71), Exported(cnn, 2, 72), Exported(cnn, 3, 73)})
            Assert.True(Export.WasteRowMaterial(Util, cnn, -1, Nothing, Nothing, folder, resultText), resultText)
            ' The file holds three lines: the two from the first run plus document 71 again. The
            ' second run therefore adds to the day's file instead of replacing it.
            Assert.Equal(3, SortedLines(MvtFile(folder, "S002")).Length)
        End Using
    End Sub

    <Fact>
    Public Sub DocumentExportKeepsToTheDateRangeAndShopGiven()
        Using cnn = OpenWithShops()
            DocType(cnn, 101, 2, "WS") : DocType(cnn, 101, 3, "WS")
            Doc(cnn, 2, 81, 101, 1, #2026-03-01#) : Doc(cnn, 2, 82, 101, 2, #2026-03-02#) : Doc(cnn, 3, 83, 101, 3, #2026-03-01#)
            Line(cnn, 2, 81, 1, 101, "UnitSmallAmount", 1D) : Line(cnn, 2, 82, 1, 102, "UnitSmallAmount", 1D)
            Line(cnn, 3, 83, 1, 101, "UnitSmallAmount", 1D)
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            ' With shop 2 and the range 02-01 to 03-01, document 81 dated 03-01 is included (the
            ' end date is inclusive). Document 82 on 03-02 and shop 3's document are left out.
            Assert.True(Export.WasteRowMaterial(Util, cnn, 2, #2026-02-01#, #2026-03-01#, folder, resultText), resultText)

            Assert.Equal({Tabbed("S002", "5", "WS0326/000001", "MAT101", "20260301", "1.000", "", "", "", "")},
                         SortedLines(MvtFile(folder, "S002")))
            ' A shop with nothing selected gets no file at all.
            Assert.False(File.Exists(MvtFile(folder, "S003")))
            Assert.Equal({1, 0, 0}, {Exported(cnn, 2, 81), Exported(cnn, 2, 82), Exported(cnn, 3, 83)})
        End Using
    End Sub

    <Fact>
    Public Sub DocumentExportWithNothingPendingMakesNoFile()
        Using cnn = OpenWithShops()
            DocType(cnn, 101, 2, "WS")
            Doc(cnn, 2, 91, 101, 1, #2026-03-01#, exported:=1)
            Line(cnn, 2, 91, 1, 101, "UnitSmallAmount", 1D)
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            Assert.True(Export.WasteRowMaterial(Util, cnn, -1, Nothing, Nothing, folder, resultText), resultText)

            ' With every document already marked, no file is created, unlike the empty S004 file
            ' in the first test, where a document was pending.
            Assert.Empty(Directory.GetFiles(folder))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentExportFailureReturnsFalseWithTheException()
        Using cnn = OpenWithShops()
            ' No documenttype row exists for type 101, and the expected IndexOutOfRangeException
            ' comes from that lookup finding nothing.
            Doc(cnn, 2, 92, 101, 1, #2026-03-01#)
            Line(cnn, 2, 92, 1, 101, "UnitSmallAmount", 1D)
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            Assert.False(Export.WasteRowMaterial(Util, cnn, -1, Nothing, Nothing, folder, resultText))

            Assert.Contains("IndexOutOfRangeException", resultText)
            ' After the failure, the document stays unmarked.
            Assert.Equal(0, Exported(cnn, 2, 92))
        End Using
    End Sub

End Class

''' <summary>
''' Checks the import routines that create documents and their detail rows inside one transaction
''' given by the caller. They cover document IDs, monthly document numbers, approval, and loading
''' transfer orders and opening stock from pipe-separated text files. Tests call Import methods
''' within cnn.BeginTransaction and commit before reading the tables back with Query and Column.
''' CreateAndApproveNewDocument draws both a new DocumentID and the next number for the document's
''' month, so the ID and number tests depend on the maxdocumentid, maxdocumentnumber and
''' documentbatch rows they seed first. The transfer-order test also runs Export.TransferOrder on
''' the imported documents to check the round trip.
''' </summary>
Public Class ImportTests

    ''' <summary>Creates an approved type-3 document of the shop and returns its ID.</summary>
    Private Shared Function NewDocument(cnn As MySqlConnection, trans As MySqlTransaction, shopID As Integer, addAtHeadOrBranch As Integer) As Integer
        ' newID is filled ByRef by the call. The timestamps are passed as SQL literals that
        ' already carry their quotes.
        Dim newID As Integer
        ' The fixed arguments make an approved document of type 3 dated 2026-03-05. Only the shop
        ' and addAtHeadOrBranch vary, which is all the ID test needs.
        Import.CreateAndApproveNewDocument(Util, cnn, trans, newID, shopID, shopID, 0, 0, 3, 2, #2026-03-05#, 0, 0, 0, 0,
                                           "", "", "'2026-03-05 08:00:00'", 1, "'2026-03-05 08:00:00'", 1, addAtHeadOrBranch)
        Return newID
    End Function

    <Fact>
    Public Sub CreateAndApproveNewDocumentTakesTheNextIDAndNumber()
        Using cnn = Open()
            Using trans = cnn.BeginTransaction()
                Dim firstID, secondID As Integer
                For Each docDate As Date In {#2026-03-05#, #2026-03-20#}
                    Dim newID As Integer
                    Dim returned = Import.CreateAndApproveNewDocument(Util, cnn, trans, newID, 2, 2, 2, 10, 3, 2, docDate, 0, 0, 0, 0,
                                                                      "note", "INV1", "'2026-03-05 08:00:00'", 7, "'2026-03-05 09:00:00'", 8, 0)
                    ' The returned value and the ByRef newID hold the same ID.
                    Assert.Equal(newID, returned)
                    If firstID = 0 Then firstID = newID Else secondID = newID
                Next
                trans.Commit()
                ' With no stored IDs and a last argument of 0, IDs start at 500000 and go up by
                ' one.
                Assert.Equal({500000, 500001}, {firstID, secondID})
            End Using
            Dim docs = Query(cnn, "SELECT * FROM document ORDER BY DocumentID")
            Assert.Equal(2, docs.Length)
            For i As Integer = 0 To 1
                Assert.Equal(500000 + i, CInt(docs(i)("DocumentID")))
                Assert.Equal(2, CInt(docs(i)("ShopID")))
                Assert.Equal(2, CInt(docs(i)("DocumentStatus")))
                Assert.Equal(2026, CInt(docs(i)("DocumentYear")))
                Assert.Equal(3, CInt(docs(i)("DocumentMonth")))
                ' DocumentNumber counts within the month, so the 5th and the 20th of March get 1
                ' and 2.
                Assert.Equal(i + 1, CInt(docs(i)("DocumentNumber")))
                ' ApproveDate and ApproveBy come from the second timestamp and user (8), and
                ' InsertDate from the first timestamp.
                Assert.Equal(#2026-03-05 09:00:00#, CDate(docs(i)("ApproveDate")))
                Assert.Equal(#2026-03-05 08:00:00#, CDate(docs(i)("InsertDate")))
                Assert.Equal(8, CInt(docs(i)("ApproveBy")))
                Assert.Equal("note", CStr(docs(i)("Remark")))
            Next
            Assert.Equal(#2026-03-05#, CDate(docs(0)("DocumentDate")))
            Assert.Equal(#2026-03-20#, CDate(docs(1)("DocumentDate")))
            ' The month's counter for shop 2, type 3 stays at the last number given out.
            Assert.Equal(2, CInt(Query(cnn, "SELECT MaxDocumentNumber FROM maxdocumentnumber WHERE ShopID=2 AND DocType=3")(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub AutoCreateTransferOrderFromTextFileMakesOneDocumentAPair()
        Using cnn = Open()
            ' S002 is level 2, F005 level 5 and F006 level 6. The expected documents take ShopID
            ' and ToInvID from these levels.
            Level(cnn, 2, "S002", 1, 1) : Level(cnn, 5, "F005") : Level(cnn, 6, "F006")
            DocType(cnn, 3, 2, "TO")
            Insert(cnn, "materials", "MaterialID,MaterialCode,UnitSmallID", 101, "MAT101", 7)
            Insert(cnn, "materials", "MaterialID,MaterialCode,UnitSmallID", 102, "MAT102", 8)
            Dim file As String = NewFolder() & "mvto.txt"
            ' Each line has 14 pipe-separated fields. The blank line is skipped, and the last line
            ' names the unknown shop X999.
            IO.File.WriteAllLines(file, {"WH01|F005|20260305|MAT101|OLD101|BOX|KG|1|10|S002|SL1|REF1|STO1|LW1",
                                         "WH01|F005|20260305|MAT102|OLD102|BOX|PCS|1|2.5|S002|SL1|REF1|STO1|LW1",
                                         "",
                                         "WH02|F006|20260306|MAT101|OLD101|BOX|KG|1|4|X999|SL2|REF2|STO2|LW2"})
            Dim lastID As Integer
            Using trans = cnn.BeginTransaction()
                lastID = Import.AutoCreateTransferOrderFromTextFile(Util, cnn, trans, file)
                trans.Commit()
            End Using

            ' Every non-blank line is staged, with its quantities at four decimals and
            ' AlreadyExporttoERP set to 1.
            Assert.Equal({"WH01 F005 20260305 MAT101 OLD101 BOX KG 1.0000 10.0000 S002 SL1 REF1 STO1 LW1 1",
                          "WH01 F005 20260305 MAT102 OLD102 BOX PCS 1.0000 2.5000 S002 SL1 REF1 STO1 LW1 1",
                          "WH02 F006 20260306 MAT101 OLD101 BOX KG 1.0000 4.0000 X999 SL2 REF2 STO2 LW2 1"},
                         Column(cnn, "SELECT CONCAT_WS(' ',WHCode,ShopCode,DocumentDate,MaterialCode,MaterialCodeOld,SaleUnitName,BaseUnitName,Per,Quantity,ToShopCode,StorageLocaion,RefDoc,STO,LoadingWH,AlreadyExporttoERP) FROM sap_mvto ORDER BY 1"))
            ' The two WH01 lines form one document and the WH02 line another. Remark is 'SAP Doc:
            ' ' plus the warehouse, and InvoiceRef is the warehouse. The WH01 document goes to
            ' shop 2 as ID 500000, while the X999 line goes to ShopID 1 as ID 1.
            Assert.Equal({"1 1 3 2 2026-03-06 SAP Doc: WH02 WH02 6 1", "500000 2 3 2 2026-03-05 SAP Doc: WH01 WH01 5 1"},
                         Column(cnn, "SELECT CONCAT_WS(' ',DocumentID,ShopID,DocumentTypeID,DocumentStatus,DocumentDate,Remark,InvoiceRef,ToInvID,DocumentNumber) FROM document ORDER BY 1"))
            ' The returned ID is that of the last document made, which is 1.
            Assert.Equal(1, lastID)
            ' Each detail row copies the line's quantity into three amount columns. ProductUnit
            ' and UnitID come from the material's UnitSmallID (7 or 8), and UnitName comes from
            ' the base unit field.
            Assert.Equal({"1 101 7 4.0000 4.0000 4.0000 KG 7", "500000 101 7 10.0000 10.0000 10.0000 KG 7", "500000 102 8 2.5000 2.5000 2.5000 PCS 8"},
                         Column(cnn, "SELECT CONCAT_WS(' ',DocumentID,ProductID,ProductUnit,ProductAmount,UnitSmallAmount,TransferSmallAmount,UnitName,UnitID) FROM docdetail ORDER BY 1"))

            Using trans = cnn.BeginTransaction()
                ' Importing the same file again returns 0 and adds nothing, and a missing file
                ' also returns 0 without throwing.
                Assert.Equal(0, Import.AutoCreateTransferOrderFromTextFile(Util, cnn, trans, file))
                Assert.Equal(0, Import.AutoCreateTransferOrderFromTextFile(Util, cnn, trans, file & ".missing"))
                trans.Commit()
            End Using
            Assert.Equal(3, Query(cnn, "SELECT * FROM sap_mvto").Length)
            Assert.Equal(2, Query(cnn, "SELECT * FROM document").Length)
            Assert.Equal(3, Query(cnn, "SELECT * FROM docdetail").Length)

            Dim folder As String = NewFolder()
            Dim resultText As String = ""
            ' Exporting the imported transfer order writes both materials for S002 under one
            ' reference, with F005 and the quantities from the file.
            Assert.True(Export.TransferOrder(Util, cnn, -1, Nothing, Nothing, folder, resultText), resultText)
            Assert.Equal({Tabbed("S002", "2", "TO0326/000001", "MAT101", "20260305", "10.000", "F005", "", ""),
                          Tabbed("S002", "2", "TO0326/000001", "MAT102", "20260305", "2.500", "F005", "", "")},
                         SortedLines(MvtFile(folder, "S002")))
        End Using
    End Sub

    <Fact>
    Public Sub InitialStockFromTextFileMakesOneOpeningStockDocument()
        Using cnn = Open()
            Level(cnn, 2, "S002", 1, 1)
            Insert(cnn, "materials", "MaterialID,MaterialCode,UnitSmallID", 101, "MAT101", 7)
            Insert(cnn, "materials", "MaterialID,MaterialCode,UnitSmallID", 102, "MAT102", 8)
            Dim file As String = NewFolder() & "stock.txt"
            ' The fields are shop code, material code, unit name and quantity.
            IO.File.WriteAllLines(file, {"S002|MAT101|KG|12.5", "S002|MAT102|PCS|3"})
            Dim docID As Integer
            Using trans = cnn.BeginTransaction()
                ' The date becomes the DocumentDate of the single document that is created.
                docID = Import.InitialStockFromTextFile(Util, cnn, trans, #2026-01-31#, file)
                trans.Commit()
            End Using

            ' The ID falls between 1 and 500000.
            Assert.InRange(docID, 1, 500000)
            ' One document of type 10 and status 2 for shop 2 holds both materials.
            Assert.Equal({docID & " 2 10 2 2026-01-31"}, Column(cnn, "SELECT CONCAT_WS(' ',DocumentID,ShopID,DocumentTypeID,DocumentStatus,DocumentDate) FROM document"))
            ' Quantities fill ProductAmount and UnitSmallAmount, while ProductUnit and UnitID come
            ' from the material's UnitSmallID.
            Assert.Equal({docID & " 2 101 7 12.5000 12.5000 KG 7", docID & " 2 102 8 3.0000 3.0000 PCS 8"},
                         Column(cnn, "SELECT CONCAT_WS(' ',DocumentID,ShopID,ProductID,ProductUnit,ProductAmount,UnitSmallAmount,UnitName,UnitID) FROM docdetail ORDER BY ProductID"))
        End Using
    End Sub

    <Fact>
    Public Sub InsertGroupOfDocumentDetailInsertsTheTuplesIntoEitherTable()
        Using cnn = Open()
            ' Two tuples joined by a comma form one multi-row group. The first tuple's values let
            ' each column be traced to its argument: the third argument becomes DocDetailID, the
            ' thirteenth ProductUnit and the fourteenth UnitID.
            Dim group As String = Import.StringForAddNewDocumentDetail(9, 2, 1, 101, 1.5D, 2.5D, 3.5D, 4.5D, 5.5D, 6.5D, 7.5D, 1, 7, 8, "KG", 8.5D, 9.5D, 10.5D, 11.5D, 12.5D, 13.5D, 1) & "," &
                                  Import.StringForAddNewDocumentDetail(9, 2, 2, 102, 1D, 0D, 0D, 0D, 0D, 0D, 0D, 0, 7, 8, "PCS", 1D, 0D, 0D, 0D, 0D, 0D, 0)
            Const columns As String = "CONCAT_WS(' ',DocDetailID,DocumentID,ShopID,ProductID,ProductUnit,ProductAmount,ProductDiscount,ProductDiscountAmount,ProductPricePerUnit,MarkUp,PricePerUnitBeforeMark,ProductTax,ProductTaxType,UnitID,UnitName,UnitSmallAmount,ProductNetPrice,RequestSmallAmount,PrepareSmallAmount,TransferSmallAmount,ROSmallAmount,DefaultInCompare)"
            Dim expected As String() = {
                "1 9 2 101 7 1.5000 2.5000 3.5000 4.5000 5.5000 6.5000 7.5000 1 8 KG 8.5000 9.5000 10.5000 11.5000 12.5000 13.5000 1",
                "2 9 2 102 7 1.0000 0.0000 0.0000 0.0000 0.0000 0.0000 0.0000 0 8 PCS 1.0000 0.0000 0.0000 0.0000 0.0000 0.0000 0"}
            Using trans = cnn.BeginTransaction()
                ' The call returns the number of rows inserted, 2, and with False it writes to
                ' docdetail only.
                Assert.Equal(2, Import.InsertGroupOfDocumentDetail(Util, cnn, trans, group, False))
                trans.Commit()
            End Using
            Assert.Equal(expected, Column(cnn, "SELECT " & columns & " FROM docdetail ORDER BY DocDetailID"))
            Assert.Empty(Query(cnn, "SELECT * FROM docdetailtemp"))

            Using trans = cnn.BeginTransaction()
                ' True sends the same group to docdetailtemp instead, with identical values.
                Import.InsertGroupOfDocumentDetail(Util, cnn, trans, group, True)
                trans.Commit()
            End Using
            Assert.Equal(expected, Column(cnn, "SELECT " & columns & " FROM docdetailtemp ORDER BY DocDetailID"))
        End Using
    End Sub

    <Fact>
    Public Sub ApproveDocumentApprovesThatDocumentOnly()
        Using cnn = Open()
            ' The three documents share either ID 9 or shop 2, so only the pair of both identifies
            ' one document.
            For Each key In {({9, 2}), ({10, 2}), ({9, 3})}
                Insert(cnn, "document", "DocumentID,ShopID,DocumentStatus", key(0), key(1), 1)
            Next
            Using trans = cnn.BeginTransaction()
                Import.ApproveDocument(Util, cnn, trans, 9, 2, "'2026-03-05 10:30:00'", 4)
                trans.Commit()
            End Using

            ' Only document 9 of shop 2 changes. The others keep status 1 and ApproveBy 0, and
            ' CONCAT_WS drops their NULL ApproveDate.
            Assert.Equal({"9 2 2 4 2026-03-05 10:30:00", "10 2 1 0", "9 3 1 0"},
                         Column(cnn, "SELECT CONCAT_WS(' ',DocumentID,ShopID,DocumentStatus,ApproveBy,ApproveDate) FROM document ORDER BY ShopID,DocumentID"))
        End Using
    End Sub

    <Fact>
    Public Sub GetAndUpdateDocumentNumberContinuesFromTheMonthsDocumentsOrBatches()
        Using cnn = Open()
            Const cols As String = "DocumentID,ShopID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentNumber"
            ' For shop 2, type 3, March 2026, the highest document number is 7. The April row, the
            ' type 25 row and the shop 3 row must not count.
            Insert(cnn, "document", cols, 1, 2, 3, 2026, 3, 4) : Insert(cnn, "document", cols, 2, 2, 3, 2026, 3, 7)
            Insert(cnn, "document", cols, 3, 2, 3, 2026, 4, 20) : Insert(cnn, "document", cols, 4, 2, 25, 2026, 3, 30)
            ' Document 6 has only an ID and a shop until InsertDocumentHeader fills it.
            Insert(cnn, "document", cols, 5, 3, 3, 2026, 3, 40) : Insert(cnn, "document", "DocumentID,ShopID", 6, 2)
            ' The batch number for the same shop, type and month is 2.
            Insert(cnn, "documentbatch", "DocumentBatchID,ShopID,BatchTypeID,BatchYear,BatchMonth,BatchNumber", 1, 2, 3, 2026, 3, 2)
            Dim numbers As New List(Of Integer)
            Dim docYear, docMonth As Integer
            Using trans = cnn.BeginTransaction()
                ' Document mode (0): the first call continues from the month's highest number, 7,
                ' and gives 8.
                numbers.Add(Import.GetAndUpdateDocumentNumber(Util, cnn, trans, 2, 3, #2026-03-15#, 0, docYear, docMonth))
                ' The second call gives 9, continuing from the counter stored by the first call
                ' rather than from the documents.
                numbers.Add(Import.GetAndUpdateDocumentNumber(Util, cnn, trans, 2, 3, #2026-03-15#, 0, docYear, docMonth))
                ' Batch mode (1) counts from the documentbatch row instead and gives 2 + 1 = 3.
                numbers.Add(Import.GetAndUpdateDocumentNumber(Util, cnn, trans, 2, 3, #2026-03-15#, 1, docYear, docMonth))
                ' The header call takes the next document number, 10, for document 6 and raises
                ' the counter to 10.
                Import.InsertDocumentHeader(Util, cnn, trans, 6, 2, 3, #2026-03-15#, 1, 2)
                trans.Commit()
            End Using

            Assert.Equal({8, 9, 3}, numbers)
            ' docYear and docMonth are filled ByRef from the date 2026-03-15.
            Assert.Equal({2026, 3}, {docYear, docMonth})
            ' Document and batch numbers keep separate counter rows, told apart by
            ' IsDocumentOrBatch.
            Assert.Equal({"2 3 0 2026 3 10", "2 3 1 2026 3 3"},
                         Column(cnn, "SELECT CONCAT_WS(' ',ShopID,DocType,IsDocumentOrBatch,DocumentYear,DocumentMonth,MaxDocumentNumber) FROM maxdocumentnumber ORDER BY 1"))
            Assert.Equal({"2026 3 10"}, Column(cnn, "SELECT CONCAT_WS(' ',DocumentYear,DocumentMonth,DocumentNumber) FROM document WHERE DocumentID=6"))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentIDsFollowTheStoredLastIDInTheCallersRange()
        Using cnn = Open()
            ' Shop 3 already has document 1200 and a stored last ID of 1200 for IsDocumentOrBatch
            ' 0.
            Insert(cnn, "document", "DocumentID,ShopID", 1200, 3)
            Insert(cnn, "maxdocumentid", "ShopID,IsDocumentOrBatch,MaxDocumentID", 3, 0, 1200)
            Dim ids As New List(Of Integer)
            Using trans = cnn.BeginTransaction()
                ' Shop 2, with nothing stored and addAtHeadOrBranch 1, gets ID 1.
                ids.Add(NewDocument(cnn, trans, 2, 1))
                ' Storing 1000 as shop 2's last ID makes its next ID 1001.
                Import.UpdateNextMaxDocumentIDInMaxDocumentID(Util, cnn, trans, 1000, 2, 0)
                ids.Add(NewDocument(cnn, trans, 2, 1))
                ' Shop 3 with addAtHeadOrBranch 0 gets 500000, although its stored last ID is
                ' 1200.
                ids.Add(NewDocument(cnn, trans, 3, 0))
                ' With addAtHeadOrBranch 1, shop 3 follows the stored 1200 and gets 1201.
                ids.Add(NewDocument(cnn, trans, 3, 1))
                ' Shop 1 gets 1 even with addAtHeadOrBranch 0, and then 2, so ID 1 is given to
                ' both shop 2 and shop 1.
                ids.Add(NewDocument(cnn, trans, 1, 0))
                ids.Add(NewDocument(cnn, trans, 1, 1))
                trans.Commit()
            End Using

            Assert.Equal({1, 1001, 500000, 1201, 1, 2}, ids)
        End Using
    End Sub

End Class

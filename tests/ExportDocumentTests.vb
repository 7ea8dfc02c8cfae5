Public Class ExportDocumentTests

    <Fact>
    Public Sub TransferOrderWritesEachShopsApprovedTransfersAndMarksThem()
        Using cnn = Open()
            Level(cnn, 2, "S002", 1, 1) : Level(cnn, 3, "S003") : Level(cnn, 10, "WH10")
            DocType(cnn, 3, 2, "TO") : DocType(cnn, 3, 3, "TO")
            Insert(cnn, "materials", "MaterialID,MaterialCode", 101, "MAT101")
            Insert(cnn, "materials", "MaterialID,MaterialCode", 102, "MAT102")
            Const docCols As String = "DocumentID,ShopID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentNumber,DocumentDate,DocumentStatus,ToInvID"
            Insert(cnn, "document", docCols, 11, 2, 3, 2026, 3, 5, #2026-03-05#, 2, 10)
            Insert(cnn, "document", docCols, 12, 2, 3, 2026, 3, 6, #2026-03-06#, 2, 10)
            Insert(cnn, "document", docCols, 13, 3, 3, 2026, 3, 7, #2026-03-06#, 2, 10)
            Const lineCols As String = "DocDetailID,DocumentID,ShopID,ProductID,UnitSmallAmount"
            Insert(cnn, "docdetail", lineCols, 1, 11, 2, 101, 10D)
            Insert(cnn, "docdetail", lineCols, 2, 11, 2, 102, 2.5D)
            Insert(cnn, "docdetail", lineCols, 1, 12, 2, 101, 1D)
            Insert(cnn, "docdetail", lineCols, 2, 12, 2, 102, 1234.5D)
            Insert(cnn, "docdetail", lineCols, 1, 13, 3, 101, 3D)
            Dim folder As String = NewFolder()
            Dim resultText As String = ""

            Assert.True(Export.TransferOrder(Util, cnn, -1, Nothing, Nothing, folder, resultText), resultText)

            Dim expected As String() = {
                "S002" & vbTab & "2" & vbTab & "TO0326/000005" & vbTab & "MAT101" & vbTab & "20260305" & vbTab & "10.000" & vbTab & "WH10" & vbTab & vbTab,
                "S002" & vbTab & "2" & vbTab & "TO0326/000005" & vbTab & "MAT102" & vbTab & "20260305" & vbTab & "2.500" & vbTab & "WH10" & vbTab & vbTab,
                "S002" & vbTab & "2" & vbTab & "TO0326/000006" & vbTab & "MAT101" & vbTab & "20260306" & vbTab & "1.000" & vbTab & "WH10" & vbTab & vbTab,
                "S002" & vbTab & "2" & vbTab & "TO0326/000006" & vbTab & "MAT102" & vbTab & "20260306" & vbTab & "1234.500" & vbTab & "WH10" & vbTab & vbTab}
            Assert.Equal(expected, SortedLines(MvtFile(folder, "S002")))
            Assert.Equal("", File.ReadAllText(MvtFile(folder, "S003")))
            Assert.Equal(3, Query(cnn, "SELECT * FROM document WHERE AlreadyExportToERP=1").Length)

            Assert.True(Export.TransferOrder(Util, cnn, -1, Nothing, Nothing, folder, resultText), resultText)
            Assert.Equal(expected, SortedLines(MvtFile(folder, "S002")))
        End Using
    End Sub

End Class

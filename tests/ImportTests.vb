Public Class ImportTests

    <Fact>
    Public Sub CreateAndApproveNewDocumentTakesTheNextIDAndNumber()
        Using cnn = Open()
            Using trans = cnn.BeginTransaction()
                Dim firstID, secondID As Integer
                For Each docDate As Date In {#2026-03-05#, #2026-03-20#}
                    Dim newID As Integer
                    Dim returned = Import.CreateAndApproveNewDocument(Util, cnn, trans, newID, 2, 2, 2, 10, 3, 2, docDate, 0, 0, 0, 0,
                                                                      "note", "INV1", "'2026-03-05 08:00:00'", 7, "'2026-03-05 09:00:00'", 8, 0)
                    Assert.Equal(newID, returned)
                    If firstID = 0 Then firstID = newID Else secondID = newID
                Next
                trans.Commit()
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
                Assert.Equal(i + 1, CInt(docs(i)("DocumentNumber")))
                Assert.Equal(#2026-03-05 09:00:00#, CDate(docs(i)("ApproveDate")))
                Assert.Equal(#2026-03-05 08:00:00#, CDate(docs(i)("InsertDate")))
                Assert.Equal(8, CInt(docs(i)("ApproveBy")))
                Assert.Equal("note", CStr(docs(i)("Remark")))
            Next
            Assert.Equal(#2026-03-05#, CDate(docs(0)("DocumentDate")))
            Assert.Equal(#2026-03-20#, CDate(docs(1)("DocumentDate")))
            Assert.Equal(2, CInt(Query(cnn, "SELECT MaxDocumentNumber FROM maxdocumentnumber WHERE ShopID=2 AND DocType=3")(0)(0)))
        End Using
    End Sub

End Class

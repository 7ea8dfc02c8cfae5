' Exports stock-movement records as tab-separated text lines, one file per shop per run day, for
' several kinds of inventory document. Every public function follows the same path. GetShop
' selects the shops that have documents of the given type codes in the date range. GetDocument
' loads each shop's documents and details. The lines are appended to a file under currentPath, and
' then strCond, as GetDocument leaves it, is executed. The functions differ in the type codes
' requested, the movement code in the second column, any product-level filter, and which quantity
' columns are written. Failures come back as False with the exception text in resultText.
Imports POSMySQL
Imports MySql.Data.MySqlClient
Imports System.io

Partial Public Class Export

    ''' <summary>
    ''' Writes type-3 documents as movement code 2, but only for documents whose ShopCode matches a
    ''' product level marked as both shop and inventory. Each line holds ShopCode, code,
    ''' DocumentNumber, ProductCode, document date, UnitSmallAmount, ToInvCode and two empty fields.
    ''' </summary>
    Public Shared Function TransferOrder(objDB As POSControl.CDBUtil, objCnn As MySqlConnection, _
                                         shopID As Integer, fromDate As Date, _
                                         toDate As Date, currentPath As String, _
                                         ByRef resultText As [String]) As Boolean
        ' The invariant culture is applied only to the yyyyMMdd date strings. The Format calls for
        ' quantities use the thread's current culture.
        Dim invCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim _DocPath As String = ""
        Dim lstDocument As New List(Of Document)
        Dim tbSetting As New DataTable
        ' Passed to GetDocument and later executed as SQL, so it must hold whatever GetDocument
        ' leaves there for the shop just processed.
        Dim strCond As String = ""

        Dim FS As FileStream
        Dim sw As StreamWriter

        Dim i As Integer

        Try
            ' The returned table drives the outer loop; each row's ShopID is used for document
            ' loading and for the file name.
            tbSetting = GetShop(objDB, objCnn, shopID, "3", fromDate, toDate)
            Dim tbPLV As New DataTable
            Dim strFilter As String = ""
            Dim PVTarr() As DataRow
            ' Loaded once before the shop loop and reused as an in-memory lookup for every
            ' document of every shop.
            tbPLV = objDB.List("SELECT * FROM productlevel WHERE isShop=1 And IsInv=1", objCnn)

            ' With no matching shops nothing is opened or executed, and the function still returns
            ' True.
            If tbSetting.Rows.Count > 0 Then
                For d As Integer = 0 To tbSetting.Rows.Count - 1
                    ' Replaces the previous shop's list, so lstDocument only ever holds one shop's
                    ' documents.
                    lstDocument = GetDocument(objDB, objCnn, tbSetting.Rows(d)("ShopID"), "3", fromDate, toDate, strCond)

                    If lstDocument.Count > 0 Then

                        ' The name is "MVT", then GetShopInfo's text, then the run date (not the
                        ' document dates). Every export function builds the same name, so all of
                        ' them that run on one day for a shop append to a single file.
                        _DocPath = "MVT" & GetShopInfo(objDB, objCnn, tbSetting.Rows(d)("ShopID")) & Date.Now.ToString("yyyyMMdd", invCulture)

                        ' currentPath is concatenated without a separator, so it must already end
                        ' with one. Append mode creates the file if it is absent and otherwise
                        ' adds to its end.
                        FS = New System.IO.FileStream(currentPath & _DocPath & ".txt", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Write)
                        sw = New StreamWriter(FS)

                        'Write string to file
                        For i = 0 To lstDocument.Count - 1

                            ' Matches the product level whose code equals the document's ShopCode
                            ' exactly.
                            strFilter = "productlevelCode='" & lstDocument(i).ShopCode & "'"
                            PVTarr = tbPLV.Select(strFilter)

                            ' GetUpperBound(0) is -1 for an empty result, so this is true only
                            ' when at least one product level matched; unmatched documents are
                            ' skipped entirely.
                            If PVTarr.GetUpperBound(0) >= 0 Then
                                If lstDocument(i).DocumentDetails.Count > 0 Then
                                    For j As Integer = 0 To lstDocument(i).DocumentDetails.Count - 1
                                        ' Quantities use "###0.000", so 12.5 becomes "12.500" and
                                        ' 0.25 becomes "0.250"; a line ends with two empty tab
                                        ' fields and CRLF.
                                        sw.Write(lstDocument(i).ShopCode.ToString() &
                                                 vbTab & "2" & vbTab & lstDocument(i).DocumentNumber.ToString() & vbTab & lstDocument(i).DocumentDetails(j).ProductCode.ToString() & vbTab & lstDocument(i).DocumentDate.ToString("yyyyMMdd", invCulture) &
                                                  vbTab & Format(lstDocument(i).DocumentDetails(j).UnitSmallAmount, "###0.000").ToString() & vbTab & lstDocument(i).ToInvCode.ToString() & vbTab & vbTab & vbCrLf)
                                    Next
                                End If
                            End If

                        Next
                        ' Closing the writer flushes the buffered text and closes the underlying
                        ' FileStream as well.
                        sw.Close()
                        ' Runs only after the shop's file has been written and closed, so an
                        ' exception while writing stops this shop before strCond is executed.
                        objDB.sqlExecute(strCond, objCnn)
                    End If
                Next

            Else

            End If
            ' Returns True whether or not any line was written.
            Return True
        Catch exp As Exception
            ' The full exception text, including the stack trace, is returned. Files and
            ' statements completed for earlier shops remain, and later shops are not processed.
            resultText = exp.ToString()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Exports type-25 documents. Lines use movement code 8 when the document's FromInvCode matches
    ''' a non-shop product level, and code 2 otherwise. Unlike TransferOrder, unmatched documents
    ''' are still written. The quantity is the transferred amount minus the received amount,
    ''' followed by FromInvCode and three empty fields.
    ''' </summary>
    Public Shared Function ReceiveFromTransfer(objDB As POSControl.CDBUtil, objCnn As MySqlConnection, _
                                         shopID As Integer, fromDate As Date, _
                                         toDate As Date, currentPath As String, _
                                         ByRef resultText As [String]) As Boolean
        Dim invCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim _DocPath As String = ""
        Dim lstDocument As New List(Of Document)
        Dim tbSetting As New DataTable
        Dim tbPLV As New DataTable
        Dim strCond As String = ""

        Dim FS As FileStream
        Dim sw As StreamWriter

        Dim i As Integer
        Dim InvRef As String = ""
        Dim strFilter As String = ""
        Dim PVTarr() As DataRow

        Try
            tbSetting = GetShop(objDB, objCnn, shopID, "25", fromDate, toDate)
            ' Only non-shop product levels are loaded, so the lookup below tests whether the
            ' source inventory is a non-shop level.
            tbPLV = objDB.List("SELECT * FROM productlevel WHERE isShop=0", objCnn)

            If tbSetting.Rows.Count > 0 Then
                For d As Integer = 0 To tbSetting.Rows.Count - 1
                    lstDocument = GetDocument(objDB, objCnn, tbSetting.Rows(d)("ShopID"), "25", fromDate, toDate, strCond)

                    If lstDocument.Count > 0 Then

                        _DocPath = "MVT" & GetShopInfo(objDB, objCnn, tbSetting.Rows(d)("ShopID")) & Date.Now.ToString("yyyyMMdd", invCulture)

                        FS = New System.IO.FileStream(currentPath & _DocPath & ".txt", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Write)
                        sw = New StreamWriter(FS)

                        'Write string to file
                        For i = 0 To lstDocument.Count - 1
                            ' Documents without details are skipped before the lookup, so they
                            ' produce no lines under either code.
                            If lstDocument(i).DocumentDetails.Count > 0 Then
                                strFilter = "productlevelCode='" & lstDocument(i).FromInvCode & "'"
                                PVTarr = tbPLV.Select(strFilter)
                                ' True when at least one non-shop level has FromInvCode as its
                                ' code; this selects code 8 instead of 2.
                                If PVTarr.GetUpperBound(0) >= 0 Then

                                    InvRef = GetInvoiceRef(objDB, objCnn, lstDocument(i).DocIDRefShopID, lstDocument(i).DocumentIDRef, DocumentTypeName.TransferOrder)
                                    For j As Integer = 0 To lstDocument(i).DocumentDetails.Count - 1
                                        ' TransferSmallAmount 10 and UnitSmallAmount 7 give
                                        ' "3.000". If more was received than transferred, the
                                        ' value is negative, for example 5 and 7 give "-2.000".
                                        sw.Write(lstDocument(i).ShopCode.ToString() &
                                                 vbTab & "8" & vbTab & lstDocument(i).DocumentNumber.ToString() & vbTab & lstDocument(i).DocumentDetails(j).ProductCode.ToString() & vbTab & lstDocument(i).DocumentDate.ToString("yyyyMMdd", invCulture) &
                                                  vbTab & Format(lstDocument(i).DocumentDetails(j).TransferSmallAmount - lstDocument(i).DocumentDetails(j).UnitSmallAmount, "###0.000").ToString() & vbTab & lstDocument(i).FromInvCode.ToString() & vbTab & vbTab & vbTab & vbCrLf)
                                    Next
                                Else
                                    ' Same layout as the branch above with movement code 2; only
                                    ' the second column differs.
                                    For j As Integer = 0 To lstDocument(i).DocumentDetails.Count - 1
                                        sw.Write(lstDocument(i).ShopCode.ToString() &
                                                 vbTab & "2" & vbTab & lstDocument(i).DocumentNumber.ToString() & vbTab & lstDocument(i).DocumentDetails(j).ProductCode.ToString() & vbTab & lstDocument(i).DocumentDate.ToString("yyyyMMdd", invCulture) &
                                                  vbTab & Format(lstDocument(i).DocumentDetails(j).TransferSmallAmount - lstDocument(i).DocumentDetails(j).UnitSmallAmount, "###0.000").ToString() & vbTab & lstDocument(i).FromInvCode.ToString() & vbTab & vbTab & vbTab & vbCrLf)
                                    Next
                                End If
                            End If
                        Next
                        sw.Close()
                        ' As in the other exports, the shop's strCond runs only after its file is
                        ' closed.
                        objDB.sqlExecute(strCond, objCnn)
                    End If
                Next

            Else

            End If
            Return True
        Catch exp As Exception
            resultText = exp.ToString()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Exports type-39 documents as movement code 1 for every document with details, with no
    ''' product-level filter. After the quantity come an empty field, the unit price, ProductAmount
    ''' and the unit name.
    ''' </summary>
    Public Shared Function DirectReceiveOrder(objDB As POSControl.CDBUtil, objCnn As MySqlConnection, _
                                         shopID As Integer, fromDate As Date, _
                                         toDate As Date, currentPath As String, _
                                         ByRef resultText As [String]) As Boolean
        Dim invCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim _DocPath As String = ""
        Dim lstDocument As New List(Of Document)
        Dim tbSetting As New DataTable
        Dim strCond As String = ""

        Dim FS As FileStream
        Dim sw As StreamWriter

        Dim i As Integer

        Try
            tbSetting = GetShop(objDB, objCnn, shopID, "39", fromDate, toDate)

            ' No shops means no file and a True result.
            If tbSetting.Rows.Count > 0 Then
                For d As Integer = 0 To tbSetting.Rows.Count - 1
                    lstDocument = GetDocument(objDB, objCnn, tbSetting.Rows(d)("ShopID"), "39", fromDate, toDate, strCond)

                    If lstDocument.Count > 0 Then

                        _DocPath = "MVT" & GetShopInfo(objDB, objCnn, tbSetting.Rows(d)("ShopID")) & Date.Now.ToString("yyyyMMdd", invCulture)

                        FS = New System.IO.FileStream(currentPath & _DocPath & ".txt", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Write)
                        sw = New StreamWriter(FS)

                        'Write string to file
                        For i = 0 To lstDocument.Count - 1
                            ' Documents with an empty detail list add nothing to the file, though
                            ' the file is still opened for the shop.
                            If lstDocument(i).DocumentDetails.Count > 0 Then
                                For j As Integer = 0 To lstDocument(i).DocumentDetails.Count - 1
                                    ' Price uses "###0.00", so 45 becomes "45.00". ProductAmount
                                    ' uses "###0.000", so 3 becomes "3.000"; UnitName closes the
                                    ' line in place of trailing empty fields.
                                    sw.Write(lstDocument(i).ShopCode.ToString() &
                                                 vbTab & "1" & vbTab & lstDocument(i).DocumentNumber.ToString() & vbTab & lstDocument(i).DocumentDetails(j).ProductCode.ToString() & vbTab & lstDocument(i).DocumentDate.ToString("yyyyMMdd", invCulture) &
                                                  vbTab & Format(lstDocument(i).DocumentDetails(j).UnitSmallAmount, "###0.000").ToString() & vbTab & vbTab & Format(lstDocument(i).DocumentDetails(j).ProductPricePerUnit, "###0.00").ToString() & vbTab & Format(lstDocument(i).DocumentDetails(j).ProductAmount, "###0.000").ToString() & vbTab & _
                                                  lstDocument(i).DocumentDetails(j).UnitName.ToString() & vbCrLf)
                                Next
                            End If
                        Next
                        sw.Close()
                        ' Executed once per shop, after all of that shop's documents are written.
                        objDB.sqlExecute(strCond, objCnn)
                    End If
                Next

            Else

            End If
            Return True
        Catch exp As Exception
            resultText = exp.ToString()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Exports documents of types 7, 24, 30 and 57 as movement code 7. The quantity is
    ''' ProductDiscount minus ProductAmount, followed by two empty fields, UnitSmallAmount and the
    ''' unit name.
    ''' </summary>
    Public Shared Function CountStock(objDB As POSControl.CDBUtil, objCnn As MySqlConnection, _
                                         shopID As Integer, fromDate As Date, _
                                         toDate As Date, currentPath As String, _
                                         ByRef resultText As [String]) As Boolean
        Dim invCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim _DocPath As String = ""
        Dim lstDocument As New List(Of Document)
        Dim tbSetting As New DataTable
        Dim strCond As String = ""

        Dim FS As FileStream
        Dim sw As StreamWriter

        Dim i As Integer

        Try
            ' The type codes are passed as one comma-separated string, the same string that
            ' GetDocument receives below.
            tbSetting = GetShop(objDB, objCnn, shopID, "7,24,30,57", fromDate, toDate)

            If tbSetting.Rows.Count > 0 Then
                For d As Integer = 0 To tbSetting.Rows.Count - 1
                    lstDocument = GetDocument(objDB, objCnn, tbSetting.Rows(d)("ShopID"), "7,24,30,57", fromDate, toDate, strCond)

                    If lstDocument.Count > 0 Then

                        _DocPath = "MVT" & GetShopInfo(objDB, objCnn, tbSetting.Rows(d)("ShopID")) & Date.Now.ToString("yyyyMMdd", invCulture)

                        FS = New System.IO.FileStream(currentPath & _DocPath & ".txt", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Write)
                        sw = New StreamWriter(FS)

                        'Write string to file
                        For i = 0 To lstDocument.Count - 1
                            If lstDocument(i).DocumentDetails.Count > 0 Then
                                For j As Integer = 0 To lstDocument(i).DocumentDetails.Count - 1
                                    ' ProductDiscount 8 and ProductAmount 10 give "-2.000"; the
                                    ' sign is kept, and unlike CountStockForExpense, zero and
                                    ' negative rows are written too.
                                    sw.Write(lstDocument(i).ShopCode.ToString() &
                                                 vbTab & "7" & vbTab & lstDocument(i).DocumentNumber.ToString() & vbTab & lstDocument(i).DocumentDetails(j).ProductCode.ToString() & vbTab & lstDocument(i).DocumentDate.ToString("yyyyMMdd", invCulture) &
                                                  vbTab & Format(lstDocument(i).DocumentDetails(j).ProductDiscount - lstDocument(i).DocumentDetails(j).ProductAmount, "###0.000").ToString() & vbTab & vbTab & vbTab & Format(lstDocument(i).DocumentDetails(j).UnitSmallAmount, "###0.000").ToString() & vbTab & _
                                                  lstDocument(i).DocumentDetails(j).UnitName & vbCrLf)
                                Next
                            End If
                        Next
                        sw.Close()
                        ' The shop's strCond runs after the file is closed, as in the other
                        ' exports.
                        objDB.sqlExecute(strCond, objCnn)
                    End If
                Next

            Else

            End If
            Return True
        Catch exp As Exception
            resultText = exp.ToString()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Exports type-30 documents as movement code 6, writing only detail rows where ProductDiscount
    ''' minus ProductAmount is positive. GetDocument gets an extra True argument here. Type 30 is
    ''' also one of CountStock's codes.
    ''' </summary>
    Public Shared Function CountStockForExpense(objDB As POSControl.CDBUtil, objCnn As MySqlConnection, _
                                         shopID As Integer, fromDate As Date, _
                                         toDate As Date, currentPath As String, _
                                         ByRef resultText As [String]) As Boolean
        Dim invCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim _DocPath As String = ""
        Dim lstDocument As New List(Of Document)
        Dim tbSetting As New DataTable
        Dim strCond As String = ""

        Dim FS As FileStream
        Dim sw As StreamWriter

        Dim i As Integer

        Try
            tbSetting = GetShop(objDB, objCnn, shopID, "30", fromDate, toDate)

            If tbSetting.Rows.Count > 0 Then
                For d As Integer = 0 To tbSetting.Rows.Count - 1
                    ' The trailing True is the only call in this file that passes an eighth
                    ' argument to GetDocument.
                    lstDocument = GetDocument(objDB, objCnn, tbSetting.Rows(d)("ShopID"), "30", fromDate, toDate, strCond, True)

                    If lstDocument.Count > 0 Then

                        _DocPath = "MVT" & GetShopInfo(objDB, objCnn, tbSetting.Rows(d)("ShopID")) & Date.Now.ToString("yyyyMMdd", invCulture)

                        ' The file is opened once a shop has documents, even if no detail row
                        ' later passes the positive-difference test, so an empty file can be
                        ' created.
                        FS = New System.IO.FileStream(currentPath & _DocPath & ".txt", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Write)
                        sw = New StreamWriter(FS)

                        'Write string to file
                        For i = 0 To lstDocument.Count - 1
                            If lstDocument(i).DocumentDetails.Count > 0 Then
                                For j As Integer = 0 To lstDocument(i).DocumentDetails.Count - 1
                                    ' ProductDiscount 12 and ProductAmount 10 give 2 and are
                                    ' written as "2.000"; equal values give 0 and are skipped, as
                                    ' are negative differences.
                                    If lstDocument(i).DocumentDetails(j).ProductDiscount - lstDocument(i).DocumentDetails(j).ProductAmount > 0 Then
                                        sw.Write(lstDocument(i).ShopCode.ToString() &
                                                     vbTab & "6" & vbTab & lstDocument(i).DocumentNumber.ToString() & vbTab & lstDocument(i).DocumentDetails(j).ProductCode.ToString() & vbTab & lstDocument(i).DocumentDate.ToString("yyyyMMdd", invCulture) &
                                                      vbTab & Format(lstDocument(i).DocumentDetails(j).ProductDiscount - lstDocument(i).DocumentDetails(j).ProductAmount, "###0.000").ToString() & vbTab & vbTab & vbTab & Format(lstDocument(i).DocumentDetails(j).UnitSmallAmount, "###0.000").ToString() & vbTab & _
                                                      lstDocument(i).DocumentDetails(j).UnitName & vbCrLf)
                                    End If
                                Next
                            End If
                        Next
                        ' Unlike the other exports, no strCond is executed after closing, so this
                        ' function makes no database change through it.
                        sw.Close()
                    End If
                Next

            Else

            End If
            Return True
        Catch exp As Exception
            resultText = exp.ToString()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Exports type-101 documents as movement code 5 for every detail row, with no product-level
    ''' filter. Each line holds UnitSmallAmount and four empty fields after the date.
    ''' </summary>
    Public Shared Function WasteRowMaterial(objDB As POSControl.CDBUtil, objCnn As MySqlConnection, _
                                             shopID As Integer, fromDate As Date, _
                                             toDate As Date, currentPath As String, _
                                             ByRef resultText As [String]) As Boolean
        Dim invCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim _DocPath As String = ""
        Dim lstDocument As New List(Of Document)
        Dim tbSetting As New DataTable
        Dim strCond As String = ""

        Dim FS As FileStream
        Dim sw As StreamWriter

        Dim i As Integer

        Try
            ' GetShop receives the same type code, 101, that GetDocument uses below.
            tbSetting = GetShop(objDB, objCnn, shopID, "101", fromDate, toDate)

            If tbSetting.Rows.Count > 0 Then
                For d As Integer = 0 To tbSetting.Rows.Count - 1
                    lstDocument = GetDocument(objDB, objCnn, tbSetting.Rows(d)("ShopID"), "101", fromDate, toDate, strCond)

                    If lstDocument.Count > 0 Then

                        _DocPath = "MVT" & GetShopInfo(objDB, objCnn, tbSetting.Rows(d)("ShopID")) & Date.Now.ToString("yyyyMMdd", invCulture)

                        FS = New System.IO.FileStream(currentPath & _DocPath & ".txt", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Write)
                        sw = New StreamWriter(FS)

                        'Write string to file
                        For i = 0 To lstDocument.Count - 1
                            ' Only the document detail count is checked; there is no per-row
                            ' quantity test, so zero quantities are written as "0.000".
                            If lstDocument(i).DocumentDetails.Count > 0 Then
                                For j As Integer = 0 To lstDocument(i).DocumentDetails.Count - 1
                                    sw.Write(lstDocument(i).ShopCode.ToString() &
                                               vbTab & "5" & vbTab & lstDocument(i).DocumentNumber.ToString() & vbTab & lstDocument(i).DocumentDetails(j).ProductCode.ToString() & vbTab & lstDocument(i).DocumentDate.ToString("yyyyMMdd", invCulture) &
                                                vbTab & Format(lstDocument(i).DocumentDetails(j).UnitSmallAmount, "###0.000").ToString() & vbTab & vbTab & vbTab & vbTab & vbCrLf)
                                Next
                            End If
                        Next
                        sw.Close()
                        ' The shop's strCond runs after its file is closed, the same order as in
                        ' the other exports.
                        objDB.sqlExecute(strCond, objCnn)
                    End If
                Next

            Else

            End If
            Return True
        Catch exp As Exception
            ' On failure, the exception text is returned and any shops left in the loop are not
            ' exported.
            resultText = exp.ToString()
            Return False
        End Try

    End Function

End Class

' Resets and reads the ERP export state of stock documents and builds the document and receipt
' numbers used in the export. ResetBatchExportDocument clears the SAP reporting tables for a date
' range and sets the export flag on documents back to 0. GetShop then lists the shops whose
' finished documents are still unexported. GetDocument turns rows of the SAP views into Document
' objects. It resolves shop codes through GetShopInfo and numbers through GetDocumentNumber, which
' reads the header text from GetDocumentType. GetDocument never marks anything as exported itself:
' it returns the "alreadyexporttoerp=1" statements, and the caller must run them once the export
' succeeds.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Globalization

Imports CLRUtility.Utilitys

Imports POSMySQL.POSControl

Partial Public Class Export

#Region "Batch Export Functions"

#Region "Reset Document from ERP"

    ''' <summary>
    ''' Runs five statements one after another on the given connection, with both dates inclusive.
    ''' If one throws, the later statements are not run, resultText receives the full exception text
    ''' and the result is False. On success resultText is left as the caller passed it.
    ''' </summary>
    Public Shared Function ResetBatchExportDocument(ByVal objDB As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer, ByVal fromDate As Date, ByVal toDate As Date, ByRef resultText As String) As Boolean
        Dim sqlStr As String = ""
        Dim strWhere As String = ""
        ' -1 means all shops. Any other value, including 0, adds an exact shop filter to every
        ' statement below.
        If shopID <> -1 Then
            strWhere = strWhere & " and shopid=" & shopID
        End If
        Try
            sqlStr = "delete from sap_mappingfinishwate where saledate>=" & FormatDate(fromDate) & " and saledate<=" & FormatDate(toDate) & strWhere & " ;"
            objDB.sqlExecute(sqlStr, objCnn)

            sqlStr = "delete from sap_reportfinishwate where saledate>=" & FormatDate(fromDate) & " and saledate<=" & FormatDate(toDate) & strWhere & " ;"
            objDB.sqlExecute(sqlStr, objCnn)

            sqlStr = "delete from sap_mappingsalebyproduct where saledate>=" & FormatDate(fromDate) & " and saledate<=" & FormatDate(toDate) & strWhere & " ;"
            objDB.sqlExecute(sqlStr, objCnn)

            sqlStr = "delete from sap_salereportproductbydate where saledate>=" & FormatDate(fromDate) & " and saledate<=" & FormatDate(toDate) & strWhere & " ;"
            objDB.sqlExecute(sqlStr, objCnn)

            ' The flag is cleared after the report tables are emptied. GetShop only picks
            ' documents with AlreadyExportToERP=0, so these documents become eligible for export
            ' again.
            sqlStr = "update document set alreadyexporttoerp=0 where documentdate>=" & FormatDate(fromDate) & " and documentdate<=" & FormatDate(toDate) & strWhere & " ;"
            objDB.sqlExecute(sqlStr, objCnn)

            Return True
        Catch ex As Exception
            resultText = ex.ToString()
            Return False
        End Try
    End Function

#End Region

#Region "Private Function"

    ''' <summary>
    ''' documentTypeID is placed as-is inside in(...), so it may hold a list such as "7,24". Only
    ''' the exact string "25" switches to the receive-variance view, so "25,30" still reads
    ''' sap_document. Shop 1 is always excluded. Each view row becomes its own Document holding a
    ''' single DocumentDetail, so a document with several lines gives several Document objects with
    ''' the same number. strSQLUpdate is an empty string when no rows match.
    ''' </summary>
    Private Shared Function GetDocument(ByVal objDB As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer, ByVal documentTypeID As String, ByVal fromDate As Date, ByVal toDate As Date, ByRef strSQLUpdate As String) As List(Of Document)
        Dim resultCollection As List(Of Document) = New List(Of Document)
        Dim resultTable As New Data.DataTable
        Dim summaryTable As New Data.DataTable
        Dim tmpTable As New Data.DataTable
        Dim dStr As String = ""
        Dim SQL As String
        Dim i As Integer
        Dim tmpDoc As Document
        Dim tmpDetail As DocumentDetail
        Dim tmpListDetail As List(Of DocumentDetail)
        ' Both dates must differ from the default Date value, or no date condition is added at
        ' all. Example: passing Nothing for toDate alone reads every date.
        If fromDate <> Nothing And toDate <> Nothing Then
            dStr = dStr & " And DocumentDate>=" & FormatDate(fromDate) & " And DocumentDate<=" & FormatDate(toDate)
        End If
        If shopID <> -1 Then
            dStr &= " And ShopID=" & shopID
        End If
        If documentTypeID = "25" Then
            SQL = "select * from sap_documentreceivevariance where ShopID <> 1 and  documenttypeid in(" & documentTypeID & ")" & dStr
        Else
            SQL = "select * from sap_document where ShopID <> 1 and  documenttypeid in(" & documentTypeID & ")" & dStr
        End If
        resultTable = objDB.List(SQL, objCnn)
        Dim strBuilder As New StringBuilder
        If resultTable.Rows.Count > 0 Then
            For i = 0 To resultTable.Rows.Count - 1
                tmpListDetail = New List(Of DocumentDetail)
                tmpDoc = New Document()
                ' Each row runs GetShopInfo three times and GetDocumentNumber once.
                ' GetDocumentNumber itself runs two queries, so the work grows with the number of
                ' rows.
                tmpDoc.ShopCode = GetShopInfo(objDB, objCnn, CInt(resultTable.Rows(i)("ShopID")))
                tmpDoc.DocumentTypeID = CInt(resultTable.Rows(i)("DocumentTypeID"))
                ' The row's DocumentYear value is passed in the YearType position and LangID is
                ' fixed at 1. GetDocumentNumber adds 543 only when that value equals 1.
                tmpDoc.DocumentNumber = GetDocumentNumber(objDB, objCnn, CInt(resultTable.Rows(i)("ShopID")), CInt(resultTable.Rows(i)("DocumentTypeID")), CInt(resultTable.Rows(i)("DocumentID")), 1, CInt(resultTable.Rows(i)("DocumentYear")))
                tmpDoc.DocumentDate = CDate(resultTable.Rows(i)("DocumentDate"))
                If Not IsDBNull(resultTable.Rows(i)("InvoiceRef")) Then
                    tmpDoc.InvoiceRef = CStr(resultTable.Rows(i)("InvoiceRef"))
                Else
                    tmpDoc.InvoiceRef = ""
                End If

                tmpDoc.ToInvCode = GetShopInfo(objDB, objCnn, CInt(resultTable.Rows(i)("ToInvID")))
                tmpDoc.FromInvCode = GetShopInfo(objDB, objCnn, CInt(resultTable.Rows(i)("FromInvID")))
                ' A null Remark leaves the Document's own default, while a null InvoiceRef above
                ' becomes "".
                If Not IsDBNull(resultTable.Rows(i)("Remark")) Then
                    tmpDoc.Remark = CStr(resultTable.Rows(i)("Remark"))
                End If
                tmpDoc.VATPercent = CDec(resultTable.Rows(i)("VATPercent"))

                ' Except UnitName, the detail columns are converted without null checks. A DBNull
                ' in any of them throws an InvalidCastException and ends the whole call with no
                ' list returned.
                tmpDetail = New DocumentDetail()


                tmpDetail.ProductID = CInt(resultTable.Rows(i)("ProductID"))
                tmpDetail.ProductCode = CStr(resultTable.Rows(i)("ProductCode"))
                tmpDetail.ProductUnit = CInt(resultTable.Rows(i)("ProductUnit"))
                tmpDetail.ProductAmount = CDec(resultTable.Rows(i)("ProductAmount"))
                tmpDetail.ProductDiscount = CDec(resultTable.Rows(i)("ProductDiscount"))
                tmpDetail.ProductTax = CDec(resultTable.Rows(i)("ProductTax"))
                tmpDetail.ProductPricePerUnit = CDec(resultTable.Rows(i)("ProductPricePerUnit"))
                tmpDetail.ProductTaxType = CInt(resultTable.Rows(i)("ProductTaxType"))
                tmpDetail.ProductDiscount = CDec(resultTable.Rows(i)("productdiscount"))
                If Not IsDBNull(resultTable.Rows(i)("UnitName")) Then
                    tmpDetail.UnitName = CStr(resultTable.Rows(i)("UnitName"))
                End If

                tmpDetail.UnitSmallAmount = CDec(resultTable.Rows(i)("UnitSmallAmount"))
                tmpDetail.RequestSmallAmount = CDec(resultTable.Rows(i)("RequestSmallAmount"))
                tmpDetail.PrepareSmallAmount = CDec(resultTable.Rows(i)("PrepareSmallAmount"))
                tmpDetail.TransferSmallAmount = CDec(resultTable.Rows(i)("TransferSmallAmount"))
                tmpDetail.ROSmallAmount = CDec(resultTable.Rows(i)("ROSmallAmount"))


                tmpDetail.UnitID = CInt(resultTable.Rows(i)("UnitID"))
                tmpDetail.ProductNetPrice = CDec(resultTable.Rows(i)("ProductNetPrice"))
                tmpListDetail.Add(tmpDetail)
                tmpDoc.DocumentDetails = tmpListDetail
                resultCollection.Add(tmpDoc)
                ' The statement is keyed on documentid and shopid and is added once per row.
                ' Example: two detail rows of document 15 in shop 3 produce two identical
                ' statements, which is harmless because each one sets the same constant.
                strBuilder.Append("update document set alreadyexporttoerp=1 where documentid=" & resultTable.Rows(i)("documentid") & " and shopid=" & resultTable.Rows(i)("shopid") & ";")
            Next
        End If

        strSQLUpdate = strBuilder.ToString

        Return resultCollection
    End Function


    ''' <summary>
    ''' Behaves like the overload above, except for documentTypeID "30" with countForExpense True.
    ''' In that case it reads the count-stock-for-expense view instead.
    ''' </summary>
    Private Shared Function GetDocument(ByVal objDB As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer, ByVal documentTypeID As String, ByVal fromDate As Date, ByVal toDate As Date, ByRef strSQLUpdate As String, ByVal countForExpense As Boolean) As List(Of Document)
        Dim resultCollection As List(Of Document) = New List(Of Document)
        Dim resultTable As New Data.DataTable
        Dim summaryTable As New Data.DataTable
        Dim tmpTable As New Data.DataTable
        Dim dStr As String = ""
        Dim SQL As String
        Dim i As Integer
        Dim tmpDoc As Document
        Dim tmpDetail As DocumentDetail
        Dim tmpListDetail As List(Of DocumentDetail)
        If fromDate <> Nothing And toDate <> Nothing Then
            dStr = dStr & " And DocumentDate>=" & FormatDate(fromDate) & " And DocumentDate<=" & FormatDate(toDate)
        End If
        If shopID <> -1 Then
            dStr &= " And ShopID=" & shopID
        End If
        If documentTypeID = "25" Then
            SQL = "select * from sap_documentreceivevariance where ShopID <> 1 and  documenttypeid in(" & documentTypeID & ")" & dStr
        ElseIf documentTypeID = "30" Then
            If countForExpense = True Then
                ' No documenttypeid condition is applied to this view; only the shop-1 exclusion
                ' and the date and shop filters apply.
                SQL = "select * from sap_countstockforexpense where ShopID <> 1 " & dStr
            Else
                SQL = "select * from sap_document where ShopID <> 1 and  documenttypeid in(" & documentTypeID & ")" & dStr
            End If

        Else
            SQL = "select * from sap_document where ShopID <> 1 and  documenttypeid in(" & documentTypeID & ")" & dStr
        End If
        resultTable = objDB.List(SQL, objCnn)
        Dim strBuilder As New StringBuilder
        If resultTable.Rows.Count > 0 Then
            For i = 0 To resultTable.Rows.Count - 1
                tmpListDetail = New List(Of DocumentDetail)
                tmpDoc = New Document()
                tmpDoc.ShopCode = GetShopInfo(objDB, objCnn, CInt(resultTable.Rows(i)("ShopID")))
                tmpDoc.DocumentTypeID = CInt(resultTable.Rows(i)("DocumentTypeID"))
                tmpDoc.DocumentNumber = GetDocumentNumber(objDB, objCnn, CInt(resultTable.Rows(i)("ShopID")), CInt(resultTable.Rows(i)("DocumentTypeID")), CInt(resultTable.Rows(i)("DocumentID")), 1, CInt(resultTable.Rows(i)("DocumentYear")))
                tmpDoc.DocumentDate = CDate(resultTable.Rows(i)("DocumentDate"))
                If Not IsDBNull(resultTable.Rows(i)("InvoiceRef")) Then
                    tmpDoc.InvoiceRef = CStr(resultTable.Rows(i)("InvoiceRef"))
                Else
                    tmpDoc.InvoiceRef = ""
                End If

                tmpDoc.ToInvCode = GetShopInfo(objDB, objCnn, CInt(resultTable.Rows(i)("ToInvID")))
                tmpDoc.FromInvCode = GetShopInfo(objDB, objCnn, CInt(resultTable.Rows(i)("FromInvID")))
                If Not IsDBNull(resultTable.Rows(i)("Remark")) Then
                    tmpDoc.Remark = CStr(resultTable.Rows(i)("Remark"))
                End If
                tmpDoc.VATPercent = CDec(resultTable.Rows(i)("VATPercent"))

                tmpDetail = New DocumentDetail()

                tmpDetail.ProductID = CInt(resultTable.Rows(i)("ProductID"))
                tmpDetail.ProductCode = CStr(resultTable.Rows(i)("ProductCode"))
                tmpDetail.ProductUnit = CInt(resultTable.Rows(i)("ProductUnit"))
                tmpDetail.ProductAmount = CDec(resultTable.Rows(i)("ProductAmount"))
                tmpDetail.ProductDiscount = CDec(resultTable.Rows(i)("ProductDiscount"))
                tmpDetail.ProductTax = CDec(resultTable.Rows(i)("ProductTax"))
                tmpDetail.ProductPricePerUnit = CDec(resultTable.Rows(i)("ProductPricePerUnit"))
                tmpDetail.ProductTaxType = CInt(resultTable.Rows(i)("ProductTaxType"))
                tmpDetail.ProductDiscount = CDec(resultTable.Rows(i)("productdiscount"))
                If Not IsDBNull(resultTable.Rows(i)("UnitName")) Then
                    tmpDetail.UnitName = CStr(resultTable.Rows(i)("UnitName"))
                End If

                tmpDetail.UnitSmallAmount = CDec(resultTable.Rows(i)("UnitSmallAmount"))
                tmpDetail.RequestSmallAmount = CDec(resultTable.Rows(i)("RequestSmallAmount"))
                tmpDetail.PrepareSmallAmount = CDec(resultTable.Rows(i)("PrepareSmallAmount"))
                tmpDetail.TransferSmallAmount = CDec(resultTable.Rows(i)("TransferSmallAmount"))
                tmpDetail.ROSmallAmount = CDec(resultTable.Rows(i)("ROSmallAmount"))


                tmpDetail.UnitID = CInt(resultTable.Rows(i)("UnitID"))
                tmpDetail.ProductNetPrice = CDec(resultTable.Rows(i)("ProductNetPrice"))
                tmpListDetail.Add(tmpDetail)
                tmpDoc.DocumentDetails = tmpListDetail
                resultCollection.Add(tmpDoc)
                strBuilder.Append("update document set alreadyexporttoerp=1 where documentid=" & resultTable.Rows(i)("documentid") & " and shopid=" & resultTable.Rows(i)("shopid") & ";")
            Next
        End If

        strSQLUpdate = strBuilder.ToString

        Return resultCollection
    End Function

    ''' <summary>
    ''' Builds header + two-digit month + last two year digits + "/" + a six-digit sequence. The
    ''' header comes from the first row GetDocumentType returns, so a missing DocumentType row makes
    ''' Rows(0) throw. DocumentID 0 predicts the next number for the current month. Any other ID
    ''' formats the stored document.
    ''' </summary>
    Private Shared Function GetDocumentNumber(ByVal objDB As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal ShopID As Integer, ByVal DocumentTypeID As Integer, ByVal DocumentID As Integer, ByVal LangID As Integer, ByVal YearType As Integer) As String
        ' Adding 1000000 and keeping the last six characters pads the sequence with zeros.
        ' Example: 1000001 gives "000001". A sequence above 999999 loses its leading digits.
        Dim Num As Integer = 1000001
        Dim CultureInf = System.Globalization.CultureInfo.InvariantCulture()
        Dim dtDocType As New DataTable
        dtDocType = GetDocumentType(objDB, objCnn, ShopID, DocumentTypeID, LangID)

        Dim dtDoc As New DataTable
        Dim DocNumber As String
        Dim DocYear As Integer, DocMonth As String

        If DocumentID = 0 Then
            ' A MAX aggregate always returns one row, and that row is NULL when nothing matches.
            ' So IsNumeric fails, Num stays at 1000001 and the next number ends in "000001".
            dtDoc = objDB.List("SELECT MAX(DocumentNumber) AS MaxNumber FROM Document WHERE DocumentTypeID=" & DocumentTypeID.ToString() & " AND ShopID=" & ShopID.ToString() & " AND DocumentYear=" & Date.Now.ToString("yyyy", CultureInf) & " AND DocumentMonth=" & Date.Now.Month.ToString, objCnn)
            ' Example: a current maximum of 41 gives 41 + 1 + 1000000 = 1000042, which yields
            ' "000042".
            If IsNumeric(dtDoc.Rows(0)("MaxNumber")) Then Num = dtDoc.Rows(0)("MaxNumber") + 1 + 1000000
            DocYear = CInt(Date.Now.ToString("yyyy", CultureInf))
            If YearType = 1 Then DocYear = DocYear + 543
            If dtDoc.Rows.Count > 0 Then
                ' As for an existing document, the year takes its last two digits. YearType 1
                ' adds 543 first; for example, 2024 becomes 2567 and gives "67".
                DocNumber = dtDocType.Rows(0)("DocumentTypeHeader") + Date.Now.ToString("MM") + Right(DocYear.ToString, 2) + "/" + Right(Num.ToString, 6)
            Else
                DocNumber = ""
            End If

        Else
            ' Reads the stored number, period and date of one existing document of this shop.
            ' DocumentTypeID is not used in this filter.
            dtDoc = objDB.List("SELECT DocumentNumber AS MaxNumber,DocumentYear,DocumentMonth,DocumentDate  FROM Document WHERE DocumentID=" & DocumentID.ToString() & " AND ShopID=" & ShopID.ToString(), objCnn)
            If dtDoc.Rows.Count > 0 Then
                If IsNumeric(dtDoc.Rows(0)("MaxNumber")) Then Num = dtDoc.Rows(0)("MaxNumber") + 1000000
                DocYear = dtDoc.Rows(0)("DocumentYear")
                ' Pads single-digit months. Example: 3 becomes "03", while 11 stays "11".
                If dtDoc.Rows(0)("DocumentMonth") < 10 Then
                    DocMonth = "0" + dtDoc.Rows(0)("DocumentMonth").ToString
                Else
                    DocMonth = dtDoc.Rows(0)("DocumentMonth").ToString
                End If

                If YearType = 1 Then DocYear = DocYear + 543

                ' For types 7, 24 and 30 the sequence is the day of DocumentDate, not the stored
                ' number. Example: the 5th gives 1000005, which yields "000005". For other types a
                ' stored number of 123 yields "000123".
                Select Case DocumentTypeID
                    Case 7, 24, 30
                        Dim TmpDate As Date = dtDoc.Rows(0)("DocumentDate")
                        Num = TmpDate.Day + 1000000
                        DocNumber = dtDocType.Rows(0)("DocumentTypeHeader") + DocMonth + Right(DocYear.ToString, 2) + "/" + Right(Num.ToString, 6)
                    Case Else
                        DocNumber = dtDocType.Rows(0)("DocumentTypeHeader") + DocMonth + Right(DocYear.ToString, 2) + "/" + Right(Num.ToString, 6)
                End Select
            Else
                ' An unknown DocumentID for this shop yields an empty number rather than an
                ' exception.
                DocNumber = ""
            End If

        End If

        Return DocNumber
    End Function

    ''' <summary>
    ''' Concatenates xCode, shopCode, month and two-digit year under the invariant culture, then
    ''' receiptID left-padded to at least four digits. Example: "R", "S01", 9 Mar 2024 and ID 7 give
    ''' "RS0103240007". IDs longer than four digits are kept whole, not truncated.
    ''' </summary>
    Private Shared Function GetReceiptNumber(ByVal objDB As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal xCode As String, ByVal shopCode As String, ByVal saleDate As Date, ByVal receiptID As Integer) As String
        Dim referentNo As String = ""
        Dim cultureInf = System.Globalization.CultureInfo.InvariantCulture()
        Dim posYear As String = saleDate.ToString("yy", cultureInf)
        Dim monthNo As String = saleDate.ToString("MM", cultureInf)
        Dim receipt As String = CStr(receiptID)
        referentNo = receiptID.ToString
        Dim tmpNumber As String = referentNo.ToString.PadLeft(4, "0")
        Dim receiptNo As String = xCode.ToString & shopCode.ToString & monthNo.ToString & posYear.ToString & tmpNumber.ToString
        Return receiptNo
    End Function

    ''' <summary>
    ''' Produces the same layout as the first GetReceiptNumber overload, but month and year are
    ''' formatted under the current culture. The year digits therefore follow that culture's
    ''' calendar.
    ''' </summary>
    Private Shared Function GetFullNumber(ByVal objDB As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal xCode As String, ByVal shopCode As String, ByVal saleDate As Date, ByVal receiptID As Integer) As String
        Dim referentNo As String = ""
        Dim cultureInf = System.Globalization.CultureInfo.InvariantCulture()
        Dim posYear As String = saleDate.ToString("yy")
        Dim monthNo As String = saleDate.ToString("MM")
        Dim receipt As String = CStr(receiptID)
        referentNo = receiptID.ToString
        Dim tmpNumber As String = referentNo.ToString.PadLeft(4, "0")
        Dim receiptNo As String = xCode.ToString & shopCode.ToString & monthNo.ToString & posYear.ToString & tmpNumber.ToString
        Return receiptNo
    End Function

    ''' <summary>
    ''' Formats a receipt in the same style as existing documents. Example: header "RC", 9 Mar 2024
    ''' and ID 58 give "RC0324/000058". shopID must convert with CInt, or the call throws before any
    ''' query runs.
    ''' </summary>
    Private Shared Function GetReceiptNumber(ByVal objDB As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As String, ByVal documentTypeID As Integer, ByVal saleDate As Date, ByVal receiptID As Integer, ByVal langID As Integer) As String
        Dim Num As Integer = 1000001
        Dim CultureInf = System.Globalization.CultureInfo.InvariantCulture()
        Dim dtDocType As New DataTable
        dtDocType = GetDocumentType(objDB, objCnn, CInt(shopID), documentTypeID, langID)

        Dim posYear As String = saleDate.ToString("yy", CultureInf)
        Dim monthNo As String = saleDate.ToString("MM", CultureInf)
        Dim receipt As String = CStr(receiptID)
        Num = receiptID + 1000000

        Dim receiptNo As String = dtDocType.Rows(0)("DocumentTypeHeader") + monthNo.ToString + Right(posYear.ToString, 2) + "/" + Right(Num.ToString, 6)
        Return receiptNo
    End Function

    ''' <summary>
    ''' Each filter is added only when its value is positive, so 0 or a negative value widens the
    ''' result. "0=0" lets every optional condition start with AND. Callers read only the first row,
    ''' ordered by DocumentTypeName.
    ''' </summary>
    Private Shared Function GetDocumentType(ByVal objDB As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal ShopID As Integer, ByVal DocumentTypeID As Integer, ByVal LangID As Integer) As DataTable
        Dim tmpStr As String = ""

        If DocumentTypeID > 0 And IsNumeric(DocumentTypeID) Then tmpStr += " AND DocumentTypeID=" + DocumentTypeID.ToString()
        If LangID > 0 And IsNumeric(LangID) Then tmpStr += " AND LangID=" + LangID.ToString()
        If ShopID > 0 And IsNumeric(ShopID) Then tmpStr += " AND ShopID=" + ShopID.ToString

        Dim strSQL As String = "SELECT * FROM DocumentType WHERE 0=0 " + tmpStr + " ORDER BY DocumentTypeName"
        Return objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns a fresh random GUID in its default hyphenated 36-character form.
    ''' </summary>
    Private Shared Function GetGUID() As String
        Dim tmp As String = Guid.NewGuid().ToString()
        Return tmp
    End Function

    ''' <summary>
    ''' Returns one row per shop that still has documents with status 2 not yet flagged as exported,
    ''' excluding shop 1. It uses the same type list, date rule and shop rule as GetDocument.
    ''' </summary>
    Private Shared Function GetShop(ByVal objDB As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer, ByVal documentTypeID As String, ByVal fromDate As Date, ByVal toDate As Date) As DataTable
        Dim resultTable As New Data.DataTable
        Dim tmpStr As String = ""
        Dim dStr As String = ""
        If fromDate <> Nothing And toDate <> Nothing Then
            dStr = dStr & " And DocumentDate>=" & FormatDate(fromDate) & " And DocumentDate<=" & FormatDate(toDate)
        End If
        If shopID <> -1 Then
            dStr &= " And ShopID=" & shopID
        End If
        tmpStr = "select distinct shopid from document where  ShopID <> 1 and  AlreadyExportToERP=0 And DocumentStatus=2 and documenttypeid in(" & documentTypeID & ")" & dStr
        resultTable = objDB.List(tmpStr, objCnn)
        Return resultTable
    End Function

    ''' <summary>
    ''' Returns "" when no matching document exists or its invoiceref is null. If several rows
    ''' match, the first one is used.
    ''' </summary>
    Private Shared Function GetInvoiceRef(ByVal objDB As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer, ByVal documentID As Integer, ByVal documentTypeID As Integer) As String
        Dim tmpTable As New Data.DataTable
        Dim tmpStr As String = ""
        Dim resultStr As String = ""

        tmpStr = "select invoiceref from document where documentid=" & documentID & " and shopid=" & shopID & " and documenttypeid=" & documentTypeID
        tmpTable = objDB.List(tmpStr, objCnn)
        If tmpTable.Rows.Count > 0 Then
            If Not IsDBNull(tmpTable.Rows(0)("invoiceref")) Then
                resultStr = tmpTable.Rows(0)("invoiceref")
            End If
        End If
        Return resultStr
    End Function

#End Region

#End Region

End Class

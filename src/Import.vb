' Creates stock documents in a MySQL database, either one at a time from supplied values or in
' bulk from pipe-delimited text files. All statements run through CDBUtil on the caller's
' connection and transaction. A new document takes its DocumentID from the per-shop counter in
' MaxDocumentID and its year, month and running number from the per-month counter in
' MaxDocumentNumber; when a counter row is missing or out of range, it is rebuilt from Document or
' DocumentBatch and written back. CreateAndApproveNewDocument ties these counters together. The
' two text-file importers stage lines in a timestamped MVTO table, call it, then add docdetail
' rows. Because counters are read and then updated, running one import in one transaction lets a
' rollback undo the counter changes along with the documents.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports System.Text
Imports CLRUtility.Utilitys
Imports System.IO
Public Class Import

    ''' <summary>
    ''' Reserves a DocumentID from the MaxDocumentID counter, inserts the Document row already
    ''' carrying its approver and approve date, then numbers it through InsertDocumentHeader;
    ''' newDocID is filled ByRef and also returned. createDate and approveDate are concatenated
    ''' unquoted, so they must arrive as ready SQL literals, such as the FormatDateTime results the
    ''' importers pass. documentNote and invoiceRef are placed between quotes as given, which is why
    ''' the importers escape them first.
    ''' </summary>
    Public Shared Function CreateAndApproveNewDocument(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByRef newDocID As Integer, ByVal docShopID As Integer, ByVal productLevelID As Integer, ByVal toInvID As Integer, ByVal fromInvID As Integer, ByVal docTypeID As Integer, ByVal docStatus As Integer, ByVal docDate As Date, ByVal docRefID As Integer, ByVal docRefShopID As Integer, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal documentNote As String, ByVal invoiceRef As String, ByVal createDate As String, ByVal createBy As Integer, ByVal approveDate As String, ByVal approveStaffID As Integer, ByVal addAtHeadOrBranch As Integer) As Integer
        ' addAtHeadOrBranch steers which ID range a shop other than 1 draws from, as traced in
        ' GetNewDocumentIDFromMaxDocumentID; the final 0 selects the Document counter rather than
        ' the DocumentBatch one.
        newDocID = GetNewDocumentIDFromMaxDocumentID(objDB, objCnn, objTrans, docShopID, addAtHeadOrBranch, 0)
        Dim sqlC As String
        sqlC = "Insert INTO Document(DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, " & _
                " ProductLevelID, ToInvID, FromInvID, " & _
                " DocumentIDRef, DocIDRefShopID, DocumentBatchID, DocumentBatchShopID, Remark,invoiceref, InputBy, InsertDate, " & _
                " ApproveBy, ApproveDate) " & _
                "VALUES (" & newDocID & ", " & docShopID & ", " & docTypeID & ", " & docStatus & "," & _
                FormatDate(docDate) & ", " & productLevelID & ", " & toInvID & ", " & fromInvID & ", " & _
                    docRefID & ", " & docRefShopID & ", " & docBatchID & ", " & docBatchShopID & ", " & _
                            "'" & documentNote & "','" & invoiceRef & "', " & createBy & ", " & createDate & ", " & _
                approveStaffID & ", " & approveDate & " ) "
        objDB.sqlExecute(sqlC, objCnn, objTrans)
        ' Must follow the insert, because it updates the row just written with DocumentYear,
        ' DocumentMonth and DocumentNumber.
        InsertDocumentHeader(objDB, objCnn, objTrans, newDocID, docShopID, docTypeID, docDate, 1, 2)
        Return newDocID
    End Function
    ''' <summary>
    ''' Builds one parenthesized VALUES tuple for InsertGroupOfDocumentDetail, with the values in
    ''' exactly the order of that method's column list, so the two must change together. The tuple
    ''' starts with docDetailID before docID, and materialUnitSmallID lands in ProductUnit. Numbers
    ''' are appended with Visual Basic's default string conversion, and selectUnitName is wrapped in
    ''' quotes as given.
    ''' </summary>
    Public Shared Function StringForAddNewDocumentDetail(ByVal docID As Integer,
                                                        ByVal docShopID As Integer,
                                                         ByVal docDetailID As Integer,
                                                        ByVal materialID As Integer,
                                                        ByVal materialAmount As Decimal,
                                                        ByVal percentDiscount As Decimal,
                                                        ByVal amountDiscount As Decimal,
                                                        ByVal pricePerUnit As Decimal,
                                                        ByVal markup As Decimal,
                                                        ByVal pricePerUnitBeforeMark As Decimal,
                                                        ByVal materialTax As Decimal,
                                                        ByVal taxType As Integer,
                                                        ByVal materialUnitSmallID As Integer,
                                                        ByVal selectUnitID As Integer,
                                                        ByVal selectUnitName As String,
                                                        ByVal unitSmallAmount As Decimal,
                                                        ByVal materialNetPrice As Decimal,
                                                        ByVal requestSmallAmount As Decimal,
                                                        ByVal prepareSmallAmount As Decimal,
                                                        ByVal transferSmallAmount As Decimal,
                                                        ByVal roSmallAmount As Decimal,
                                                        ByVal defaultForCompare As Integer) As String


        Return "(" & docDetailID & ", " & docID & ", " & docShopID & ", " & materialID & ", " &
                                    materialUnitSmallID & ", " & materialAmount & ", " & percentDiscount & ", " &
                                    amountDiscount & "," &
                                     pricePerUnit & "," &
                                     markup & ", " &
                                     pricePerUnitBeforeMark & ", " &
                                    materialTax & ", " & taxType & ", " & _
                                    selectUnitID & ", '" & selectUnitName & "', " & _
                                    unitSmallAmount & ", " & materialNetPrice & ", " & requestSmallAmount & ", " & _
                                    prepareSmallAmount & ", " & transferSmallAmount & ", " & _
                                    roSmallAmount & ", " & defaultForCompare & " )"
    End Function
    ''' <summary>
    ''' Inserts many detail rows in one statement. groupOfDocDetail is appended right after VALUES,
    ''' so it must be one or more StringForAddNewDocumentDetail tuples joined by commas, for example
    ''' "(1, 10, ...),(2, 10, ...)"; an empty group leaves nothing after VALUES and the statement
    ''' fails. Returns what sqlExecute returns.
    ''' </summary>
    Public Shared Function InsertGroupOfDocumentDetail(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfDocDetail As String, ByVal IsInTempTable As Boolean) As Integer
        Dim sqlC As String
        Dim strDocDetail As String
        ' Switches the target between DocDetailTemp and DocDetail; both names are padded with
        ' spaces because they are spliced between INSERT INTO and the column list.
        If IsInTempTable = True Then
            strDocDetail = " DocDetailTemp "
        Else
            strDocDetail = " DocDetail "
        End If
        sqlC = "Insert INTO " & strDocDetail & "(DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, " & _
                                " ProductDiscount, ProductDiscountAmount, ProductPricePerUnit, MarkUp, PricePerUnitBeforeMark, " & _
                                    " ProductTax, ProductTaxType, UnitID, UnitName, UnitSmallAmount, ProductNetPrice, RequestSmallAmount, PrepareSmallAmount, " & _
                                    " TransferSmallAmount, ROSmallAmount, DefaultInCompare) " & _
                                    "VALUES" & groupOfDocDetail
        Return objDB.sqlExecute(sqlC, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Marks an existing document approved by setting DocumentStatus to 2 and stamping approver and
    ''' date. The row is matched on DocumentID and ShopID together, since IDs are counted per shop.
    ''' approveDate goes in unquoted and must already be an SQL literal.
    ''' </summary>
    Public Shared Function ApproveDocument(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal approveDate As String, ByVal approveStaffID As Integer) As Integer
        Dim returnValue As Integer
        Dim sqlC As String
        sqlC = "Update Document Set DocumentStatus = 2, " & _
            "ApproveBy = " & approveStaffID & ", " & _
            "ApproveDate = " & approveDate & _
            " Where DocumentID = " & docID & " AND ShopID = " & docShopID
        objDB.sqlExecute(sqlC, objCnn, objTrans)
        Return returnValue
    End Function
    ''' <summary>
    ''' Gives an inserted document its per-month running number. It takes the next number for shop,
    ''' type and month from GetAndUpdateDocumentNumber, which also hands back the year and month it
    ''' used through its ByRef arguments, and writes all three onto the Document row. If the row
    ''' does not exist, the update changes nothing, but the counter has still been advanced.
    ''' </summary>
    Public Shared Function InsertDocumentHeader(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docType As Integer, ByVal docDate As Date, ByVal yearType As Integer, ByVal langID As Integer) As Integer

        Dim sqlC As String
        Dim docYear, docMonth As Integer
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        ' isDocOrBatch 0 selects the document counter; docYear and docMonth are only filled by
        ' this call.
        Dim docNumber As Integer = GetAndUpdateDocumentNumber(objDB, objCnn, objTrans, docShopID, docType, docDate, 0, docYear, docMonth)
        sqlC = "Update Document Set DocumentYear = " & docYear & _
            ", DocumentMonth = " & docMonth & _
            ", DocumentNumber = " & docNumber & _
            " Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return objDB.sqlExecute(sqlC, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Returns the next running number for a shop, type, year and month and stores it back as the
    ''' new maximum, so each call consumes a number. The stored maximum in MaxDocumentNumber is used
    ''' when present; otherwise the number is rebuilt from the highest DocumentNumber or BatchNumber
    ''' used that month, and a counter row is inserted. Example: a stored 41 returns 42 and updates
    ''' the row to 42; with no counter row and existing numbers up to 7 it returns 8 and inserts 8;
    ''' with no counter row and no rows that month it returns 1.
    ''' </summary>
    Public Shared Function GetAndUpdateDocumentNumber(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docShopID As Integer, ByVal docType As Integer, ByVal docDate As Date, ByVal isDocOrBatch As Integer, ByRef docYear As Integer, ByRef docMonth As Integer) As Integer
        Dim sql As String
        Dim dt As DataTable
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        ' Formatting with the invariant culture yields the Gregorian four-digit year even when the
        ' thread culture uses another calendar; the string is then converted implicitly to
        ' Integer.
        Dim currentYear As Integer = docDate.ToString("yyyy", ci)
        Dim currentMonth As Integer = docDate.Month
        Dim newMaxDocNumber As Integer
        Dim returnNumber As Integer = 0
        'Get Current Max Document Number from MaxDocumentNumber
        sql = "Select MaxDocumentNumber From MaxDocumentNumber " & _
            "Where DocumentYear = " & currentYear & " AND DocumentMonth = " & currentMonth & " AND " & _
            " DocType = " & docType & " AND ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch
        dt = objDB.List(sql, objCnn, objTrans)
        'If Myself Doesn't have in MaxDocumentNumber after the month has started, Get Max Document or Batch table
        If dt.Rows.Count = 0 Then
            ' isDocOrBatch 0 reads Document; any other value reads DocumentBatch with its
            ' Batch-prefixed columns.
            If isDocOrBatch = 0 Then
                sql = "Select Count(*) as NumRow, Max(DocumentNumber) + 1 as NewID From Document " & _
                      "Where DocumentYear = " & currentYear & " AND DocumentMonth = " & currentMonth & " AND " & _
                      " ShopID = " & docShopID & " AND DocumentTypeID = " & docType
            Else
                sql = "Select Count(*) as NumRow, Max(BatchNumber) + 1 as NewID From DocumentBatch " & _
                      "Where BatchYear = " & currentYear & " AND BatchMonth = " & currentMonth & " AND " & _
                      " ShopID = " & docShopID & " AND BatchTypeID = " & docType
            End If
            dt = objDB.List(sql, objCnn, objTrans)
            ' NumRow 0 means there are no rows this month, where NewID would be NULL, so numbering
            ' restarts at 1.
            If dt.Rows(0)("NumRow") = 0 Then
                newMaxDocNumber = 1
            Else
                newMaxDocNumber = dt.Rows(0)("NewID")
            End If
            ' True inserts a new counter row; the Else branch passes False to update the existing
            ' one.
            InsertOrUpdateMaxDocumentNumber(objDB, objCnn, objTrans, docShopID, docType, currentYear, currentMonth,
                                        newMaxDocNumber, isDocOrBatch, True)
        Else
            ' A counter row exists, so the next number is one past the stored maximum and the
            ' source tables are not consulted.
            newMaxDocNumber = dt.Rows(0)("MaxDocumentNumber") + 1
            InsertOrUpdateMaxDocumentNumber(objDB, objCnn, objTrans, docShopID, docType, currentYear, currentMonth,
                                            newMaxDocNumber, isDocOrBatch, False)
        End If
        ' Reported back so InsertDocumentHeader writes the same year and month the number was
        ' counted under.
        docYear = currentYear
        docMonth = currentMonth
        Return newMaxDocNumber
    End Function
    ''' <summary>
    ''' Writes maxDocumentNumber into the counter row keyed by shop, type, document-or-batch flag,
    ''' year and month. It inserts when addNew is True and updates otherwise; the caller decides
    ''' which by whether its select found a row.
    ''' </summary>
    Private Shared Function InsertOrUpdateMaxDocumentNumber(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docShopID As Integer, ByVal docType As Integer,
                                                               ByVal docYear As Integer, ByVal docMonth As Integer,
                                                               ByVal maxDocumentNumber As Integer, ByVal isDocOrBatch As Integer,
                                                               ByVal addNew As Boolean) As Integer
        Dim sql As String
        If addNew Then
            sql = "Insert INTO MaxDocumentNumber(ShopID, DocType, IsDocumentOrBatch, DocumentYear, " &
                                               "DocumentMonth, MaxDocumentNumber) " &
                                               "VALUES(" & docShopID & ", " & docType & ", " & isDocOrBatch & ", " & docYear & "," & docMonth & "," & maxDocumentNumber & ")"
        Else
            sql = "Update MaxDocumentNumber Set MaxDocumentNumber = " & maxDocumentNumber & _
                   " Where ShopID = " & docShopID & " AND DocType = " & docType & " AND " & _
                   " DocumentYear = " & docYear & " AND " & _
                   "DocumentMonth = " & docMonth & " AND " & _
                   "IsDocumentOrBatch = " & isDocOrBatch
        End If
        Call objDB.sqlExecute(sql, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Returns the next DocumentID (isDocOrBatch 0) or DocumentBatchID (other values) for a shop
    ''' and saves it in MaxDocumentID. The stored value plus one is kept when it lies in the range
    ''' the shop uses; otherwise the row is deleted and the ID is rebuilt from the real table and
    ''' inserted again. For shops other than 1, headOrBranch 0 uses IDs from startDocID up and other
    ''' values use IDs up to startDocID. Shop 1 takes the stored value plus one, or with no row the
    ''' table maximum plus one, or 1 for an empty table.
    ''' </summary>
    Private Shared Function GetNewDocumentIDFromMaxDocumentID(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docShopID As Integer, ByVal headOrBranch As Integer,
                                                              ByVal isDocOrBatch As Integer) As Integer
        Dim sql As String
        Dim dt As DataTable
        Dim newMaxDocID As Integer
        ' Boundary between the two ID ranges used by shops other than 1.
        Dim startDocID As Integer = 500000
        Dim isCleanDocID As Boolean
        sql = "Select MaxDocumentID as MaxDocID From MaxDocumentID " & _
              "Where ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch
        dt = objDB.List(sql, objCnn, objTrans)
        ' A counter row exists, so check whether the incremented value still fits the requested
        ' range; isCleanDocID True means the counter must be rebuilt.
        If dt.Rows.Count <> 0 Then
            newMaxDocID = dt.Rows(0)("MaxDocID") + 1
            If docShopID <> 1 Then
                If headOrBranch = 0 Then
                    ' Example for headOrBranch 0: a stored 500010 gives 500011, above the
                    ' boundary, so it is kept; a stored 120 gives 121, which is rebuilt.
                    If newMaxDocID > startDocID Then
                        isCleanDocID = False
                    Else
                        isCleanDocID = True
                    End If
                Else
                    ' Example for other headOrBranch values: a stored 77 gives 78 and is kept; a
                    ' stored 600000 gives 600001 and is rebuilt. A stored 499999 gives exactly
                    ' 500000, which still counts as in range.
                    If newMaxDocID > 0 And newMaxDocID <= startDocID Then
                        isCleanDocID = False
                    Else
                        isCleanDocID = True
                    End If
                End If
                If isCleanDocID = True Then
                    ' The stale row is deleted here so that the Insert further down does not
                    ' create a second row for the same shop and flag.
                    sql = " Delete From MaxDocumentID Where ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch
                    objDB.sqlExecute(sql, objCnn, objTrans)
                End If
            Else
                isCleanDocID = False
            End If
        Else
            ' No counter row, so rebuild from the table and insert a new row.
            isCleanDocID = True
        End If
        If isCleanDocID = True Then
            If isDocOrBatch = 0 Then
                sql = "Select Max(DocumentID) as MaxDocID, Count(DocumentID) as RowCount From Document " & _
               "Where ShopID = " & docShopID
            Else
                sql = "Select Max(DocumentBatchID) as MaxDocID, Count(DocumentBatchID) as RowCount From DocumentBatch " & _
              "Where ShopID = " & docShopID
            End If
            dt = objDB.List(sql, objCnn, objTrans)
            ' RowCount tells an empty table apart from Max() returning NULL; with rows, the
            ' candidate is the highest existing ID plus one, whichever range it falls in.
            If dt.Rows(0)("RowCount") <> 0 Then
                newMaxDocID = dt.Rows(0)("MaxDocID") + 1
            Else
                ' Empty table: shops other than 1 start at their range's first value, 500000 for
                ' headOrBranch 0 and 1 otherwise; shop 1 starts at 1.
                If docShopID <> 1 Then
                    If headOrBranch = 0 Then
                        newMaxDocID = startDocID
                    Else
                        newMaxDocID = 1
                    End If

                Else
                    newMaxDocID = 1
                End If
            End If
            If docShopID <> 1 Then
                If headOrBranch = 0 Then
                    ' A head-range candidate below the boundary, for example 351 when the table
                    ' only holds low IDs, is lifted to 500000.
                    If newMaxDocID < startDocID Then
                        newMaxDocID = startDocID
                    End If
                Else
                    ' A candidate above the boundary came from IDs in the other range, so the
                    ' highest ID below the boundary is looked up instead.
                    If newMaxDocID > startDocID Then
                        If isDocOrBatch = 0 Then
                            sql = "Select Max(DocumentID) as MaxDocID, Count(DocumentID) as RowCount From Document " & _
                           "Where ShopID = " & docShopID & " AND DocumentID < " & startDocID
                        Else
                            sql = "Select Max(DocumentBatchID) as MaxDocID, Count(DocumentBatchID) as RowCount From DocumentBatch " & _
                          "Where ShopID = " & docShopID & " AND DocumentBatchID < " & startDocID
                        End If
                        dt = objDB.List(sql, objCnn, objTrans)
                        If dt.Rows(0)("RowCount") <> 0 Then
                            ' Example: a highest low ID of 77 gives 78. If that plus one would
                            ' reach the boundary, the high candidate is kept; with no low IDs at
                            ' all, numbering starts at 1.
                            If (dt.Rows(0)("MaxDocID") + 1) < startDocID Then
                                newMaxDocID = dt.Rows(0)("MaxDocID") + 1
                            End If
                        Else
                            newMaxDocID = 1
                        End If
                    End If
                End If
            End If
            ' Rebuilt case: the old row was deleted above or never existed, so a fresh row is
            ' inserted.
            sql = "Insert INTO MaxDocumentID(MaxDocumentID, ShopID, IsDocumentOrBatch) " & _
                "VALUES(" & newMaxDocID & ", " & docShopID & ", " & isDocOrBatch & ")"
            objDB.sqlExecute(sql, objCnn, objTrans)
        Else
            ' In-range case: the incremented value is written back so the next call continues from
            ' it.
            sql = " Update MaxDocumentID Set MaxDocumentID = " & newMaxDocID & _
                  " Where ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch
            objDB.sqlExecute(sql, objCnn, objTrans)
        End If
        Return newMaxDocID
    End Function
    ''' <summary>
    ''' Overwrites the stored MaxDocumentID for a shop and flag, so the next
    ''' GetNewDocumentIDFromMaxDocumentID call starts from nextMaxDocID plus one, provided that
    ''' value passes its range check. Only an existing row is updated; with no row, nothing is
    ''' written.
    ''' </summary>
    Public Shared Function UpdateNextMaxDocumentIDInMaxDocumentID(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal nextMaxDocID As Integer, ByVal docShopID As Integer, ByVal isDocOrBatch As Integer) As Integer
        Dim sql As String
        Dim returnValue As Integer
        sql = " Update MaxDocumentID Set MaxDocumentID = " & nextMaxDocID & _
                " Where ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch
        objDB.sqlExecute(sql, objCnn, objTrans)
        Return returnValue
    End Function
    ''' <summary>
    ''' Prepares a value for a single-quoted MySQL string literal. Backslashes are doubled because
    ''' MySQL treats a backslash as an escape character in string literals by default, then single
    ''' quotes are doubled. Example: a'b\c becomes a''b\\c. Convert.ToString lets DataRow items be
    ''' passed directly.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As Object) As String
        Return Replace(Replace(Convert.ToString(value), "\", "\\"), "'", "''")
    End Function
    ''' <summary>
    ''' Imports movement lines from a pipe-delimited file into sap_mvto and turns each unexported
    ''' warehouse and shop pair into an approved transfer order with docdetail lines. The file is
    ''' staged in a timestamped MVTO table and copied into sap_mvto only for pairs not already
    ''' there. Every row with alreadyexporttoerp 0 is then processed, including rows left from
    ''' earlier runs. Returns the ID of the last document created, or 0 when the file is missing or
    ''' no document is made.
    ''' </summary>
    Public Shared Function AutoCreateTransferOrderFromTextFile(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal currentPath As String) As Integer
        Dim sql As String = ""
        Dim sqltable As String = ""
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim sr As StreamReader
        Dim line As String
        Dim myMovement As MaterialTemplate
        Dim myMovementList As New List(Of MaterialTemplate)
        Dim datatable As New DataTable
        Dim documentID As Integer
        Dim insertsql As StringBuilder
        Dim insertsqldetail As StringBuilder
        Dim convertdatestring As Date
        Dim yy, mm, dd As String
        Dim i As Integer
        Dim productleveltable As DataTable
        Dim factorytable As DataTable
        Dim sqldetail As DataTable
        If File.Exists(currentPath) Then
            sr = File.OpenText(currentPath)
            Do While sr.EndOfStream = False
                line = sr.ReadLine()
                If Trim(line) <> "" Then
                    myMovement = New MaterialTemplate
                    ' Each non-blank line must have at least 14 pipe-separated fields in this
                    ' order; fewer makes the index throw and aborts the import.
                    myMovement.WHCode = Split(line, "|")(0)
                    myMovement.ShopCode = Split(line, "|")(1)
                    myMovement.DocumentDate = Split(line, "|")(2)
                    myMovement.MaterialCode = Split(line, "|")(3)
                    myMovement.MaterialCodeOld = Split(line, "|")(4)
                    myMovement.SaleUnitName = Split(line, "|")(5)
                    myMovement.BaseUnitName = Split(line, "|")(6)
                    myMovement.Per = Split(line, "|")(7)
                    myMovement.Quantity = Split(line, "|")(8)
                    myMovement.ToShopCode = Split(line, "|")(9)
                    myMovement.StorageLocaion = Split(line, "|")(10)
                    myMovement.RefDoc = Split(line, "|")(11)
                    myMovement.STO = Split(line, "|")(12)
                    myMovement.LoadingWH = Split(line, "|")(13)
                    myMovementList.Add(myMovement)
                End If
            Loop

            sr.Close()
            insertsql = New StringBuilder
            insertsqldetail = New StringBuilder
            sqldetail = New DataTable
            factorytable = New DataTable
            productleveltable = New DataTable
            If myMovementList.Count > 0 Then
                convertdatestring = DateTime.Now
                ' The second-resolution timestamp gives the staging table its own name per run;
                ' any leftover table of the same name is dropped first.
                sqltable = convertdatestring.ToString("yyyyMMddHHmmss", ci)
                sql = "Drop table If exists MVTO" & sqltable
                objDB.sqlExecute(sql, objCnn, objTrans)
                ' The column order here must match the sap_mvto column list used below, because
                ' that insert copies bb.* by position; Period sits before LoadingWH in both.
                sql = "Create Table  MVTO" & sqltable & "(WHCode nvarchar(100),ShopCode nvarchar(100),DocumentDate nvarchar(100), MaterialCode nvarchar(100),MaterialCodeOld nvarchar(100),SaleUnitName nvarchar(100),BaseUnitName nvarchar(100),Per decimal(18,4),Quantity decimal(18,4) ,ToShopCode nvarchar(100),StorageLocaion nvarchar(100),RefDoc nvarchar(100),STO nvarchar(100),Period nvarchar(100),LoadingWH nvarchar(100))"

                objDB.sqlExecute(sql, objCnn, objTrans)
                For i = 0 To myMovementList.Count - 1
                    ' All inserts are appended into one string of semicolon-separated statements
                    ' and sent with a single sqlExecute call; Per and Quantity go in unquoted as
                    ' numbers.
                    insertsql.Append("insert into MVTO" & sqltable & "(WHCode,ShopCode,DocumentDate ,MaterialCode,MaterialCodeOld ,SaleUnitName,BaseUnitName,Per,Quantity,ToShopCode,StorageLocaion,RefDoc,STO,Period,LoadingWH)")
                    insertsql.Append("values('" & EscapeSqlText(myMovementList(i).WHCode) & "','" & EscapeSqlText(myMovementList(i).ShopCode) & "','" & EscapeSqlText(myMovementList(i).DocumentDate) & "','" & EscapeSqlText(myMovementList(i).MaterialCode) & "','" & EscapeSqlText(myMovementList(i).MaterialCodeOld) & "','" & EscapeSqlText(myMovementList(i).SaleUnitName) & "','" & EscapeSqlText(myMovementList(i).BaseUnitName) & "'," & myMovementList(i).Per & "," & myMovementList(i).Quantity & ",'" & EscapeSqlText(myMovementList(i).ToShopCode) & "','" & EscapeSqlText(myMovementList(i).StorageLocaion) & "','" & EscapeSqlText(myMovementList(i).RefDoc) & "','" & EscapeSqlText(myMovementList(i).STO) & "','" & EscapeSqlText(myMovementList(i).Period) & "','" & EscapeSqlText(myMovementList(i).LoadingWH) & "');")

                Next
                sql = insertsql.ToString
                objDB.sqlExecute(sql, objCnn, objTrans)
                ' The right join with aa null keeps only staged rows whose WHCode and ShopCode
                ' pair is not yet in sap_mvto, so importing the same file again adds nothing. New
                ' rows get alreadyexporttoerp 0 and the current time as InsertDate.
                sql = "insert into sap_mvto(WHCode,ShopCode,DocumentDate ,MaterialCode,MaterialCodeOld ,SaleUnitName,BaseUnitName,Per,Quantity,ToShopCode,StorageLocaion,RefDoc,STO,Period,LoadingWH,AlreadyExporttoERP,InsertDate) select bb.*,0," & FormatDateTime(DateTime.Now) & " from sap_mvto aa right join MVTO" & sqltable & " bb on aa.WHCode=bb.WHCode and aa.ShopCode=bb.ShopCode where aa.whcode Is null And aa.shopcode Is null"
                objDB.sqlExecute(sql, objCnn, objTrans)
                ' Each distinct unexported pair and document date becomes one loop iteration and
                ' at most one document.
                sql = "select distinct whcode,shopcode,documentdate from sap_mvto where alreadyexporttoerp=0"
                datatable = objDB.List(sql, objCnn, objTrans)
                Dim converdate As Date = Nothing
                Dim code As String = ""
                Dim productlevelIDMove As Integer = 1
                If datatable.Rows.Count > 0 Then
                    For i = 0 To datatable.Rows.Count - 1
                        code = datatable.Rows(i).Item("documentdate")
                        ' DocumentDate is expected as yyyyMMdd text: characters 0-3 are the year,
                        ' 4-5 the month and 6-7 the day. Shorter text makes Substring throw, and
                        ' an invalid month or day makes the Date constructor throw.
                        yy = code.ToString.Substring(0, 4)
                        mm = code.ToString.Substring(4, 2)
                        dd = code.ToString.Substring(6, 2)
                        converdate = New Date(yy, mm, dd)
                        'get material
                        sql = "select 1 as shopid,b.materialid,b.materialid,a.quantity,a.baseunitname,a.quantity,a.quantity,b.UnitSmallID,1 as defaultincompare from sap_mvto a inner join materials b on a.materialcode=b.MaterialCode where a.alreadyexporttoerp=0 and a.whcode='" & EscapeSqlText(datatable.Rows(i).Item("whcode")) & "' and a.shopcode='" & EscapeSqlText(datatable.Rows(i).Item("shopcode")) & "'"
                        sqldetail = objDB.List(sql, objCnn, objTrans)
                        'end get
                        'get product level id from ship to shop
                        sql = "select distinct a.whcode,b.productlevelid from sap_mvto a inner join productlevel b on a.shopcode=b.ProductLevelCode where a.alreadyexporttoerp=0 and a.whcode='" & EscapeSqlText(datatable.Rows(i).Item("whcode")) & "' and a.shopcode='" & EscapeSqlText(datatable.Rows(i).Item("shopcode")) & "'"
                        ' The pair's ShopCode, matched to a ProductLevelCode, supplies the
                        ' document's ToInvID. Rows(0) is read when the document is created, so
                        ' creation needs this match to exist.
                        factorytable = objDB.List(sql, objCnn, objTrans)

                        'end get 
                        'get product level if shopcode in product level 
                        sql = "SELECT DISTINCT a.whcode,b.productlevelid FROM sap_mvto a INNER JOIN productlevel b ON a.toShopcode=b.ProductLevelCode WHERE a.alreadyexporttoerp=0 AND a.whcode='" & EscapeSqlText(datatable.Rows(i).Item("whcode")) & "' AND a.shopcode='" & EscapeSqlText(datatable.Rows(i).Item("shopcode")) & "'"
                        productleveltable = objDB.List(sql, objCnn, objTrans)
                        ' The ToShopCode's product level becomes the document's ShopID and
                        ' ProductLevelID; with no match or a NULL id, it falls back to 1.
                        If productleveltable.Rows.Count > 0 Then
                            If IsDBNull(productleveltable.Rows(0).Item("productlevelid")) = False Then
                                productlevelIDMove = productleveltable.Rows(0).Item("productlevelid")
                            Else
                                productlevelIDMove = 1
                            End If
                        Else
                            productlevelIDMove = 1
                        End If
                        'end get
                        If sqldetail.Rows.Count > 0 Then
                            'create and approve document    
                            CreateAndApproveNewDocument(objDB, objCnn, objTrans, documentID, productlevelIDMove, productlevelIDMove, factorytable.Rows(0).Item("productlevelid"), 0, Export.DocumentTypeName.TransferOrder, 2, converdate, 0, 0, 0, 0, "SAP Doc: " & EscapeSqlText(factorytable.Rows(0).Item("whcode")), EscapeSqlText(factorytable.Rows(0).Item("whcode")), FormatDateTime(converdate), 2, FormatDateTime(converdate), 2, 0)
                            'end create and approve document
                            'insert into docdetail
                            insertsqldetail = New StringBuilder
                            ' The create call above filled documentID ByRef, with whcode escaped
                            ' before it is quoted as note and invoice ref. Detail IDs restart at 1
                            ' for each document, shopid uses the document's product level,
                            ' quantity fills ProductAmount, UnitSmallAmount and
                            ' TransferSmallAmount, and UnitSmallID serves as both ProductUnit and
                            ' UnitID.
                            For j = 0 To sqldetail.Rows.Count - 1
                                insertsqldetail.Append("insert into docdetail(docdetailid,documentid,shopid,productid,productunit,productamount,productdiscount,unitName,unitsmallamount,transfersmallamount,unitid,defaultincompare)")
                                insertsqldetail.Append("values(" & j + 1 & "," & documentID & "," & productlevelIDMove & "," & sqldetail.Rows(j).Item("materialid") & "," & sqldetail.Rows(j).Item("UnitSmallID") & "," & sqldetail.Rows(j).Item("quantity") & ",0,'" & EscapeSqlText(sqldetail.Rows(j).Item("baseunitname")) & "'," & sqldetail.Rows(j).Item("quantity") & "," & sqldetail.Rows(j).Item("quantity") & "," & sqldetail.Rows(j).Item("UnitSmallID") & "," & sqldetail.Rows(j).Item("defaultincompare") & ");")

                            Next
                            sql = insertsqldetail.ToString
                            ' Detail lines are sent as one multi-statement string, like the
                            ' staging inserts.
                            objDB.sqlExecute(sql, objCnn, objTrans)
                            'update change to 1 after create document to erp
                            sql = "update sap_mvto set alreadyexporttoerp=1 where whcode='" & EscapeSqlText(datatable.Rows(i).Item("whcode")) & "' and shopcode='" & EscapeSqlText(datatable.Rows(i).Item("shopcode")) & "'"
                            ' Marks every row of the pair exported, whatever its date, so later
                            ' runs skip it; pairs with no matching materials stay at 0 and are
                            ' retried on the next run.
                            objDB.sqlExecute(sql, objCnn, objTrans)
                        End If
                    Next
                End If
                ' The staging table is dropped at the end of the run, while sap_mvto keeps the
                ' imported rows.
                sql = "Drop table If exists MVTO" & sqltable
                objDB.sqlExecute(sql, objCnn, objTrans)
            End If
        End If
        ' When several pairs are processed, only the last document's ID comes back.
        Return documentID

    End Function
    ''' <summary>
    ''' Loads a pipe-delimited file of shop code, material code, base unit and quantity and turns it
    ''' into a single approved document of type 10 dated documentDate. It adds one docdetail row per
    ''' line whose material is found. It does not check that the file exists, so File.OpenText
    ''' throws when it is missing, and it writes nothing to sap_mvto. Returns the new document's ID,
    ''' or 0 when no material matches.
    ''' </summary>
    Public Shared Function InitialStockFromTextFile(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal documentDate As Date, ByVal currentPath As String) As Integer
        Dim sql As String = ""
        Dim sqltable As String = ""
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim sr As StreamReader
        Dim line As String
        Dim myMovement As MaterialTemplate
        Dim myMovementList As New List(Of MaterialTemplate)
        Dim documentID As Integer
        Dim sqldetail As DataTable
        Dim productlevelid As DataTable
        Dim insertsql As StringBuilder
        Dim insertsqldetail As StringBuilder
        Dim convertdatestring As Date
        Dim i As Integer
        sr = File.OpenText(currentPath)
        Do While sr.EndOfStream = False
            line = sr.ReadLine()
            If Trim(line) <> "" Then
                myMovement = New MaterialTemplate
                ' Each non-blank line needs at least four fields; any extra fields are ignored.
                myMovement.ShopCode = Split(line, "|")(0)
                myMovement.MaterialCode = Split(line, "|")(1)
                myMovement.BaseUnitName = Split(line, "|")(2)
                myMovement.Quantity = Split(line, "|")(3)
                myMovementList.Add(myMovement)
            End If
        Loop
        sr.Close()
        insertsql = New StringBuilder
        insertsqldetail = New StringBuilder
        sqldetail = New DataTable
        productlevelid = New DataTable
        If myMovementList.Count > 0 Then
            convertdatestring = DateTime.Now
            sqltable = convertdatestring.ToString("yyyyMMddHHmmss", ci)
            sql = "Drop table If exists MVTO" & sqltable
            objDB.sqlExecute(sql, objCnn, objTrans)
            ' Timestamped staging table as in AutoCreateTransferOrderFromTextFile; the queries
            ' below join it directly instead of going through sap_mvto.
            sql = "Create Table  MVTO" & sqltable & "(ShopCode nvarchar(100),MaterialCode nvarchar(100),BaseUnitName nvarchar(100),Quantity decimal(18,4))"
            objDB.sqlExecute(sql, objCnn, objTrans)
            For i = 0 To myMovementList.Count - 1
                insertsql.Append("insert into MVTO" & sqltable & "(ShopCode,MaterialCode,BaseUnitName,Quantity)")
                insertsql.Append("values('" & EscapeSqlText(myMovementList(i).ShopCode) & "','" & EscapeSqlText(myMovementList(i).MaterialCode) & "','" & EscapeSqlText(myMovementList(i).BaseUnitName) & "'," & myMovementList(i).Quantity & ");")

            Next
            sql = insertsql.ToString
            objDB.sqlExecute(sql, objCnn, objTrans)
            'get material
            sql = "select 1 as shopid,b.materialid,b.materialid,a.quantity,a.baseunitname,a.quantity,a.quantity,b.UnitSmallID,1 as defaultincompare from MVTO" & sqltable & " a inner join materials b on a.materialcode=b.MaterialCode"
            ' Lines whose MaterialCode is not in materials are dropped by the inner join.
            sqldetail = objDB.List(sql, objCnn, objTrans)
            'end get
            'get product level id 
            sql = "select distinct b.productlevelid from MVTO" & sqltable & " a inner join productlevel b on a.shopcode=b.ProductLevelCode"
            ' Every distinct product level matched by the file's shop codes is returned, but only
            ' the first row is used, both for the document and for all its detail rows. When any
            ' material matches, at least one shop code must match too, or Rows(0) throws.
            productlevelid = objDB.List(sql, objCnn, objTrans)
            'end get 
            If sqldetail.Rows.Count > 0 Then
                'create and approve document    
                CreateAndApproveNewDocument(objDB, objCnn, objTrans, documentID, productlevelid.Rows(0).Item("productlevelid"), productlevelid.Rows(0).Item("productlevelid"), 0, 0, 10, 2, documentDate, 0, 0, 0, 0, "", "", FormatDateTime(DateTime.Now), 2, FormatDateTime(DateTime.Now), 2, 1)
                'end create and approve document
                'insert into docdetail
                For j = 0 To sqldetail.Rows.Count - 1
                    ' The create call above filled documentID ByRef with addAtHeadOrBranch 1,
                    ' which for shops other than 1 selects the range up to 500000. Detail rows are
                    ' numbered from 1 and sent together as one multi-statement string.
                    insertsqldetail.Append("insert into docdetail(docdetailid,documentid,shopid,productid,productunit,productamount,unitName,unitsmallamount,transfersmallamount,unitid,defaultincompare)")
                    insertsqldetail.Append("values(" & j + 1 & "," & documentID & "," & productlevelid.Rows(0).Item("productlevelid") & "," & sqldetail.Rows(j).Item("materialid") & "," & sqldetail.Rows(j).Item("UnitSmallID") & "," & sqldetail.Rows(j).Item("quantity") & ",'" & EscapeSqlText(sqldetail.Rows(j).Item("baseunitname")) & "'," & sqldetail.Rows(j).Item("quantity") & "," & sqldetail.Rows(j).Item("quantity") & "," & sqldetail.Rows(j).Item("UnitSmallID") & "," & sqldetail.Rows(j).Item("defaultincompare") & ");")
                Next
                sql = insertsqldetail.ToString
                objDB.sqlExecute(sql, objCnn, objTrans)
            End If

        End If
        ' Stays 0 when the file has no lines or no material matched.
        Return documentID
    End Function
End Class

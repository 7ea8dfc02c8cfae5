' Builds lists of Ordertransaction records for two exports, sales by product and finish-good
' waste, and writes staging rows into sap_ tables while it reads. GetSaleByProduct reads
' end-of-day product sales and looks up each row's shop code through GetShopInfo. It inserts the
' rows into sap_salereportproductbydate in batches, then records the distinct shop/date pairs in
' sap_mappingsalebyproduct. GetWasteFinishGood copies waste rows, with their receipt numbers, into
' sap_reportfinishwate and records mappings. It then reads back every unexported staged row,
' joined to payment data, to build its list. Neither source query excludes rows staged by an
' earlier call.
Imports System.Data.SqlClient
Imports System.Text
Imports POSInterface.ExportImportUtility
Imports CLRUtility.Utilitys
Imports INV_RetailEntity
Imports System.Globalization

Partial Public Class Export

#Region "Export"

#Region "Finish good"
    ''' <summary>
    ''' Returns the productlevelcode of the productlevel row whose id is shopID. It returns an empty
    ''' string when no row matches or the code is NULL. Both export functions call it once per
    ''' source row, so each row costs one extra query.
    ''' </summary>
    Private Shared Function GetShopInfo(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer) As String
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim strShopCode As String = ""
        strSQL = "select productlevelid,productlevelcode,productlevelname from productlevel where productlevelid=" & shopID
        dt = objDB.List(strSQL, objCnn)
        If dt.Rows.Count > 0 Then
            If Not IsDBNull(dt.Rows(0).Item("productlevelcode")) Then
                strShopCode = CStr(dt.Rows(0).Item("productlevelcode"))
            End If
        End If
        Return strShopCode
    End Function
    ''' <summary>
    ''' A shopID of -1 means all shops. When NotInOneProductPerOneMaterial is true, only products
    ''' without a sap_finishgood row are kept. Rows are staged only when the query returns
    ''' something.
    ''' </summary>
    Private Shared Function GetSaleByProduct(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer, ByVal NotInOneProductPerOneMaterial As Boolean) As List(Of Ordertransaction)
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim strWhere As String = ""
        Dim ci As CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim objData As Ordertransaction
        Dim saleDate As Date
        Dim lstData As New List(Of Ordertransaction)
        Dim i As Integer
        If shopID <> -1 Then
            strWhere = strWhere & " And s.ShopID=" & shopID
        End If
        If (NotInOneProductPerOneMaterial) Then
            ' The left join with the null check keeps only products absent from sap_finishgood. In
            ' both variants, the inner join on sessionenddaydetail with IsEndDay=1 limits results
            ' to shop dates that have been closed.
            strSQL = "select * from sap_salereportbyproduct s INNER JOIN sessionenddaydetail sd ON s.ShopID=sd.ProductLevelID AND s.SaleDate=sd.SessionDate AND sd.IsEndDay=1 left join sap_finishgood p on s.productid=p.productid where p.productid is null " & strWhere
        Else
            strSQL = "select * from sap_salereportbyproduct s INNER JOIN sessionenddaydetail sd ON s.ShopID=sd.ProductLevelID AND s.SaleDate=sd.SessionDate AND sd.IsEndDay=1 where 0=0 " & strWhere
        End If
        dt = objDB.List(strSQL, objCnn)
        Dim iCount As Integer = 0
        Dim strSQLInsert As New StringBuilder
        If dt.Rows.Count > 0 Then
            For i = 0 To dt.Rows.Count - 1
                objData = New Ordertransaction
                objData.ShopCode = GetShopInfo(objDB, objCnn, CInt(dt.Rows(i).Item("ShopID")))
                saleDate = CDate(dt.Rows(i).Item("saledate"))
                ' The transaction number is "SD" plus the sale date as yyyyMMdd. The invariant
                ' culture keeps the digits Gregorian whatever the thread culture is.
                objData.TransactionNumber = "SD" & saleDate.ToString("yyyyMMdd", ci)
                objData.SaleDate = dt.Rows(i).Item("saledate")
                objData.ReceiptTotalAmount = CDec(dt.Rows(i).Item("totalamount"))
                ' QueueName is reused to carry the product code for the export.
                objData.QueueName = dt.Rows(i).Item("productcode")
                lstData.Add(objData)
                iCount = iCount + 1
                strSQLInsert.Append("insert into sap_salereportproductbydate(shopid,saledate,productid,productcode,totalamount)")
                ' The product code is escaped with MySqlHelper.EscapeString. The amount uses the
                ' invariant culture, so the decimal separator is always a period in the SQL text.
                strSQLInsert.Append("values(" & dt.Rows(i).Item("ShopID") & "," & FormatDate(CDate(dt.Rows(i).Item("saledate"))) & "," & dt.Rows(i).Item("productid") & ",'" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(dt.Rows(i).Item("productcode").ToString()) & "'," & CDec(dt.Rows(i).Item("totalamount")).ToString(ci) & ");")

                ' Statements are executed in chunks of 1000. For example, 2500 rows run at the
                ' 1000th and 2000th rows, and the remaining 500 run after the loop.
                If iCount >= 1000 Then
                    strSQL = strSQLInsert.ToString
                    If strSQL <> "" Then
                        objDB.sqlExecute(strSQL, objCnn)
                    End If
                    strSQLInsert = New StringBuilder
                    iCount = 0
                End If
            Next
            strSQL = strSQLInsert.ToString
            ' The builder is empty here when the row count is an exact multiple of 1000, for
            ' example 2000 rows, so the check avoids executing an empty command.
            If strSQL <> "" Then
                objDB.sqlExecute(strSQL, objCnn)
            End If

            ' Copies distinct shop/date pairs of all unexported staged rows into the mapping
            ' table, including rows staged by earlier calls.
            strSQL = "insert into sap_mappingsalebyproduct(shopid,saledate)select distinct shopid,saledate from sap_salereportproductbydate where alreadyexporttoerp=0;"
            objDB.sqlExecute(strSQL, objCnn)
        End If
        Return lstData
    End Function
    Private Shared Function GetWasteFinishGood(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer, ByVal fromDate As Date, ByVal toDate As Date, ByRef strSQLUpdate As String) As List(Of Ordertransaction)
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim dtFinishWasteReport As New DataTable
        Dim strWhere As String = ""
        Dim ci As CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim objData As Ordertransaction
        Dim saleDate As Date
        Dim lstData As New List(Of Ordertransaction)
        Dim i As Integer
        ' The date range applies only when both dates are set. A single date on its own is
        ' ignored.
        If fromDate <> Nothing And toDate <> Nothing Then
            strWhere = strWhere & " And s.SaleDate>=" & FormatDate(fromDate) & " And s.SaleDate<=" & FormatDate(toDate)
        End If
        If shopID <> -1 Then
            strWhere = strWhere & " And s.ShopID=" & shopID
        End If
        ' datatype is 1 when the product has a sap_finishgood row and 0 otherwise. It travels with
        ' the row into the staging table.
        strSQL = "select s.*,case when fg.productid is null then 0 else 1 end as datatype from sap_WasteFinishGood s left join sap_finishgood fg on s.productid=fg.productid where 0=0 " & strWhere & " order by s.transactionid,s.computerid,s.shopid,s.saledate"

        dt = objDB.List(strSQL, objCnn)
        Dim shopcode As String = ""
        Dim receiptnumber As String = ""
        Dim strSQLInsert1 As New StringBuilder
        Dim saledate1 As Date = Nothing
        If dt.Rows.Count > 0 Then
            For i = 0 To dt.Rows.Count - 1
                shopcode = GetShopInfo(objDB, objCnn, CInt(dt.Rows(i).Item("ShopID")))
                receiptnumber = GetReceiptNumber(objDB, objCnn, dt.Rows(i).Item("ShopID"), dt.Rows(i).Item("doctype"), dt.Rows(i).Item("saledate"), dt.Rows(i).Item("receiptid"), 1)
                saledate1 = dt.Rows(i).Item("saledate")

                strSQLInsert1.Append("insert into sap_reportfinishwate(transactionid,computerid,shopid,area_code,saledate,saledatetext,receiptnumber,productid,productcode,totalamount,datatype)")
                ' saledatetext stores the yyyyMMdd form next to the date value. Appending "" to
                ' receiptnumber turns Nothing into an empty string before escaping.
                strSQLInsert1.Append("values(" & dt.Rows(i).Item("transactionid") & "," & dt.Rows(i).Item("computerid") & "," & dt.Rows(i).Item("shopid") & ",'" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(shopcode) & "'," & FormatDate(saledate1) & ",'" & saledate1.ToString("yyyyMMdd", ci) & "','" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(receiptnumber & "") & "'," & dt.Rows(i).Item("productid") & ",'" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(dt.Rows(i).Item("productcode").ToString()) & "'," & CDec(dt.Rows(i).Item("totalamount")).ToString(ci) & "," & dt.Rows(i).Item("datatype") & ");")

            Next

            ' All waste inserts run as a single batch, unlike the 1000-row chunks in
            ' GetSaleByProduct.
            strSQL = strSQLInsert1.ToString
            objDB.sqlExecute(strSQL, objCnn)
            strSQL = "insert into sap_mappingfinishwate(transactionid,computerid,shopid,saledate)select distinct transactionid,computerid,shopid,saledate from sap_reportfinishwate where alreadyexporttoerp=0;"
            objDB.sqlExecute(strSQL, objCnn)
        End If

        ' The read-back runs even when no new rows were staged, and it ignores the shopID and date
        ' filters. It covers every unexported row. Because of the inner joins, a staged row with
        ' several payment rows yields several records, and a row with no payment row yields none.
        strSQL = "SELECT s.*,p.paytypecode FROM sap_reportfinishwate s INNER JOIN paydetail pd ON s.transactionid=pd.transactionid AND s.computerid=pd.computerid INNER JOIN paytype p ON pd.paytypeid=p.typeid where alreadyexporttoerp=0 ORDER BY s.saledate,s.shopid,s.datatype,s.receiptnumber,s.productcode"
        dtFinishWasteReport = objDB.List(strSQL, objCnn)


        If dtFinishWasteReport.Rows.Count > 0 Then
            For i = 0 To dtFinishWasteReport.Rows.Count - 1
                objData = New Ordertransaction
                objData.ShopCode = dtFinishWasteReport.Rows(i).Item("area_code")
                saleDate = dtFinishWasteReport.Rows(i).Item("saledate")
                objData.TransactionNumber = dtFinishWasteReport.Rows(i).Item("receiptnumber")
                objData.SaleDate = dtFinishWasteReport.Rows(i).Item("saledate")
                objData.ReceiptTotalAmount = CDec(dtFinishWasteReport.Rows(i).Item("totalamount"))
                objData.QueueName = dtFinishWasteReport.Rows(i).Item("productcode")
                ' xDataType carries the 0/1 finish-good flag computed in the source query.
                objData.xDataType = CInt(dtFinishWasteReport.Rows(i).Item("DataType"))
                objData.PayTypeCode = CStr(dtFinishWasteReport.Rows(i).Item("paytypecode"))
                lstData.Add(objData)
            Next
        End If
        Return lstData
    End Function

#End Region

#End Region

End Class

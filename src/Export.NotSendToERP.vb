' Finds order transactions that have not yet been passed to the ERP mapping tables, and checks
' whether one transaction qualifies for full-tax-invoice export. Each query method starts from an
' empty condition string and adds optional shop and date filters. It joins that string into its
' SQL and runs it through objDB.List on the caller's open MySQL connection. ToIntegerList cleans
' the comma-separated status list before it goes into an IN clause.
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Math
Imports CLRUtility

Partial Public Class Export


#Region "Enum"

    Public Enum DocumentTypeName
        TransferOrder = 3
        DirectReceiveOrder = 39
        ReceiveOrderFromTransfer = 25
    End Enum

#End Region

#Region "Member functions"


    Private Shared Function CheckTransactionFullTaxInvoice(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer, ByVal fromDate As Date, ByVal toDate As Date, ByVal transactionID As Integer, ByVal computerID As Integer, ByVal transactionStatusID As String) As Boolean
        Dim sSQL As String = ""
        Dim objdt As New DataTable

        Dim sCon As String = ""
        ' Comparing a Date with Nothing compares it with the default Date, so the range filter
        ' applies only when both bounds are set; if either bound is unset, no date filter is
        ' added.
        If fromDate <> Nothing And toDate <> Nothing Then
            sCon &= " And ot.SaleDate>=" & Utilitys.FormatDate(fromDate) & " And ot.SaleDate<=" & Utilitys.FormatDate(toDate)
        End If
        ' A shopID of -1 means every shop, so no shop filter is added.
        If shopID <> -1 Then
            sCon &= " And ot.ShopID=" & shopID
        End If
        ' The inner join keeps a transaction only if it has a full-tax-invoice row for the same
        ' transactionid and computerid pair, its status is in the list, and it is not yet flagged
        ' as exported.
        sSQL = "select * from ordertransaction ot inner join ordertransactionfulltaxinvoice otf on ot.transactionid=otf.TransactionID and ot.computerid=otf.computerid  where ot.transactionid=" & transactionID & " and ot.computerid=" & computerID & " and ot.transactionstatusid in(" & ToIntegerList(transactionStatusID) & ") and ot.alreadyexporttoerp=0" & sCon
        objdt = objDB.List(sSQL, objCnn)
        If objdt.Rows.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Splits on commas and keeps only entries that parse as integers, so " 2, x,11" becomes
    ''' "2,11"; Nothing or an all-invalid list gives an empty string.
    ''' </summary>
    Private Shared Function ToIntegerList(ByVal values As String) As String
        If values Is Nothing Then
            Return ""
        End If
        Dim ids As New List(Of String)
        For Each value As String In values.Split(","c)
            Dim id As Integer
            If Integer.TryParse(value.Trim(), id) Then
                ids.Add(id.ToString())
            End If
        Next
        Return String.Join(",", ids)
    End Function


    Private Shared Function GetTransactionFinishWateNotSendToERP(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer, ByVal fromDate As Date, ByVal toDate As Date, ByVal transactionstatusid As String) As DataTable
        Dim sSQL As String = ""
        Dim objdt As New DataTable
        Dim sCon As String = ""
        If fromDate <> Nothing And toDate <> Nothing Then
            sCon &= " And a.SaleDate>=" & Utilitys.FormatDate(fromDate) & " And a.SaleDate<=" & Utilitys.FormatDate(toDate)
        End If
        If shopID <> -1 Then
            sCon &= " And a.ShopID=" & shopID
        End If
        ' The left join keeps only status-11 transactions with no row in sap_mappingfinishwate,
        ' and returns each matching shop once.
        sSQL = "select distinct a.shopid from ordertransaction a left join sap_mappingfinishwate b on a.transactionid=b.transactionid and a.computerid=b.computerid  where  a.transactionstatusid=11 and b.transactionid is null " & sCon
        objdt = objDB.List(sSQL, objCnn)
        Return objdt
    End Function

    Private Shared Function GetTransactionNotSendToERP(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim sSQL As String = ""
        Dim objdt As New DataTable
        Dim sCon As String = ""
        If shopID <> -1 Then
            sCon &= " And ot.ShopID=" & shopID
        End If
        ' Works like the query above but for status-2 transactions missing from
        ' sap_mappingordertransaction.
        sSQL = "select distinct ot.shopid from ordertransaction ot left join sap_mappingordertransaction sb on ot.transactionid=sb.transactionid and ot.computerid=sb.computerid where sb.transactionid is null and ot.transactionstatusid=2 " & sCon
        objdt = objDB.List(sSQL, objCnn)
        Return objdt
    End Function

    Private Shared Function GetSaleByProductNotSendToERP(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim sSQL As String = ""
        Dim objdt As New DataTable
        Dim sCon As String = ""
        If shopID <> -1 Then
            sCon &= " And ot.ShopID=" & shopID
        End If
        ' Rows are matched by shop and sale date rather than by transaction, so a shop is listed
        ' if any of its status-2 sale dates has no mapping row.
        sSQL = "select distinct ot.shopid from ordertransaction ot left join sap_mappingsalebyproduct sb on ot.shopid=sb.shopid and ot.saledate=sb.saledate where sb.saledate is null and ot.transactionstatusid=2 " & sCon
        objdt = objDB.List(sSQL, objCnn)
        Return objdt
    End Function


#End Region

End Class

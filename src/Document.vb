' Holds one stock document as plain in-memory values with no behavior of its own. Document carries
' the header fields and owns a list of DocumentDetail rows. Each row repeats DocumentID and
' ShopID. Nothing in these classes fills, links or checks those values, so the code that builds a
' Document must keep them consistent with the header.
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports MySql.Data.MySqlClient
''' <summary>
''' Every member is an auto-property, so reading an unset one returns the language default: 0 for
''' Integer and Decimal, Nothing for String and List, and Date.MinValue for Date.
''' </summary>
Public Class Document
    'Property
    Public Property DocumentID As Integer
    Public Property ShopID As Integer
    ''' <summary>
    ''' The empty parentheses on ShopCode() and on the ...By() properties are an empty parameter
    ''' list. These properties behave exactly like the others.
    ''' </summary>
    Public Property ShopCode() As String
    Public Property VendorID As Integer
    Public Property VendorGroupID As Integer
    Public Property DocumentTypeID As Integer
    Public Property DocumentYear As Integer
    Public Property DocumentMonth As Integer
    Public Property Number As Integer
    Public Property DocumentNumber As String
    Public Property DocumentNumberSAP As String
    ''' <summary>
    ''' An unset DocumentDate, DueDate or audit date reads as Date.MinValue, so code reading them
    ''' cannot tell "never set" from a real value by type alone.
    ''' </summary>
    Public Property DocumentDate As Date
    Public Property InputBy() As Integer
    Public Property UpdateBy() As Integer
    Public Property ApproveBy() As Integer
    Public Property VoidBy() As Integer
    Public Property ReceiveBy() As Integer
    Public Property DocumentStatus As Integer
    Public Property InvoiceRef As String
    Public Property DocumentIDRef As Integer
    Public Property DocIDRefShopID As Integer
    Public Property ToInvID As Integer
    Public Property ToInvCode As String
    Public Property FromInvID As Integer
    Public Property FromInvCode As String
    Public Property CompareAmountFromType As Integer
    Public Property IsSmallUnit As Integer
    Public Property Remark As String
    Public Property TermOfPayment As Integer
    Public Property DueDate As Date
    Public Property DocumentHeader As Integer
    Public Property CreditDay As Integer
    Public Property InsertDate As Date
    Public Property UpdateDate As Date
    Public Property ApproveDate As Date
    Public Property CancelDate As Date
    Public Property NewSend As Integer
    Public Property CurrentAccessStaff() As Integer
    ''' <summary>
    ''' VATPercent is stored as given. Nothing here derives it from or applies it to the detail
    ''' amounts.
    ''' </summary>
    Public Property VATPercent As Decimal
    Public Property DocumentBatchID As Integer
    Public Property DocumentBatchShopID As Integer
    Public Property AlreadyExportToHQ As Integer
    Public Property AlreadyExportToBranch As Integer
    Public Property AlreadyExportToERP As Integer

    ''' <summary>
    ''' DocumentDetails stays Nothing until a caller assigns a list, so adding rows to a fresh
    ''' Document needs a new List first.
    ''' </summary>
    Public Property DocumentDetails() As List(Of DocumentDetail)

End Class

''' <summary>
''' One line item of a Document. Adding a row to Document.DocumentDetails does not copy the header's
''' DocumentID or ShopID into it; those must be set separately.
''' </summary>
Public Class DocumentDetail
    Public Property DocDetailID As Integer
    Public Property DocumentID As Integer
    Public Property ShopID As Integer
    Public Property ProductID As Integer
    Public Property ProductCode As String
    Public Property ProductUnit As Integer
    Public Property ProductAmount As Decimal
    Public Property ProductDiscount As Decimal
    Public Property ProductTax As Decimal
    Public Property ProductPricePerUnit As Decimal
    Public Property MarkUp As Decimal
    Public Property PricePerUnitBeforeMark As Decimal
    Public Property ProductTaxType As Integer
    Public Property ProductTaxIn As Decimal
    Public Property ProductDiscountAmount As Decimal
    Public Property UnitName As String
    Public Property UnitSmallAmount As Decimal
    Public Property RequestSmallAmount As Decimal
    Public Property PrepareSmallAmount As Decimal
    Public Property TransferSmallAmount As Decimal
    Public Property ROSmallAmount As Decimal
    Public Property DefaultInCompare As Integer
    Public Property UnitID As Integer
    Public Property ProductNetPrice As Decimal
    Public Property AdjustLinkGroup As Integer
End Class

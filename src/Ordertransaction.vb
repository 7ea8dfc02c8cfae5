' Models one sales transaction as plain property bags. Ordertransaction holds the header, receipt
' and totals fields plus lists of Orderdetail lines, Paydetail payments and full-tax-invoice
' records. Each Orderdetail in turn carries its own OrderDiscountDetail list. Nothing here
' computes or validates totals: every value, including each list, is filled and read by outside
' code, and the lists stay Nothing until assigned. Only two members have hand-written accessors,
' the untyped full-tax-invoice property and OrderComputerID, whose setter converts its input with
' CInt.
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports MySql.Data.MySqlClient
Public Class Ordertransaction
   
    Public Property TransactionNumber As String
    Public Property BatchNumber As String
    ''' <summary>
    ''' Orderdetail has its own TransactionID and ComputerID. Nothing here copies these header
    ''' values into the lines held in OrderDetail.
    ''' </summary>
    Public Property TransactionID As Integer
    Public Property ComputerID As Integer
    ''' <summary>
    ''' Unset time properties read as Date.MinValue, the Date default.
    ''' </summary>
    Public Property ReserveTime As Date

    Public Property ReserveStaffID As Integer
    Public Property OpenTime As Date
    Public Property OpenStaffID As Integer
    Public Property PaidTime As Date
    Public Property PaidStaffID As Integer
    Public Property CloseTime As Date
    Public Property CommStaffID As Integer
    ''' <summary>
    ''' The percent and amount discounts are independent stored values. No code here derives one
    ''' from the other or from the receipt totals.
    ''' </summary>
    Public Property OtherPercentDiscount As Decimal
    Public Property OtherAmountDiscount As Decimal
    Public Property TransactionStatusID As Integer
    Public Property TransactionStatusName As String
    Public Property SaleMode As Integer
    Public Property TransactionName As String
    Public Property QueueName As String
    Public Property NoCustomer As Integer
    Public Property DocType As Integer

    Public Property ReceiptYear As Integer
    Public Property ReceiptMonth As Integer
    Public Property ReceiptID As Integer
    Public Property SaleDate As Date
    Public Property ShopID As Integer
    Public Property ShopCode As String
    Public Property StockInvID As Integer
    ''' <summary>
    ''' The VAT, service charge and receipt totals are stored figures only. Changing VATPercent or
    ''' ServiceChargePercent does not recompute them.
    ''' </summary>
    Public Property TransactionVAT As Decimal
    Public Property TransactionExcludeVAT As Decimal
    Public Property ServiceCharge As Decimal
    Public Property ServiceChargeVAT As Decimal
    Public Property TransactionVATable As Decimal
    Public Property ReceiptSalePrice As Decimal
    Public Property ReceiptPayPrice As Decimal
    Public Property ReceiptDiscount As Decimal
    Public Property ReceiptTotalAmount As Decimal
    Public Property VATPercent As Decimal
    Public Property ServiceChargePercent As Decimal
    Public Property IsCalculateServiceCharge As Integer
    Public Property SessionID As Integer
    Public Property CloseComputerID As Integer
    Public Property VoidStaffID As Integer
    Public Property VoidReason As String
    Public Property VoidTime As Date
    Public Property MemberDiscountID As Integer
    Public Property MemberPriceDiscountID As Integer
    Public Property StaffDiscountID As Integer
    Public Property CouponDiscountID As Integer
    Public Property CouponDiscountTypeID As Integer
    Public Property MemberPriceGroupID As Integer
    Public Property StaffPriceGroupID As Integer
    Public Property CalculateProductFromMainPrice As Integer
    Public Property HasOrder As Integer
    Public Property NoPrintBillDetail As Integer
    Public Property TransactionNote As String
    Public Property CurrentAccessComputer As Integer
    Public Property UpdateDate As Date
    Public Property BeginTime As Date
    Public Property EndTime As Date
    Public Property TableID As Integer
    Public Property ReferenceNo As String
    Public Property Ref_Batch As String
    ''' <summary>
    ''' Stays Nothing until assigned, so callers must create the list before adding lines.
    ''' </summary>
    Public Property OrderDetail As List(Of Orderdetail)
    ''' <summary>
    ''' Declared without an As clause, so its type is Object. The getter hands back the private list
    ''' as Object, and callers need a cast or late binding to use list members.
    ''' </summary>
    Public Property OrderTransactionFulltaxInvoice
        Get
            Return Me._OrderTransactionFulltax
        End Get
        Set(ByVal value)
            Me._OrderTransactionFulltax = value
        End Set
    End Property
    ''' <summary>
    ''' Payment rows, Nothing until assigned. CashAmount and CreditAmount are not summed from this
    ''' list by this class.
    ''' </summary>
    Public Property Paydetail As List(Of Paydetail)
    Public Property PayTypeCode As String
    Public Property Series_No As String
    Public Property CashAmount As Decimal
    Public Property CreditAmount As Decimal
    Public Property ConditionType As String
    Public Property Line As String
    Public Property FOCQty As Integer
    Public Property CustomerCode As String
    Public Property xDataType As Integer
    ''' <summary>
    ''' Backing store for OrderTransactionFulltaxInvoice, reached only through that property.
    ''' </summary>
    Private _OrderTransactionFulltax As List(Of OrderTransactionFullTaxInvoice)

End Class
''' <summary>
''' One ordered item of a transaction. Like the header, it is a plain record whose prices, VAT and
''' discount figures are stored as given rather than calculated here.
''' </summary>
Public Class Orderdetail

    Public Property OrderDetailID As Integer
    Public Property TransactionID As Integer
    Public Property ComputerID As Integer
    Public Property ProductID As Integer
    Public Property ProductCode As String
    Public Property ProductName As String
    Public Property ProductUnitName() As String
    Public Property ProductSetType As Integer
    Public Property OrderStatusID As Integer
    Public Property SaleMode As Integer
    Public Property Amount As Decimal
    Public Property Price As Decimal
    Public Property RetailPrice As Decimal
    Public Property MinimumPrice As Decimal
    Public Property Comment As String
    Public Property OtherFoodName As String
    Public Property OtherProductGroupID As Integer
    Public Property DiscountAllow As Integer
    Public Property ProductTotalPriceRoundingType As Integer
    Public Property LastTransactionID As Integer
    Public Property LastComputerID As Integer
    Public Property PromotionPriceID As Integer
    Public Property PromotionNPriceID As Integer
    Public Property OrderStaffID As Integer
    ''' <summary>
    ''' Also declared without As, so its type is Object. The getter returns the stored Integer
    ''' boxed.
    ''' </summary>
    Public Property OrderComputerID
        Get
            Return Me._OrderComputerID
        End Get
        Set(ByVal value)
            ' CInt converts whatever is assigned. For example, "7" becomes 7, 2.5 becomes 2 and
            ' 3.5 becomes 4 (halves round to even), and Nothing becomes 0. A non-numeric string
            ' throws InvalidCastException, and a number outside Integer range throws
            ' OverflowException.
            Me._OrderComputerID = CInt(value)
        End Set
    End Property
    Public Property OrderTableID As Integer
    Public Property VoidStaffID As Integer
    Public Property VATType As Integer
    Public Property StaffID As Integer
    Public Property HasServiceCharge As Integer
    Public Property CommissionPrice As Decimal
    Public Property CommissionPricevat As Decimal
    Public Property PricePerUnitExcludeVAT As Decimal
    Public Property PricePerUnitIncludeVAT As Decimal
    Public Property SalePriceExcludeVAT As Decimal
    Public Property TotalPriceExcludeVAT As Decimal
    Public Property VATAmount As Decimal
    Public Property ItemDiscount As Decimal
    ''' <summary>
    ''' ItemDiscount, TotalDiscount and OtherDiscount are separate stored values. Nothing here sums
    ''' them from OrderDiscountDetail.
    ''' </summary>
    Public Property TotalDiscount As Decimal
    Public Property OtherDiscount As Decimal
    Public Property ProductPrice As Decimal
    Public Property Voucher As Decimal
    ''' <summary>
    ''' Per-line discount records, Nothing until a caller assigns a list.
    ''' </summary>
    Public Property OrderDiscountDetail As List(Of OrderDiscountDetail)
    Private _OrderComputerID As Integer
End Class

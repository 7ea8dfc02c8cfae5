''' <summary>
''' Holds one full tax invoice record: its number and IDs, the receipt year, month and ID, the
''' invoice name, address and contact fields, the sale, discount, VAT, service charge and payment
''' totals, a NoPrintFullTax value, insert and update times, and void details. Every property is a
''' plain getter and setter over a private field in the two regions, with no validation, derivation
''' or side effects. No call order is enforced, and an unset member returns its type's default:
''' Nothing for String, 0 for Integer and Decimal, Date.MinValue for Date.
''' </summary>
Public Class OrderTransactionFullTaxInvoice

#Region "Private Member"
    ''' <summary>
    ''' FullTaxInvoiceNumber is text while FullTaxInvoiceID is an Integer; the two are independent
    ''' fields, and setting one does not fill in the other.
    ''' </summary>
    Private _FullTaxInvoiceNumber As String
    Private _FullTaxInvoiceID As Integer
    Private _TransactionID As Integer
    Private _ComputerID As Integer
    ''' <summary>
    ''' RefDocType, DocType and FullTaxStatus are raw Integers; any value is stored unchanged, and 0
    ''' is both their default and a storable value.
    ''' </summary>
    Private _RefDocType As Integer
    Private _DocType As Integer
    ''' <summary>
    ''' ReceiptYear and ReceiptMonth accept any Integer, so a month of 0 or 13 is stored without
    ''' complaint and returned exactly as given.
    ''' </summary>
    Private _ReceiptYear As Integer
    Private _ReceiptMonth As Integer
    Private _ReceiptID As Integer
    Private _FullTaxStatus As Integer
    ''' <summary>
    ''' The invoice name, address, city, zip, telephone and note strings read as Nothing until
    ''' assigned, not as empty strings, so string operations on an unset field receive Nothing.
    ''' </summary>
    Private _InvoiceName As String
    Private _InvoiceAddress1 As String
    Private _InvoiceAddress2 As String
    Private _InvoiceCity As String
    ''' <summary>
    ''' InvoiceProvince is held as an Integer alongside InvoiceProvinceLangID, unlike InvoiceCity,
    ''' which is text; no lookup from number to name is made here.
    ''' </summary>
    Private _InvoiceProvince As Integer
    Private _InvoiceProvinceLangID As Integer
    Private _InvoiceZipCode As String
    Private _InvoiceTelephone As String
    Private _InvoiceNote As String
    ''' <summary>
    ''' CloseComputerID is a separate field from ComputerID, so the two can hold different values
    ''' and neither is copied into the other.
    ''' </summary>
    Private _CloseComputerID As Integer
    ''' <summary>
    ''' InvoiceDate, UpdateDate, InsertDate and VoidDate default to Date.MinValue, and no member
    ''' here distinguishes that default from a stored value or sets any of them automatically.
    ''' </summary>
    Private _InvoiceDate As Date
    Private _InvoiceMemberID As Integer
    Private _InvoiceStaffID As Integer
    ''' <summary>
    ''' The money totals are stored separately and never reconciled: for example, TotalSalePrice 200
    ''' with TotalDiscount 20 does not make PaymentAmount 180, which stays at 0 until set.
    ''' </summary>
    Private _TotalSalePrice As Decimal
    Private _TotalDiscount As Decimal
    ''' <summary>
    ''' TransactionVAT and TransactionExcludeVAT are two independent Decimals; this class neither
    ''' splits a gross amount into them nor checks that they add up to anything.
    ''' </summary>
    Private _TransactionVAT As Decimal
    Private _TransactionExcludeVAT As Decimal
    ''' <summary>
    ''' ServiceCharge and ServiceChargeVAT follow the same rule: both are stored as given, with
    ''' negative values accepted and no rounding applied.
    ''' </summary>
    Private _ServiceCharge As Decimal
    Private _ServiceChargeVAT As Decimal
    Private _PaymentAmount As Decimal
    Private _PaymentVAT As Decimal
    Private _NoPrintFullTax As Integer
    Private _UpdateDate As Date
    Private _InsertDate As Date
    ''' <summary>
    ''' VoidStaffID, VoidDate and VoidReason are filled only by whoever sets them; until then they
    ''' read 0, Date.MinValue and Nothing, and setting them does not change FullTaxStatus or any
    ''' other field.
    ''' </summary>
    Private _VoidStaffID As Integer
    Private _VoidDate As Date
    Private _VoidReason As String
#End Region
#Region "Public property"
    Public Property FullTaxInvoiceNumber() As String
        Get
            Return Me._FullTaxInvoiceNumber
        End Get
        Set(ByVal value As String)
            Me._FullTaxInvoiceNumber = value
        End Set
    End Property
    Public Property FullTaxInvoiceID() As Integer
        Get
            Return Me._FullTaxInvoiceID
        End Get
        Set(ByVal value As Integer)
            Me._FullTaxInvoiceID = value
        End Set
    End Property
    Public Property TransactionID() As Integer
        Get
            Return Me._TransactionID
        End Get
        Set(ByVal value As Integer)
            Me._TransactionID = value
        End Set
    End Property
    Public Property ComputerID() As Integer
        Get
            Return Me._ComputerID
        End Get
        Set(ByVal value As Integer)
            Me._ComputerID = value
        End Set
    End Property
    Public Property RefDocType() As Integer
        Get
            Return Me._RefDocType
        End Get
        Set(ByVal value As Integer)
            Me._RefDocType = value
        End Set
    End Property
    Public Property DocType() As Integer
        Get
            Return Me._DocType
        End Get
        Set(ByVal value As Integer)
            Me._DocType = value
        End Set
    End Property
    Public Property ReceiptYear() As Integer
        Get
            Return Me._ReceiptYear
        End Get
        Set(ByVal value As Integer)
            Me._ReceiptYear = value
        End Set
    End Property
    Public Property ReceiptMonth() As Integer
        Get
            Return Me._ReceiptMonth
        End Get
        Set(ByVal value As Integer)
            Me._ReceiptMonth = value
        End Set
    End Property
    Public Property ReceiptID() As Integer
        Get
            Return Me._ReceiptID
        End Get
        Set(ByVal value As Integer)
            Me._ReceiptID = value
        End Set
    End Property
    Public Property FullTaxStatus() As Integer
        Get
            Return Me._FullTaxStatus
        End Get
        Set(ByVal value As Integer)
            Me._FullTaxStatus = value
        End Set
    End Property
    Public Property InvoiceName() As String
        Get
            Return Me._InvoiceName
        End Get
        Set(ByVal value As String)
            Me._InvoiceName = value
        End Set
    End Property
    Public Property InvoiceAddress1() As String
        Get
            Return Me._InvoiceAddress1
        End Get
        Set(ByVal value As String)
            Me._InvoiceAddress1 = value
        End Set
    End Property
    Public Property InvoiceAddress2() As String
        Get
            Return Me._InvoiceAddress2
        End Get
        Set(ByVal value As String)
            Me._InvoiceAddress2 = value
        End Set
    End Property
    Public Property InvoiceCity() As String
        Get
            Return Me._InvoiceCity
        End Get
        Set(ByVal value As String)
            Me._InvoiceCity = value
        End Set
    End Property
    Public Property InvoiceProvince() As Integer
        Get
            Return Me._InvoiceProvince
        End Get
        Set(ByVal value As Integer)
            Me._InvoiceProvince = value
        End Set
    End Property
    Public Property InvoiceProvinceLangID() As Integer
        Get
            Return Me._InvoiceProvinceLangID
        End Get
        Set(ByVal value As Integer)
            Me._InvoiceProvinceLangID = value
        End Set
    End Property
    Public Property InvoiceZipCode() As String
        Get
            Return Me._InvoiceZipCode
        End Get
        Set(ByVal value As String)
            Me._InvoiceZipCode = value
        End Set
    End Property
    Public Property InvoiceTelephone() As String
        Get
            Return Me._InvoiceTelephone
        End Get
        Set(ByVal value As String)
            Me._InvoiceTelephone = value
        End Set
    End Property
    Public Property InvoiceNote() As String
        Get
            Return Me._InvoiceNote
        End Get
        Set(ByVal value As String)
            Me._InvoiceNote = value
        End Set
    End Property
    Public Property CloseComputerID() As Integer
        Get
            Return Me._CloseComputerID
        End Get
        Set(ByVal value As Integer)
            Me._CloseComputerID = value
        End Set
    End Property
    Public Property InvoiceDate() As Date
        Get
            Return Me._InvoiceDate
        End Get
        Set(ByVal value As Date)
            Me._InvoiceDate = value
        End Set
    End Property
    Public Property InvoiceMemberID() As Integer
        Get
            Return Me._InvoiceMemberID
        End Get
        Set(ByVal value As Integer)
            Me._InvoiceMemberID = value
        End Set
    End Property
    Public Property InvoiceStaffID() As Integer
        Get
            Return Me._InvoiceStaffID
        End Get
        Set(ByVal value As Integer)
            Me._InvoiceStaffID = value
        End Set
    End Property
    Public Property TotalSalePrice() As Decimal
        Get
            Return Me._TotalSalePrice
        End Get
        Set(ByVal value As Decimal)
            Me._TotalSalePrice = value
        End Set
    End Property
    Public Property TotalDiscount() As Decimal
        Get
            Return Me._TotalDiscount
        End Get
        Set(ByVal value As Decimal)
            Me._TotalDiscount = value
        End Set
    End Property
    Public Property TransactionVAT() As Decimal
        Get
            Return Me._TransactionVAT
        End Get
        Set(ByVal value As Decimal)
            Me._TransactionVAT = value
        End Set
    End Property
    Public Property TransactionExcludeVAT() As Decimal
        Get
            Return Me._TransactionExcludeVAT
        End Get
        Set(ByVal value As Decimal)
            Me._TransactionExcludeVAT = value
        End Set
    End Property
    Public Property ServiceCharge() As Decimal
        Get
            Return Me._ServiceCharge
        End Get
        Set(ByVal value As Decimal)
            Me._ServiceCharge = value
        End Set
    End Property
    Public Property ServiceChargeVAT() As Decimal
        Get
            Return Me._ServiceChargeVAT
        End Get
        Set(ByVal value As Decimal)
            Me._ServiceChargeVAT = value
        End Set
    End Property
    Public Property PaymentAmount() As Decimal
        Get
            Return Me._PaymentAmount
        End Get
        Set(ByVal value As Decimal)
            Me._PaymentAmount = value
        End Set
    End Property
    Public Property PaymentVAT() As Decimal
        Get
            Return Me._PaymentVAT
        End Get
        Set(ByVal value As Decimal)
            Me._PaymentVAT = value
        End Set
    End Property
    Public Property NoPrintFullTax() As Integer
        Get
            Return Me._NoPrintFullTax
        End Get
        Set(ByVal value As Integer)
            Me._NoPrintFullTax = value
        End Set
    End Property
    Public Property UpdateDate() As Date
        Get
            Return Me._UpdateDate
        End Get
        Set(ByVal value As Date)
            Me._UpdateDate = value
        End Set
    End Property
    Public Property InsertDate() As Date
        Get
            Return Me._InsertDate
        End Get
        Set(ByVal value As Date)
            Me._InsertDate = value
        End Set
    End Property
    Public Property VoidStaffID() As Integer
        Get
            Return Me._VoidStaffID
        End Get
        Set(ByVal value As Integer)
            Me._VoidStaffID = value
        End Set
    End Property
    Public Property VoidDate() As Date
        Get
            Return Me._VoidDate
        End Get
        Set(ByVal value As Date)
            Me._VoidDate = value
        End Set
    End Property
    Public Property VoidReason() As String
        Get
            Return Me._VoidReason
        End Get
        Set(ByVal value As String)
            Me._VoidReason = value
        End Set
    End Property
#End Region
End Class

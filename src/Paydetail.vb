''' <summary>
''' Holds one payment line of a transaction: its IDs, pay type and amount, card, smartcard, cheque
''' and bank details, the payment VAT and prepaid discount percent, and the Paid and IsFromEDC
''' Integers. Each public property reads or writes one private field directly, with no checks or
''' side effects, so the card, cheque and smartcard groups can be filled in any combination, and
''' none is cleared when another is set. Unset members read as Nothing, 0 or Date.MinValue,
''' depending on type.
''' </summary>
Public Class Paydetail

    Private _PayDetailID As Integer
    Private _TransactionID As Integer
    Private _ComputerID As Integer
    ''' <summary>
    ''' PayTypeID is a raw Integer; nothing here ties it to which of the card, cheque or smartcard
    ''' fields are filled, so keeping them consistent is left to callers.
    ''' </summary>
    Private _PayTypeID As Integer
    ''' <summary>
    ''' Amount and PaymentVAT are independent Decimals; setting Amount to 500 leaves PaymentVAT at 0
    ''' until it is assigned.
    ''' </summary>
    Private _Amount As Decimal
    Private _SmartcardID As Integer
    Private _SmartcardType As Integer
    Private _CardProductLevelID As Integer
    ''' <summary>
    ''' CreditCardNo is a String, so leading zeros and any separators the caller includes are kept
    ''' exactly as supplied.
    ''' </summary>
    Private _CreditCardNo As String
    ''' <summary>
    ''' ExpireMonth and ExpireYear accept any Integer, so a month outside 1 to 12, or a year of
    ''' either two or four digits, is stored as given with no check.
    ''' </summary>
    Private _ExpireMonth As Integer
    Private _ExpireYear As Integer
    Private _ChequeNumber As String
    ''' <summary>
    ''' ChequeDate reads Date.MinValue until set, so a Paydetail whose cheque fields were never
    ''' filled returns Date.MinValue here and Nothing from ChequeNumber.
    ''' </summary>
    Private _ChequeDate As Date
    ''' <summary>
    ''' BankName is typed Integer, not String, so it holds a number rather than text.
    ''' </summary>
    Private _BankName As Integer
    Private _CreditCardType As Integer
    Private _PaidByName As String
    ''' <summary>
    ''' Paid and IsFromEDC are Integers rather than Booleans, so values other than 0 and 1 are
    ''' stored unchanged, and any test on them has to choose a rule, such as nonzero or equal to 1.
    ''' </summary>
    Private _Paid As Integer
    Private _PaymentVAT As Decimal
    ''' <summary>
    ''' PrepaidDiscountPercent is stored as given and is never applied to Amount here; a value of 10
    ''' with Amount 500 leaves Amount at 500.
    ''' </summary>
    Private _PrepaidDiscountPercent As Decimal
    Private _IsFromEDC As Integer


    Public Property PayDetailID() As Integer
        Get
            Return Me._PayDetailID
        End Get
        Set(ByVal value As Integer)
            Me._PayDetailID = value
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

    Public Property PayTypeID() As Integer
        Get
            Return Me._PayTypeID
        End Get
        Set(ByVal value As Integer)
            Me._PayTypeID = value
        End Set
    End Property

    Public Property Amount() As Decimal
        Get
            Return Me._Amount
        End Get
        Set(ByVal value As Decimal)
            Me._Amount = value
        End Set
    End Property

    Public Property SmartcardID() As Integer
        Get
            Return Me._SmartcardID
        End Get
        Set(ByVal value As Integer)
            Me._SmartcardID = value
        End Set
    End Property

    Public Property SmartcardType() As Integer
        Get
            Return Me._SmartcardType
        End Get
        Set(ByVal value As Integer)
            Me._SmartcardType = value
        End Set
    End Property

    Public Property CardProductLevelID() As Integer
        Get
            Return Me._CardProductLevelID
        End Get
        Set(ByVal value As Integer)
            Me._CardProductLevelID = value
        End Set
    End Property

    Public Property CreditCardNo() As String
        Get
            Return Me._CreditCardNo
        End Get
        Set(ByVal value As String)
            Me._CreditCardNo = value
        End Set
    End Property

    Public Property ExpireMonth() As Integer
        Get
            Return Me._ExpireMonth
        End Get
        Set(ByVal value As Integer)
            Me._ExpireMonth = value
        End Set
    End Property

    Public Property ExpireYear() As Integer
        Get
            Return Me._ExpireYear
        End Get
        Set(ByVal value As Integer)
            Me._ExpireYear = value
        End Set
    End Property

    Public Property ChequeNumber() As String
        Get
            Return Me._ChequeNumber
        End Get
        Set(ByVal value As String)
            Me._ChequeNumber = value
        End Set
    End Property

    Public Property ChequeDate() As Date
        Get
            Return Me._ChequeDate
        End Get
        Set(ByVal value As Date)
            Me._ChequeDate = value
        End Set
    End Property

    Public Property BankName() As Integer
        Get
            Return Me._BankName
        End Get
        Set(ByVal value As Integer)
            Me._BankName = value
        End Set
    End Property

    Public Property CreditCardType() As Integer
        Get
            Return Me._CreditCardType
        End Get
        Set(ByVal value As Integer)
            Me._CreditCardType = value
        End Set
    End Property

    Public Property PaidByName() As String
        Get
            Return Me._PaidByName
        End Get
        Set(ByVal value As String)
            Me._PaidByName = value
        End Set
    End Property

    Public Property Paid() As Integer
        Get
            Return Me._Paid
        End Get
        Set(ByVal value As Integer)
            Me._Paid = value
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

    Public Property PrepaidDiscountPercent() As Decimal
        Get
            Return Me._PrepaidDiscountPercent
        End Get
        Set(ByVal value As Decimal)
            Me._PrepaidDiscountPercent = value
        End Set
    End Property

    Public Property IsFromEDC() As Integer
        Get
            Return Me._IsFromEDC
        End Get
        Set(ByVal value As Integer)
            Me._IsFromEDC = value
        End Set
    End Property
End Class

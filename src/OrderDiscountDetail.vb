''' <summary>
''' Holds the discount and price figures for one order detail row, along with its OrderDetailID,
''' TransactionID, ComputerID and FoodID. Every property is a direct pass-through to its private
''' field, so the seven discount amounts, the sale price, VAT and service charge, and the two totals
''' are stored independently and never recomputed from one another. All fields are Integer or
''' Decimal, so a new instance reads 0 for every member.
''' </summary>
Public Class OrderDiscountDetail

    ''' <summary>
    ''' These identifiers are plain Integers with no uniqueness or range check; 0 is both the
    ''' default and a storable value, so 0 alone cannot show that an ID was never set.
    ''' </summary>
    Private _OrderDetailID As Integer
    Private _TransactionID As Integer
    Private _ComputerID As Integer
    Private _FoodID As Integer
    ''' <summary>
    ''' Each discount is its own Decimal and nothing here adds them up; MemberDiscount 10 and
    ''' CouponDiscount 5 make a total discount of 15 only if caller code sums them.
    ''' </summary>
    Private _MemberDiscount As Decimal
    Private _StaffDiscount As Decimal
    Private _CouponDiscount As Decimal
    ''' <summary>
    ''' OtherPercentDiscount has the same Decimal type as the amount discounts, and no conversion is
    ''' applied on get or set, so whatever scale the caller stores is returned unchanged.
    ''' </summary>
    Private _OtherPercentDiscount As Decimal
    Private _EachProductOtherDiscount As Decimal
    Private _VoucherDiscount As Decimal
    Private _PricePromotionDiscount As Decimal
    Private _SalePrice As Decimal
    Private _SaleVAT As Decimal
    Private _SaleServiceCharge As Decimal
    Private _TotalRetailPrice As Decimal
    ''' <summary>
    ''' TotalPrice is not derived from SalePrice or the discounts: on a new instance with SalePrice
    ''' set to 100 and MemberDiscount to 10, TotalPrice still reads 0 until it is assigned.
    ''' </summary>
    Private _TotalPrice As Decimal

    Public Property OrderDetailID() As Integer
        Get
            Return Me._OrderDetailID
        End Get
        Set(ByVal value As Integer)
            Me._OrderDetailID = value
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

    Public Property FoodID() As Integer
        Get
            Return Me._FoodID
        End Get
        Set(ByVal value As Integer)
            Me._FoodID = value
        End Set
    End Property

    ''' <summary>
    ''' The setters here store any Decimal, negative values included, without rounding or limits.
    ''' </summary>
    Public Property MemberDiscount() As Decimal
        Get
            Return Me._MemberDiscount
        End Get
        Set(ByVal value As Decimal)
            Me._MemberDiscount = value
        End Set
    End Property

    Public Property StaffDiscount() As Decimal
        Get
            Return Me._StaffDiscount
        End Get
        Set(ByVal value As Decimal)
            Me._StaffDiscount = value
        End Set
    End Property

    Public Property CouponDiscount() As Decimal
        Get
            Return Me._CouponDiscount
        End Get
        Set(ByVal value As Decimal)
            Me._CouponDiscount = value
        End Set
    End Property

    Public Property OtherPercentDiscount() As Decimal
        Get
            Return Me._OtherPercentDiscount
        End Get
        Set(ByVal value As Decimal)
            Me._OtherPercentDiscount = value
        End Set
    End Property

    Public Property EachProductOtherDiscount() As Decimal
        Get
            Return Me._EachProductOtherDiscount
        End Get
        Set(ByVal value As Decimal)
            Me._EachProductOtherDiscount = value
        End Set
    End Property

    Public Property VoucherDiscount() As Decimal
        Get
            Return Me._VoucherDiscount
        End Get
        Set(ByVal value As Decimal)
            Me._VoucherDiscount = value
        End Set
    End Property

    Public Property PricePromotionDiscount() As Decimal
        Get
            Return Me._PricePromotionDiscount
        End Get
        Set(ByVal value As Decimal)
            Me._PricePromotionDiscount = value
        End Set
    End Property

    Public Property SalePrice() As Decimal
        Get
            Return Me._SalePrice
        End Get
        Set(ByVal value As Decimal)
            Me._SalePrice = value
        End Set
    End Property

    Public Property SaleVAT() As Decimal
        Get
            Return Me._SaleVAT
        End Get
        Set(ByVal value As Decimal)
            Me._SaleVAT = value
        End Set
    End Property

    Public Property SaleServiceCharge() As Decimal
        Get
            Return Me._SaleServiceCharge
        End Get
        Set(ByVal value As Decimal)
            Me._SaleServiceCharge = value
        End Set
    End Property

    Public Property TotalRetailPrice() As Decimal
        Get
            Return Me._TotalRetailPrice
        End Get
        Set(ByVal value As Decimal)
            Me._TotalRetailPrice = value
        End Set
    End Property

    Public Property TotalPrice() As Decimal
        Get
            Return Me._TotalPrice
        End Get
        Set(ByVal value As Decimal)
            Me._TotalPrice = value
        End Set
    End Property
End Class

''' <summary>
''' Stores one order detail's product link data: the OrderDetailID, TransactionID and ComputerID
''' identifiers, ProductID, OrderLinkID, PGroupID and SetGroupNo as Integers, and two commission
''' amounts as Decimals. Each property simply reads or writes its own private field with no checks,
''' and every member starts at 0.
''' </summary>
Public Class OrderSpaProductLinkDetail

    Private _OrderDetailID As Integer
    Private _TransactionID As Integer
    Private _ComputerID As Integer
    Private _ProductID As Integer
    Private _OrderLinkID As Integer
    ''' <summary>
    ''' CommissionPrice and CommissionPriceVAT are separate values and neither is computed from the
    ''' other, so setting CommissionPrice to 100 leaves CommissionPriceVAT at 0 until it is set.
    ''' </summary>
    Private _CommissionPrice As Decimal
    Private _CommissionPriceVAT As Decimal
    ''' <summary>
    ''' PGroupID and SetGroupNo are stored as given with no range check; because both default to 0,
    ''' a row where they were never set looks the same as one where they were set to 0.
    ''' </summary>
    Private _PGroupID As Integer
    Private _SetGroupNo As Integer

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

    Public Property ProductID() As Integer
        Get
            Return Me._ProductID
        End Get
        Set(ByVal value As Integer)
            Me._ProductID = value
        End Set
    End Property

    Public Property OrderLinkID() As Integer
        Get
            Return Me._OrderLinkID
        End Get
        Set(ByVal value As Integer)
            Me._OrderLinkID = value
        End Set
    End Property

    Public Property CommissionPrice() As Decimal
        Get
            Return Me._CommissionPrice
        End Get
        Set(ByVal value As Decimal)
            Me._CommissionPrice = value
        End Set
    End Property

    Public Property CommissionPriceVAT() As Decimal
        Get
            Return Me._CommissionPriceVAT
        End Get
        Set(ByVal value As Decimal)
            Me._CommissionPriceVAT = value
        End Set
    End Property

    Public Property PGroupID() As Integer
        Get
            Return Me._PGroupID
        End Get
        Set(ByVal value As Integer)
            Me._PGroupID = value
        End Set
    End Property

    Public Property SetGroupNo() As Integer
        Get
            Return Me._SetGroupNo
        End Get
        Set(ByVal value As Integer)
            Me._SetGroupNo = value
        End Set
    End Property

End Class

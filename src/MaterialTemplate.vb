''' <summary>
''' Carries one material line as a set of independent values: codes, dates and unit names as String,
''' and the Per and Quantity amounts as Decimal. Each public property reads or writes exactly one
''' private backing field, with no checks, conversion or side effects, so setting one value never
''' changes another. No call order is enforced; any property may be set or read at any time, and a
''' value never assigned reads as its type's default.
''' </summary>
Public Class MaterialTemplate
    Private _WHCode As String
    Private _ShopCode As String
    ''' <summary>
    ''' Kept as text rather than Date, so whatever format the caller supplies is stored and returned
    ''' unchanged; no parsing happens here, and a string that is not a valid date is accepted as is.
    ''' </summary>
    Private _DocumentDate As String
    Private _MaterialCode As String
    ''' <summary>
    ''' Held beside MaterialCode as a separate field; assigning one leaves the other untouched, so a
    ''' caller that needs both must set both.
    ''' </summary>
    Private _MaterialCodeOld As String
    Private _SaleUnitName As String
    Private _BaseUnitName As String
    ''' <summary>
    ''' Per and Quantity start at 0 and are never multiplied or otherwise related here; for example,
    ''' setting Quantity to 12 while Per is still 0 stores and returns 12 and 0 exactly as given.
    ''' </summary>
    Private _Per As Decimal
    Private _Quantity As Decimal
    Private _ToShopCode As String
    ''' <summary>
    ''' The field and its property both use the spelling StorageLocaion, so anything that binds to
    ''' members by name has to use that exact spelling.
    ''' </summary>
    Private _StorageLocaion As String
    Private _RefDoc As String
    Private _STO As String
    ''' <summary>
    ''' Period is plain text as well, stored with no format or range check.
    ''' </summary>
    Private _Period As String
    ''' <summary>
    ''' Like every String member here, LoadingWH reads as Nothing rather than an empty string until
    ''' assigned, so code that concatenates or compares it before assignment receives Nothing.
    ''' </summary>
    Private _LoadingWH As String

    Public Property WHCode() As String
        Get
            Return Me._WHCode
        End Get
        Set(ByVal value As String)
            Me._WHCode = value
        End Set
    End Property

    Public Property ShopCode() As String
        Get
            Return Me._ShopCode
        End Get
        Set(ByVal value As String)
            Me._ShopCode = value
        End Set
    End Property

    Public Property DocumentDate() As String
        Get
            Return Me._DocumentDate
        End Get
        Set(ByVal value As String)
            Me._DocumentDate = value
        End Set
    End Property

    Public Property MaterialCode() As String
        Get
            Return Me._MaterialCode
        End Get
        Set(ByVal value As String)
            Me._MaterialCode = value
        End Set
    End Property

    Public Property MaterialCodeOld() As String
        Get
            Return Me._MaterialCodeOld
        End Get
        Set(ByVal value As String)
            Me._MaterialCodeOld = value
        End Set
    End Property

    Public Property SaleUnitName() As String
        Get
            Return Me._SaleUnitName
        End Get
        Set(ByVal value As String)
            Me._SaleUnitName = value
        End Set
    End Property

    Public Property BaseUnitName() As String
        Get
            Return Me._BaseUnitName
        End Get
        Set(ByVal value As String)
            Me._BaseUnitName = value
        End Set
    End Property

    Public Property Per() As Decimal
        Get
            Return Me._Per
        End Get
        Set(ByVal value As Decimal)
            Me._Per = value
        End Set
    End Property

    Public Property Quantity() As Decimal
        Get
            Return Me._Quantity
        End Get
        Set(ByVal value As Decimal)
            Me._Quantity = value
        End Set
    End Property

    Public Property ToShopCode() As String
        Get
            Return Me._ToShopCode
        End Get
        Set(ByVal value As String)
            Me._ToShopCode = value
        End Set
    End Property

    Public Property StorageLocaion() As String
        Get
            Return Me._StorageLocaion
        End Get
        Set(ByVal value As String)
            Me._StorageLocaion = value
        End Set
    End Property

    Public Property RefDoc() As String
        Get
            Return Me._RefDoc
        End Get
        Set(ByVal value As String)
            Me._RefDoc = value
        End Set
    End Property

    Public Property STO() As String
        Get
            Return Me._STO
        End Get
        Set(ByVal value As String)
            Me._STO = value
        End Set
    End Property

    Public Property Period() As String
        Get
            Return Me._Period
        End Get
        Set(ByVal value As String)
            Me._Period = value
        End Set
    End Property

    Public Property LoadingWH() As String
        Get
            Return Me._LoadingWH
        End Get
        Set(ByVal value As String)
            Me._LoadingWH = value
        End Set
    End Property
End Class

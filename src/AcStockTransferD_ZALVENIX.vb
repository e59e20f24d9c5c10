''' <summary>
''' Holds the values of one stock transfer detail line: its document identifiers, the warehouse and
''' company codes, a shipped date, a host detail number, the item with its name, received quantity
''' and unit, and the company and user IDs. Each property only reads and writes its own private
''' field, with no checks, conversion or events, so a value stored by a caller comes back unchanged.
''' An unset string property returns Nothing, and the quantity and detail number return zero.
''' ShippedDt is a Date, so when unset it returns Date.MinValue rather than Nothing, and a caller
''' that needs to know whether the date was ever set must compare it against that value.
''' </summary>
Public Class AcStockTransferD_ZALVENIX

    Private _DocumentType As String
    Public Property DocumentType As String
        Get
            Return Me._DocumentType
        End Get
        Set(ByVal value As String)
            Me._DocumentType = value
        End Set
    End Property

    Private _OrderType As String
    Public Property OrderType As String
        Get
            Return Me._OrderType
        End Get
        Set(ByVal value As String)
            Me._OrderType = value
        End Set
    End Property

    Private _SONo As String
    Public Property SONo As String
        Get
            Return Me._SONo
        End Get
        Set(ByVal value As String)
            Me._SONo = value
        End Set
    End Property

    Private _WarehouseCode As String
    Public Property WarehouseCode As String
        Get
            Return Me._WarehouseCode
        End Get
        Set(ByVal value As String)
            Me._WarehouseCode = value
        End Set
    End Property

    Private _CompanyCode As String
    Public Property CompanyCode As String
        Get
            Return Me._CompanyCode
        End Get
        Set(ByVal value As String)
            Me._CompanyCode = value
        End Set
    End Property

    Private _ShippedDt As Date
    Public Property ShippedDt As Date
        Get
            Return Me._ShippedDt
        End Get
        Set(ByVal value As Date)
            Me._ShippedDt = value
        End Set
    End Property

    Private _HostDetailNo As Integer
    Public Property HostDetailNo As Integer
        Get
            Return Me._HostDetailNo
        End Get
        Set(ByVal value As Integer)
            Me._HostDetailNo = value
        End Set
    End Property

    Private _SKU As String
    Public Property SKU As String
        Get
            Return Me._SKU
        End Get
        Set(ByVal value As String)
            Me._SKU = value
        End Set
    End Property

    Private _Fullname As String
    Public Property Fullname As String
        Get
            Return Me._Fullname
        End Get
        Set(ByVal value As String)
            Me._Fullname = value
        End Set
    End Property

    Private _ReceivedQty As Decimal
    Public Property ReceivedQty As Decimal
        Get
            Return Me._ReceivedQty
        End Get
        Set(ByVal value As Decimal)
            Me._ReceivedQty = value
        End Set
    End Property

    Private _UOM As String
    Public Property UOM As String
        Get
            Return Me._UOM
        End Get
        Set(ByVal value As String)
            Me._UOM = value
        End Set
    End Property

    Private _AcCompanyID As String
    Public Property AcCompanyID As String
        Get
            Return Me._AcCompanyID
        End Get
        Set(ByVal value As String)
            Me._AcCompanyID = value
        End Set
    End Property

    Private _UserID As String
    Public Property UserID As String
        Get
            Return Me._UserID
        End Get
        Set(ByVal value As String)
            Me._UserID = value
        End Set
    End Property

End Class

''' <summary>
''' Holds the values of one shipped item line as plain read/write properties, each backed by a
''' private field, with no checks or conversion in any getter or setter. DocumentType, OrderType,
''' SONo, HostHeaderNo, WarehouseCode, CompanyCode, ShippedDt, AcCompanyID and UserID have the same
''' names and types as properties of WMS_AcCusDO_Inv_M. The class holds no reference to that type,
''' so any pairing of instances rests only on those shared values. Nothing is set on construction:
''' strings start as Nothing, numbers as zero and ShippedDt as DateTime.MinValue until a caller
''' assigns them.
''' </summary>
Public Class WMS_AcCusDO_Inv_D
    ''' <summary>
    ''' 交易類別
    ''' </summary>
    Private _DocumentType As String
    Public Property DocumentType() As String
        Get
            Return _DocumentType
        End Get
        Set(ByVal value As String)
            ' The value is stored exactly as given, including Nothing or an empty string, so
            ' anything comparing document types later sees what was assigned, without trimming or
            ' case change.
            _DocumentType = value
        End Set
    End Property
    ''' <summary>
    ''' 單據類型
    ''' </summary>
    Private _OrderType As String
    Public Property OrderType() As String
        Get
            Return _OrderType
        End Get
        Set(ByVal value As String)
            _OrderType = value
        End Set
    End Property
    ''' <summary>
    ''' 終端單號-TN
    ''' </summary>
    Private _SONo As String
    Public Property SONo() As String
        Get
            Return _SONo
        End Get
        Set(ByVal value As String)
            _SONo = value
        End Set
    End Property
    ''' <summary>
    ''' Host單號
    ''' </summary>
    Private _HostHeaderNo As String
    Public Property HostHeaderNo() As String
        Get
            Return _HostHeaderNo
        End Get
        Set(ByVal value As String)
            ' Kept as a string, so leading zeros or mixed characters in the number survive
            ' unchanged.
            _HostHeaderNo = value
        End Set
    End Property
    ''' <summary>
    ''' 倉庫別編號
    ''' </summary>
    Private _WarehouseCode As String
    Public Property WarehouseCode() As String
        Get
            Return _WarehouseCode
        End Get
        Set(ByVal value As String)
            _WarehouseCode = value
        End Set
    End Property
    ''' <summary>
    ''' Host單位
    ''' </summary>
    Private _CompanyCode As String
    Public Property CompanyCode() As String
        Get
            Return _CompanyCode
        End Get
        Set(ByVal value As String)
            _CompanyCode = value
        End Set
    End Property
    ''' <summary>
    ''' 出貨或單據日期
    ''' </summary>
    Private _ShippedDt As DateTime
    ''' <summary>
    ''' DateTime is a value type, so this never holds Nothing; an unassigned date reads back as
    ''' DateTime.MinValue rather than signalling that it is missing.
    ''' </summary>
    Public Property ShippedDt() As DateTime
        Get
            Return _ShippedDt
        End Get
        Set(ByVal value As DateTime)
            _ShippedDt = value
        End Set
    End Property
    ''' <summary>
    ''' Host單據明細序號
    ''' </summary>
    Private _HostDetailNo As Integer
    ''' <summary>
    ''' An unassigned sequence number reads 0, which cannot be told apart from a line explicitly
    ''' numbered 0.
    ''' </summary>
    Public Property HostDetailNo() As Integer
        Get
            Return _HostDetailNo
        End Get
        Set(ByVal value As Integer)
            _HostDetailNo = value
        End Set
    End Property
    ''' <summary>
    ''' 料號
    ''' </summary>
    Private _SKU As String
    Public Property SKU() As String
        Get
            Return _SKU
        End Get
        Set(ByVal value As String)
            _SKU = value
        End Set
    End Property
    ''' <summary>
    ''' 品名
    ''' </summary>
    Private _Fullname As String
    Public Property Fullname() As String
        Get
            Return _Fullname
        End Get
        Set(ByVal value As String)
            _Fullname = value
        End Set
    End Property
    ''' <summary>
    ''' 實際出貨數
    ''' </summary>
    Private _ShippedQty As Decimal
    ''' <summary>
    ''' Decimal keeps fractions and sign without rounding: an assigned 2.5 reads back as 2.5, and
    ''' negative values are accepted.
    ''' </summary>
    Public Property ShippedQty() As Decimal
        Get
            Return _ShippedQty
        End Get
        Set(ByVal value As Decimal)
            _ShippedQty = value
        End Set
    End Property
    ''' <summary>
    ''' 單位
    ''' </summary>
    Private _UOM As String
    Public Property UOM() As String
        Get
            Return _UOM
        End Get
        Set(ByVal value As String)
            _UOM = value
        End Set
    End Property
    ''' <summary>
    ''' 折扣
    ''' </summary>
    Private _DiscountAmount As Decimal
    ''' <summary>
    ''' Stored independently of ShippedQty; no net amount is derived from the two here.
    ''' </summary>
    Public Property DiscountAmount() As Decimal
        Get
            Return _DiscountAmount
        End Get
        Set(ByVal value As Decimal)
            _DiscountAmount = value
        End Set
    End Property
    ''' <summary>
    ''' 會計系統編號
    ''' </summary>
    Private _AcCompanyID As String
    Public Property AcCompanyID() As String
        Get
            Return _AcCompanyID
        End Get
        Set(ByVal value As String)
            _AcCompanyID = value
        End Set
    End Property
    ''' <summary>
    ''' 使用者編號
    ''' </summary>
    Private _UserID As String
    Public Property UserID() As String
        Get
            Return _UserID
        End Get
        Set(ByVal value As String)
            _UserID = value
        End Set
    End Property
End Class

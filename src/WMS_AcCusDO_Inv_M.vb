''' <summary>
''' Holds the values of one shipped order as plain read/write properties, each backed by a private
''' field, with no checks or conversion in any getter or setter. Its key fields (DocumentType,
''' OrderType, SONo, HostHeaderNo, WarehouseCode, CompanyCode and ShippedDt) have the same names and
''' types as those on WMS_AcCusDO_Inv_D. The two types hold no reference to each other, so callers
''' match an instance of each through equal values. TotalPrice and TotalDiscount are stored figures,
''' not sums computed from any item instances. Nothing is set on construction: strings start as
''' Nothing, decimals as zero and ShippedDt as DateTime.MinValue.
''' </summary>
Public Class WMS_AcCusDO_Inv_M
    ''' <summary>
    ''' 交易類別
    ''' </summary>
    Private _DocumentType As String
    Public Property DocumentType() As String
        Get
            Return _DocumentType
        End Get
        Set(ByVal value As String)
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
            ' This value is matched against HostHeaderNo on WMS_AcCusDO_Inv_D only by whatever
            ' code compares them; assigning it here does not update any item instance.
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
    Public Property ShippedDt() As DateTime
        Get
            Return _ShippedDt
        End Get
        Set(ByVal value As DateTime)
            ' As a value type this never holds Nothing; an unassigned date reads
            ' DateTime.MinValue, so a missing date and a real one differ only by that value.
            _ShippedDt = value
        End Set
    End Property
    ''' <summary>
    ''' 送達地址編號
    ''' </summary>
    Private _ShipToCode As String
    Public Property ShipToCode() As String
        Get
            Return _ShipToCode
        End Get
        Set(ByVal value As String)
            ' ShipToCode and ShipToFullName are set separately, and nothing here keeps the name
            ' consistent with the code.
            _ShipToCode = value
        End Set
    End Property
    ''' <summary>
    ''' 送達地址
    ''' </summary>
    Private _ShipToFullName As String
    Public Property ShipToFullName() As String
        Get
            Return _ShipToFullName
        End Get
        Set(ByVal value As String)
            _ShipToFullName = value
        End Set
    End Property
    ''' <summary>
    ''' 特殊需求事項
    ''' </summary>
    Private _SpecialInstruction As String
    Public Property SpecialInstruction() As String
        Get
            Return _SpecialInstruction
        End Get
        Set(ByVal value As String)
            _SpecialInstruction = value
        End Set
    End Property
    ''' <summary>
    ''' 客戶自行定義欄位1
    ''' </summary>
    Private _UserDef1 As String
    ''' <summary>
    ''' The five UserDef strings are independent slots with identical behaviour; none is required or
    ''' validated, and any of them can remain Nothing.
    ''' </summary>
    Public Property UserDef1() As String
        Get
            Return _UserDef1
        End Get
        Set(ByVal value As String)
            _UserDef1 = value
        End Set
    End Property
    ''' <summary>
    ''' 客戶自行定義欄位2
    ''' </summary>
    Private _UserDef2 As String
    Public Property UserDef2() As String
        Get
            Return _UserDef2
        End Get
        Set(ByVal value As String)
            _UserDef2 = value
        End Set
    End Property
    ''' <summary>
    ''' 客戶自行定義欄位3
    ''' </summary>
    Private _UserDef3 As String
    Public Property UserDef3() As String
        Get
            Return _UserDef3
        End Get
        Set(ByVal value As String)
            _UserDef3 = value
        End Set
    End Property
    ''' <summary>
    ''' 客戶自行定義欄位4
    ''' </summary>
    Private _UserDef4 As String
    Public Property UserDef4() As String
        Get
            Return _UserDef4
        End Get
        Set(ByVal value As String)
            _UserDef4 = value
        End Set
    End Property
    ''' <summary>
    ''' 客戶自行定義欄位5
    ''' </summary>
    Private _UserDef5 As String
    Public Property UserDef5() As String
        Get
            Return _UserDef5
        End Get
        Set(ByVal value As String)
            _UserDef5 = value
        End Set
    End Property
    ''' <summary>
    ''' 備考
    ''' </summary>
    Private _Remark As String
    Public Property Remark() As String
        Get
            Return _Remark
        End Get
        Set(ByVal value As String)
            ' Stored as given, with no length limit, so any size limit of a later destination has
            ' to be respected by the caller.
            _Remark = value
        End Set
    End Property
    ''' <summary>
    ''' 總價格
    ''' </summary>
    Private _TotalPrice As Decimal
    Public Property TotalPrice() As Decimal
        Get
            Return _TotalPrice
        End Get
        Set(ByVal value As Decimal)
            ' Not derived from any items: an order whose items would sum to 100 still reads 0 here
            ' until a caller assigns the total.
            _TotalPrice = value
        End Set
    End Property
    ''' <summary>
    ''' 總折扣
    ''' </summary>
    Private _TotalDiscount As Decimal
    Public Property TotalDiscount() As Decimal
        Get
            Return _TotalDiscount
        End Get
        Set(ByVal value As Decimal)
            ' Kept apart from TotalPrice; subtracting the discount, if wanted, is left to the
            ' caller, since the class computes no net total.
            _TotalDiscount = value
        End Set
    End Property
    ''' <summary>
    ''' 檔案來源
    ''' </summary>
    Private _FileName As String
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            ' A plain string with no path handling, so whatever form the caller assigns, full path
            ' or bare name, is what later reads return.
            _FileName = value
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
            ' Like every property here, the setter just replaces the previous value; an instance
            ' can be reused or changed after it is filled, with no locking.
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

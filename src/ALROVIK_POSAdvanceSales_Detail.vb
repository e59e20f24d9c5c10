''' <summary>
''' Describes one line of an advance sale: the item, quantity, unit prices before and after
''' discount, extended amounts, VAT figures, batch and expiry, and a list of
''' ALROVIK_POSAdvanceSales_Detail_Discount entries. Every property is a plain field wrapper with no
''' validation or computation. Amounts such as extNetSalesAmt or vatAmt are therefore whatever the
''' caller assigns; they are not derived here from qtySold or the unit prices. Instances are
''' collected in the salesDet list of ALROVIK_POSAdvanceSales_Master.
''' </summary>
Public Class ALROVIK_POSAdvanceSales_Detail

    Private _salesDetType As String
    Private _itemCode As String
    Private _barcode As String
    ''' <summary>
    ''' Quantities and most amounts are Single, which keeps about seven significant digits; for
    ''' example 1234567.89 assigned here is held as 1234567.875, so large totals lose cents.
    ''' </summary>
    Private _qtySold As Single
    ''' <summary>
    ''' Unlike the after-discount price below, the before-discount unit price is a String, so
    ''' callers must format and parse it themselves; an unset value reads back as Nothing rather
    ''' than zero.
    ''' </summary>
    Private _unitSellBefDisc As String
    Private _unitSellAfterDisc As Single
    Private _extSalesAmt As Single
    Private _extNetSalesAmt As Single
    Private _vatAmt As Single
    Private _vatCode As String
    Private _vatRate As Single
    Private _privilegeMember As String
    Private _priceOverwrite As String
    Private _batchNo As String
    Private _expiryDate As String
    ''' <summary>
    ''' Never initialised by this class, so discounts is Nothing until a list is assigned; code that
    ''' adds entries must create the list first.
    ''' </summary>
    Private _discounts As List(Of ALROVIK_POSAdvanceSales_Detail_Discount)

    Public Property salesDetType As String
        Get
            Return _salesDetType
        End Get
        Set(value As String)
            _salesDetType = value
        End Set
    End Property

    Public Property itemCode As String
        Get
            Return _itemCode
        End Get
        Set(value As String)
            _itemCode = value
        End Set
    End Property

    Public Property barcode As String
        Get
            Return _barcode
        End Get
        Set(value As String)
            _barcode = value
        End Set
    End Property

    Public Property qtySold As Single
        Get
            Return _qtySold
        End Get
        Set(value As Single)
            _qtySold = value
        End Set
    End Property

    Public Property unitSellBefDisc As String
        Get
            Return _unitSellBefDisc
        End Get
        Set(value As String)
            _unitSellBefDisc = value
        End Set
    End Property

    Public Property unitSellAfterDisc As Single
        Get
            Return _unitSellAfterDisc
        End Get
        Set(value As Single)
            _unitSellAfterDisc = value
        End Set
    End Property

    Public Property extSalesAmt As Single
        Get
            Return _extSalesAmt
        End Get
        Set(value As Single)
            _extSalesAmt = value
        End Set
    End Property

    Public Property extNetSalesAmt As Single
        Get
            Return _extNetSalesAmt
        End Get
        Set(value As Single)
            _extNetSalesAmt = value
        End Set
    End Property

    Public Property vatAmt As Single
        Get
            Return _vatAmt
        End Get
        Set(value As Single)
            _vatAmt = value
        End Set
    End Property

    Public Property vatCode As String
        Get
            Return _vatCode
        End Get
        Set(value As String)
            _vatCode = value
        End Set
    End Property

    Public Property vatRate As Single
        Get
            Return _vatRate
        End Get
        Set(value As Single)
            _vatRate = value
        End Set
    End Property

    Public Property privilegeMember As String
        Get
            Return _privilegeMember
        End Get
        Set(value As String)
            _privilegeMember = value
        End Set
    End Property

    Public Property priceOverwrite() As String
        Get
            Return _priceOverwrite
        End Get
        Set(ByVal value As String)
            _priceOverwrite = value
        End Set
    End Property

    Public Property batchNo As String
        Get
            Return _batchNo
        End Get
        Set(value As String)
            _batchNo = value
        End Set
    End Property

    Public Property expiryDate As String
        Get
            Return _expiryDate
        End Get
        Set(value As String)
            _expiryDate = value
        End Set
    End Property

    Public Property discounts() As List(Of ALROVIK_POSAdvanceSales_Detail_Discount)
        Get
            Return _discounts
        End Get
        Set(ByVal value As List(Of ALROVIK_POSAdvanceSales_Detail_Discount))
            ' Stores the caller's list reference, not a copy, so later changes made through either
            ' reference are seen by both.
            _discounts = value
        End Set
    End Property
End Class

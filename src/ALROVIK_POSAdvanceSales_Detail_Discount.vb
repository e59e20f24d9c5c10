''' <summary>
''' Holds one discount applied to a sales detail line: its type and amount, plus the transaction,
''' coupon or voucher number and the promotion description and rule that identify its source. The
''' amount is Decimal, unlike the Single amounts on the detail line, so it is held exactly in base
''' ten; all text fields stay Nothing until assigned.
''' </summary>
Public Class ALROVIK_POSAdvanceSales_Detail_Discount
    Private _discType As String
    ''' <summary>
    ''' Defaults to 0 when unset, so an unset discount cannot be told apart from an explicit zero
    ''' amount.
    ''' </summary>
    Private _discAmt As Decimal
    Private _discTransNo As String
    Private _discCouponNo As String
    Private _discVoucherNo As String
    Private _promoDesc As String
    Private _promoRule As String

    Public Property discType As String
        Get
            Return _discType
        End Get
        Set(value As String)
            _discType = value
        End Set
    End Property

    Public Property discAmt As Decimal
        Get
            Return _discAmt
        End Get
        Set(value As Decimal)
            _discAmt = value
        End Set
    End Property

    Public Property discTransNo As String
        Get
            Return _discTransNo
        End Get
        Set(value As String)
            _discTransNo = value
        End Set
    End Property

    Public Property discCouponNo As String
        Get
            Return _discCouponNo
        End Get
        Set(value As String)
            _discCouponNo = value
        End Set
    End Property

    Public Property discVoucherNo As String
        Get
            Return _discVoucherNo
        End Get
        Set(value As String)
            _discVoucherNo = value
        End Set
    End Property

    Public Property promoDesc As String
        Get
            Return _promoDesc
        End Get
        Set(value As String)
            _promoDesc = value
        End Set
    End Property

    Public Property promoRule As String
        Get
            Return _promoRule
        End Get
        Set(value As String)
            _promoRule = value
        End Set
    End Property

End Class

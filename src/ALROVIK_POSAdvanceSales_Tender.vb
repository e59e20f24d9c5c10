''' <summary>
''' Describes one payment within an advance sale: the payment type and amount, together with
''' reference fields a given method may need, such as voucher, card, merchant, approval, terminal,
''' bank transfer, points and coupon numbers. Nothing here ties the reference fields to paymentType,
''' so any combination may be filled and the unused ones stay Nothing. Instances live in the
''' tenderDet list of ALROVIK_POSAdvanceSales_Master.
''' </summary>
Public Class ALROVIK_POSAdvanceSales_Tender

    Private _paymentType As String
    ''' <summary>
    ''' The amount is a Single while the header's totalTender is a String, so summing payments to
    ''' compare with the header requires parsing and is subject to Single rounding.
    ''' </summary>
    Private _paymentAmt As Single
    Private _voucherNo As String
    Private _creditCdNo As String
    Private _paymentTransNo As String
    Private _merchantCd As String
    Private _approvalcd As String
    Private _terminalId As String
    Private _bankTransferNo As String
    ''' <summary>
    ''' deductedPoints is text, so the caller must parse it to get a points payment's value; it is
    ''' not linked to paymentAmt here.
    ''' </summary>
    Private _deductedPoints As String
    Private _couponNo As String

    Public Property paymentType As String
        Get
            Return _paymentType
        End Get
        Set(value As String)
            _paymentType = value
        End Set
    End Property

    Public Property paymentAmt As Single
        Get
            Return _paymentAmt
        End Get
        Set(value As Single)
            _paymentAmt = value
        End Set
    End Property

    Public Property voucherNo As String
        Get
            Return _voucherNo
        End Get
        Set(value As String)
            _voucherNo = value
        End Set
    End Property

    Public Property creditCdNo As String
        Get
            Return _creditCdNo
        End Get
        Set(value As String)
            _creditCdNo = value
        End Set
    End Property

    Public Property paymentTransNo As String
        Get
            Return _paymentTransNo
        End Get
        Set(value As String)
            _paymentTransNo = value
        End Set
    End Property

    Public Property merchantCd As String
        Get
            Return _merchantCd
        End Get
        Set(value As String)
            _merchantCd = value
        End Set
    End Property

    Public Property approvalcd As String
        Get
            Return _approvalcd
        End Get
        Set(value As String)
            _approvalcd = value
        End Set
    End Property

    Public Property terminalId As String
        Get
            Return _terminalId
        End Get
        Set(value As String)
            _terminalId = value
        End Set
    End Property

    Public Property bankTransferNo As String
        Get
            Return _bankTransferNo
        End Get
        Set(value As String)
            _bankTransferNo = value
        End Set
    End Property

    Public Property deductedPoints As String
        Get
            Return _deductedPoints
        End Get
        Set(value As String)
            _deductedPoints = value
        End Set
    End Property

    Public Property couponNo As String
        Get
            Return _couponNo
        End Get
        Set(value As String)
            _couponNo = value
        End Set
    End Property

End Class

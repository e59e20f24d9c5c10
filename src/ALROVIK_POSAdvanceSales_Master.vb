''' <summary>
''' Represents one advance sales transaction header with store and POS identifiers, delivery
''' details, customer and patient particulars, dates and times, cashier and staff, tender totals,
''' membership points, and two child lists for the sale lines and the payments. Every scalar value
''' is a String, including amounts, points and dates, so this class does no parsing, formatting or
''' range checking, and callers decide the text format. No logic ties the header to its children:
''' totalTender is not computed from tenderDet, and nothing checks that lines and payments balance.
''' Instances are grouped in the POSAdvanceSales list of ALROVIK_POS_C1_SalesOrder.
''' </summary>
Public Class ALROVIK_POSAdvanceSales_Master
    Private _store As String
    Private _salesCapture As String
    Private _salesType As String
    Private _deliveryType As String
    Private _stockLocation As String
    Private _deliveryMemo As String
    Private _custName As String
    Private _custIC As String
    Private _cusContact As String
    Private _cusAddress As String
    ''' <summary>
    ''' salesTransDate and transDate are separate strings with no rule relating them here, and the
    ''' start and end times are likewise unchecked, so an end time earlier than the start is
    ''' accepted.
    ''' </summary>
    Private _salesTransDate As String
    ''' <summary>
    ''' storePosNum and storePosTrans are independent strings; nothing here combines them into a
    ''' unique transaction key or checks that either is present.
    ''' </summary>
    Private _storePosNum As String
    Private _storePosTrans As String
    Private _transDate As String
    Private _transStartTime As String
    Private _transEndTime As String
    Private _cashierId As String
    ''' <summary>
    ''' Money fields are text, so totalTender, roundingAmt and changeAmt hold whatever
    ''' representation the caller chose. For example, a tender of 50.00 against a 47.95 sale with
    ''' 0.05 rounding gives change of 2.00 only if the caller computes and stores that value.
    ''' </summary>
    Private _totalTender As String
    Private _roundingAmt As String
    Private _changeAmt As String
    Private _staffId As String
    Private _memberNo As String
    ''' <summary>
    ''' Points are text too, so any arithmetic on earnPoints or bonusPoints needs the caller to
    ''' parse them, and an unset value reads as Nothing, not zero.
    ''' </summary>
    Private _earnPoints As String
    Private _bonusPoints As String
    ''' <summary>
    ''' posSalesType is separate from salesType above; the class sets neither from the other.
    ''' </summary>
    Private _posSalesType As String
    Private _salesPerson As String
    ''' <summary>
    ''' relationship, patientName and patientIC sit alongside the customer fields with no link
    ''' enforced between them; they may be set independently or left Nothing.
    ''' </summary>
    Private _relationship As String
    Private _patientName As String
    Private _patientIC As String

    ''' <summary>
    ''' Neither child list is created by the class, so salesDet and tenderDet are Nothing on a new
    ''' instance and must be assigned before items are added.
    ''' </summary>
    Private _salesDet As List(Of ALROVIK_POSAdvanceSales_Detail)
    Private _tenderDet As List(Of ALROVIK_POSAdvanceSales_Tender)

#Region " ATTRIBUTES "

    Public Property store As String
        Get
            Return _store
        End Get
        Set(value As String)
            _store = value
        End Set
    End Property

    Public Property salesCapture As String
        Get
            Return _salesCapture
        End Get
        Set(value As String)
            _salesCapture = value
        End Set
    End Property

    Public Property salesType As String
        Get
            Return _salesType
        End Get
        Set(value As String)
            _salesType = value
        End Set
    End Property

    Public Property deliveryType As String
        Get
            Return _deliveryType
        End Get
        Set(value As String)
            _deliveryType = value
        End Set
    End Property

    Public Property stockLocation As String
        Get
            Return _stockLocation
        End Get
        Set(value As String)
            _stockLocation = value
        End Set
    End Property

    Public Property deliveryMemo As String
        Get
            Return _deliveryMemo
        End Get
        Set(value As String)
            _deliveryMemo = value
        End Set
    End Property


    Public Property custName As String
        Get
            Return _custName
        End Get
        Set(value As String)
            _custName = value
        End Set
    End Property

    Public Property custIC As String
        Get
            Return _custIC
        End Get
        Set(value As String)
            _custIC = value
        End Set
    End Property

    Public Property cusContact As String
        Get
            Return _cusContact
        End Get
        Set(value As String)
            _cusContact = value
        End Set
    End Property

    Public Property cusAddress As String
        Get
            Return _cusAddress
        End Get
        Set(value As String)
            _cusAddress = value
        End Set
    End Property

    Public Property salesTransDate As String
        Get
            Return _salesTransDate
        End Get
        Set(value As String)
            _salesTransDate = value
        End Set
    End Property

    Public Property storePosNum As String
        Get
            Return _storePosNum
        End Get
        Set(value As String)
            _storePosNum = value
        End Set
    End Property
    Public Property storePosTrans As String
        Get
            Return _storePosTrans
        End Get
        Set(value As String)
            _storePosTrans = value
        End Set
    End Property

    Public Property transDate As String
        Get
            Return _transDate
        End Get
        Set(value As String)
            _transDate = value
        End Set
    End Property

    Public Property transStartTime As String
        Get
            Return _transStartTime
        End Get
        Set(value As String)
            _transStartTime = value
        End Set
    End Property

    Public Property transEndTime As String
        Get
            Return _transEndTime
        End Get
        Set(value As String)
            _transEndTime = value
        End Set
    End Property

    Public Property cashierId As String
        Get
            Return _cashierId
        End Get
        Set(value As String)
            _cashierId = value
        End Set
    End Property

    Public Property totalTender As String
        Get
            Return _totalTender
        End Get
        Set(value As String)
            _totalTender = value
        End Set
    End Property

    Public Property roundingAmt As String
        Get
            Return _roundingAmt
        End Get
        Set(value As String)
            _roundingAmt = value
        End Set
    End Property

    Public Property changeAmt As String
        Get
            Return _changeAmt
        End Get
        Set(value As String)
            _changeAmt = value
        End Set
    End Property

    Public Property staffId As String
        Get
            Return _staffId
        End Get
        Set(value As String)
            _staffId = value
        End Set
    End Property

    Public Property memberNo As String
        Get
            Return _memberNo
        End Get
        Set(value As String)
            _memberNo = value
        End Set
    End Property

    Public Property earnPoints As String
        Get
            Return _earnPoints
        End Get
        Set(value As String)
            _earnPoints = value
        End Set
    End Property

    Public Property bonusPoints As String
        Get
            Return _bonusPoints
        End Get
        Set(value As String)
            _bonusPoints = value
        End Set
    End Property

    Public Property posSalesType() As String
        Get
            Return _posSalesType
        End Get
        Set(ByVal value As String)
            _posSalesType = value
        End Set
    End Property

    Public Property salesPerson As String
        Get
            Return _salesPerson
        End Get
        Set(value As String)
            _salesPerson = value
        End Set
    End Property

    Public Property relationship() As String
        Get
            Return _relationship
        End Get
        Set(ByVal value As String)
            _relationship = value
        End Set
    End Property

    Public Property patientName() As String
        Get
            Return _patientName
        End Get
        Set(ByVal value As String)
            _patientName = value
        End Set
    End Property

    Public Property patientIC() As String
        Get
            Return _patientIC
        End Get
        Set(ByVal value As String)
            _patientIC = value
        End Set
    End Property

#End Region

#Region " SALES DETAIL"

    Public Property salesDet() As List(Of ALROVIK_POSAdvanceSales_Detail)
        Get
            Return _salesDet
        End Get
        Set(ByVal value As List(Of ALROVIK_POSAdvanceSales_Detail))
            ' Keeps the caller's list reference, so lines added to that list after assignment also
            ' appear through salesDet.
            _salesDet = value
        End Set
    End Property

    Public Property tenderDet() As List(Of ALROVIK_POSAdvanceSales_Tender)
        Get
            Return _tenderDet
        End Get
        Set(ByVal value As List(Of ALROVIK_POSAdvanceSales_Tender))
            ' Shares the reference the same way as salesDet; each entry is an
            ' ALROVIK_POSAdvanceSales_Tender describing one payment.
            _tenderDet = value
        End Set
    End Property

#End Region

End Class

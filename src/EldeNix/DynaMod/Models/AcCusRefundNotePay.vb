' Holds one payment line of a customer refund note: its payment method, reference, rate, bank
' charge, amounts, posting accounts, void state, matching data and audit fields. It contains only
' auto-properties with default values and no logic.
Namespace EldeNix.DynaMod.Models
Public Class AcCusRefundNotePay

    Public Property AcCusRefundNotePayID As String    '<PK>
    Public Property AcCusRefundNoteMID As String    '<FK>
    Public Property ItemNo As Integer = 1
    Public Property ItemDisplaySeq As Decimal = 1
    Public Property AcBillPaymentMethodID As String    '<FK>[AcBillPaymentMethod]
    Public Property ItemReferenceNumber As String    'Reference
    Public Property ItemRemark1 As String    'Remark 1
    Public Property ItemRemark2 As String    'Remark 2
    ''' <summary>
    ''' The rate starts at 1 and the charge and amount at 0, so a new line has a neutral rate and
    ''' nothing to pay.
    ''' </summary>
    Public Property ItemCurrencyRate As Decimal = 1
    Public Property ItemBankCharge As Decimal = 0
    Public Property ItemPaymentAmount As Decimal = 0
    Public Property CreateBy As String
    Public Property CreateDate As Date?
    Public Property EditBy As String
    Public Property EditDate As Date?
    Public Property Stamp As Integer

    Public Property AcCompanyID As String
    Public Property AcLocationID As String

    Public Property AccountNoPayment As String
    Public Property AccountNoBankCharge As String
    Public Property AcAccountDepartmentID As String    '<FK>
    Public Property AcAccountJobID As String    '<FK>

    ''' <summary>
    ''' These flags are strings that default to "N", and nothing here limits them to any set of
    ''' values.
    ''' </summary>
    Public Property IsPaymentVoid As String = "N"
    Public Property PaymentDate As Date?
    Public Property PaymentVoidDate As Date?

    Public Property MatchIsActive As String = "N"
    Public Property MatchType As String
    Public Property MatchDocumentNo As String
    ''' <summary>
    ''' This defaults to 0, unlike ItemNo, which starts at 1.
    ''' </summary>
    Public Property MatchItemNo As Integer

    ''' <summary>
    ''' Both amounts start at 0, and nothing here derives them from ItemPaymentAmount or
    ''' ItemCurrencyRate.
    ''' </summary>
    Public Property ItemLocalPaymentAmount As Decimal = 0
    Public Property ItemCurrencyPaymentAmount As Decimal = 0


End Class
End Namespace

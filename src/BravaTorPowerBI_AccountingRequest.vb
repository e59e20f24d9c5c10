' Holds plain data carriers for four kinds of finance records: general-ledger detail lines,
' account jobs, opening balances and special account types. Each kind pairs a row class with a
' request class that wraps a batch identifier and a list of rows. The job and special-type
' requests also carry an Action string; the other two do not. No logic lives here, so every value
' is kept exactly as the caller sets it.
Imports MailBee

#Region "Account"

''' <summary>
''' One ledger posting row with local-amount and currency-suffixed amount sets beside the plain
''' ones; nothing here derives a balance from debit and credit, so callers must fill all three.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcAccountGLDetail_Data_Request
    Public Property AcCompanyID As String ''*50
    Public Property AccountNo As String ''*50
    Public Property ItemNo As Integer
    Public Property AcAccountDepartmentID As String ''*50
    Public Property AcAccountJobID As String ''*50
    Public Property AcLocationID As String ''*50
    Public Property DocumentSource As String ''*1
    Public Property DocumentType As String ''*2
    Public Property DocumentNumber As String ''*50
    Public Property DocumentCardID As String ''*50
    ''' <summary>
    ''' Date is a value type, so an unset date holds Date.MinValue rather than Nothing.
    ''' </summary>
    Public Property DocumentDate As Date
    Public Property YearMonthID As Integer
    Public Property AmountDebit As Decimal
    Public Property AmountCredit As Decimal
    Public Property AmountBalance As Decimal
    Public Property AcCurrencyID As String
    ''' <summary>
    ''' Decimal defaults to 0, so a row built without a rate carries 0 rather than 1.
    ''' </summary>
    Public Property CurrencyRate As Decimal
    Public Property LocalAmountDebit As Decimal
    Public Property LocalAmountCredit As Decimal
    Public Property LocalAmountBalance As Decimal
    Public Property Remark1 As String ''*500
    ''' <summary>
    ''' An unreconciled row cannot mark this as empty with Nothing; unless assigned it stays
    ''' Date.MinValue.
    ''' </summary>
    Public Property ReconcileDate As Date
    Public Property BankReferenceNumber As String ''*50
    Public Property Payee As String
    Public Property ReferenceNumber As String
    Public Property AcAccountGLDetailIDX As Long
    Public Property AmountDebitCurrency As Decimal
    Public Property AmountCreditCurrency As Decimal
    Public Property AmountBalanceCurrency As Decimal
End Class

Public Class MyWavePowerBI_FinanceAPI_AcAccountGLDetail_Request
    Inherits MyWavePowerBI_RequestBase
    Public Property batchId As String
    ''' <summary>
    ''' The New initializer gives each request its own empty list, so rows can be added at once
    ''' without creating it first.
    ''' </summary>
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcAccountGLDetail_Data_Request)
End Class

Public Class MyWavePowerBI_FinanceAPI_AcAccountJob_Data_Request
    Public Property AcAccountJobID As String ''*20
    Public Property AcAccountJobDesc As String ''*50
    Public Property AcCompanyID As String ''*20
    Public Property CreateBy As String ''*50
    Public Property CreateDate As Date
    Public Property EditBy As String ''*50
    Public Property EditDate As Date
    Public Property Stamp As Integer
End Class

Public Class MyWavePowerBI_FinanceAPI_AcAccountJob_Request
    Inherits MyWavePowerBI_RequestBase
    Public Property batchId As String
    ''' <summary>
    ''' Free text with no check here; any value, including Nothing, is kept as given.
    ''' </summary>
    Public Property Action As String
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcAccountJob_Data_Request)
End Class

Public Class MyWavePowerBI_FinanceAPI_AcAccountOpenBalance_Data_Request
    Public Property AcAccountOpenBalanceID As String ''*20
    Public Property AcAccountOpenBalanceDesc As String ''*50
    Public Property YearMonthID As Integer
    Public Property AcCompanyID As String ''*20
    Public Property AcLocationID As String ''*20
    Public Property AcAccountDepartmentID As String ''*20
    Public Property AcAccountJobID As String ''*20
    Public Property AccountNo As String ''*20
    Public Property AmountDebit As Decimal
    Public Property AmountCredit As Decimal
    Public Property AmountBalance As Decimal
    Public Property AcCurrencyID As String ''*5
    Public Property CurrencyRate As Decimal
    Public Property LocalAmountDebit As Decimal
    Public Property LocalAmountCredit As Decimal
    Public Property LocalAmountBalance As Decimal
    Public Property CreateBy As String ''*50
    Public Property CreateDate As Date
    Public Property EditBy As String ''*50
    Public Property EditDate As Date
    ''' <summary>
    ''' Integer defaults to 0 when a row is built without setting it.
    ''' </summary>
    Public Property Stamp As Integer
End Class

Public Class MyWavePowerBI_FinanceAPI_AcAccountOpenBalance_Request
    Inherits MyWavePowerBI_RequestBase
    Public Property batchId As String
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcAccountOpenBalance_Data_Request)
End Class

Public Class MyWavePowerBI_FinanceAPI_AcAccountSpecialType_Data_Request
    Public Property AcAccountSpecialTypeID As String ''*20
    Public Property AcAccountSpecialTypeDesc As String ''*50
    Public Property CreateBy As String ''*50
    Public Property CreateDate As Date
    Public Property EditBy As String ''*50
    Public Property EditDate As Date
    Public Property Stamp As Integer
End Class

Public Class MyWavePowerBI_FinanceAPI_AcAccountSpecialType_Request
    Inherits MyWavePowerBI_RequestBase
    Public Property batchId As String
    Public Property Action As String
    ''' <summary>
    ''' The list is created per instance, so two requests never share rows unless one list is
    ''' assigned to both.
    ''' </summary>
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcAccountSpecialType_Data_Request)
End Class

#End Region

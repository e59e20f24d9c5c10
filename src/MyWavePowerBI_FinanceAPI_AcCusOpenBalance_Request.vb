''' <summary>
''' Request type built on MyWavePowerBI_RequestBase that carries one batch identifier and a list of
''' row objects; each row is a flat set of string, date, decimal and integer properties with no
''' logic or checks.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcCusOpenBalance_Request
    Inherits MyWavePowerBI_RequestBase

    Public Property batchId As String
    ''' <summary>
    ''' Created with an empty list, so a new request has a non-null collection and rows can be added
    ''' straight away.
    ''' </summary>
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcCusOpenBalance_Data_Request)
End Class

Public Class MyWavePowerBI_FinanceAPI_AcCusOpenBalance_Data_Request
    Public Property AcCusOpenBalanceID As String
    Public Property AcCompanyID As String
    Public Property AcCustomerID As String
    Public Property AcLocationID As String
    Public Property DocumentType As String
    Public Property DocumentNo As String
    ''' <summary>
    ''' Date is a value type, so an unset date holds Date.MinValue rather than Nothing.
    ''' </summary>
    Public Property DocumentDate As Date
    Public Property AcTermID As String
    Public Property AcSalesmanID As String
    Public Property DocumentAmountBalance As Decimal
    Public Property AcCurrencyID As String
    Public Property CurrencyRate As Decimal
    ''' <summary>
    ''' Nothing here computes local amounts from CurrencyRate; each amount keeps whatever value is
    ''' assigned.
    ''' </summary>
    Public Property LocalDocumentAmountBalance As Decimal
    Public Property AccountNo As String
    Public Property AcAccountDepartmentID As String
    Public Property AcAccountJobID As String
    Public Property RefDocumentNo As String
    Public Property DocumentRemark As String
    Public Property ExtraRemark1 As String
    Public Property ExtraRemark2 As String
    Public Property ExtraRemark3 As String
    Public Property ExtraRemark4 As String
    Public Property DocumentNote As String
    Public Property CreateBy As String
    Public Property CreateDate As Date
    Public Property EditBy As String
    Public Property EditDate As Date
    ''' <summary>
    ''' An unset Stamp stays 0.
    ''' </summary>
    Public Property Stamp As Integer
    Public Property DocumentAmountIN As Decimal
    Public Property DocumentAmountOUT As Decimal
    Public Property LocalDocumentAmountIN As Decimal
    Public Property LocalDocumentAmountOUT As Decimal
    ''' <summary>
    ''' Declared as String, not Boolean, so it accepts any text.
    ''' </summary>
    Public Property IsBadDebtReliefClaimable As String
    Public Property DocumentAmount As Decimal
    Public Property DocumentGSTAmount As Decimal
    Public Property LocalDocumentAmount As Decimal
    Public Property LocalDocumentGSTAmount As Decimal
End Class

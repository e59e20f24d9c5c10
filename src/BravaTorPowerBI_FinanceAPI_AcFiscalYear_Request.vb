''' <summary>
''' Plain property rows describe fiscal years; the request class, built on the shared request base,
''' carries a batch of those rows with a batch id and an action string.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcFiscalYear_Data_Request
    Property AcFiscalYearID As String
    Property AcFiscalYearDesc As String
    Property AcCompanyID As String
    Property FiscalYearDateFrom As DateTime
    Property FiscalYearDateTo As DateTime
    Property IsFiscalYear As String
    Property CreateBy As String
    Property CreateDate As Date
    Property EditBy As String
    Property EditDate As DateTime
    Property Stamp As Integer
    Property FiscalYear As Integer
    Property IsCutOffFiscalYear As String
    Property IsGLTransactionYear As String
End Class

Public Class MyWavePowerBI_FinanceAPI_AcFiscalYear_Request
    Inherits MyWavePowerBI_RequestBase

    Public Property batchId As String
    Public Property Action As String
    ''' <summary>
    ''' Created empty with each request, so rows can be added at once without a Nothing check.
    ''' </summary>
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcFiscalYear_Data_Request)

End Class

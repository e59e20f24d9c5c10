''' <summary>
''' Pairs a batch identifier with a list of stock-value rows, where each row ties one balance amount
''' to a fiscal year, month, company, location, department, job and stock link by their ID strings.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcAccountStockValue_Request
    Inherits MyWavePowerBI_RequestBase
    Public Property batchId As String
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcAccountStockValue_Data_Request)

End Class

Public Class MyWavePowerBI_FinanceAPI_AcAccountStockValue_Data_Request
    Public Property AcAccountStockValueID As String
    Public Property AcFiscalYearID As String
    Public Property YearMonthID As Integer
    Public Property AcCompanyID As String
    Public Property AcLocationID As String
    Public Property AcAccountDepartmentID As String
    Public Property AcAccountJobID As String
    Public Property AcAccountStockLinkID As String
    ''' <summary>
    ''' Decimal keeps the balance free of binary floating-point rounding.
    ''' </summary>
    Public Property AmountBalance As Decimal
    Public Property CreateBy As String
    Public Property CreateDate As Date
    Public Property EditBy As String
    Public Property EditDate As Date
    Public Property Stamp As Integer
End Class

''' <summary>
''' Carries fiscal month records as a request: a batch identifier, an Action string and a list of
''' month rows, extending the shared request base. The constructor creates an empty list so rows can
''' be added at once.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcFiscalMonth_Request
    Inherits MyWavePowerBI_RequestBase
    Public Property batchId As String
    Public Property Action As String
    Public Property data As List(Of MyWavePowerBI_FinanceAPI_AcFiscalMonth_Data_Request)
    Sub New()
        data = New List(Of MyWavePowerBI_FinanceAPI_AcFiscalMonth_Data_Request)
    End Sub
End Class

Public Class MyWavePowerBI_FinanceAPI_AcFiscalMonth_Data_Request
    Public Property AcFiscalMonthID As String
    Public Property AcFiscalYearID As String
    Public Property AcCompanyID As String
    ''' <summary>
    ''' YearMonthID, YearID and MonthID are separate integers, and nothing here keeps them
    ''' consistent with each other or with the date range below.
    ''' </summary>
    Public Property YearMonthID As Integer
    Public Property YearID As Integer
    Public Property MonthID As Integer
    Public Property MonthName As String
    Public Property MonthNameShort As String
    Public Property FiscalMonthDateFrom As Date
    Public Property FiscalMonthDateTo As Date
    Public Property IsLock As String
    Public Property CreateBy As String
    Public Property CreateDate As Date
    Public Property EditBy As String
    Public Property EditDate As Date
    Public Property Stamp As Integer
    Public Property IsStockMonthEnd As String '20241201
    Public Property IsAccountMonthEnd As String '20241201
End Class

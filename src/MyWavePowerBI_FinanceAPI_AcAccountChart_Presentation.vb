''' <summary>
''' Holds account-chart rows for a batched request. Each data-request object describes one account
''' entry: its company, parent account, type, special type, tax and currency IDs, node order and
''' audit fields. The request class inherits the shared request base and wraps a list of these rows
''' with a batch ID and an action name.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcAccountChart_Data_Request
    Public Property AcAccountChartID As String
    Public Property AcCompanyID As String
    Public Property AccountNo As String
    Public Property AccountDesc As String 'Can be sent chinese character ， just don't allow & sign
    Public Property ParentAccountNo As String
    Public Property AcAccountTypeID As String
    Public Property AcAccountSpecialTypeID As String
    Public Property NodeOrderNo As Decimal
    Public Property CreateBy As String
    Public Property CreateDate As DateTime
    Public Property EditBy As String
    Public Property EditDate As DateTime
    Public Property Stamp As Integer
    Public Property AcTaxID As String
    Public Property AcCurrencyID As String
    Public Property AcTaxIDSST As String
End Class

Public Class MyWavePowerBI_FinanceAPI_AcAccountChart_Request
    Inherits MyWavePowerBI_RequestBase
    Public Property batchId As String 'eg: 20221004001_ACC01_R001
    Public Property Action As String '(Use the same value from GeneralSetting -> StandardProcessStepAction -> Name)
    ''' <summary>
    ''' The list is created empty with the request, so callers can add rows straight away without
    ''' first assigning a list.
    ''' </summary>
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcAccountChart_Data_Request)
End Class

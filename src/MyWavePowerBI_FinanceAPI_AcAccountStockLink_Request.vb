''' <summary>
''' Groups a batch identifier with a list of stock-link rows, each holding one record's description,
''' company and three stock account numbers.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcAccountStockLink_Request
    Inherits MyWavePowerBI_RequestBase
    Public Property batchId As String
    ''' <summary>
    ''' Created with the object, so rows can be added at once and an untouched request holds an
    ''' empty list, not Nothing.
    ''' </summary>
    Public Property data As New List(Of MyWavePowerBI_FinanceAPI_AcAccountStockLink_Data_Request)

End Class

Public Class MyWavePowerBI_FinanceAPI_AcAccountStockLink_Data_Request
    Public Property AcAccountStockLinkID As String
    Public Property AcAccountStockLinkDesc As String
    Public Property AcCompanyID As String
    Public Property AccountNoStockOpen As String
    Public Property AccountNoStockClose As String
    Public Property AccountNoStockBalance As String
    Public Property CreateBy As String
    Public Property CreateDate As Date
    Public Property EditBy As String
    Public Property EditDate As Date
    Public Property Stamp As Integer
End Class

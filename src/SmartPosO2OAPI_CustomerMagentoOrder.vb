''' <summary>
''' Groups one order as a header plus lists of detail and voucher lines. The constructor creates an
''' empty header and empty lists, so callers can add lines straight away without null checks.
''' </summary>
Public Class SmartPosO2OAPI_CustomerMagentoOrder
    Public Property DocumentHeader As SmartPosO2OAPI_CustomerMagentoOrder_DocumentHeader
    Public Property DocumentDetails As List(Of SmartPosO2OAPI_CustomerMagentoOrder_DocumentDetails)
    Public Property DocumentVouchers As List(Of SmartPosO2OAPI_CustomerMagentoOrder_DocumentVouchers)
    Sub New()
        DocumentHeader = New SmartPosO2OAPI_CustomerMagentoOrder_DocumentHeader
        DocumentDetails = New List(Of SmartPosO2OAPI_CustomerMagentoOrder_DocumentDetails)
        DocumentVouchers = New List(Of SmartPosO2OAPI_CustomerMagentoOrder_DocumentVouchers)
    End Sub
End Class

''' <summary>
''' Returns an order's header and detail lines with a status object for error details. It has no
''' voucher list, and the constructor fills each property with an empty instance.
''' </summary>
Public Class SmartPosO2OAPI_CustomerMagentoOrder_Response
    Public Property DocumentHeader As SmartPosO2OAPI_CustomerMagentoOrder_DocumentHeader
    Public Property DocumentDetails As List(Of SmartPosO2OAPI_CustomerMagentoOrder_DocumentDetails)
    Public Property ResponseStatus As SmartPosO2OAPI_MagentoOrders_ResponseStatus

    Sub New()
        DocumentHeader = New SmartPosO2OAPI_CustomerMagentoOrder_DocumentHeader
        DocumentDetails = New List(Of SmartPosO2OAPI_CustomerMagentoOrder_DocumentDetails)
        ResponseStatus = New SmartPosO2OAPI_MagentoOrders_ResponseStatus
    End Sub
End Class

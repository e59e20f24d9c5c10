''' <summary>
''' Wraps one order for a request; the constructor creates it empty.
''' </summary>
Public Class SmartPosO2OAPI_CustomerMagentoOrder_Request
    Public Property CustomerMagentoOrder As SmartPosO2OAPI_CustomerMagentoOrder
    Sub New()
        CustomerMagentoOrder = New SmartPosO2OAPI_CustomerMagentoOrder
    End Sub
End Class

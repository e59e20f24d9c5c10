''' <summary>
''' Typed inventory reply: status code, service message and returned data.
''' </summary>
Public Class SmartIntegration_LANRONEX_InventoryAPI_Response

    Property status As String
    Property message As String
    Property data As SmartIntegration_LANRONEX_InventoryAPI_Response_Data


End Class

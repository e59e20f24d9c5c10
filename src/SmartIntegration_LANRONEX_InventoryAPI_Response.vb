''' <summary>
''' Deserialized inventory reply; status "0" means data holds the items.
''' </summary>
Public Class SmartIntegration_LANRONEX_InventoryAPI_Response
    Public Property status As String
    Public Property message As String
    Public Property data As SmartIntegration_LANRONEX_InventoryAPI_Response_Data


End Class

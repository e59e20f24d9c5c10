''' <summary>
''' Data section of an inventory reply: company code, creation time and a stock item list that
''' starts empty.
''' </summary>
Public Class SmartIntegration_LANRONEX_InventoryAPI_Response_Data
    Public Property compcode As String
    Public Property creationtime As String
    Public Property items As New List(Of SmartIntegration_LANRONEX_InventoryAPI_Response_Data_Items)
End Class

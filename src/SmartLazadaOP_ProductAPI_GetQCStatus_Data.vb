''' <summary>
''' One QC status entry: seller SKU, status, reason and changed data, all kept as strings.
''' </summary>
Public Class SmartLazadaOP_ProductAPI_GetQCStatus_Data
    Property Reason As String
    Property Data_Changed As String
    Property Seller_SKU As String
    Property Status As String
End Class

''' <summary>
''' The attributes object of one product of /products/get.
''' </summary>
Public Class SmartLazadaOP_ProductAPI_GetProducts_Attributes
    Property Name As String
    Property Brand As String
    Property Model As String
End Class

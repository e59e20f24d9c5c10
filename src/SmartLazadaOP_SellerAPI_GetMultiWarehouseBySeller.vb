''' <summary>
''' Reply of the seller warehouse query: Result holds the success flag and the warehouse list.
''' </summary>
Public Class SmartLazadaOP_SellerAPI_GetMultiWarehouseBySeller
    Public Property Result As SmartLazadaOP_SellerAPI_GetMultiWarehouseBySeller_Result
End Class

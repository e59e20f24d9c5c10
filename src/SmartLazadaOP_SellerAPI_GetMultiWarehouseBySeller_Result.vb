''' <summary>
''' Response wrapper holding a success flag, the list of warehouse entries and an error_code object
''' that has no members.
''' </summary>
Public Class SmartLazadaOP_SellerAPI_GetMultiWarehouseBySeller_Result
    Public Property success As Boolean
    Public Property [module] As List(Of SmartLazadaOP_SellerAPI_GetMultiWarehouseBySeller_Module)
    Public Property error_code As Error_Code
End Class

Public Class Error_Code

End Class

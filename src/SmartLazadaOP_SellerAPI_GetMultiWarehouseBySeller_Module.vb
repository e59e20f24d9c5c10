''' <summary>
''' One warehouse entry in a seller's warehouse list, with its code, name, address and status flags.
''' </summary>
Public Class SmartLazadaOP_SellerAPI_GetMultiWarehouseBySeller_Module
    Public Property code As String
    Public Property name As String
    Public Property detailAddress As String
    Public Property needToUpdate As Boolean
    Public Property defaultAddress As Boolean
    Public Property status As String
End Class

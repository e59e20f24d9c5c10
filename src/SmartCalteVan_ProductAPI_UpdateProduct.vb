#Region "CalteVan"
''' <summary>
''' Reply of updateproduct. The error arrives as a string or as an object with a code and a
''' message, so it is kept untyped.
''' </summary>
Public Class SmartCalteVan_ProductAPI_UpdateProduct
    Public Property Success As String
    Public Property [Error] As Object
    Public Sub New()
    End Sub
End Class
''' <summary>
''' Body of updateproduct: model, price, quantity and the product's options.
''' </summary>
Public Class SmartCalteVan_ProductAPI_UpdateProduct_Product
    Public Property model As String
    Public Property price As String
    Public Property quantity As Integer
    Public Property product_option As List(Of SmartCalteVan_ProductAPI_UpdateProduct_Product_Option)
    Public Sub New()
    End Sub
End Class
Public Class SmartCalteVan_ProductAPI_UpdateProduct_Product_Option
    Public Property product_option_id As String
    Public Property option_id As String
    Public Property name As String
    Public Property type As String
    Public Property required As String
    Public Property product_option_value As List(Of SmartCalteVan_ProductAPI_UpdateProduct_Product_Option_Value)
    Public Sub New()
    End Sub
End Class
Public Class SmartCalteVan_ProductAPI_UpdateProduct_Product_Option_Value
    Public Property product_option_value_id As String
    Public Property option_value_id As String
    Public Property name As String
    Public Property sku As String
    Public Property quantity As Integer
    Public Property subtract As String
    Public Property price As String
    Public Property price_prefix As String
    Public Sub New()
    End Sub
End Class
#End Region

' Property-only classes grouped into response models and request models, where the response option
' value, review and special classes and the request product and product option classes each hold
' flat fields or a nested list, with no logic beyond storing values.
#Region "Response Model"

Public Class SmartO2OEcom_ProductsAPI_GetProducts_Products_Options_Value
    Public Property image As String
    Public Property price As Decimal
    Public Property price_formated As String
    Public Property price_prefix As String
    Public Property product_option_value_id As UInteger
    Public Property option_value_id As UInteger
    Public Property name As String
    Public Property quantity As UInteger
    Public Property sku As String

    ''' <summary>
    ''' Sets every string to empty and every number to zero so a new option value never holds
    ''' Nothing strings; the other classes here have no constructor, so their strings and lists
    ''' start as Nothing.
    ''' </summary>
    Public Sub New()
        image = String.Empty
        price = 0
        price_formated = String.Empty
        price_prefix = String.Empty
        product_option_value_id = 0
        option_value_id = 0
        name = String.Empty
        quantity = 0
        sku = String.Empty
    End Sub
End Class

Public Class SmartO2OEcom_ProductsAPI_GetProducts_Products_Reviews_Details
    Public Property author As String
    Public Property text As String
    Public Property rating As UInteger
    Public Property date_added As DateTime
End Class

Public Class SmartO2OEcom_ProductsAPI_GetProducts_Products_Reviews
    Public Property review_total As UInteger
    ''' <summary>
    ''' Starts as Nothing until assigned; review_total is a separate field and is not derived from
    ''' this list's count.
    ''' </summary>
    Public Property reviews As List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Reviews_Details)
End Class

Public Class SmartO2OEcom_ProductsAPI_GetProducts_Products_Special
    Public Property customer_group_id As UInteger
    Public Property priority As UInteger
    Public Property price As Decimal
    ''' <summary>
    ''' Kept as text rather than DateTime, unlike date_added on review details, so no date parsing
    ''' happens in this class.
    ''' </summary>
    Public Property date_start As String
    Public Property date_end As String
End Class


#End Region
#Region "Request Model"

Public Class SmartO2OEcom_ProductsAPI_UpdateProduct
    ''' <summary>
    ''' Every request field here is a String, even quantity and price, whereas the response models
    ''' use UInteger and Decimal.
    ''' </summary>
    Public Property quantity As String
    Public Property price As String
    Public Property currency_code As String

End Class

Public Class SmartO2OEcom_ProductsAPI_UpdateProduct_ProductOption_OptionValue
    Public Property price As String
    Public Property price_prefix As String
    Public Property option_value_id As String
    Public Property quantity As String
End Class
Public Class SmartO2OEcom_ProductsAPI_UpdateProduct_ProductOption
    ''' <summary>
    ''' Each product option carries its own list of option values, which stays Nothing until
    ''' assigned.
    ''' </summary>
    Public Property product_option_value As List(Of SmartO2OEcom_ProductsAPI_UpdateProduct_ProductOption_OptionValue)
    Public Property type As String
    Public Property required As Integer
    Public Property option_id As ULong
End Class

#End Region

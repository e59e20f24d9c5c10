' Plain data holder for the fields of a product update; it has no logic, and with default
' Newtonsoft.Json settings each property name becomes the JSON key exactly as written.
Namespace CalteVanERP.POCO

    Public Class UpdateProductByID_RequestParam

        Public Property product_name As String
        Public Property product_sku As String
        Public Property item_id As Integer
        Public Property brand As String
        ''' <summary>
        ''' Cost, price and special_price are Integer, so only whole amounts can be held.
        ''' </summary>
        Public Property cost As Integer
        Public Property price As Integer
        Public Property free_shipping As Boolean
        Public Property width As Integer
        Public Property length As Integer
        Public Property height As Integer
        Public Property weight As Integer
        Public Property weight_unit As String
        Public Property special_price As Integer
        ''' <summary>
        ''' Dates are plain strings; no format is checked or parsed here.
        ''' </summary>
        Public Property special_date_start As String
        Public Property special_date_end As String
        Public Property is_taxable As Boolean
        Public Property store_visibility As String
        Public Property date_available As String
        Public Property status As Boolean
        Public Property seo_url As String
        Public Property meta_description As String
        Public Property product_tags As String()

    End Class

End Namespace

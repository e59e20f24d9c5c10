#Region "Response Model"

''' <summary>
''' One page of the REST admin product list. success is 1 (or true) when the page holds products.
''' </summary>
Public Class SmartO2OEcom_ProductsAPI_GetProducts
    ''' <summary>
    ''' Typed as String, so the flag is handled as text. A caller has to test for each form it
    ''' accepts, for example "1" and "true", instead of reading a Boolean.
    ''' </summary>
    Public Property success As String
    ''' <summary>
    ''' Created empty with the object. If the deserializer leaves missing fields alone, a page whose
    ''' reply has no data field gives zero products instead of Nothing, so Count can be tested
    ''' directly.
    ''' </summary>
    Public Property data As New List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products)
End Class

''' <summary>
''' One product as the list returns it. Every scalar is kept as a String, including ids, prices,
''' quantities, weights and dates. A caller parses each value it needs and gets Nothing where the
''' reply leaves a field out.
''' </summary>
Public Class SmartO2OEcom_ProductsAPI_GetProducts_Products
    Public Property id As String
    Public Property model As String
    Public Property sku As String
    Public Property upc As String
    Public Property ean As String
    Public Property jan As String
    Public Property isbn As String
    Public Property mpn As String
    Public Property location As String
    ''' <summary>
    ''' Stock count as text, so comparing or adding quantities needs a parse first; an empty or
    ''' missing value does not parse.
    ''' </summary>
    Public Property quantity As String
    Public Property price As String
    ''' <summary>
    ''' Spelled as the reply's key. Renaming it would stop the value from binding by name.
    ''' </summary>
    Public Property price_formated As String
    Public Property tax_value As String
    Public Property currency_id As String
    Public Property currency_code As String
    Public Property currency_value As String
    Public Property tax_class_id As String
    Public Property points As String
    Public Property reward As String
    Public Property manufacturer As String
    Public Property manufacturer_id As String
    Public Property image As String
    Public Property shipping As String
    Public Property weight As String
    Public Property weight_class As String
    Public Property weight_class_id As String
    Public Property length As String
    Public Property length_class As String
    Public Property length_class_id As String
    Public Property width As String
    Public Property height As String
    Public Property subtract As String
    Public Property minimum As String
    Public Property sort_order As String
    Public Property status As String
    Public Property stock_status As String
    Public Property viewed As String
    Public Property rating As String
    Public Property keyword As String
    Public Property date_added As String
    Public Property date_modified As String
    Public Property date_available As String
    ''' <summary>The product's descriptions keyed by language.</summary>
    Public Property product_description As New Dictionary(Of String, SmartO2OEcom_ProductsAPI_GetProducts_Products_Description)
    ''' <summary>Attribute groups, then attributes, then languages.</summary>
    Public Property product_attributes As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, SmartO2OEcom_ProductsAPI_GetProducts_Products_Attributes)))
    ''' <summary>The product's categories keyed by category.</summary>
    Public Property category As Dictionary(Of String, List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Category))
    ''' <summary>
    ''' options, special and discounts start as empty lists. product_attributes and category above
    ''' have no initializer and stay Nothing when the reply omits them, so only those two need a
    ''' Nothing check before a loop.
    ''' </summary>
    Public Property options As New List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Options)
    Public Property special As New List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Special)
    ''' <summary>
    ''' The entries bind to a class with no properties, so only the number of discount entries is
    ''' kept.
    ''' </summary>
    Public Property discounts As New List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Discounts)
End Class

''' <summary>
''' A product description in one language; descriptions sort by language ID.
''' </summary>
Public Class SmartO2OEcom_ProductsAPI_GetProducts_Products_Description
    Implements IComparable(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Description)

    ''' <summary>
    ''' Held as text. CompareTo below decides between numeric and text ordering by whether this
    ''' value parses as a Long.
    ''' </summary>
    Public Property language_id As String
    Public Property name As String
    Public Property description As String
    Public Property meta_description As String
    Public Property meta_keyword As String
    Public Property tag As String

    ''' <summary>
    ''' Numeric language IDs compare as numbers (2 before 10); others compare as text.
    ''' </summary>
    Public Function CompareTo(other As SmartO2OEcom_ProductsAPI_GetProducts_Products_Description) As Integer Implements IComparable(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Description).CompareTo
        ' Any description sorts after Nothing, so Nothing entries come first in an ascending sort.
        If other Is Nothing Then Return 1
        Dim lngMine, lngOther As Long
        ' Both IDs must parse. Long.TryParse returns False for Nothing, for empty text and for
        ' digits beyond the Long range, and then the text comparison below runs. Example: "7"
        ' against "12" gives 7.CompareTo(12), which is -1, although "7" is above "12" as text.
        If Long.TryParse(language_id, lngMine) AndAlso Long.TryParse(other.language_id, lngOther) Then Return lngMine.CompareTo(lngOther)
        ' Reached when either ID is not a whole number. Ordinal comparison goes by character code,
        ' so "1" against "en" is negative because '1' is below 'e'. A Nothing ID sorts before any
        ' text.
        Return String.CompareOrdinal(language_id, other.language_id)
    End Function
End Class

''' <summary>
''' One attribute value in one language, the innermost entry of product_attributes. Every field is
''' text, ids included.
''' </summary>
Public Class SmartO2OEcom_ProductsAPI_GetProducts_Products_Attributes
    Public Property attribute_id As String
    Public Property attribute_group_id As String
    Public Property language_id As String
    Public Property name As String
    Public Property text As String
End Class

''' <summary>
''' An entry of the lists in category. sort_order is text, so ordering by it needs a numeric parse
''' first: as strings, "10" comes before "9".
''' </summary>
Public Class SmartO2OEcom_ProductsAPI_GetProducts_Products_Category
    Public Property category_id As String
    Public Property name As String
    Public Property description As String
    Public Property language_id As String
    Public Property meta_description As String
    Public Property meta_keyword As String
    Public Property sort_order As String
End Class

''' <summary>
''' One option attached to a product. required is text like every other field, and option_value
''' starts as an empty list, so a loop over it needs no Nothing check.
''' </summary>
Public Class SmartO2OEcom_ProductsAPI_GetProducts_Products_Options
    Public Property product_option_id As String
    Public Property option_id As String
    Public Property name As String
    Public Property type As String
    Public Property required As String
    Public Property option_value As New List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Options_Value)
End Class

''' <summary>
''' A quantity discount of a product; nothing of it is read yet.
''' </summary>
Public Class SmartO2OEcom_ProductsAPI_GetProducts_Products_Discounts
End Class

''' <summary>
''' One page of the option master list.
''' </summary>
Public Class SmartO2OEcom_ProductOptionsAPI_GetProductOptions
    ''' <summary>
    ''' Same pattern as the product page: success is a string that callers compare as text, and data
    ''' starts empty.
    ''' </summary>
    Public Property success As String
    Public Property data As New List(Of SmartO2OEcom_ProductOptionsAPI_GetProductOptions_Products)
End Class

''' <summary>
''' An option in the master list. Its values carry names per language through
''' option_value_description, which starts as an empty dictionary.
''' </summary>
Public Class SmartO2OEcom_ProductOptionsAPI_GetProductOptions_Products
    Public Property option_id As String
    Public Property name As String
    Public Property sort_order As String
    Public Property option_values As New List(Of SmartO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues)
End Class

''' <summary>
''' sort_order is text, so ordering values by it numerically needs a parse.
''' </summary>
Public Class SmartO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues
    Public Property option_value_id As String
    Public Property image As String
    Public Property thumb As String
    Public Property sort_order As String
    ''' <summary>The value's names keyed by language.</summary>
    Public Property option_value_description As New Dictionary(Of String, SmartO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues_Description)
End Class

''' <summary>
''' Name of one option value in one language, the entry type of option_value_description.
''' </summary>
Public Class SmartO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues_Description
    Public Property language_id As String
    Public Property name As String
End Class

''' <summary>
''' One page of the manufacturer list.
''' </summary>
Public Class SmartO2OEcom_ManufacturersAPI_GetManufacturers
    ''' <summary>
    ''' success is text, and data starts as an empty list.
    ''' </summary>
    Public Property success As String
    Public Property data As New List(Of SmartO2OEcom_ManufacturersAPI_GetManufacturers_Manufacturers)
End Class

''' <summary>
''' manufacturer_id is a String, like the manufacturer_id of a product, so the two can be matched as
''' strings without conversion.
''' </summary>
Public Class SmartO2OEcom_ManufacturersAPI_GetManufacturers_Manufacturers
    Public Property manufacturer_id As String
    Public Property name As String
    Public Property image As String
    Public Property sort_order As String
End Class

''' <summary>
''' The orders of a date range, all pages together.
''' </summary>
Public Class SmartO2OEcom_OrdersAPI_GetOrders
    ''' <summary>
    ''' data starts empty and collects the orders of every page, so its count is not bounded by one
    ''' page's size.
    ''' </summary>
    Public Property success As String
    Public Property data As New List(Of SmartO2OEcom_OrdersAPI_GetOrders_Orders)
End Class

''' <summary>
''' One order. Amounts such as total, subtotal, shipping_total and the tax fields are text, so
''' adding them up needs a parse per field. date_added and date_modified are text as well.
''' </summary>
Public Class SmartO2OEcom_OrdersAPI_GetOrders_Orders
    Public Property order_id As String
    Public Property invoice_no As String
    Public Property invoice_prefix As String
    Public Property store_id As String
    Public Property store_name As String
    Public Property store_url As String
    Public Property customer_id As String
    Public Property firstname As String
    Public Property lastname As String
    Public Property telephone As String
    Public Property fax As String
    Public Property email As String
    Public Property payment_firstname As String
    Public Property payment_lastname As String
    Public Property payment_company As String
    Public Property payment_company_id As String
    Public Property payment_tax_id As String
    Public Property payment_address_1 As String
    Public Property payment_address_2 As String
    Public Property payment_postcode As String
    Public Property payment_city As String
    Public Property payment_zone_id As String
    Public Property payment_zone As String
    Public Property payment_zone_code As String
    Public Property payment_country_id As String
    Public Property payment_country As String
    Public Property payment_iso_code_2 As String
    Public Property payment_iso_code_3 As String
    Public Property payment_address_format As String
    Public Property payment_method As String
    Public Property payment_code As String
    Public Property shipping_firstname As String
    Public Property shipping_lastname As String
    Public Property shipping_company As String
    Public Property shipping_address_1 As String
    Public Property shipping_address_2 As String
    Public Property shipping_postcode As String
    Public Property shipping_city As String
    Public Property shipping_zone_id As String
    Public Property shipping_zone As String
    Public Property shipping_zone_code As String
    Public Property shipping_country_id As String
    Public Property shipping_country As String
    Public Property shipping_iso_code_2 As String
    Public Property shipping_iso_code_3 As String
    Public Property shipping_address_format As String
    Public Property shipping_method As String
    Public Property shipping_code As String
    Public Property shipping_total As String
    Public Property shipping_tax As String
    Public Property shipping_exclude_tax As String
    Public Property comment As String
    Public Property total As String
    Public Property subtotal As String
    Public Property item_total_tax As String
    Public Property item_total_exclude_tax As String
    ''' <summary>
    ''' Status as text; comparing it with a numeric status needs a parse or a string on both sides.
    ''' </summary>
    Public Property order_status_id As String
    Public Property currency_id As String
    Public Property currency_code As String
    Public Property currency_value As String
    Public Property date_added As String
    Public Property date_modified As String
    ''' <summary>
    ''' products and totals start as empty lists, so an order without lines or totals loops zero
    ''' times instead of failing on Nothing.
    ''' </summary>
    Public Property products As New List(Of SmartO2OEcom_OrdersAPI_GetOrders_Orders_Products)
    Public Property totals As New List(Of SmartO2OEcom_OrdersAPI_GetOrders_Orders_Totals)
End Class

''' <summary>
''' An order line. Every amount is text, and price_formated and total_formated keep the reply's
''' spelling so that they bind by name.
''' </summary>
Public Class SmartO2OEcom_OrdersAPI_GetOrders_Orders_Products
    Public Property order_product_id As String
    Public Property product_id As String
    Public Property name As String
    Public Property model As String
    Public Property sku As String
    Public Property quantity As String
    Public Property currency_code As String
    Public Property currency_value As String
    Public Property price As String
    Public Property price_formated As String
    Public Property price_exclude_tax As String
    Public Property tax As String
    Public Property total As String
    Public Property total_formated As String
    Public Property total_exclude_tax As String
    Public Property total_tax As String
    ''' <summary>
    ''' Bracketed because Option is a reserved word in Visual Basic. The brackets keep the name
    ''' option that the reply uses.
    ''' </summary>
    Public Property [option] As New List(Of SmartO2OEcom_OrdersAPI_GetOrders_Orders_Products_Options)
End Class

''' <summary>
''' A chosen option on an order line. Its ids are text, like those in
''' SmartO2OEcom_ProductsAPI_GetProducts_Products_Options, so they compare as strings.
''' </summary>
Public Class SmartO2OEcom_OrdersAPI_GetOrders_Orders_Products_Options
    Public Property product_option_id As String
    Public Property product_option_value_id As String
    Public Property option_id As String
    Public Property option_value_id As String
    Public Property name As String
    Public Property value As String
    Public Property type As String
    Public Property sku As String
End Class

''' <summary>
''' One total line of an order. value and text are both strings, so a caller summing value has to
''' parse it.
''' </summary>
Public Class SmartO2OEcom_OrdersAPI_GetOrders_Orders_Totals
    Public Property code As String
    Public Property title As String
    Public Property text As String
    Public Property value As String
End Class

#End Region

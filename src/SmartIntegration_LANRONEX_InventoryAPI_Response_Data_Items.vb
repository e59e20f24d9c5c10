' Holds one inventory item as read from the service's JSON through Newtonsoft.Json. Quantities are
' Decimal, but prices, tax rate and promotion dates stay as text that callers must parse
' themselves. The barcode and image URL lists start empty, so an item whose JSON omits them still
' has a usable empty list.
Imports Newtonsoft.Json

Public Class SmartIntegration_LANRONEX_InventoryAPI_Response_Data_Items
    Public Property stkno As String
    Public Property description As String
    Public Property description2 As String
    Public Property onhandqty As Decimal
    Public Property uom As String
    Public Property uom_desc As String
    Public Property packqty As Decimal
    Public Property supplierno As String
    Public Property supplier_name As String
    Public Property dptno As String
    Public Property dpt_name As String
    Public Property clssno As String
    Public Property clss_name As String
    Public Property brandno As String
    Public Property brand_name As String
    ''' <summary>
    ''' The JSON key "non-active" contains a hyphen, which a VB name cannot hold, so this attribute
    ''' maps it onto nonactive.
    ''' </summary>
    <JsonProperty(PropertyName:="non-active")>
    Public Property nonactive As String
    Public Property wgtitm As String
    Public Property wgttype As String
    Public Property consignment As String
    Public Property taxcode As String
    Public Property taxrate As String
    Public Property retail_price As String
    Public Property offer_price As String
    Public Property startdate As String
    Public Property enddate As String
    Public Property mbr_price As String
    Public Property mbr_startdate As String
    Public Property mbr_enddate As String
    Public Property barcode As New List(Of String)
    Public Property imgUrl As New List(Of String)
End Class

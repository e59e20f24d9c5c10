Namespace SmartShopee.V2.POCO
''' <summary>
''' Reply of /api/v2/product/get_item_base_info. Times are Unix seconds.
''' </summary>
Public Class Product_GetItemBaseInfo_Response
    Inherits BaseShopeeV2ResponsePOCO

    ''' <summary>
    ''' Stays Nothing when the reply has no response object. item_list inside it has no initializer
    ''' either.
    ''' </summary>
    Public Property response As ResponseResult

    Public Class ResponseResult
        Public Property item_list As Item_List()
    End Class

    ''' <summary>
    ''' One item. weight is a String while the package sizes are Integer, so weight needs parsing
    ''' before arithmetic. A missing numeric field reads as 0.
    ''' </summary>
    Public Class Item_List
        Public Property item_id As ULong
        Public Property category_id As Long
        Public Property item_name As String
        Public Property item_sku As String
        Public Property item_status As String
        Public Property description As String
        ''' <summary>
        ''' "normal" for a plain description, "extended" when it sits in description_info.
        ''' </summary>
        Public Property description_type As String
        ''' <summary>
        ''' Can be Nothing for a plain description, so check it before walking extended_description
        ''' and field_list.
        ''' </summary>
        Public Property description_info As Description_Info
        Public Property create_time As Long
        Public Property update_time As Long
        ''' <summary>
        ''' An array of price entries, each naming its own currency, so a caller picks an entry
        ''' rather than reading one price.
        ''' </summary>
        Public Property price_info As Price_Info()
        ''' <summary>
        ''' seller_stock gives stock per location_id. One figure for the item means summing stock
        ''' over the array, which can be Nothing.
        ''' </summary>
        Public Property stock_info_v2 As Stock_Info_V2
        Public Property image As Image
        Public Property weight As String
        Public Property dimension As Dimension
        Public Property has_model As Boolean
    End Class

    Public Class Description_Info
        Public Property extended_description As Extended_Description
    End Class

    Public Class Extended_Description
        Public Property field_list As Field_List()
    End Class

    Public Class Field_List
        Public Property field_type As String
        Public Property text As String
    End Class

    Public Class Price_Info
        Public Property currency As String
        Public Property original_price As Decimal
        Public Property current_price As Decimal
    End Class

    Public Class Stock_Info_V2
        Public Property seller_stock As Seller_Stock()
    End Class

    Public Class Seller_Stock
        Public Property location_id As String
        Public Property stock As Integer
    End Class

    Public Class Image
        ''' <summary>
        ''' Image addresses as plain strings, in the order the reply lists them.
        ''' </summary>
        Public Property image_url_list As String()
    End Class

    ''' <summary>
    ''' Package sizes as whole numbers, 0 when the reply leaves them out.
    ''' </summary>
    Public Class Dimension
        Public Property package_length As Integer
        Public Property package_width As Integer
        Public Property package_height As Integer
    End Class
End Class
End Namespace

' Maps the get-item-by-ID reply: response deserializes through
' NullResponseDeserializerJsonConverter into GetItemByIDResponse, whose dimension, weight_class
' and total_warehouse_quantity properties use the sibling classes Dimension, Weight_Class and
' Total_Warehouse_Quantity nested in the outer class. Prices and weight are Decimal here, whereas
' the add-item request sends Integer prices and a Single weight.
Imports System

Namespace CalteVanERP.POCO
Public Class GetItemByID_ResponseParam
    Inherits BaseResponsePOCO
    <Newtonsoft.Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of GetItemByIDResponse)))>
    Public Property response As GetItemByIDResponse

#Disable Warning IDE1006 ' Naming Styles
    Public Class GetItemByIDResponse
#Enable Warning IDE1006 ' Naming Styles

        Public Property item_id As Integer
        Public Property item_name As String
        Public Property isku As String
        Public Property parent_isku As String
        Public Property isku_item As String
        Public Property image_url As String
        Public Property thumbnail_url As String
        Public Property full_image_url As String
        Public Property cost_price As Decimal
        Public Property price As Decimal
        Public Property dimension As Dimension
        Public Property weight_class As Weight_Class
        ''' <summary>
        ''' An array with one stock breakdown per element; it stays Nothing if the payload omits the
        ''' key.
        ''' </summary>
        Public Property total_warehouse_quantity As Total_Warehouse_Quantity()
        Public Property total_available_stock As Integer
        Public Property is_kit As String
        Public Property status As String

        ''' <summary>
        ''' Newtonsoft calls this parameterless constructor before filling properties, so keys
        ''' absent from the payload leave these at empty string or zero instead of Nothing;
        ''' item_name, isku, is_kit and status get no such default.
        ''' </summary>
        Public Sub New()
            parent_isku = String.Empty
            isku_item = String.Empty
            image_url = String.Empty
            thumbnail_url = String.Empty
            full_image_url = String.Empty
            cost_price = 0D
            price = 0D
        End Sub
    End Class
    Public Class Dimension
        Public Property length As Integer
        Public Property width As Integer
        Public Property height As Integer
    End Class
    Public Class Weight_Class
        Public Property weight As Decimal
        Public Property weight_title As String
        Public Property weight_unit As String
    End Class
    Public Class Total_Warehouse_Quantity
        Public Property available_stock As Integer
        Public Property sellable_stock As Integer
        Public Property non_sellable_stock As Integer
        Public Property allocated_stock As Integer
        Public Property non_sellable_allocated_stock As Integer
        Public Property campaign_stock As Integer
        Public Property reserved_stock As Integer
    End Class

End Class
End Namespace

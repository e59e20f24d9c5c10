Imports ValbeRo.SmartShopee.V2.Enums

Namespace SmartShopee.V2.POCO
''' <summary>
''' Query of /api/v2/order/get_order_list. time_from and time_to are local times, sent as Unix
''' seconds by SmartShopeeOPManagerV2; Shopee allows at most 15 days between them.
''' </summary>
Public Class Order_GetOrderList_RequestParam
    Public Property time_range_field As TimeRangeShopeeParamEnum
    Public Property time_from As Date
    Public Property time_to As Date
    Public Property page_size As Integer
    Public Property cursor As String
End Class
End Namespace

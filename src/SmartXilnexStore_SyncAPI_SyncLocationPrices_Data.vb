''' <summary>
''' When more records exist than the limit, request again with startTimeStamp set to lastTimestamp.
''' locationPrices starts as an empty list, so an empty page can be looped without a null check.
''' </summary>
Public Class SmartXilnexStore_SyncAPI_SyncLocationPrices_Data


    'In the Json format, data contains two objects, lastTimestamp and locationPrices. The lastTimestamp object is what you should use for the next or repeated request. 
    'by record more than the default limit, or more than the maximum parameter, you should request it again by setting the startTimeStamp.


    ''' <summary>
    ''' lastTimestamp is String
    ''' </summary>
    ''' <returns></returns>
    Public Property lastTimestamp As String

    ''' <summary>
    ''' Array of locationPrices
    ''' </summary>
    ''' <returns></returns>
    Public Property locationPrices As New List(Of SmartXilnexStore_SyncAPI_SyncLocationPrices_Data_Item)

End Class

#Region " Child Class "
''' <summary>
''' One price record for an item at a location. The prices sit in the nested priceScheme.
''' </summary>
Public Class SmartXilnexStore_SyncAPI_SyncLocationPrices_Data_Item

    'On the locationPrices micro file. You’ll get information of item price with expanded PriceScheme object. 
    'As you see on the link, PriceScheme consists of manufacturer price, sale price, employee price, wholesale price
    ' , custom price, web price, web dealer price, and cost. It’s very useful to record the manufacturer price and other price. 
    'For the complete result, there are two types of output of price scheme.


    Public Property deleted As String

    Public Property id As Long

    Public Property itemId As Long

    Public Property outlet As String

    Public Property priceScheme As New SmartXilnexStore_SyncAPI_SyncLocationPrices_Data_Item_PriceScheme

    Public Property markDownCount As Integer

    Public Property minimumProfitMargin As Decimal

    Public Property outletId As String

End Class


''' <summary>
''' All prices are Decimal, which keeps fractional money amounts exact instead of rounding them in
''' binary as Double would.
''' </summary>
Public Class SmartXilnexStore_SyncAPI_SyncLocationPrices_Data_Item_PriceScheme

    Public Property manufacturerPrice As Decimal

    Public Property salePrice As Decimal

    Public Property employeePrice As Decimal

    Public Property wholesalePrice As Decimal

    Public Property customPrice As Decimal

    Public Property webPrice As Decimal

    Public Property webDealerPrice As Decimal

    Public Property cost As Decimal

End Class

#End Region

Imports Newtonsoft.Json

''' <summary>
''' One item of the v1 item detail call. Times are Unix seconds.
''' </summary>
Public Class SmartShopeeOP_ItemAPI_Item
    Public Property Item_ID As Long
    Public Property ShopID As Long
    Public Property Item_SKU As String
    Public Property Status As String
    Public Property Name As String
    Public Property Description As String
    Public Property Images As New List(Of String)
    Public Property Currency As String
    ''' <summary>
    ''' "true" or "false" as text.
    ''' </summary>
    Public Property Has_Variation As String
    Public Property Price As Decimal
    Public Property Original_Price As Decimal
    Public Property Stock As Integer
    Public Property Create_Time As Long
    Public Property Update_Time As Long
    Public Property Weight As Decimal
    Public Property Category_ID As Long
    Public Property Rating_Star As Decimal
    Public Property Cmt_Count As Integer
    Public Property Sales As Integer
    Public Property Views As Integer
    Public Property Package_Length As Integer
    Public Property Package_Width As Integer
    Public Property Package_Height As Integer
    ''' <summary>
    ''' The reply calls it days_to_ship.
    ''' </summary>
    <JsonProperty("days_to_ship")> Public Property Days_To_Shop As Integer
    Public Property Variations As New List(Of SmartShopeeOP_ItemAPI_Item_Variations)
End Class

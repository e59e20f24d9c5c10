' Carries the parameters of an order-list request: signing fields, a page size that starts at 50,
' a cursor and a creation-time range.
Namespace TikTok.POCO
Public Class GetOrderList_RequestParam
    Public Property app_key As String
    Public Property access_token As String
    Public Property timestamp As Long
    Public Property sign As String
    Public Property page_size As Integer = 50
    Public Property cursor As String
    Public Property create_time_from As Long
    Public Property create_time_to As Long
End Class
End Namespace

Namespace TikTokV2.POCO
''' <summary>
''' Same common fields as the warehouse request, but with no shop_id or shop_cipher.
''' </summary>
Public Class GetOrderDetail_RequestParam
    ''' <summary>
    ''' app_key
    ''' </summary>
    ''' <returns>The Public Key for Tik Tok Shop Partner</returns>
    Public Property app_key As String

    ''' <summary>
    ''' Access token
    ''' </summary>
    ''' <returns>The Access token</returns>
    ''' <remarks>Use the Access token for access the TikTok API for an authorized Shop</remarks>
    Public Property access_token As String


    ''' <summary>
    ''' timestamp
    ''' </summary>
    ''' <returns>Long</returns>
    Public Property timestamp As Long

    ''' <summary>
    ''' sign
    ''' </summary>
    ''' <returns>string</returns>
    Public Property sign As String

    ''' <summary>
    ''' Nothing until assigned, so create the list before adding ids. Duplicate ids are not removed
    ''' here.
    ''' </summary>
    Public Property order_id_list As List(Of String)

End Class
End Namespace

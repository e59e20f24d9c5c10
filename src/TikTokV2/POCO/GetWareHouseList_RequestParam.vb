Namespace TikTokV2.POCO
''' <summary>
''' Values for the warehouse list call. Nothing here is checked or filled in, so app_key,
''' access_token, timestamp and sign are all set by the caller.
''' </summary>
Public Class GetWareHouseList_RequestParam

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
    ''' Shop id
    ''' </summary>
    ''' <returns>Integer</returns>
    ''' <remarks>Get From Token API / Authorized Shops API</remarks>
    Public Property shop_id As Integer

    ''' <summary>
    ''' Shop's cipher
    ''' </summary>
    ''' <returns></returns>
    Public Property shop_cipher As String

End Class
End Namespace

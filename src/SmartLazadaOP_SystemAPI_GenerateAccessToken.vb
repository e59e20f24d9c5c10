Imports Newtonsoft.Json

''' <summary>
''' Reply of /auth/token/create. Expires_In and Refresh_Expires_In are seconds from now.
''' </summary>
Public Class SmartLazadaOP_SystemAPI_GenerateAccessToken
    Property Access_Token As String
    Property Refresh_Token As String
    Property Expires_In As Long
    Property Refresh_Expires_In As Long
    Property Country As String
    Property Account As String
    ''' <summary>
    ''' The reply calls it country_user_info: one entry per country the account sells in.
    ''' </summary>
    <JsonProperty("country_user_info")> Property Country_User_Info_List As New List(Of CountryUserInfo)

    Public Class CountryUserInfo
        Property Country As String
        Property Seller_ID As String
        Property User_ID As String
        Property Short_Code As String
    End Class
End Class

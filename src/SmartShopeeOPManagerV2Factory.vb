' Keeps one shared factory instance and builds SmartShopeeOPManagerV2 objects that use the access
' token stored for the given shop.
Imports System.Data.SqlClient

Public Class SmartShopeeOPManagerV2Factory

    Public Shared _instance As SmartShopeeOPManagerV2Factory

    ''' <summary>
    ''' The instance is created on the first call and shared after that.
    ''' </summary>
    Public Shared Function GetInstance() As SmartShopeeOPManagerV2Factory
        If _instance Is Nothing Then
            _instance = New SmartShopeeOPManagerV2Factory
        End If

        Return _instance
    End Function

    ''' <summary>
    ''' Whatever GetAccessToken returns is passed on, including an empty string when no row matches.
    ''' </summary>
    Public Function GetManagerWithNewAccessToken(paramConnection As SqlConnection, BaseUrl As String, PartnerId As Long, PartnerKey As String, ShopID As Long) As SmartShopee.V2.SmartShopeeOPManagerV2
        Dim myHelper As New SmartShopeeOPHelperV2
        Dim myAccessToken As String = myHelper.GetAccessToken(ShopID, paramConnection)

        Dim myShopeeManager As New SmartShopee.V2.SmartShopeeOPManagerV2(BaseUrl, PartnerId, PartnerKey, ShopID, myAccessToken)

        Return myShopeeManager
    End Function
End Class

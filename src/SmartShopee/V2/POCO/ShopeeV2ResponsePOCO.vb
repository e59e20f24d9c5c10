' Shapes of Shopee v2 API request and response bodies for Newtonsoft.Json. Each response class
' inherits shared error, message, warning and request_id fields from an abstract base, then adds
' its own data. For the access-token call that is token fields; for the tracking-number call it is
' a nested result object.
Imports Newtonsoft.Json
Namespace SmartShopee.V2.POCO
Public MustInherit Class BaseShopeeV2ResponsePOCO
    ''' <summary>
    ''' The JSON key "error" maps onto _error because Error is a reserved word in Visual Basic.
    ''' </summary>
    <JsonProperty("error")>
    Public Property _error As String
    Public Property message As String
    Public Property warning As String
    Public Property request_id As String
End Class

#Region "Authorization Services/API Request And Response"
Public Class GetAccessToken_ResquestBody
    Public Property code As String
    Public Property shop_id As Long
    Public Property partner_id As Long
    Public Property Merchant_id As Long
End Class

Public Class GetAccessToken_Response
    Inherits BaseShopeeV2ResponsePOCO
    Public Property refresh_token As String
    Public Property access_token As String
    Public Property expire_in As Integer
End Class
#End Region

'Starts-Region

#Region "Logistics API Request And Response"

Public Class Logistics_GetTrackingNumber_Response
    Inherits BaseShopeeV2ResponsePOCO
    ''' <summary>
    ''' The tracking fields sit under the JSON key "response", so they are read as
    ''' response.tracking_number and so on.
    ''' </summary>
    Public Property response As ResponseResult
    Public Class ResponseResult
        Public Property tracking_number As String
        Public Property plp_number As String
        Public Property first_mile_tracking_number As String
        Public Property last_mile_tracking_number As String
        Public Property hint As String
    End Class

End Class

#End Region
'Ends-Region

End Namespace

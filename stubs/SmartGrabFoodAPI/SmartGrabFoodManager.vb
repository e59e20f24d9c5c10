' Stands in for SmartGrabFoodAPI, the GrabFood partner API client: SmartGrabFoodManager sends the
' menu, menu-sync and campaign calls to the partner API URL of the store row with its access
' token, and gets that token with the OAuth2 client-credentials grant. The shared parts are in
' GrabShared.vb.
Imports System.Net.Http
Imports Newtonsoft.Json
Imports SmartGrabFoodAPI.POCO

Public Class SmartGrabFoodManager
    Private ReadOnly FApiUrl As String
    Private ReadOnly FAccessToken As String
    Private ReadOnly FIsSandBox As Boolean

    Public Sub New(paramApiUrl As String, paramAccessToken As String, paramIsSandBox As Boolean)
        FApiUrl = paramApiUrl
        FAccessToken = paramAccessToken
        FIsSandBox = paramIsSandBox
    End Sub

    ''' <summary>
    ''' For the token call, which needs no access token.
    ''' </summary>
    Public Sub New(paramApiUrl As String, paramIsSandBox As Boolean)
        Me.New(paramApiUrl, String.Empty, paramIsSandBox)
    End Sub

    Public Function GetOAuth2Token(paramClientID As String, paramClientSecret As String) As Task(Of GetOAuth2TokenResponse)
        Return GrabHttp.GetTokenAsync(Of GetOAuth2TokenResponse)(FIsSandBox, paramClientID, paramClientSecret, "food.partner_api")
    End Function

    ''' <summary>
    ''' Tells Grab that the merchant's menu changed, so that Grab fetches it again.
    ''' </summary>
    Public Async Function UpdateGrabFoodMenuNotification(paramMerchantID As String) As Task(Of Boolean)
        Dim myResponse = Await GrabHttp.SendAsync(HttpMethod.Post, FApiUrl, "/partner/v1/merchant/menu/notification", FAccessToken, New With {.merchantID = paramMerchantID})
        Return GrabHttp.EnsureSuccess(myResponse).IsSuccessStatusCode
    End Function

    Public Async Function TraceMenuSync(paramMerchantID As String) As Task(Of TraceMenuSyncResponse)
        Dim myResponse = Await GrabHttp.SendAsync(HttpMethod.Get, FApiUrl, "/partner/v1/merchant/menu/trace?merchantID=" & Uri.EscapeDataString(paramMerchantID), FAccessToken, Nothing)
        Return Await GrabHttp.ReadAsync(Of TraceMenuSyncResponse)(myResponse)
    End Function

    Public Async Function UpdateMenuItem(paramMerchantID As String, paramItem As UpdateMenuItemParam) As Task(Of Boolean)
        Dim myBody = New With {.merchantID = paramMerchantID, .field = "ITEM", .id = paramItem.Id, .price = paramItem.Price, .availableStatus = paramItem.AvailableStatus}
        Dim myResponse = Await GrabHttp.SendAsync(HttpMethod.Put, FApiUrl, "/partner/v1/menu", FAccessToken, myBody)
        Return GrabHttp.EnsureSuccess(myResponse).IsSuccessStatusCode
    End Function

    Public Async Function UpdateMenuModifier(paramMerchantID As String, paramModifier As UpdateMenuModifierParam) As Task(Of Boolean)
        Dim myBody = New With {.merchantID = paramMerchantID, .field = "MODIFIER", .id = paramModifier.Id, .name = paramModifier.Name, .price = paramModifier.Price, .isFree = paramModifier.IsFree, .availableStatus = paramModifier.AvailableStatus}
        Dim myResponse = Await GrabHttp.SendAsync(HttpMethod.Put, FApiUrl, "/partner/v1/menu", FAccessToken, myBody)
        Return GrabHttp.EnsureSuccess(myResponse).IsSuccessStatusCode
    End Function

    ''' <summary>
    ''' The reply is returned whatever its status; content is read only from a success reply.
    ''' </summary>
    Public Async Function CreateCampaign(paramBody As CreateCampaignRequestBody) As Task(Of CreateCampaignResponseBundle)
        Dim myResponse = Await GrabHttp.SendAsync(HttpMethod.Post, FApiUrl, "/partner/v1/campaigns", FAccessToken, paramBody)
        Dim myBundle As New CreateCampaignResponseBundle With {.httpResponseMessage = myResponse}
        If myResponse.IsSuccessStatusCode Then
            myBundle.content = JsonConvert.DeserializeObject(Of CreateCampaignResponse)(Await myResponse.Content.ReadAsStringAsync())
        End If
        Return myBundle
    End Function

    Public Async Function UpdateCampaign(paramCampaignID As String, paramBody As CreateCampaignRequestBody) As Task(Of Boolean)
        Dim myResponse = Await GrabHttp.SendAsync(HttpMethod.Put, FApiUrl, "/partner/v1/campaigns/" & Uri.EscapeDataString(paramCampaignID), FAccessToken, paramBody)
        Return GrabHttp.EnsureSuccess(myResponse).IsSuccessStatusCode
    End Function

    Public Async Function DeleteCampaign(paramCampaignID As String) As Task(Of Boolean)
        Dim myResponse = Await GrabHttp.SendAsync(HttpMethod.Delete, FApiUrl, "/partner/v1/campaigns/" & Uri.EscapeDataString(paramCampaignID), FAccessToken, Nothing)
        Return GrabHttp.EnsureSuccess(myResponse).IsSuccessStatusCode
    End Function
End Class

Namespace POCO

    Public Class GetOAuth2TokenResponse
        Public Property access_token As String
        Public Property token_type As String
        Public Property expires_in As Integer
    End Class

    ''' <summary>
    ''' The menu-sync trace of a merchant: status, times and errors of the last sync job.
    ''' </summary>
    Public Class TraceMenuSyncResponse
        <JsonProperty("status")>
        Public Property Code As String
        <JsonProperty("createdAt")>
        Public Property CreatedTime As String
        <JsonProperty("updatedAt")>
        Public Property UpdatedTime As String
        <JsonProperty("errors")>
        Public Property Errors As String()
    End Class

    ''' <summary>
    ''' Grab's availableStatus values for menu items and modifiers.
    ''' </summary>
    Public NotInheritable Class ItemAvailabilityStatus
        Public Const AVAILABLE As String = "AVAILABLE"
        Public Const HIDDEN As String = "HIDE"
    End Class

    Public Class UpdateMenuItemParam
        Public Property Id As String
        Public Property Price As Integer
        Public Property AvailableStatus As String
    End Class

    Public Class UpdateMenuModifierParam
        Public Property Id As String
        Public Property Name As String
        Public Property Price As Integer
        Public Property IsFree As Boolean
        Public Property AvailableStatus As String
    End Class

    Public Class CreateCampaignRequestBody
        Public Property merchantID As String
        Public Property name As String
        Public Property quotas As CampaignQuota
        Public Property conditions As CampaignCondition
        Public Property discount As CampaignDiscount
        Public Property customTag As String
    End Class

    Public Class CreateCampaignResponse
        Public Property id As String
    End Class

    Public Class CreateCampaignResponseBundle
        Public Property httpResponseMessage As HttpResponseMessage
        Public Property content As CreateCampaignResponse
    End Class

    ''' <summary>
    ''' Turns the campaign types kept in the database into Grab's values.
    ''' </summary>
    Public NotInheritable Class CampaignConstants
        Public Shared Function NormaliseDiscountType(paramType As String) As String
            Select Case Convert.ToString(paramType).Trim().Replace(" ", "").ToLowerInvariant()
                Case "net", "netamount", "amount"
                    Return "net"
                Case "percentage", "percent"
                    Return "percentage"
                Case "delivery", "freedelivery"
                    Return "delivery"
                Case "freeitem"
                    Return "freeItem"
                Case Else
                    Return Convert.ToString(paramType).Trim()
            End Select
        End Function

        Public Shared Function NormaliseScopeType(paramType As String) As String
            Return GrabHttp.NormaliseScopeType(paramType)
        End Function
    End Class

End Namespace

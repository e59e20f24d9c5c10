' Stands in for SmartGrabMartAPI, the GrabMart partner API client: SmartGrabMartManager sends the
' menu and campaign calls to the partner API URL of the store row with its access token, and gets
' that token with the OAuth2 client-credentials grant. The shared parts are in
' ..\SmartGrabFoodAPI\GrabShared.vb.
Imports System.Net.Http
Imports Newtonsoft.Json
Imports SmartGrabMartAPI.POCO

Public Class SmartGrabMartManager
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

    Public Function GetGrabMartAccessToken(paramClientID As String, paramClientSecret As String) As Task(Of GetGrabMartAccessTokenResponse)
        Return GrabHttp.GetTokenAsync(Of GetGrabMartAccessTokenResponse)(FIsSandBox, paramClientID, paramClientSecret, "mart.partner_api")
    End Function

    ''' <summary>
    ''' Tells Grab that the merchant's menu changed. The reply is returned whatever its status.
    ''' </summary>
    Public Function UpdateMenuNotification(paramMerchantID As String) As Task(Of HttpResponseMessage)
        Return GrabHttp.SendAsync(HttpMethod.Post, FApiUrl, "/partner/v1/merchant/menu/notification", FAccessToken, New With {.merchantID = paramMerchantID})
    End Function

    ''' <summary>
    ''' Updates up to 200 items of one merchant in one call; the reply lists the items Grab
    ''' refused.
    ''' </summary>
    Public Async Function BatchUpdateMenuItem(paramMerchantID As String, paramEntities As BatchUpdateMenuEntity()) As Task(Of BatchUpdateMenuResponse)
        Dim myBody = New With {.merchantID = paramMerchantID, .field = "ITEM", .menuEntities = paramEntities}
        Dim myResponse = Await GrabHttp.SendAsync(HttpMethod.Put, FApiUrl, "/partner/v1/batch/menu", FAccessToken, myBody)
        Return Await GrabHttp.ReadAsync(Of BatchUpdateMenuResponse)(myResponse)
    End Function

    Public Async Function UpdateMenuModifier(paramModifier As UpdateMenuModifierPOCORequest) As Task(Of Boolean)
        Dim myResponse = Await GrabHttp.SendAsync(HttpMethod.Put, FApiUrl, "/partner/v1/menu", FAccessToken, paramModifier)
        Return GrabHttp.EnsureSuccess(myResponse).IsSuccessStatusCode
    End Function

    ''' <summary>
    ''' The reply is returned whatever its status; content is read only from a success reply.
    ''' </summary>
    Public Async Function CreateCampaign(paramBody As CreateCampaignPOCORequest) As Task(Of CreateCampaignPOCOResponseBundle)
        Dim myResponse = Await GrabHttp.SendAsync(HttpMethod.Post, FApiUrl, "/partner/v1/campaigns", FAccessToken, paramBody)
        Dim myBundle As New CreateCampaignPOCOResponseBundle With {.httpResponseMessage = myResponse}
        If myResponse.IsSuccessStatusCode Then
            myBundle.content = JsonConvert.DeserializeObject(Of CreateCampaignPOCOResponse)(Await myResponse.Content.ReadAsStringAsync())
        End If
        Return myBundle
    End Function

    Public Async Function UpdateCampaign(paramCampaignID As String, paramBody As UpdateCampaignPOCORequest) As Task(Of Boolean)
        Dim myResponse = Await GrabHttp.SendAsync(HttpMethod.Put, FApiUrl, "/partner/v1/campaigns/" & Uri.EscapeDataString(paramCampaignID), FAccessToken, paramBody)
        Return GrabHttp.EnsureSuccess(myResponse).IsSuccessStatusCode
    End Function

    Public Async Function DeleteCampaign(paramCampaignID As String) As Task(Of Boolean)
        Dim myResponse = Await GrabHttp.SendAsync(HttpMethod.Delete, FApiUrl, "/partner/v1/campaigns/" & Uri.EscapeDataString(paramCampaignID), FAccessToken, Nothing)
        Return GrabHttp.EnsureSuccess(myResponse).IsSuccessStatusCode
    End Function
End Class

Namespace POCO

    Public Class GetGrabMartAccessTokenResponse
        Public Property access_token As String
        Public Property token_type As String
        Public Property expires_in As Integer
    End Class

    ''' <summary>
    ''' One menu record update (PUT /partner/v1/menu): an item or a modifier.
    ''' </summary>
    Public Class UpdateMenuRecordPOCORequest
        Public Property merchantID As String
        Public Property field As String
        Public Property id As String
        Public Property availableStatus As String
    End Class

    Public Class UpdateMenuItemPOCORequest
        Inherits UpdateMenuRecordPOCORequest
        Public Property price As Integer
        Public Property maxStock As Integer
    End Class

    Public Class UpdateMenuModifierPOCORequest
        Inherits UpdateMenuRecordPOCORequest
        Public Property price As Single
        Public Property name As String
        Public Property isFree As Boolean
    End Class

    Public Class BatchUpdateMenuEntity
        Public Property id As String
        Public Property price As Integer?
        Public Property availableStatus As String
        Public Property maxStock As Integer?
    End Class

    Public Class BatchUpdateMenuError
        Public Property entityID As String
        Public Property errMsg As String
    End Class

    Public Class BatchUpdateMenuResponse
        Public Property errors As BatchUpdateMenuError()
    End Class

    Public Class CreateCampaignPOCORequest
        Public Property merchantID As String
        Public Property name As String
        Public Property quotas As CampaignQuota
        Public Property conditions As CampaignCondition
        Public Property discount As CampaignDiscount
        Public Property customTag As String
    End Class

    Public Class UpdateCampaignPOCORequest
        Inherits CreateCampaignPOCORequest
    End Class

    Public Class CreateCampaignPOCOResponse
        Public Property id As String
    End Class

    Public Class CreateCampaignPOCOResponseBundle
        Public Property httpResponseMessage As HttpResponseMessage
        Public Property content As CreateCampaignPOCOResponse
    End Class

End Namespace

Namespace [Class]

    Public NotInheritable Class GrabMartConstantClasses
        Public Shared Function NormaliseScopeType(paramType As String) As String
            Return GrabHttp.NormaliseScopeType(paramType)
        End Function
    End Class

End Namespace

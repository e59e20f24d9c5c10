' Stands in for the parts that the Grab partner API clients SmartGrabFoodAPI and SmartGrabMartAPI
' share: the web exception, the campaign data classes, and the HTTP calls (bearer token, JSON with
' Newtonsoft.Json, the OAuth2 client-credentials token). This file is built into both libraries,
' each in its own root namespace (SmartGrabFoodAPI or SmartGrabMartAPI).
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Thrown when the Grab partner API answers with a status other than success; it carries the
''' HTTP response.
''' </summary>
Public Class SmartGrabAPI_WebException
    Inherits Exception

    Public ReadOnly Property HttpResponseMessage As HttpResponseMessage

    Public ReadOnly Property StatusCode As HttpStatusCode?
        Get
            If HttpResponseMessage Is Nothing Then Return Nothing
            Return HttpResponseMessage.StatusCode
        End Get
    End Property

    Public ReadOnly Property ReasonPhrase As String
        Get
            Return HttpResponseMessage?.ReasonPhrase
        End Get
    End Property

    Public Sub New(paramResponse As HttpResponseMessage)
        MyBase.New(String.Format("Grab API call {0} {1} failed with {2} {3}.", paramResponse.RequestMessage?.Method, paramResponse.RequestMessage?.RequestUri, CInt(paramResponse.StatusCode), paramResponse.ReasonPhrase))
        Me.HttpResponseMessage = paramResponse
    End Sub
End Class

Friend NotInheritable Class GrabHttp
    ' Grab's OAuth2 token endpoints, production and staging (sandbox).
    Private Const TOKEN_URL As String = "https://api.grab.com/grabid/v1/oauth2/token"
    Private Const SANDBOX_TOKEN_URL As String = "https://api.stg-myteksi.com/grabid/v1/oauth2/token"

    Private Shared ReadOnly FHttpClient As New HttpClient()
    Private Shared ReadOnly FSettings As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}

    ''' <summary>
    ''' Sends one call to paramApiUrl (the partner API URL from the store row) plus paramPath,
    ''' with the bearer token and paramBody as JSON. The reply is returned whatever its status.
    ''' </summary>
    Friend Shared Async Function SendAsync(paramMethod As HttpMethod, paramApiUrl As String, paramPath As String, paramAccessToken As String, paramBody As Object) As Task(Of HttpResponseMessage)
        Dim myRequest As New HttpRequestMessage(paramMethod, paramApiUrl.TrimEnd("/"c) & paramPath)
        If Not String.IsNullOrEmpty(paramAccessToken) Then
            myRequest.Headers.Authorization = New AuthenticationHeaderValue("Bearer", paramAccessToken)
        End If
        If paramBody IsNot Nothing Then
            myRequest.Content = New StringContent(JsonConvert.SerializeObject(paramBody, FSettings), Encoding.UTF8, "application/json")
        End If
        Dim myResponse As HttpResponseMessage = Await FHttpClient.SendAsync(myRequest).ConfigureAwait(False)
        Await myResponse.Content.LoadIntoBufferAsync().ConfigureAwait(False)
        Return myResponse
    End Function

    ''' <summary>
    ''' Returns the response when it succeeded and throws SmartGrabAPI_WebException otherwise.
    ''' </summary>
    Friend Shared Function EnsureSuccess(paramResponse As HttpResponseMessage) As HttpResponseMessage
        If Not paramResponse.IsSuccessStatusCode Then Throw New SmartGrabAPI_WebException(paramResponse)
        Return paramResponse
    End Function

    Friend Shared Async Function ReadAsync(Of T)(paramResponse As HttpResponseMessage) As Task(Of T)
        Dim myBody As String = Await EnsureSuccess(paramResponse).Content.ReadAsStringAsync().ConfigureAwait(False)
        Return JsonConvert.DeserializeObject(Of T)(myBody)
    End Function

    ''' <summary>
    ''' Turns a campaign scope type as the database keeps it ("Item", "ITEMS", "Category", ...) into
    ''' Grab's value: "order", "items" or "category". Other values are passed on trimmed.
    ''' </summary>
    Friend Shared Function NormaliseScopeType(paramType As String) As String
        Select Case Convert.ToString(paramType).Trim().ToLowerInvariant()
            Case "", "order"
                Return "order"
            Case "item", "items"
                Return "items"
            Case "category", "categories"
                Return "category"
            Case Else
                Return Convert.ToString(paramType).Trim()
        End Select
    End Function

    ''' <summary>
    ''' Gets an access token with the client-credentials grant for paramScope.
    ''' </summary>
    Friend Shared Async Function GetTokenAsync(Of T)(paramIsSandbox As Boolean, paramClientID As String, paramClientSecret As String, paramScope As String) As Task(Of T)
        Dim myBody As New Dictionary(Of String, String) From {
            {"client_id", paramClientID},
            {"client_secret", paramClientSecret},
            {"grant_type", "client_credentials"},
            {"scope", paramScope}}
        Dim myResponse As HttpResponseMessage = Await SendAsync(HttpMethod.Post, If(paramIsSandbox, SANDBOX_TOKEN_URL, TOKEN_URL), String.Empty, Nothing, myBody).ConfigureAwait(False)
        Return Await ReadAsync(Of T)(myResponse).ConfigureAwait(False)
    End Function
End Class

Namespace POCO

    Public Class CampaignQuota
        Public Property totalCount As Object
        Public Property totalCountPerUser As Object
    End Class

    Public Class CampaignPeriod_Internal
        Public Property startTime As String
        Public Property endTime As String
    End Class

    Public Class CampaignPeriod
        Public Property periods As CampaignPeriod_Internal()
    End Class

    Public Class CampaignWorkingHour
        Public Property sun As CampaignPeriod
        Public Property mon As CampaignPeriod
        Public Property tue As CampaignPeriod
        Public Property wed As CampaignPeriod
        Public Property thu As CampaignPeriod
        Public Property fri As CampaignPeriod
        Public Property sat As CampaignPeriod
    End Class

    Public Class CampaignCondition
        Public Property startTime As String
        Public Property endTime As String
        Public Property eaterType As String
        Public Property minBasketAmount As Single
        Public Property bundleQuantity As Object
        Public Property workingHour As CampaignWorkingHour
    End Class

    Public Class CampaignScope
        Public Property type As String
        Public Property objectIDs As String()
    End Class

    Public Class CampaignDiscount
        Public Property type As String
        Public Property value As Single?
        Public Property cap As Single?
        Public Property scope As CampaignScope
    End Class

End Namespace

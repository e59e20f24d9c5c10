' Stands in for BoostApiSDK, the Boost e-wallet API client: BoostAPIManager.DoPostAuthentication
' posts the API key and secret to Boost's authentication endpoint with HttpClient and reads the
' API token from the JSON reply.
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json

Namespace Global.BoostApiSDK

    Public Class ApiAuthenticationData
        Public Property apiKey As String
        Public Property apiSecret As String
    End Class

    Public Class ApiAuthenticationResult
        Public Property apiToken As String
    End Class

    Public Class ApiErrorResult
        Public Property statusCode As Integer
        Public Property message As String
    End Class

    Public Class BoostAPIManager
        ' Boost's hosts: the sandbox (stage) wallet and the live wallet.
        Private Const SANDBOX_BASE_URL As String = "https://stage-wallet.boostorium.com"
        Private Const LIVE_BASE_URL As String = "https://wallet.boost-my.com"
        Private Const AUTHENTICATION_PATH As String = "/api/v1.0/authentication"

        Private Shared ReadOnly FHttpClient As New HttpClient()
        Private ReadOnly FIsSandbox As Boolean

        ''' <summary>
        ''' paramApiToken is the token of the calls after authentication, none of which is made
        ''' here; paramIsSandbox picks the sandbox host.
        ''' </summary>
        Public Sub New(paramApiToken As String, paramIsSandbox As Boolean)
            FIsSandbox = paramIsSandbox
        End Sub

        ''' <summary>
        ''' Posts the key and secret and returns True on a success reply, with the token in
        ''' paramResult and the raw reply in paramApiCallString; on failure paramError gets the
        ''' HTTP status and the reply.
        ''' </summary>
        Public Function DoPostAuthentication(paramData As ApiAuthenticationData, ByRef paramResult As ApiAuthenticationResult, ByRef paramApiCallString As String, ByRef paramError As ApiErrorResult) As Boolean
            Dim myUrl As String = If(FIsSandbox, SANDBOX_BASE_URL, LIVE_BASE_URL) & AUTHENTICATION_PATH
            Using myContent As New StringContent(JsonConvert.SerializeObject(paramData), Encoding.UTF8, "application/json")
                Dim myReply As HttpResponseMessage = FHttpClient.PostAsync(myUrl, myContent).GetAwaiter().GetResult()
                paramApiCallString = myReply.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                If myReply.IsSuccessStatusCode Then
                    paramResult = JsonConvert.DeserializeObject(Of ApiAuthenticationResult)(paramApiCallString)
                    Return True
                End If
                paramError = New ApiErrorResult With {.statusCode = CInt(myReply.StatusCode), .message = paramApiCallString}
                Return False
            End Using
        End Function
    End Class

End Namespace

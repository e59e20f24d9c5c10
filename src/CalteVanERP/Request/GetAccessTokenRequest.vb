' Obtains an access token by POSTing the serialized request parameter as JSON to the base URL plus
' /getAccessToken and deserializing the reply. Unlike the other requests it sets only the
' Content-Type and Accept headers itself instead of calling SetDefaultHeader, and it has no Try
' block, so network or parsing errors reach the caller.
Imports System.Net
Imports ValbeRo.CalteVanERP.POCO
Imports Newtonsoft.Json

Namespace CalteVanERP.Request

    Public Class GetAccessTokenRequest
        Inherits CalteVanERPRequestBase

        Private Const REQUEST_URL As String = "/getAccessToken"
        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(paramAccessToken As GetAccessToken_RequestParam) As GetAccessToken_ResponseParam
            Dim ret As GetAccessToken_ResponseParam = Nothing
            Using wc As New WebClient()

                ' Set Request Header
                wc.Headers.Set("Content-Type", "application/json")
                wc.Headers.Set("Accept", "application/json")


                ' Set Request URL
                Dim urlSuffix As String = REQUEST_URL
                Dim RequestUrl As String = BaseUrl & urlSuffix
                ' Debug fields are filled before the upload, so after a failure RequestUrl and
                ' LastRequestJson describe the failed attempt while LastResponseJson still holds
                ' the previous reply.
                CalteVanERPDebug.RequestUrl = RequestUrl

                ' Set Request JSON 
                Dim RequestJson As String = JsonConvert.SerializeObject(paramAccessToken)
                CalteVanERPDebug.LastRequestJson = RequestJson

                ' Do Request
                Dim responseStr As String = wc.UploadString(RequestUrl, "POST", RequestJson)
                CalteVanERPDebug.LastResponseJson = responseStr

                ret = DoJsonDeserialize(Of GetAccessToken_ResponseParam)(responseStr)
            End Using

            Return ret
        End Function

    End Class

End Namespace

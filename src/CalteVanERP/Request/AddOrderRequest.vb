Imports System.Net
Imports ValbeRo.CalteVanERP.POCO
Imports Newtonsoft.Json

Namespace CalteVanERP.Request

    Public Class AddOrderRequest
        Inherits CalteVanERPRequestBase

        ''' <summary>
        ''' Concatenated directly onto BaseUrl, so BaseUrl must not carry a trailing slash to avoid
        ''' "//order".
        ''' </summary>
        Private Const REQUEST_URL As String = "/order"
        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        ''' <summary>
        ''' Orders are created with a POST to "/order", while lookups use "/orders".
        ''' </summary>
        Public Function DoRequest(GetItemRequestParam As AddOrder_RequestParam) As AddOrder_ResponseParam
            Dim ret As AddOrder_ResponseParam = Nothing

            Using wc As New WebClient()
                ' Set Request Header
                SetDefaultHeader(wc)

                ' Set Request URL
                Dim RequestUrl As String = BaseUrl & REQUEST_URL
                ' Debug fields are filled step by step ahead of the network call. A failing POST
                ' therefore leaves the URL and request JSON recorded for inspection, while the
                ' response field keeps whatever an earlier call wrote.
                CalteVanERPDebug.RequestUrl = RequestUrl

                ' Set Request JSON 
                Dim RequestJson As String = JsonConvert.SerializeObject(GetItemRequestParam)
                CalteVanERPDebug.LastRequestJson = RequestJson

                ' Do Request
                Dim responseStr As String = wc.UploadString(RequestUrl, "POST", RequestJson)
                CalteVanERPDebug.LastResponseJson = responseStr

                ' The raw body is kept in debug before parsing, so a body that fails to
                ' deserialize can still be read there.
                ret = DoJsonDeserialize(Of AddOrder_ResponseParam)(responseStr)
            End Using

            Return ret
        End Function

    End Class

End Namespace

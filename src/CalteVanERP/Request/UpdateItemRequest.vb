' Updates one item by serializing the parameter object to JSON and sending it with a PUT to
' /item/{id} under the base URL, then deserializing the reply into the update response type. URL,
' request JSON and response text are each written to the debug object before the next step runs.
Imports System.Net
Imports ValbeRo.CalteVanERP.POCO
Imports Newtonsoft.Json

Namespace CalteVanERP.Request

    Public Class UpdateItemRequest
        Inherits CalteVanERPRequestBase

        Private Const REQUEST_URL As String = "/item/{item_id}"
        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(itemId As Integer, GetItemRequestParam As UpdateItem_RequestParam) As UpdateItem_ResponseParam
            Dim ret As UpdateItem_ResponseParam = Nothing

            Using wc As New WebClient()
                ' Set Request Header
                SetDefaultHeader(wc)

                ' Set Request URL
                Dim RequestUrl As String = REQUEST_URL.Replace("{item_id}", itemId.ToString)
                ' Example: itemId 8 gives BaseUrl & "/item/8"; the PUT verb passed to UploadString
                ' is what sets this apart from the POST requests.
                RequestUrl = BaseUrl & RequestUrl
                CalteVanERPDebug.RequestUrl = RequestUrl

                ' Set Request JSON 
                Dim RequestJson As String = JsonConvert.SerializeObject(GetItemRequestParam)
                CalteVanERPDebug.LastRequestJson = RequestJson

                ' Do Request
                Dim responseStr As String = wc.UploadString(RequestUrl, "PUT", RequestJson)
                CalteVanERPDebug.LastResponseJson = responseStr

                ret = DoJsonDeserialize(Of UpdateItem_ResponseParam)(responseStr)
            End Using

            Return ret
        End Function

    End Class

End Namespace

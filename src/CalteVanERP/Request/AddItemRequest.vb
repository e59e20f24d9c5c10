Imports System.Net
Imports ValbeRo.CalteVanERP.POCO
Imports Newtonsoft.Json

Namespace CalteVanERP.Request

    ''' <summary>
    ''' Items are created with a POST to "/item", while lookups use "/items".
    ''' </summary>
    Public Class AddItemRequest
        Inherits CalteVanERPRequestBase

        ''' <summary>
        ''' Appended straight after BaseUrl with no separator, so a BaseUrl ending in "/" yields
        ''' "//item" in the final URL.
        ''' </summary>
        Private Const REQUEST_URL As String = "/item"
        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(GetItemRequestParam As AddItem_RequestParam) As AddItem_ResponseParam
            Dim ret As AddItem_ResponseParam = Nothing

            Using wc As New WebClient()
                ' Set Request Header
                SetDefaultHeader(wc)

                ' Set Request URL
                Dim RequestUrl As String = BaseUrl & REQUEST_URL
                ' The URL and the request JSON are stored on the shared debug object before
                ' sending. If UploadString throws a WebException on an error status, both remain
                ' available, while LastResponseJson still holds the previous call's body.
                CalteVanERPDebug.RequestUrl = RequestUrl

                ' Set Request JSON 
                Dim RequestJson As String = JsonConvert.SerializeObject(GetItemRequestParam)
                CalteVanERPDebug.LastRequestJson = RequestJson

                ' Do Request
                Dim responseStr As String = wc.UploadString(RequestUrl, "POST", RequestJson)
                CalteVanERPDebug.LastResponseJson = responseStr

                ' If sending or deserializing throws, the Using block still disposes the WebClient
                ' and no value is returned.
                ret = DoJsonDeserialize(Of AddItem_ResponseParam)(responseStr)
            End Using

            Return ret
        End Function

    End Class

End Namespace

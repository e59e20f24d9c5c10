' Replaces a product's images from URLs by PUTting the request object as JSON to that product's
' image-URL path, and returns the deserialized reply.
Option Explicit On
Imports System.Net
Imports Newtonsoft
Imports Newtonsoft.Json

Namespace CalteVanERP.Request
    Public Class UpdateProductImagesByURLRequest
        Inherits CalteVanERPRequestBase

        ''' <summary>
        ''' productId 42 gives "/product/image_urls/42"; the manager converts its string ID with
        ''' CInt before calling DoRequest.
        ''' </summary>
        Private Const REQUEST_URL As String = "/product/image_urls/{product_id}"

        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub


        Public Function DoRequest(productId As Integer, UpdateProductByIdParam As POCO.UpdateProductImagesByURL_RequestParam) As POCO.UpdateProductImagesByURL_ResponseParam
            DoRequest = Nothing
            Using myClient As New WebClient()
                'Default header for access token
                SetDefaultHeader(myClient)

                Dim paramProductId As String = REQUEST_URL.Replace("{product_id}", productId.ToString())
                'Define the request Url
                Dim RequestUrl As String = BaseUrl & paramProductId
                CalteVanERPDebug.RequestUrl = RequestUrl

                'Parse the JSON Request Object
                Dim requestDataJson As String = JsonConvert.SerializeObject(UpdateProductByIdParam)
                ' As in the product update, the body comes from JsonConvert.SerializeObject with
                ' default settings. Properties that are Nothing are sent as null rather than
                ' dropped as DoJsonSerialize would do.
                CalteVanERPDebug.LastRequestJson = requestDataJson

                Dim JsonResult As String = myClient.UploadString(RequestUrl, "PUT", requestDataJson)
                ' The reply is logged before deserializing, so it stays readable if it does not
                ' match the response class.
                CalteVanERPDebug.LastResponseJson = JsonResult

                'Deserialize JSON
                Dim resultData As POCO.UpdateProductImagesByURL_ResponseParam = DoJsonDeserialize(Of POCO.UpdateProductImagesByURL_ResponseParam)(JsonResult)
                Return resultData
            End Using
        End Function

    End Class

End Namespace

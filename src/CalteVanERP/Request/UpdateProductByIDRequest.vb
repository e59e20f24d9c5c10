' Sends a changed product to the server by PUTting the update object as JSON to that product's
' path. The URL, body and reply are kept in the debug record.
Option Explicit On
Imports System.Net
Imports Newtonsoft
Imports Newtonsoft.Json

Namespace CalteVanERP.Request
    Public Class UpdateProductByIDRequest
        Inherits CalteVanERPRequestBase

        ''' <summary>
        ''' The path uses singular "/product", unlike the read path; productId 42 gives
        ''' "/product/42".
        ''' </summary>
        Private Const REQUEST_URL As String = "/product/{product_id}"

        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub


        Public Function DoRequest(productId As Integer, UpdateProductByIdParam As POCO.UpdateProductByID_RequestParam) As POCO.UpdateProductByID_ResponseParam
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
                ' The body above was made with JsonConvert.SerializeObject and default settings
                ' rather than DoJsonSerialize. Properties that are Nothing are therefore written
                ' as JSON null, both in what is logged here and in what is sent.
                CalteVanERPDebug.LastRequestJson = requestDataJson

                ' A non-success status makes UploadString throw, so no response object is returned
                ' in that case.
                Dim JsonResult As String = myClient.UploadString(RequestUrl, "PUT", requestDataJson)
                CalteVanERPDebug.LastResponseJson = JsonResult

                'Deserialize JSON
                Dim resultData As POCO.UpdateProductByID_ResponseParam = DoJsonDeserialize(Of POCO.UpdateProductByID_ResponseParam)(JsonResult)
                Return resultData
            End Using
        End Function

    End Class

End Namespace

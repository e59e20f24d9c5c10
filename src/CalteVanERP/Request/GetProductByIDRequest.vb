' Reads a single product by numeric ID with a GET, filling the ID into the path template and
' returning the deserialized product reply.
Option Explicit On
Imports System.Net
Namespace CalteVanERP.Request

    Public Class GetProductByIDRequest
        Inherits CalteVanERPRequestBase

        ''' <summary>
        ''' DoRequest swaps the {product_id} token for the ID; for productId 42 the path becomes
        ''' "/products/42".
        ''' </summary>
        Private Const REQUEST_URL As String = "/products/{product_id}"


        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub


        Public Function DoRequest(productId As Integer) As POCO.GetProductByID_ResponseParam
            DoRequest = Nothing
            Using myClient As New WebClient()
                'Default header for access token
                SetDefaultHeader(myClient)

                'Define the product ID parameters
                Dim paramProductId As String = REQUEST_URL.Replace("{product_id}", productId.ToString())
                'Define the request Url
                Dim RequestUrl As String = BaseUrl & paramProductId
                ' The URL is recorded before the GET, so the debug record shows which product was
                ' asked for even when the call fails.
                CalteVanERPDebug.RequestUrl = RequestUrl

                'Get the response 
                Dim JsonResult As String = myClient.DownloadString(RequestUrl)
                CalteVanERPDebug.LastResponseJson = JsonResult

                'Deserialize JSON
                Dim resultData As POCO.GetProductByID_ResponseParam = DoJsonDeserialize(Of POCO.GetProductByID_ResponseParam)(JsonResult)
                Return resultData
            End Using
        End Function

    End Class
End Namespace

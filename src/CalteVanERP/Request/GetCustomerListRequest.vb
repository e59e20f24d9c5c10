' Lists customers page by page with a GET to /customers, putting page and limit in the query
' string and, when a filter object is given, appending its email, name and phone as URL-encoded
' query parameters. The reply is deserialized into the list response type; errors from the web
' call are not caught here.
Imports System.Net
Imports ValbeRo.CalteVanERP.POCO

Namespace CalteVanERP.Request

    Public Class GetCustomerListRequest
        Inherits CalteVanERPRequestBase

        Private Const REQUEST_URL As String = "/customers"
        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(pageNumber As Integer, limitItemPerResponse As Integer, GetShippingMethodRequestParam As GetCustomerList_OptionalRequestParam) As GetCustomerList_ResponseParam
            Dim ret As GetCustomerList_ResponseParam = Nothing

            Using wc As New WebClient()
                ' Set Request Header
                SetDefaultHeader(wc)

                ' Set Request URL
                Dim RequestUrl As String = REQUEST_URL
                ' Example: pageNumber 2 and limitItemPerResponse 50 give "?page=2&limit=50".
                Dim RequestUrlSuffix As String = String.Format("?page={0}&limit={1}", pageNumber, limitItemPerResponse)
                Dim RequestUrlOptionalParam As String = ""
                ' With no filter object the URL ends after the limit; with one, all three filters
                ' are appended even when some are empty, as in "&email=a%40b.com&name=&phone=".
                If (GetShippingMethodRequestParam IsNot Nothing) Then
                    Dim email As String = GetShippingMethodRequestParam.email
                    Dim name As String = GetShippingMethodRequestParam.name
                    Dim phone As String = GetShippingMethodRequestParam.phone
                    RequestUrlOptionalParam = String.Format("&email={0}&name={1}&phone={2}",
                                      WebUtility.UrlEncode(email), WebUtility.UrlEncode(name), WebUtility.UrlEncode(phone))
                End If
                RequestUrl = BaseUrl & RequestUrl & RequestUrlSuffix & RequestUrlOptionalParam
                CalteVanERPDebug.RequestUrl = RequestUrl

                ' Set Request JSON
                Dim RequestJson As String = DoJsonSerialize(GetShippingMethodRequestParam)
                ' The serialized filter object is stored only for debugging; the GET carries the
                ' filters in the query string and sends no body.
                CalteVanERPDebug.LastRequestJson = RequestJson

                ' Do Request
                Dim responseStr As String = wc.DownloadString(RequestUrl)
                CalteVanERPDebug.LastResponseJson = responseStr

                ret = DoJsonDeserialize(Of GetCustomerList_ResponseParam)(responseStr)
            End Using

            Return ret
        End Function

    End Class

End Namespace

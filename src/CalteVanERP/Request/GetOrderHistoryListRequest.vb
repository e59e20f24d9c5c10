' Fetches the history entries of one order by GETting /order_history/{id} under the base URL and
' deserializing the reply into the history list response type. It follows the single-order request
' step for step: placeholder substitution, URL and response recorded in the debug object, no body,
' and no exception handling of its own.
Imports System.Net
Imports ValbeRo.CalteVanERP.POCO

Namespace CalteVanERP.Request

    Public Class GetOrderHistoryListRequest
        Inherits CalteVanERPRequestBase

        Private Const REQUEST_URL As String = "/order_history/{order_id}"
        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(orderId As Integer) As GetOrderHistoryList_ResponseParam
            Dim ret As GetOrderHistoryList_ResponseParam = Nothing

            Using wc As New WebClient()
                ' Set Request Header
                SetDefaultHeader(wc)

                ' Set Request URL
                Dim RequestUrl As String = REQUEST_URL.Replace("{order_id}", CStr(orderId))
                ' Example: orderId 42 yields BaseUrl & "/order_history/42".
                RequestUrl = BaseUrl & RequestUrl
                CalteVanERPDebug.RequestUrl = RequestUrl

                ' Do Request
                Dim responseStr As String = wc.DownloadString(RequestUrl)
                CalteVanERPDebug.LastResponseJson = responseStr

                ret = DoJsonDeserialize(Of GetOrderHistoryList_ResponseParam)(responseStr)
            End Using

            Return ret
        End Function

    End Class

End Namespace

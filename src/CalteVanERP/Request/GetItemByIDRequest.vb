' Reads one item with a GET to the base URL plus /items/{id}, substituting the integer argument
' into the placeholder, and deserializes the response into the item response type. Only RequestUrl
' and LastResponseJson are set on the debug object, and exceptions from the download or parsing
' are left to the caller.
Imports System.Net
Imports ValbeRo.CalteVanERP.POCO

Namespace CalteVanERP.Request

    Public Class GetItemByIDRequest
        Inherits CalteVanERPRequestBase

        Private Const REQUEST_URL As String = "/items/{item_id}"
        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(itemId As Integer) As GetItemByID_ResponseParam
            Dim ret As GetItemByID_ResponseParam = Nothing

            Using wc As New WebClient()
                ' Set Request Header
                SetDefaultHeader(wc)

                ' Set Request URL
                Dim RequestUrl As String = REQUEST_URL.Replace("{item_id}", itemId.ToString)
                ' Example: itemId 305 turns the template into BaseUrl & "/items/305".
                RequestUrl = BaseUrl & RequestUrl
                CalteVanERPDebug.RequestUrl = RequestUrl

                ' Do Request
                Dim responseStr As String = wc.DownloadString(RequestUrl)
                CalteVanERPDebug.LastResponseJson = responseStr

                ret = DoJsonDeserialize(Of GetItemByID_ResponseParam)(responseStr)
            End Using

            Return ret
        End Function

    End Class

End Namespace

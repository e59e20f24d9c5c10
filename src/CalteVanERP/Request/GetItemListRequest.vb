Imports System.Net
Imports ValbeRo.CalteVanERP.POCO
Imports Newtonsoft.Json

Namespace CalteVanERP.Request

    Public Class GetItemListRequest
        Inherits CalteVanERPRequestBase


        ''' <summary>
        ''' Followed by the query string built below, giving BaseUrl &amp; "/items?page=…".
        ''' </summary>
        Private Const REQUEST_URL As String = "/items"
        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(GetItemListParam As GetItemList_RequestParam) As GetItemList_ResponseParam
            Dim ret As GetItemList_ResponseParam = Nothing

            Using wc As New WebClient()
                ' Set Request Header
                SetDefaultHeader(wc)

                ' Set Request URL
                Dim page As Integer = GetItemListParam.page
                Dim limit As Integer = GetItemListParam.limit
                ' WebUtility.UrlEncode encodes a space as "+", whereas the update dates below use
                ' Uri.EscapeDataString, which gives "%20". For example, an item_name of "red cap"
                ' is sent as "red+cap".
                Dim item_name As String = WebUtility.UrlEncode(GetItemListParam.item_name)
                Dim isku As String = WebUtility.UrlEncode(GetItemListParam.isku)
                Dim is_kit As String = GetItemListParam.is_kit

                ' All five keys are always sent, and a Nothing string becomes an empty value. For
                ' example, page 1, limit 10 and only isku set gives
                ' "?page=1&limit=10&item_name=&isku=…&is_kit=".
                Dim RequestUrlSuffix As String = String.Format("?page={0}&limit={1}&item_name={2}&isku={3}&is_kit={4}", page, limit, item_name, isku, is_kit)
                ' The last-update window is sent only when its start is given.
                If Not String.IsNullOrEmpty(GetItemListParam.update_date_from) Then
                    ' When only the start is set, the If operator turns a Nothing end into an
                    ' empty string, so the query ends with "&update_date_to=".
                    RequestUrlSuffix &= String.Format("&update_date_from={0}&update_date_to={1}",
                                                      Uri.EscapeDataString(GetItemListParam.update_date_from), Uri.EscapeDataString(If(GetItemListParam.update_date_to, String.Empty)))
                End If
                Dim RequestUrl As String = BaseUrl & REQUEST_URL & RequestUrlSuffix
                CalteVanERPDebug.RequestUrl = RequestUrl

                ' Do Request
                Dim responseStr As String = wc.DownloadString(RequestUrl)
                CalteVanERPDebug.LastResponseJson = responseStr

                ' The response text is already saved to debug, so a parse failure here leaves it
                ' readable. The Using block then disposes the client.
                ret = DoJsonDeserialize(Of GetItemList_ResponseParam)(responseStr)
            End Using

            Return ret
        End Function

    End Class

End Namespace

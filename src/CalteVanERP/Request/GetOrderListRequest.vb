' Fetches one page of orders with a GET and returns the deserialized list reply. Page and limit
' always come first in the query. BuildOptionalQueryParameters returns filter pairs that each
' start with "&", so its output can be appended directly after them.
Option Explicit On
Imports System.Net
Imports System.Text

Namespace CalteVanERP.Request

    Public Class GetOrderListRequest
        Inherits CalteVanERPRequestBase

        Private Const REQUEST_URL As String = "/orders"

        Public Sub New(baseUrl As String, AccessToken As String,
                       CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(pageNumber As Integer, limitItemPerResponse As Integer,
                                  Optional optionalParam As POCO.GetOrderList_OptionalParam = Nothing) As POCO.GetOrderList_ResponseParam
            DoRequest = Nothing
            Using myClient As New WebClient()
                'Default header for access token
                SetDefaultHeader(myClient)


                ' With pageNumber 2 and limitItemPerResponse 50 this gives "?page=2&limit=50". A
                ' filter with only channel_id "7" then makes the URL BaseUrl &
                ' "/orders?page=2&limit=50&channel_id=7".
                Dim itemPerPage As String = String.Format("?page={0}&limit={1}", pageNumber, limitItemPerResponse)

                Dim optionalParameter As String = BuildOptionalQueryParameters(optionalParam)

                'Define the request Url
                Dim RequestUrl As String = BaseUrl & REQUEST_URL & itemPerPage & optionalParameter
                ' The URL is recorded before the download, so it stays in the debug record if
                ' DownloadString throws.
                CalteVanERPDebug.RequestUrl = RequestUrl

                'Get the response 
                Dim JsonResult As String = myClient.DownloadString(RequestUrl)
                CalteVanERPDebug.LastResponseJson = JsonResult

                'Deserialize JSON
                Dim resultData As POCO.GetOrderList_ResponseParam = DoJsonDeserialize(Of POCO.GetOrderList_ResponseParam)(JsonResult)

                Return resultData

            End Using
        End Function


        ''' <summary>
        ''' Returns an empty string for Nothing. Otherwise it returns only the filters that have a
        ''' value, each starting with "&amp;".
        ''' </summary>
        Private Function BuildOptionalQueryParameters(optionalParam As POCO.GetOrderList_OptionalParam) As String
            If optionalParam Is Nothing Then
                Return String.Empty
            Else

                'Prepare the variable values 
                Dim order_status As String = String.Empty
                ' order_status becomes text only when it compares unequal to Nothing; otherwise it
                ' stays empty and is left out of the query.
                If optionalParam.order_status <> Nothing Then order_status = optionalParam.order_status.ToString()
                Dim channel_id As String = If(optionalParam.channel_id, String.Empty)
                Dim date_from As String = If(optionalParam.date_from, String.Empty)
                Dim date_to As String = If(optionalParam.date_to, String.Empty)


                Dim s As New StringBuilder()
                If order_status <> String.Empty Then s.Append(String.Format("&order_status={0}", order_status))
                If channel_id <> String.Empty Then s.Append(String.Format("&channel_id={0}", channel_id))
                ' date_to is sent only together with date_from, and is written even when it is
                ' empty. A date_to without a date_from is dropped.
                If date_from <> String.Empty Then s.Append(String.Format("&date_from={0}&date_to={1}", date_from, date_to))
                ' The update-date pair is the only one passed through Uri.EscapeDataString, and
                ' update_date_to falls back to an empty value when it is Nothing.
                If Not String.IsNullOrEmpty(optionalParam.update_date_from) Then s.Append(String.Format("&update_date_from={0}&update_date_to={1}",
                    Uri.EscapeDataString(optionalParam.update_date_from), Uri.EscapeDataString(If(optionalParam.update_date_to, String.Empty))))
                Return s.ToString()

            End If
        End Function

    End Class

End Namespace

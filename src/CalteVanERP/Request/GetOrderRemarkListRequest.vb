' Fetches the list of order remarks with a plain GET to a fixed path with no query string, and
' returns the deserialized reply.
Option Explicit On
Imports System.Net
Namespace CalteVanERP.Request

    Public Class GetOrderRemarkListRequest
        Inherits CalteVanERPRequestBase

        Private Const REQUEST_URL As String = "/order/remarks"

        Public Sub New(baseUrl As String, AccessToken As String,
                       CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        Public Function DoRequest() As POCO.GetOrderRemarkList_ResponseParam
            DoRequest = Nothing
            Using myClient As New WebClient()
                'Default header for access token
                SetDefaultHeader(myClient)

                'Define the request Url
                Dim completeRequestUrl As String = REQUEST_URL

                ' The URL is stored in the shared debug record before the download and the raw
                ' reply after it, so a failed call still leaves its URL there for the caller.
                Dim RequestUrl As String = BaseUrl & completeRequestUrl
                CalteVanERPDebug.RequestUrl = RequestUrl

                'Get the response 
                Dim JsonResult As String = myClient.DownloadString(RequestUrl)
                CalteVanERPDebug.LastResponseJson = JsonResult

                'Deserialize JSON
                Dim resultData As POCO.GetOrderRemarkList_ResponseParam = DoJsonDeserialize(Of POCO.GetOrderRemarkList_ResponseParam)(JsonResult)
                ' Nothing comes back only if deserialization itself yields Nothing; a failed
                ' download raises an exception instead of returning.
                Return resultData
            End Using
        End Function


    End Class
End Namespace

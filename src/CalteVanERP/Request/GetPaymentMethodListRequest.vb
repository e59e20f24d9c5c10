' Reads the payment methods with a GET to a fixed path, records the URL and reply in the debug
' record, and returns the reply deserialized.
Option Explicit On
Imports System.Net
Namespace CalteVanERP.Request

    Public Class GetPaymentMethodListRequest
        Inherits CalteVanERPRequestBase

        Private Const REQUEST_URL As String = "/paymentMethods"

        Public Sub New(baseUrl As String, AccessToken As String,
                       CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        Public Function DoRequest() As POCO.GetPaymentMethodList_ResponseParam
            DoRequest = Nothing
            Using myClient As New WebClient()
                'Default header for access token
                SetDefaultHeader(myClient)

                'Define the request Url
                Dim completeRequestUrl As String = REQUEST_URL

                ' The path has no placeholders or query, so the URL is simply BaseUrl followed by
                ' "/paymentMethods".
                Dim RequestUrl As String = BaseUrl & completeRequestUrl
                CalteVanERPDebug.RequestUrl = RequestUrl

                'Get the response 
                Dim JsonResult As String = myClient.DownloadString(RequestUrl)
                ' The raw reply is kept before deserializing, so if the JSON does not fit the
                ' response class, the text that caused the error can still be read from the debug
                ' record.
                CalteVanERPDebug.LastResponseJson = JsonResult

                'Deserialize JSON
                Dim resultData As POCO.GetPaymentMethodList_ResponseParam = DoJsonDeserialize(Of POCO.GetPaymentMethodList_ResponseParam)(JsonResult)
                Return resultData
            End Using
        End Function


    End Class
End Namespace

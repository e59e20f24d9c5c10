' Asks for the shipping methods that fit a request object by POSTing it as JSON and deserializing
' the reply. The other list reads here use GET with no body.
Option Explicit On
Imports System.Net

Namespace CalteVanERP.Request
    Public Class GetShippingMethodListRequest
        Inherits CalteVanERPRequestBase

        Private Const REQUEST_URL As String = "/shippingMethods"

        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub


        Public Function DoRequest(GetShippingMethodRequestParam As POCO.GetShippingMethodList_RequestParam) As POCO.GetShippingMethodList_ResponseParam
            DoRequest = Nothing
            Using myClient As New WebClient()
                'Default header for access token
                SetDefaultHeader(myClient)

                'Define the request Url
                Dim completeRequestUrl As String = REQUEST_URL

                Dim RequestUrl As String = BaseUrl & completeRequestUrl
                CalteVanERPDebug.RequestUrl = RequestUrl

                'Parse the JSON Request Object
                Dim requestDataJson As String = DoJsonSerialize(GetShippingMethodRequestParam)
                ' The body just built by DoJsonSerialize leaves out properties that are Nothing,
                ' so unset fields of the request object are absent rather than sent as null.
                CalteVanERPDebug.LastRequestJson = requestDataJson

                ' UploadString sends the body with the Content-Type already set by
                ' SetDefaultHeader. The URL and body are logged first, so both are kept if the
                ' POST fails.
                Dim JsonResult As String = myClient.UploadString(RequestUrl, "POST", requestDataJson)
                CalteVanERPDebug.LastResponseJson = JsonResult

                'Deserialize JSON
                Dim resultData As POCO.GetShippingMethodList_ResponseParam = DoJsonDeserialize(Of POCO.GetShippingMethodList_ResponseParam)(JsonResult)
                Return resultData
            End Using
        End Function

    End Class

End Namespace

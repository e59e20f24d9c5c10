' Fetches one customer with a GET to the base URL plus /customers/{id}, filling the placeholder
' from the integer argument, and deserializes the response text into the customer response type.
' No body is sent and LastRequestJson on the debug object is not touched, so it keeps whatever an
' earlier request stored.
Imports System.Net
Imports ValbeRo.CalteVanERP.POCO

Namespace CalteVanERP.Request

    Public Class GetCustomerByIDRequest
        Inherits CalteVanERPRequestBase

        Private Const REQUEST_URL As String = "/customers/{customer_id}"
        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(customerId As Integer) As GetCustomerByID_ResponseParam
            Dim ret As GetCustomerByID_ResponseParam = Nothing

            Using wc As New WebClient()
                ' Set Request Header
                SetDefaultHeader(wc)

                ' Set Request URL
                Dim RequestUrl As String = REQUEST_URL.Replace("{customer_id}", customerId.ToString)
                ' Example: customerId 17 gives BaseUrl & "/customers/17".
                RequestUrl = BaseUrl & RequestUrl
                CalteVanERPDebug.RequestUrl = RequestUrl

                ' Do Request
                Dim responseStr As String = wc.DownloadString(RequestUrl)
                CalteVanERPDebug.LastResponseJson = responseStr

                ret = DoJsonDeserialize(Of GetCustomerByID_ResponseParam)(responseStr)
            End Using

            Return ret
        End Function

    End Class

End Namespace

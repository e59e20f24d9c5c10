' Wraps three HTTP calls to a remote sales service, each class built from a store object handed to
' the base constructor. Posting an invoice sends caller-supplied JSON and reports the outcome
' through a (Success, Response) tuple instead of throwing. The two reads use the store's app id,
' token and _BaseUrl, download JSON by GET and pass it to DoJsonDeserialize for typing, rethrowing
' any error. Each call creates and disposes its own WebClient, so calls share no connection state.
Imports System.Net

Namespace Xilnex.Request

    ''' <summary>
    ''' Posts to an absolute address rather than _BaseUrl, with the outlet as the last path segment.
    ''' </summary>
    Public Class PostSalesInvoiceRequest
        Inherits XilnexRequestBase
        Private Const REQUEST_URL As String = "https://wb-api-public-einvoice.azurewebsites.net/logic/v2/sales/salesinvoice/"

        Public Sub New(myXilnexStore As SmartXilnexStore)
            MyBase.New(myXilnexStore)
        End Sub

        ''' <summary>
        ''' Returns (True, body) only once UploadString completes; every failure returns False with
        ''' the server's error body or the exception message, and nothing is thrown. A Nothing
        ''' outlet makes EscapeDataString throw, which the generic catch turns into its message.
        ''' </summary>
        Public Function DoPost(ByVal saleJson As String, outlet As String) As (Success As Boolean, Response As String)
            Dim response As String = ""
            Dim success As Boolean = False
            Try
                Using client As New WebClient()
                    SetDefaultHeader(client)
                    client.Encoding = System.Text.Encoding.UTF8
                    ' Example: outlet "Main St" yields
                    ' ".../salesinvoice/Main%20St?overrideSalesItemInfo=true"; escaping stops a
                    ' slash or question mark in the outlet from altering the path.
                    Dim url As String = $"{REQUEST_URL}{Uri.EscapeDataString(outlet)}?overrideSalesItemInfo=true"
                    response = client.UploadString(url, "POST", saleJson)
                    success = True
                End Using
            Catch wex As WebException
                ' An HTTP error status still carries a body, which is read so the caller sees the
                ' server's explanation; a connection failure has no Response, so the message is
                ' used instead.
                If wex.Response IsNot Nothing Then
                    Using sr As New System.IO.StreamReader(wex.Response.GetResponseStream())
                        response = sr.ReadToEnd()
                    End Using
                Else
                    response = wex.Message
                End If
                success = False
            Catch ex As Exception
                response = ex.Message
            End Try
            Return (success, response)
        End Function
    End Class

    Public Class GetAllLocationRequest
        Inherits XilnexRequestBase
        Private Const REQUEST_URL As String = "/logic/v2/outlets"

        Public Sub New(myXilnexStore As SmartXilnexStore)
            MyBase.New(myXilnexStore)
        End Sub

        Public Function DoRequest() As POCO.GetAllLocationApiResponse
            Dim returnResponse As POCO.GetAllLocationApiResponse = Nothing
            Try
                Using client As New WebClient
                    client.Headers.Set("Accept", "application/json")
                    client.Headers.Set("Content-Type", "application/json")
                    ' appid and token come from the store; auth is sent as the literal "5".
                    client.Headers.Set("appid", _StoreInfo.XilnexAppId)
                    client.Headers.Set("token", _StoreInfo.XilnexToken)
                    client.Headers.Set("auth", "5")
                    client.Encoding = System.Text.Encoding.UTF8

                    ' REQUEST_URL is relative here and must be joined to _BaseUrl, unlike the post
                    ' request.
                    Dim url As String = $"{_BaseUrl}{REQUEST_URL}"
                    Dim response As String = client.DownloadString(url)

                    returnResponse = DoJsonDeserialize(Of POCO.GetAllLocationApiResponse)(response)
                End Using
            Catch ex As Exception
                Throw
            End Try
            ' Failures (network, HTTP status or bad JSON) are rethrown, so the caller sees the error.
            Return returnResponse

        End Function

    End Class

    Public Class GetOrderRequest
        Inherits XilnexRequestBase
        Private Const REQUEST_URL As String = "/apps/v2/sync/sales"

        Public Sub New(myXilnexStore As SmartXilnexStore)
            MyBase.New(myXilnexStore)
        End Sub

        Public Function DoRequest(ByVal paramOutlet As String, paramLastTimeStamp As String) As POCO.GetSalesApiResponse
            Dim returnResponse As POCO.GetSalesApiResponse = Nothing
            Try
                Using client As New WebClient
                    client.Headers.Set("Accept", "application/json")
                    client.Headers.Set("Content-Type", "application/json")
                    client.Headers.Set("appid", _StoreInfo.XilnexAppId)
                    client.Headers.Set("token", _StoreInfo.XilnexToken)
                    client.Headers.Set("auth", "5")
                    client.Encoding = System.Text.Encoding.UTF8

                    ' Both values are escaped, so an outlet such as "A&B" becomes "A%26B" and
                    ' cannot inject an extra query parameter; a Nothing argument makes
                    ' EscapeDataString throw, and that error is rethrown.
                    Dim strParam As String = $"?outletList={Uri.EscapeDataString(paramOutlet)}&starttimestamp={Uri.EscapeDataString(paramLastTimeStamp)}"
                    Dim url As String = $"{_BaseUrl}{REQUEST_URL}{strParam}"

                    Dim response As String = client.DownloadString(url)

                    returnResponse = DoJsonDeserialize(Of POCO.GetSalesApiResponse)(response)
                End Using
            Catch ex As Exception
                Throw
            End Try
            ' Failures are rethrown, so an empty result and an error stay distinct to the caller.
            Return returnResponse

        End Function

    End Class

End Namespace

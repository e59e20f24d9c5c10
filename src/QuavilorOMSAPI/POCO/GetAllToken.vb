' Builds the credential request for the all-tokens endpoint and posts it.
' GetAllTokenRequest.DoRequest creates a GetAllTokens_RequestBody and serializes it to JSON. It
' sends the JSON with the HttpClient from QuavilorHttpClient and deserializes the reply into
' GetAllTokens_Response. The body's constructor stamps a header from one timestamp and records its
' message_id on the object returned by QuavilorOMS_WebRequestInfo_Container.GetInstance. Failures
' surface as QuavilorOMSAPI_WebException carrying the response message.
Imports System.Net.Http
Imports ValbeRo.QuavilorOMSAPI.POCO
Imports ValbeRo.QuavilorOMSAPI.Request
Imports Newtonsoft.Json

Namespace QuavilorOMSAPI.POCO
 
    Public Class GetAllTokens_RequestBody
        Public Sub New(ByVal sendSystem As String, ByVal userId As String, ByVal userPassword As String)
            header = New HeaderData()
            header.send_system = sendSystem

            ' One captured instant feeds message_id, send_date and send_time, so the three cannot
            ' disagree as they could with separate Date.Now calls that straddle midnight.
            Dim dateNow As Date = Date.Now

            header.message_id = CommonHeaderRequestHelper.GetMessageId(sendSystem, dateNow)
            header.send_date = CommonHeaderRequestHelper.GetDateNowDateFormat(dateNow)
            header.send_time = CommonHeaderRequestHelper.GetDateNowTimeFormat(dateNow)

            body = New BodyData() With {
                .user_id = userId,
                .user_pw = userPassword
            }

            ' Constructing a body overwrites message_id on the container, so building one without
            ' sending it still changes that value.
            QuavilorOMS_WebRequestInfo_Container.GetInstance().message_id = header.message_id
        End Sub

        Public Property header As HeaderData
        Public Property body As BodyData

        Public Class HeaderData
            Public Property message_id As String
            Public Property send_system As String
            Public Property send_date As String
            Public Property send_time As String
        End Class

        Public Class BodyData
            Public Property user_id As String
            Public Property user_pw As String
        End Class
    End Class

    Public Class GetAllTokens_Response
        Public Property result_msg As String
        Public Property access_token As String
        Public Property refresh_token As String
        Public Property result_code As String
    End Class
End Namespace

Namespace QuavilorOMSAPI.Request
    Public Class GetAllTokenRequest
        Inherits QuavilorOMSBaseRequest

        Public Sub New(ByVal baseUrl As String, ByVal sendSystem As String)
            MyBase.New(baseUrl, sendSystem)
        End Sub

        Private Const apiEndPoint As String = "/oms/certi/alltokens"
        ''' <summary>
        ''' Posts the credentials and returns the parsed token response. Throws
        ''' QuavilorOMSAPI_WebException on a non-success status or a body that is not valid JSON.
        ''' </summary>
        Public Async Function DoRequest(ByVal userId As String, ByVal userPassword As String) As Task(Of GetAllTokens_Response)
            Dim client As HttpClient = QuavilorHttpClient.GetHttpClientInstance()


            ' Plain concatenation: a BaseUrl ending in "/" gives "//oms/certi/alltokens", and a
            ' malformed result makes the Uri constructor throw before anything is sent.
            Dim requestUri As String = BaseUrl & apiEndPoint
            Dim queryUri = New Uri(requestUri)

            ' The body is built here, right before sending, so the container's message_id matches
            ' the request about to go out.
            Dim body = New GetAllTokens_RequestBody(SendSystem, userId, userPassword)
            Dim requestBody = JsonConvert.SerializeObject(body)


            Dim requestMessage As New HttpRequestMessage(HttpMethod.Post, queryUri)
            requestMessage.Content = New StringContent(requestBody, Text.Encoding.UTF8, "application/json")

            Dim responseMessage = Await client.SendAsync(requestMessage)
            ' A non-success status stops here, before the body is read or parsed.
            If Not responseMessage.IsSuccessStatusCode Then
                Throw New QuavilorOMSAPI_WebException("Failed to get all tokens", responseMessage)
            End If

            Dim responseContentString = responseMessage.Content.ReadAsStringAsync().Result

            Dim returnObject As GetAllTokens_Response
            Try
                returnObject = JsonConvert.DeserializeObject(Of GetAllTokens_Response)(responseContentString)
            Catch ex As JsonReaderException
                Throw New QuavilorOMSAPI_WebException("response body is not a valid JSON. See inner exception for detail. Error Getting Token.", responseMessage, ex)
            End Try
            Return returnObject
        End Function
    End Class
End Namespace

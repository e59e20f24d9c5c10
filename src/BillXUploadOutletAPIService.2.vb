' Uploads one outlet record for a merchant. UploadOutlet serializes the request object to JSON and
' posts it as UTF-8 to galsaroUploadOutlet under the merchant path. DoAPIRequest then turns the
' reply into BillX_POST_Upload_Result. If the reply is not valid JSON, the result has success set
' to "0" and the raw text is returned through paramJsonResult.
Imports Newtonsoft.Json
Imports System.Net
Imports System.Text
Imports System.Net.Http
Imports System.Net.Http.Headers

Public Class BillXUploadOutletAPIService
    Inherits BillXBearerAPIBaseService

    Public Sub New(ApiUrl As String, BearerToken As String, MerchantID As String)
        MyBase.New(ApiUrl, BearerToken, MerchantID)
    End Sub

    Public Function DoAPIRequest(body As BillX_POST_ApiUploadOutlet_Request, ByRef paramJsonResult As String) As BillX_POST_Upload_Result
        Dim q As String = UploadOutlet(body)

        Dim b As New BillX_POST_Upload_Result
        Try
            b = JsonConvert.DeserializeObject(Of BillX_POST_Upload_Result)(q)
        Catch ex As Exception
            ' b is still the fresh instance created above, so setting success to "0" marks the
            ' failure. paramJsonResult is left unchanged when parsing succeeds.
            b.success = "0"
            paramJsonResult = q
        End Try

        Return b
    End Function

    Private Function UploadOutlet(UploadOutletAPI As BillX_POST_ApiUploadOutlet_Request) As String
        ' A Nothing request fails here, before any network call is made.
        If UploadOutletAPI Is Nothing Then Throw New ArgumentException("UploadOutletAPI is Nothing. Cannot upload outlet without UploadOutletAPI information.")

        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Using client As New WebClient With {.BaseAddress = _baseApiUrl & String.Format("{0}/", _merchantID), .Encoding = Encoding.UTF8}
            Dim action As String = "galsaroUploadOutlet"
            Dim body As String = JsonConvert.SerializeObject(UploadOutletAPI)
            client.Headers.Add(HttpRequestHeader.ContentType, "application/json")
            client.AddBearerTokenAuthentication(Me._bearerToken)
            Dim result As String = client.UploadString(action, body)

            Return result
        End Using
    End Function

End Class

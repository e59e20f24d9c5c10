' Sends one outlet record for a merchant. UploadOutlet checks and serializes the request to JSON
' and posts it under the merchant's path, and DoAPIRequest parses the reply. A reply that cannot
' be parsed is reported as a result with success 0, with the raw text handed back through
' paramJsonResult.
Imports System.Text
Imports System.Net
Imports Newtonsoft.Json

Public Class BillXUploadOutletAPIService
    Inherits BillXBearerAPIBaseService

    Public Sub New(ApiUrl As String, BearerToken As String, MerchantID As String)
        MyBase.New(ApiUrl, BearerToken, MerchantID)
    End Sub

    Public Function DoAPIRequest(body As BillX_POST_ApiUploadOutlet_Request, ByRef paramJsonResult As String) As BillX_POST_Upload_Result
        Dim jsonResult As String = UploadOutlet(body)
        Dim result As New BillX_POST_Upload_Result()

        ' Only parsing is guarded. A missing request or a network error from UploadOutlet
        ' propagates to the caller, and paramJsonResult is written only when parsing fails.
        Try
            result = JsonConvert.DeserializeObject(Of BillX_POST_Upload_Result)(jsonResult)
        Catch ex As Exception
            result.success = CInt("0")
            paramJsonResult = jsonResult
        End Try

        Return result
    End Function

    Private Function UploadOutlet(UploadOutletAPI As BillX_POST_ApiUploadOutlet_Request) As String
        If UploadOutletAPI Is Nothing Then
            ' The check runs before any network work, so no request is sent for a missing body.
            Throw New ArgumentException("UploadOutletAPI is Nothing. Cannot upload outlet without UploadOutletAPI information.")
        End If

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Using weService = New Net.WebClient With {
            .BaseAddress = String.Format("{0}{1}/", _baseApiUrl, _merchantID),
            .Encoding = Encoding.UTF8
        }

            Dim relativeApiUrl As String = "galsaroUploadOutlet"
            Dim param = JsonConvert.SerializeObject(UploadOutletAPI)

            weService.Headers.Add(System.Net.HttpRequestHeader.ContentType, "application/json")

            weService.AddBearerTokenAuthentication(_bearerToken)

            Return weService.UploadString(relativeApiUrl, param)
        End Using
    End Function
End Class

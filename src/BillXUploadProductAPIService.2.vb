' Uploads product data for a merchant. UploadProduct serializes the request as indented JSON with
' non-ASCII characters escaped and posts it to galsaroUploadProduct under the merchant path.
' DoAPIRequest parses the reply into BillX_POST_Upload_Result. If parsing fails, it returns
' success "0" and hands back the raw reply through paramJsonResult.
Imports Newtonsoft.Json
Imports System.Net
Imports System.Text
Imports System.Net.Http
Imports System.Net.Http.Headers

Public Class BillXUploadProductAPIService
    Inherits BillXBearerAPIBaseService

    Public Sub New(ApiUrl As String, BearerToken As String, MerchantID As String)
        MyBase.New(ApiUrl, BearerToken, MerchantID)
    End Sub

    Public Function DoAPIRequest(body As BillX_POST_ApiUploadProduct_Request, ByRef paramJsonResult As String) As BillX_POST_Upload_Result
        ' Network and HTTP errors from the upload are thrown here, outside the Try, so only JSON
        ' parse failures become success "0".
        Dim q As String = UploadProduct(body)

        Dim b As New BillX_POST_Upload_Result
        Try
            b = JsonConvert.DeserializeObject(Of BillX_POST_Upload_Result)(q)
        Catch ex As Exception
            b.success = "0"
            paramJsonResult = q
        End Try

        Return b
    End Function

    Private Function UploadProduct(UploadProductAPI As BillX_POST_ApiUploadProduct_Request) As String
        If UploadProductAPI Is Nothing Then Throw New ArgumentException("UploadProductAPI is Nothing. Cannot upload product without UploadProductAPI information.")

        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Using client As New WebClient With {.BaseAddress = _baseApiUrl & String.Format("{0}/", _merchantID), .Encoding = Encoding.UTF8}

            Dim ser = New JsonSerializerSettings With {.StringEscapeHandling = StringEscapeHandling.EscapeNonAscii}

            Dim action As String = "galsaroUploadProduct"
            Dim body As String = JsonConvert.SerializeObject(UploadProductAPI, Formatting.Indented, ser)
            client.Headers.Add(HttpRequestHeader.ContentType, "application/json")
            client.AddBearerTokenAuthentication(Me._bearerToken)
            Dim result As String = client.UploadString(action, body)

            Return result
        End Using
    End Function
End Class

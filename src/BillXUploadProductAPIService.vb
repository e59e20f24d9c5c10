Imports System.Text
Imports System.Net
Imports Newtonsoft.Json

Public Class BillXUploadProductAPIService
    Inherits BillXBearerAPIBaseService

    Public Sub New(ApiUrl As String, BearerToken As String, MerchantID As String)
        MyBase.New(ApiUrl, BearerToken, MerchantID)
    End Sub

    ''' <summary>
    ''' Only an unreadable reply is caught. Then success is 0 and the raw reply is returned in
    ''' paramJsonResult, which is otherwise untouched. Network errors propagate.
    ''' </summary>
    Public Function DoAPIRequest(body As BillX_POST_ApiUploadProduct_Request, ByRef paramJsonResult As String) As BillX_POST_Upload_Result
        Dim jsonResult As String = UploadProduct(body)
        ' Built before the Try so that, when deserialization throws, the catch still has an object
        ' to set success on and return.
        Dim result As New BillX_POST_Upload_Result()

        Try
            result = JsonConvert.DeserializeObject(Of BillX_POST_Upload_Result)(jsonResult)
        Catch ex As Exception
            result.success = CInt("0")
            paramJsonResult = jsonResult
        End Try

        Return result
    End Function

    Private Function UploadProduct(UploadProductAPI As BillX_POST_ApiUploadProduct_Request) As String
        ' The request is rejected before any network work, and DoAPIRequest does not catch this
        ' exception.
        If UploadProductAPI Is Nothing Then
            Throw New ArgumentException("UploadProductAPI is Nothing. Cannot upload product without UploadProductAPI information.")
        End If

        ' This assignment is process-wide and applies to connections made elsewhere, not only to
        ' this upload.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        ' A base URL X/ and merchant ID M1 give the base address X/M1/. The trailing slash makes
        ' the relative endpoint name below resolve under the merchant segment.
        Using weService = New Net.WebClient With {
            .BaseAddress = String.Format("{0}{1}/", _baseApiUrl, _merchantID),
            .Encoding = Encoding.UTF8
        }

            Dim settings As New JsonSerializerSettings()
            settings.StringEscapeHandling = StringEscapeHandling.EscapeNonAscii

            Dim relativeApiUrl As String = "galsaroUploadProduct"
            ' Indented output adds only whitespace and leaves the payload content the same.
            Dim param = JsonConvert.SerializeObject(UploadProductAPI, Formatting.Indented, settings)

            weService.Headers.Add(System.Net.HttpRequestHeader.ContentType, "application/json")

            weService.AddBearerTokenAuthentication(_bearerToken)

            ' UploadString posts the body and returns the reply text. An HTTP error status raises
            ' a WebException that reaches the caller.
            Return weService.UploadString(relativeApiUrl, param)
        End Using
    End Function


End Class

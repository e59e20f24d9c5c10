' Posts one product record as JSON to dynamodUploadProduct under the inherited base URL with the
' bearer token, then parses the reply. DoAPIRequest relies on the private UploadProduct for
' transport, and HTTP errors from UploadString propagate to the caller.
Imports System.Net
Imports Newtonsoft.Json

Public Class UploadProductAPIService
	Inherits BearerAPIBaseService

	Public Sub New(ApiUrl As String, BearerToken As String)
		MyBase.New(ApiUrl, BearerToken)
	End Sub

	Public Function DoAPIRequest(body As POST_ApiUploadProduct_Request, ByRef paramJsonResult As String) As POST_Upload_Result
		Dim jsonResult = UploadProduct(body)
		Dim serviceResult As New POST_Upload_Result
		' When the reply is not valid POST_Upload_Result JSON, success becomes "0" and the raw
		' text is returned through paramJsonResult, which stays untouched on success.
		Try
			serviceResult = JsonConvert.DeserializeObject(Of POST_Upload_Result)(jsonResult)
		Catch ex As Exception
			serviceResult.success = "0"
			paramJsonResult = jsonResult
		End Try

		Return serviceResult
	End Function

	Private Function UploadProduct(UploadProductAPI As POST_ApiUploadProduct_Request) As String
		If UploadProductAPI Is Nothing Then Throw New ArgumentException("UploadProductAPI is Nothing. Cannot upload product without UploadProductAPI information.")

		Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
		Using client As New Net.WebClient With {
			.BaseAddress = _baseApiUrl,
			.Encoding = System.Text.Encoding.UTF8
		}

			Dim serializerSettings As New JsonSerializerSettings
			serializerSettings.StringEscapeHandling = StringEscapeHandling.EscapeNonAscii

			Dim url As String = "dynamodUploadProduct"
			Dim data As String = JsonConvert.SerializeObject(UploadProductAPI, Formatting.Indented, serializerSettings)
			client.Headers.Add(HttpRequestHeader.ContentType, "application/json")
			client.AddBearerTokenAuthentication(_bearerToken)
			Return client.UploadString(url, data)
		End Using
	End Function
End Class

' Uploads stock quantities to dynamodUploadStock using the inherited base URL and bearer token.
' DoAPIRequest sends the whole list in a single POST through UploadProductQuantityList. If the
' reply cannot be parsed, it sets success to "0" and returns the raw text through paramJsonResult.
' UploadProductQuantity posts a single record to the same endpoint and also forces TLS 1.2 and
' UTF-8.
Imports System.Net
Imports Newtonsoft.Json

Public Class UploadProductQuantityAPIService
	Inherits BearerAPIBaseService

	Public Sub New(ApiUrl As String, BearerToken As String)
		MyBase.New(ApiUrl, BearerToken)
	End Sub

	Public Function DoAPIRequest(body As List(Of POST_ApiUploadProductQuantity_Request), ByRef paramJsonResult As String) As POST_Upload_Result
		Dim jsonResult = UploadProductQuantityList(body)
		Dim serviceResult As New POST_Upload_Result
		Try
			serviceResult = JsonConvert.DeserializeObject(Of POST_Upload_Result)(jsonResult)
		Catch ex As Exception
			serviceResult.success = "0"
			paramJsonResult = jsonResult
		End Try

		Return serviceResult
	End Function

	Private Function UploadProductQuantity(UploadProductQuantityAPI As POST_ApiUploadProductQuantity_Request) As String
		If UploadProductQuantityAPI Is Nothing Then Throw New ArgumentException("UploadProductQuanttiyAPI is Nothing. Cannot upload product without UploadProductQuantityAPI information.")

		Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
		Using client As New Net.WebClient With {
			.BaseAddress = _baseApiUrl,
			.Encoding = System.Text.Encoding.UTF8
		}

			Dim serializerSettings As New JsonSerializerSettings
			serializerSettings.StringEscapeHandling = StringEscapeHandling.EscapeNonAscii

			Dim url As String = "dynamodUploadStock"
			Dim data As String = JsonConvert.SerializeObject(UploadProductQuantityAPI, Formatting.Indented, serializerSettings)
			client.Headers.Add(HttpRequestHeader.ContentType, "application/json")
			client.AddBearerTokenAuthentication(_bearerToken)
			Return client.UploadString(url, data)
		End Using
	End Function

	Private Function UploadProductQuantityList(UploadProductQuantityListAPI As List(Of POST_ApiUploadProductQuantity_Request)) As String
		' A Nothing list throws ArgumentException. An empty list still posts "[]".
		If UploadProductQuantityListAPI Is Nothing Then Throw New ArgumentException("UploadProductQuanttiyAPI is Nothing. Cannot upload product without UploadProductQuantityAPI information.")

		' Neither the protocol nor the encoding is set here, so the request uses the process-wide
		' ServicePointManager setting at call time. The body stays ASCII because of
		' EscapeNonAscii.
		Using client As New Net.WebClient With {
			.BaseAddress = _baseApiUrl
		}

			Dim serializerSettings As New JsonSerializerSettings
			serializerSettings.StringEscapeHandling = StringEscapeHandling.EscapeNonAscii

			Dim url As String = "dynamodUploadStock"
			Dim data As String = JsonConvert.SerializeObject(UploadProductQuantityListAPI, Formatting.Indented, serializerSettings)
			client.Headers.Add(HttpRequestHeader.ContentType, "application/json")
			client.AddBearerTokenAuthentication(_bearerToken)
			Return client.UploadString(url, data)
		End Using
	End Function
End Class

' Posts one price record as JSON to dynamodUploadPrice using the inherited base URL and bearer
' token. DoAPIRequest parses whatever text UploadProductPrice returns, which may be an error body.
Imports System.Net
Imports Newtonsoft.Json

Public Class UploadProductPriceAPIService
	Inherits BearerAPIBaseService

	Public Sub New(ApiUrl As String, BearerToken As String)
		MyBase.New(ApiUrl, BearerToken)
	End Sub

	Public Function DoAPIRequest(body As POST_ApiUploadProductPrice_Request, ByRef paramJsonResult As String) As POST_Upload_Result
		Dim jsonResult = UploadProductPrice(body)
		Dim serviceResult As New POST_Upload_Result
		' Text that does not parse sets success to "0" and is passed back through paramJsonResult.
		' Otherwise paramJsonResult is left as the caller set it.
		Try
			serviceResult = JsonConvert.DeserializeObject(Of POST_Upload_Result)(jsonResult)
		Catch ex As Exception
			serviceResult.success = "0"
			paramJsonResult = jsonResult
		End Try

		Return serviceResult
	End Function

	Private Function UploadProductPrice(UploadProductPriceAPI As POST_ApiUploadProductPrice_Request) As String
		If UploadProductPriceAPI Is Nothing Then Throw New ArgumentException("UploadProductPriceAPI is Nothing. Cannot upload product price without UploadProductPriceAPI information.")

		Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
		Using client As New Net.WebClient With {
			.BaseAddress = _baseApiUrl,
			.Encoding = System.Text.Encoding.UTF8
		}

			Dim serializerSettings As New JsonSerializerSettings
			serializerSettings.StringEscapeHandling = StringEscapeHandling.EscapeNonAscii

			Dim url As String = "dynamodUploadPrice"
			Dim data As String = JsonConvert.SerializeObject(UploadProductPriceAPI, Formatting.Indented, serializerSettings)
			client.Headers.Add(HttpRequestHeader.ContentType, "application/json")
			client.AddBearerTokenAuthentication(_bearerToken)
			Dim rs As String
			Try
				rs = client.UploadString(url, data)
			Catch ex As System.Net.WebException
				If ex.Response IsNot Nothing Then
					Using response As Net.HttpWebResponse = DirectCast(ex.Response, Net.HttpWebResponse)
						Using reader As IO.StreamReader = New IO.StreamReader(response.GetResponseStream())
							rs = reader.ReadToEnd()
						End Using
					End Using
				Else
					Throw
				End If
			End Try
			Return rs
		End Using
	End Function
End Class

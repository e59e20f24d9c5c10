' Gets an access token by POSTing the configured client id and secret as JSON to a URL built from
' settings, then turning the reply into a GetAccessTokenResponseBody. The constructor loads
' WhatsAppSuduSettings from the given SqlConnection and builds the URL once, and DoRequestAsync
' reuses both on every call. Errors are shown in message boxes and end in Nothing instead of an
' exception. The HTTP calls are blocking, so the returned task completes only after the whole
' response has been read.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports System.Net.Http.Headers
Imports System.Data.SqlClient
Public Class GetSuduAuthTokenRequest
    Private Property oWhatsAppSuduSettings As WhatsAppSuduSettings
    Private Property url As String
    Public Sub New(oParamConnection As SqlConnection)
        oWhatsAppSuduSettings = New WhatsAppSuduSettings(oParamConnection)
        ' The URL is a plain join of base URL and endpoint, so any slash between them must come
        ' from the settings values.
        url = oWhatsAppSuduSettings.BaseUrl + oWhatsAppSuduSettings.WhatsAppAuthEndPoint
    End Sub

    ' This function is for requesting the Auth Token from Sudu WhatsApp API using given clientId and password(client secret)
    ' Finally, return GetAccessTokenResponseBody object if the response body is a valid Json
    ' Otherwise, return Nothing
    Public Async Function DoRequestAsync() As Task(Of GetAccessTokenResponseBody)
        Try
            Dim HttpWebRequest As HttpWebRequest = WebRequest.Create(New UriBuilder(url).ToString())
            HttpWebRequest.Method = "POST"

            Dim jsonString = JsonConvert.SerializeObject(New GetSuduAuthToken_RequestParam() With {
                    .clientId = oWhatsAppSuduSettings.ClientId,
                    .password = oWhatsAppSuduSettings.ClientSecret
                })

            Dim byteArray = Encoding.UTF8.GetBytes(jsonString)
            HttpWebRequest.ContentType = "application/json"
            ' ContentLength must be set before the request stream is opened, and it must be the
            ' UTF-8 byte count, not the string length.
            HttpWebRequest.ContentLength = byteArray.Length

            Using newStream = HttpWebRequest.GetRequestStream()

                newStream.Write(byteArray, 0, byteArray.Length)
            End Using


            Dim responseBody As String
            ' HttpWebRequest.GetResponse throws a WebException for error status codes, and the
            ' outer Catch handles it.
            Using response = HttpWebRequest.GetResponse(), responseStream = response.GetResponseStream(), reader = New StreamReader(responseStream)
                responseBody = reader.ReadToEnd()
            End Using

            If Not responseBody Is Nothing Then
                Try
                    Dim credentials = JsonConvert.DeserializeObject(Of GetAccessTokenResponseBody)(responseBody)
                    Return credentials
                Catch ex As JsonReaderException
                    MessageBox.Show("Response Body is not a valid Json." + vbCrLf + ex.Message(), "JsonReaderException", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If

        Catch ex As Exception
            MessageBox.Show("Failed to request valid token." + vbCrLf + ex.Message(), "Exception", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Reached after either caught error.
        Return Nothing
    End Function
End Class

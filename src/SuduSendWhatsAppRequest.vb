' Sends a WhatsApp message with a PDF attached, posting a multipart form to an HTTP API. The
' constructor loads endpoint settings from the database through WhatsAppSuduSettings and keeps the
' message data. DoRequestAsync then gets an auth token if none was given, builds the form and
' posts it. The same SqlConnection serves the settings load and any token request.
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports System.IO
Imports System.Web
Imports System.Data.SqlClient

Public Class SuduSendWhatsAppRequest

    Public Property oWhatsAppSuduSettings As WhatsAppSuduSettings

    Private Property url() As String
    Private Property token As String
    Private Property pdfFilePath As String
    Private Property msg As String
    Private Property contactNum As String
    Private Property _oSqlConn As SqlConnection


    Public Sub New(oConn As SqlConnection, token As String, pdfFilePath As String, msg As String, contactNum As String)
        '' Construct the full API URL
        If oWhatsAppSuduSettings Is Nothing Then
            Me.oWhatsAppSuduSettings = New WhatsAppSuduSettings(oConn)
        End If

        ' Base URL and endpoint are joined with no separator, so the stored values must already
        ' carry any slash between them.
        url = Me.oWhatsAppSuduSettings.BaseUrl + Me.oWhatsAppSuduSettings.WhatsAppSendMsgEndPoint

        '' Assign the values to properties
        Me.token = token
        Me.pdfFilePath = pdfFilePath
        Me.msg = msg
        Me.contactNum = contactNum

        Me._oSqlConn = oConn

    End Sub


    Public Async Function DoRequestAsync() As Task(Of HttpResponseMessage)

        Try
            If String.IsNullOrEmpty(token) Then
                Dim getSuduAuthToken As New GetSuduAuthTokenRequest(Me._oSqlConn)

                ' This token is later sent unchanged as the whole Authorization header value, with
                ' no scheme prefix added.
                token = getSuduAuthToken.DoRequestAsync.Result.token
            End If
            '' Create the request message
            Using httpClient = New HttpClient()
                '' Add headers
                httpClient.DefaultRequestHeaders.Add("Authorization", token)

                '' Create the multipart content
                Using content = New MultipartFormDataContent()
                    '' Add form fields
                    content.Add(New StringContent(Me.oWhatsAppSuduSettings.ClientId), "clientId")
                    content.Add(New StringContent(msg), "msg")
                    content.Add(New StringContent(contactNum), "contact_num")

                    ' The whole PDF is read into memory, so a missing or unreadable file throws
                    ' before anything is sent.
                    Dim fileBytes As Byte() = File.ReadAllBytes(pdfFilePath)
                    Dim fileContent As New ByteArrayContent(fileBytes)
                    fileContent.Headers.ContentType = New MediaTypeHeaderValue("application/pdf")
                    ' The name is written with its quotes, giving name="img" in the part header,
                    ' and the file name is only the last segment of the path.
                    fileContent.Headers.ContentDisposition = New ContentDispositionHeaderValue("form-data") With {
                        .Name = """img""",
                        .FileName = Path.GetFileName(pdfFilePath)
                    }

                    content.Add(fileContent)

                    Dim response As HttpResponseMessage

                    '' Send the request and get the response
                    Try
                        ' The post runs synchronously despite the Async signature. Only an error
                        ' here returns Nothing, so callers must check for Nothing as well as the
                        ' status code.
                        response = httpClient.PostAsync(url, content).GetAwaiter().GetResult()
                    Catch ex As Exception
                        Console.WriteLine($"Error: {ex.Message}")
                        Return Nothing
                    End Try

                    Return response
                End Using
            End Using

        Catch ex As Exception
            ' Failures outside the post, such as getting the token or reading the file, come back
            ' as a 500 response instead of an exception.
            Return New HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError)
        End Try
    End Function

End Class

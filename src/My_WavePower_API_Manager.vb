' Posts a request object as JSON to the configured endpoint with Basic authentication and a
' Company-Uuid header, and reads the reply into MyWavePowerBI_API_Response. CallApi does this
' synchronously with HttpWebRequest and reports through ByRef parameters. CallApiAsync does it
' with HttpClient and returns a tuple. Both take the endpoint, host, user name, password and
' company id from the credentials passed to the constructor.
Imports System.Net
Imports System.IO
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports Newtonsoft.Json

Public Class MyWavePowerBI_API_Manager
    Private FMyWavePowerBI_API_Credentials As MyWavePowerBI_API_Credentials

    Public Sub New(paramMyWavePowerBI_API_Credentials As MyWavePowerBI_API_Credentials)
        FMyWavePowerBI_API_Credentials = paramMyWavePowerBI_API_Credentials
    End Sub

    ''' <summary>
    ''' Returns True only for HTTP 200, and IsSuccess mirrors the return value. HttpWebRequest
    ''' normally raises a WebException for error statuses and network failures, and in that case
    ''' only paramRequestException is set while paramResponseObject keeps what the caller passed in.
    ''' </summary>
    Public Function CallApi(paramRequestDto As MyWavePowerBI_RequestBase, ByRef IsSuccess As Boolean, ByRef paramResponseObject As MyWavePowerBI_API_Response, ByRef paramRequestException As String) As Boolean
        Dim boolReturn As Boolean = False

        Dim settings As New JsonSerializerSettings
        settings.NullValueHandling = NullValueHandling.Ignore
        settings.MissingMemberHandling = MissingMemberHandling.Ignore

        Dim strJson_Request As String = JsonConvert.SerializeObject(paramRequestDto)
        Dim bytesToSend As Byte() = System.Text.Encoding.UTF8.GetBytes(strJson_Request)

        Dim wReq As HttpWebRequest = DirectCast(WebRequest.Create(FMyWavePowerBI_API_Credentials.APIEndPoint), HttpWebRequest)
        wReq.Method = "POST"
        wReq.ContentType = "application/json"
        ' ContentLength must be set before the request stream is opened, and it must equal the
        ' number of bytes written.
        wReq.ContentLength = bytesToSend.Length

        Dim strUsername As String = FMyWavePowerBI_API_Credentials.Username
        Dim strPassword As String = FMyWavePowerBI_API_Credentials.Password

        ' Basic credentials are "user:password" as ASCII bytes, then Base64. For example, "a:b"
        ' becomes "YTpi". Characters outside ASCII turn into '?'.
        Dim authValue As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes($"{strUsername}:{strPassword}"))
        wReq.Headers.Add("Authorization", $"Basic {authValue}")

        wReq.Headers.Add("Company-Uuid", FMyWavePowerBI_API_Credentials.CompanyUUID)
        ' The Host header comes from the credentials rather than from the endpoint URL.
        wReq.Host = FMyWavePowerBI_API_Credentials.Host

        ' The body is written outside the Try block, so a connection failure here reaches the
        ' caller as an ordinary exception.
        Using reqStream As Stream = wReq.GetRequestStream()
            reqStream.Write(bytesToSend, 0, bytesToSend.Length)
        End Using

        Try
            Using resp As HttpWebResponse = DirectCast(wReq.GetResponse(), HttpWebResponse)
                Using sr As New StreamReader(resp.GetResponseStream())
                    Dim responseText As String = sr.ReadToEnd()

                    If resp.StatusCode = HttpStatusCode.OK Then
                        IsSuccess = True
                        boolReturn = True

                        paramResponseObject = JsonConvert.DeserializeObject(Of MyWavePowerBI_API_Response)(responseText)
                    Else
                        IsSuccess = False
                        boolReturn = False
                        paramResponseObject = JsonConvert.DeserializeObject(Of MyWavePowerBI_API_Response)(responseText)

                    End If
                End Using
            End Using
        Catch ex As WebException
            IsSuccess = False
            boolReturn = False
            paramRequestException = ex.Message
            ' Closing the error response frees the underlying connection.
            If ex.Response IsNot Nothing Then ex.Response.Close()
        End Try

        Return boolReturn
    End Function

    ''' <summary>
    ''' Item2 is a MyWavePowerBI_API_Response when the server answered, or the exception message
    ''' string when anything in the call threw, so callers must check its type before using it.
    ''' </summary>
    Public Async Function CallApiAsync(paramRequestDto As MyWavePowerBI_RequestBase) As Task(Of (Boolean, Object))
        Dim Response As MyWavePowerBI_API_Response

        Dim strUsername As String = FMyWavePowerBI_API_Credentials.Username
        Dim strPassword As String = FMyWavePowerBI_API_Credentials.Password

        Dim authValue As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes($"{strUsername}:{strPassword}"))
        Dim CompanyUUID As String = FMyWavePowerBI_API_Credentials.CompanyUUID
        Dim Host As String = FMyWavePowerBI_API_Credentials.Host

        Dim settings As New JsonSerializerSettings
        settings.NullValueHandling = NullValueHandling.Ignore
        settings.MissingMemberHandling = MissingMemberHandling.Ignore

        Dim strRequestBody As String = JsonConvert.SerializeObject(paramRequestDto)
        Dim content = New StringContent(strRequestBody, System.Text.Encoding.UTF8, "application/json")

        Using client As New HttpClient()
            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", authValue)
            client.DefaultRequestHeaders.Add("Company-Uuid", CompanyUUID)
            ' Headers set on DefaultRequestHeaders apply to every request this client sends, and
            ' the client is disposed after this single call.
            client.DefaultRequestHeaders.Host = Host

            Try
                Dim resp = Await client.PostAsync(FMyWavePowerBI_API_Credentials.APIEndPoint, content)
                Dim responseString = Await resp.Content.ReadAsStringAsync()

                If resp.IsSuccessStatusCode Then
                    ' Both branches parse the reply with settings that skip JSON fields the class
                    ' lacks. A body that is not JSON throws, and the Catch block then returns its
                    ' message.
                    Response = JsonConvert.DeserializeObject(Of MyWavePowerBI_API_Response)(responseString, settings)

                    Return (True, Response)
                Else
                    Response = JsonConvert.DeserializeObject(Of MyWavePowerBI_API_Response)(responseString, settings)
                    Return (False, Response)
                End If
            Catch ex As Exception
                Return (False, ex.Message)
            End Try
        End Using
    End Function
End Class

''' <summary>
''' Property names match the service's JSON field names so Newtonsoft maps them by name, and every
''' field is kept as text.
''' </summary>
Public Class MyWavePowerBI_API_Response
    Public Property status As String
    Public Property message As String
    Public Property api As String
    Public Property reason As String
    Public Property errorCode As String
    Public Property developerMessage As String

    Public Property errors As List(Of MyWavePowerBI_API_Response_Errors)

    Public Sub New()
        ' The list starts empty, so it is not Nothing when a reply has no errors field.
        errors = New List(Of MyWavePowerBI_API_Response_Errors)
    End Sub
End Class

Public Class MyWavePowerBI_API_Response_Errors
    Public Property location As String
    Public Property message As String
    Public Property messageCode As String
End Class

Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Sends a company's mail the modern ways (Office 365):
''' - SendEmailAsync: OAuth 2.0. The mailbox's stored refresh token is traded for an access token
'''   (a refresh token handed back replaces the stored one), then the MailBee message is sent over
'''   SMTP with XOAUTH2.
''' - SendEmailViaServiceAsync: the mail service API. The application signs in with its own
'''   credentials (client credentials) and posts the message to the mailbox's sendMail.
''' Each try that fails is retried after a growing pause; the result says whether one went through.
''' </summary>
Public Class SmartEmailManager

    ''' <summary>
    ''' {0} takes the tenant in the token endpoint and the escaped sender address in the send
    ''' endpoint. The scope asks for the permissions already granted to the application, as
    ''' client-credentials sign-in needs. The SMTP host and port are used only when the caller
    ''' passes Nothing.
    ''' </summary>
    Private Const TokenUrl As String = "https://login.microsoftonline.com/{0}/oauth2/v2.0/token"
    Private Const ServiceSendMailUrl As String = "https://graph.microsoft.com/v1.0/users/{0}/sendMail"
    Private Const ServiceScope As String = "https://graph.microsoft.com/.default"
    Private Const DefaultSmtpHost As String = "smtp.office365.com"
    Private Const DefaultSmtpPort As Integer = 587

    ''' <summary>
    ''' The message to send. The OAuth path sends MyMailMessage (which already holds addresses, body
    ''' and attachments); the service path builds its request from the other members.
    ''' </summary>
    Public Class SmartEmailMessage
        ''' <summary>
        ''' Serves as the SMTP user name on the OAuth path and as the sending mailbox on the service
        ''' path.
        ''' </summary>
        Public Property FromAddress As String
        ''' <summary>
        ''' The address arrays may be Nothing or hold blank entries; DoServiceRecipients skips both.
        ''' </summary>
        Public Property ToAddresses As String()
        Public Property CcAddresses As String()
        Public Property BccAddresses As String()
        Public Property Subject As String
        Public Property Body As String
        Public Property IsHtml As Boolean
        ''' <summary>
        ''' Attachments go in as given, and inline images keep their content ID; each path in
        ''' AttachmentFilePaths is read from disk when the service request is built.
        ''' </summary>
        Public Property Attachments As List(Of SmartEmailAttachment)
        Public Property AttachmentFilePaths As List(Of String)
        ''' <summary>
        ''' Only the OAuth path sends this; the service path ignores it and uses the fields above.
        ''' </summary>
        Public Property MyMailMessage As MailBee.Mime.MailMessage
    End Class

    ''' <summary>
    ''' One step of a send, given to the caller's telemetry callback.
    ''' </summary>
    Public Class TelemetryEvent
        ''' <summary>
        ''' One of SendStarted, TokenAcquired, SendSucceeded or SendFailed. Each try reports them in
        ''' that order, with TokenAcquired missing when sign-in itself failed.
        ''' </summary>
        Public Property EventName As String
        Public Property Attempt As Integer
        ''' <summary>
        ''' Empty except for SendFailed, where it holds the exception message.
        ''' </summary>
        Public Property Message As String
    End Class

    Public Class SendEmailResult
        Public Property Success As Boolean
        ''' <summary>
        ''' Starts empty, so a successful result carries an empty string rather than Nothing.
        ''' </summary>
        Public Property ErrorMessage As String = String.Empty
    End Class

    ''' <summary>
    ''' OAuth 2.0 send of paramMessage.MyMailMessage from paramMessage.FromAddress. paramTenant and
    ''' paramScope go to the token request. Host and port default to Office 365 SMTP (587,
    ''' STARTTLS). paramConnection is used to keep a refresh token the server hands back.
    ''' </summary>
    Public Async Function SendEmailAsync(ByVal paramClient As AcEmailOAuthClient,
                                         ByVal paramToken As AcEmailOAuthToken,
                                         ByVal paramMessage As SmartEmailMessage,
                                         ByVal paramTenant As String,
                                         ByVal paramScope As String,
                                         ByVal paramSmtpHost As String,
                                         ByVal paramSmtpPort As Integer?,
                                         ByVal paramCancellationToken As CancellationToken?,
                                         ByVal paramMaxAttempts As Integer,
                                         ByVal paramRetryDelayMilliseconds As Integer,
                                         ByVal paramTelemetry As Action(Of TelemetryEvent),
                                         ByVal paramConnection As SqlConnection) As Task(Of SendEmailResult)
        ' Each try asks for a fresh access token from the refresh token, so a retry never reuses
        ' an access token from an earlier try.
        Return Await DoWithRetryAsync(Async Function(paramAttempt As Integer) As Task
                                          Dim myForm As New Dictionary(Of String, String) From {
                                              {"client_id", paramClient.ClientID},
                                              {"grant_type", "refresh_token"},
                                              {"refresh_token", paramToken.RefreshToken_Decrypted},
                                              {"scope", paramScope}}
                                          ' The client secret is sent only when one is stored; an
                                          ' empty one is left out of the form, not sent blank.
                                          If paramClient.ClientSecret_Decrypted <> String.Empty Then myForm.Add("client_secret", paramClient.ClientSecret_Decrypted)
                                          Dim myReply As JObject = Await DoRequestTokenAsync(paramTenant, myForm, paramCancellationToken)
                                          DoTelemetry(paramTelemetry, "TokenAcquired", paramAttempt, String.Empty)

                                          ' The token is saved before the SMTP send, so a refresh
                                          ' token the server hands back is kept even if the send
                                          ' then fails. A reply with no, an empty or an unchanged
                                          ' refresh token writes nothing.
                                          Dim myNewRefreshToken As String = CStr(myReply("refresh_token"))
                                          If Not String.IsNullOrEmpty(myNewRefreshToken) AndAlso myNewRefreshToken <> paramToken.RefreshToken_Decrypted Then
                                              paramToken.DoSaveRefreshToken(myNewRefreshToken, paramConnection)
                                          End If

                                          Dim mySmtp As New MailBee.SmtpMail.Smtp
                                          mySmtp.Message = paramMessage.MyMailMessage
                                          ' Only a Nothing host falls back to the default; an
                                          ' empty string is passed on as it is. The access token
                                          ' becomes the XOAUTH2 credential for the sender address.
                                          Dim myServer As MailBee.SmtpMail.SmtpServer = mySmtp.SmtpServers.Add(If(paramSmtpHost, DefaultSmtpHost), paramMessage.FromAddress, CStr(myReply("access_token")), MailBee.AuthenticationMethods.SaslOAuth2)
                                          myServer.Port = If(paramSmtpPort, DefaultSmtpPort)
                                          ' STARTTLS goes with port 587: the connection starts
                                          ' plain and is upgraded before authentication.
                                          myServer.SslMode = MailBee.Security.SslStartupMode.UseStartTls
                                          ' The blocking MailBee Send runs on a pool thread so the
                                          ' caller's thread is not held; its exceptions come back
                                          ' through the Await into the retry loop.
                                          Await Task.Run(Sub() mySmtp.Send())
                                      End Function, paramMaxAttempts, paramRetryDelayMilliseconds, paramTelemetry, paramCancellationToken)
    End Function

    ''' <summary>
    ''' Service API send: signs in as the application, then posts the message (inline images from
    ''' Attachments, files from AttachmentFilePaths) to the sender mailbox's sendMail. paramConnection
    ''' is not needed by this sign-in, which keeps no token.
    ''' </summary>
    Public Async Function SendEmailViaServiceAsync(ByVal paramClient As AcEmailServiceClient,
                                                   ByVal paramMessage As SmartEmailMessage,
                                                   ByVal paramCancellationToken As CancellationToken?,
                                                   ByVal paramMaxAttempts As Integer,
                                                   ByVal paramRetryDelayMilliseconds As Integer,
                                                   ByVal paramTelemetry As Action(Of TelemetryEvent),
                                                   ByVal paramConnection As SqlConnection) As Task(Of SendEmailResult)
        ' Attachments and the request body are built once, before the retry loop, and every try
        ' reuses them. A file path that cannot be read throws here, out of this method, instead of
        ' giving a failed result.
        Dim myAttachments As New JArray
        If paramMessage.Attachments IsNot Nothing Then
            For Each myAttachment As SmartEmailAttachment In paramMessage.Attachments
                myAttachments.Add(DoServiceAttachment(myAttachment.FileName, myAttachment.ContentType, myAttachment.ContentBytes, myAttachment.ContentId, myAttachment.IsInline))
            Next
        End If
        If paramMessage.AttachmentFilePaths IsNot Nothing Then
            For Each myPath As String In paramMessage.AttachmentFilePaths
                ' The media type comes from the file name's extension; file attachments are never
                ' inline and carry no content ID.
                myAttachments.Add(DoServiceAttachment(IO.Path.GetFileName(myPath), System.Web.MimeMapping.GetMimeMapping(myPath), IO.File.ReadAllBytes(myPath), Nothing, False))
            Next
        End If
        ' The body type follows IsHtml, and saveToSentItems asks the service to keep a copy in the
        ' sender's sent mail.
        Dim myRequest As New JObject From {
            {"message", New JObject From {
                {"subject", paramMessage.Subject},
                {"body", New JObject From {{"contentType", If(paramMessage.IsHtml, "HTML", "Text")}, {"content", paramMessage.Body}}},
                {"toRecipients", DoServiceRecipients(paramMessage.ToAddresses)},
                {"ccRecipients", DoServiceRecipients(paramMessage.CcAddresses)},
                {"bccRecipients", DoServiceRecipients(paramMessage.BccAddresses)},
                {"attachments", myAttachments}}},
            {"saveToSentItems", True}}

        ' Every try signs in again with the application's own ID and secret before it posts.
        Return Await DoWithRetryAsync(Async Function(paramAttempt As Integer) As Task
                                          Dim myForm As New Dictionary(Of String, String) From {
                                              {"client_id", paramClient.ClientID},
                                              {"client_secret", paramClient.ClientSecret_Decrypted},
                                              {"grant_type", "client_credentials"},
                                              {"scope", ServiceScope}}
                                          Dim myReply As JObject = Await DoRequestTokenAsync(paramClient.TenantID, myForm, paramCancellationToken)
                                          DoTelemetry(paramTelemetry, "TokenAcquired", paramAttempt, String.Empty)

                                          Using myClient As New HttpClient
                                              ' The sender address is escaped into the path, so
                                              ' characters that mean something in a URL stay part
                                              ' of the address.
                                              Dim myPost As New HttpRequestMessage(HttpMethod.Post, String.Format(ServiceSendMailUrl, Uri.EscapeDataString(paramMessage.FromAddress)))
                                              myPost.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", CStr(myReply("access_token")))
                                              myPost.Content = New StringContent(myRequest.ToString(Newtonsoft.Json.Formatting.None), Text.Encoding.UTF8, "application/json")
                                              Dim myResponse As HttpResponseMessage = Await myClient.SendAsync(myPost, paramCancellationToken.GetValueOrDefault)
                                              ' A refused post throws with the status code and the
                                              ' service's reply text, which the retry loop records
                                              ' as the failure message.
                                              If Not myResponse.IsSuccessStatusCode Then
                                                  Throw New Exception(String.Format("The mail service refused the message ({0}): {1}", CInt(myResponse.StatusCode), Await myResponse.Content.ReadAsStringAsync()))
                                              End If
                                          End Using
                                      End Function, paramMaxAttempts, paramRetryDelayMilliseconds, paramTelemetry, paramCancellationToken)
    End Function

    ''' <summary>
    ''' The embedded images of an exported HTML body as inline attachments, under their content IDs.
    ''' </summary>
    Public Shared Function ExportInlineImagesToSmartAttachments(ByVal paramEmbeddedAttachments As List(Of SmartAttachementInfo)) As List(Of SmartEmailAttachment)
        ' A seekable stream is rewound first, so the whole image is copied even if the stream was
        ' read before; a stream that cannot seek is copied from where it stands. The content ID is
        ' also used as the file name.
        Dim myResult As New List(Of SmartEmailAttachment)
        For Each myInfo As SmartAttachementInfo In paramEmbeddedAttachments
            Using myBytes As New IO.MemoryStream
                If myInfo.Stream.CanSeek Then myInfo.Stream.Position = 0
                myInfo.Stream.CopyTo(myBytes)
                myResult.Add(New SmartEmailAttachment With {.FileName = myInfo.ContentId, .ContentType = myInfo.MimeType, .ContentBytes = myBytes.ToArray, .ContentId = myInfo.ContentId, .IsInline = True})
            End Using
        Next
        Return myResult
    End Function

    ''' <summary>
    ''' Runs paramSend up to paramMaxAttempts times (at least once), pausing paramRetryDelay times
    ''' the attempt number between tries. The last error becomes the failed result's message.
    ''' </summary>
    Private Async Function DoWithRetryAsync(ByVal paramSend As Func(Of Integer, Task), ByVal paramMaxAttempts As Integer, ByVal paramRetryDelay As Integer,
                                            ByVal paramTelemetry As Action(Of TelemetryEvent), ByVal paramCancellationToken As CancellationToken?) As Task(Of SendEmailResult)
        Dim myLastError As String = String.Empty
        ' With paramMaxAttempts 3 and a delay of 1000: try 1 fails and waits 1000 ms, try 2 fails
        ' and waits 2000 ms, try 3 fails with no wait, and the result carries try 3's message. A
        ' count of 0 or less still makes one try.
        For myAttempt As Integer = 1 To Math.Max(1, paramMaxAttempts)
            Try
                DoTelemetry(paramTelemetry, "SendStarted", myAttempt, String.Empty)
                Await paramSend(myAttempt)
                DoTelemetry(paramTelemetry, "SendSucceeded", myAttempt, String.Empty)
                Return New SendEmailResult With {.Success = True}
            Catch ex As Exception
                ' Any exception from a try is caught here, a canceled request included, and only
                ' its message is kept.
                myLastError = ex.Message
                DoTelemetry(paramTelemetry, "SendFailed", myAttempt, ex.Message)
            End Try
            ' A requested cancellation stops further tries after a failed one; the failed result
            ' then carries that try's error.
            If paramCancellationToken.GetValueOrDefault.IsCancellationRequested Then Exit For
            ' No pause follows the last try. The pause grows with the attempt number, and the
            ' cancellation token does not cut it short.
            If myAttempt < paramMaxAttempts Then Await Task.Delay(paramRetryDelay * myAttempt)
        Next
        Return New SendEmailResult With {.Success = False, .ErrorMessage = myLastError}
    End Function

    ''' <summary>
    ''' Posts a token request to the tenant's sign-in endpoint and gives back its JSON reply; a
    ''' refusal throws with the server's error description.
    ''' </summary>
    Private Shared Async Function DoRequestTokenAsync(ByVal paramTenant As String, ByVal paramForm As Dictionary(Of String, String), ByVal paramCancellationToken As CancellationToken?) As Task(Of JObject)
        Using myClient As New HttpClient
            ' The cancellation token, or an empty token when Nothing was passed, goes to the post
            ' so that a cancel stops the sign-in.
            Dim myResponse As HttpResponseMessage = Await myClient.PostAsync(String.Format(TokenUrl, paramTenant), New FormUrlEncodedContent(paramForm), paramCancellationToken.GetValueOrDefault)
            ' The body is parsed before the status is checked, so a reply that is not JSON throws
            ' a parse error instead of the sign-in message.
            Dim myReply As JObject = JObject.Parse(Await myResponse.Content.ReadAsStringAsync())
            ' A success status with no access_token is also treated as a refusal; the message uses
            ' error_description and falls back to error.
            If Not myResponse.IsSuccessStatusCode OrElse myReply("access_token") Is Nothing Then
                Throw New Exception(String.Format("Sign-in failed ({0}): {1}", CInt(myResponse.StatusCode), If(CStr(myReply("error_description")), CStr(myReply("error")))))
            End If
            Return myReply
        End Using
    End Function

    ''' <summary>
    ''' Blank entries are skipped and the rest trimmed; a Nothing array gives an empty JSON array,
    ''' so the request always has all three recipient lists.
    ''' </summary>
    Private Shared Function DoServiceRecipients(ByVal paramAddresses As String()) As JArray
        Dim myResult As New JArray
        If paramAddresses IsNot Nothing Then
            For Each myAddress As String In paramAddresses
                If Not String.IsNullOrWhiteSpace(myAddress) Then myResult.Add(New JObject From {{"emailAddress", New JObject From {{"address", myAddress.Trim}}}})
            Next
        End If
        Return myResult
    End Function

    ''' <summary>
    ''' Builds one service file attachment with its bytes as Base64; contentId is added only when
    ''' present, so file attachments go without one.
    ''' </summary>
    Private Shared Function DoServiceAttachment(ByVal paramName As String, ByVal paramContentType As String, ByVal paramBytes As Byte(), ByVal paramContentId As String, ByVal paramIsInline As Boolean) As JObject
        Dim myResult As New JObject From {
            {"@odata.type", "#microsoft.graph.fileAttachment"},
            {"name", paramName},
            {"contentType", paramContentType},
            {"contentBytes", Convert.ToBase64String(paramBytes)},
            {"isInline", paramIsInline}}
        If Not String.IsNullOrEmpty(paramContentId) Then myResult.Add("contentId", paramContentId)
        Return myResult
    End Function

    Private Shared Sub DoTelemetry(ByVal paramTelemetry As Action(Of TelemetryEvent), ByVal paramEventName As String, ByVal paramAttempt As Integer, ByVal paramMessage As String)
        ' When no callback is given, telemetry is skipped.
        If paramTelemetry IsNot Nothing Then paramTelemetry(New TelemetryEvent With {.EventName = paramEventName, .Attempt = paramAttempt, .Message = paramMessage})
    End Sub

End Class

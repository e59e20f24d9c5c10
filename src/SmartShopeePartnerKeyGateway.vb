' Fetches a partner ID, partner key, revision and refresh time from an HTTPS gateway, and reports
' the outcome, failures included, through a SmartShopeePartnerKeyResult instead of throwing. Fetch
' first checks configuration with TryBuildRequestUri and IsValidTokenFormat. Then ProbeConnect
' tries a bare TCP connection within a short limit. After that, one bearer-authenticated GET runs
' within what remains of the overall time budget. A 200 reply goes to ParseSuccessBody, which
' accepts only a flat JSON object whose required string fields pass strict format checks and whose
' two refresh times agree; each failed check goes through Reject.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Public NotInheritable Class SmartShopeePartnerKeyGateway

    Public Const SOURCE_SEP As String = "SEP"
    Public Const SOURCE_SSSOP As String = "SSSOP"

    Public Const DEFAULT_BASE_URL As String = "https://partnerkey-gateway.example"
    Public Const PARTNER_KEY_PATH As String = "/api/dynamod/shopee/partner-key"

    Public Const ENVIRONMENT_PRODUCTION As String = "production"
    Public Const ENVIRONMENT_SANDBOX As String = "sandbox"

    Public Const TOKEN_NOT_ACCEPTED_MESSAGE As String = "Smart partner key: token not accepted, contact Smart support"

    ''' <summary>
    ''' A fixed wait given to callers on any 429, whatever headers the reply carries.
    ''' </summary>
    Public Const RATE_LIMIT_RETRY_SECONDS As Integer = 60
    ''' <summary>
    ''' CONNECT_TIMEOUT_MS bounds only the TCP probe. TOTAL_TIMEOUT_MS is the budget for the whole
    ''' Fetch, and the probe's elapsed time is subtracted from it before the HTTP request.
    ''' </summary>
    Public Const CONNECT_TIMEOUT_MS As Integer = 3000
    Public Const TOTAL_TIMEOUT_MS As Integer = 10000
    ''' <summary>
    ''' Upper bounds checked alongside IsVisibleAscii; a value over these lengths is refused, not
    ''' truncated.
    ''' </summary>
    Public Const MAX_TOKEN_LENGTH As Integer = 500
    Public Const MAX_PARTNER_KEY_LENGTH As Integer = 300

    Private Const MAX_PARTNER_ID_LENGTH As Integer = 7
    Private Const MAX_REVISION_LENGTH As Integer = 100
    ''' <summary>
    ''' Used as HttpClient's buffer limit, so a larger body fails to read and Fetch reports it as
    ''' NetworkError.
    ''' </summary>
    Private Const MAX_RESPONSE_BYTES As Integer = 64 * 1024

    ''' <summary>
    ''' The exact format required for refresh_after_at_malaysia, with no fraction and no offset.
    ''' </summary>
    Private Const MALAYSIA_WALL_CLOCK_FORMAT As String = "yyyy-MM-dd'T'HH:mm:ss"

    ''' <summary>
    ''' A fixed +08:00 offset with no daylight saving, used to turn the UTC refresh instant into the
    ''' wall clock the body must also carry.
    ''' </summary>
    Private Shared ReadOnly MALAYSIA_OFFSET As TimeSpan = TimeSpan.FromHours(8)

    ''' <summary>
    ''' The only properties ParseSuccessBody reads. Any other property is skipped, and each of these
    ''' must appear exactly once as a JSON string.
    ''' </summary>
    Private Shared ReadOnly REQUIRED_FIELDS() As String = {
        "environment",
        "partner_id",
        "partner_key",
        "refresh_after_at",
        "refresh_after_at_malaysia",
        "revision"}

    ''' <summary>
    ''' A pre-check for TryParseInstant. It requires seconds, an optional 1 to 7 digit fraction
    ''' (tick precision) and either Z or a ±hh:mm offset; \z rather than $ stops a trailing newline
    ''' from matching.
    ''' </summary>
    Private Shared ReadOnly ISO_INSTANT_PATTERN As New Regex(
        "^[0-9]{4}-[0-9]{2}-[0-9]{2}T[0-9]{2}:[0-9]{2}:[0-9]{2}(\.[0-9]{1,7})?(Z|[+-][0-9]{2}:[0-9]{2})\z",
        RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Every member is Shared, and the private constructor prevents instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The returned text is both sent as the environment query value and compared,
    ''' case-sensitively, with the reply's environment field.
    ''' </summary>
    Public Shared Function EnvironmentName(ByVal paramIsSandbox As Boolean) As String
        If paramIsSandbox Then
            Return ENVIRONMENT_SANDBOX
        End If
        Return ENVIRONMENT_PRODUCTION
    End Function

    ''' <summary>
    ''' Null, empty, over-long, or any character outside '!'..'~' (spaces, controls, non-ASCII)
    ''' fails. The token goes verbatim into the Authorization header.
    ''' </summary>
    Public Shared Function IsValidTokenFormat(ByVal paramToken As String) As Boolean
        If String.IsNullOrEmpty(paramToken) Then
            Return False
        End If
        If paramToken.Length > MAX_TOKEN_LENGTH Then
            Return False
        End If
        Return IsVisibleAscii(paramToken)
    End Function

    ''' <summary>
    ''' Returns False with a readable reason instead of throwing, and paramRequestUri stays Nothing
    ''' whenever the result is False.
    ''' </summary>
    Public Shared Function TryBuildRequestUri(ByVal paramBaseUrl As String,
                                              ByVal paramEnvironment As String,
                                              ByRef paramRequestUri As Uri,
                                              ByRef paramReason As String) As Boolean
        paramRequestUri = Nothing
        paramReason = String.Empty

        ' Null or blank input falls back to DEFAULT_BASE_URL, so only a non-blank base can be
        ' rejected.
        Dim vBase As String = If(paramBaseUrl, String.Empty).Trim()
        If vBase = String.Empty Then
            vBase = DEFAULT_BASE_URL
        End If

        Dim vBaseUri As Uri = Nothing
        If Not Uri.TryCreate(vBase, UriKind.Absolute, vBaseUri) Then
            paramReason = "the gateway URL is not a valid URL"
            Return False
        End If
        ' Only https passes, so the bearer token Fetch attaches goes out over TLS.
        If vBaseUri.Scheme <> Uri.UriSchemeHttps Then
            paramReason = "the gateway URL must start with https://"
            Return False
        End If
        If vBaseUri.Query <> String.Empty OrElse
           vBaseUri.Fragment <> String.Empty OrElse
           vBaseUri.UserInfo <> String.Empty Then
            paramReason = "the gateway URL must not contain a query, a fragment or a user name"
            Return False
        End If

        Dim vPath As String = vBaseUri.AbsolutePath.TrimEnd("/"c) & PARTNER_KEY_PATH

        paramRequestUri = New Uri(
            vBaseUri.GetLeftPart(UriPartial.Authority) &
            vPath &
            "?environment=" & paramEnvironment)
        Return True
    End Function

    ''' <summary>
    ''' Blocks on the async HTTP calls, so it is synchronous. Outcome, Detail, StatusCode and
    ''' DurationMs on the returned result describe what happened.
    ''' </summary>
    Public Shared Function Fetch(ByVal paramBaseUrl As String,
                                 ByVal paramToken As String,
                                 ByVal paramIsSandbox As Boolean) As SmartShopeePartnerKeyResult
        Dim vResult As New SmartShopeePartnerKeyResult()
        ' Set before any check, so even a NotConfigured result names the environment.
        vResult.Environment = EnvironmentName(paramIsSandbox)

        ' Started before the checks, so DurationMs covers every path and the probe's time can be
        ' deducted from the HTTP budget.
        Dim vStopwatch As Stopwatch = Stopwatch.StartNew()
        Try
            Dim vRequestUri As Uri = Nothing
            Dim vReason As String = String.Empty
            If Not TryBuildRequestUri(paramBaseUrl, vResult.Environment, vRequestUri, vReason) Then
                vResult.Outcome = SmartShopeePartnerKeyOutcome.NotConfigured
                vResult.Detail = vReason
                Return vResult
            End If

            ' Null or empty is tested apart from the format check only to give a more specific
            ' Detail.
            If String.IsNullOrEmpty(paramToken) Then
                vResult.Outcome = SmartShopeePartnerKeyOutcome.NotConfigured
                vResult.Detail = "the gateway token is not set"
                Return vResult
            End If
            If Not IsValidTokenFormat(paramToken) Then
                vResult.Outcome = SmartShopeePartnerKeyOutcome.NotConfigured
                vResult.Detail = "the gateway token is not in the expected format (1 to " & MAX_TOKEN_LENGTH.ToString() & " visible ASCII characters, no spaces)"
                Return vResult
            End If

            ' Adds TLS 1.2 to the process-wide protocol set and keeps the flags already on, so
            ' this affects other ServicePointManager-based requests in the process.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12

            ' A failed or slow TCP connect returns NetworkError before the token is ever sent.
            Dim vConnectError As String = ProbeConnect(vRequestUri)
            If vConnectError IsNot Nothing Then
                vResult.Outcome = SmartShopeePartnerKeyOutcome.NetworkError
                vResult.Detail = vConnectError
                Return vResult
            End If

            ' The remaining budget, with a one-second floor. A 2500 ms probe leaves 7500 ms, while
            ' 9800 ms elapsed gives Max(1000, 200) = 1000 ms.
            Dim vTimeoutMs As Integer = Math.Max(1000, TOTAL_TIMEOUT_MS - CInt(vStopwatch.ElapsedMilliseconds))
            Using vHandler As New HttpClientHandler()
                ' A 3xx reply is not followed and ends up as UnexpectedStatus.
                vHandler.AllowAutoRedirect = False
                vHandler.UseCookies = False
                ' The server certificate is accepted only when the platform's own validation
                ' reported no policy errors.
                vHandler.ServerCertificateCustomValidationCallback =
                    Function(message As HttpRequestMessage, certificate As X509Certificate2, chain As X509Chain, errors As SslPolicyErrors) errors = SslPolicyErrors.None
                Using vClient As New HttpClient(vHandler)
                    vClient.Timeout = TimeSpan.FromMilliseconds(vTimeoutMs)
                    vClient.MaxResponseContentBufferSize = MAX_RESPONSE_BYTES

                    Using vRequest As New HttpRequestMessage(HttpMethod.Get, vRequestUri)
                        vRequest.Headers.Authorization = New AuthenticationHeaderValue("Bearer", paramToken)
                        vRequest.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

                        Using vReply As HttpResponseMessage = vClient.SendAsync(vRequest).GetAwaiter().GetResult()
                            vResult.StatusCode = CInt(vReply.StatusCode)

                            Select Case vResult.StatusCode
                                Case 200
                                    ' The Boolean result is not needed, because ParseSuccessBody
                                    ' writes Outcome and Detail on the same result.
                                    ParseSuccessBody(vReply.Content.ReadAsStringAsync().GetAwaiter().GetResult(),
                                                     vResult.Environment,
                                                     vResult)
                                ' The non-200 branches leave Detail empty, so callers get only
                                ' Outcome and StatusCode.
                                Case 401, 403
                                    vResult.Outcome = SmartShopeePartnerKeyOutcome.TokenNotAccepted
                                Case 422
                                    vResult.Outcome = SmartShopeePartnerKeyOutcome.RequestRejected
                                Case 429
                                    vResult.Outcome = SmartShopeePartnerKeyOutcome.RateLimited
                                    vResult.RetryAfterSeconds = RATE_LIMIT_RETRY_SECONDS
                                Case 503
                                    vResult.Outcome = SmartShopeePartnerKeyOutcome.GatewayNotReady
                                Case Else
                                    vResult.Outcome = SmartShopeePartnerKeyOutcome.UnexpectedStatus
                            End Select
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As TaskCanceledException
            ' HttpClient reports its own Timeout this way. The message names the total budget,
            ' although the limit actually applied was the remaining time computed above.
            vResult.Outcome = SmartShopeePartnerKeyOutcome.NetworkError
            vResult.Detail = "no reply within " & (TOTAL_TIMEOUT_MS \ 1000).ToString() & " s"
        Catch ex As HttpRequestException
            vResult.Outcome = SmartShopeePartnerKeyOutcome.NetworkError
            vResult.Detail = DescribeHttpFailure(ex)
        Catch ex As Exception
            vResult.Outcome = SmartShopeePartnerKeyOutcome.NetworkError
            vResult.Detail = "request failed (" & ex.GetType().Name & ")"
        Finally
            ' Also runs on the early Returns inside Try, so DurationMs is filled on every path.
            vStopwatch.Stop()
            vResult.DurationMs = vStopwatch.ElapsedMilliseconds
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Reads the JSON token by token instead of deserialising it, which lets it reject duplicates,
    ''' nesting and trailing content. It fills paramResult only when every check passes, and
    ''' otherwise returns False through Reject at the first failure.
    ''' </summary>
    Public Shared Function ParseSuccessBody(ByVal paramJson As String,
                                             ByVal paramExpectedEnvironment As String,
                                             ByVal paramResult As SmartShopeePartnerKeyResult) As Boolean
        Dim vFields As New Dictionary(Of String, String)(StringComparer.Ordinal)

        Try
            Using vReader As New JsonTextReader(New StringReader(If(paramJson, String.Empty)))
                ' Without this, Json.NET would turn the ISO timestamps into Date tokens, which
                ' would fail the String check below and lose their exact text.
                vReader.DateParseHandling = DateParseHandling.None

                If Not vReader.Read() OrElse vReader.TokenType <> JsonToken.StartObject Then
                    Return Reject(paramResult, "the body is not a JSON object")
                End If

                ' Each pass starts just after a value (or the opening brace) and consumes one
                ' property name and its whole value.
                Do
                    If Not vReader.Read() Then
                        Return Reject(paramResult, "the body is truncated")
                    End If
                    If vReader.TokenType = JsonToken.EndObject Then
                        Exit Do
                    End If
                    If vReader.TokenType <> JsonToken.PropertyName Then
                        Return Reject(paramResult, "the body is not a flat JSON object")
                    End If

                    Dim vName As String = CStr(vReader.Value)
                    If Not vReader.Read() Then
                        Return Reject(paramResult, "the body is truncated")
                    End If

                    If Array.IndexOf(REQUIRED_FIELDS, vName) < 0 Then
                        ' Skip consumes the entire value, nested objects or arrays included, so
                        ' unknown properties of any shape are tolerated.
                        vReader.Skip()
                        Continue Do
                    End If

                    ' The duplicate check runs before the type check, so a second occurrence is
                    ' rejected even when both are strings.
                    If vFields.ContainsKey(vName) Then
                        Return Reject(paramResult, vName & " appears more than once")
                    End If
                    If vReader.TokenType <> JsonToken.String Then
                        Return Reject(paramResult, vName & " is not a string")
                    End If
                    vFields.Add(vName, CStr(vReader.Value))
                Loop

                ' Any further token, such as a second object, rejects the body; trailing
                ' whitespace alone yields no token.
                If vReader.Read() Then
                    Return Reject(paramResult, "unexpected content after the JSON object")
                End If
            End Using
        Catch ex As JsonException
            ' Malformed syntax surfaces as JsonReaderException, which derives from JsonException.
            Return Reject(paramResult, "the body is not valid JSON")
        End Try

        ' Checked only after the whole object is read, so the first missing name in
        ' REQUIRED_FIELDS order is reported.
        For Each vName As String In REQUIRED_FIELDS
            If Not vFields.ContainsKey(vName) Then
                Return Reject(paramResult, vName & " is missing")
            End If
        Next

        If Not String.Equals(vFields("environment"), paramExpectedEnvironment, StringComparison.Ordinal) Then
            Return Reject(paramResult, "environment does not match the request")
        End If

        Dim vPartnerID As String = vFields("partner_id")
        ' ASCII digits only, so a sign, spaces or non-ASCII digits fail.
        If vPartnerID.Length < 1 OrElse vPartnerID.Length > MAX_PARTNER_ID_LENGTH OrElse Not IsAsciiDigits(vPartnerID) Then
            Return Reject(paramResult, "partner_id is not 1 to " & MAX_PARTNER_ID_LENGTH.ToString() & " digits")
        End If

        Dim vPartnerKey As String = vFields("partner_key")
        If vPartnerKey.Length < 1 OrElse vPartnerKey.Length > MAX_PARTNER_KEY_LENGTH OrElse Not IsVisibleAscii(vPartnerKey) Then
            Return Reject(paramResult, "partner_key is empty, longer than " & MAX_PARTNER_KEY_LENGTH.ToString() & " characters or has spaces or control characters")
        End If

        Dim vUtcInstant As DateTimeOffset
        If Not TryParseInstant(vFields("refresh_after_at"), vUtcInstant) Then
            Return Reject(paramResult, "refresh_after_at is not an ISO 8601 time with an offset")
        End If
        ' Bounded on the UTC year, so shifting to +08:00 below cannot leave DateTime's range.
        If vUtcInstant.UtcDateTime.Year < 2000 OrElse vUtcInstant.UtcDateTime.Year > 9000 Then
            Return Reject(paramResult, "refresh_after_at is out of range")
        End If

        Dim vMalaysiaWallClock As DateTime
        If Not DateTime.TryParseExact(vFields("refresh_after_at_malaysia"),
                                      MALAYSIA_WALL_CLOCK_FORMAT,
                                      Globalization.CultureInfo.InvariantCulture,
                                      Globalization.DateTimeStyles.None,
                                      vMalaysiaWallClock) Then
            Return Reject(paramResult, "refresh_after_at_malaysia is not yyyy-MM-ddTHH:mm:ss")
        End If

        ' For example, 23:30:00.5Z becomes 07:30:00.5 on the following day at +08:00.
        Dim vMalaysiaInstant As DateTime = vUtcInstant.ToOffset(MALAYSIA_OFFSET).DateTime
        ' Drops the sub-second part so it can equal the fraction-less wall clock: 07:30:00.5
        ' becomes 07:30:00.
        vMalaysiaInstant = vMalaysiaInstant.AddTicks(-(vMalaysiaInstant.Ticks Mod TimeSpan.TicksPerSecond))
        ' DateTime.Equals compares ticks only and ignores Kind.
        If Not DateTime.Equals(vMalaysiaInstant, vMalaysiaWallClock) Then
            Return Reject(paramResult, "refresh_after_at and refresh_after_at_malaysia are not the same instant")
        End If

        Dim vRevision As String = vFields("revision")
        If vRevision.Length < 1 OrElse vRevision.Length > MAX_REVISION_LENGTH OrElse Not IsVisibleAscii(vRevision) Then
            Return Reject(paramResult, "revision is empty, too long or not printable")
        End If

        paramResult.PartnerID = vPartnerID
        paramResult.PartnerKey = vPartnerKey
        ' ExpireTime holds the Malaysia wall clock, not the UTC instant, marked Unspecified.
        paramResult.ExpireTime = DateTime.SpecifyKind(vMalaysiaWallClock, DateTimeKind.Unspecified)
        paramResult.Revision = vRevision
        paramResult.Outcome = SmartShopeePartnerKeyOutcome.Success

        Return True
    End Function

    ''' <summary>
    ''' Marks the result InvalidResponse and blanks the identifiers. It always returns False, so
    ''' callers can write Return Reject(...).
    ''' </summary>
    Private Shared Function Reject(ByVal paramResult As SmartShopeePartnerKeyResult,
                                   ByVal paramReason As String) As Boolean
        paramResult.Outcome = SmartShopeePartnerKeyOutcome.InvalidResponse
        paramResult.Detail = paramReason
        paramResult.PartnerID = String.Empty
        paramResult.PartnerKey = String.Empty
        paramResult.Revision = String.Empty
        Return False
    End Function

    Private Shared Function IsAsciiDigits(ByVal paramText As String) As Boolean
        For Each vChar As Char In paramText
            If vChar < "0"c OrElse vChar > "9"c Then
                Return False
            End If
        Next
        ' Empty input returns False, unlike IsVisibleAscii.
        Return paramText.Length > 0
    End Function

    ''' <summary>
    ''' '!' through '~' is every printable ASCII character except space. An empty string returns
    ''' True, so callers check length themselves.
    ''' </summary>
    Private Shared Function IsVisibleAscii(ByVal paramText As String) As Boolean
        For Each vChar As Char In paramText
            If vChar < "!"c OrElse vChar > "~"c Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Shared Function TryParseInstant(ByVal paramText As String,
                                            ByRef paramValue As DateTimeOffset) As Boolean
        If Not ISO_INSTANT_PATTERN.IsMatch(paramText) Then
            Return False
        End If

        Dim vNormalised As String = paramText
        ' The zzz specifier below needs a numeric offset, so a trailing Z is rewritten as +00:00.
        If vNormalised.EndsWith("Z", StringComparison.Ordinal) Then
            vNormalised = vNormalised.Substring(0, vNormalised.Length - 1) & "+00:00"
        End If

        ' FFFFFFF accepts the regex's 1 to 7 fraction digits, and the first format covers none.
        ' Impossible values the regex lets through, such as month 13, make this return False.
        Return DateTimeOffset.TryParseExact(
            vNormalised,
            New String() {"yyyy-MM-dd'T'HH:mm:sszzz",
                          "yyyy-MM-dd'T'HH:mm:ss.FFFFFFFzzz"},
            Globalization.CultureInfo.InvariantCulture,
            Globalization.DateTimeStyles.None,
            paramValue)
    End Function

    ''' <summary>
    ''' Returns Nothing when a TCP connection succeeds within CONNECT_TIMEOUT_MS, otherwise a short
    ''' reason. It only opens and closes a socket, with no TLS or HTTP.
    ''' </summary>
    Private Shared Function ProbeConnect(ByVal paramRequestUri As Uri) As String
        Dim vTarget As Uri = paramRequestUri
        Try
            ' When the default proxy applies to this URI, the proxy's host and port are probed
            ' instead of the gateway's.
            Dim vDefaultProxy As IWebProxy = WebRequest.DefaultWebProxy
            If vDefaultProxy IsNot Nothing AndAlso Not vDefaultProxy.IsBypassed(paramRequestUri) Then
                Dim vProxyUri As Uri = vDefaultProxy.GetProxy(paramRequestUri)
                If vProxyUri IsNot Nothing Then
                    vTarget = vProxyUri
                End If
            End If
        Catch ex As Exception
            ' Any failure while looking up the proxy falls back to probing the gateway directly.
            vTarget = paramRequestUri
        End Try

        Dim vClient As New TcpClient()
        Try
            Dim vConnectTask As Task = vClient.ConnectAsync(vTarget.DnsSafeHost, vTarget.Port)
            ' Wait throws AggregateException if the connect faults first, which is handled below.
            If Not vConnectTask.Wait(CONNECT_TIMEOUT_MS) Then
                ' Reading t.Exception marks a later fault of the abandoned connect as observed.
                vConnectTask.ContinueWith(Sub(t As Task)
                                              Dim vIgnored As Exception = t.Exception
                                          End Sub,
                                          TaskContinuationOptions.OnlyOnFaulted)
                Return "no connection within " & (CONNECT_TIMEOUT_MS \ 1000).ToString() & " s"
            End If
            Return Nothing
        Catch ex As AggregateException
            Return DescribeSocketFailure(ex.GetBaseException())
        Catch ex As Exception
            Return DescribeSocketFailure(ex)
        Finally
            ' Closing also abandons a connect still pending after the timeout.
            vClient.Close()
        End Try
    End Function

    ''' <summary>
    ''' Maps common socket error codes to short messages; any other exception reports only its type
    ''' name.
    ''' </summary>
    Private Shared Function DescribeSocketFailure(ByVal paramException As Exception) As String
        Dim vSocketException As SocketException = TryCast(paramException, SocketException)
        If vSocketException Is Nothing Then
            Return "cannot connect (" & paramException.GetType().Name & ")"
        End If
        Select Case vSocketException.SocketErrorCode
            Case SocketError.HostNotFound, SocketError.TryAgain, SocketError.NoData
                Return "cannot resolve the host name"
            Case SocketError.ConnectionRefused
                Return "connection refused"
            Case SocketError.TimedOut
                Return "connection timed out"
            Case SocketError.NetworkDown, SocketError.NetworkUnreachable, SocketError.HostUnreachable
                Return "network unreachable"
            Case Else
                Return "cannot connect (" & vSocketException.SocketErrorCode.ToString() & ")"
        End Select
    End Function

    ''' <summary>
    ''' Only a WebException inside the HttpRequestException is decoded; any other inner exception
    ''' gives the plain "request failed".
    ''' </summary>
    Private Shared Function DescribeHttpFailure(ByVal paramException As HttpRequestException) As String
        Dim vWebException As WebException = TryCast(paramException.InnerException, WebException)
        If vWebException Is Nothing Then
            Return "request failed"
        End If
        Select Case vWebException.Status
            Case WebExceptionStatus.NameResolutionFailure
                Return "cannot resolve the host name"
            Case WebExceptionStatus.ProxyNameResolutionFailure
                Return "cannot resolve the proxy host name"
            Case WebExceptionStatus.ConnectFailure
                Return "cannot connect"
            Case WebExceptionStatus.TrustFailure
                Return "the gateway's TLS certificate is not trusted"
            Case WebExceptionStatus.SecureChannelFailure
                Return "TLS handshake failed"
            Case WebExceptionStatus.Timeout
                Return "timed out"
            Case WebExceptionStatus.ReceiveFailure, WebExceptionStatus.SendFailure, WebExceptionStatus.ConnectionClosed, WebExceptionStatus.KeepAliveFailure
                Return "the connection was closed"
            Case Else
                Return "request failed (" & vWebException.Status.ToString() & ")"
        End Select
    End Function

End Class

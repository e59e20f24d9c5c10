Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Shopify
	''' <summary>
	''' The Shopify GraphQL data-transport layer. It holds one store's configuration, posts a
	''' GraphQL request to the store's Admin API endpoint with the store's own access token,
	''' classifies the outcome, parses the response into a
	''' <see cref="Newtonsoft.Json.Linq.JObject"/>, records the debug fields, handles throttling
	''' and raises the API-version mismatch alert.
	''' 
	''' Responses are parsed with date parsing switched off (date texts stay strings) and
	''' floating-point numbers read as Decimal. A JSON null is treated like an absent key by the
	''' token helpers, which are the single conversion path from JSON values to CLR values.
	''' </summary>
	Public Class SmartShopifyGraphQLClient


		Public Const DefaultTimeoutMilliseconds As Integer = 30000

		''' <summary>
		''' Throttled responses are retried with exponential backoff up to this many times.
		''' </summary>
		Public Const MaxThrottleRetries As Integer = 5

		Public Const MinimumBackoffMilliseconds As Integer = 1000

		Private ReadOnly FStore As SmartShopifyStore
		Private FAccessToken As String


		Public Property RequestDebugInfo As Shopify_RequestDebugInfo

		''' <summary>
		''' Milliseconds before each request is aborted.
		''' </summary>
		Public Property TimeoutMilliseconds As Integer = DefaultTimeoutMilliseconds

		''' <summary>
		''' Raised once per client when the API version Shopify actually served differs from the
		''' version the store configuration requests (its APIVersion), so the UI/alert layer can
		''' surface a "connector update available" note instead of leaving the drift silent.
		''' </summary>
		Public Event ApiVersionMismatch(requestedVersion As String, servedVersion As String)

		Private FVersionMismatchRaised As Boolean = False


		Shared Sub New()
			'TLS 1.2 is added to the process-global security protocol so it does not depend on
			'the ServicePointManager default.
			ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
		End Sub

		''' <summary>
		''' Binds a client object to a store configuration.
		''' </summary>
		''' <param name="store">The store configuration object, already loaded by the caller. It
		''' carries the Admin API endpoint and the requested API version.</param>
		''' <param name="accessToken">The Admin API access token for this store, supplied by the
		''' caller.</param>
		Public Sub New(store As SmartShopifyStore, accessToken As String)
			FStore = store
			' A null token becomes the empty string, so the header value set in Post is never
			' null.
			FAccessToken = If(accessToken, String.Empty)
			RequestDebugInfo = New Shopify_RequestDebugInfo()
		End Sub

		''' <summary>
		''' Replaces the access token the client sends, e.g. after the merchant reconnects.
		''' </summary>
		Public Sub UpdateAccessToken(accessToken As String)
			FAccessToken = If(accessToken, String.Empty)
		End Sub


		''' <summary>
		''' Posts a GraphQL request to the store's Admin API and returns the response's data
		''' payload. The query text and the variables object are wrapped as
		''' { "query": ..., "variables": ... } and sent as they are.
		'''
		''' A throttled response is recognized by extensions.code = "THROTTLED" in an HTTP 200
		''' errors array and retried with exponential backoff. A response whose errors are
		''' exclusively withheld-customer-data errors yields the partial data instead of throwing;
		''' every other failure is thrown as a ShopifyApiException.
		''' </summary>
		''' <param name="query">The GraphQL query text.</param>
		''' <param name="variables">The variables object, or Nothing for a query that takes none.</param>
		''' <returns>The data payload of the response. Never null.</returns>
		Public Function Execute(query As String, variables As JObject) As JObject
			'The JSON body is built once and reused across throttle retries; it does not change
			'when the request is re-sent.
			Dim reqObj As New JObject
			reqObj("query") = query
			' Without variables, the "variables" key is left out of the body entirely.
			If variables IsNot Nothing Then reqObj("variables") = variables
			Dim requestJson As String = reqObj.ToString(Formatting.None)

			Dim throttleAttempt As Integer = 0

			Do
				Dim responseJson As String = String.Empty
				Dim status As Integer = 0
				Dim servedVer As String = String.Empty

				Try
					responseJson = Post(FStore.GraphQLEndpoint, requestJson, status, servedVer)
				Catch wex As WebException
					'HTTP-level failures return 4xx/5xx bodies that still carry the status and
					'the API-version header - record them, then map the failure.
					Dim hres As HttpWebResponse = TryCast(wex.Response, HttpWebResponse)
					If hres Is Nothing Then
						'A WebException without a response is a transport failure (DNS, refused
						'connection, TLS, timeout), not an HTTP-level error.
						Throw New ShopifyApiException(ShopifyErrorKind.Transport,
							$"Shopify request failed: {wex.Message}", wex)
					End If
					status = hres.StatusCode
					servedVer = If(hres.Headers("X-Shopify-API-Version"), String.Empty)
					responseJson = ReadBody(hres)
					' Recorded before throwing, so the debug fields describe the failed attempt
					' and not the previous one.
					RecordResponse(requestJson, responseJson, status, servedVer)

					' An HTTP 429 is thrown as Throttled without a retry; only the GraphQL-level
					' THROTTLED code inside an HTTP 200 is retried. The version check is also
					' skipped for HTTP failures.
					Throw MapHttpFailure(status, responseJson)
				End Try

				RecordResponse(requestJson, responseJson, status, servedVer)
				CheckServedVersion(servedVer)

				'Parse. A body that is not JSON (a proxy page, a bare gateway error string) is a
				'server-side failure.
				Dim root As JObject
				Try
					' An empty body (including one ReadBody degraded to empty) or a top-level JSON
					' array also fails here and is reported as GRAPHQL_PARSE.
					root = ParseJson(responseJson)
				Catch ex As Exception
					Throw New ShopifyApiException(ShopifyErrorKind.ServerError, "GRAPHQL_PARSE",
						status, "Shopify returned a body that is not JSON.", responseJson)
				End Try

				RecordCost(root)
				' Cleared on every attempt, before the carve-out fills it, so paths from an
				' earlier response never mix with this one.
				RequestDebugInfo.LastWithheldPaths.Clear()

				Dim errors As JArray = TryCast(root("errors"), JArray)
				If errors IsNot Nothing AndAlso errors.Count > 0 Then
					'Withheld-customer-data carve-out: a response whose errors are exclusively
					'the customer-data ACCESS_DENIED errors, WITH data present, hands back the
					'partial data payload. Each error's "path" is recorded.
					Dim data As JObject = TryCast(root("data"), JObject)
					' The check runs before classification, so customer-data ACCESS_DENIED errors
					' never reach the AccessDenied case. A single error of any other kind, such as
					' THROTTLED, makes All false and sends the response down the normal error
					' path. errors.Count > 0 keeps All from being vacuously true.
					If data IsNot Nothing AndAlso errors.All(Function(e) IsWithheldCustomerData(e)) Then
						Dim tok As JToken
						For Each tok In errors
							' The cast cannot fail here: every error passed
							' IsWithheldCustomerData, which requires "path" to be an array of at
							' least three elements.
							RequestDebugInfo.LastWithheldPaths.Add(
									DirectCast(tok("path"), JArray).Select(Function(p) Str(p)).ToArray)
						Next
						Return data
					End If

					' Priority decides the kind when codes mix. For example, errors carrying both
					' ACCESS_DENIED and THROTTLED are retried as THROTTLED, not thrown as
					' AccessDenied.
					Dim errCode As String = ErrorCode(errors)
					Dim msg As String = ErrorMessage(errors)
					Select Case errCode.ToUpper()
						Case "THROTTLED"
							'A throttled request is retried in full, whatever data the response
							'carries alongside the error.
							throttleAttempt += 1
							RequestDebugInfo.ThrottleRetryCount = throttleAttempt
							' Attempts 1 to 5 sleep and re-send, so a sixth consecutive THROTTLED
							' response throws. At most six requests go out per call.
							If throttleAttempt > MaxThrottleRetries Then
								Throw New ShopifyApiException(ShopifyErrorKind.Throttled, errCode,
									status, $"Shopify throttled the request {throttleAttempt} times in a row.", responseJson)
							End If
							Threading.Thread.Sleep(ThrottleWaitMilliseconds(throttleAttempt))
							' The same requestJson is re-posted, so a retry sends exactly the
							' original query and variables.
							Continue Do
						Case "MAX_COST_EXCEEDED"
							Throw New ShopifyApiException(ShopifyErrorKind.QueryTooExpensive,
								errCode, status, msg, responseJson)
						Case "ACCESS_DENIED"
							Throw New ShopifyApiException(ShopifyErrorKind.AccessDenied,
								errCode, status, msg, responseJson)
						Case "SHOP_INACTIVE"
							Throw New ShopifyApiException(ShopifyErrorKind.StoreUnavailable,
								errCode, status, msg, responseJson)
						Case "INTERNAL_SERVER_ERROR"
							Throw New ShopifyApiException(ShopifyErrorKind.ServerError,
								errCode, status, msg, responseJson)
						Case Else
							Throw New ShopifyApiException(ShopifyErrorKind.BadRequest,
								If(errCode = String.Empty, "GRAPHQL", errCode), status, msg, responseJson)
					End Select
				End If

				' Reached when "errors" is absent or an empty array; a response must then carry a
				' data object.
				Dim rootData As JObject = TryCast(root("data"), JObject)
				If rootData Is Nothing Then
					Throw New ShopifyApiException(ShopifyErrorKind.ServerError,
						"NO_DATA", status, "Shopify returned neither data nor errors.", responseJson)
				End If
				Return rootData

			Loop
		End Function

		''' <summary>
		''' Mutations return their business failures inside HTTP 200 as payload.userErrors[],
		''' each with "code", "field" and "message". A successful mutation leaves userErrors empty.
		''' Each entry is returned as (code, message); the field array, when present, is joined
		''' with "." and appended to the message.
		''' </summary>
		Public Shared Function ReadUserErrors(payload As JToken) As List(Of KeyValuePair(Of String, String))
			Dim result As New List(Of KeyValuePair(Of String, String))
			' A null, non-object or userErrors-free payload gives an empty list, the same as a
			' successful mutation.
			If payload Is Nothing OrElse payload.Type <> JTokenType.Object Then Return result
			Dim userErrors As JArray = TryCast(payload("userErrors"), JArray)
			If userErrors Is Nothing Then Return result

			For Each ue As JToken In userErrors
				Dim code As String = Str(ue("code"))
				Dim messageText As String = Str(ue("message"))
				Dim fieldArray As JArray = TryCast(ue("field"), JArray)
				Dim fieldText As String
				If fieldArray IsNot Nothing Then
					' Numeric path elements such as list indexes render as invariant text, for
					' example "lineItems.0.quantity".
					fieldText = String.Join(".", fieldArray.Select(Function(f) Str(f)))
				Else
					fieldText = String.Empty
				End If

				' Only entries with field text are reworded. A code without field text is passed
				' through uncut.
				If fieldText <> String.Empty Then
					'The field name makes the cause of the error findable. A missing code is
					'replaced by "FIELD:" plus the field, and the code is cut to 60 characters.
					messageText = $"{messageText} [field: {fieldText}]"
					If code = String.Empty Then code = $"FIELD:{fieldText}"
					' The 60-character cut applies both to a code Shopify sent and to a
					' synthesized "FIELD:" code.
					If code.Length > 60 Then code = code.Substring(0, 60)
				End If

				result.Add(New KeyValuePair(Of String, String)(code, messageText))
			Next

			Return result
		End Function

		''' <summary>
		''' True only when the entry is an ACCESS_DENIED error (extensions.code) whose path has at
		''' least three elements and contains a customer-data field.
		''' </summary>
		Public Shared Function IsWithheldCustomerData(err As JToken) As Boolean
			If err Is Nothing OrElse err.Type <> JTokenType.Object Then Return False
			If Not String.Equals(Str(err.SelectToken("extensions.code")), "ACCESS_DENIED",
					StringComparison.OrdinalIgnoreCase) Then Return False
			Dim path As JArray = TryCast(err("path"), JArray)
			' A path shorter than three elements is never treated as withheld data, even when it
			' names a customer-data field.
			Return path IsNot Nothing AndAlso path.Count >= 3 AndAlso
					path.Any(Function(p) WithheldCustomerDataFields.Contains(Str(p), StringComparer.OrdinalIgnoreCase))
		End Function

#Region "Error classification and transport"

		Private Shared ReadOnly WithheldCustomerDataFields As String() = {
				"email", "phone", "shippingAddress", "billingAddress", "customer"}

		''' <summary>
		''' The error that wins when a GraphQL errors array carries several distinct codes at once.
		''' </summary>
		Private Shared ReadOnly ErrorCodePriority As String() = {
				"THROTTLED", "MAX_COST_EXCEEDED", "SHOP_INACTIVE", "ACCESS_DENIED", "INTERNAL_SERVER_ERROR"}

		''' <summary>
		''' The code that classifies the whole failure. When the errors array carries several
		''' distinct codes, the one ranked first by ErrorCodePriority names the failure; otherwise
		''' the first code present, or an empty string.
		''' </summary>
		Private Shared Function ErrorCode(errors As JArray) As String
			Dim presentCodes As List(Of String) = errors _
				.Select(Function(e) Str(e.SelectToken("extensions.code"))) _
				.Where(Function(c) c <> String.Empty).ToList()
			For Each code As String In ErrorCodePriority
				' Returns the upper-case constant from the priority list, not the casing found in
				' the response.
				If presentCodes.Contains(code, StringComparer.OrdinalIgnoreCase) Then Return code
			Next
			' Without a ranked code, the first code is returned in its original casing; Execute
			' upper-cases it before matching. An empty result becomes "GRAPHQL" in the BadRequest
			' case.
			Return If(presentCodes.Count > 0, presentCodes(0), String.Empty)
		End Function

		''' <summary>
		''' The failure text a ShopifyApiException carries; each message gets its extensions.code
		''' as a trailing [CODE] and its path, so a multi-code failure shows every problem. A single
		''' error renders as the message alone; several render as a count and a pipe-joined list.
		''' </summary>
		Private Shared Function ErrorMessage(errors As JArray) As String
			Dim messages As New List(Of String)
			For Each e As JToken In errors
				Dim message As String = Str(e("message"))
				Dim code As String = Str(e.SelectToken("extensions.code"))
				If code <> String.Empty Then message &= " [" & code & "]"
				Dim path As JArray = TryCast(e("path"), JArray)
				If path IsNot Nothing AndAlso path.Count > 0 Then _
					message &= " at " & String.Join(".", path.Select(Function(p) Str(p)))
				messages.Add(message)
			Next
			If messages.Count = 1 Then Return messages(0)
			' Two errors render as, for example, "2 GraphQL errors: A [THROTTLED] | B at x.y".
			Return $"{messages.Count} GraphQL errors: {String.Join(" | ", messages)}"
		End Function

		''' <summary>
		''' Sends the request. A successful response returns its body, with status and served API
		''' version in the by-ref parameters; a failure throws WebException.
		''' </summary>
		Private Function Post(url As String, requestJson As String, ByRef status As Integer, ByRef servedVersion As String) As String
			RequestDebugInfo.RequestUrl = url

			Dim req As HttpWebRequest = WebRequest.Create(url)
			req.Method = "POST"
			req.ContentType = "application/json"
			req.Accept = "application/json"
			req.Headers("X-Shopify-Access-Token") = FAccessToken
			req.UserAgent = "GalsaRo Shopify Connector"
			req.Timeout = TimeoutMilliseconds
			' Timeout bounds GetRequestStream and GetResponse; ReadWriteTimeout bounds the stream
			' reads and writes.
			req.ReadWriteTimeout = TimeoutMilliseconds

			Dim requestBody As Byte() = Encoding.UTF8.GetBytes(requestJson)
			' ContentLength must be the UTF-8 byte count, which exceeds the character count when
			' the query contains non-ASCII text.
			req.ContentLength = requestBody.Length
			Using requestStream As Stream = req.GetRequestStream()
				requestStream.Write(requestBody, 0, requestBody.Length)
			End Using

			' GetResponse throws WebException for 4xx and 5xx statuses, which Execute catches to
			' read the error body.
			Using res As HttpWebResponse = req.GetResponse()
				status = res.StatusCode
				servedVersion = If(res.Headers("X-Shopify-API-Version"), String.Empty)
				Return ReadBody(res)
			End Using
		End Function

		''' <summary>
		''' Reads the response body as UTF-8 text. A failed read degrades to an empty body rather
		''' than a crash.
		''' </summary>
		Private Shared Function ReadBody(res As HttpWebResponse) As String
			Try
				Using responseStream As Stream = res.GetResponseStream()
					If responseStream Is Nothing Then Return String.Empty
					Using reader As New StreamReader(responseStream, Encoding.UTF8)
						Return reader.ReadToEnd()
					End Using
				End Using
			Catch ex As Exception
				' An empty body then surfaces in Execute as a parse failure, or as an empty
				' message in MapHttpFailure.
				Return String.Empty
			End Try
		End Function

		''' <summary>
		''' Maps a non-success HTTP status to the appropriate ShopifyApiException. The body may be
		''' JSON, a bare string or empty.
		''' </summary>
		Private Function MapHttpFailure(status As Integer, body As String) As ShopifyApiException
			Dim msg As String = ExtractHttpErrorMessage(body)
			Select Case status
				Case 400
					Return New ShopifyApiException(ShopifyErrorKind.BadRequest, "HTTP_400", status,
						$"Bad request (malformed query or wrong Content-Type): {msg}", body)
				Case 401
					Return New ShopifyApiException(ShopifyErrorKind.Unauthorized, "HTTP_401", status,
						$"Unauthorized - access token invalid, expired or revoked: {msg}", body)
				Case 402
					Return New ShopifyApiException(ShopifyErrorKind.StoreUnavailable, "HTTP_402", status,
						$"Shop frozen - the merchant must settle their Shopify bill: {msg}", body)
				Case 403
					Return New ShopifyApiException(ShopifyErrorKind.StoreUnavailable, "HTTP_403", status,
						$"Forbidden - shop flagged or scope missing: {msg}", body)
				Case 404
					Return New ShopifyApiException(ShopifyErrorKind.StoreUnavailable, "HTTP_404", status,
						$"Shop not found - closed, renamed or wrong domain: {msg}", body)
				Case 423
					Return New ShopifyApiException(ShopifyErrorKind.StoreUnavailable, "HTTP_423", status,
						$"Shop locked - repeatedly exceeded API limits. Stop polling this store: {msg}", body)
				Case 429
					Return New ShopifyApiException(ShopifyErrorKind.Throttled, "HTTP_429", status,
						$"Too many requests: {msg}", body)
				Case Is >= 500
					Return New ShopifyApiException(ShopifyErrorKind.ServerError, "HTTP_" & status, status,
						$"Shopify server error: {msg}", body)
				Case Else
					Return New ShopifyApiException(ShopifyErrorKind.BadRequest, "HTTP_" & status, status,
						$"Unexpected HTTP status: {msg}", body)
			End Select
		End Function

		''' <summary>
		''' The "errors" value of a JSON error body: a string as its text, anything else as
		''' compact JSON. A body without "errors", or one that is not JSON, is returned as it is.
		''' </summary>
		Private Shared Function ExtractHttpErrorMessage(body As String) As String
			If String.IsNullOrWhiteSpace(body) Then Return String.Empty
			Try
				' A body that is valid JSON but not an object throws here too, and the raw body is
				' returned.
				Dim token As JToken = ParseJson(body)("errors")
				If token Is Nothing Then Return body
				If token.Type = JTokenType.String Then Return token.ToString()
				Return token.ToString(Formatting.None)
			Catch ex As Exception
				Return body
			End Try
		End Function

		''' <summary>
		''' Records the request and response of the last attempt in the debug fields.
		''' </summary>
		Private Sub RecordResponse(requestJson As String, responseJson As String, status As Integer, servedVersion As String)
			RequestDebugInfo.LastRequestJson = requestJson
			RequestDebugInfo.LastResponseJson = responseJson
			RequestDebugInfo.LastHttpStatus = status
			RequestDebugInfo.LastServedApiVersion = servedVersion
		End Sub

		''' <summary>
		''' Reads the query cost and throttle status from extensions.cost into the debug fields,
		''' when the response carries them.
		''' </summary>
		Private Sub RecordCost(root As JObject)
			Dim cost As JToken = root.SelectToken("extensions.cost")
			If cost IsNot Nothing Then
				' CInt rounds half to even; an absent cost field records 0.
				RequestDebugInfo.LastRequestedQueryCost = CInt(Dbl(cost("requestedQueryCost")))
				RequestDebugInfo.LastActualQueryCost = CInt(Dbl(cost("actualQueryCost")))
				RequestDebugInfo.LastThrottleMaximumAvailable = Dbl(cost.SelectToken("throttleStatus.maximumAvailable"))
				RequestDebugInfo.LastThrottleCurrentlyAvailable = Dbl(cost.SelectToken("throttleStatus.currentlyAvailable"))
				RequestDebugInfo.LastThrottleRestoreRate = Dbl(cost.SelectToken("throttleStatus.restoreRate"))
			End If
		End Sub

		''' <summary>
		''' The wait before a throttle retry: the time needed to restore the points the request
		''' lacks at the current restore rate (at least the minimum backoff), doubled for each
		''' further attempt and capped at one minute.
		''' </summary>
		Private Function ThrottleWaitMilliseconds(attempt As Integer) As Integer
			' These values come from the throttled response itself, because RecordCost runs before
			' the errors are examined. If that response has no extensions.cost, the values
			' recorded for an earlier response are used.
			Dim deficit As Double = RequestDebugInfo.LastRequestedQueryCost - RequestDebugInfo.LastThrottleCurrentlyAvailable
			Dim rate As Double = RequestDebugInfo.LastThrottleRestoreRate
			Dim seconds As Double = 1
			If rate > 0 AndAlso deficit > 0 Then seconds = Math.Ceiling(deficit / rate)
			' Worked example: requested cost 1000, 200 points available, restore rate 50/s gives
			' Ceiling(800 / 50) = 16 s. Attempt 1 waits 16000 ms, attempt 2 waits 32000 ms, and
			' attempt 3 would be 64000 ms, capped at 60000. With no rate or no deficit the waits
			' are 1000, 2000, 4000, 8000 and 16000 ms.
			Dim wait As Double = Math.Max(MinimumBackoffMilliseconds, seconds * 1000) * (2 ^ (attempt - 1))
			Return CInt(Math.Min(wait, 60 * 1000)) '60 seconds
		End Function

		''' <summary>
		''' Raises ApiVersionMismatch once per client when the version Shopify actually served
		''' differs from the version the store configuration requests.
		''' </summary>
		Private Sub CheckServedVersion(servedVersion As String)
			' An empty served version (header missing) never counts as a mismatch.
			If servedVersion = String.Empty OrElse FVersionMismatchRaised OrElse
					String.Equals(servedVersion, FStore.APIVersion, StringComparison.OrdinalIgnoreCase) Then Return
			' The flag is set before raising, so a handler that calls Execute again cannot raise
			' the event a second time.
			FVersionMismatchRaised = True
			RaiseEvent ApiVersionMismatch(FStore.APIVersion, servedVersion)
		End Sub

		''' <summary>
		''' Parses a JSON object with date parsing switched off and floating-point numbers read
		''' as Decimal.
		''' </summary>
		Friend Shared Function ParseJson(json As String) As JObject
			Using stringReader As New StringReader(If(json, String.Empty))
				Using jsonReader As New JsonTextReader(stringReader)
					' With date parsing off, tokens produced here are never of type Date, so
					' LocalDate's Date branch only serves tokens built by other means.
					jsonReader.DateParseHandling = DateParseHandling.None
					' Decimal keeps the exact digits of numeric money amounts, such as 12.50, that
					' a Double could not represent exactly.
					jsonReader.FloatParseHandling = FloatParseHandling.Decimal
					Return JObject.Load(jsonReader)
				End Using
			End Using
		End Function

#End Region

#Region "Token helpers"

		''' <summary>
		''' The raw scalar text of the value in invariant culture; a non-value token (array,
		''' object) gives its own serialized text.
		''' </summary>
		Private Shared Function Raw(token As JToken) As String
			Dim v As JValue = TryCast(token, JValue)
			' With the invariant culture a decimal renders as "12.5" whatever the machine's
			' locale, which the invariant TryParse calls in the helpers below rely on.
			Return If(v IsNot Nothing, v.ToString(CultureInfo.InvariantCulture), token.ToString())
		End Function

		''' <summary>
		''' The text of a token. An absent key or a JSON null returns the empty string.
		''' </summary>
		Public Shared Function Str(token As JToken) As String
			If token Is Nothing OrElse token.Type = JTokenType.Null Then Return String.Empty
			Return Raw(token)
		End Function

		''' <summary>
		''' The value as a Double; absent, null or unparsable values give 0.
		''' </summary>
		Public Shared Function Dbl(token As JToken) As Double
			If token Is Nothing OrElse token.Type = JTokenType.Null Then Return 0
			Dim d As Double
			' NumberStyles.Any also accepts thousands separators, currency symbols and exponents.
			If Double.TryParse(Raw(token), NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return d
			Return 0
		End Function

		''' <summary>
		''' The value as a Decimal - the money path; absent, null or unparsable values give 0.
		''' </summary>
		Public Shared Function Money(token As JToken) As Decimal
			If token Is Nothing OrElse token.Type = JTokenType.Null Then Return 0
			Dim d As Decimal
			If Decimal.TryParse(Raw(token), NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return d
			Return 0
		End Function

		''' <summary>
		''' The shopMoney.amount of a money bag as a Decimal.
		''' </summary>
		Public Shared Function ShopMoney(moneyBag As JToken) As Decimal
			If moneyBag Is Nothing Then Return 0
			Return Money(moneyBag.SelectToken("shopMoney.amount"))
		End Function

		Public Shared Function Bool(token As JToken) As Boolean
			If token Is Nothing OrElse token.Type = JTokenType.Null Then Return False
			Dim b As Boolean
			' Boolean.TryParse accepts "true"/"True" in any casing; a numeric 1 or 0 gives False.
			If Boolean.TryParse(Raw(token), b) Then Return b
			Return False
		End Function

		''' <summary>
		''' The value as an Int32, rounded from its Double value.
		''' </summary>
		Public Shared Function Int32Of(token As JToken) As Int32
			' CInt rounds half to even (2.5 gives 2, 3.5 gives 4) and throws OverflowException for
			' values outside the Int32 range.
			Return CInt(Dbl(token))
		End Function

		''' <summary>
		''' The value as an Int64, whether it arrives as a JSON number or as a string; absent,
		''' null or unparsable values give 0.
		''' </summary>
		Public Shared Function Int64Of(token As JToken) As Int64
			If token Is Nothing OrElse token.Type = JTokenType.Null Then Return 0
			Dim n As Int64
			' NumberStyles.Integer rejects "12.0" and exponents, giving 0. Going through Double
			' would lose digits above 2^53 (9007199254740992), which Int64 IDs can exceed.
			If Int64.TryParse(Raw(token), NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return n
			Return 0
		End Function

		''' <summary>
		''' The value as a local date and time. Text without an offset is taken as UTC. Absent,
		''' null or unparsable values give 1899-01-01.
		''' </summary>
		Public Shared Function LocalDate(token As JToken) As System.DateTime
			If token Is Nothing OrElse token.Type = JTokenType.Null Then Return New Date(1899, 1, 1)

			If token.Type = JTokenType.Date Then
				'A date token holds either a DateTimeOffset or a DateTime; a DateTime of
				'unspecified kind is taken as UTC.
				Dim v As Object = DirectCast(token, JValue).Value
				If TypeOf v Is DateTimeOffset Then Return DirectCast(v, DateTimeOffset).LocalDateTime
				Dim dt As System.DateTime = Convert.ToDateTime(v, CultureInfo.InvariantCulture)
				If dt.Kind = DateTimeKind.Unspecified Then dt = DateTime.SpecifyKind(dt, DateTimeKind.Utc)
				Return dt.ToLocalTime()
			End If

			'Date text, such as ISO-8601
			Dim dtoText As DateTimeOffset
			' AssumeUniversal applies only to text without an offset; text with an offset keeps
			' its own.
			If DateTimeOffset.TryParse(Raw(token), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, dtoText) Then
				Return dtoText.LocalDateTime
			End If

			Return New Date(1899, 1, 1)
		End Function

		''' <summary>
		''' LocalDate, but Nothing instead of the 1899 default when there is no usable date.
		''' </summary>
		Public Shared Function LocalDateOrNothing(token As JToken) As Nullable(Of System.DateTime)
			If token Is Nothing OrElse token.Type = JTokenType.Null Then Return Nothing
			Dim d As System.DateTime = LocalDate(token)
			' The sentinel is detected by year alone, so a genuine date that falls in 1899 after
			' local conversion also yields Nothing.
			If d.Year = 1899 Then Return Nothing
			Return d
		End Function

#End Region

	End Class

End Namespace

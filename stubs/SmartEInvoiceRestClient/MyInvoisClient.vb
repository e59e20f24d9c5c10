' Stands in for SmartEInvoiceRestClient's MyInvois client: MyInvoisClient logs in to the MyInvois
' (LHDN e-invoice) API with the OAuth2 client-credentials grant, keeps the access token, and sends
' the submission, status, document-details and TIN-validation calls with HttpClient to the base URL
' and endpoints it is given. Each call returns the parsed reply together with its request and
' response for the task log.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json

Namespace Global.SmartEInvoiceRestClient.SmartEInvoiceRestClient

    Public Class MyInvoisEndpoints
        Public Property LoginAsTaxpayerSystemEndpoint As String
        Public Property LoginAsIntermediarySystemEndpoint As String
        Public Property GetAllDocumentTypesEndpoint As String
        Public Property GetDocumentTypeEndpoint As String
        Public Property ValidateTaxpayerTinEndpoint As String
        Public Property SubmitDocumentEndpoint As String
        Public Property GetDocumentEndpoint As String
        Public Property GetSubmissionEndpoint As String
        Public Property GetDocumentDetailsEndpoint As String
        Public Property CancelDocumentEndpoint As String
        Public Property RejectDocumentEndpoint As String
    End Class

    Public Class MyInvoisApiResponse(Of TData, TErr)
        Public Property IsSuccessStatusCode As Boolean
        Public Property StatusCode As Integer
        Public Property Data As TData
        Public Property ErrorResponse As TErr
        Public Property Body As String
        Public Property Headers As String
        Public Property RequestUrl As String
        Public Property RequestMethod As String
        Public Property RequestHeaders As String
        Public Property RequestBody As String
        Public Property TimeSpentMs As Long
    End Class

    Public Class MyInvoisLoginRequest
        Public Property client_id As String
        Public Property client_secret As String
    End Class

    Public Class MyInvoisLoginResponse
        Public Property access_token As String
    End Class

    Public Class MyInvoisLoginErrorResponse
        Public Property [error] As String
        Public Property error_description As String
    End Class

    Public Class MyInvoisStandardError
        Public Property code As String
        Public Property message As String
        Public Property target As String
        Public Property details As List(Of MyInvoisStandardError)
    End Class

    Public Class MyInvoisErrorResponse
        Public Property [error] As MyInvoisStandardError
    End Class

    Public Class MyInvoisDocument
        Public Property format As String
        Public Property document As String
        Public Property documentHash As String
        Public Property codeNumber As String
    End Class

    Public Class MyInvoisSubmitDocumentRequest
        Public Property documents As List(Of MyInvoisDocument)
    End Class

    Public Class MyInvoisAcceptedDocument
        Public Property uuid As String
        Public Property invoiceCodeNumber As String
    End Class

    Public Class MyInvoisRejectedDocument
        Public Property [error] As MyInvoisStandardError
    End Class

    Public Class MyInvoisSubmitDocumentResponse
        Public Property submissionUID As String
        Public Property acceptedDocuments As New List(Of MyInvoisAcceptedDocument)
        Public Property rejectedDocuments As New List(Of MyInvoisRejectedDocument)
    End Class

    Public Class DocumentSummary
        Public Property uuid As String
        Public Property submissionUid As String
        Public Property longId As String
        Public Property internalId As String
        Public Property typeName As String
        Public Property typeVersionName As String
        Public Property issuerTin As String
        Public Property issuerName As String
        Public Property receiverId As String
        Public Property receiverName As String
        Public Property dateTimeIssued As String
        Public Property dateTimeReceived As String
        Public Property dateTimeValidated As String
        Public Property totalSales As Decimal
        Public Property totalDiscount As Decimal
        Public Property netAmount As Decimal
        Public Property total As Decimal
        Public Property status As String
        Public Property cancelDateTime As String
        Public Property rejectRequestDateTime As String
        Public Property documentStatusReason As String
        Public Property createdByUserId As String
    End Class

    Public Class MyInvoisGetSubmissionResponse
        Public Property submissionUid As String
        Public Property documentCount As Integer
        Public Property overallStatus As String
        Public Property documentSummary As New List(Of DocumentSummary)
    End Class

    Public Class MyInvoisValidationError
        Public Property errorCode As String
        Public Property [error] As String
        Public Property innerError As New List(Of MyInvoisValidationError)

        ''' <summary>
        ''' The reply's errorCode, under the name the GetSubmission task reads.
        ''' </summary>
        <JsonIgnore>
        Public ReadOnly Property code As String
            Get
                Return errorCode
            End Get
        End Property

        ''' <summary>
        ''' The reply's error text, under the name the GetSubmission task reads.
        ''' </summary>
        <JsonIgnore>
        Public ReadOnly Property message As String
            Get
                Return [error]
            End Get
        End Property
    End Class

    Public Class ValidationStepResult
        Public Property name As String
        Public Property status As String
        Public Property [error] As MyInvoisValidationError
    End Class

    Public Class MyInvoisValidationResults
        Public Property validationSteps As New List(Of ValidationStepResult)
    End Class

    Public Class MyInvoisDocumentDetailsResponse
        Public Property validationResults As New MyInvoisValidationResults
    End Class

    ''' <summary>
    ''' A valid TIN is answered with 200 and no body, so there is nothing to read.
    ''' </summary>
    Public Class MyInvoisTaxpayerTINValidationResponse
    End Class

    Public Class MyInvoisClient
        Private Shared ReadOnly FHttpClient As New HttpClient()
        ' Dates stay as the API wrote them; the callers parse them.
        Private Shared ReadOnly FSettings As New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None, .NullValueHandling = NullValueHandling.Ignore}

        Private ReadOnly FBaseUrl As String
        Private ReadOnly FEndpoints As MyInvoisEndpoints
        Private FAccessToken As String

        Public Sub New(paramBaseUrl As String, paramEndpoints As MyInvoisEndpoints)
            FBaseUrl = paramBaseUrl
            FEndpoints = paramEndpoints
        End Sub

        Public Function LoginAsTaxpayerSystem(paramRequest As MyInvoisLoginRequest) As Task(Of MyInvoisApiResponse(Of MyInvoisLoginResponse, MyInvoisLoginErrorResponse))
            Return LoginAsync(FEndpoints.LoginAsTaxpayerSystemEndpoint, paramRequest, Nothing)
        End Function

        ''' <summary>
        ''' Logs in as an intermediary acting for the taxpayer paramOnBehalfOf (a TIN, or TIN and
        ''' registration number).
        ''' </summary>
        Public Function LoginAsIntermediarySystem(paramRequest As MyInvoisLoginRequest, paramOnBehalfOf As String) As Task(Of MyInvoisApiResponse(Of MyInvoisLoginResponse, MyInvoisLoginErrorResponse))
            Return LoginAsync(FEndpoints.LoginAsIntermediarySystemEndpoint, paramRequest, paramOnBehalfOf)
        End Function

        Private Async Function LoginAsync(paramEndpoint As String, paramRequest As MyInvoisLoginRequest, paramOnBehalfOf As String) As Task(Of MyInvoisApiResponse(Of MyInvoisLoginResponse, MyInvoisLoginErrorResponse))
            Dim myForm As New Dictionary(Of String, String) From {
                {"client_id", paramRequest.client_id},
                {"client_secret", paramRequest.client_secret},
                {"grant_type", "client_credentials"},
                {"scope", "InvoicingAPI"}}
            Dim myRequest As New HttpRequestMessage(HttpMethod.Post, BuildUrl(paramEndpoint, Nothing, Nothing)) With {.Content = New FormUrlEncodedContent(myForm)}
            If Not String.IsNullOrEmpty(paramOnBehalfOf) Then myRequest.Headers.Add("onbehalfof", paramOnBehalfOf)
            FAccessToken = Nothing
            ' The secret is not repeated in the logged request body.
            Dim myResponse = Await SendAsync(Of MyInvoisLoginResponse, MyInvoisLoginErrorResponse)(myRequest, "client_id=" & paramRequest.client_id & "&grant_type=client_credentials&scope=InvoicingAPI")
            If myResponse.IsSuccessStatusCode AndAlso myResponse.Data IsNot Nothing Then FAccessToken = myResponse.Data.access_token
            Return myResponse
        End Function

        Public Function SubmitDocument(paramRequest As MyInvoisSubmitDocumentRequest) As Task(Of MyInvoisApiResponse(Of MyInvoisSubmitDocumentResponse, MyInvoisErrorResponse))
            Dim myBody As String = JsonConvert.SerializeObject(paramRequest, FSettings)
            Dim myRequest As New HttpRequestMessage(HttpMethod.Post, BuildUrl(FEndpoints.SubmitDocumentEndpoint, Nothing, Nothing)) With {.Content = New StringContent(myBody, Encoding.UTF8, "application/json")}
            Return SendAsync(Of MyInvoisSubmitDocumentResponse, MyInvoisErrorResponse)(myRequest, myBody)
        End Function

        Public Function GetSubmission(paramSubmissionUid As String) As Task(Of MyInvoisApiResponse(Of MyInvoisGetSubmissionResponse, MyInvoisErrorResponse))
            Dim myRequest As New HttpRequestMessage(HttpMethod.Get, BuildUrl(FEndpoints.GetSubmissionEndpoint, {"submissionUid", paramSubmissionUid}, Nothing))
            Return SendAsync(Of MyInvoisGetSubmissionResponse, MyInvoisErrorResponse)(myRequest, Nothing)
        End Function

        Public Function GetDocumentDetails(paramUuid As String) As Task(Of MyInvoisApiResponse(Of MyInvoisDocumentDetailsResponse, MyInvoisErrorResponse))
            Dim myRequest As New HttpRequestMessage(HttpMethod.Get, BuildUrl(FEndpoints.GetDocumentDetailsEndpoint, {"uuid", paramUuid}, Nothing))
            Return SendAsync(Of MyInvoisDocumentDetailsResponse, MyInvoisErrorResponse)(myRequest, Nothing)
        End Function

        Public Function ValidateTaxpayerTin(paramTin As String, paramIdType As String, paramIdValue As String) As Task(Of MyInvoisApiResponse(Of MyInvoisTaxpayerTINValidationResponse, String))
            Dim myRequest As New HttpRequestMessage(HttpMethod.Get, BuildUrl(FEndpoints.ValidateTaxpayerTinEndpoint, {"tin", paramTin}, {"idType", paramIdType, "idValue", paramIdValue}))
            Return SendAsync(Of MyInvoisTaxpayerTINValidationResponse, String)(myRequest, Nothing)
        End Function

        ''' <summary>
        ''' Joins the base URL and an endpoint as stored with the store (a path such as
        ''' /api/v1.0/documents/{uuid}/details, or a full URL). Each {name} in it is filled from
        ''' the path or query values; a path value with no placeholder is appended as the last
        ''' path segment, and a query value with none is added to the query.
        ''' </summary>
        Private Function BuildUrl(paramEndpoint As String, paramPathValues As String(), paramQueryValues As String()) As String
            Dim myUrl As String = If(paramEndpoint, String.Empty)
            If Not myUrl.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
                myUrl = FBaseUrl.TrimEnd("/"c) & "/" & myUrl.TrimStart("/"c)
            End If
            Dim myQuery As New List(Of String)
            For Each myValues As String() In {paramPathValues, paramQueryValues}
                If myValues Is Nothing Then Continue For
                For i As Integer = 0 To myValues.Length - 1 Step 2
                    Dim myPlaceholder As String = "{" & myValues(i) & "}"
                    Dim myValue As String = Uri.EscapeDataString(If(myValues(i + 1), String.Empty))
                    If myUrl.IndexOf(myPlaceholder, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        myUrl = System.Text.RegularExpressions.Regex.Replace(myUrl, System.Text.RegularExpressions.Regex.Escape(myPlaceholder), myValue, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    ElseIf myValues Is paramPathValues Then
                        myUrl = myUrl.TrimEnd("/"c) & "/" & myValue
                    Else
                        myQuery.Add(myValues(i) & "=" & myValue)
                    End If
                Next
            Next
            If myQuery.Count > 0 Then myUrl &= If(myUrl.Contains("?"), "&", "?") & String.Join("&", myQuery)
            Return myUrl
        End Function

        Private Async Function SendAsync(Of TData, TErr)(paramRequest As HttpRequestMessage, paramLoggedBody As String) As Task(Of MyInvoisApiResponse(Of TData, TErr))
            If Not String.IsNullOrEmpty(FAccessToken) Then
                paramRequest.Headers.Authorization = New AuthenticationHeaderValue("Bearer", FAccessToken)
            End If
            Dim myResult As New MyInvoisApiResponse(Of TData, TErr) With {
                .RequestUrl = paramRequest.RequestUri.AbsoluteUri,
                .RequestMethod = paramRequest.Method.Method,
                .RequestBody = paramLoggedBody}
            myResult.RequestHeaders = HeaderText(paramRequest.Headers, paramRequest.Content?.Headers)

            Dim myWatch As Stopwatch = Stopwatch.StartNew()
            Using myResponse As HttpResponseMessage = Await FHttpClient.SendAsync(paramRequest)
                myResult.Body = Await myResponse.Content.ReadAsStringAsync()
                myWatch.Stop()
                myResult.TimeSpentMs = myWatch.ElapsedMilliseconds
                myResult.StatusCode = CInt(myResponse.StatusCode)
                myResult.IsSuccessStatusCode = myResponse.IsSuccessStatusCode
                myResult.Headers = HeaderText(myResponse.Headers, myResponse.Content.Headers)
            End Using

            If myResult.IsSuccessStatusCode Then
                myResult.Data = ReadBody(Of TData)(myResult.Body)
            Else
                myResult.ErrorResponse = ReadBody(Of TErr)(myResult.Body)
            End If
            Return myResult
        End Function

        ''' <summary>
        ''' An empty body gives Nothing, a String type gets the body as it is, and a body that is
        ''' not the expected JSON gives Nothing (the raw body stays in Body).
        ''' </summary>
        Private Shared Function ReadBody(Of T)(paramBody As String) As T
            If String.IsNullOrWhiteSpace(paramBody) Then Return Nothing
            If GetType(T) Is GetType(String) Then Return CType(CObj(paramBody), T)
            Try
                Return JsonConvert.DeserializeObject(Of T)(paramBody, FSettings)
            Catch ex As JsonException
                Return Nothing
            End Try
        End Function

        Private Shared Function HeaderText(paramHeaders As HttpHeaders, paramContentHeaders As HttpHeaders) As String
            Dim myText As New StringBuilder
            For Each myHeaders As HttpHeaders In {paramHeaders, paramContentHeaders}
                If myHeaders Is Nothing Then Continue For
                For Each myHeader In myHeaders
                    ' The bearer token is not written to the log.
                    If myHeader.Key.Equals("Authorization", StringComparison.OrdinalIgnoreCase) Then Continue For
                    myText.AppendLine(myHeader.Key & ": " & String.Join(", ", myHeader.Value))
                Next
            Next
            Return myText.ToString()
        End Function
    End Class

End Namespace

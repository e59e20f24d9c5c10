' Wraps a set of HTTP GET calls to one remote web API, with one public function per endpoint, and
' every function takes the same path. It builds the URL from the store's base address, the
' request's endpoint and optional query values, then sends the store's appid, token and auth
' headers. It decodes the UTF-8 reply, parses it once untyped and once into the matching response
' type, and returns True only when the typed response's ok equals "true". Through ByRef parameters
' it hands back the typed response and an indented copy of the JSON. The only shared state is the
' store given to the constructor, whose values are read again on every call.
Imports Newtonsoft.Json
Imports System.Net
Imports System.Web
Imports System.Text


Public Class SmartXilnexManager

    ''' <summary>
    ''' Supplies the base URL and the three credential header values; nothing is cached, so each
    ''' call uses whatever the store holds at that moment.
    ''' </summary>
    Private FMyStore As SmartXilnexStore

    Private Const POST_METHOD As String = "POST"
    Private Const GET_METHOD As String = "GET"
    ''' <summary>
    ''' Sent as the Content-Type header on every request, even though each request is a GET made by
    ''' DownloadData and carries no body.
    ''' </summary>
    Private Const CONTENT_TYPE As String = "application/json"

    ''' <summary>
    ''' Keeps the store for all later calls; nothing is read from it or checked until a function
    ''' builds its URL.
    ''' </summary>
    Sub New(paramMyStore As SmartXilnexStore)
        FMyStore = paramMyStore
    End Sub

    ''' <summary>
    ''' Default indexed property, so manager(endpoint) and MyAPIUrl(endpoint) give the same text:
    ''' the store's base URL followed directly by the endpoint, with no separator added. A base of
    ''' "base/" and an endpoint of "items" give "base/items", while a base of "base" would give
    ''' "baseitems", so the slash has to come from one side or the other.
    ''' </summary>
    Default Public ReadOnly Property MyAPIUrl(paramAPIEndPoint As String) As String
        Get
            Return String.Format("{0}{1}", FMyStore.XilnexAPIUrl, paramAPIEndPoint)
        End Get
    End Property

#Region "CompanyInfo API Call"

    ''' <summary>
    ''' Fetches one page of company info by adding limit and offset to the endpoint, then follows
    ''' the shared request and parse path. On success it returns True and sets paramSuccessResponse.
    ''' paramJsonResult is set as soon as the reply parses as JSON, even when ok then fails, so a
    ''' caller can inspect a rejected reply. On any failure paramSuccessResponse keeps whatever
    ''' value the caller passed in.
    ''' </summary>
    Public Function DoCompanyInfoAPI_GetAllCompanyInfo(paramRequest As SmartXilnexStore_CompanyInfoAPI_GetAllCompanyInfo_Params, _
                                     ByRef paramSuccessResponse As SmartXilnexStore_CompanyInfoAPI_GetAllCompanyInfo_Response, _
                                     ByRef paramJsonResult As String) As Boolean

        ' Stays False unless the ok check passes; both Catch blocks also force it to False.
        Dim _Result As Boolean = False
        ' Built before any Try block, so an exception raised while reading the request or the
        ' store here goes straight to the caller instead of becoming False.
        Dim _HTTPUrl As String = Me.MyAPIUrl(paramRequest.APIEndPoint)

        ' This code adds the query values without URL encoding: Limit 50 and Offset 100 give
        ' "...?limit=50&offset=100". If the endpoint already carries a query string, a second "?"
        ' gets appended.
        _HTTPUrl = String.Format("{0}?limit={1}&offset={2}", _HTTPUrl, paramRequest.Limit.ToString(), paramRequest.Offset.ToString())

        ' Used only by the typed parse below: null JSON values leave properties at their defaults,
        ' and JSON fields with no matching property are skipped instead of raising an error.
        Dim settings As New JsonSerializerSettings()
        settings.NullValueHandling = NullValueHandling.Ignore
        settings.MissingMemberHandling = MissingMemberHandling.Ignore
        settings.StringEscapeHandling = StringEscapeHandling.Default

        Dim _SBErrMessage As New System.Text.StringBuilder
        Dim _JSON As Object
        Dim _JSONResponseString As String

        Try

            ' Process-wide setting that replaces the protocol list for later ServicePointManager
            ' connections in the whole application, not just this client; it is assigned before
            ' the client is created so this request uses TLS 1.2.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' Disposed when the Using block ends on every path, including when DownloadData or a
            ' parse throws.
            Using _WebClient = New WebClient()

                _WebClient.Headers.Set("Content-Type", CONTENT_TYPE)
                ' The three credential values are copied from the store at call time and sent as
                ' they are; this code checks none of them.
                _WebClient.Headers.Set("appid", FMyStore.XilnexAPIKeyAppID)
                _WebClient.Headers.Set("token", FMyStore.XilnexAPIKeyToken)
                _WebClient.Headers.Set("auth", FMyStore.XilnexAPIKeyAuth)

                Try
                    ' DownloadData sends a GET and blocks until the whole body arrives; an HTTP
                    ' error status raises a WebException, which the inner Catch turns into False.
                    Dim reply As Byte() = _WebClient.DownloadData(_HTTPUrl)
                    ' Decodes as UTF-8, like the item, sync, price and client calls.
                    _JSONResponseString = System.Text.Encoding.UTF8.GetString(reply)

                    ' Records the reply text, and the Catch blocks append exception messages to
                    ' the same builder.
                    _SBErrMessage.AppendLine(_JSONResponseString)
                    _SBErrMessage.AppendLine(String.Empty)

                    ' The untyped parse yields a JToken tree, whose ToString gives indented JSON,
                    ' so paramJsonResult gets the reformatted text rather than the raw reply. A
                    ' reply of plain JSON null comes back as Nothing, the ToString call throws,
                    ' and the call returns False.
                    _JSON = JsonConvert.DeserializeObject(_JSONResponseString)
                    paramJsonResult = _JSON.ToString

                    Dim _CompanyInfoData As SmartXilnexStore_CompanyInfoAPI_GetAllCompanyInfo_Response = Nothing
                    ' The indented text, not the raw reply, is parsed again into the typed
                    ' response, using the lenient settings above.
                    _CompanyInfoData = JsonConvert.DeserializeObject(Of SmartXilnexStore_CompanyInfoAPI_GetAllCompanyInfo_Response)(_JSON.ToString, settings)

                    ' Success depends on ok.Equals("true") alone. Any other outcome leaves _Result
                    ' False and paramSuccessResponse untouched, and if ok comes back as Nothing
                    ' the call throws and the inner Catch returns False.
                    If _CompanyInfoData.ok.Equals("true") Then
                        _Result = True
                        paramSuccessResponse = _CompanyInfoData
                    Else
                        _Result = False
                    End If

                Catch ex As Exception
                    ' Covers the download, the decoding and both parses; the message is recorded
                    ' but not rethrown, so the caller only ever sees False.
                    _Result = False
                    _SBErrMessage.AppendLine(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            ' Catches anything raised outside the inner Try but inside this one: setting the
            ' protocol, creating the client, setting headers, or disposing it.
            _SBErrMessage.AppendLine(ex.Message)
            _Result = False
        End Try

        ' True only on the path through a passing ok check; every exception path reaches here with
        ' False.
        Return _Result

    End Function

#End Region 'CompanyInfo API Call

#Region "Items API Calls"

    ''' <summary>
    ''' Fetches the distinct brands by calling the endpoint with no query parameters. Parsing
    ''' and result rules are the same as in DoCompanyInfoAPI_GetAllCompanyInfo.
    ''' </summary>
    Public Function DoItemsAPI_GetDistinctBrands(paramRequest As SmartXilnexStore_ItemsAPI_GetDistinctBrands_Params, _
                                     ByRef paramSuccessResponse As SmartXilnexStore_ItemsAPI_GetDistinctBrands_Response, _
                                     ByRef paramJsonResult As String) As Boolean

        Dim _Result As Boolean = False
        ' No query string is added, so the URL is exactly the base URL plus the endpoint.
        Dim _HTTPUrl As String = Me.MyAPIUrl(paramRequest.APIEndPoint)

        Dim settings As New JsonSerializerSettings()
        settings.NullValueHandling = NullValueHandling.Ignore
        settings.MissingMemberHandling = MissingMemberHandling.Ignore
        settings.StringEscapeHandling = StringEscapeHandling.Default

        Dim _SBErrMessage As New System.Text.StringBuilder
        Dim _JSON As Object
        Dim _JSONResponseString As String

        Try

            ' Same process-wide TLS 1.2 assignment as in the company info call, repeated on every
            ' call.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using _WebClient = New WebClient()

                _WebClient.Headers.Set("Content-Type", CONTENT_TYPE)
                _WebClient.Headers.Set("appid", FMyStore.XilnexAPIKeyAppID)
                _WebClient.Headers.Set("token", FMyStore.XilnexAPIKeyToken)
                _WebClient.Headers.Set("auth", FMyStore.XilnexAPIKeyAuth)

                Try
                    Dim reply As Byte() = _WebClient.DownloadData(_HTTPUrl)
                    ' Decodes as UTF-8, like the company info call.
                    _JSONResponseString = System.Text.Encoding.UTF8.GetString(reply)

                    _SBErrMessage.AppendLine(_JSONResponseString)
                    _SBErrMessage.AppendLine(String.Empty)

                    _JSON = JsonConvert.DeserializeObject(_JSONResponseString)
                    ' Set before the ok check, so it holds the indented reply even when the
                    ' function then returns False.
                    paramJsonResult = _JSON.ToString

                    Dim _ItemDistinctBranchesInfo As SmartXilnexStore_ItemsAPI_GetDistinctBrands_Response = Nothing
                    _ItemDistinctBranchesInfo = JsonConvert.DeserializeObject(Of SmartXilnexStore_ItemsAPI_GetDistinctBrands_Response)(_JSON.ToString, settings)

                    ' Only this comparison decides the result; a reply that parses but carries any
                    ' other ok value returns False with paramSuccessResponse unchanged.
                    If _ItemDistinctBranchesInfo.ok.Equals("true") Then
                        _Result = True
                        paramSuccessResponse = _ItemDistinctBranchesInfo
                    Else
                        _Result = False
                    End If

                Catch ex As Exception
                    _Result = False
                    ' Download, decoding and parse failures all end here as False; the exception
                    ' itself never reaches the caller.
                    _SBErrMessage.AppendLine(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            _SBErrMessage.AppendLine(ex.Message)
            _Result = False
        End Try

        Return _Result

    End Function

    ''' <summary>
    ''' Asks for the distinct values of one item field, named by the request's FieldNameToDistinct,
    ''' through a single field query value. Nothing in this code fixes that field to categories, so
    ''' the URL names whichever field the request holds.
    ''' </summary>
    Public Function DoItemsAPI_GetDistinctCategories(paramRequest As SmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Params, _
                                     ByRef paramSuccessResponse As SmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Response, _
                                     ByRef paramJsonResult As String) As Boolean

        Dim _Result As Boolean = False
        Dim _HTTPUrl As String = Me.MyAPIUrl(paramRequest.APIEndPoint)

        ' The field name is not encoded by this code, so "Category" gives "...?field=Category",
        ' and a name containing & or # would split or cut the query.
        _HTTPUrl = String.Format("{0}?field={1}", _HTTPUrl, paramRequest.FieldNameToDistinct)

        Dim settings As New JsonSerializerSettings()
        settings.NullValueHandling = NullValueHandling.Ignore
        settings.MissingMemberHandling = MissingMemberHandling.Ignore
        settings.StringEscapeHandling = StringEscapeHandling.Default

        Dim _SBErrMessage As New System.Text.StringBuilder
        Dim _JSON As Object
        Dim _JSONResponseString As String

        Try

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using _WebClient = New WebClient()

                _WebClient.Headers.Set("Content-Type", CONTENT_TYPE)
                _WebClient.Headers.Set("appid", FMyStore.XilnexAPIKeyAppID)
                _WebClient.Headers.Set("token", FMyStore.XilnexAPIKeyToken)
                _WebClient.Headers.Set("auth", FMyStore.XilnexAPIKeyAuth)

                Try
                    Dim reply As Byte() = _WebClient.DownloadData(_HTTPUrl)
                    ' Decodes as UTF-8, like the company info call.
                    _JSONResponseString = System.Text.Encoding.UTF8.GetString(reply)

                    _SBErrMessage.AppendLine(_JSONResponseString)
                    _SBErrMessage.AppendLine(String.Empty)

                    _JSON = JsonConvert.DeserializeObject(_JSONResponseString)
                    ' Assigned once the untyped parse succeeds, before the typed parse and the ok
                    ' check can still fail.
                    paramJsonResult = _JSON.ToString

                    Dim _ItemDistinctCategoriesInfo As SmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Response = Nothing
                    _ItemDistinctCategoriesInfo = JsonConvert.DeserializeObject(Of SmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Response)(_JSON.ToString, settings)

                    ' Same rule as the other calls: True and paramSuccessResponse only when ok
                    ' equals "true".
                    If _ItemDistinctCategoriesInfo.ok.Equals("true") Then
                        _Result = True
                        paramSuccessResponse = _ItemDistinctCategoriesInfo
                    Else
                        _Result = False
                    End If

                Catch ex As Exception
                    _Result = False
                    _SBErrMessage.AppendLine(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            _SBErrMessage.AppendLine(ex.Message)
            _Result = False
        End Try

        Return _Result

    End Function

    ''' <summary>
    ''' Fetches the endpoint with no query values, like the brands call, and parses the reply into
    ''' the divisions response type.
    ''' </summary>
    Public Function DoItemsAPI_GetDistinctDivisions(paramRequest As SmartXilnexStore_ItemsAPI_GetDistinctDivisions_Params, _
                                     ByRef paramSuccessResponse As SmartXilnexStore_ItemsAPI_GetDistinctDivisions_Response, _
                                     ByRef paramJsonResult As String) As Boolean

        Dim _Result As Boolean = False
        ' The whole URL is just the store's base URL plus the endpoint, since nothing is appended
        ' afterwards.
        Dim _HTTPUrl As String = Me.MyAPIUrl(paramRequest.APIEndPoint)

        Dim settings As New JsonSerializerSettings()
        settings.NullValueHandling = NullValueHandling.Ignore
        settings.MissingMemberHandling = MissingMemberHandling.Ignore
        settings.StringEscapeHandling = StringEscapeHandling.Default

        Dim _SBErrMessage As New System.Text.StringBuilder
        Dim _JSON As Object
        Dim _JSONResponseString As String

        Try

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using _WebClient = New WebClient()

                _WebClient.Headers.Set("Content-Type", CONTENT_TYPE)
                _WebClient.Headers.Set("appid", FMyStore.XilnexAPIKeyAppID)
                _WebClient.Headers.Set("token", FMyStore.XilnexAPIKeyToken)
                _WebClient.Headers.Set("auth", FMyStore.XilnexAPIKeyAuth)

                Try
                    Dim reply As Byte() = _WebClient.DownloadData(_HTTPUrl)
                    ' Decodes as UTF-8, like the company info call.
                    _JSONResponseString = System.Text.Encoding.UTF8.GetString(reply)

                    _SBErrMessage.AppendLine(_JSONResponseString)
                    _SBErrMessage.AppendLine(String.Empty)

                    _JSON = JsonConvert.DeserializeObject(_JSONResponseString)
                    ' An indented copy of the reply, produced by the untyped parse, and filled in
                    ' whether or not ok later passes.
                    paramJsonResult = _JSON.ToString

                    Dim _ItemDistinctDivisionsInfo As SmartXilnexStore_ItemsAPI_GetDistinctDivisions_Response = Nothing
                    _ItemDistinctDivisionsInfo = JsonConvert.DeserializeObject(Of SmartXilnexStore_ItemsAPI_GetDistinctDivisions_Response)(_JSON.ToString, settings)

                    ' A missing or different ok value gives False, but paramJsonResult has already
                    ' been set above.
                    If _ItemDistinctDivisionsInfo.ok.Equals("true") Then
                        _Result = True
                        paramSuccessResponse = _ItemDistinctDivisionsInfo
                    Else
                        _Result = False
                    End If

                Catch ex As Exception
                    _Result = False
                    _SBErrMessage.AppendLine(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            _SBErrMessage.AppendLine(ex.Message)
            _Result = False
        End Try

        Return _Result

    End Function

    ''' <summary>
    ''' Another no-query call: the endpoint is fetched as is and the reply is parsed into the item
    ''' types response.
    ''' </summary>
    Public Function DoItemsAPI_GetDistinctItemTypes(paramRequest As SmartXilnexStore_ItemsAPI_GetDistinctItemTypes_Params, _
                                     ByRef paramSuccessResponse As SmartXilnexStore_ItemsAPI_GetDistinctItemTypes_Response, _
                                     ByRef paramJsonResult As String) As Boolean

        Dim _Result As Boolean = False
        Dim _HTTPUrl As String = Me.MyAPIUrl(paramRequest.APIEndPoint)

        Dim settings As New JsonSerializerSettings()
        settings.NullValueHandling = NullValueHandling.Ignore
        settings.MissingMemberHandling = MissingMemberHandling.Ignore
        settings.StringEscapeHandling = StringEscapeHandling.Default

        Dim _SBErrMessage As New System.Text.StringBuilder
        Dim _JSON As Object
        Dim _JSONResponseString As String

        Try

            ' Each call sets the same global protocol before creating its own client; no client or
            ' connection is shared between calls.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using _WebClient = New WebClient()

                _WebClient.Headers.Set("Content-Type", CONTENT_TYPE)
                _WebClient.Headers.Set("appid", FMyStore.XilnexAPIKeyAppID)
                _WebClient.Headers.Set("token", FMyStore.XilnexAPIKeyToken)
                _WebClient.Headers.Set("auth", FMyStore.XilnexAPIKeyAuth)

                Try
                    Dim reply As Byte() = _WebClient.DownloadData(_HTTPUrl)
                    ' Decodes as UTF-8, like the company info call.
                    _JSONResponseString = System.Text.Encoding.UTF8.GetString(reply)

                    _SBErrMessage.AppendLine(_JSONResponseString)
                    _SBErrMessage.AppendLine(String.Empty)

                    _JSON = JsonConvert.DeserializeObject(_JSONResponseString)
                    paramJsonResult = _JSON.ToString

                    Dim _ItemDistinctItemTypesInfo As SmartXilnexStore_ItemsAPI_GetDistinctItemTypes_Response = Nothing
                    _ItemDistinctItemTypesInfo = JsonConvert.DeserializeObject(Of SmartXilnexStore_ItemsAPI_GetDistinctItemTypes_Response)(_JSON.ToString, settings)

                    ' Succeeds only when ok equals "true"; otherwise paramSuccessResponse keeps
                    ' the caller's value.
                    If _ItemDistinctItemTypesInfo.ok.Equals("true") Then
                        _Result = True
                        paramSuccessResponse = _ItemDistinctItemTypesInfo
                    Else
                        _Result = False
                    End If

                Catch ex As Exception
                    _Result = False
                    _SBErrMessage.AppendLine(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            _SBErrMessage.AppendLine(ex.Message)
            _Result = False
        End Try

        Return _Result

    End Function

    ''' <summary>
    ''' Pages through items with limit and offset, building the URL the same way as the company info
    ''' call; the caller chooses which block to request by setting Offset.
    ''' </summary>
    Public Function DoItemsAPI_GetAllItems_ByOffsetAndLimit(paramRequest As SmartXilnexStore_ItemsAPI_GetAllItems_Params, _
                                    ByRef paramSuccessResponse As SmartXilnexStore_ItemsAPI_GetAllItems_Response, _
                                    ByRef paramJsonResult As String) As Boolean

        Dim _Result As Boolean = False
        Dim _HTTPUrl As String = Me.MyAPIUrl(paramRequest.APIEndPoint)

        ' Limit 100 with Offset 0 gives "...?limit=100&offset=0", and Limit 100 with Offset 200
        ' gives "...?limit=100&offset=200"; this code does not check the range of either value.
        _HTTPUrl = String.Format("{0}?limit={1}&offset={2}", _HTTPUrl, paramRequest.Limit.ToString(), paramRequest.Offset.ToString())

        Dim settings As New JsonSerializerSettings()
        settings.NullValueHandling = NullValueHandling.Ignore
        settings.MissingMemberHandling = MissingMemberHandling.Ignore
        settings.StringEscapeHandling = StringEscapeHandling.Default

        Dim _SBErrMessage As New System.Text.StringBuilder
        Dim _JSON As Object
        Dim _JSONResponseString As String

        Try

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using _WebClient = New WebClient()

                _WebClient.Headers.Set("Content-Type", CONTENT_TYPE)
                _WebClient.Headers.Set("appid", FMyStore.XilnexAPIKeyAppID)
                _WebClient.Headers.Set("token", FMyStore.XilnexAPIKeyToken)
                _WebClient.Headers.Set("auth", FMyStore.XilnexAPIKeyAuth)

                Try
                    Dim reply As Byte() = _WebClient.DownloadData(_HTTPUrl)
                    _JSONResponseString = System.Text.Encoding.UTF8.GetString(reply)

                    _SBErrMessage.AppendLine(_JSONResponseString)
                    _SBErrMessage.AppendLine(String.Empty)

                    _JSON = JsonConvert.DeserializeObject(_JSONResponseString)
                    ' Holds the indented JSON from the untyped parse, even when the typed parse or
                    ' the ok check that follows fails.
                    paramJsonResult = _JSON.ToString

                    Dim _Data As SmartXilnexStore_ItemsAPI_GetAllItems_Response = Nothing
                    _Data = JsonConvert.DeserializeObject(Of SmartXilnexStore_ItemsAPI_GetAllItems_Response)(_JSON.ToString, settings)

                    ' The typed response is handed back only after this check passes.
                    If _Data.ok.Equals("true") Then
                        _Result = True
                        paramSuccessResponse = _Data
                    Else
                        _Result = False
                    End If

                Catch ex As Exception
                    _Result = False
                    _SBErrMessage.AppendLine(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            _SBErrMessage.AppendLine(ex.Message)
            _Result = False
        End Try

        Return _Result

    End Function

#End Region 'Items API Calls

#Region "Sync API Calls"

    ''' <summary>
    ''' Sends StartTimeStamp and Limit as the starttimestamp and limit query values, in that order,
    ''' then follows the shared request and parse path with the sync items response type.
    ''' </summary>
    Public Function DoSyncAPI_SyncItems_ByStartTimestampAndLimit(paramRequest As SmartXilnexStore_SyncAPI_SyncItems_Params, _
                                              ByRef paramSuccessResponse As SmartXilnexStore_SyncAPI_SyncItems_Response, _
                                              ByRef paramJsonResult As String) As Boolean

        Dim _Result As Boolean = False
        Dim _HTTPUrl As String = Me.MyAPIUrl(paramRequest.APIEndPoint)

        ' String.Format turns StartTimeStamp into text with its own ToString, and this code does
        ' not encode it, so whatever text form it has is placed straight into the query.
        _HTTPUrl = String.Format("{0}?starttimestamp={1}&limit={2}", _HTTPUrl, paramRequest.StartTimeStamp, paramRequest.Limit.ToString())

        Dim settings As New JsonSerializerSettings()
        settings.NullValueHandling = NullValueHandling.Ignore
        settings.MissingMemberHandling = MissingMemberHandling.Ignore
        settings.StringEscapeHandling = StringEscapeHandling.Default

        Dim _SBErrMessage As New System.Text.StringBuilder
        Dim _JSON As Object
        Dim _JSONResponseString As String

        Try

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using _WebClient = New WebClient()

                _WebClient.Headers.Set("Content-Type", CONTENT_TYPE)
                _WebClient.Headers.Set("appid", FMyStore.XilnexAPIKeyAppID)
                _WebClient.Headers.Set("token", FMyStore.XilnexAPIKeyToken)
                _WebClient.Headers.Set("auth", FMyStore.XilnexAPIKeyAuth)

                Try
                    Dim reply As Byte() = _WebClient.DownloadData(_HTTPUrl)
                    _JSONResponseString = System.Text.Encoding.UTF8.GetString(reply)

                    _SBErrMessage.AppendLine(_JSONResponseString)
                    _SBErrMessage.AppendLine(String.Empty)

                    _JSON = JsonConvert.DeserializeObject(_JSONResponseString)
                    paramJsonResult = _JSON.ToString

                    Dim _Data As SmartXilnexStore_SyncAPI_SyncItems_Response = Nothing
                    _Data = JsonConvert.DeserializeObject(Of SmartXilnexStore_SyncAPI_SyncItems_Response)(_JSON.ToString, settings)

                    ' Same ok rule: only "true" yields True and a filled paramSuccessResponse.
                    If _Data.ok.Equals("true") Then
                        _Result = True
                        paramSuccessResponse = _Data
                    Else
                        _Result = False
                    End If

                Catch ex As Exception
                    _Result = False
                    _SBErrMessage.AppendLine(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            _SBErrMessage.AppendLine(ex.Message)
            _Result = False
        End Try

        Return _Result

    End Function


    ''' <summary>
    ''' Same request as DoSyncAPI_SyncBarcodeLookup_ByStartTimestampAndLimit with the same parameter
    ''' and response types; the only difference is that limit comes before starttimestamp in the
    ''' query.
    ''' </summary>
    Public Function DoSyncAPI_SyncBarcodeLookup_ByLimitAndStartTimeStamp(paramRequest As SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Params, _
                                              ByRef paramSuccessResponse As SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Response, _
                                              ByRef paramJsonResult As String) As Boolean

        Dim _Result As Boolean = False
        Dim _HTTPUrl As String = Me.MyAPIUrl(paramRequest.APIEndPoint)

        ' With Limit 500 this gives "...?limit=500&starttimestamp=" followed by StartTimeStamp's
        ' text form.
        _HTTPUrl = String.Format("{0}?limit={1}&starttimestamp={2}", _HTTPUrl, paramRequest.Limit.ToString(), paramRequest.StartTimeStamp)

        Dim settings As New JsonSerializerSettings()
        settings.NullValueHandling = NullValueHandling.Ignore
        settings.MissingMemberHandling = MissingMemberHandling.Ignore
        settings.StringEscapeHandling = StringEscapeHandling.Default

        Dim _SBErrMessage As New System.Text.StringBuilder
        Dim _JSON As Object
        Dim _JSONResponseString As String

        Try

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using _WebClient = New WebClient()

                _WebClient.Headers.Set("Content-Type", CONTENT_TYPE)
                _WebClient.Headers.Set("appid", FMyStore.XilnexAPIKeyAppID)
                _WebClient.Headers.Set("token", FMyStore.XilnexAPIKeyToken)
                _WebClient.Headers.Set("auth", FMyStore.XilnexAPIKeyAuth)

                Try
                    Dim reply As Byte() = _WebClient.DownloadData(_HTTPUrl)
                    _JSONResponseString = System.Text.Encoding.UTF8.GetString(reply)

                    _SBErrMessage.AppendLine(_JSONResponseString)
                    _SBErrMessage.AppendLine(String.Empty)

                    _JSON = JsonConvert.DeserializeObject(_JSONResponseString)
                    paramJsonResult = _JSON.ToString

                    Dim _Data As SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Response = Nothing
                    _Data = JsonConvert.DeserializeObject(Of SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Response)(_JSON.ToString, settings)

                    ' True only when ok equals "true"; paramJsonResult is set either way once the
                    ' reply parses.
                    If _Data.ok.Equals("true") Then
                        _Result = True
                        paramSuccessResponse = _Data
                    Else
                        _Result = False
                    End If

                Catch ex As Exception
                    _Result = False
                    _SBErrMessage.AppendLine(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            _SBErrMessage.AppendLine(ex.Message)
            _Result = False
        End Try

        Return _Result

    End Function

    ''' <summary>
    ''' Twin of DoSyncAPI_SyncBarcodeLookup_ByLimitAndStartTimeStamp with starttimestamp placed
    ''' first; both carry the same two values and parse into the same response type.
    ''' </summary>
    Public Function DoSyncAPI_SyncBarcodeLookup_ByStartTimestampAndLimit(paramRequest As SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Params, _
                                              ByRef paramSuccessResponse As SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Response, _
                                              ByRef paramJsonResult As String) As Boolean

        Dim _Result As Boolean = False
        Dim _HTTPUrl As String = Me.MyAPIUrl(paramRequest.APIEndPoint)

        ' The query order here is starttimestamp, then limit, as in the other sync calls.
        _HTTPUrl = String.Format("{0}?starttimestamp={1}&limit={2}", _HTTPUrl, paramRequest.StartTimeStamp, paramRequest.Limit.ToString())

        Dim settings As New JsonSerializerSettings()
        settings.NullValueHandling = NullValueHandling.Ignore
        settings.MissingMemberHandling = MissingMemberHandling.Ignore
        settings.StringEscapeHandling = StringEscapeHandling.Default

        Dim _SBErrMessage As New System.Text.StringBuilder
        Dim _JSON As Object
        Dim _JSONResponseString As String

        Try

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using _WebClient = New WebClient()

                _WebClient.Headers.Set("Content-Type", CONTENT_TYPE)
                _WebClient.Headers.Set("appid", FMyStore.XilnexAPIKeyAppID)
                _WebClient.Headers.Set("token", FMyStore.XilnexAPIKeyToken)
                _WebClient.Headers.Set("auth", FMyStore.XilnexAPIKeyAuth)

                Try
                    Dim reply As Byte() = _WebClient.DownloadData(_HTTPUrl)
                    _JSONResponseString = System.Text.Encoding.UTF8.GetString(reply)

                    _SBErrMessage.AppendLine(_JSONResponseString)
                    _SBErrMessage.AppendLine(String.Empty)

                    _JSON = JsonConvert.DeserializeObject(_JSONResponseString)
                    paramJsonResult = _JSON.ToString

                    Dim _Data As SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Response = Nothing
                    _Data = JsonConvert.DeserializeObject(Of SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Response)(_JSON.ToString, settings)

                    ' A reply whose ok is anything but "true" returns False with
                    ' paramSuccessResponse left as passed in.
                    If _Data.ok.Equals("true") Then
                        _Result = True
                        paramSuccessResponse = _Data
                    Else
                        _Result = False
                    End If

                Catch ex As Exception
                    _Result = False
                    _SBErrMessage.AppendLine(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            _SBErrMessage.AppendLine(ex.Message)
            _Result = False
        End Try

        Return _Result

    End Function

    ''' <summary>
    ''' Fetches location prices for one outlet by adding OutletName as an extra path segment after
    ''' the endpoint, followed by limit and offset.
    ''' </summary>
    Public Function DoLocationPriceAPI_GetByOutletName_ByOffsetAndLimit(paramRequest As SmartXilnexStore_LocationPriceAPI_GetByOutletName_Params, _
                                    ByRef paramSuccessResponse As SmartXilnexStore_LocationPriceAPI_GetByOutletName_Response, _
                                    ByRef paramJsonResult As String) As Boolean

        Dim _Result As Boolean = False
        Dim _HTTPUrl As String = Me.MyAPIUrl(paramRequest.APIEndPoint)

        ' For outlet "A1" with Limit 20 and Offset 40, the URL ends in "/A1?limit=20&offset=40".
        ' An endpoint that already ends in "/" gives "//", and because this code does not escape
        ' the name, a "/" or "?" inside it changes the path or starts the query early.
        _HTTPUrl = String.Format("{0}/{1}?limit={2}&offset={3}", _HTTPUrl, paramRequest.OutletName, paramRequest.Limit.ToString(), paramRequest.Offset.ToString())

        Dim settings As New JsonSerializerSettings()
        settings.NullValueHandling = NullValueHandling.Ignore
        settings.MissingMemberHandling = MissingMemberHandling.Ignore
        settings.StringEscapeHandling = StringEscapeHandling.Default

        Dim _SBErrMessage As New System.Text.StringBuilder
        Dim _JSON As Object
        Dim _JSONResponseString As String

        Try

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using _WebClient = New WebClient()

                _WebClient.Headers.Set("Content-Type", CONTENT_TYPE)
                _WebClient.Headers.Set("appid", FMyStore.XilnexAPIKeyAppID)
                _WebClient.Headers.Set("token", FMyStore.XilnexAPIKeyToken)
                _WebClient.Headers.Set("auth", FMyStore.XilnexAPIKeyAuth)

                Try
                    Dim reply As Byte() = _WebClient.DownloadData(_HTTPUrl)
                    _JSONResponseString = System.Text.Encoding.UTF8.GetString(reply)

                    _SBErrMessage.AppendLine(_JSONResponseString)
                    _SBErrMessage.AppendLine(String.Empty)

                    _JSON = JsonConvert.DeserializeObject(_JSONResponseString)
                    ' Filled in as soon as the reply parses, so a caller can read it even when
                    ' this function returns False.
                    paramJsonResult = _JSON.ToString

                    Dim _Data As SmartXilnexStore_LocationPriceAPI_GetByOutletName_Response = Nothing
                    _Data = JsonConvert.DeserializeObject(Of SmartXilnexStore_LocationPriceAPI_GetByOutletName_Response)(_JSON.ToString, settings)

                    ' The typed price response is returned only when its ok equals "true".
                    If _Data.ok.Equals("true") Then
                        _Result = True
                        paramSuccessResponse = _Data
                    Else
                        _Result = False
                    End If

                Catch ex As Exception
                    _Result = False
                    _SBErrMessage.AppendLine(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            _SBErrMessage.AppendLine(ex.Message)
            _Result = False
        End Try

        Return _Result

    End Function


    ''' <summary>
    ''' Same shape as the other sync calls: starttimestamp, then limit, parsed into the location
    ''' price sync response.
    ''' </summary>
    Public Function DoSyncAPI_SyncLocationPrices_ByStartTimestampAndLimit(paramRequest As SmartXilnexStore_SyncAPI_SyncLocationPrices_Params, _
                                          ByRef paramSuccessResponse As SmartXilnexStore_SyncAPI_SyncLocationPrices_Response, _
                                          ByRef paramJsonResult As String) As Boolean

        Dim _Result As Boolean = False
        Dim _HTTPUrl As String = Me.MyAPIUrl(paramRequest.APIEndPoint)

        ' This code does not encode StartTimeStamp; Limit 1000 adds "&limit=1000" after it.
        _HTTPUrl = String.Format("{0}?starttimestamp={1}&limit={2}", _HTTPUrl, paramRequest.StartTimeStamp, paramRequest.Limit.ToString())

        Dim settings As New JsonSerializerSettings()
        settings.NullValueHandling = NullValueHandling.Ignore
        settings.MissingMemberHandling = MissingMemberHandling.Ignore
        settings.StringEscapeHandling = StringEscapeHandling.Default

        Dim _SBErrMessage As New System.Text.StringBuilder
        Dim _JSON As Object
        Dim _JSONResponseString As String

        Try

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using _WebClient = New WebClient()

                _WebClient.Headers.Set("Content-Type", CONTENT_TYPE)
                _WebClient.Headers.Set("appid", FMyStore.XilnexAPIKeyAppID)
                _WebClient.Headers.Set("token", FMyStore.XilnexAPIKeyToken)
                _WebClient.Headers.Set("auth", FMyStore.XilnexAPIKeyAuth)

                Try
                    Dim reply As Byte() = _WebClient.DownloadData(_HTTPUrl)
                    _JSONResponseString = System.Text.Encoding.UTF8.GetString(reply)

                    _SBErrMessage.AppendLine(_JSONResponseString)
                    _SBErrMessage.AppendLine(String.Empty)

                    _JSON = JsonConvert.DeserializeObject(_JSONResponseString)
                    paramJsonResult = _JSON.ToString

                    Dim _Data As SmartXilnexStore_SyncAPI_SyncLocationPrices_Response = Nothing
                    _Data = JsonConvert.DeserializeObject(Of SmartXilnexStore_SyncAPI_SyncLocationPrices_Response)(_JSON.ToString, settings)

                    ' Only ok equal to "true" sets the result; every other outcome leaves False.
                    If _Data.ok.Equals("true") Then
                        _Result = True
                        paramSuccessResponse = _Data
                    Else
                        _Result = False
                    End If

                Catch ex As Exception
                    _Result = False
                    _SBErrMessage.AppendLine(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            _SBErrMessage.AppendLine(ex.Message)
            _Result = False
        End Try

        Return _Result

    End Function

#End Region 'Sync API Calls

#Region "Maintenance Calls"

    ''' <summary>
    ''' Pages through clients with limit and offset, building the URL the same way as the item and
    ''' company info calls and sharing their request, parse and ok rules.
    ''' </summary>
    Public Function DoClientsAPI_GetAllClients_ByOffsetAndLimit(paramRequest As SmartXilnexStore_ClientsAPI_GetAllClients_Params, _
                                    ByRef paramSuccessResponse As SmartXilnexStore_ClientsAPI_GetAllClients_Response, _
                                    ByRef paramJsonResult As String) As Boolean

        Dim _Result As Boolean = False
        Dim _HTTPUrl As String = Me.MyAPIUrl(paramRequest.APIEndPoint)

        ' Limit 50 with Offset 0 gives "...?limit=50&offset=0"; as elsewhere, the endpoint must
        ' not already contain a query string.
        _HTTPUrl = String.Format("{0}?limit={1}&offset={2}", _HTTPUrl, paramRequest.Limit.ToString(), paramRequest.Offset.ToString())

        Dim settings As New JsonSerializerSettings()
        settings.NullValueHandling = NullValueHandling.Ignore
        settings.MissingMemberHandling = MissingMemberHandling.Ignore
        settings.StringEscapeHandling = StringEscapeHandling.Default

        Dim _SBErrMessage As New System.Text.StringBuilder
        Dim _JSON As Object
        Dim _JSONResponseString As String

        Try

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using _WebClient = New WebClient()

                _WebClient.Headers.Set("Content-Type", CONTENT_TYPE)
                _WebClient.Headers.Set("appid", FMyStore.XilnexAPIKeyAppID)
                _WebClient.Headers.Set("token", FMyStore.XilnexAPIKeyToken)
                _WebClient.Headers.Set("auth", FMyStore.XilnexAPIKeyAuth)

                Try
                    Dim reply As Byte() = _WebClient.DownloadData(_HTTPUrl)
                    _JSONResponseString = System.Text.Encoding.UTF8.GetString(reply)

                    _SBErrMessage.AppendLine(_JSONResponseString)
                    _SBErrMessage.AppendLine(String.Empty)

                    _JSON = JsonConvert.DeserializeObject(_JSONResponseString)
                    ' Holds the indented JSON once parsing succeeds, independent of the later ok
                    ' check.
                    paramJsonResult = _JSON.ToString

                    Dim _Data As SmartXilnexStore_ClientsAPI_GetAllClients_Response = Nothing
                    _Data = JsonConvert.DeserializeObject(Of SmartXilnexStore_ClientsAPI_GetAllClients_Response)(_JSON.ToString, settings)

                    ' True and a filled paramSuccessResponse only when ok equals "true";
                    ' exceptions below and in the outer Catch also end in False.
                    If _Data.ok.Equals("true") Then
                        _Result = True
                        paramSuccessResponse = _Data
                    Else
                        _Result = False
                    End If

                Catch ex As Exception
                    _Result = False
                    _SBErrMessage.AppendLine(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            _SBErrMessage.AppendLine(ex.Message)
            _Result = False
        End Try

        Return _Result

    End Function

#End Region 'Maintenance Calls

End Class

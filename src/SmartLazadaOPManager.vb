' Wraps the Lazada Open Platform REST API for one store. Each call builds a signed query-string
' URL from the store's app key, app secret and access token, sends it, and maps the JSON reply
' onto typed success or error objects. The store held in MyStore is the only shared state:
' ServiceEndPointUrl, MyAPIName and MyAPIUrl read it to turn enum values into hosts and paths, and
' RequestUrlCommand combines them with a timestamp and an HMAC-SHA256 signature. Nearly every API
' method follows one sequence: fill a fresh parameter dictionary, pass it to RequestUrlCommand,
' issue the request, parse the body first as an error to decide the outcome, then parse it as the
' success type. Results come back through ByRef arguments and a Boolean, and several methods loop
' over offsets or date windows while updating DevExpress progress controls.
Imports System.Net
Imports Lazop.Api
Imports System.Text
Imports Newtonsoft.Json
Imports System.Web
Imports DevExpress.XtraEditors
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' One instance serves one store. Every method reads credentials and the region from MyStore at the
''' moment it runs, so replacing MyStore between calls redirects later calls to another store or
''' region without any other reset.
''' </summary>
Public Class SmartLazadaOPManager

    ''' <summary>
    ''' Sent as the sign_method parameter and describes the digest computed in RequestUrlCommand,
    ''' which always uses HMACSHA256. Changing this value without changing the hash class makes the
    ''' declared method and the actual signature disagree.
    ''' </summary>
    Private Const SIGN_METHOD As String = "sha256"

    ''' <summary>
    ''' The explicit values 0 to 5 let the region be stored or compared as a number. A new member
    ''' also needs a case in ServiceEndPointUrl, GetServiceEndPointRegionByString and
    ''' GetServiceEndPointRegionStringValue; without them it silently falls back to the Malaysia
    ''' host and the "my" code.
    ''' </summary>
    Public Enum ServiceEndPointRegion
        Singapore = 0
        Philippines = 1
        Indonesia = 2
        Thailand = 3
        Vietnam = 4
        Malaysia = 5
    End Enum

    ''' <summary>
    ''' RequestUrlCommand uses these member names, via ToString(), as literal query keys. Member
    ''' names must therefore match the wire names exactly, lowercase and underscores included.
    ''' Renaming a member changes the key that is signed and sent.
    ''' </summary>
    Public Enum LazadaParamName
        timestamp
        app_key
        access_token
        sign_method
        sign
    End Enum

    ''' <summary>
    ''' Each member needs a matching path in both MyAPIName and MyAPIUrl. A member missing from
    ''' those Select blocks reaches Case Else and gets an empty path. The signature is then computed
    ''' over the parameters alone, and the URL becomes the bare base address.
    ''' </summary>
    Public Enum LazadaAPI
        ProductAPI_CreateProduct
        ProductAPI_GetBrands
        ProductAPI_GetCategoryAttributes
        ProductAPI_GetCategoryTree
        ProductAPI_GetProducts
        ProductAPI_GetQCStatus
        ProductAPI_GetResponse
        ProductAPI_MigrateImage
        ProductAPI_MigrateImages
        ProductAPI_RemoveProduct
        ProductAPI_SetImages
        ProductAPI_UpdatePriceQuantity
        ProductAPI_UpdateProduct
        ProductAPI_UploadImage
        ProductAPI_GetBrandByPages
        OrderAPI_GetDocument
        OrderAPI_GetFailureReasons
        OrderAPI_GetMultipleOrderItems
        OrderAPI_GetOrder
        OrderAPI_GetOrderItems
        OrderAPI_GetOrders
        OrderAPI_SetInvoiceNumber
        OrderAPI_SetStatusToCanceled
        OrderAPI_SetStatusToPackedByMarketplace
        OrderAPI_SetStatusToReadyToShip
        FinanceAPI_GetPayoutStatus
        FinanceAPI_GetTransactionDetails
        LogisticsAPI_GetShipmentProviders
        SellerAPI_GetSeller
        SellerAPI_UpdateSeller
        SellerAPI_UpdateUser
        SellerAPI_GetMultiWarehouseBySeller
        SystemAPI_GenerateAccessToken
        SystemAPI_RefreshAccessToken
        DataMoatAPI_BatchLog
        DataMoatAPI_ComputeRisk
        DataMoatAPI_Login
        DataMoatAPI_Order
    End Enum

    ''' <summary>
    ''' Used only by GetAuthorizeURL, which builds the browser address where the seller grants
    ''' access and receives the authorization code that GenerateAccessToken later exchanges.
    ''' </summary>
    Const LAZADA_AUTHORIZE_URL As String = "https://auth.lazada.com/oauth/authorize"
    Const LAZADA_AUTHORIZE_REDIRECT_URL As String = "https://marketplace.example/marketplace/api"
    ''' <summary>
    ''' MyAPIUrl swaps in this host only for the two token calls. Every other API goes to the
    ''' regional host chosen by ServiceEndPointUrl.
    ''' </summary>
    Const LAZADA_SYSTEM_API_END_POINT As String = "https://auth.lazada.com/rest"

    ''' <summary>
    ''' Backing field for MyStore, first set by the constructor. No member checks it for Nothing.
    ''' With no store, the first call that reads a store property raises a NullReferenceException,
    ''' and that includes merely reading MyAPIUrl, because it consults ServiceEndPointUrl.
    ''' </summary>
    Private FMyStore As SmartLazadaOPStore
    Public Property MyStore As SmartLazadaOPStore
        Get
            Return FMyStore
        End Get
        Set(value As SmartLazadaOPStore)
            FMyStore = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses the regional REST host from MyStore.ServiceEndPointRegion. For example, a store set
    ''' to Thailand gets the Thai host, and a value outside the enum, such as 9 cast to the enum,
    ''' takes Case Else and gets the same host as Malaysia.
    ''' </summary>
    Public ReadOnly Property ServiceEndPointUrl As String
        Get
            Dim EndPointUrl As String = String.Empty

            Select Case MyStore.ServiceEndPointRegion
                Case ServiceEndPointRegion.Indonesia
                    EndPointUrl = "https://api.lazada.co.id/rest"
                Case ServiceEndPointRegion.Philippines
                    EndPointUrl = "https://api.lazada.com.ph/rest"
                Case ServiceEndPointRegion.Singapore
                    EndPointUrl = "https://api.lazada.sg/rest"
                Case ServiceEndPointRegion.Thailand
                    EndPointUrl = "https://api.lazada.co.th/rest"
                Case ServiceEndPointRegion.Vietnam
                    EndPointUrl = "https://api.lazada.vn/rest"
                Case ServiceEndPointRegion.Malaysia
                    EndPointUrl = "https://api.lazada.com.my/rest"
                Case Else
                    EndPointUrl = "https://api.lazada.com.my/rest"
            End Select

            Return EndPointUrl

        End Get
    End Property

    ''' <summary>
    ''' Returns only the API path, such as "/orders/get" for OrderAPI_GetOrders. RequestUrlCommand
    ''' places this path at the front of the signed string, and the SDK-based token methods hand it
    ''' to LazopRequest. The table must stay identical to the one in MyAPIUrl, because the signed
    ''' path comes from here while the URL actually requested comes from there.
    ''' </summary>
    Public ReadOnly Property MyAPIName(paramLazadaAPI As LazadaAPI) As String
        Get
            Dim APIName As String = String.Empty

            Select Case paramLazadaAPI
                Case LazadaAPI.ProductAPI_CreateProduct
                    APIName = "/product/create"
                Case LazadaAPI.ProductAPI_GetBrands
                    APIName = "/brands/get"
                Case LazadaAPI.ProductAPI_GetCategoryAttributes
                    APIName = "/category/attributes/get"
                Case LazadaAPI.ProductAPI_GetCategoryTree
                    APIName = "/category/tree/get"
                Case LazadaAPI.ProductAPI_GetProducts
                    APIName = "/products/get"
                Case LazadaAPI.ProductAPI_GetQCStatus
                    APIName = "/product/qc/status/get"
                Case LazadaAPI.ProductAPI_GetResponse
                    APIName = "/image/response/get"
                Case LazadaAPI.ProductAPI_MigrateImage
                    APIName = "/image/migrate"
                Case LazadaAPI.ProductAPI_MigrateImages
                    APIName = "/images/migrate"
                Case LazadaAPI.ProductAPI_RemoveProduct
                    APIName = "/product/remove"
                Case LazadaAPI.ProductAPI_SetImages
                    APIName = "/images/set"
                Case LazadaAPI.ProductAPI_UpdatePriceQuantity
                    APIName = "/product/price_quantity/update"
                Case LazadaAPI.ProductAPI_UpdateProduct
                    APIName = "/product/update"
                Case LazadaAPI.ProductAPI_UploadImage
                    APIName = "/image/upload"
                Case LazadaAPI.ProductAPI_GetBrandByPages
                    APIName = "/category/brands/query"
                Case LazadaAPI.OrderAPI_GetDocument
                    APIName = "/order/document/get"
                Case LazadaAPI.OrderAPI_GetFailureReasons
                    APIName = "/order/failure_reason/get"
                Case LazadaAPI.OrderAPI_GetMultipleOrderItems
                    APIName = "/orders/items/get"
                Case LazadaAPI.OrderAPI_GetOrder
                    APIName = "/order/get"
                Case LazadaAPI.OrderAPI_GetOrderItems
                    APIName = "/order/items/get"
                Case LazadaAPI.OrderAPI_GetOrders
                    APIName = "/orders/get"
                Case LazadaAPI.OrderAPI_SetInvoiceNumber
                    APIName = "/order/invoice_number/set"
                Case LazadaAPI.OrderAPI_SetStatusToCanceled
                    APIName = "/order/cancel"
                Case LazadaAPI.OrderAPI_SetStatusToPackedByMarketplace
                    APIName = "/order/pack"
                Case LazadaAPI.OrderAPI_SetStatusToReadyToShip
                    APIName = "/order/rts"
                Case LazadaAPI.FinanceAPI_GetPayoutStatus
                    APIName = "/finance/payout/status/get"
                Case LazadaAPI.FinanceAPI_GetTransactionDetails
                    APIName = "/finance/transaction/detail/get"
                Case LazadaAPI.LogisticsAPI_GetShipmentProviders
                    APIName = "/shipment/providers/get"
                Case LazadaAPI.SellerAPI_GetSeller
                    APIName = "/seller/get"
                Case LazadaAPI.SellerAPI_UpdateSeller
                    APIName = "/seller/update"
                Case LazadaAPI.SellerAPI_UpdateUser
                    APIName = "/user/update"
                Case LazadaAPI.SellerAPI_GetMultiWarehouseBySeller
                    APIName = "/seller/warehouse/get"
                Case LazadaAPI.SystemAPI_GenerateAccessToken
                    APIName = "/auth/token/create"
                Case LazadaAPI.SystemAPI_RefreshAccessToken
                    APIName = "/auth/token/refresh"
                Case LazadaAPI.DataMoatAPI_BatchLog
                    APIName = "/datamoat/batchlog"
                Case LazadaAPI.DataMoatAPI_ComputeRisk
                    APIName = "/datamoat/compute_risk"
                Case LazadaAPI.DataMoatAPI_Login
                    APIName = "/datamoat/login"
                Case LazadaAPI.DataMoatAPI_Order
                    APIName = "/datamoat/order"
                Case Else
                    APIName = String.Empty
            End Select

            Return APIName

        End Get
    End Property

    ''' <summary>
    ''' Default property, so an instance can be indexed directly as
    ''' manager(LazadaAPI.OrderAPI_GetOrders). It returns the full endpoint: the regional base plus
    ''' the same path MyAPIName gives. The two token APIs replace the base with the system host.
    ''' </summary>
    Default Public ReadOnly Property MyAPIUrl(paramLazadaAPI As LazadaAPI) As String
        Get
            ' The "{0}" format only copies the regional base. Because this runs before the Select,
            ' ServiceEndPointUrl, and therefore MyStore, must be available even for the token
            ' calls that later overwrite BaseUrl.
            Dim BaseUrl As String = String.Format("{0}", ServiceEndPointUrl)
            Dim APIName As String = String.Empty

            Select Case paramLazadaAPI
                Case LazadaAPI.ProductAPI_CreateProduct
                    APIName = "/product/create"
                Case LazadaAPI.ProductAPI_GetBrands
                    APIName = "/brands/get"
                Case LazadaAPI.ProductAPI_GetCategoryAttributes
                    APIName = "/category/attributes/get"
                Case LazadaAPI.ProductAPI_GetCategoryTree
                    APIName = "/category/tree/get"
                Case LazadaAPI.ProductAPI_GetProducts
                    APIName = "/products/get"
                Case LazadaAPI.ProductAPI_GetQCStatus
                    APIName = "/product/qc/status/get"
                Case LazadaAPI.ProductAPI_GetResponse
                    APIName = "/image/response/get"
                Case LazadaAPI.ProductAPI_MigrateImage
                    APIName = "/image/migrate"
                Case LazadaAPI.ProductAPI_MigrateImages
                    APIName = "/images/migrate"
                Case LazadaAPI.ProductAPI_RemoveProduct
                    APIName = "/product/remove"
                Case LazadaAPI.ProductAPI_SetImages
                    APIName = "/images/set"
                Case LazadaAPI.ProductAPI_UpdatePriceQuantity
                    APIName = "/product/price_quantity/update"
                Case LazadaAPI.ProductAPI_UpdateProduct
                    APIName = "/product/update"
                Case LazadaAPI.ProductAPI_UploadImage
                    APIName = "/image/upload"
                Case LazadaAPI.ProductAPI_GetBrandByPages
                    APIName = "/category/brands/query"
                Case LazadaAPI.OrderAPI_GetDocument
                    APIName = "/order/document/get"
                Case LazadaAPI.OrderAPI_GetFailureReasons
                    APIName = "/order/failure_reason/get"
                Case LazadaAPI.OrderAPI_GetMultipleOrderItems
                    APIName = "/orders/items/get"
                Case LazadaAPI.OrderAPI_GetOrder
                    APIName = "/order/get"
                Case LazadaAPI.OrderAPI_GetOrderItems
                    APIName = "/order/items/get"
                Case LazadaAPI.OrderAPI_GetOrders
                    APIName = "/orders/get"
                Case LazadaAPI.OrderAPI_SetInvoiceNumber
                    APIName = "/order/invoice_number/set"
                Case LazadaAPI.OrderAPI_SetStatusToCanceled
                    APIName = "/order/cancel"
                Case LazadaAPI.OrderAPI_SetStatusToPackedByMarketplace
                    APIName = "/order/pack"
                Case LazadaAPI.OrderAPI_SetStatusToReadyToShip
                    APIName = "/order/rts"
                Case LazadaAPI.FinanceAPI_GetPayoutStatus
                    APIName = "/finance/payout/status/get"
                Case LazadaAPI.FinanceAPI_GetTransactionDetails
                    APIName = "/finance/transaction/detail/get"
                Case LazadaAPI.LogisticsAPI_GetShipmentProviders
                    APIName = "/shipment/providers/get"
                Case LazadaAPI.SellerAPI_GetSeller
                    APIName = "/seller/get"
                Case LazadaAPI.SellerAPI_UpdateSeller
                    APIName = "/seller/update"
                Case LazadaAPI.SellerAPI_UpdateUser
                    APIName = "/user/update"
                Case LazadaAPI.SellerAPI_GetMultiWarehouseBySeller
                    APIName = "/seller/warehouse/get"
                Case LazadaAPI.SystemAPI_GenerateAccessToken
                    APIName = "/auth/token/create"
                    ' The token APIs ignore the store's region. A Singapore store and a Vietnam
                    ' store both create tokens against the same system host.
                    BaseUrl = LAZADA_SYSTEM_API_END_POINT
                Case LazadaAPI.SystemAPI_RefreshAccessToken
                    APIName = "/auth/token/refresh"
                    BaseUrl = LAZADA_SYSTEM_API_END_POINT
                Case LazadaAPI.DataMoatAPI_BatchLog
                    APIName = "/datamoat/batchlog"
                Case LazadaAPI.DataMoatAPI_ComputeRisk
                    APIName = "/datamoat/compute_risk"
                Case LazadaAPI.DataMoatAPI_Login
                    APIName = "/datamoat/login"
                Case LazadaAPI.DataMoatAPI_Order
                    APIName = "/datamoat/order"
                Case Else
                    APIName = String.Empty
            End Select

            ' Joins base and path with no separator, so every path in the table starts with "/".
            ' Example: the Singapore base plus "/orders/get" gives the Singapore host followed by
            ' "/rest/orders/get". An unmapped API yields the base alone.
            Return String.Format("{0}{1}", BaseUrl, APIName)

        End Get
    End Property

    ''' <summary>
    ''' The store passed in supplies region, app key, app secret, access token, refresh token and
    ''' authorization code to every later call. No copy is taken, so later edits to that store
    ''' object are seen by this manager.
    ''' </summary>
    Public Sub New(paramLazadaStore As SmartLazadaOPStore)
        FMyStore = paramLazadaStore
    End Sub

    ''' <summary>
    ''' Builds the complete signed GET URL for one API call and mutates paramParameters along the
    ''' way, adding timestamp, app_key, access_token (except for token calls), sign_method and
    ''' finally sign. Callers must pass a fresh dictionary that holds none of those keys.
    ''' Dictionary.Add throws ArgumentException on a duplicate key, so reusing a dictionary for a
    ''' second call fails. Every API method here builds a new dictionary per request for that
    ''' reason.
    ''' </summary>
    Public Function RequestUrlCommand(paramLazadaAPI As LazadaAPI, paramParameters As IDictionary(Of String, String)) As String
        Dim requestURL As String = String.Empty

        '1 - Add or add override <Key, Value> pairs, these two are mandatory to generate signature and call Lazada API
        Dim unixTimestamp As Long = CLng((DateTime.UtcNow - New DateTimeOffset(1970, 1, 1, 0, 0, 0, TimeSpan.Zero)).TotalMilliseconds())
        paramParameters.Add(LazadaParamName.timestamp.ToString(), unixTimestamp.ToString)
        paramParameters.Add(LazadaParamName.app_key.ToString(), Me.MyStore.LazadaAppKey)
        ' The token-creation and token-refresh calls run before an access token exists or while it
        ' is being replaced, so only they omit access_token. Every other API gets the store's
        ' token added.
        If paramLazadaAPI = LazadaAPI.SystemAPI_RefreshAccessToken Or paramLazadaAPI = LazadaAPI.SystemAPI_GenerateAccessToken Then
            'Access Token cannot be added if access is GenerateAccessToken or RefreshAccessToken
        Else
            ' The token is stored already URL-encoded. Both the signed string built below and the
            ' query-string loop later see this encoded text; the loop encodes it again when
            ' writing the URL.
            paramParameters.Add(LazadaParamName.access_token.ToString(), URLEncode(Me.MyStore.LazadaAccessToken))
        End If
        paramParameters.Add(LazadaParamName.sign_method.ToString(), SIGN_METHOD)

        '2 - Sort parameters by Name of the <Key, Value> pair in ASCII code
        Dim sortedParameters As IDictionary(Of String, String) = New SortedDictionary(Of String, String)(paramParameters, StringComparer.Ordinal)

        '3 - Concatenate all parameters returning String.
        Dim concatenatedResult As StringBuilder = New StringBuilder()
        ' The string to sign is the API path followed by each key and value with no separators,
        ' with keys in ordinal (byte) order, so uppercase letters sort before lowercase. For
        ' GetBrands with offset 0 and limit 1000, the order is access_token, app_key, limit,
        ' offset, sign_method, timestamp. That gives "/brands/get" + "access_token…" + "app_key…"
        ' + "limit1000" + "offset0" + "sign_methodsha256" + "timestamp…".
        concatenatedResult.Append(Me.MyAPIName(paramLazadaAPI))
        For Each param In sortedParameters
            ' Pairs with an empty or Nothing key or value are left out of the signed string. The
            ' query-string loop below applies the same test, so a parameter is either both signed
            ' and sent, or neither.
            If Not String.IsNullOrEmpty(param.Key) AndAlso Not String.IsNullOrEmpty(param.Value) Then
                concatenatedResult.Append(param.Key).Append(param.Value)
            End If
        Next

        '4 - Encode concatenated parameters with HMAC generator with sign using hmacsha256 algorithm
        Dim encryptedByte As Byte() = Nothing
        ' HMAC-SHA256 keyed with the UTF-8 bytes of the app secret over the UTF-8 bytes of the
        ' concatenated string. The result is always 32 bytes. The sign parameter is added only
        ' after this digest, so it never becomes part of its own input.
        encryptedByte = New HMACSHA256(Encoding.UTF8.GetBytes(MyStore.LazadaAppSecret)).ComputeHash(Encoding.UTF8.GetBytes(concatenatedResult.ToString))

        '5 - Convert the result of signature param to hexadecimal value
        Dim hexSignature As StringBuilder = New StringBuilder()
        ' "X2" renders each byte as two uppercase hex digits: byte 10 becomes "0A" and byte 255
        ' becomes "FF". The 32-byte digest therefore becomes a 64-character signature. Hex
        ' characters are unchanged by URL encoding, so the encode calls applied to it leave it as
        ' is.
        For index As Integer = 0 To encryptedByte.Length - 1
            hexSignature.Append(encryptedByte(index).ToString("X2"))
        Next

        '6 - Add sign parameter into parameter map
        paramParameters.Add(LazadaParamName.sign.ToString(), URLEncode(hexSignature.ToString))

        '7 - Return Request URL Command
        Dim sortedParameterList As IDictionary(Of String, String) = New SortedDictionary(Of String, String)(paramParameters, StringComparer.Ordinal)
        Dim requestCommand As StringBuilder = New StringBuilder()
        ' The URL starts with the full endpoint from the default property and a "?". The sorted
        ' pairs, which now include sign, follow as key=value joined by "&". Ordinal order places
        ' "sign" just before "sign_method", because "sign" is a prefix of it.
        requestCommand.AppendFormat("{0}?", Me.MyAPIUrl(paramLazadaAPI))
        ' Counts every pair, including any that the empty-value test below skips. rowCount
        ' advances for skipped pairs too, so "last row" means the last pair in sorted order,
        ' whether or not it is written.
        Dim totalRowCount As Integer = sortedParameterList.Count
        Dim rowCount As Integer = 1
        ' Only values pass through URLEncode; keys are written as they are. Every key used by the
        ' methods here is plain ASCII letters and underscores, which need no escaping.
        For Each pair As KeyValuePair(Of String, String) In sortedParameterList
            If Not String.IsNullOrEmpty(pair.Key) AndAlso Not String.IsNullOrEmpty(pair.Value) Then
                ' The final pair is written without a trailing "&". For a typical call the last
                ' key is timestamp, but caller keys that sort after it, such as update_after or
                ' userIp, become the last pair instead.
                If rowCount = totalRowCount Then
                    'Last row
                    requestCommand.Append(pair.Key).Append("=").Append(URLEncode(pair.Value))
                Else
                    requestCommand.Append(pair.Key).Append("=").Append(URLEncode(pair.Value)).Append("&")
                End If
            End If
            ' Incremented outside the empty-value test so that it stays aligned with
            ' totalRowCount, which also counts skipped pairs.
            rowCount = rowCount + 1
        Next

        Return requestCommand.ToString()

    End Function

    ''' <summary>
    ''' Shared, so no store or instance is needed. It only formats a browser URL with
    ''' response_type=code and force_auth=true. Region and client ID are inserted as given, without
    ''' URL encoding, so they should already be URL-safe. The region is typically a code such as the
    ''' one from GetServiceEndPointRegionStringValue.
    ''' </summary>
    Public Shared Function GetAuthorizeURL(paramLazadaRegion As String, paramClientID As String) As String
        Dim AuthorizeURL As String = String.Empty

        AuthorizeURL = String.Format("{0}?response_type=code&force_auth=true&country={1}&redirect_uri={2}&client_id={3}", LAZADA_AUTHORIZE_URL, paramLazadaRegion, LAZADA_AUTHORIZE_REDIRECT_URL, paramClientID)

        Return AuthorizeURL

    End Function

#Region "SystemAPI"
    ''' <summary>
    ''' Exchanges the store's authorization code for tokens through the Lazop SDK client rather than
    ''' HttpWebRequest. It returns True when the SDK response is not flagged as an error. The new
    ''' tokens come back only through paramSuccessResponse; nothing here writes them to MyStore.
    ''' paramRequestUrl receives the locally signed command string, and paramJsonResult receives the
    ''' raw body.
    ''' </summary>
    Public Function GenerateAccessToken(ByRef paramSuccessResponse As SmartLazadaOP_SystemAPI_GenerateAccessToken, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim Result As Boolean = False

        '1 - SMT API Request URL      :   /auth/token/create
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.SystemAPI_GenerateAccessToken

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        ' The parameter that goes into the local signature. The same code is added separately to
        ' the SDK request below, because the SDK request never sees this dictionary.
        Params.Add("code", MyStore.LazadaAuthorizeCode)

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        ' The signed command string becomes the client's address argument, and the key and secret
        ' go to the SDK as well. The SDK request below carries only the API path and the code. The
        ' timestamp, sign_method and sign that RequestUrlCommand added exist only inside
        ' RequestURLCommand.
        Dim client As ILazopClient = New LazopClient(RequestURLCommand, MyStore.LazadaAppKey, MyStore.LazadaAppSecret)
        Dim Request As LazopRequest = New LazopRequest
        Request.SetApiName(Me.MyAPIName(MyLazadaAPI))
        Request.AddApiParameter("code", MyStore.LazadaAuthorizeCode)

        Dim strResponse As String

        Try
            ' Execute, and everything after it, runs inside the Try. A transport or SDK exception
            ' therefore becomes a "GENERIC ERROR" result instead of escaping to the caller.
            Dim response As LazopResponse = client.Execute(Request)

            strResponse = response.Body

            paramJsonResult = response.Body
            paramRequestUrl = RequestURLCommand

            Dim resultObj As Object = JsonConvert.DeserializeObject(response.Body)

            ' NullValueHandling.Ignore skips JSON nulls instead of assigning them.
            ' MissingMemberHandling.Ignore lets JSON properties with no matching member pass
            ' without an exception, which is what lets the same body be tried against more than
            ' one response class.
            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            ' Unlike the HttpWebRequest-based methods, which look for a Message after parsing,
            ' this method takes the outcome from the SDK's IsError flag.
            If response.IsError() Then
                'RESPONSE ERROR - DESERIALIZE TO CLASS OF ERROR
                Result = False
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                ' If the error body cannot be parsed, LazadaErrorResponse becomes Nothing and the
                ' guard below leaves paramErrorResponse holding whatever the caller passed in,
                ' while the method still returns False.
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(response.Body, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'RESPONSE SUCCESS - DESERIALIZE TO CLASS OF SUCCESS
                Result = True
                ' Same pattern for success: a body that fails to parse leaves paramSuccessResponse
                ' as the caller passed it, even though Result is already True. Callers should
                ' therefore check the object as well as the Boolean.
                Dim LazadaSuccessResponse As SmartLazadaOP_SystemAPI_GenerateAccessToken = New SmartLazadaOP_SystemAPI_GenerateAccessToken
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_SystemAPI_GenerateAccessToken)(response.Body, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If
        Catch ex As Exception
            ' Any exception produces a new error object whose Type is the literal "GENERIC ERROR".
            ' Callers can test for that literal to tell local failures (network, SDK, parsing)
            ' apart from errors returned by the API.
            Result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Same flow as GenerateAccessToken, but it sends the store's refresh token to the refresh
    ''' endpoint on the system host. The renewed tokens come back only in paramSuccessResponse;
    ''' MyStore is not updated here.
    ''' </summary>
    Public Function GetRefreshToken(ByRef paramSuccessResponse As SmartLazadaOP_SystemAPI_RefreshAccessToken, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim Result As Boolean = False

        '1 - SMT API Request URL      :   /auth/token/refresh
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.SystemAPI_RefreshAccessToken

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        ' The refresh token is read from MyStore twice, once for the signed command and once for
        ' the SDK request. Both reads happen before any network call, so the two copies always
        ' match.
        Params.Add("refresh_token", MyStore.RefreshToken)

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        ' As in GenerateAccessToken, the SDK client receives the locally signed command as its
        ' address, and the request object carries only the API path and the refresh_token.
        Dim client As ILazopClient = New LazopClient(RequestURLCommand, MyStore.LazadaAppKey, MyStore.LazadaAppSecret)
        Dim Request As LazopRequest = New LazopRequest
        Request.SetApiName(Me.MyAPIName(MyLazadaAPI))
        Request.AddApiParameter("refresh_token", MyStore.RefreshToken)

        Dim strResponse As String

        Try
            Dim response As LazopResponse = client.Execute(Request)

            strResponse = response.Body

            paramJsonResult = response.Body
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(response.Body)
            ' Success or failure is decided by the SDK's IsError flag, not by looking for a
            ' Message in the parsed body.
            If response.IsError() Then
                'RESPONSE ERROR - DESERIALIZE TO CLASS OF ERROR
                Result = False
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(response.Body, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'RESPONSE SUCCESS - DESERIALIZE TO CLASS OF SUCCESS
                Result = True
                Dim LazadaSuccessResponse As SmartLazadaOP_SystemAPI_RefreshAccessToken = New SmartLazadaOP_SystemAPI_RefreshAccessToken
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_SystemAPI_RefreshAccessToken)(response.Body, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If
        Catch ex As Exception
            Result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return Result

    End Function

#End Region

#Region "sellerAPI"
    ''' <summary>
    ''' Shows the HttpWebRequest pattern that most later methods repeat. It signs the parameters,
    ''' issues the request, reads the whole body, and parses it as SmartLazadaOP_ErrorResponse. A
    ''' non-null Message means failure; otherwise the body is parsed again as the method's success
    ''' type. Here the parameter asks for warehouse addresses only.
    ''' </summary>
    Public Function GetMultiWarehouseBySeller(ByRef paramSuccessResponse As SmartLazadaOP_SellerAPI_GetMultiWarehouseBySeller, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /seller/warehouse/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.SellerAPI_GetMultiWarehouseBySeller

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        ' The value is the literal JSON array ["warehouse"]. Its brackets and quotes are signed as
        ' they are and percent-encoded only when written into the query string.
        Params.Add("addressTypes", "[""warehouse""]")

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        ' New Uri and WebRequest.Create run before the Try. A malformed command string throws a
        ' UriFormatException straight to the caller instead of being turned into
        ' paramErrorResponse.
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        ' HttpWebRequest sends these credentials only when the server issues an authentication
        ' challenge. The app key and signature that identify the call travel in the query string
        ' built by RequestUrlCommand.
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try
            ' GetResponse throws a WebException for HTTP error statuses. Such responses go to the
            ' outer Catch with only the exception message, and their body is never read.
            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            ' ReadToEnd consumes the whole stream, so the body executes at most once. With an
            ' empty stream Peek returns -1 straight away and strResponse stays String.Empty.
            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            ' The out values are assigned only after a complete read. If the request throws,
            ' paramJsonResult and paramRequestUrl keep whatever the caller passed in.
            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                ' Every body is first read as the error type. Because missing members are ignored,
                ' a success body simply yields an object whose Message is Nothing. Json.NET
                ' returns Nothing for an empty string, so an empty body leaves paramErrorResponse
                ' as Nothing as well.
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            ' The only failure test. A body that carries a message property counts as an error;
            ' anything else counts as success. With an empty body, both parses yield Nothing, so
            ' the method returns True and leaves paramSuccessResponse as the caller passed it.
            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    ' Parses the same text a second time, giving the same result as above, and
                    ' assigns it only when it is not Nothing. paramErrorResponse therefore always
                    ' ends up holding the parsed error object on this branch.
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim LazadaSuccessResponse As SmartLazadaOP_SellerAPI_GetMultiWarehouseBySeller = New SmartLazadaOP_SellerAPI_GetMultiWarehouseBySeller
                Try
                    ' A parse failure here yields Nothing and leaves the caller's success object
                    ' untouched, while result stays True.
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_SellerAPI_GetMultiWarehouseBySeller)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            ' Local failures, including HTTP error statuses raised by GetResponse, are reported
            ' with the fixed Type "GENERIC ERROR" and the exception text as Message.
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
#End Region

#Region "ProductAPI"

#Region "ProductAPI_GetProducts"
    ''' <summary>
    ''' Requests /products/get with filter=all and no offset or limit, so only the server's default
    ''' first page comes back. GetProducts_FullBatch calls this overload just to read the total
    ''' product count before paging.
    ''' </summary>
    Public Function GetProducts(ByRef paramSuccessResponse As SmartLazadaOP_ProductAPI_GetProducts, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /products/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.ProductAPI_GetProducts

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("filter", "all")

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try
            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim LazadaSuccessResponse As SmartLazadaOP_ProductAPI_GetProducts = New SmartLazadaOP_ProductAPI_GetProducts
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ProductAPI_GetProducts)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Paged overload. offset is a record position and limit is the page size, both sent as decimal
    ''' strings. For example, offset 100 with limit 50 asks for records 101 to 150. Apart from the
    ''' two extra parameters it follows the same request and parsing steps as the overload above.
    ''' </summary>
    Public Function GetProducts(ByRef paramSuccessResponse As SmartLazadaOP_ProductAPI_GetProducts, paramOffset As Integer, paramLimit As Integer, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /products/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.ProductAPI_GetProducts

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("filter", "all")
        Params.Add("offset", paramOffset.ToString)
        Params.Add("limit", paramLimit.ToString)

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try

            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            ' A page that parses with no Message counts as success even if it holds no products.
            ' Callers that page must detect the end from the data itself.
            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)
                Dim LazadaSuccessResponse As SmartLazadaOP_ProductAPI_GetProducts = New SmartLazadaOP_ProductAPI_GetProducts
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ProductAPI_GetProducts)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
    ''' <summary>
    ''' Reads the total product count with the unpaged GetProducts, then requests pages of 50 with
    ''' the paged overload until the computed page count is reached. Both out lists are replaced
    ''' with newly created lists rather than appended to. paramRequestUrl gets one URL per line, and
    ''' paramJsonResult gets each successful page's JSON followed by two blank lines.
    ''' </summary>
    Public Function GetProducts_FullBatch(ByRef paramSuccessResponse As List(Of SmartLazadaOP_ProductAPI_GetProducts), ByRef paramErrorResponse As List(Of SmartLazadaOP_ErrorResponse), ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        Dim SuccessProduct As SmartLazadaOP_ProductAPI_GetProducts = Nothing
        Dim SuccessProductError As SmartLazadaOP_ErrorResponse = Nothing
        Dim ResultRequestUrl As String = String.Empty
        Dim ResultJsonResult As String = String.Empty
        Dim MaxProduct As Integer = 0

        ' If the first call fails, MaxProduct stays 0. The loop below still runs once and requests
        ' offset 0.
        If Me.GetProducts(SuccessProduct, SuccessProductError, ResultRequestUrl, ResultJsonResult) Then
            MaxProduct = SuccessProduct.Data.Total_Products
        Else
            MaxProduct = 0
        End If


        Dim batchSize As Integer = 50
        ' One page more than the whole pages. Math.Floor returns a Double that is narrowed on
        ' assignment. With 120 products: 120/50 = 2.4, floor 2, plus 1 gives 3 requests at offsets
        ' 0, 50 and 100. With 100 products it is also 3, and the third page starts past the end.
        ' With 0 products it is 1.
        Dim loopSize As Integer = Math.Floor((MaxProduct / batchSize)) + 1
        Dim Offset As Integer

        Dim sbRequestURL As StringBuilder = New StringBuilder
        Dim sbJsonResult As StringBuilder = New StringBuilder
        Dim success As List(Of SmartLazadaOP_ProductAPI_GetProducts) = New List(Of SmartLazadaOP_ProductAPI_GetProducts)
        Dim errors As List(Of SmartLazadaOP_ErrorResponse) = New List(Of SmartLazadaOP_ErrorResponse)

        ' SuccessProduct and SuccessProductError are reused across iterations. The paged
        ' GetProducts overwrites them, and each page's object is added to a list right after its
        ' call, before the next call changes them.
        For Index As Integer = 1 To loopSize Step 1

            '1 - Calculate OFFSET
            Offset = (Index - 1) * batchSize

            '2 - Invoke GetProducts by Batch
            If Me.GetProducts(SuccessProduct, Offset, batchSize, SuccessProductError, ResultRequestUrl, ResultJsonResult) Then
                ' The same variable is overwritten on the next iteration. The list keeps each page
                ' because every successful call assigns SuccessProduct a newly deserialized
                ' object.
                success.Add(SuccessProduct)
                sbJsonResult.AppendLine(ResultJsonResult)
                sbJsonResult.AppendLine(String.Empty)
                sbJsonResult.AppendLine(String.Empty)
            Else
                ' A failed page is recorded and the loop continues with the next offset, so one
                ' bad page does not stop the batch.
                errors.Add(SuccessProductError)
            End If

            ' Appended for every page, success or not. When a page's call throws before reaching
            ' the assignment, ResultRequestUrl still holds the previous page's URL, and that value
            ' is what gets appended.
            sbRequestURL.AppendLine(ResultRequestUrl)
        Next

        paramRequestUrl = sbRequestURL.ToString
        paramJsonResult = sbJsonResult.ToString

        paramSuccessResponse = success
        paramErrorResponse = errors

        Return result

    End Function
    ''' <summary>
    ''' Filters /products/get by seller SKU. paramSellerSKU is placed in sku_seller_list exactly as
    ''' given and is only URL-encoded on send, so the caller must supply whatever list format the
    ''' API expects.
    ''' </summary>
    Public Function GetProducts_BySellerSKU(ByRef paramSuccessResponse As SmartLazadaOP_ProductAPI_GetProducts, paramSellerSKU As String, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /products/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.ProductAPI_GetProducts

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("filter", "all")
        Params.Add("sku_seller_list", paramSellerSKU)

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try
            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim LazadaSuccessResponse As SmartLazadaOP_ProductAPI_GetProducts = New SmartLazadaOP_ProductAPI_GetProducts
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ProductAPI_GetProducts)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
    ''' <summary>
    ''' Pages through /products/get 50 records at a time until a page comes back with no products,
    ''' the API returns an error, or an exception occurs. Each successful page is added to
    ''' paramSuccessResponse, which must already be a list because it is appended to, not assigned.
    ''' paramRequestUrl and paramJsonResult end up describing only the last page requested.
    ''' </summary>
    Public Function GetAllProducts(ByRef paramSuccessResponse As List(Of SmartLazadaOP_ProductAPI_GetProducts), ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        Dim getRecordCount As Boolean = True
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.ProductAPI_GetProducts
        Dim RequestURLCommand As String
        Dim offSet As Integer = 0
        Dim limit As Integer = 50

        ' Example with 120 products: offsets 0, 50, 100 and 150 are requested. The fourth page is
        ' empty, so the loop stops after 4 calls. The empty page is still added to the list,
        ' because the Add comes before the emptiness test.
        While getRecordCount
            '1 - SMT API Request URL      :   /products/get

            '2 - Parameters
            Dim Params As New Dictionary(Of String, String)
            Params.Add("filter", "all")
            Params.Add("offset", offSet.ToString)
            Params.Add("limit", limit.ToString)

            '3 - signature and RequestURLCommand
            RequestURLCommand = Me.RequestUrlCommand(MyLazadaAPI, Params)

            '4 - Send to SMT
            Dim request As Net.HttpWebRequest
            Dim uri As Uri = New Uri(RequestURLCommand)
            Dim response As Net.HttpWebResponse
            Dim resStream As IO.Stream
            Dim strResponse As String = String.Empty

            'Create API Request
            request = WebRequest.Create(uri)
            request.Method = "GET"
            request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

            Try
                response = request.GetResponse()
                resStream = response.GetResponseStream()

                Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

                Do While sr.Peek() >= 0
                    strResponse = sr.ReadToEnd()
                Loop
                response.Close()

                paramJsonResult = strResponse
                paramRequestUrl = RequestURLCommand

                Dim SerializerSettings As New JsonSerializerSettings
                SerializerSettings.NullValueHandling = NullValueHandling.Ignore
                SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

                Try
                    paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    paramErrorResponse = Nothing
                End Try

                If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                    result = True
                Else
                    result = False
                    ' An API error ends paging immediately. Pages already collected stay in
                    ' paramSuccessResponse, and the error object is left in paramErrorResponse.
                    getRecordCount = False
                End If

                If result = False Then
                    'ERROR RESPONSE
                    Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)
                    Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                    Try
                        LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                    Catch ex As Exception
                        LazadaErrorResponse = Nothing
                    End Try
                    If Not LazadaErrorResponse Is Nothing Then
                        paramErrorResponse = LazadaErrorResponse
                    End If

                Else
                    'SUCCESS RESPONSE
                    Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)
                    Dim LazadaSuccessResponse As SmartLazadaOP_ProductAPI_GetProducts = New SmartLazadaOP_ProductAPI_GetProducts
                    Try
                        LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ProductAPI_GetProducts)(strResponse, SerializerSettings)
                    Catch ex As Exception
                        LazadaSuccessResponse = Nothing
                    End Try
                    If Not LazadaSuccessResponse Is Nothing Then
                        paramSuccessResponse.Add(LazadaSuccessResponse)
                    End If

                    ' The loop ends on an empty product list. If the success body could not be
                    ' parsed, LazadaSuccessResponse is Nothing, this line throws, and the Catch
                    ' below records a generic error and stops the loop.
                    If LazadaSuccessResponse.Data.Products.Count = 0 Then
                        getRecordCount = False
                    End If
                End If

            Catch ex As Exception
                result = False
                getRecordCount = False
                paramErrorResponse = New SmartLazadaOP_ErrorResponse
                paramErrorResponse.Message = ex.Message
                paramErrorResponse.Type = "GENERIC ERROR"
            End Try

            ' Advances after every iteration, including the last one. The value is not read once
            ' the loop has ended.
            offSet += limit
        End While

        Return result

    End Function
#End Region

#Region "GetCategoryTree_ProductAPI"
    ''' <summary>
    ''' No API-specific parameters, so the signed string is just the path followed by the common
    ''' parameters. The reply is parsed as SmartLazadaOP_ProductAPI_GetCategoryTree using the same
    ''' error-first test as the other GET methods.
    ''' </summary>
    Public Function GetCategoryTree(ByRef paramSuccessResponse As SmartLazadaOP_ProductAPI_GetCategoryTree, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /category/tree/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.ProductAPI_GetCategoryTree

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try
            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim LazadaSuccessResponse As SmartLazadaOP_ProductAPI_GetCategoryTree = New SmartLazadaOP_ProductAPI_GetCategoryTree
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ProductAPI_GetCategoryTree)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
#End Region

#Region "GetCategoryAttributes_ProductAPI"
    ''' <summary>
    ''' Fetches the attributes of one category given by paramPrimaryCategoryID. Note the parameter
    ''' order: the category ID comes after paramErrorResponse, unlike the paged methods where inputs
    ''' precede the error argument.
    ''' </summary>
    Public Function GetCategoryAttributes(ByRef paramSuccessResponse As SmartLazadaOP_ProductAPI_GetCategoryAttributes, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, paramPrimaryCategoryID As String, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /category/attributes/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.ProductAPI_GetCategoryAttributes

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("primary_category_id", paramPrimaryCategoryID)

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try
            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim LazadaSuccessResponse As SmartLazadaOP_ProductAPI_GetCategoryAttributes = New SmartLazadaOP_ProductAPI_GetCategoryAttributes
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ProductAPI_GetCategoryAttributes)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
#End Region

#Region "CreateProduct_ProductAPI"
    ''' <summary>
    ''' Sends the caller's payload string as a single query parameter. The whole payload is
    ''' URL-encoded, signed and carried in the URL, even though the method is POST; no request body
    ''' is written. The payload content is entirely the caller's responsibility.
    ''' </summary>
    Public Function CreateProduct(ByRef paramSuccessResponse As SmartLazadaOP_ProductAPI_CreateProduct, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, paramCreateProductPayload As String, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /product/create
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.ProductAPI_CreateProduct

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("payload", paramCreateProductPayload)

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        ' Only the verb differs from the GET methods. Signing, reading the response and parsing
        ' follow the same steps.
        request.Method = "POST"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try
            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim LazadaSuccessResponse As SmartLazadaOP_ProductAPI_CreateProduct = New SmartLazadaOP_ProductAPI_CreateProduct
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ProductAPI_CreateProduct)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
#End Region

#Region "GetBrands_ProductAPI"
    ''' <summary>
    ''' Requests one page of brands. The Integer offset and limit are converted implicitly to
    ''' strings when added, giving the same text as ToString, for example "1000".
    ''' </summary>
    Public Function GetBrands(ByRef paramSuccessResponse As SmartLazadaOP_ProductAPI_GetBrands, paramOffset As Integer, paramLimit As Integer, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /brands/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.ProductAPI_GetBrands

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("offset", paramOffset)
        Params.Add("limit", paramLimit)

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try
            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim LazadaSuccessResponse As SmartLazadaOP_ProductAPI_GetBrands = New SmartLazadaOP_ProductAPI_GetBrands
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ProductAPI_GetBrands)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
    ''' <summary>
    ''' Calls GetBrands in pages of 1000 until a call fails or a page has no data. Result becomes
    ''' True as soon as any page succeeds and is never reset. Out lists are replaced with new lists.
    ''' URLs and JSON are appended for every attempt, with the JSON blocks separated by two blank
    ''' lines.
    ''' </summary>
    Public Function GetBrands_FullBatch(ByRef paramSuccessResponse As List(Of SmartLazadaOP_ProductAPI_GetBrands), ByRef paramErrorResponse As List(Of SmartLazadaOP_ErrorResponse), ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim Result As Boolean = False


        Dim ResultGetBrands As SmartLazadaOP_ProductAPI_GetBrands = Nothing
        Dim ResultGetBrands_Error As SmartLazadaOP_ErrorResponse = Nothing
        Dim ResultgetBrands_RequestUrl As String = String.Empty
        Dim ResultGetBrands_JsonResult As String = String.Empty

        Dim sbRequestURL As StringBuilder = New StringBuilder
        Dim sbJsonResult As StringBuilder = New StringBuilder
        Dim success As List(Of SmartLazadaOP_ProductAPI_GetBrands) = New List(Of SmartLazadaOP_ProductAPI_GetBrands)
        Dim errors As List(Of SmartLazadaOP_ErrorResponse) = New List(Of SmartLazadaOP_ErrorResponse)

        Dim offset As Integer = 0
        Dim limit As Integer = 1000
        Dim getRecordCount As Boolean = True

        While getRecordCount
            ' ResultGetBrands is reused. A failed call leaves the previous page's object in it,
            ' but getRecordCount is already False by then, so the emptiness check below cannot
            ' restart the loop.
            If Me.GetBrands(ResultGetBrands, offset, limit, ResultGetBrands_Error, ResultgetBrands_RequestUrl, ResultGetBrands_JsonResult) Then
                success.Add(ResultGetBrands)
                Result = True
            Else
                getRecordCount = False
                errors.Add(ResultGetBrands_Error)
            End If
            ' Example with 2300 brands: calls at offsets 0, 1000, 2000 and 3000. The fourth call
            ' returns no data, which ends the loop. That empty page is also in the success list,
            ' because it was added before the check.
            offset = offset + limit

            sbRequestURL.AppendLine(ResultgetBrands_RequestUrl)
            sbJsonResult.AppendLine(ResultGetBrands_JsonResult)
            sbJsonResult.AppendLine()
            sbJsonResult.AppendLine()

            ' ResultGetBrands is Nothing only when no call has assigned it yet, for example when
            ' the very first request fails. Otherwise the stop condition is a Data collection with
            ' Count 0.
            If ResultGetBrands Is Nothing OrElse ResultGetBrands.Data.Count = 0 Then
                'No More Record - Quit
                getRecordCount = False
            End If

        End While

        paramRequestUrl = sbRequestURL.ToString
        paramJsonResult = sbJsonResult.ToString

        paramSuccessResponse = success
        paramErrorResponse = errors

        Return Result

    End Function

    ''' <summary>
    ''' Pages through /category/brands/query in blocks of 200, appending each page to
    ''' paramSuccessResponse. Both out lists must be existing lists, because they are appended to.
    ''' Only exceptions add entries to paramErrorResponse; a reply without data simply ends the
    ''' loop. paramRequestUrl and paramJsonResult hold the last request made.
    ''' </summary>
    Public Function GetBrandByPages(ByRef paramSuccessResponse As List(Of SmartLazadaOP_ProductAPI_GetBrandByPages), ByRef paramErrorResponse As List(Of SmartLazadaOP_ErrorResponse), ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim Result As Boolean = False

        Dim resultErrorResponse As SmartLazadaOP_ErrorResponse = Nothing
        Dim resultRequestUrl As String = String.Empty
        Dim resultJsonResult As String = String.Empty

        Dim offset As Integer = 0
        Dim limit As Integer = 200
        Dim getRecordCount As Boolean = True

        While getRecordCount
            '1 - SMT API Request URL      :   /category/brands/query
            Dim MyLazadaAPI As LazadaAPI = LazadaAPI.ProductAPI_GetBrandByPages

            '2 - Parameters
            Dim Params As New Dictionary(Of String, String)
            ' This endpoint names its paging parameters startRow and pageSize instead of offset
            ' and limit. The Integers are converted implicitly to strings, for example "0" and
            ' "200".
            Params.Add("startRow", offset)
            Params.Add("pageSize", limit)

            '3 - signature and RequestURLCommand
            Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

            '4 - Send to SMT
            Dim request As Net.HttpWebRequest
            Dim uri As Uri = New Uri(RequestURLCommand)
            Dim response As Net.HttpWebResponse
            Dim resStream As IO.Stream
            Dim strResponse As String = String.Empty

            'Create API Request
            request = WebRequest.Create(uri)
            request.Method = "GET"
            request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

            Try
                response = request.GetResponse()
                resStream = response.GetResponseStream()

                Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

                Do While sr.Peek() >= 0
                    strResponse = sr.ReadToEnd()
                Loop
                response.Close()

                paramJsonResult = strResponse
                paramRequestUrl = RequestURLCommand

                Dim SerializerSettings As New JsonSerializerSettings
                SerializerSettings.NullValueHandling = NullValueHandling.Ignore
                SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

                Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

                Dim resultBrand As SmartLazadaOP_ProductAPI_GetBrandByPages = New SmartLazadaOP_ProductAPI_GetBrandByPages
                Try
                    resultBrand = JsonConvert.DeserializeObject(Of SmartLazadaOP_ProductAPI_GetBrandByPages)(strResponse, SerializerSettings)
                Catch ex As Exception
                    resultBrand = Nothing
                End Try

                ' A page counts as data while data is present and total_record is nonzero. Only
                ' then does startRow advance, by 200, so the sequence is 0, 200, 400, and so on.
                ' If the body did not parse, resultBrand is Nothing, this test throws, and the
                ' Catch records a generic error and ends the loop.
                If Not resultBrand.data Is Nothing AndAlso resultBrand.data.total_record <> 0 Then
                    'Successfully Download a batch of record
                    paramSuccessResponse.Add(resultBrand)
                    offset = offset + limit
                    Result = True
                Else
                    getRecordCount = False
                End If

            Catch ex As Exception
                ' Any exception, whether from the network, reading, or the test above, stops
                ' paging. The pages collected so far stay in paramSuccessResponse, and Result
                ' becomes False even if earlier pages succeeded.
                getRecordCount = False
                Result = False
                resultErrorResponse = New SmartLazadaOP_ErrorResponse
                resultErrorResponse.Message = ex.Message
                resultErrorResponse.Type = "GENERIC ERROR"
                paramErrorResponse.Add(resultErrorResponse)
            End Try

        End While


        Return Result

    End Function
#End Region

#Region "GetQCStatus_ProductAPI"
    ''' <summary>
    ''' Looks up the quality-check status of one seller SKU, asking for up to 100 entries from
    ''' offset 0. The response is parsed with the same error-first test as the other GET methods.
    ''' </summary>
    Public Function GetQCStatus_BySellerSKU(ByRef paramSuccessResponse As SmartLazadaOP_ProductAPI_GetQCStatus, paramSellerSKU As String, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /product/qc/status/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.ProductAPI_GetQCStatus

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("offset", 0)
        Params.Add("limit", 100)
        ' Wraps the single SKU in a one-element JSON-style array, doubling any double quote inside
        ' it. ABC-1 becomes ["ABC-1"], and a SKU containing a quote gets two quote characters at
        ' that spot.
        Params.Add("seller_skus", String.Format("[""{0}""]", paramSellerSKU.Replace("""", """""")))

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try
            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim LazadaSuccessResponse As SmartLazadaOP_ProductAPI_GetQCStatus = New SmartLazadaOP_ProductAPI_GetQCStatus
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ProductAPI_GetQCStatus)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
#End Region

#Region "UpdatePriceQuantity_ProductAPI"
    ''' <summary>
    ''' Builds an XML payload for one SKU from paramSuccessResponse, which serves as the input here,
    ''' and sends it to /product/price_quantity/update by POST. Only the error test decides the
    ''' result; no success object is parsed. This overload leaves paramRequestUrl and
    ''' paramJsonResult as the caller passed them.
    ''' </summary>
    Public Function UpdatePriceQuantity(ByRef paramSuccessResponse As SmartLazadaOP_ProductAPI_UpdatePriceQuantity, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /product/price_quantity/update
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.ProductAPI_UpdatePriceQuantity

        Dim sbPayload As New StringBuilder()

        ' The payload nests one Sku inside Request/Product/Skus. Values are appended as their
        ' ToString text without any XML escaping, so they must not contain markup characters.
        sbPayload.Append("<Request><Product><Skus><Sku>")
        sbPayload.Append("<ItemId>" + paramSuccessResponse.ItemID.ToString + "</ItemId>")
        sbPayload.Append("<SkuId>" + paramSuccessResponse.SKUID.ToString + "</SkuId>")
        sbPayload.Append("<SellerSku>" + paramSuccessResponse.SellerSku.ToString + "</SellerSku>")
        sbPayload.Append("<Quantity>" + paramSuccessResponse.Quantity.ToString + "</Quantity>")
        ' Price is sent only when its text is not empty and it converts to a decimal greater than
        ' 0: "0" is left out, and "12.50" is sent as <Price>12.50</Price>. Convert.ToDecimal runs
        ' before the Try, so non-numeric text throws a FormatException to the caller.
        If Not paramSuccessResponse.Price.ToString = String.Empty AndAlso Convert.ToDecimal(paramSuccessResponse.Price) > 0 Then
            sbPayload.Append("<Price>" + paramSuccessResponse.Price.ToString + "</Price>")
        End If
        ' The sale block is a plain string comparison with "0". An empty value or exactly "0"
        ' omits SalePrice and both sale dates together, while "0.00" is sent because it differs
        ' from "0" as text.
        If Not paramSuccessResponse.SalePrice.ToString = String.Empty AndAlso Not paramSuccessResponse.SalePrice.ToString = "0" Then
            sbPayload.Append("<SalePrice>" + paramSuccessResponse.SalePrice.ToString + "</SalePrice>")
            sbPayload.Append("<SaleStartDate>" + paramSuccessResponse.SaleStartDate.ToString + "</SaleStartDate>")
            sbPayload.Append("<SaleEndDate>" + paramSuccessResponse.SaleEndDate.ToString + "</SaleEndDate>")
        End If
        sbPayload.Append("</Sku></Skus></Product></Request>")

        Dim payload As String = sbPayload.ToString

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("payload", payload)

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "POST"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try
            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
    ''' <summary>
    ''' Sends every SKU in the list in a single request by appending one Sku element per entry.
    ''' Unlike the single-SKU overload, no SellerSku element is written. An empty list still sends a
    ''' payload with an empty Skus element. paramRequestUrl and paramJsonResult are set after the
    ''' read; no success object is parsed.
    ''' </summary>
    Public Function UpdatePriceQuantity(ByRef paramSuccessResponse As List(Of SmartLazadaOP_ProductAPI_UpdatePriceQuantity), ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /product/price_quantity/update
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.ProductAPI_UpdatePriceQuantity

        Dim sbPayload As New StringBuilder()

        sbPayload.Append("<Request><Product><Skus>")

        For Each UpdatePriceQuantityLine As SmartLazadaOP_ProductAPI_UpdatePriceQuantity In paramSuccessResponse
            sbPayload.Append("<Sku>")
            sbPayload.Append("<ItemId>" + UpdatePriceQuantityLine.ItemID.ToString + "</ItemId>")
            sbPayload.Append("<SkuId>" + UpdatePriceQuantityLine.SKUID.ToString + "</SkuId>")
            sbPayload.Append("<Quantity>" + UpdatePriceQuantityLine.Quantity.ToString + "</Quantity>")
            ' Same per-line rules as the single overload: Price only when it converts to a value
            ' above 0, and the sale block only when SalePrice is neither empty nor the text "0".
            If Not UpdatePriceQuantityLine.Price.ToString = String.Empty AndAlso Convert.ToDecimal(UpdatePriceQuantityLine.Price) > 0 Then
                sbPayload.Append("<Price>" + UpdatePriceQuantityLine.Price.ToString + "</Price>")
            End If
            If Not UpdatePriceQuantityLine.SalePrice.ToString = String.Empty AndAlso Not UpdatePriceQuantityLine.SalePrice.ToString = "0" Then
                sbPayload.Append("<SalePrice>" + UpdatePriceQuantityLine.SalePrice.ToString + "</SalePrice>")
                sbPayload.Append("<SaleStartDate>" + UpdatePriceQuantityLine.SaleStartDate.ToString + "</SaleStartDate>")
                sbPayload.Append("<SaleEndDate>" + UpdatePriceQuantityLine.SaleEndDate.ToString + "</SaleEndDate>")
            End If
            sbPayload.Append("</Sku>")

        Next
        sbPayload.Append("</Skus></Product></Request>")

        Dim payload As String = sbPayload.ToString

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("payload", payload)

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "POST"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try
            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()
            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If Not result Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Multi-warehouse version of the single-SKU update, sent to the same API. Instead of one
    ''' Quantity it writes a MultiWarehouseInventories block with one WarehouseCode and Quantity per
    ''' warehouse, followed by the same optional price and sale fields. Like the other update
    ''' methods it only checks for an error and leaves paramRequestUrl and paramJsonResult as passed
    ''' in.
    ''' </summary>
    Public Function UpdateMultiWarehousePriceQuantity(ByRef paramSuccessResponse As SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /product/price_quantity/update
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.ProductAPI_UpdatePriceQuantity

        Dim sbPayload As New StringBuilder()

        sbPayload.Append("<Request><Product><Skus><Sku>")
        sbPayload.Append("<ItemId>" + paramSuccessResponse.ItemID.ToString + "</ItemId>")
        sbPayload.Append("<SkuId>" + paramSuccessResponse.SKUID.ToString + "</SkuId>")
        sbPayload.Append("<SellerSku>" + paramSuccessResponse.SellerSku.ToString + "</SellerSku>")
        sbPayload.Append("<MultiWarehouseInventories>")
        ' One MultiWarehouseInventory element per warehouse entry. An empty collection produces an
        ' empty MultiWarehouseInventories element. If the collection itself is Nothing, the For
        ' Each throws before any request is made.
        For Each multiwarehouseInventory As SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity_MultiWarehouseInventory In paramSuccessResponse.MultiWarehouseInventory
            sbPayload.Append("<MultiWarehouseInventory>")
            sbPayload.Append("<WarehouseCode>" + multiwarehouseInventory.WarehouseCode.ToString + "</WarehouseCode>")
            sbPayload.Append("<Quantity>" + multiwarehouseInventory.Quantity.ToString + "</Quantity>")
            sbPayload.Append("</MultiWarehouseInventory>")
        Next
        sbPayload.Append("</MultiWarehouseInventories>")
        ' Price and sale rules are the same as in UpdatePriceQuantity. Here the price elements
        ' follow the inventories block inside the same Sku.
        If Not paramSuccessResponse.Price.ToString = String.Empty AndAlso Convert.ToDecimal(paramSuccessResponse.Price) > 0 Then
            sbPayload.Append("<Price>" + paramSuccessResponse.Price.ToString + "</Price>")
        End If
        If Not paramSuccessResponse.SalePrice.ToString = String.Empty AndAlso Not paramSuccessResponse.SalePrice.ToString = "0" Then
            sbPayload.Append("<SalePrice>" + paramSuccessResponse.SalePrice.ToString + "</SalePrice>")
            sbPayload.Append("<SaleStartDate>" + paramSuccessResponse.SaleStartDate.ToString + "</SaleStartDate>")
            sbPayload.Append("<SaleEndDate>" + paramSuccessResponse.SaleEndDate.ToString + "</SaleEndDate>")
        End If
        sbPayload.Append("</Sku></Skus></Product></Request>")

        Dim payload As String = sbPayload.ToString

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("payload", payload)

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "POST"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try
            response = request.GetResponse()
            resStream = response.GetResponseStream()
            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)
            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
    ''' <summary>
    ''' List form of the multi-warehouse update. All SKUs, each with its nested warehouse quantities
    ''' and optional price fields, go out in one POST. One bad value, such as a non-numeric Price,
    ''' throws before the request and nothing is sent.
    ''' </summary>
    Public Function UpdateMultiWarehousePriceQuantity(ByRef paramSuccessResponse As List(Of SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity), ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /product/price_quantity/update
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.ProductAPI_UpdatePriceQuantity

        Dim sbPayload As New StringBuilder()

        sbPayload.Append("<Request><Product><Skus>")

        For Each UpdatePriceQuantityLine As SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity In paramSuccessResponse
            sbPayload.Append("<Sku>")
            sbPayload.Append("<ItemId>" + UpdatePriceQuantityLine.ItemID.ToString + "</ItemId>")
            sbPayload.Append("<SkuId>" + UpdatePriceQuantityLine.SKUID.ToString + "</SkuId>")
            sbPayload.Append("<SellerSku>" + UpdatePriceQuantityLine.SellerSku.ToString + "</SellerSku>")
            sbPayload.Append("<MultiWarehouseInventories>")
            For Each multiwarehouseInventory As SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity_MultiWarehouseInventory In UpdatePriceQuantityLine.MultiWarehouseInventory
                sbPayload.Append("<MultiWarehouseInventory>")
                sbPayload.Append("<WarehouseCode>" + multiwarehouseInventory.WarehouseCode.ToString + "</WarehouseCode>")
                sbPayload.Append("<Quantity>" + multiwarehouseInventory.Quantity.ToString + "</Quantity>")
                sbPayload.Append("</MultiWarehouseInventory>")
            Next
            sbPayload.Append("</MultiWarehouseInventories>")
            If Not UpdatePriceQuantityLine.Price.ToString = String.Empty AndAlso Convert.ToDecimal(UpdatePriceQuantityLine.Price) > 0 Then
                sbPayload.Append("<Price>" + UpdatePriceQuantityLine.Price.ToString + "</Price>")
            End If
            If Not UpdatePriceQuantityLine.SalePrice.ToString = String.Empty AndAlso Not UpdatePriceQuantityLine.SalePrice.ToString = "0" Then
                sbPayload.Append("<SalePrice>" + UpdatePriceQuantityLine.SalePrice.ToString + "</SalePrice>")
                sbPayload.Append("<SaleStartDate>" + UpdatePriceQuantityLine.SaleStartDate.ToString + "</SaleStartDate>")
                sbPayload.Append("<SaleEndDate>" + UpdatePriceQuantityLine.SaleEndDate.ToString + "</SaleEndDate>")
            End If
            sbPayload.Append("</Sku>")

        Next
        sbPayload.Append("</Skus></Product></Request>")

        Dim payload As String = sbPayload.ToString

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("payload", payload)

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "POST"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try
            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)
            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If Not result Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
#End Region

#End Region

#Region "OrderAPI"

#Region "OrderAPI_GetOrders"
    ''' <summary>
    ''' Requests orders created after the given moment, sorted by creation time in ascending order.
    ''' It sends no offset or limit, so the result is only the first page that the API returns by
    ''' default.
    ''' </summary>
    Public Function GetOrders_CreatedAfter(ByRef paramSuccessResponse As SmartLazadaOP_OrderAPI_GetOrders, paramCreatedAfter As DateTime, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /orders/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.OrderAPI_GetOrders

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        ' Builds a new DateTime from the same ticks with Kind set to Local, without converting the
        ' clock time, so "o" always writes the machine's UTC offset. On a +08:00 machine a value
        ' of 10:00 is sent as 10:00:00.0000000+08:00, even if the original Kind was Utc.
        Params.Add("created_after", New DateTime(paramCreatedAfter.Ticks, DateTimeKind.Local).ToString("o"))
        Params.Add("sort_by", "created_at")
        Params.Add("sort_direction", "ASC")

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try

            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim LazadaSuccessResponse As SmartLazadaOP_OrderAPI_GetOrders = New SmartLazadaOP_OrderAPI_GetOrders
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_OrderAPI_GetOrders)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
    ''' <summary>
    ''' Same single-page request as GetOrders_CreatedAfter, but it filters with update_after and
    ''' sorts by updated_at. The date is retagged as Local in the same way before formatting.
    ''' </summary>
    Public Function GetOrders_UpdatedAfter(ByRef paramSuccessResponse As SmartLazadaOP_OrderAPI_GetOrders, paramUpdatedAfter As DateTime, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /orders/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.OrderAPI_GetOrders

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("update_after", New DateTime(paramUpdatedAfter.Ticks, DateTimeKind.Local).ToString("o"))
        Params.Add("sort_by", "updated_at")
        Params.Add("sort_direction", "ASC")


        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try

            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim LazadaSuccessResponse As SmartLazadaOP_OrderAPI_GetOrders = New SmartLazadaOP_OrderAPI_GetOrders
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_OrderAPI_GetOrders)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
    ''' <summary>
    ''' Downloads all orders created in a date range. The range is cut into windows of up to 31
    ''' calendar days, and each window is paged 100 orders at a time. Successful pages are appended
    ''' to paramSuccessResponse, which must already be a list. Problems are written as text to
    ''' sbError, and the label is updated after each successful page, so the method must run on the
    ''' UI thread that owns lblProgress.
    ''' </summary>
    Public Function GetOrders_CreatedByDate(
        ByRef paramSuccessResponse As List(Of SmartLazadaOP_OrderAPI_GetOrders),
        paramCreatedDate As DateTime,
        paramToDate As DateTime,
        ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse,
        ByRef paramRequestUrl As String,
        ByRef paramJsonResult As String,
        ByRef sbError As System.Text.StringBuilder,
        ByRef lblProgress As DevExpress.XtraEditors.LabelControl) As Boolean

        Dim Result As Boolean = True

        Dim MaxRecords As Integer = 0
        Dim ApiCount As Integer = 0
        Dim day As Integer = 0


        ' Example for a range from the 1st of one month to the 15th of the next (31-day month):
        ' window one covers the 1st to the 31st, and window two starts the next day and is clamped
        ' to the 15th. The comparison uses the full DateTime, time of day included.
        While paramCreatedDate <= paramToDate
            Dim currentToDate As DateTime = paramCreatedDate.AddDays(30)
            If currentToDate > paramToDate Then currentToDate = paramToDate

            Dim MyLazadaAPI As LazadaAPI = LazadaAPI.OrderAPI_GetOrders
            Dim RecordsPerCall As Integer = 100
            Dim pageNo As Integer = 0
            ' The window is widened to whole days: from midnight on the start day to 23:59:59 on
            ' the end day. Times of day in the inputs do not shorten the window.
            Dim dtCreatedFrom As Date = New DateTime(paramCreatedDate.Year, paramCreatedDate.Month, paramCreatedDate.Day)
            Dim dtCreatedTo As Date = New DateTime(currentToDate.Year, currentToDate.Month, currentToDate.Day, 23, 59, 59)
            Dim resultObj As SmartLazadaOP_OrderAPI_GetOrders

            Dim SerializerSettings As New JsonSerializerSettings With {
                .NullValueHandling = NullValueHandling.Ignore,
                .MissingMemberHandling = MissingMemberHandling.Ignore
            }

            ' Date-only copies used solely in sbError messages, so that log lines name the window
            ' without times.
            Dim fromDateString As String = dtCreatedFrom.ToString("yyyy-MM-dd")
            Dim toDateString As String = dtCreatedTo.ToString("yyyy-MM-dd")

            ' pageNo is a record offset, not a page number: 0, 100, 200, and so on. The Do body
            ' always runs once per window, so even after Result has become False each later window
            ' still requests its first page, but never a second.
            Do

                '2 - Parameters
                Dim Params As New Dictionary(Of String, String) From {
                        {"created_after", dtCreatedFrom.ToString("o")},
                        {"created_before", dtCreatedTo.ToString("o")},
                        {"sort_by", "created_at"},
                        {"sort_direction", "ASC"},
                        {"limit", RecordsPerCall.ToString},
                        {"offset", pageNo.ToString}
                    }

                ' A new dictionary is built for every page because RequestUrlCommand adds its own
                ' keys to it and would throw on a second use. paramRequestUrl always ends up
                ' holding the last URL requested.
                Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)
                paramRequestUrl = RequestURLCommand

                Try
                    'Count total API Call
                    ApiCount += 1
                    day = ApiCount Mod 30

                    'Try API Request
                    Dim request As Net.HttpWebRequest = DirectCast(Net.HttpWebRequest.Create(RequestURLCommand), Net.HttpWebRequest)
                    request.Method = "GET"

                    ' The Using blocks dispose the response and the reader even when reading
                    ' throws. paramJsonResult therefore holds the last body read, successful or
                    ' not.
                    Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                        Using reader As System.IO.StreamReader = New System.IO.StreamReader(response.GetResponseStream())
                            paramJsonResult = reader.ReadToEnd()
                        End Using
                    End Using

                    resultObj = JsonConvert.DeserializeObject(Of SmartLazadaOP_OrderAPI_GetOrders)(paramJsonResult, SerializerSettings)
                    ' A page with data is kept and paging continues. A page with nothing, or a
                    ' body that does not parse, falls to the Else branch, which ends the current
                    ' window. Running out of orders is therefore the normal way each window
                    ' finishes.
                    If resultObj IsNot Nothing AndAlso resultObj.Data.Count > 0 Then
                        MaxRecords += resultObj.Data.Orders.Count
                        paramSuccessResponse.Add(resultObj)

                        ' DoEvents lets the form repaint the label between synchronous requests.
                        ' It also processes other pending UI input while the download runs.
                        lblProgress.Text = $"Downloading from Lazada [{MyStore.AcLazadaStoreDesc}] [{MaxRecords}/{MaxRecords}], Date {paramCreatedDate.ToShortDateString}-{currentToDate.ToShortDateString}..."
                        System.Windows.Forms.Application.DoEvents()
                    Else
                        Dim resultError = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(paramJsonResult, SerializerSettings)

                        ' An empty page, with no Message, ends the window silently. If resultError
                        ' itself is Nothing, for example for an empty body, reading Message throws
                        ' and the general Catch below records it and sets Result to False.
                        If Not resultError.Message Is Nothing Then
                            sbError.AppendLine($"{Me.MyStore.AcLazadaStoreDesc} Order Master {fromDateString} - {toDateString} Page:{pageNo} {resultError.Message}")

                            ' The text match is case-sensitive. When it matches, the method
                            ' returns at once with the current Result, and any remaining windows
                            ' are not requested.
                            If resultError.Message.Contains("access token is invalid") Then
                                Return Result
                            Else
                                ' For any other API message a second entry, the store description
                                ' joined directly to the message, is added after the line written
                                ' above. The window then ends through Exit Do.
                                sbError.Append(Me.MyStore.AcLazadaStoreDesc & resultError.Message)
                            End If
                        End If

                        Exit Do
                    End If

                Catch ex As Net.WebException When ex.Status = Net.WebExceptionStatus.ProtocolError
                    ' The filter catches only HTTP error statuses. Timeouts, name-resolution and
                    ' other web failures go to the general Catch, which records them the same way.
                    ' Both set Result to False and leave the current window.
                    sbError.AppendLine($"{Me.MyStore.AcLazadaStoreDesc} Order Master {fromDateString} - {toDateString} Page:{pageNo} {ex.Message}")
                    Result = False
                    Exit Do
                Catch ex As Exception
                    sbError.AppendLine($"{Me.MyStore.AcLazadaStoreDesc} Order Master {fromDateString} - {toDateString} Page:{pageNo} {ex.Message}")
                    Result = False
                    Exit Do
                End Try

                ' Reached only after a page with data, so the next request in the same window
                ' starts 100 records further on.
                pageNo += RecordsPerCall
            Loop While Result
            ' The next window starts the day after the clamped end, keeping the input's time of
            ' day, which the next window's midnight rounding then discards. When the clamped end
            ' equals paramToDate, this moves past it and ends the outer loop.
            paramCreatedDate = currentToDate.AddDays(1)
        End While

        Return Result

    End Function

    ''' <summary>
    ''' Requests orders updated within one calendar day: from midnight to 23:59:59 of
    ''' paramUpdatedDate, both retagged as Local and written with their UTC offset. It sends no
    ''' offset or limit, so only the first page returned by the API is read.
    ''' </summary>
    Public Function GetOrders_UpdatedByDate(ByRef paramSuccessResponse As SmartLazadaOP_OrderAPI_GetOrders, paramUpdatedDate As DateTime, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /orders/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.OrderAPI_GetOrders
        Dim dtCreatedFrom As Date = New DateTime(paramUpdatedDate.Year, paramUpdatedDate.Month, paramUpdatedDate.Day)
        Dim dtCreatedTo As Date = New DateTime(paramUpdatedDate.Year, paramUpdatedDate.Month, paramUpdatedDate.Day, 23, 59, 59)

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("update_after", New DateTime(dtCreatedFrom.Ticks, DateTimeKind.Local).ToString("o"))
        Params.Add("update_before", New DateTime(dtCreatedTo.Ticks, DateTimeKind.Local).ToString("o"))
        Params.Add("sort_by", "created_at")
        Params.Add("sort_direction", "ASC")

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try

            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim LazadaSuccessResponse As SmartLazadaOP_OrderAPI_GetOrders = New SmartLazadaOP_OrderAPI_GetOrders
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_OrderAPI_GetOrders)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
#End Region

#Region "OrderAPI_GetOrderItems"
    ''' <summary>
    ''' Fetches the line items of one order by its ID, using the same single-request flow and
    ''' error-first parsing as GetOrder. The order ID is passed through unchanged as order_id.
    ''' </summary>
    Public Function GetOrdersItems(ByRef paramSuccessResponse As SmartLazadaOP_OrderAPI_GetOrderItems, paramOrderID As String, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /order/items/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.OrderAPI_GetOrderItems

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("order_id", paramOrderID)

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try

            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim LazadaSuccessResponse As SmartLazadaOP_OrderAPI_GetOrderItems = New SmartLazadaOP_OrderAPI_GetOrderItems
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_OrderAPI_GetOrderItems)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
#End Region

    ''' <summary>
    ''' Splits a list into consecutive slices of at most batchSize items. With 120 items and size
    ''' 50, i takes 0, 50 and 100, giving slices of 50, 50 and 20. An empty list gives an empty
    ''' result. batchSize must be positive for the loop to advance. Each slice is a new list from
    ''' GetRange, so changing a slice does not change sourceList.
    ''' </summary>
    Public Function SplitListIntoBatches(Of T)(sourceList As List(Of T), batchSize As Integer) As List(Of List(Of T))
        Dim result As New List(Of List(Of T))

        For i As Integer = 0 To sourceList.Count - 1 Step batchSize
            Dim batch As List(Of T) = sourceList.GetRange(i, Math.Min(batchSize, sourceList.Count - i))
            result.Add(batch)
        Next

        Return result
    End Function

#Region "OrderAPI_GetMultipleOrderItems"
    ''' <summary>
    ''' Fetches items for many orders by sending them in groups of 50 IDs, one request per group,
    ''' and appending each parsed reply to paramSuccessResponse, which must be an existing list. A
    ''' failed group sets Result to False but does not stop later groups. paramErrorResponse,
    ''' paramRequestUrl and paramJsonResult reflect only the last group processed.
    ''' </summary>
    Public Function GetMultipleOrdersItems(ByRef paramSuccessResponse As List(Of SmartLazadaOP_OrderAPI_GetMultipleOrderItems), paramOrderIDs As List(Of String), ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String, ByRef pbarMaster As ProgressBarControl, ByRef lblProgress As DevExpress.XtraEditors.LabelControl) As Boolean
        ' Divide paramOrderIDs into batches with a size of 50
        Dim orderIDBatches As List(Of List(Of String)) = SplitListIntoBatches(Of String)(paramOrderIDs, 50)
        Dim Result As Boolean = True
        Dim count As Integer = 0

        ' The progress bar counts groups, not orders. With 120 IDs there are 3 groups, so the
        ' maximum is 3 and the position advances by one before each request.
        pbarMaster.Properties.Maximum = orderIDBatches.Count
        pbarMaster.Position = 0

        For Each batch As List(Of String) In orderIDBatches
            Dim MyLazadaAPI As LazadaAPI = LazadaAPI.OrderAPI_GetMultipleOrderItems
            ' The group is serialized as a JSON array of strings, such as ["1001","1002"]. That
            ' array text is what gets signed and then URL-encoded into order_ids.
            Dim Params As New Dictionary(Of String, String) From {
                {"order_ids", Newtonsoft.Json.JsonConvert.SerializeObject(batch)}
            }

            count += 1

            pbarMaster.Position += 1
            ' The label assumes full groups of 50. With 120 IDs it shows 50/150, 100/150 and
            ' 150/150, because both numbers are multiples of 50 rather than exact order counts.
            lblProgress.Text = String.Format("Downloading order details from Lazada [{0}] [{1}/{2}]", MyStore.AcLazadaStoreDesc, (count * 50).ToString(), orderIDBatches.Count * 50)
            System.Windows.Forms.Application.DoEvents()

            Dim requestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)
            paramRequestUrl = requestURLCommand

            Try
                ' Unlike the other GET methods, this request is created without Credentials, and
                ' the Using blocks dispose the response and the reader even when reading fails.
                Using response As Net.HttpWebResponse = DirectCast(Net.WebRequest.Create(requestURLCommand).GetResponse(), Net.HttpWebResponse)
                    Using reader As StreamReader = New StreamReader(response.GetResponseStream())
                        paramJsonResult = reader.ReadToEnd()
                    End Using
                End Using

                Dim SerializerSettings As JsonSerializerSettings = New JsonSerializerSettings With {
                .NullValueHandling = NullValueHandling.Ignore,
                .MissingMemberHandling = MissingMemberHandling.Ignore
            }

                ' This parse is not wrapped in its own Try. Invalid JSON goes to the general Catch
                ' and is recorded as a generic error for this group only.
                paramErrorResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(paramJsonResult, SerializerSettings)

                ' The null-conditional test treats both a Nothing result and a Nothing Message as
                ' success. Only a parsed error message marks the group as failed.
                If paramErrorResponse?.Message IsNot Nothing Then
                    'ERROR RESPONSE
                    Result = False
                Else
                    'SUCCESS RESPONSE
                    Dim LazadaSuccessResponse As SmartLazadaOP_OrderAPI_GetMultipleOrderItems = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartLazadaOP_OrderAPI_GetMultipleOrderItems)(paramJsonResult, SerializerSettings)

                    ' The parsed reply is added even when it is Nothing, for example for an empty
                    ' body. Consumers of paramSuccessResponse should skip Nothing entries.
                    paramSuccessResponse.Add(LazadaSuccessResponse)
                    If paramSuccessResponse Is Nothing Then
                        Result = False
                    End If
                End If
            Catch ex As Net.WebException
                Result = False
                paramErrorResponse = New SmartLazadaOP_ErrorResponse With {
                    .Message = ex.Message,
                    .Type = "GENERIC ERROR"
                }
            Catch ex As Exception
                Result = False
                paramErrorResponse = New SmartLazadaOP_ErrorResponse With {
                    .Message = ex.Message,
                    .Type = "GENERIC ERROR"
                }
            End Try
        Next

        Return Result
    End Function
#End Region

#Region "OrderAPI_GetOrder"
    ''' <summary>
    ''' Fetches the header of a single order by its ID with one GET request. The body is parsed
    ''' first as the error type and, when no Message is present, as SmartLazadaOP_OrderAPI_GetOrder.
    ''' </summary>
    Public Function GetOrder(ByRef paramSuccessResponse As SmartLazadaOP_OrderAPI_GetOrder, paramOrderID As String, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /order/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.OrderAPI_GetOrder

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("order_id", paramOrderID)

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try

            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim LazadaSuccessResponse As SmartLazadaOP_OrderAPI_GetOrder = New SmartLazadaOP_OrderAPI_GetOrder
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_OrderAPI_GetOrder)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
#End Region

#End Region

#Region "FinanceAPI"

#Region "FinanceAPI_GetPayoutStatus"
    ''' <summary>
    ''' Requests payout status records created after the given moment. The date is retagged as Local
    ''' and written in round-trip format with the machine's UTC offset, as in the order queries.
    ''' Only one request is made, with no paging parameters.
    ''' </summary>
    Public Function GetPayoutStatus_CreatedAfter(ByRef paramSuccessResponse As SmartLazadaOP_FinanceAPI_GetPayoutStatus, paramCreatedAfter As DateTime, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /finance/payout/status/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.FinanceAPI_GetPayoutStatus

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("created_after", New DateTime(paramCreatedAfter.Ticks, DateTimeKind.Local).ToString("o"))

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try

            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim LazadaSuccessResponse As SmartLazadaOP_FinanceAPI_GetPayoutStatus = New SmartLazadaOP_FinanceAPI_GetPayoutStatus
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_FinanceAPI_GetPayoutStatus)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
#End Region

#Region "FinanceAPI_GetTransactionDetails"
    ''' <summary>
    ''' Requests one page of finance transactions between two moments. Both bounds are retagged as
    ''' Local and written with the machine's offset. offset and limit are record counts, so offset
    ''' 200 with limit 100 asks for records 201 to 300. Callers that need every record must call
    ''' repeatedly with increasing offsets.
    ''' </summary>
    Public Function GetTransactionDetails(ByRef paramSuccessResponse As SmartLazadaOP_FinanceAPI_GetTransactionDetails, paramDateFrom As DateTime, paramDateTo As DateTime, paramOffset As Integer, paramLimit As Integer, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /finance/transaction/detail/get
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.FinanceAPI_GetTransactionDetails

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("start_time", New DateTime(paramDateFrom.Ticks, DateTimeKind.Local).ToString("o"))
        Params.Add("end_time", New DateTime(paramDateTo.Ticks, DateTimeKind.Local).ToString("o"))
        Params.Add("offset", paramOffset.ToString)
        Params.Add("limit", paramLimit.ToString)

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try

            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)
                Dim LazadaSuccessResponse As SmartLazadaOP_FinanceAPI_GetTransactionDetails = New SmartLazadaOP_FinanceAPI_GetTransactionDetails
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_FinanceAPI_GetTransactionDetails)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
#End Region

#End Region

#Region "DataMoatAPI"

#Region "DataMoatAPI_Login"
    ''' <summary>
    ''' Reports a login event to the DataMoat endpoint. The caller supplies the public IP and the
    ''' ati value; the application name, both user identifiers and the login outcome and message are
    ''' fixed values in the parameter list. The reply is handled with the same error-first parsing
    ''' as the other GET methods.
    ''' </summary>
    Public Function DataMoat_Login(ByRef paramSuccessResponse As SmartLazadaOP_DataMoatAPI_Login, paramDataMoatATI As String, paramPublicIP As String, ByRef paramErrorResponse As SmartLazadaOP_ErrorResponse, ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        '1 - SMT API Request URL      :   /datamoat/login
        Dim MyLazadaAPI As LazadaAPI = LazadaAPI.DataMoatAPI_Login

        ' This "time" parameter is computed separately from the signing timestamp that
        ' RequestUrlCommand adds, in the same way: milliseconds since the Unix epoch. The two
        ' values can differ by the few milliseconds between the calls.
        Dim unixTimestamp As Long = CLng((DateTime.UtcNow - New DateTimeOffset(1970, 1, 1, 0, 0, 0, TimeSpan.Zero)).TotalMilliseconds())

        '2 - Parameters
        Dim Params As New Dictionary(Of String, String)
        Params.Add("time", unixTimestamp.ToString)
        Params.Add("appName", "Marketplace Sync")
        Params.Add("userId", "developer@seller.example")
        Params.Add("tid", "developer@seller.example")
        Params.Add("userIp", paramPublicIP)
        Params.Add("ati", paramDataMoatATI)
        Params.Add("loginResult", "fail")
        Params.Add("loginMessage", "password is not correct")

        '3 - signature and RequestURLCommand
        Dim RequestURLCommand As String = Me.RequestUrlCommand(MyLazadaAPI, Params)

        '4 - Send to SMT
        Dim request As Net.HttpWebRequest
        Dim uri As Uri = New Uri(RequestURLCommand)
        Dim response As Net.HttpWebResponse
        Dim resStream As IO.Stream
        Dim strResponse As String = String.Empty

        'Create API Request
        request = WebRequest.Create(uri)
        request.Method = "GET"
        request.Credentials = New NetworkCredential(MyStore.LazadaAppKey, MyStore.LazadaAppSecret)

        Try

            response = request.GetResponse()
            resStream = response.GetResponseStream()

            Dim sr As IO.StreamReader = New IO.StreamReader(resStream)

            Do While sr.Peek() >= 0
                strResponse = sr.ReadToEnd()
            Loop
            response.Close()

            paramJsonResult = strResponse
            paramRequestUrl = RequestURLCommand

            Dim SerializerSettings As New JsonSerializerSettings
            SerializerSettings.NullValueHandling = NullValueHandling.Ignore
            SerializerSettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Try
                paramErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
            Catch ex As Exception
                paramErrorResponse = Nothing
            End Try

            If IsNothing(paramErrorResponse) OrElse IsNothing(paramErrorResponse.Message) Then
                result = True
            Else
                result = False
            End If

            If result = False Then
                'ERROR RESPONSE
                Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)
                Dim LazadaErrorResponse As SmartLazadaOP_ErrorResponse = New SmartLazadaOP_ErrorResponse
                Try
                    LazadaErrorResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_ErrorResponse)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaErrorResponse = Nothing
                End Try
                If Not LazadaErrorResponse Is Nothing Then
                    paramErrorResponse = LazadaErrorResponse
                End If
            Else
                'SUCCESS RESPONSE
                Dim resultObj As Object = JsonConvert.DeserializeObject(strResponse)
                Dim LazadaSuccessResponse As SmartLazadaOP_DataMoatAPI_Login = New SmartLazadaOP_DataMoatAPI_Login
                Try
                    LazadaSuccessResponse = JsonConvert.DeserializeObject(Of SmartLazadaOP_DataMoatAPI_Login)(strResponse, SerializerSettings)
                Catch ex As Exception
                    LazadaSuccessResponse = Nothing
                End Try
                If Not LazadaSuccessResponse Is Nothing Then
                    paramSuccessResponse = LazadaSuccessResponse
                End If
            End If

        Catch ex As Exception
            result = False
            paramErrorResponse = New SmartLazadaOP_ErrorResponse
            paramErrorResponse.Message = ex.Message
            paramErrorResponse.Type = "GENERIC ERROR"
        End Try

        Return result

    End Function
#End Region

#End Region

    ''' <summary>
    ''' Wraps HttpUtility.UrlEncode, which encodes as UTF-8, turns spaces into "+" and
    ''' percent-escapes reserved characters with lowercase hex: "a b/c" becomes "a+b%2fc".
    ''' RequestUrlCommand uses it for the access token, the signature and every query value, so
    ''' changing it changes the signed text as well as the URL.
    ''' </summary>
    Private Function URLEncode(EncodeStr As String) As String
        Return HttpUtility.UrlEncode(EncodeStr)
    End Function

#Region "Enum Conversion"
    ''' <summary>
    ''' Maps a two-letter country code to the region, ignoring case, so "SG" and "sg" both give
    ''' Singapore. An unknown or empty code falls back to Malaysia. A Nothing argument throws on
    ''' ToLower, because the string is used before any check.
    ''' </summary>
    Public Shared Function GetServiceEndPointRegionByString(paramLazadaRegion As String) As ServiceEndPointRegion
        Dim ReturnRegion As ServiceEndPointRegion = ServiceEndPointRegion.Malaysia

        paramLazadaRegion = paramLazadaRegion.ToLower
        If paramLazadaRegion = "my" Then
            ReturnRegion = ServiceEndPointRegion.Malaysia
        ElseIf paramLazadaRegion = "id" Then
            ReturnRegion = ServiceEndPointRegion.Indonesia
        ElseIf paramLazadaRegion = "ph" Then
            ReturnRegion = ServiceEndPointRegion.Philippines
        ElseIf paramLazadaRegion = "sg" Then
            ReturnRegion = ServiceEndPointRegion.Singapore
        ElseIf paramLazadaRegion = "th" Then
            ReturnRegion = ServiceEndPointRegion.Thailand
        ElseIf paramLazadaRegion = "vn" Then
            ReturnRegion = ServiceEndPointRegion.Vietnam
        End If

        Return ReturnRegion

    End Function

    ''' <summary>
    ''' Reverse of GetServiceEndPointRegionByString, so each of the six regions round-trips through
    ''' the two functions. A value outside the enum keeps the initial "my", and the result is
    ''' suitable as the country argument of GetAuthorizeURL.
    ''' </summary>
    Public Shared Function GetServiceEndPointRegionStringValue(paramLazadaRegion As ServiceEndPointRegion) As String
        Dim ReturnRegion As String = "my"

        Select Case paramLazadaRegion
            Case ServiceEndPointRegion.Malaysia
                ReturnRegion = "my"
            Case ServiceEndPointRegion.Indonesia
                ReturnRegion = "id"
            Case ServiceEndPointRegion.Philippines
                ReturnRegion = "ph"
            Case ServiceEndPointRegion.Singapore
                ReturnRegion = "sg"
            Case ServiceEndPointRegion.Thailand
                ReturnRegion = "th"
            Case ServiceEndPointRegion.Vietnam
                ReturnRegion = "vn"
        End Select

        Return ReturnRegion

    End Function
#End Region

End Class

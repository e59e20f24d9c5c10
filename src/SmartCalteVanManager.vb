''' <summary>
''' Wraps a store's REST admin API for orders, products, categories, manufacturers, channels,
''' customers and marketplace inventory. Every request method builds its URL from the store's base
''' URL through the default MyAPIUrl property, sends the store's key in an x-oc-restadmin-id header
''' with a JSON content type, and reads the reply with Newtonsoft.Json, accepting it only when its
''' success field, upper-cased, reads TRUE. Read methods that make one request fill or extend a
''' ByRef result on success; paged methods request page 1, 2, 3 and so on, adding each accepted page
''' to the caller's list until a request fails, a reply reports success other than TRUE, or a
''' method-specific condition ends the loop. Each method hands back the last URL it requested and,
''' in paramJsonResult, the raw replies and exception messages it saw, and reports the outcome as a
''' Boolean. The only shared state is the store in FMyStore, read afresh on every call; the two
''' update methods also write a trail through LogToFile.
''' </summary>
Public Class SmartCalteVanManager

#Region "API Types"
    ''' <summary>
    ''' Members get a path only through the two Select Case tables below, so a member added here has
    ''' no path until both tables get a case for it. Several members, such as
    ''' ProductAPI_GetLatestXProductID and CustomerAPI_GetCustomerGroup, have a path but no request
    ''' method in this class.
    ''' </summary>
    Public Enum CalteVanAPI
        OrderAPI_GetOrders
        OrderAPI_GetSuccessOrders
        OrderAPI_GetOrderDetails
        ProductAPI_GetProductByID
        ProductAPI_GetProductByCategoryID
        ProductAPI_GetLatestXProductID
        ProductAPI_GetMultiProductsByID
        ProductAPI_GetProducts
        ProductAPI_GetTotalProducts
        ProductAPI_UpdateProduct
        ProductAPI_AddProduct
        CategoriesAPI_GetCategories
        ManufacturerAPI_GetManufacturer
        ChannelAPI_GetChannel
        CustomerAPI_GetCustomer
        CustomerAPI_GetCustomerGroup
        MarketplaceAPI_UpdateMarketplaceInventory
    End Enum
#End Region

#Region "Private Variables"
    ''' <summary>
    ''' Every request reads CalteVanAPIURL and CalteVanAPIKey from this store at the moment the
    ''' request is built. It must be set before any request: MyAPIUrl dereferences it outside the
    ''' methods' Try blocks, so a Nothing store raises an exception to the caller instead of
    ''' producing a False result.
    ''' </summary>
    Dim FMyStore As SmartCalteVanStore
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Keeps the given store as passed with no check, so the rule on a missing store applies from
    ''' the first call.
    ''' </summary>
    Public Sub New(ByVal paramMyCalteVanStore As SmartCalteVanStore)
        FMyStore = paramMyCalteVanStore
    End Sub
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Replacing the store between calls sends later requests to the new base URL and key; paged
    ''' loops re-read it on every page.
    ''' </summary>
    Public Property MyStore() As SmartCalteVanStore
        Get
            Return FMyStore
        End Get
        Set(ByVal value As SmartCalteVanStore)
            FMyStore = value
        End Set
    End Property
    ''' <summary>
    ''' This is the default property, so manager(CalteVanAPI.OrderAPI_GetOrders) returns the full
    ''' URL. The path is appended with no separator handling: a base ending "/api" gives
    ''' "/api/getorders", while a base ending in "/" gives a double slash. Members with no case
    ''' here, such as ProductAPI_GetMultiProductsByID, return the base URL alone.
    ''' </summary>
    Default Public ReadOnly Property MyAPIUrl(ByVal paramCalteVanAPI As CalteVanAPI) As String
        Get
            ' Formatting with "{0}" turns a Nothing CalteVanAPIURL into an empty string rather
            ' than throwing, so the result is then the bare path, such as "/getorders".
            Dim strBaseUrl As String = String.Format("{0}", FMyStore.CalteVanAPIURL)
            Dim rtnAPIName As String = String.Empty
            Select Case paramCalteVanAPI
                Case CalteVanAPI.OrderAPI_GetOrders
                    rtnAPIName = "/getorders"
                Case CalteVanAPI.OrderAPI_GetSuccessOrders
                    rtnAPIName = "/getsuccessorders"
                Case CalteVanAPI.OrderAPI_GetOrderDetails
                    rtnAPIName = "/getorderdetails"
                Case CalteVanAPI.ProductAPI_GetProductByID
                    rtnAPIName = "/getproduct"
                Case CalteVanAPI.ProductAPI_GetProductByCategoryID
                    rtnAPIName = "/getproductbycategory"
                Case CalteVanAPI.ProductAPI_GetLatestXProductID
                    rtnAPIName = "/getlatest"
                Case CalteVanAPI.ProductAPI_GetProducts
                    rtnAPIName = "/getproductsbypage"
                Case CalteVanAPI.ProductAPI_GetTotalProducts
                    rtnAPIName = "/gettotalproducts"
                Case CalteVanAPI.ProductAPI_UpdateProduct
                    rtnAPIName = "/updateproduct"
                Case CalteVanAPI.ProductAPI_AddProduct
                    rtnAPIName = "/addproduct"
                Case CalteVanAPI.CategoriesAPI_GetCategories
                    rtnAPIName = "/getcategories"
                Case CalteVanAPI.ManufacturerAPI_GetManufacturer
                    rtnAPIName = "/getmanufacturer"
                Case CalteVanAPI.ChannelAPI_GetChannel
                    rtnAPIName = "/getchannel"
                Case CalteVanAPI.CustomerAPI_GetCustomer
                    rtnAPIName = "/getcustomers"
                Case CalteVanAPI.CustomerAPI_GetCustomerGroup
                    rtnAPIName = "/getcustomergroup"
                Case CalteVanAPI.MarketplaceAPI_UpdateMarketplaceInventory
                    rtnAPIName = "/updatemarketplaceinventory"
                ' Also reached by an integer cast to CalteVanAPI that matches no member, which
                ' appends nothing to the base.
                Case Else
                    rtnAPIName = String.Empty
            End Select

            Return String.Format("{0}{1}", strBaseUrl, rtnAPIName)
        End Get
    End Property
    ''' <summary>
    ''' Returns the path without the base. The request methods here build their URLs only through
    ''' MyAPIUrl.
    ''' </summary>
    Public ReadOnly Property MyAPIName(ByVal paramCalteVanAPI As CalteVanAPI) As String
        Get
            Dim rtnAPIName As String = String.Empty
            ' Returns the same paths as MyAPIUrl, case for case, but the two tables are separate,
            ' so a path changed in one keeps its old value in the other.
            Select Case paramCalteVanAPI
                Case CalteVanAPI.OrderAPI_GetOrders
                    rtnAPIName = "/getorders"
                Case CalteVanAPI.OrderAPI_GetSuccessOrders
                    rtnAPIName = "/getsuccessorders"
                Case CalteVanAPI.OrderAPI_GetOrderDetails
                    rtnAPIName = "/getorderdetails"
                Case CalteVanAPI.ProductAPI_GetProductByID
                    rtnAPIName = "/getproduct"
                Case CalteVanAPI.ProductAPI_GetProductByCategoryID
                    rtnAPIName = "/getproductbycategory"
                Case CalteVanAPI.ProductAPI_GetLatestXProductID
                    rtnAPIName = "/getlatest"
                Case CalteVanAPI.ProductAPI_GetProducts
                    rtnAPIName = "/getproductsbypage"
                Case CalteVanAPI.ProductAPI_GetTotalProducts
                    rtnAPIName = "/gettotalproducts"
                Case CalteVanAPI.ProductAPI_UpdateProduct
                    rtnAPIName = "/updateproduct"
                Case CalteVanAPI.ProductAPI_AddProduct
                    rtnAPIName = "/addproduct"
                Case CalteVanAPI.CategoriesAPI_GetCategories
                    rtnAPIName = "/getcategories"
                Case CalteVanAPI.ManufacturerAPI_GetManufacturer
                    rtnAPIName = "/getmanufacturer"
                Case CalteVanAPI.ChannelAPI_GetChannel
                    rtnAPIName = "/getchannel"
                Case CalteVanAPI.CustomerAPI_GetCustomer
                    rtnAPIName = "/getcustomers"
                Case CalteVanAPI.CustomerAPI_GetCustomerGroup
                    rtnAPIName = "/getcustomergroup"
                Case CalteVanAPI.MarketplaceAPI_UpdateMarketplaceInventory
                    rtnAPIName = "/updatemarketplaceinventory"
                Case Else
                    rtnAPIName = String.Empty
            End Select

            Return rtnAPIName
        End Get
    End Property
#End Region

#Region "CalteVan API Constants"
    ' HTTP Methods
    Private Const POST_METHOD As String = "POST"
    Private Const GET_METHOD As String = "GET"
    Private Const PUT_METHOD As String = "PUT"

    ' Headers and Content Type
    Private Const CONTENT_TYPE As String = "application/json"
#End Region

#Region "Orders API"

    ''' <summary>
    ''' Sends one POST to the orders path and, when the reply is accepted, appends it as a single
    ''' entry to the caller's list. Entries already in the list are kept, so repeated calls
    ''' accumulate.
    ''' </summary>
    Public Function GetOrders(ByRef paramSuccessResponse As List(Of SmartCalteVan_OrderAPI_GetOrders),
                              ByRef paramRequestUrl As String,
                              ByRef paramJsonResult As String) As Boolean
        Dim rtnResult As Boolean = False
        ' NullValueHandling.Ignore leaves members that are Nothing out of the request body, and
        ' MissingMemberHandling.Ignore lets replies carry fields the response classes lack without
        ' failing deserialization.
        Dim myJsonSerializationSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
        myJsonSerializationSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        myJsonSerializationSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

        ' Sent with no members set, so the body holds only whatever non-null defaults the params
        ' class gives itself.
        Dim strCalteVanParams As SmartCalteVan_OrderAPI_GetOrders_Params = New SmartCalteVan_OrderAPI_GetOrders_Params

        Dim strJsonResult As New System.Text.StringBuilder

        ' Set before the Try, so the caller sees the URL even when the request then fails.
        paramRequestUrl = String.Format("{0}", Me.MyAPIUrl(SmartCalteVanManager.CalteVanAPI.OrderAPI_GetOrders))

        Try
            ' Assigning SecurityProtocol is process-wide: it replaces the protocol setting for
            ' every later connection in the application, not only for this client.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            ' A new WebClient is made for each request, and the Using block disposes of it even
            ' when a later step throws.
            Using objWebClient As New System.Net.WebClient
                objWebClient.Headers.Set("cache-control", "no-cache")
                ' The store key travels in this custom header on every request.
                objWebClient.Headers.Set("x-oc-restadmin-id", Me.MyStore.CalteVanAPIKey)
                objWebClient.Headers.Set("Content-Type", Me.CONTENT_TYPE)
                Dim serializeData As New System.Text.StringBuilder

                serializeData.Append(Newtonsoft.Json.JsonConvert.SerializeObject(strCalteVanParams, Newtonsoft.Json.Formatting.None, myJsonSerializationSetting))

                ' Encoding.Default is the system ANSI code page on .NET Framework and UTF-8 on
                ' .NET Core and later, so how non-ASCII text in the body and the reply is handled
                ' depends on the runtime.
                Dim byteArray = System.Text.Encoding.Default.GetBytes(serializeData.ToString())
                ' UploadData POSTs the JSON body and throws WebException for a non-success HTTP
                ' status. A server error therefore lands in the outer catch, and only its message
                ' is recorded, not the reply body.
                Dim responseArray = objWebClient.UploadData(paramRequestUrl, Me.POST_METHOD, byteArray)
                Dim responseData = System.Text.Encoding.Default.GetString(responseArray)

                ' The raw reply is kept before parsing, followed by a blank line, so
                ' paramJsonResult holds the text even when deserialization fails.
                strJsonResult.AppendLine(responseData)
                strJsonResult.AppendLine(String.Empty)

                Try
                    Dim objSuccessResponse As SmartCalteVan_OrderAPI_GetOrders = Nothing
                    ' The reply is first parsed into a generic JSON token and written back to
                    ' text, then deserialized into the typed response. Any failure here, such as
                    ' invalid JSON, a reply of JSON null, or a success of Nothing on the next
                    ' line, is caught just below and only makes the result False.
                    objSuccessResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartCalteVan_OrderAPI_GetOrders)(Newtonsoft.Json.JsonConvert.DeserializeObject(responseData).ToString, myJsonSerializationSetting)
                    ' "true" and "True" both pass; any other value, such as "false", leaves
                    ' paramSuccessResponse unchanged.
                    If objSuccessResponse.Success.ToUpper = "TRUE" Then
                        rtnResult = True
                        paramSuccessResponse.Add(objSuccessResponse)
                    Else
                        rtnResult = False
                    End If
                Catch ex As Exception
                    ' A parse failure adds nothing to paramJsonResult beyond the raw reply already
                    ' recorded.
                    rtnResult = False
                End Try

            End Using

        Catch ex As Exception
            ' Network, TLS and HTTP status failures end up here, and the message follows any text
            ' already gathered.
            strJsonResult.AppendLine(ex.Message)
            rtnResult = False
        End Try

        ' Holds the reply and a blank line when the request completed, or the exception message
        ' when it failed.
        paramJsonResult = strJsonResult.ToString
        Return rtnResult

    End Function
    ''' <summary>
    ''' Sends the same request as GetOrders, but the body carries the given id in its post_order_id
    ''' member. The reply is accepted and appended exactly as in GetOrders.
    ''' </summary>
    Public Function GetOrdersByOrderID(ByRef paramSuccessResponse As List(Of SmartCalteVan_OrderAPI_GetOrders),
                                       ByVal paramOrderID As String,
                                       ByRef paramRequestUrl As String,
                                       ByRef paramJsonResult As String) As Boolean
        Dim rtnResult As Boolean = False

        Dim myJsonSerializationSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
        myJsonSerializationSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        myJsonSerializationSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

        Dim strCalteVanParams As SmartCalteVan_OrderAPI_GetOrders_Params = New SmartCalteVan_OrderAPI_GetOrders_Params
        ' The id string is sent as given, with no trimming or validation.
        strCalteVanParams.post_order_id.Add(paramOrderID)

        Dim strJsonResult As New System.Text.StringBuilder
        paramRequestUrl = String.Format("{0}", Me.MyAPIUrl(SmartCalteVanManager.CalteVanAPI.OrderAPI_GetOrders))

        Try
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            Using objWebClient As New System.Net.WebClient
                objWebClient.Headers.Set("cache-control", "no-cache")
                objWebClient.Headers.Set("x-oc-restadmin-id", Me.MyStore.CalteVanAPIKey)
                objWebClient.Headers.Set("Content-Type", Me.CONTENT_TYPE)
                Dim serializeData As New System.Text.StringBuilder

                serializeData.Append(Newtonsoft.Json.JsonConvert.SerializeObject(strCalteVanParams, Newtonsoft.Json.Formatting.None, myJsonSerializationSetting))

                Dim byteArray = System.Text.Encoding.Default.GetBytes(serializeData.ToString())
                Dim responseArray = objWebClient.UploadData(paramRequestUrl, Me.POST_METHOD, byteArray)
                Dim responseData = System.Text.Encoding.Default.GetString(responseArray)

                strJsonResult.AppendLine(responseData)
                strJsonResult.AppendLine(String.Empty)

                Try
                    Dim objSuccessResponse As SmartCalteVan_OrderAPI_GetOrders = Nothing
                    objSuccessResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartCalteVan_OrderAPI_GetOrders)(Newtonsoft.Json.JsonConvert.DeserializeObject(responseData).ToString, myJsonSerializationSetting)
                    If objSuccessResponse.Success.ToUpper = "TRUE" Then
                        rtnResult = True
                        paramSuccessResponse.Add(objSuccessResponse)
                    Else
                        rtnResult = False
                    End If
                Catch ex As Exception
                    rtnResult = False
                End Try
            End Using

        Catch ex As Exception
            strJsonResult.AppendLine(ex.Message)
            rtnResult = False
        End Try

        paramJsonResult = strJsonResult.ToString
        Return rtnResult
    End Function
    ''' <summary>
    ''' Pages through "/getsuccessorders/{page}" with GET requests from page 1 and appends every
    ''' accepted page. The loop ends on the first request failure, parse failure, or reply whose
    ''' success is not TRUE. The return value reflects only the last pass: True if that page
    ''' downloaded, False if its request threw.
    ''' </summary>
    Public Function GetSuccessOrders(ByRef paramSuccessResponse As List(Of SmartCalteVan_OrderAPI_GetSuccessOrders),
                              ByRef paramRequestUrl As String,
                              ByRef paramJsonResult As String) As Boolean
        Dim rtnResult As Boolean = False
        ' Pages are numbered from 1, so the first URL ends "/getsuccessorders/1".
        Dim myOffset As Integer = 1
        Dim isPerformAction As Boolean = True

        Dim myJsonSerializationSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
        myJsonSerializationSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        myJsonSerializationSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

        Dim strJsonResult As New System.Text.StringBuilder
        Do While (isPerformAction = True)
            ' The page number goes after a slash, so with a base ending "/api" the third pass
            ' requests "/api/getsuccessorders/3". paramRequestUrl is overwritten on each pass and
            ' ends as the last page tried.
            paramRequestUrl = String.Format("{0}/{1}", Me.MyAPIUrl(SmartCalteVanManager.CalteVanAPI.OrderAPI_GetSuccessOrders), myOffset.ToString)
            Try
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

                Using objWebClient As New System.Net.WebClient
                    objWebClient.Headers.Set("cache-control", "no-cache")
                    objWebClient.Headers.Set("x-oc-restadmin-id", Me.MyStore.CalteVanAPIKey)
                    objWebClient.Headers.Set("Content-Type", Me.CONTENT_TYPE)
                    ' DownloadData issues a GET; the Content-Type header is still set although no
                    ' body is sent.
                    Dim responseArray = objWebClient.DownloadData(paramRequestUrl)
                    Dim responseData = System.Text.Encoding.Default.GetString(responseArray)
                    strJsonResult.AppendLine(responseData)
                    strJsonResult.AppendLine(String.Empty)
                    Try
                        Dim objSuccessResponse As SmartCalteVan_OrderAPI_GetSuccessOrders = Nothing
                        objSuccessResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartCalteVan_OrderAPI_GetSuccessOrders)(Newtonsoft.Json.JsonConvert.DeserializeObject(responseData).ToString, myJsonSerializationSetting)

                        ' A page whose success is not TRUE is the normal end of the listing, and
                        ' it is not added.
                        If objSuccessResponse.Success.ToUpper = "TRUE" Then
                            paramSuccessResponse.Add(objSuccessResponse)
                        Else
                            isPerformAction = False
                        End If

                    Catch ex As Exception
                        isPerformAction = False
                    End Try

                    ' Set after any downloaded page, including the final one that stopped the
                    ' loop, so a listing that ends on a success-false page still returns True.
                    rtnResult = True
                End Using
            Catch ex As Exception
                strJsonResult.AppendLine(ex.Message)
                ' A failed request both records its message and ends the loop, so an unreachable
                ' server costs one request rather than repeated attempts.
                isPerformAction = False
                rtnResult = False
            End Try

            'Continue to fetch next group of orders
            myOffset = myOffset + 1
        Loop

        paramJsonResult = strJsonResult.ToString
        Return rtnResult
    End Function
    ''' <summary>
    ''' Pages through "/getorders/{page}" with GET requests and adds each accepted page. A failed
    ''' download, an unparsable page, or a reply whose success is not TRUE ends the loop.
    ''' </summary>
    Public Function GetAllOrders(ByRef paramSuccessResponse As List(Of SmartCalteVan_OrderAPI_GetOrders),
                              ByRef paramRequestUrl As String,
                              ByRef paramJsonResult As String) As Boolean
        Dim rtnResult As Boolean = False
        Dim myOffset As Integer = 1
        Dim isPerformAction As Boolean = True

        Dim myJsonSerializationSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
        myJsonSerializationSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        myJsonSerializationSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

        Dim strJsonResult As New System.Text.StringBuilder
        Do While (isPerformAction = True)
            ' Uses the same path as GetOrders, which POSTs to it without a page number; here the
            ' page goes in the path and no body is sent.
            paramRequestUrl = String.Format("{0}/{1}", Me.MyAPIUrl(SmartCalteVanManager.CalteVanAPI.OrderAPI_GetOrders), myOffset.ToString)

            Try
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

                Using objWebClient As New System.Net.WebClient
                    objWebClient.Headers.Set("cache-control", "no-cache")
                    objWebClient.Headers.Set("x-oc-restadmin-id", Me.MyStore.CalteVanAPIKey)
                    objWebClient.Headers.Set("Content-Type", Me.CONTENT_TYPE)
                    Dim responseArray As Byte()
                    Dim responseData As String

                    Try
                        ' The download sits in its own Try so that its failure can stop the loop
                        ' before parsing is attempted.
                        responseArray = objWebClient.DownloadData(paramRequestUrl)
                        responseData = System.Text.Encoding.Default.GetString(responseArray)
                        strJsonResult.AppendLine(responseData)
                        strJsonResult.AppendLine(String.Empty)
                    Catch ex As Exception
                        ' Exit Try leaves only this inner Try. Execution continues to the parsing
                        ' block below with responseData set to Nothing, which fails there and is
                        ' caught. The download's exception message is not added to
                        ' paramJsonResult.
                        isPerformAction = False
                        rtnResult = False
                        responseData = Nothing
                        Exit Try
                    End Try


                    ' A page that downloaded is accepted exactly as in GetOrders.
                    Try
                        Dim objSuccessResponse As SmartCalteVan_OrderAPI_GetOrders = Nothing
                        objSuccessResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartCalteVan_OrderAPI_GetOrders)(Newtonsoft.Json.JsonConvert.DeserializeObject(responseData).ToString, myJsonSerializationSetting)

                        If objSuccessResponse.Success.ToUpper = "TRUE" Then
                            paramSuccessResponse.Add(objSuccessResponse)
                        Else
                            isPerformAction = False
                            rtnResult = False
                        End If

                        rtnResult = True
                    Catch ex As Exception
                        isPerformAction = False
                        rtnResult = False
                    End Try

                End Using
            Catch ex As Exception
                strJsonResult.AppendLine(ex.Message)
                rtnResult = False
            End Try

            'Continue to fetch next group of orders
            myOffset = myOffset + 1
        Loop

        paramJsonResult = strJsonResult.ToString
        Return rtnResult
    End Function
    ''' <summary>
    ''' Walks a date-filtered order listing, 100 orders per page, POSTing the filter and page number
    ''' in the body. Accepted pages are appended. The first page whose success is not TRUE copies
    ''' its Error into paramError and ends the loop, as does any failure. The result is True once at
    ''' least one page was accepted and no later failure reset it.
    ''' </summary>
    Public Function GetOrdersByDateRange(ByRef paramSuccessResponse As List(Of SmartCalteVan_OrderAPI_GetOrders),
                                         ByVal paramOrderDateFrom As Date,
                                         ByVal paramOrderDateTo As Date,
                                         ByRef paramRequestUrl As String,
                                         ByRef paramJsonResult As String,
                                         ByRef paramError As SmartCalteVan_Error) As Boolean
        Dim rtnResult As Boolean = False
        Dim myOffset As Integer = 1
        Dim isPerformActidion As Boolean = True

        Dim myJsonSerializationSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
        myJsonSerializationSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        myJsonSerializationSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

        ' One params object is reused across passes. Only page changes between them; the other
        ' three fields get the same values each time.
        Dim strCalteVanParams As SmartCalteVan_OrderAPI_GetOrders_Date = New SmartCalteVan_OrderAPI_GetOrders_Date
        Dim strJsonResult As New System.Text.StringBuilder
        Do While (isPerformActidion = True)
            strCalteVanParams.limit = 100
            ' page is sent as text, for example "2" on the second pass.
            strCalteVanParams.page = myOffset.ToString
            strCalteVanParams.filter_date_added_from = paramOrderDateFrom.ToString("dd-MM-yyyy")
            ' The upper bound is sent one day past paramOrderDateTo, so a To date on the last day
            ' of a month is sent as the first day of the next month. Both bounds use two-digit
            ' day, two-digit month and four-digit year, joined by hyphens, with no time part.
            strCalteVanParams.filter_date_added_to = paramOrderDateTo.AddDays(1).ToString("dd-MM-yyyy")

            ' The filtered listing goes to the order-details path, not to the orders path that
            ' GetOrders uses.
            paramRequestUrl = String.Format("{0}", Me.MyAPIUrl(SmartCalteVanManager.CalteVanAPI.OrderAPI_GetOrderDetails))
            Try
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                Using objWebClient As New System.Net.WebClient
                    objWebClient.Headers.Set("cache-control", "no-cache")
                    objWebClient.Headers.Set("x-oc-restadmin-id", Me.MyStore.CalteVanAPIKey)
                    objWebClient.Headers.Set("Content-Type", Me.CONTENT_TYPE)
                    Dim serializeData As New System.Text.StringBuilder

                    serializeData.Append(Newtonsoft.Json.JsonConvert.SerializeObject(strCalteVanParams, Newtonsoft.Json.Formatting.None, myJsonSerializationSetting))

                    Dim byteArray = System.Text.Encoding.Default.GetBytes(serializeData.ToString)
                    Dim responseArray = objWebClient.UploadData(paramRequestUrl, Me.POST_METHOD, byteArray)
                    Dim responseData = System.Text.Encoding.Default.GetString(responseArray)

                    strJsonResult.AppendLine(responseData)
                    strJsonResult.AppendLine(String.Empty)

                    Try
                        Dim objSuccessResponse As SmartCalteVan_OrderAPI_GetOrders = Nothing
                        objSuccessResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartCalteVan_OrderAPI_GetOrders)(Newtonsoft.Json.JsonConvert.DeserializeObject(responseData).ToString, myJsonSerializationSetting)

                        If objSuccessResponse.Success.ToUpper = "TRUE" Then
                            rtnResult = True
                            paramSuccessResponse.Add(objSuccessResponse)
                        Else
                            ' The reply's Error replaces the caller's paramError reference, so the
                            ' caller sees what the server reported.
                            paramError = objSuccessResponse.Error
                            isPerformActidion = False
                        End If

                    Catch ex As Exception
                        isPerformActidion = False
                        rtnResult = False
                        ' Failures write into the existing paramError, so the caller passes a
                        ' SmartCalteVan_Error that is not Nothing; only its Msg changes here.
                        paramError.Msg = ex.Message
                    End Try

                End Using
            Catch ex As Exception
                strJsonResult.AppendLine(ex.Message)
                isPerformActidion = False
                rtnResult = False
                paramError.Msg = ex.Message
            End Try

            myOffset = myOffset + 1
        Loop

        ' Holds each page's raw reply followed by a blank line, in request order, plus any
        ' exception message.
        paramJsonResult = strJsonResult.ToString

        Return rtnResult
    End Function
    ''' <summary>
    ''' Follows the same paging and result rules as GetOrdersByDateRange, but filters to orders
    ''' added on a single day through filter_date_added_on.
    ''' </summary>
    Public Function GetOrdersByDate(ByRef paramSuccessResponse As List(Of SmartCalteVan_OrderAPI_GetOrders),
                                   ByVal paramOrderDate As Date,
                                   ByRef paramRequestUrl As String,
                                   ByRef paramJsonResult As String,
                                   ByRef paramError As SmartCalteVan_Error) As Boolean
        Dim rtnResult As Boolean = False
        Dim myOffset As Integer = 1
        Dim isPerformActidion As Boolean = True

        Dim myJsonSerializationSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
        myJsonSerializationSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        myJsonSerializationSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

        Dim strCalteVanParams As SmartCalteVan_OrderAPI_GetOrders_Date = New SmartCalteVan_OrderAPI_GetOrders_Date
        Dim strJsonResult As New System.Text.StringBuilder
        Do While (isPerformActidion = True)
            strCalteVanParams.limit = 100
            strCalteVanParams.page = myOffset.ToString
            ' Uses the same day-month-year format as the range filters, and the time part of
            ' paramOrderDate is dropped.
            strCalteVanParams.filter_date_added_on = paramOrderDate.ToString("dd-MM-yyyy")

            paramRequestUrl = String.Format("{0}", Me.MyAPIUrl(SmartCalteVanManager.CalteVanAPI.OrderAPI_GetOrderDetails))
            Try
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                Using objWebClient As New System.Net.WebClient
                    objWebClient.Headers.Set("cache-control", "no-cache")
                    objWebClient.Headers.Set("x-oc-restadmin-id", Me.MyStore.CalteVanAPIKey)
                    objWebClient.Headers.Set("Content-Type", Me.CONTENT_TYPE)
                    Dim serializeData As New System.Text.StringBuilder

                    serializeData.Append(Newtonsoft.Json.JsonConvert.SerializeObject(strCalteVanParams, Newtonsoft.Json.Formatting.None, myJsonSerializationSetting))

                    Dim byteArray = System.Text.Encoding.Default.GetBytes(serializeData.ToString)
                    Dim responseArray = objWebClient.UploadData(paramRequestUrl, Me.POST_METHOD, byteArray)
                    Dim responseData = System.Text.Encoding.Default.GetString(responseArray)

                    strJsonResult.AppendLine(responseData)
                    strJsonResult.AppendLine(String.Empty)

                    Try
                        Dim objSuccessResponse As SmartCalteVan_OrderAPI_GetOrders = Nothing
                        objSuccessResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartCalteVan_OrderAPI_GetOrders)(Newtonsoft.Json.JsonConvert.DeserializeObject(responseData).ToString, myJsonSerializationSetting)

                        If objSuccessResponse.Success.ToUpper = "TRUE" Then
                            rtnResult = True
                            paramSuccessResponse.Add(objSuccessResponse)
                        Else
                            paramError = objSuccessResponse.Error
                            isPerformActidion = False
                        End If

                    Catch ex As Exception
                        isPerformActidion = False
                        rtnResult = False
                        paramError.Msg = ex.Message
                    End Try

                End Using
            Catch ex As Exception
                strJsonResult.AppendLine(ex.Message)
                isPerformActidion = False
                rtnResult = False
                paramError.Msg = ex.Message
            End Try

            myOffset = myOffset + 1
        Loop

        paramJsonResult = strJsonResult.ToString

        Return rtnResult
    End Function
#End Region

#Region "Product API"
    ''' <summary>
    ''' Pages through "/getproductsbypage/{page}" with GET requests and adds each accepted page.
    ''' Unlike the other paged methods, a page whose reply cannot be parsed does not stop the loop:
    ''' the next page is requested and the failure is noted for errorLogs. A failed download or a
    ''' reply whose success is not TRUE ends it.
    ''' </summary>
    Public Function GetProducts(ByRef paramSuccessResponse As List(Of SmartCalteVan_ProductAPI_GetProducts),
                              ByRef paramRequestUrl As String,
                              ByRef paramJsonResult As String,
                              ByRef errorLogs As String) As Boolean
        Dim rtnResult As Boolean = False
        Dim myOffset As Integer = 1
        Dim isPerformAction As Boolean = True
        ' Collects the numbers of pages whose replies had extra text after the first JSON value;
        ' they are reported together in one summary line at the end.
        Dim pagesWithError As New List(Of Integer) ' Track pages that caused errors

        Dim myJsonSerializationSetting As New Newtonsoft.Json.JsonSerializerSettings With {
            .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore,
            .MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore
        }

        Dim strJsonResult As New System.Text.StringBuilder
        ' Collects per-page parse errors and that summary and returns them as errorLogs, separate
        ' from the raw replies in strJsonResult.
        Dim strLogResult As New System.Text.StringBuilder

        Do While (isPerformAction = True)
            ' For example, the fourth pass requests "/getproductsbypage/4" after the base.
            paramRequestUrl = String.Format("{0}/{1}", Me.MyAPIUrl(SmartCalteVanManager.CalteVanAPI.ProductAPI_GetProducts), myOffset.ToString)

            Try
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

                Using objWebClient As New System.Net.WebClient
                    objWebClient.Headers.Set("cache-control", "no-cache")
                    objWebClient.Headers.Set("x-oc-restadmin-id", Me.MyStore.CalteVanAPIKey)
                    objWebClient.Headers.Set("Content-Type", Me.CONTENT_TYPE)

                    Dim responseArray As Byte()
                    Dim responseData As String

                    ' Download data with error handling
                    Try
                        responseArray = objWebClient.DownloadData(paramRequestUrl)
                        responseData = System.Text.Encoding.Default.GetString(responseArray)
                        strJsonResult.AppendLine(responseData)
                        strJsonResult.AppendLine(String.Empty)
                    Catch ex As Exception
                        ' As in GetAllOrders, the loop is told to stop and the parsing block below
                        ' then fails on the Nothing reply. Here that failure is written to
                        ' errorLogs for the current page in place of the download's own message.
                        isPerformAction = False
                        rtnResult = False
                        responseData = Nothing
                        Exit Try
                    End Try

                    ' Try to deserialize response and handle JSON errors
                    Try
                        Dim objSuccessResponse As SmartCalteVan_ProductAPI_GetProducts = Nothing
                        objSuccessResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartCalteVan_ProductAPI_GetProducts)(
                                                Newtonsoft.Json.JsonConvert.DeserializeObject(responseData).ToString, myJsonSerializationSetting)

                        If objSuccessResponse.Success.ToUpper = "TRUE" Then
                            paramSuccessResponse.Add(objSuccessResponse)
                        Else
                            isPerformAction = False
                        End If

                        ' Set for every page that parses, whatever its success value, so the
                        ' method returns True when the last page parsed and the loop ended on a
                        ' success-false reply.
                        rtnResult = True
                    Catch ex As Exception
                        ' Handle specific serialization exception for multiple root tokens
                        If ex.Message.Contains("Additional text encountered after finished reading JSON content") Then
                            ' Newtonsoft.Json raises this message when a reply holds more text
                            ' after its first complete JSON value. Such pages are recorded only by
                            ' number, and their products are not added.
                            pagesWithError.Add(myOffset)

                        Else
                            ' Log other JSON errors
                            strLogResult.AppendLine($"Page: {myOffset}, Error: {ex.Message}")

                        End If
                    End Try
                End Using
            Catch ex As Exception
                strJsonResult.AppendLine(ex.Message)
                rtnResult = False
            End Try

            ' Advances after both success and failure, so a page that failed to parse is skipped,
            ' not retried.
            myOffset += 1
        Loop

        ' Handle pages with incomplete data due to JsonSerializationException
        If pagesWithError.Any() Then
            ' Failed page numbers become one comma-separated summary, for example pages 4 and 9
            ' give "Unable to download the product on pages 4, 9 due to incomplete response from
            ' CalteVan."
            Dim errorPages As String = String.Join(", ", pagesWithError)
            strLogResult.AppendLine($"Unable to download the product on pages {errorPages} due to incomplete response from CalteVan.")
        End If

        ' Empty when every page parsed.
        errorLogs = strLogResult.ToString()

        paramJsonResult = strJsonResult.ToString
        Return rtnResult
    End Function

    ''' <summary>
    ''' Makes one GET to "/getproduct/{id}"; for id "42" the path ends "/getproduct/42", with the id
    ''' placed as given. paramSuccessResponse is replaced only when the reply is accepted and is
    ''' otherwise left as the caller passed it.
    ''' </summary>
    Public Function GetProductByProductID(ByRef paramSuccessResponse As SmartCalteVan_ProductAPI_GetProductByProductID,
                                          ByVal paramProductID As String,
                                          ByRef paramRequestUrl As String,
                                          ByRef paramJsonResult As String) As Boolean
        Dim rtnResult As Boolean = False


        Dim myJsonSerializationSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
        myJsonSerializationSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        myJsonSerializationSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

        Dim strJsonResult As New System.Text.StringBuilder

        paramRequestUrl = String.Format("{0}/{1}", Me.MyAPIUrl(SmartCalteVanManager.CalteVanAPI.ProductAPI_GetProductByID), paramProductID)

        Try
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            Using objWebClient As New System.Net.WebClient
                objWebClient.Headers.Set("cache-control", "no-cache")
                objWebClient.Headers.Set("x-oc-restadmin-id", Me.MyStore.CalteVanAPIKey)
                objWebClient.Headers.Set("Content-Type", Me.CONTENT_TYPE)

                Dim responseArray = objWebClient.DownloadData(paramRequestUrl)
                Dim responseData = System.Text.Encoding.Default.GetString(responseArray)

                strJsonResult.AppendLine(responseData)
                strJsonResult.AppendLine(String.Empty)

                Try
                    Dim objSuccessResponse As SmartCalteVan_ProductAPI_GetProductByProductID = Nothing
                    objSuccessResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartCalteVan_ProductAPI_GetProductByProductID)(Newtonsoft.Json.JsonConvert.DeserializeObject(responseData).ToString, myJsonSerializationSetting)

                    If objSuccessResponse.Success.ToUpper = "TRUE" Then
                        paramSuccessResponse = objSuccessResponse
                        rtnResult = True
                    Else
                        rtnResult = False
                    End If
                Catch ex As Exception
                    rtnResult = False
                End Try
            End Using

        Catch ex As Exception
            strJsonResult.AppendLine(ex.Message)
            rtnResult = False
        End Try

        paramJsonResult = strJsonResult.ToString
        Return rtnResult
    End Function

    ''' <summary>
    ''' paramSuccessResponse is the product sent as the PUT body to "/updateproduct/{id}"; it is not
    ''' filled from the reply. paramJsonResult gets text only when the server reports failure or the
    ''' request fails, so on success it is empty.
    ''' </summary>
    Public Function UpdateProductByProductID(ByRef paramSuccessResponse As SmartCalteVan_ProductAPI_UpdateProduct_Product,
                                          ByVal paramProductID As String,
                                          ByRef paramRequestUrl As String,
                                          ByRef paramJsonResult As String) As Boolean
        Dim rtnResult As Boolean = False

        Dim myJsonSerializationSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
        myJsonSerializationSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        myJsonSerializationSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

        Dim strJsonResult As New System.Text.StringBuilder

        ' Build the request URL
        paramRequestUrl = String.Format("{0}/{1}", Me.MyAPIUrl(SmartCalteVanManager.CalteVanAPI.ProductAPI_UpdateProduct), paramProductID)

        Try
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            Try
                ' WebRequest carries the PUT here. Headers, content type and length must all be
                ' set before GetRequestStream is called, because the request is committed once the
                ' stream is opened.
                Dim objWebRequest As System.Net.WebRequest = System.Net.WebRequest.Create(paramRequestUrl)
                objWebRequest.Method = PUT_METHOD
                Dim responseData As String
                ' Serialize the object to JSON for the request body
                Dim requestData As String = Newtonsoft.Json.JsonConvert.SerializeObject(paramSuccessResponse, myJsonSerializationSetting)
                ' The body is UTF-8 encoded, unlike the Encoding.Default bodies of the WebClient
                ' methods. ContentLength comes from the byte count, not the string length, and the
                ' two differ as soon as the text holds accented letters.
                Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(requestData)

                ' Log request data
                LogToFile("Request URL: " & paramRequestUrl)
                LogToFile("Request Data: " & requestData)

                ' Set headers
                objWebRequest.Headers.Set("cache-control", "no-cache")
                objWebRequest.Headers.Set("x-oc-restadmin-id", Me.MyStore.CalteVanAPIKey)
                objWebRequest.ContentType = Me.CONTENT_TYPE
                ' Must match the number of bytes written below exactly, or sending the request
                ' fails.
                objWebRequest.ContentLength = byteArray.Length

                ' Write data to request stream
                Dim dataStream As System.IO.Stream = objWebRequest.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
                ' Closing the request stream completes the body before GetResponse is called.
                dataStream.Close()

                ' Get response
                Dim response As System.Net.WebResponse = objWebRequest.GetResponse()
                ' GetResponse throws WebException for a non-success HTTP status, so only success
                ' replies reach this reading step; the others go to the catch below with just
                ' their message.
                Using responseStream As System.IO.Stream = response.GetResponseStream()
                    responseData = New System.IO.StreamReader(responseStream).ReadToEnd()
                    ' Log response data
                    LogToFile("Response Data: " & responseData)
                End Using

                ' Deserialize the response
                Dim objResponse As SmartCalteVan_ProductAPI_UpdateProduct = Nothing
                ' The reply is parsed through a generic JSON token first, as in the read methods;
                ' an invalid reply throws into the inner catch.
                objResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartCalteVan_ProductAPI_UpdateProduct)(
                Newtonsoft.Json.JsonConvert.DeserializeObject(responseData).ToString, myJsonSerializationSetting)

                ' On success strJsonResult stays empty, because the raw reply goes only to the log
                ' file.
                If objResponse.Success.ToUpper = "TRUE" Then
                    rtnResult = True
                Else
                    ' Log error response
                    strJsonResult.Clear()
                    ' Error can arrive in several shapes: plain text, a JSON object mapped onto
                    ' SmartCalteVan_Error and shown as "Code: Msg", an already typed error, or
                    ' anything else, which is serialized back to JSON. For example, an error
                    ' object with code 404 and message "Not found" becomes "404: Not found".
                    If objResponse.Error IsNot Nothing Then
                        If TypeOf objResponse.Error Is String Then
                            strJsonResult.AppendLine(objResponse.Error.ToString())
                        ElseIf TypeOf objResponse.Error Is Newtonsoft.Json.Linq.JObject Then
                            ' Handle when objResponse.Error is a JObject
                            Dim errorObject As SmartCalteVan_Error = DirectCast(objResponse.Error, Newtonsoft.Json.Linq.JObject).ToObject(Of SmartCalteVan_Error)()
                            If errorObject IsNot Nothing Then
                                strJsonResult.AppendLine($"{errorObject.Code}: {errorObject.Msg}")
                            End If
                        ElseIf TypeOf objResponse.Error Is SmartCalteVan_Error Then
                            Dim errorObject As SmartCalteVan_Error = TryCast(objResponse.Error, SmartCalteVan_Error)
                            strJsonResult.AppendLine($"{errorObject.Code}: {errorObject.Msg}")
                        Else
                            ' Handle other types as needed
                            strJsonResult.AppendLine(Newtonsoft.Json.JsonConvert.SerializeObject(objResponse.Error))
                        End If

                    Else
                        ' Handle the case where Error is Nothing
                        strJsonResult.AppendLine("Unknown error occurred.")
                    End If
                End If

                response.Close()
            Catch ex As Exception
                ' Request, HTTP and parse failures are logged and returned as text. The outer
                ' catch covers steps outside this block, such as setting the security protocol,
                ' and a failure of LogToFile here.
                LogToFile("Exception: " & ex.Message)
                strJsonResult.AppendLine(ex.Message)
                rtnResult = False
            End Try

        Catch ex As Exception
            LogToFile("Exception: " & ex.Message)
            strJsonResult.AppendLine(ex.Message)
            rtnResult = False
        End Try

        ' Holds the server's error text or the exception messages, each on its own line.
        paramJsonResult = strJsonResult.ToString()
        Return rtnResult
    End Function

    ''' <summary>
    ''' Appends one time-stamped line (local time, 24-hour) to Logs\CalteVanAPI.log under the
    ''' application's base directory. The folder is created on first use. The file is opened and
    ''' closed for each line. Callers log whole request bodies, but not the API key header. An
    ''' exception here surfaces in the caller's catch like any other step.
    ''' </summary>
    Private Sub LogToFile(ByVal logMessage As String)
        ' Resolved against the application's base directory, not the current working directory.
        Dim logPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs")
        If Not System.IO.Directory.Exists(logPath) Then
            System.IO.Directory.CreateDirectory(logPath)
        End If
        Dim logFilePath As String = System.IO.Path.Combine(logPath, "CalteVanAPI.log")

        ' Passing True opens the file for appending and creates it if it is missing.
        Using writer As New System.IO.StreamWriter(logFilePath, True) ' Append to file
            writer.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " - " & logMessage)
        End Using
    End Sub

#End Region

#Region "Categories API"
    ''' <summary>
    ''' Makes one GET to "/getcategories". On an accepted reply the whole response replaces
    ''' paramSuccessResponse; otherwise it is left as passed.
    ''' </summary>
    Public Function GetCategories(ByRef paramSuccessResponse As SmartCalteVan_CategoriesAPI_GetCategories,
                                  ByRef paramRequestUrl As String,
                                  ByRef paramJsonResult As String) As Boolean
        Dim rtnResult As Boolean = False

        Dim myJsonSerializationSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
        myJsonSerializationSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        myJsonSerializationSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

        Dim strJsonResult As New System.Text.StringBuilder

        paramRequestUrl = String.Format("{0}", Me.MyAPIUrl(SmartCalteVanManager.CalteVanAPI.CategoriesAPI_GetCategories))

        Try
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            Using objWebClient As New System.Net.WebClient
                objWebClient.Headers.Set("cache-control", "no-cache")
                objWebClient.Headers.Set("x-oc-restadmin-id", Me.MyStore.CalteVanAPIKey)
                objWebClient.Headers.Set("Content-Type", Me.CONTENT_TYPE)

                Dim responseArray = objWebClient.DownloadData(paramRequestUrl)
                Dim responseData = System.Text.Encoding.Default.GetString(responseArray)

                strJsonResult.AppendLine(responseData)
                strJsonResult.AppendLine(String.Empty)

                Try
                    Dim objSuccessResponse As SmartCalteVan_CategoriesAPI_GetCategories = Nothing
                    objSuccessResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartCalteVan_CategoriesAPI_GetCategories)(Newtonsoft.Json.JsonConvert.DeserializeObject(responseData).ToString, myJsonSerializationSetting)

                    ' This response class exposes success in lower case, unlike the order and
                    ' product classes.
                    If objSuccessResponse.success.ToUpper = "TRUE" Then
                        paramSuccessResponse = objSuccessResponse
                        rtnResult = True
                    Else
                        rtnResult = False
                    End If
                Catch ex As Exception
                    rtnResult = False
                End Try
            End Using

        Catch ex As Exception
            strJsonResult.AppendLine(ex.Message)
            rtnResult = False
        End Try

        paramJsonResult = strJsonResult.ToString
        Return rtnResult
    End Function

#End Region

#Region "Manufacturer API"
    ''' <summary>
    ''' Pages through "/getmanufacturer/{page}" with GET requests under the same stopping rules as
    ''' GetAllOrders: a failed download, an unparsable reply, or a success other than TRUE ends the
    ''' loop. Each accepted page is appended.
    ''' </summary>
    Public Function GetManufacturer(ByRef paramSuccessResponse As List(Of SmartCalteVan_ManufacturerAPI_GetManufacturer),
                                    ByRef paramRequestUrl As String,
                                    ByRef paramJsonResult As String) As Boolean
        Dim rtnResult As Boolean = False
        Dim myOffset As Integer = 1
        Dim isPerformAction As Boolean = True

        Dim myJsonSerializationSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
        myJsonSerializationSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        myJsonSerializationSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

        Dim strJsonResult As New System.Text.StringBuilder
        Do While (isPerformAction = True)
            ' For example, the second pass requests "/getmanufacturer/2" after the base.
            paramRequestUrl = String.Format("{0}/{1}", Me.MyAPIUrl(SmartCalteVanManager.CalteVanAPI.ManufacturerAPI_GetManufacturer), myOffset.ToString)

            Try
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

                Using objWebClient As New System.Net.WebClient
                    objWebClient.Headers.Set("cache-control", "no-cache")
                    objWebClient.Headers.Set("x-oc-restadmin-id", Me.MyStore.CalteVanAPIKey)
                    objWebClient.Headers.Set("Content-Type", Me.CONTENT_TYPE)
                    Dim responseArray As Byte()
                    Dim responseData As String

                    Try
                        responseArray = objWebClient.DownloadData(paramRequestUrl)
                        responseData = System.Text.Encoding.Default.GetString(responseArray)
                        strJsonResult.AppendLine(responseData)
                        strJsonResult.AppendLine(String.Empty)
                    Catch ex As Exception
                        isPerformAction = False
                        rtnResult = False
                        responseData = Nothing
                        Exit Try
                    End Try


                    Try
                        Dim objSuccessResponse As SmartCalteVan_ManufacturerAPI_GetManufacturer = Nothing
                        objSuccessResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartCalteVan_ManufacturerAPI_GetManufacturer)(Newtonsoft.Json.JsonConvert.DeserializeObject(responseData).ToString, myJsonSerializationSetting)

                        If objSuccessResponse.success.ToUpper = "TRUE" Then
                            paramSuccessResponse.Add(objSuccessResponse)
                        Else
                            isPerformAction = False
                        End If

                        ' Reached for every parsed page, so the last parsed page leaves True even
                        ' when its success value stopped the loop.
                        rtnResult = True
                    Catch ex As Exception
                        isPerformAction = False
                    End Try

                End Using
            Catch ex As Exception
                strJsonResult.AppendLine(ex.Message)
                rtnResult = False
            End Try

            myOffset = myOffset + 1
        Loop

        paramJsonResult = strJsonResult.ToString
        Return rtnResult
    End Function
#End Region

#Region "Channel API"
    ''' <summary>
    ''' Makes one GET to "/getchannel" and fills paramSuccessResponse only when the reply is
    ''' accepted, as GetCategories does.
    ''' </summary>
    Public Function GetChannel(ByRef paramSuccessResponse As SmartCalteVan_ChannelAPI_GetChannel,
                               ByRef paramRequestUrl As String,
                               ByRef paramJsonResult As String) As Boolean
        Dim rtnResult As Boolean = False

        Dim myJsonSerializationSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
        myJsonSerializationSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        myJsonSerializationSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

        Dim strJsonResult As New System.Text.StringBuilder

        paramRequestUrl = String.Format("{0}", Me.MyAPIUrl(SmartCalteVanManager.CalteVanAPI.ChannelAPI_GetChannel))

        Try
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            Using objWebClient As New System.Net.WebClient
                objWebClient.Headers.Set("cache-control", "no-cache")
                objWebClient.Headers.Set("x-oc-restadmin-id", Me.MyStore.CalteVanAPIKey)
                objWebClient.Headers.Set("Content-Type", Me.CONTENT_TYPE)

                Dim responseArray = objWebClient.DownloadData(paramRequestUrl)
                Dim responseData = System.Text.Encoding.Default.GetString(responseArray)

                strJsonResult.AppendLine(responseData)
                strJsonResult.AppendLine(String.Empty)

                Try
                    Dim objSuccessResponse As SmartCalteVan_ChannelAPI_GetChannel = Nothing
                    objSuccessResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartCalteVan_ChannelAPI_GetChannel)(Newtonsoft.Json.JsonConvert.DeserializeObject(responseData).ToString, myJsonSerializationSetting)

                    If objSuccessResponse.success.ToUpper = "TRUE" Then
                        paramSuccessResponse = objSuccessResponse
                        rtnResult = True
                    Else
                        rtnResult = False
                    End If
                Catch ex As Exception
                    rtnResult = False
                End Try
            End Using

        Catch ex As Exception
            strJsonResult.AppendLine(ex.Message)
            rtnResult = False
        End Try

        paramJsonResult = strJsonResult.ToString
        Return rtnResult
    End Function
#End Region

#Region "Customers API"
    ''' <summary>
    ''' POSTs page after page of 100 customers sorted by customer_id in descending order and adds
    ''' each accepted page. With paramLastCustomerID of 0 it pages until a reply is not accepted or
    ''' a request fails. With any other id it also stops after the page containing that id, which is
    ''' still added in full. For example, with last id 250, ids 400 down to 301 on page 1 and 300
    ''' down to 201 on page 2, the walk stops after page 2.
    ''' </summary>
    Public Function GetCustomers(ByRef paramSuccessResponse As List(Of SmartCalteVan_CustomerAPI_GetCustomers),
                                 ByRef paramRequestUrl As String,
                                 ByRef paramJsonResult As String,
                                 ByVal paramLastCustomerID As Long) As Boolean
        Dim rtnResult As Boolean = False
        Dim myOffset As Integer = 1
        Dim isPerformActidion As Boolean = True

        Dim myJsonSerializationSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
        myJsonSerializationSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        myJsonSerializationSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

        Dim strJsonResult As New System.Text.StringBuilder
        ' One params object serves all pages, and only page changes between passes.
        Dim strCalteVanParams As SmartCalteVan_CustomerAPI_GetCustomers_Params = New SmartCalteVan_CustomerAPI_GetCustomers_Params

        Do While (isPerformActidion = True)
            paramRequestUrl = String.Format("{0}", Me.MyAPIUrl(SmartCalteVanManager.CalteVanAPI.CustomerAPI_GetCustomer))

            strCalteVanParams.limit = 100
            strCalteVanParams.page = myOffset
            strCalteVanParams.sort = "customer_id"
            ' Descending order puts the highest ids first, which is what lets a known last id end
            ' the walk early.
            strCalteVanParams.order = "DESC"

            Try
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                Using objWebClient As New System.Net.WebClient
                    objWebClient.Headers.Set("cache-control", "no-cache")
                    objWebClient.Headers.Set("x-oc-restadmin-id", Me.MyStore.CalteVanAPIKey)
                    objWebClient.Headers.Set("Content-Type", Me.CONTENT_TYPE)
                    Dim serializeData As New System.Text.StringBuilder

                    serializeData.Append(Newtonsoft.Json.JsonConvert.SerializeObject(strCalteVanParams, Newtonsoft.Json.Formatting.None, myJsonSerializationSetting))
                    Dim responseData As String
                    Try
                        Dim byteArray = System.Text.Encoding.Default.GetBytes(serializeData.ToString)
                        Dim responseArray = objWebClient.UploadData(paramRequestUrl, Me.POST_METHOD, byteArray)
                        responseData = System.Text.Encoding.Default.GetString(responseArray)

                        strJsonResult.AppendLine(responseData)
                        strJsonResult.AppendLine(String.Empty)

                    Catch ex As Exception
                        isPerformActidion = False
                        rtnResult = False
                        ' Follows the same pattern as GetAllOrders: the loop stops and the parse
                        ' below fails on the Nothing reply without recording the download's
                        ' message.
                        responseData = Nothing
                        Exit Try
                    End Try

                    Try
                        Dim objSuccessResponse As SmartCalteVan_CustomerAPI_GetCustomers = Nothing
                        objSuccessResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartCalteVan_CustomerAPI_GetCustomers)(Newtonsoft.Json.JsonConvert.DeserializeObject(responseData).ToString, myJsonSerializationSetting)

                        If objSuccessResponse.Success.ToUpper = "TRUE" Then
                            paramSuccessResponse.Add(objSuccessResponse)

                            ' Zero means there is no stop id. If a nonzero id is never found,
                            ' paging continues until the listing itself ends.
                            If paramLastCustomerID <> 0 Then
                                For Each customer As SmartCalteVan_CustomerAPI_GetCustomers_Customer In objSuccessResponse.Data
                                    ' Every customer on the page is compared, and the scan exits
                                    ' at the first match.
                                    If customer.customer_id = paramLastCustomerID Then
                                        isPerformActidion = False
                                        Exit For
                                    End If
                                Next
                            End If

                        Else
                            isPerformActidion = False
                        End If

                        ' Set for any parsed page, so, as in GetManufacturer, a success-false end
                        ' still returns True.
                        rtnResult = True

                    Catch ex As Exception
                        isPerformActidion = False
                    End Try
                End Using
            Catch ex As Exception
                strJsonResult.AppendLine(ex.Message)
                rtnResult = False
            End Try

            myOffset = myOffset + 1
        Loop

        paramJsonResult = strJsonResult.ToString

        Return rtnResult
    End Function
#End Region

#Region "Marketplace API"
    ''' <summary>
    ''' POSTs the whole paramProducts object to "/updatemarketplaceinventory" in one request and
    ''' reports whether the reply's success reads TRUE. The request URL, body and reply are written
    ''' to the log file before the result is judged, and paramProducts is only read.
    ''' </summary>
    Public Function UpdateMarketplaceInventory(ByRef paramProducts As SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory,
                                               ByRef paramRequestUrl As String,
                                               ByRef paramJsonResult As String) As Boolean
        Dim rtnResult As Boolean = False
        Dim strRequestUrl As String = String.Empty
        Dim myJsonSerializationSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
        myJsonSerializationSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        myJsonSerializationSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

        Dim strJsonResult As New System.Text.StringBuilder

        ' The URL is built in a local and copied to paramRequestUrl.
        strRequestUrl = String.Format("{0}", Me.MyAPIUrl(SmartCalteVanManager.CalteVanAPI.MarketplaceAPI_UpdateMarketplaceInventory))
        paramRequestUrl = strRequestUrl

        Try
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            Using objWebClient As New System.Net.WebClient
                objWebClient.Headers.Set("cache-control", "no-cache")
                objWebClient.Headers.Set("x-oc-restadmin-id", Me.MyStore.CalteVanAPIKey)
                objWebClient.Headers.Set("Content-Type", Me.CONTENT_TYPE)
                ' Serialized with Newtonsoft's default settings, not the null-ignoring settings
                ' built above, so members that are Nothing are sent as JSON null.
                Dim serializeData As String = Newtonsoft.Json.JsonConvert.SerializeObject(paramProducts)
                LogToFile("Request URL: " & strRequestUrl)
                LogToFile("Request JSON: " & serializeData)
                Try
                    Dim byteArray = System.Text.Encoding.Default.GetBytes(serializeData.ToString)
                    Dim responseArray = objWebClient.UploadData(strRequestUrl, Me.POST_METHOD, byteArray)
                    ' The reply is decoded with Encoding.Default, as in the other WebClient
                    ' methods.
                    Dim responseData = System.Text.Encoding.Default.GetString(responseArray)

                    strJsonResult.AppendLine(responseData)
                    strJsonResult.AppendLine(String.Empty)

                    ' Logged only after a completed request; an HTTP error status throws before
                    ' this line and is logged by the catch instead.
                    LogToFile("Response JSON: " & responseData)

                    Dim objSuccessResponse As SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory_Result = Nothing
                    objSuccessResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory_Result)(Newtonsoft.Json.JsonConvert.DeserializeObject(responseData).ToString, myJsonSerializationSetting)

                    ' A reply lacking success throws on ToUpper and is caught below as a failure.
                    If objSuccessResponse.success.ToUpper = "TRUE" Then
                        rtnResult = True
                    Else
                        rtnResult = False
                    End If
                Catch ex As Exception
                    ' Covers request, HTTP status and parse failures; the outer catch handles
                    ' failures in the protocol assignment, in client setup, or in the first log
                    ' writes.
                    strJsonResult.AppendLine(ex.Message)
                    LogToFile("Exception: " & ex.Message)
                    rtnResult = False
                End Try
            End Using

        Catch ex As Exception
            strJsonResult.AppendLine(ex.Message)
            LogToFile("Exception: " & ex.Message)
            rtnResult = False
        End Try
        paramJsonResult = strJsonResult.ToString
        Return rtnResult

    End Function
#End Region

End Class

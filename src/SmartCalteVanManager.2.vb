' Talks to a store's REST API over HTTPS, with one public method per remote operation. Each method
' builds its URL from MyAPIUrl (the store's base URL plus a fixed path), opens a new WebClient or
' WebRequest with the store's key in the x-oc-restadmin-id header, and sends the request. It logs
' the raw body into a text returned through paramJsonResult, then parses the body into a typed
' response whose Success text must read TRUE. Paginated methods request page 1, 2, 3 and so on
' until a page reports failure or a request or parse fails, adding each successful page to a list
' the caller supplies. Results come back through ByRef parameters and the Boolean return, and the
' only state shared across calls is the store object and the process-wide TLS setting that every
' call assigns.
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports System.IO

''' <summary>
''' Holds one store and exposes the remote operations against it; methods keep nothing between calls
''' beyond what they write into their ByRef arguments, so one instance can serve many calls against
''' the same store.
''' </summary>
Public Class SmartCalteVanManager

    ''' <summary>
    ''' Supplies the base URL and the API key that every request reads at call time, so swapping it
    ''' through MyStore redirects all later calls.
    ''' </summary>
    Private FMyStore As SmartCalteVanStore
    ''' <summary>
    ''' HTTP verb names and the JSON media type used when the requests below are built.
    ''' </summary>
    Private Const POST_METHOD As String = "POST"
    Private Const GET_METHOD As String = "GET"
    Private Const PUT_METHOD As String = "PUT"
    Private Const CONTENT_TYPE As String = "application/json"

    ''' <summary>
    ''' Every method looks up its URL before entering its Try block, so a Nothing store surfaces as
    ''' an exception to the caller rather than as a False return.
    ''' </summary>
    Sub New(paramMyCalteVanStore As SmartCalteVanStore)
        FMyStore = paramMyCalteVanStore
    End Sub

    ''' <summary>
    ''' Replacing the store between calls is supported, because each method reads it afresh.
    ''' </summary>
    Property MyStore As SmartCalteVanStore
        Get
            Return FMyStore
        End Get
        Set(value As SmartCalteVanStore)
            FMyStore = value
        End Set
    End Property

    ''' <summary>
    ''' This is the Default property, so manager(CalteVanAPI.X) gives the full endpoint URL. No
    ''' separator is added between the parts, and each path already starts with "/", so
    ''' CalteVanAPIURL should not end with "/".
    ''' </summary>
    Default Public ReadOnly Property MyAPIUrl(paramCalteVanAPI As CalteVanAPI) As String
        Get
            ' Formatting a Nothing base URL through {0} yields an empty string rather than
            ' throwing, so the result is then the path alone.
            Dim result As String = String.Format("{0}", FMyStore.CalteVanAPIURL)
            Dim APIName As String = String.Empty

            ' ProductAPI_GetMultiProductsByID has no case here and falls into Case Else, so for
            ' that member the result is the bare base URL with no path.
            Select Case paramCalteVanAPI
                Case CalteVanAPI.OrderAPI_GetOrders
                    APIName = "/getorders"
                Case CalteVanAPI.OrderAPI_GetSuccessOrders
                    APIName = "/getsuccessorders"
                Case CalteVanAPI.OrderAPI_GetOrderDetails
                    APIName = "/getorderdetails"
                Case CalteVanAPI.ProductAPI_GetProductByID
                    APIName = "/getproduct"
                Case CalteVanAPI.ProductAPI_GetProductByCategoryID
                    APIName = "/getproductbycategory"
                Case CalteVanAPI.ProductAPI_GetLatestXProductID
                    APIName = "/getlatest"
                Case CalteVanAPI.ProductAPI_GetProducts
                    APIName = "/getproductsbypage"
                Case CalteVanAPI.ProductAPI_GetTotalProducts
                    APIName = "/gettotalproducts"
                Case CalteVanAPI.ProductAPI_UpdateProduct
                    APIName = "/updateproduct"
                Case CalteVanAPI.ProductAPI_AddProduct
                    APIName = "/addproduct"
                Case CalteVanAPI.CategoriesAPI_GetCategories
                    APIName = "/getcategories"
                Case CalteVanAPI.ManufacturerAPI_GetManufacturer
                    APIName = "/getmanufacturer"
                Case CalteVanAPI.ChannelAPI_GetChannel
                    APIName = "/getchannel"
                Case CalteVanAPI.CustomerAPI_GetCustomer
                    APIName = "/getcustomers"
                Case CalteVanAPI.CustomerAPI_GetCustomerGroup
                    APIName = "/getcustomergroup"
                Case CalteVanAPI.MarketplaceAPI_UpdateMarketplaceInventory
                    APIName = "/updatemarketplaceinventory"
                Case Else
                    APIName = String.Empty
            End Select

            ' Example: a base of X and OrderAPI_GetOrders give X/getorders, and paging callers
            ' then append /1, /2 and so on to that.
            result = String.Format("{0}{1}", result, APIName)

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Returns the same path table as MyAPIUrl but without the base URL, so the two Select blocks
    ''' must be changed together or a member's name and URL will disagree.
    ''' </summary>
    Public ReadOnly Property MyAPIName(paramCalteVanAPI As CalteVanAPI) As String
        Get
            Dim result As String = String.Empty

            Select Case paramCalteVanAPI
                Case CalteVanAPI.OrderAPI_GetOrders
                    result = "/getorders"
                Case CalteVanAPI.OrderAPI_GetSuccessOrders
                    result = "/getsuccessorders"
                Case CalteVanAPI.OrderAPI_GetOrderDetails
                    result = "/getorderdetails"
                Case CalteVanAPI.ProductAPI_GetProductByID
                    result = "/getproduct"
                Case CalteVanAPI.ProductAPI_GetProductByCategoryID
                    result = "/getproductbycategory"
                Case CalteVanAPI.ProductAPI_GetLatestXProductID
                    result = "/getlatest"
                Case CalteVanAPI.ProductAPI_GetProducts
                    result = "/getproductsbypage"
                Case CalteVanAPI.ProductAPI_GetTotalProducts
                    result = "/gettotalproducts"
                Case CalteVanAPI.ProductAPI_UpdateProduct
                    result = "/updateproduct"
                Case CalteVanAPI.ProductAPI_AddProduct
                    result = "/addproduct"
                Case CalteVanAPI.CategoriesAPI_GetCategories
                    result = "/getcategories"
                Case CalteVanAPI.ManufacturerAPI_GetManufacturer
                    result = "/getmanufacturer"
                Case CalteVanAPI.ChannelAPI_GetChannel
                    result = "/getchannel"
                Case CalteVanAPI.CustomerAPI_GetCustomer
                    result = "/getcustomers"
                Case CalteVanAPI.CustomerAPI_GetCustomerGroup
                    result = "/getcustomergroup"
                Case CalteVanAPI.MarketplaceAPI_UpdateMarketplaceInventory
                    result = "/updatemarketplaceinventory"
                Case Else
                    result = String.Empty
            End Select

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Members take values 0 upward in declaration order, so inserting one shifts the numeric value
    ''' of every member after it.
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

    ''' <summary>
    ''' Posts a filter object with default values to /getorders once, with no paging, and adds the
    ''' parsed response to paramSuccessResponse when Success reads TRUE. Returns True only in that
    ''' case. The list must already exist, because an Add on Nothing throws inside the inner Try and
    ''' turns the result into False.
    ''' </summary>
    Public Function GetOrders(ByRef paramSuccessResponse As List(Of SmartCalteVan_OrderAPI_GetOrders),
                              ByRef paramRequestUrl As String,
                              ByRef paramJsonResult As String) As Boolean
        ' Stays False unless a parsed response reports success; every failure path below leaves or
        ' sets it False.
        Dim result As Boolean = False

        ' NullValueHandling.Ignore leaves unset members out of the posted JSON, and
        ' MissingMemberHandling.Ignore lets responses carry fields the target classes lack without
        ' failing deserialization.
        Dim JsonSetting As New JsonSerializerSettings
        With JsonSetting
            .NullValueHandling = NullValueHandling.Ignore
            .MissingMemberHandling = MissingMemberHandling.Ignore
        End With

        ' Serialized untouched, so the body holds only those members the params class gives
        ' non-Nothing defaults.
        Dim get_order_params As New SmartCalteVan_OrderAPI_GetOrders_Params
        Dim resultJSON As New StringBuilder

        ' The URL is reported back to the caller even when the request later fails, so it can be
        ' logged alongside the error.
        paramRequestUrl = String.Format("{0}", MyAPIUrl(CalteVanAPI.OrderAPI_GetOrders))

        Try
            ' This assignment is process-wide and replaces any protocols chosen elsewhere, so
            ' every connection the application opens afterwards is limited to TLS 1.2.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' A new client per call; the Using block disposes it even when UploadData throws.
            Using client As New WebClient
                client.Headers.Set("cache-control", "no-cache")
                client.Headers.Set("x-oc-restadmin-id", MyStore.CalteVanAPIKey)
                client.Headers.Set("Content-Type", CONTENT_TYPE)
                Dim RestParams As New StringBuilder
                RestParams.Append(JsonConvert.SerializeObject(get_order_params, Formatting.None, JsonSetting))
                ' Both the request and the response are converted with Encoding.Default, so
                ' non-ASCII text depends on the machine's default encoding matching the server's;
                ' UpdateProductByProductID uses UTF-8 instead.
                Dim PostData As Byte() = Encoding.Default.GetBytes(RestParams.ToString())
                ' UploadData throws a WebException on an error status, which lands in the outer
                ' Catch and puts the exception message into the log in place of a body.
                Dim BackData As Byte() = client.UploadData(paramRequestUrl, POST_METHOD, PostData)
                Dim resultString As String = Encoding.Default.GetString(BackData)
                ' The raw body is logged before parsing, so the caller sees it even when the body
                ' fails to parse.
                resultJSON.AppendLine(resultString)
                resultJSON.AppendLine(String.Empty)

                Try
                    Dim ResponseObj As SmartCalteVan_OrderAPI_GetOrders = Nothing
                    ' The body is first parsed into an untyped token and written back to text,
                    ' which rejects a non-JSON body with an exception before the typed pass. A
                    ' body that is the literal null makes ToString throw. Either case ends in the
                    ' inner Catch with a False result.
                    Dim json As String = JsonConvert.DeserializeObject(resultString).ToString()
                    ResponseObj = JsonConvert.DeserializeObject(Of SmartCalteVan_OrderAPI_GetOrders)(json, JsonSetting)
                    ' Success is compared after ToUpper, so true, True and TRUE all pass; a
                    ' response without Success leaves it Nothing, ToUpper throws, and the inner
                    ' Catch returns False.
                    If ResponseObj.Success.ToUpper = "TRUE" Then
                        result = True
                        paramSuccessResponse.Add(ResponseObj)
                    Else
                        result = False
                    End If
                Catch ex As Exception
                    result = False
                End Try
            End Using

        Catch ex As Exception
            resultJSON.AppendLine(ex.Message)
            result = False
        End Try

        ' Always assigned, holding the body plus a blank line on a completed request or the
        ' exception text when the request itself failed.
        paramJsonResult = resultJSON.ToString

        Return result
    End Function

    ''' <summary>
    ''' Sends the same single POST to /getorders as GetOrders, with the only difference being that
    ''' paramOrderID is put into the filter's post_order_id list first, so the server receives a
    ''' one-element id list.
    ''' </summary>
    Public Function GetOrdersByOrderID(ByRef paramSuccessResponse As List(Of SmartCalteVan_OrderAPI_GetOrders),
                                       ByVal paramOrderID As String,
                                       ByRef paramRequestUrl As String,
                                       ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        Dim JsonSetting As New JsonSerializerSettings
        With JsonSetting
            .NullValueHandling = NullValueHandling.Ignore
            .MissingMemberHandling = MissingMemberHandling.Ignore
        End With

        Dim get_order_params As New SmartCalteVan_OrderAPI_GetOrders_Params
        With get_order_params
            ' Runs outside any Try, so it relies on the params class creating post_order_id;
            ' otherwise the exception reaches the caller.
            .post_order_id.Add(paramOrderID)
        End With
        Dim resultJSON As New StringBuilder

        paramRequestUrl = String.Format("{0}", MyAPIUrl(CalteVanAPI.OrderAPI_GetOrders))

        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using client As New WebClient
                client.Headers.Set("cache-control", "no-cache")
                client.Headers.Set("x-oc-restadmin-id", MyStore.CalteVanAPIKey)
                client.Headers.Set("Content-Type", CONTENT_TYPE)
                Dim RestParams As New StringBuilder
                RestParams.Append(JsonConvert.SerializeObject(get_order_params, Formatting.None, JsonSetting))
                Dim PostData As Byte() = Encoding.Default.GetBytes(RestParams.ToString())
                Dim BackData As Byte() = client.UploadData(paramRequestUrl, POST_METHOD, PostData)
                Dim resultString As String = Encoding.Default.GetString(BackData)

                resultJSON.AppendLine(resultString)
                resultJSON.AppendLine(String.Empty)

                Try
                    Dim ResponseObj As SmartCalteVan_OrderAPI_GetOrders = Nothing
                    Dim json As String = JsonConvert.DeserializeObject(resultString).ToString()
                    ' The typed pass reuses the normalized text from the line above, with the same
                    ' Ignore settings as the request.
                    ResponseObj = JsonConvert.DeserializeObject(Of SmartCalteVan_OrderAPI_GetOrders)(json, JsonSetting)
                    If ResponseObj.Success.ToUpper = "TRUE" Then
                        result = True
                        paramSuccessResponse.Add(ResponseObj)
                    Else
                        result = False
                    End If
                Catch ex As Exception
                    result = False
                End Try
            End Using

        Catch ex As Exception
            resultJSON.AppendLine(ex.Message)
            result = False
        End Try

        paramJsonResult = resultJSON.ToString

        Return result
    End Function

    ''' <summary>
    ''' GETs /getsuccessorders/1, /2 and onward, adding each successful page to the list. Stops at
    ''' the first page whose Success is not TRUE, whose body fails to parse, or whose request
    ''' throws. Example: pages 1 and 2 succeed and page 3 reports failure, which leaves two entries
    ''' and a True result.
    ''' </summary>
    Public Function GetSuccessOrders(ByRef paramSuccessResponse As List(Of SmartCalteVan_OrderAPI_GetSuccessOrders),
                                     ByRef paramRequestUrl As String,
                                     ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        Dim JsonSetting As New JsonSerializerSettings
        With JsonSetting
            .NullValueHandling = NullValueHandling.Ignore
            .MissingMemberHandling = MissingMemberHandling.Ignore
        End With

        Dim i As Integer = 1

        Dim keepGoing As Boolean = True

        Dim resultJSON As New StringBuilder

        While keepGoing
            ' The page number is a path segment, so the third pass requests
            ' base/getsuccessorders/3.
            paramRequestUrl = String.Format("{0}/{1}", MyAPIUrl(CalteVanAPI.OrderAPI_GetSuccessOrders), i.ToString)

            Try
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                Using client As New WebClient
                    client.Headers.Set("cache-control", "no-cache")
                    client.Headers.Set("x-oc-restadmin-id", MyStore.CalteVanAPIKey)
                    client.Headers.Set("Content-Type", CONTENT_TYPE)
                    Dim BackData As Byte() = client.DownloadData(paramRequestUrl)
                    Dim resultString As String = Encoding.Default.GetString(BackData)
                    resultJSON.AppendLine(resultString)
                    resultJSON.AppendLine(String.Empty)

                    Try
                        Dim ResponseObj As SmartCalteVan_OrderAPI_GetSuccessOrders = Nothing
                        Dim json As String = JsonConvert.DeserializeObject(resultString).ToString()
                        ResponseObj = JsonConvert.DeserializeObject(Of SmartCalteVan_OrderAPI_GetSuccessOrders)(json, JsonSetting)
                        ' A page reporting failure is the normal end of paging here; it is logged
                        ' but not added.
                        If ResponseObj.Success.ToUpper = "TRUE" Then
                            paramSuccessResponse.Add(ResponseObj)
                        Else
                            keepGoing = False
                        End If
                    Catch ex As Exception
                        keepGoing = False
                    End Try

                    ' Set after any request that returned a body, whether or not that body parsed
                    ' or succeeded, so the final value reflects only the last request; only a
                    ' transport failure on that request yields False.
                    result = True
                End Using

            Catch ex As Exception
                resultJSON.AppendLine(ex.Message)
                ' Without this the loop would retry the next page after a failed request instead
                ' of ending.
                keepGoing = False
                result = False
            End Try
            i = i + 1
        End While


        paramJsonResult = resultJSON.ToString

        Return result
    End Function

    ''' <summary>
    ''' Pages through GET /getorders/{page} from page 1 until a page reports failure or a download
    ''' or parse fails, collecting each successful page; unlike GetOrders it sends no filter body.
    ''' </summary>
    Public Function GetAllOrders(ByRef paramSuccessResponse As List(Of SmartCalteVan_OrderAPI_GetOrders),
                                     ByRef paramRequestUrl As String,
                                     ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        Dim JsonSetting As New JsonSerializerSettings
        With JsonSetting
            .NullValueHandling = NullValueHandling.Ignore
            .MissingMemberHandling = MissingMemberHandling.Ignore
        End With

        Dim i As Integer = 1

        Dim keepGoing As Boolean = True

        Dim resultJSON As New StringBuilder

        ' Declared outside the loop and the inner Try so the download Catch can reset resultString
        ' for the parse step that follows.
        Dim BackData As Byte()
        Dim resultString As String

        While keepGoing
            paramRequestUrl = String.Format("{0}/{1}", MyAPIUrl(CalteVanAPI.OrderAPI_GetOrders), i.ToString)

            Try
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                Using client As New WebClient
                    client.Headers.Set("cache-control", "no-cache")
                    client.Headers.Set("x-oc-restadmin-id", MyStore.CalteVanAPIKey)
                    client.Headers.Set("Content-Type", CONTENT_TYPE)

                    ' Download errors are caught here so the parse step below still runs;
                    ' resultString is then Nothing, the parse throws, and the second Catch stops
                    ' the loop.
                    Try
                        BackData = client.DownloadData(paramRequestUrl)
                        resultString = Encoding.Default.GetString(BackData)
                        resultJSON.AppendLine(resultString)
                        resultJSON.AppendLine(String.Empty)
                    Catch ex As Exception
                        keepGoing = False
                        result = False
                        ' Forces the next parse to throw, which guarantees that keepGoing and
                        ' result stay False after a failed download.
                        resultString = Nothing
                    End Try

                    Try
                        Dim ResponseObj As SmartCalteVan_OrderAPI_GetOrders = Nothing
                        Dim json As String = JsonConvert.DeserializeObject(resultString).ToString()
                        ResponseObj = JsonConvert.DeserializeObject(Of SmartCalteVan_OrderAPI_GetOrders)(json, JsonSetting)
                        If ResponseObj.Success.ToUpper = "TRUE" Then
                            paramSuccessResponse.Add(ResponseObj)
                        Else
                            keepGoing = False
                            result = False
                        End If
                        ' Reached after any page that parsed, whatever its Success value. The
                        ' return is True when the loop ends on a parsed page that reports failure,
                        ' and False when it ends on a failed download or parse.
                        result = True
                    Catch ex As Exception
                        keepGoing = False
                        result = False
                    End Try
                End Using

            Catch ex As Exception
                resultJSON.AppendLine(ex.Message)
                result = False
            End Try
            i = i + 1
        End While


        paramJsonResult = resultJSON.ToString

        Return result
    End Function

    ''' <summary>
    ''' POSTs a date filter to /getorderdetails in pages of 100 and collects every successful page.
    ''' Paging ends only when the server reports failure or an exception occurs. The return is True
    ''' when at least one page succeeded and the loop ended on a server-reported failure. Any
    ''' exception path forces False. paramError receives the server's error object on that last
    ''' page, or the exception message otherwise, so the caller must pass a non-Nothing error object
    ''' for the exception paths.
    ''' </summary>
    Public Function GetOrdersByDateRange(ByRef paramSuccessResponse As List(Of SmartCalteVan_OrderAPI_GetOrders),
                                         ByVal paramOrderDateFrom As DateTime,
                                         ByVal paramOrderDateTo As DateTime,
                                         ByRef paramRequestUrl As String,
                                         ByRef paramJsonResult As String,
                                         ByRef paramError As SmartCalteVan_Error) As Boolean

        Dim result As Boolean = False

        Dim i As Integer = 1
        Dim keepGoing As Boolean = True

        Dim JsonSetting As New JsonSerializerSettings
        With JsonSetting
            .NullValueHandling = NullValueHandling.Ignore
            .MissingMemberHandling = MissingMemberHandling.Ignore
        End With

        ' One params object is reused; each pass rewrites every filter field, and only the page
        ' number actually changes between requests.
        Dim get_order_params As New SmartCalteVan_OrderAPI_GetOrders_Date
        Dim resultJSON As New StringBuilder

        While keepGoing
            With get_order_params
                .limit = 100
                ' The page goes out as text here, whereas GetCustomers sends it as a number.
                .page = i.ToString
                ' Dates are sent as day-month-year with dashes, and the time of day is dropped.
                ' The upper bound is one day after paramOrderDateTo: a To of the 7th of a month
                ' goes out as the 8th.
                .filter_date_added_from = paramOrderDateFrom.ToString("dd-MM-yyyy")
                .filter_date_added_to = paramOrderDateTo.AddDays(1).ToString("dd-MM-yyyy")
            End With

            ' Despite the order filter, the request goes to the OrderAPI_GetOrderDetails path,
            ' /getorderdetails, not /getorders.
            paramRequestUrl = String.Format("{0}", MyAPIUrl(CalteVanAPI.OrderAPI_GetOrderDetails))

            Try
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                Using client As New WebClient
                    client.Headers.Set("cache-control", "no-cache")
                    client.Headers.Set("x-oc-restadmin-id", MyStore.CalteVanAPIKey)
                    client.Headers.Set("Content-Type", CONTENT_TYPE)
                    Dim RestParams As New StringBuilder
                    RestParams.Append(JsonConvert.SerializeObject(get_order_params, Formatting.None, JsonSetting))
                    Dim PostData As Byte() = Encoding.Default.GetBytes(RestParams.ToString())
                    Dim BackData As Byte() = client.UploadData(paramRequestUrl, POST_METHOD, PostData)
                    Dim resultString As String = Encoding.Default.GetString(BackData)
                    resultJSON.AppendLine(resultString)
                    resultJSON.AppendLine(String.Empty)

                    Try
                        Dim ResponseObj As SmartCalteVan_OrderAPI_GetOrders = Nothing
                        Dim json As String = JsonConvert.DeserializeObject(resultString).ToString()
                        ResponseObj = JsonConvert.DeserializeObject(Of SmartCalteVan_OrderAPI_GetOrders)(json, JsonSetting)
                        If ResponseObj.Success.ToUpper = "TRUE" Then
                            ' Once any page succeeds this stays True unless a later exception path
                            ' resets it.
                            result = True
                            paramSuccessResponse.Add(ResponseObj)
                        Else
                            ' The server's error object replaces whatever the caller passed in,
                            ' and paging stops.
                            paramError = ResponseObj.Error
                            keepGoing = False
                        End If
                    Catch ex As Exception
                        keepGoing = False
                        result = False
                        paramError.Msg = ex.Message
                    End Try
                End Using

            Catch ex As Exception
                resultJSON.AppendLine(ex.Message)
                keepGoing = False
                result = False
                paramError.Msg = ex.Message
            End Try
            i = i + 1
        End While

        paramJsonResult = resultJSON.ToString

        Return result

    End Function

    ''' <summary>
    ''' Uses the same paging, endpoint and result rules as GetOrdersByDateRange but filters on one
    ''' day through filter_date_added_on with no upper bound; the day is formatted dd-MM-yyyy and
    ''' its time of day is discarded.
    ''' </summary>
    Public Function GetOrdersByDate(ByRef paramSuccessResponse As List(Of SmartCalteVan_OrderAPI_GetOrders),
                                    ByVal paramOrderDate As DateTime,
                                    ByRef paramRequestUrl As String,
                                    ByRef paramJsonResult As String,
                                    ByRef paramError As SmartCalteVan_Error) As Boolean

        Dim result As Boolean = False

        Dim i As Integer = 1
        Dim keepGoing As Boolean = True

        Dim JsonSetting As New JsonSerializerSettings
        With JsonSetting
            .NullValueHandling = NullValueHandling.Ignore
            .MissingMemberHandling = MissingMemberHandling.Ignore
        End With

        Dim get_order_params As New SmartCalteVan_OrderAPI_GetOrders_Date
        Dim resultJSON As New StringBuilder

        While keepGoing
            With get_order_params
                .limit = 100
                .page = i.ToString
                .filter_date_added_on = paramOrderDate.ToString("dd-MM-yyyy")
            End With
            paramRequestUrl = String.Format("{0}", MyAPIUrl(CalteVanAPI.OrderAPI_GetOrderDetails))

            Try
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                Using client As New WebClient
                    client.Headers.Set("cache-control", "no-cache")
                    client.Headers.Set("x-oc-restadmin-id", MyStore.CalteVanAPIKey)
                    client.Headers.Set("Content-Type", CONTENT_TYPE)
                    Dim RestParams As New StringBuilder
                    RestParams.Append(JsonConvert.SerializeObject(get_order_params, Formatting.None, JsonSetting))
                    Dim PostData As Byte() = Encoding.Default.GetBytes(RestParams.ToString())
                    Dim BackData As Byte() = client.UploadData(paramRequestUrl, POST_METHOD, PostData)
                    Dim resultString As String = Encoding.Default.GetString(BackData)
                    resultJSON.AppendLine(resultString)
                    resultJSON.AppendLine(String.Empty)

                    Try
                        Dim ResponseObj As SmartCalteVan_OrderAPI_GetOrders = Nothing
                        Dim json As String = JsonConvert.DeserializeObject(resultString).ToString()
                        ResponseObj = JsonConvert.DeserializeObject(Of SmartCalteVan_OrderAPI_GetOrders)(json, JsonSetting)
                        If ResponseObj.Success.ToUpper = "TRUE" Then
                            result = True
                            paramSuccessResponse.Add(ResponseObj)
                        Else
                            paramError = ResponseObj.Error
                            keepGoing = False
                        End If
                    Catch ex As Exception
                        keepGoing = False
                        result = False
                        paramError.Msg = ex.Message
                    End Try
                End Using

            Catch ex As Exception
                resultJSON.AppendLine(ex.Message)
                keepGoing = False
                result = False
                paramError.Msg = ex.Message
            End Try
            i = i + 1
        End While

        paramJsonResult = resultJSON.ToString

        Return result

    End Function

    ''' <summary>
    ''' GETs /getproductsbypage/{page} from page 1 onward. A page whose body fails to parse does not
    ''' stop the loop: it is recorded and the next page is requested. Paging stops when a parsed
    ''' page reports failure or a download fails. errorLogs collects one line per unexpected parse
    ''' error plus one summary line for pages whose JSON carried trailing text.
    ''' </summary>
    Public Function GetProducts(ByRef paramSuccessResponse As List(Of SmartCalteVan_ProductAPI_GetProducts),
                                ByRef paramRequestUrl As String,
                                ByRef paramJsonResult As String,
                                ByRef errorLogs As String) As Boolean

        Dim result As Boolean = False

        Dim JsonSetting As New JsonSerializerSettings
        With JsonSetting
            .NullValueHandling = NullValueHandling.Ignore
            .MissingMemberHandling = MissingMemberHandling.Ignore
        End With

        Dim i As Integer = 1
        Dim keepGoing As Boolean = True

        Dim resultJSON As New StringBuilder
        Dim errorMessages As New StringBuilder
        ' Pages whose body held extra text after a complete JSON value, reported together once the
        ' loop ends.
        Dim skippedPages As New List(Of Integer)

        Dim BackData As Byte()
        Dim resultString As String

        While keepGoing
            paramRequestUrl = String.Format("{0}/{1}", MyAPIUrl(CalteVanAPI.ProductAPI_GetProducts), i.ToString)

            Try
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                Using client As New WebClient
                    client.Headers.Set("cache-control", "no-cache")
                    client.Headers.Set("x-oc-restadmin-id", MyStore.CalteVanAPIKey)
                    client.Headers.Set("Content-Type", CONTENT_TYPE)

                    Try
                        BackData = client.DownloadData(paramRequestUrl)
                        resultString = Encoding.Default.GetString(BackData)
                        resultJSON.AppendLine(resultString)
                        resultJSON.AppendLine(String.Empty)
                    Catch ex As Exception
                        ' A failed download ends paging; the parse below then fails on Nothing and
                        ' is logged with this page number.
                        keepGoing = False
                        result = False
                        resultString = Nothing
                    End Try

                    Try
                        Dim ResponseObj As SmartCalteVan_ProductAPI_GetProducts = Nothing
                        Dim json As String = JsonConvert.DeserializeObject(resultString).ToString()
                        ResponseObj = JsonConvert.DeserializeObject(Of SmartCalteVan_ProductAPI_GetProducts)(json, JsonSetting)
                        If ResponseObj.Success.ToUpper = "TRUE" Then
                            paramSuccessResponse.Add(ResponseObj)
                        Else
                            keepGoing = False
                        End If
                        ' Set after any parsed page, so a run that ends on a page reporting
                        ' failure returns True.
                        result = True

                    Catch ex As Exception
                        ' Newtonsoft raises this message when a complete JSON value is followed by
                        ' more text. Such pages are gathered and reported after the loop, and
                        ' other parse errors are written per page. Example: pages 4 and 9 failing
                        ' this way produce one line naming 4, 9.
                        If ex.Message.Contains("Additional text encountered after finished reading JSON content") Then
                            skippedPages.Add(i)
                        Else
                            errorMessages.AppendLine($"Page: {i}, Error: {ex.Message}")
                        End If
                    End Try
                End Using

            Catch ex As Exception
                resultJSON.AppendLine(ex.Message)
                result = False
            End Try

            i = i + 1
        End While

        ' errorLogs stays empty when no page failed to parse.
        If skippedPages.Any Then
            Dim pages As String = String.Join(", ", skippedPages)
            errorMessages.AppendLine($"Unable to download the product on pages {pages} due to incomplete response from CalteVan.")
        End If

        errorLogs = errorMessages.ToString()
        paramJsonResult = resultJSON.ToString

        Return result
    End Function

    ''' <summary>
    ''' Makes a single GET of base/getproduct/{id}, with the id inserted as given and no URL
    ''' escaping. On success the ByRef argument is replaced by the parsed object; otherwise it keeps
    ''' what the caller passed.
    ''' </summary>
    Public Function GetProductByProductID(ByRef paramSuccessResponse As SmartCalteVan_ProductAPI_GetProductByProductID,
                                          ByVal paramProductID As String,
                                          ByRef paramRequestUrl As String,
                                          ByRef paramJsonResult As String) As Boolean

        Dim result As Boolean = False

        Dim JsonSetting As New JsonSerializerSettings
        With JsonSetting
            .NullValueHandling = NullValueHandling.Ignore
            .MissingMemberHandling = MissingMemberHandling.Ignore
        End With

        Dim resultJSON As New StringBuilder

        ' The id must already be URL-safe, because characters such as / or ? would change the path
        ' or start a query.
        paramRequestUrl = String.Format("{0}/{1}", MyAPIUrl(CalteVanAPI.ProductAPI_GetProductByID), paramProductID)

        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using client As New WebClient
                client.Headers.Set("cache-control", "no-cache")
                client.Headers.Set("x-oc-restadmin-id", MyStore.CalteVanAPIKey)
                client.Headers.Set("Content-Type", CONTENT_TYPE)
                Dim BackData As Byte() = client.DownloadData(paramRequestUrl)
                Dim resultString As String = Encoding.Default.GetString(BackData)
                resultJSON.AppendLine(resultString)
                resultJSON.AppendLine(String.Empty)

                Try
                    Dim ResponseObj As SmartCalteVan_ProductAPI_GetProductByProductID = Nothing
                    Dim json As String = JsonConvert.DeserializeObject(resultString).ToString()
                    ResponseObj = JsonConvert.DeserializeObject(Of SmartCalteVan_ProductAPI_GetProductByProductID)(json, JsonSetting)
                    If ResponseObj.Success.ToUpper = "TRUE" Then
                        paramSuccessResponse = ResponseObj
                        result = True
                    Else
                        result = False
                    End If
                Catch ex As Exception
                    result = False
                End Try
            End Using

        Catch ex As Exception
            resultJSON.AppendLine(ex.Message)
            result = False
        End Try

        paramJsonResult = resultJSON.ToString

        Return result
    End Function

    ''' <summary>
    ''' Sends the product in paramSuccessResponse as the JSON body of a PUT to /updateproduct/{id},
    ''' through a WebRequest that sets the verb and content length explicitly. On success
    ''' paramJsonResult is empty, because the response body is never logged. On a server-reported
    ''' failure it holds the server's error message, and on an exception it holds the exception
    ''' text.
    ''' </summary>
    Public Function UpdateProductByProductID(ByRef paramSuccessResponse As SmartCalteVan_ProductAPI_UpdateProduct_Product,
                                          ByVal paramProductID As String,
                                          ByRef paramRequestUrl As String,
                                          ByRef paramJsonResult As String) As Boolean

        Dim result As Boolean = False

        Dim JsonSetting As New JsonSerializerSettings
        With JsonSetting
            .NullValueHandling = NullValueHandling.Ignore
            .MissingMemberHandling = MissingMemberHandling.Ignore
        End With

        Dim resultJSON As New StringBuilder

        paramRequestUrl = String.Format("{0}/{1}", MyAPIUrl(CalteVanAPI.ProductAPI_UpdateProduct), paramProductID)

        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Try

                Dim request As WebRequest = WebRequest.Create(paramRequestUrl)
                request.Method = PUT_METHOD

                ' Serialized with the Ignore settings and encoded as UTF-8, so Nothing members of
                ' the product are left out of the body.
                Dim content As String = JsonConvert.SerializeObject(paramSuccessResponse, JsonSetting)
                Dim byteArray As Byte() = Encoding.UTF8.GetBytes(content)

                ''Add the header
                request.Headers.Set("cache-control", "no-cache")
                request.Headers.Set("x-oc-restadmin-id", MyStore.CalteVanAPIKey)
                request.ContentType = CONTENT_TYPE
                ' The byte count, which exceeds content.Length when the text has non-ASCII
                ' characters; it has to be set before GetRequestStream is called.
                request.ContentLength = byteArray.Length

                ' The whole body is written and the stream closed before GetResponse, which needs
                ' the body complete by then.
                Dim dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
                dataStream.Close()

                ''Read the response
                Dim response As WebResponse = request.GetResponse()
                Dim resultString As String
                ' GetResponse throws a WebException for error statuses, so this point is reached
                ' only with a success status; errors go to the Catch below and are logged.
                Using stream As Stream = response.GetResponseStream()
                    Dim reader As StreamReader = New StreamReader(stream)
                    resultString = reader.ReadToEnd()
                End Using

                Dim responseObj As SmartCalteVan_ProductAPI_UpdateProduct = Nothing
                ' The same two-pass parse as the other methods, so a body that is not JSON throws
                ' and lands in the Catch below.
                Dim json As String = JsonConvert.DeserializeObject(resultString).ToString()

                responseObj = JsonConvert.DeserializeObject(Of SmartCalteVan_ProductAPI_UpdateProduct)(json, JsonSetting)

                If responseObj.Success.ToUpper = "TRUE" Then
                    result = True
                Else
                    ' Leaves paramJsonResult holding only Error.Msg; a failure response without an
                    ' Error object throws here, and the exception text is logged instead.
                    resultJSON.Clear()
                    resultJSON.AppendLine(responseObj.Error.Msg)
                End If

                response.Close()

            Catch ex As Exception
                resultJSON.AppendLine(ex.Message)
                result = False
            End Try

        Catch ex As Exception
            resultJSON.AppendLine(ex.Message)
            result = False
        End Try

        paramJsonResult = resultJSON.ToString

        Return result
    End Function

    ''' <summary>
    ''' Makes exactly one GET of /getcategories with no paging, so everything one response holds is
    ''' all that is returned. On success the parsed object replaces the ByRef argument.
    ''' </summary>
    Public Function GetCategories(ByRef paramSuccessResponse As SmartCalteVan_CategoriesAPI_GetCategories,
                                  ByRef paramRequestUrl As String,
                                  ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        Dim JsonSetting As New JsonSerializerSettings
        With JsonSetting
            .NullValueHandling = NullValueHandling.Ignore
            .MissingMemberHandling = MissingMemberHandling.Ignore
        End With

        Dim resultJSON As New StringBuilder

        paramRequestUrl = String.Format("{0}", MyAPIUrl(CalteVanAPI.CategoriesAPI_GetCategories))

        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using client As New WebClient
                client.Headers.Set("cache-control", "no-cache")
                client.Headers.Set("x-oc-restadmin-id", MyStore.CalteVanAPIKey)
                client.Headers.Set("Content-Type", CONTENT_TYPE)
                Dim BackData As Byte() = client.DownloadData(paramRequestUrl)
                Dim resultString As String = Encoding.Default.GetString(BackData)
                resultJSON.AppendLine(resultString)
                resultJSON.AppendLine(String.Empty)

                Try
                    Dim ResponseObj As SmartCalteVan_CategoriesAPI_GetCategories = Nothing
                    Dim json As String = JsonConvert.DeserializeObject(resultString).ToString()
                    ResponseObj = JsonConvert.DeserializeObject(Of SmartCalteVan_CategoriesAPI_GetCategories)(json, JsonSetting)
                    If ResponseObj.success.ToUpper = "TRUE" Then
                        paramSuccessResponse = ResponseObj
                        result = True
                    Else
                        result = False
                    End If
                Catch ex As Exception
                    result = False
                End Try
            End Using

        Catch ex As Exception
            resultJSON.AppendLine(ex.Message)
            result = False
        End Try

        paramJsonResult = resultJSON.ToString

        Return result
    End Function

    ''' <summary>
    ''' Pages through GET /getmanufacturer/{page} with the stopping rules of GetAllOrders. A parse
    ''' failure after a good download ends paging without touching result, so the return keeps the
    ''' value the previous page left.
    ''' </summary>
    Public Function GetManufacturer(ByRef paramSuccessResponse As List(Of SmartCalteVan_ManufacturerAPI_GetManufacturer),
                                   ByRef paramRequestUrl As String,
                                   ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        Dim JsonSetting As New JsonSerializerSettings
        With JsonSetting
            .NullValueHandling = NullValueHandling.Ignore
            .MissingMemberHandling = MissingMemberHandling.Ignore
        End With

        Dim i As Integer = 1

        Dim keepGoing As Boolean = True

        Dim resultJSON As New StringBuilder

        Dim BackData As Byte()
        Dim resultString As String

        While keepGoing
            paramRequestUrl = String.Format("{0}/{1}", MyAPIUrl(CalteVanAPI.ManufacturerAPI_GetManufacturer), i.ToString)

            Try
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                Using client As New WebClient
                    client.Headers.Set("cache-control", "no-cache")
                    client.Headers.Set("x-oc-restadmin-id", MyStore.CalteVanAPIKey)
                    client.Headers.Set("Content-Type", CONTENT_TYPE)

                    Try
                        BackData = client.DownloadData(paramRequestUrl)
                        resultString = Encoding.Default.GetString(BackData)
                        resultJSON.AppendLine(resultString)
                        resultJSON.AppendLine(String.Empty)
                    Catch ex As Exception
                        keepGoing = False
                        ' Together with the parse failure that follows, a failed download ends the
                        ' loop with a False result.
                        result = False
                        resultString = Nothing
                    End Try

                    Try
                        Dim ResponseObj As SmartCalteVan_ManufacturerAPI_GetManufacturer = Nothing
                        Dim json As String = JsonConvert.DeserializeObject(resultString).ToString()
                        ResponseObj = JsonConvert.DeserializeObject(Of SmartCalteVan_ManufacturerAPI_GetManufacturer)(json, JsonSetting)
                        If ResponseObj.success.ToUpper = "TRUE" Then
                            paramSuccessResponse.Add(ResponseObj)
                        Else
                            keepGoing = False
                        End If
                        ' Set after any parsed page, including the page reporting failure that
                        ' ends the loop.
                        result = True
                    Catch ex As Exception
                        keepGoing = False
                    End Try
                End Using

            Catch ex As Exception
                resultJSON.AppendLine(ex.Message)
                result = False
            End Try
            i = i + 1
        End While


        paramJsonResult = resultJSON.ToString

        Return result
    End Function

    ''' <summary>
    ''' Makes one GET of /getchannel. On success the parsed object replaces the ByRef argument;
    ''' otherwise the argument keeps what the caller passed.
    ''' </summary>
    Public Function GetChannel(ByRef paramSuccessResponse As SmartCalteVan_ChannelAPI_GetChannel,
                               ByRef paramRequestUrl As String,
                               ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        Dim JsonSetting As New JsonSerializerSettings
        With JsonSetting
            .NullValueHandling = NullValueHandling.Ignore
            .MissingMemberHandling = MissingMemberHandling.Ignore
        End With

        Dim resultJSON As New StringBuilder

        paramRequestUrl = String.Format("{0}", MyAPIUrl(CalteVanAPI.ChannelAPI_GetChannel))

        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using client As New WebClient
                client.Headers.Set("cache-control", "no-cache")
                client.Headers.Set("x-oc-restadmin-id", MyStore.CalteVanAPIKey)
                client.Headers.Set("Content-Type", CONTENT_TYPE)
                Dim BackData As Byte() = client.DownloadData(paramRequestUrl)
                Dim resultString As String = Encoding.Default.GetString(BackData)
                resultJSON.AppendLine(resultString)
                resultJSON.AppendLine(String.Empty)

                Try
                    Dim ResponseObj As SmartCalteVan_ChannelAPI_GetChannel = Nothing
                    Dim json As String = JsonConvert.DeserializeObject(resultString).ToString()
                    ResponseObj = JsonConvert.DeserializeObject(Of SmartCalteVan_ChannelAPI_GetChannel)(json, JsonSetting)
                    If ResponseObj.success.ToUpper = "TRUE" Then
                        paramSuccessResponse = ResponseObj
                        result = True
                    Else
                        result = False
                    End If
                Catch ex As Exception
                    result = False
                End Try
            End Using

        Catch ex As Exception
            resultJSON.AppendLine(ex.Message)
            result = False
        End Try

        paramJsonResult = resultJSON.ToString

        Return result
    End Function

    ''' <summary>
    ''' POSTs a paging body to /getcustomers asking for 100 customers per page, ordered by
    ''' customer_id descending, and collects successful pages. With a nonzero paramLastCustomerID
    ''' the loop stops after the first page containing that id, and that page is still added whole.
    ''' With 0 it runs until a page reports failure or an exception occurs.
    ''' </summary>
    Public Function GetCustomers(ByRef paramSuccessResponse As List(Of SmartCalteVan_CustomerAPI_GetCustomers),
                                 ByRef paramRequestUrl As String,
                                 ByRef paramJsonResult As String,
                                 ByVal paramLastCustomerID As Long) As Boolean

        Dim result As Boolean = False

        Dim JsonSetting As New JsonSerializerSettings
        With JsonSetting
            .NullValueHandling = NullValueHandling.Ignore
            .MissingMemberHandling = MissingMemberHandling.Ignore
        End With

        Dim i As Integer = 1
        Dim keepGoing As Boolean = True

        Dim resultJSON As New StringBuilder

        ' One params object is reused across passes, and each pass rewrites its four fields.
        Dim get_customer_params As New SmartCalteVan_CustomerAPI_GetCustomers_Params

        Dim resultString As String

        While keepGoing
            paramRequestUrl = String.Format("{0}", MyAPIUrl(CalteVanAPI.CustomerAPI_GetCustomer))

            With get_customer_params
                .limit = 100
                ' The page is sent as a number here, unlike the text page in the date-filtered
                ' order requests.
                .page = i
                .sort = "customer_id"
                .order = "DESC"
            End With

            Try
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                Using client As New WebClient
                    client.Headers.Set("cache-control", "no-cache")
                    client.Headers.Set("x-oc-restadmin-id", MyStore.CalteVanAPIKey)
                    client.Headers.Set("Content-Type", CONTENT_TYPE)
                    Dim RestParams As New StringBuilder
                    RestParams.Append(JsonConvert.SerializeObject(get_customer_params, Formatting.None, JsonSetting))
                    Try
                        Dim PostData As Byte() = Encoding.Default.GetBytes(RestParams.ToString())
                        Dim BackData As Byte() = client.UploadData(paramRequestUrl, POST_METHOD, PostData)
                        resultString = Encoding.Default.GetString(BackData)
                        resultJSON.AppendLine(resultString)
                        resultJSON.AppendLine(String.Empty)
                    Catch ex As Exception
                        keepGoing = False
                        result = False
                        resultString = Nothing
                    End Try

                    Try
                        Dim ResponseObj As SmartCalteVan_CustomerAPI_GetCustomers = Nothing
                        Dim json As String = JsonConvert.DeserializeObject(resultString).ToString()
                        ResponseObj = JsonConvert.DeserializeObject(Of SmartCalteVan_CustomerAPI_GetCustomers)(json, JsonSetting)
                        If ResponseObj.Success.ToUpper = "TRUE" Then
                            paramSuccessResponse.Add(ResponseObj)
                            ' Example: with a last id of 500, page 1 holding 620 down to 521
                            ' continues; page 2 holding 520 down to 421 contains 500 and ends the
                            ' loop with 200 customers collected.
                            If paramLastCustomerID <> 0 Then
                                ' A page whose Data is Nothing makes For Each throw after the Add
                                ' above; the inner Catch then stops paging, with result as the
                                ' previous page left it.
                                For Each customer As SmartCalteVan_CustomerAPI_GetCustomers_Customer In ResponseObj.Data
                                    If customer.customer_id = paramLastCustomerID Then
                                        keepGoing = False
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            keepGoing = False
                        End If

                        ' Set after any parsed page, whatever its Success value, so only a failed
                        ' upload or parse on the first page leaves the result False.
                        result = True
                    Catch ex As Exception
                        keepGoing = False
                    End Try

                End Using

            Catch ex As Exception
                resultJSON.AppendLine(ex.Message)
                result = False
            End Try
            i = i + 1
        End While

        paramJsonResult = resultJSON.ToString

        Return result
    End Function

    ''' <summary>
    ''' POSTs the given inventory object once to /updatemarketplaceinventory and returns True when
    ''' the response's success reads TRUE. Exceptions from both the upload and the parse are logged
    ''' into paramJsonResult.
    ''' </summary>
    Public Function UpdateMarketplaceInventory(ByRef paramProducts As SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory,
                                                ByRef paramRequestUrl As String,
                                                ByRef paramJsonResult As String) As Boolean
        Dim result As Boolean = False

        Dim request_url As String = String.Empty

        Dim JsonSetting As New JsonSerializerSettings
        With JsonSetting
            .NullValueHandling = NullValueHandling.Ignore
            .MissingMemberHandling = MissingMemberHandling.Ignore
        End With

        Dim resultJSON As New StringBuilder

        ' Kept in a local rather than in paramRequestUrl, so the caller's URL argument is not
        ' written by this method.
        request_url = String.Format("{0}", MyAPIUrl(CalteVanAPI.MarketplaceAPI_UpdateMarketplaceInventory))

        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Using client As New WebClient
                client.Headers.Set("cache-control", "no-cache")
                client.Headers.Set("x-oc-restadmin-id", MyStore.CalteVanAPIKey)
                client.Headers.Set("Content-Type", CONTENT_TYPE)
                ' Serialized without the shared settings, so Newtonsoft defaults apply and Nothing
                ' members are written as null, unlike the other request bodies.
                Dim RestParamsString As String = JsonConvert.SerializeObject(paramProducts)

                Try
                    Dim PostData As Byte() = Encoding.Default.GetBytes(RestParamsString.ToString())
                    Dim BackData As Byte() = client.UploadData(request_url, POST_METHOD, PostData)
                    Dim resultString As String = Encoding.Default.GetString(BackData)
                    resultJSON.AppendLine(resultString)
                    resultJSON.AppendLine(String.Empty)
                    ' The upload and the parse share one Try, so an exception from either adds its
                    ' message to the log and gives False.
                    Dim json As String = JsonConvert.DeserializeObject(resultString).ToString()
                    Dim ResponseObj As SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory_Result = Nothing
                    ResponseObj = JsonConvert.DeserializeObject(Of SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory_Result)(json, JsonSetting)
                    If ResponseObj.success.ToUpper = "TRUE" Then
                        result = True
                    Else
                        result = False
                    End If
                Catch ex As Exception
                    resultJSON.AppendLine(ex.Message)
                    result = False
                End Try
            End Using

        Catch ex As Exception
            resultJSON.AppendLine(ex.Message)
            result = False
        End Try

        ' Holds the response body, any exception messages, or both when the upload succeeded but
        ' parsing failed.
        paramJsonResult = resultJSON.ToString

        Return result
    End Function

End Class

Imports System.Globalization
Imports System.Net.Http
Imports Newtonsoft.Json

''' <summary>
''' One manager per O2O e-commerce (OpenCart) store. Every request is a GET to the store's REST
''' admin routes (index.php?route=rest/...) with the store's API key in the X-Oc-Restadmin-Id
''' header. Each call returns True or False and fills its ByRef outputs: the request URL (the last
''' one when paging) and the raw response text of every page, with exception messages appended.
''' </summary>
Public Class SmartO2OEcomManager

#Region "Private Variables"
    Private FMyStore As SmartO2OEcomStore
#End Region

#Region "Constants"
    Private Const PAGE_LIMIT As Integer = 100
    Private Const ROUTE_PRODUCTS As String = "rest/product_admin/products"
    Private Const ROUTE_OPTIONS As String = "rest/option_admin/option"
    Private Const ROUTE_MANUFACTURERS As String = "rest/manufacturer_admin/manufacturer"
    Private Const ROUTE_ORDERS As String = "rest/order_admin/listorderswithdetails"
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The store supplies the base URL and API key for every request.
    ''' </summary>
    Public Sub New(ByVal paramMyO2OEcomStore As SmartO2OEcomStore)
        FMyStore = paramMyO2OEcomStore
    End Sub
#End Region

#Region "Public Properties"
    Public Property MyStore() As SmartO2OEcomStore
        Get
            Return FMyStore
        End Get
        Set(ByVal value As SmartO2OEcomStore)
            FMyStore = value
        End Set
    End Property

    ''' <summary>
    ''' The full URL of a REST route with its query, for example
    ''' https://shop.example/index.php?route=rest/product_admin/products&amp;limit=100&amp;page=1.
    ''' </summary>
    Public ReadOnly Property MyAPIUrl(ByVal paramRoute As String, ByVal paramQuery As String) As String
        Get
            Dim strBaseUrl As String = If(FMyStore.O2OEcomAPIURL, String.Empty).Trim().TrimEnd("/"c)
            Return String.Format("{0}/index.php?route={1}{2}", strBaseUrl, paramRoute, paramQuery)
        End Get
    End Property
#End Region

#Region "Products API"
    ''' <summary>
    ''' Pages through the product list from page 1 until a page reports no success or holds no
    ''' product, adding each page that holds products.
    ''' </summary>
    Public Function GetProductsByPage(ByRef paramSuccessResponse As List(Of SmartO2OEcom_ProductsAPI_GetProducts),
                                      ByRef paramRequestUrl As String,
                                      ByRef paramJsonResult As String) As Boolean
        Dim lstPages As List(Of SmartO2OEcom_ProductsAPI_GetProducts) = paramSuccessResponse
        Return GetAllPages(Of SmartO2OEcom_ProductsAPI_GetProducts)(ROUTE_PRODUCTS, String.Empty,
                                                                    Function(page) IsSuccess(page.success) AndAlso page.data IsNot Nothing AndAlso page.data.Count > 0,
                                                                    Sub(page) lstPages.Add(page), paramRequestUrl, paramJsonResult)
    End Function
#End Region

#Region "Product Options API"
    Public Function GetProductOptionsByPage(ByRef paramSuccessResponse As List(Of SmartO2OEcom_ProductOptionsAPI_GetProductOptions),
                                            ByRef paramRequestUrl As String,
                                            ByRef paramJsonResult As String) As Boolean
        Dim lstPages As List(Of SmartO2OEcom_ProductOptionsAPI_GetProductOptions) = paramSuccessResponse
        Return GetAllPages(Of SmartO2OEcom_ProductOptionsAPI_GetProductOptions)(ROUTE_OPTIONS, String.Empty,
                                                                                Function(page) IsSuccess(page.success) AndAlso page.data IsNot Nothing AndAlso page.data.Count > 0,
                                                                                Sub(page) lstPages.Add(page), paramRequestUrl, paramJsonResult)
    End Function
#End Region

#Region "Manufacturers API"
    Public Function GetManufacturersByPage(ByRef paramSuccessResponse As List(Of SmartO2OEcom_ManufacturersAPI_GetManufacturers),
                                           ByRef paramRequestUrl As String,
                                           ByRef paramJsonResult As String) As Boolean
        Dim lstPages As List(Of SmartO2OEcom_ManufacturersAPI_GetManufacturers) = paramSuccessResponse
        Return GetAllPages(Of SmartO2OEcom_ManufacturersAPI_GetManufacturers)(ROUTE_MANUFACTURERS, String.Empty,
                                                                              Function(page) IsSuccess(page.success) AndAlso page.data IsNot Nothing AndAlso page.data.Count > 0,
                                                                              Sub(page) lstPages.Add(page), paramRequestUrl, paramJsonResult)
    End Function
#End Region

#Region "Orders API"
    ''' <summary>
    ''' Reads the orders added between the two times (sent as yyyy-MM-dd HH:mm:ss), all pages
    ''' appended to paramSuccessResponse.data.
    ''' </summary>
    Public Function GetOrdersByDateRange(ByVal paramDateFrom As Date, ByVal paramDateTo As Date,
                                         ByRef paramSuccessResponse As SmartO2OEcom_OrdersAPI_GetOrders,
                                         ByRef paramRequestUrl As String,
                                         ByRef paramJsonResult As String) As Boolean
        If paramSuccessResponse Is Nothing Then paramSuccessResponse = New SmartO2OEcom_OrdersAPI_GetOrders
        Dim myOrders As SmartO2OEcom_OrdersAPI_GetOrders = paramSuccessResponse
        Dim strQuery As String = String.Format("&filter_date_added_from={0}&filter_date_added_to={1}",
                                               Uri.EscapeDataString(paramDateFrom.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)),
                                               Uri.EscapeDataString(paramDateTo.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)))
        Return GetAllPages(Of SmartO2OEcom_OrdersAPI_GetOrders)(ROUTE_ORDERS, strQuery,
                                                                Function(page) IsSuccess(page.success) AndAlso page.data IsNot Nothing AndAlso page.data.Count > 0,
                                                                Sub(page)
                                                                    myOrders.success = page.success
                                                                    myOrders.data.AddRange(page.data)
                                                                End Sub, paramRequestUrl, paramJsonResult)
    End Function
#End Region

#Region "Transport"
    ''' <summary>
    ''' Requests page 1, 2, ... of a route until paramHasData is False for a page, handing each
    ''' page with data to paramAddPage. True when every request was answered; a request or parse
    ''' failure ends the paging with False.
    ''' </summary>
    Private Function GetAllPages(Of T)(ByVal paramRoute As String, ByVal paramQuery As String,
                                       ByVal paramHasData As Func(Of T, Boolean), ByVal paramAddPage As Action(Of T),
                                       ByRef paramRequestUrl As String, ByRef paramJsonResult As String) As Boolean
        Dim rtnResult As Boolean = True
        Dim strJsonResult As New System.Text.StringBuilder
        Dim mySettings As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore,
                                                           .MissingMemberHandling = MissingMemberHandling.Ignore}
        Dim intPage As Integer = 1
        Do
            paramRequestUrl = MyAPIUrl(paramRoute, String.Format("{0}&limit={1}&page={2}", paramQuery, PAGE_LIMIT, intPage))
            Try
                Dim responseData As String = DoGet(paramRequestUrl)
                strJsonResult.AppendLine(responseData)
                Dim myPage As T = JsonConvert.DeserializeObject(Of T)(responseData, mySettings)
                If myPage Is Nothing OrElse Not paramHasData(myPage) Then Exit Do
                paramAddPage(myPage)
            Catch ex As Exception
                strJsonResult.AppendLine(ex.Message)
                rtnResult = False
                Exit Do
            End Try
            intPage += 1
        Loop
        paramJsonResult = strJsonResult.ToString
        Return rtnResult
    End Function

    ''' <summary>
    ''' One GET with the store's REST admin key. An error status still returns its body when
    ''' the body is the service's JSON reply.
    ''' </summary>
    Private Function DoGet(ByVal paramUrl As String) As String
        System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12
        Using myClient As New HttpClient()
            myClient.DefaultRequestHeaders.Add("X-Oc-Restadmin-Id", If(FMyStore.O2OEcomAPIKey, String.Empty))
            myClient.DefaultRequestHeaders.Accept.ParseAdd("application/json")
            Using myResponse As HttpResponseMessage = myClient.GetAsync(paramUrl).GetAwaiter().GetResult()
                Dim strBody As String = myResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                If Not myResponse.IsSuccessStatusCode AndAlso Not strBody.TrimStart().StartsWith("{") Then
                    Throw New HttpRequestException(String.Format("HTTP {0}: {1}", CInt(myResponse.StatusCode), strBody))
                End If
                Return strBody
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The service answers success as 1/0 or true/false.
    ''' </summary>
    Friend Shared Function IsSuccess(ByVal paramSuccess As String) As Boolean
        If paramSuccess Is Nothing Then Return False
        Return paramSuccess.Trim() = "1" OrElse paramSuccess.Trim().ToUpper() = "TRUE"
    End Function
#End Region

End Class

Imports System.Globalization
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' One manager per Magento store. It takes an admin token with the store's admin user
''' (integration/admin/token) and sends the REST calls under {base URL}/rest/V1 with that token as
''' the bearer. Each call returns True or False and passes back the raw reply text and the error
''' message through ByRef parameters.
''' </summary>
Public Class SmartMagentoManager

#Region "Private Variables"
    Private FMyStore As SmartMagentoStore
    Private FAdminToken As String = String.Empty
#End Region

#Region "Constants"
    Private Const PAGE_SIZE As Integer = 100
    Private Const CONTENT_TYPE As String = "application/json"
#End Region

#Region "Constructor"
    Public Sub New(ByVal paramMyMagentoStore As SmartMagentoStore)
        FMyStore = paramMyMagentoStore
    End Sub
#End Region

#Region "Public Properties"
    Public Property MyStore() As SmartMagentoStore
        Get
            Return FMyStore
        End Get
        Set(ByVal value As SmartMagentoStore)
            FMyStore = value
            FAdminToken = String.Empty
        End Set
    End Property

    ''' <summary>
    ''' {base URL}/rest/V1{path}; the base URL's trailing slash is dropped.
    ''' </summary>
    Public ReadOnly Property MyAPIUrl(ByVal paramPath As String) As String
        Get
            Return String.Format("{0}/rest/V1{1}", If(FMyStore.MagentoAPIURL, String.Empty).Trim().TrimEnd("/"c), paramPath)
        End Get
    End Property
#End Region

#Region "Orders API"
    ''' <summary>
    ''' Searches the orders created between the two times (sent as yyyy-MM-dd HH:mm:ss, the
    ''' store's created_at clock), PAGE_SIZE a page, and gathers every page's items into
    ''' paramSuccessResponse. paramJsonResult gets each page's reply text.
    ''' </summary>
    Public Function GetOrders(ByVal paramOrderDateFrom As Date, ByVal paramOrderDateTo As Date,
                              ByRef paramSuccessResponse As SmartMagento_OrderAPI_GetOrders,
                              ByRef paramJsonResult As String,
                              ByRef paramErrorMessage As String) As Boolean
        Dim strJsonResult As New StringBuilder
        Dim mySettings As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore,
                                                           .MissingMemberHandling = MissingMemberHandling.Ignore}
        Dim myAllOrders As New SmartMagento_OrderAPI_GetOrders With {.items = New List(Of SmartMagento_OrderAPI_GetOrders_Order)}
        Try
            Dim intPage As Integer = 1
            Do
                Dim strUrl As String = MyAPIUrl("/orders?" & BuildOrdersSearchQuery(paramOrderDateFrom, paramOrderDateTo, intPage, PAGE_SIZE))
                Dim strResponse As String = Send(HttpMethod.Get, strUrl, Nothing)
                strJsonResult.AppendLine(strResponse)
                Dim myPage As SmartMagento_OrderAPI_GetOrders = JsonConvert.DeserializeObject(Of SmartMagento_OrderAPI_GetOrders)(strResponse, mySettings)
                If myPage Is Nothing OrElse myPage.items Is Nothing OrElse myPage.items.Count = 0 Then Exit Do
                myAllOrders.items.AddRange(myPage.items)
                myAllOrders.total_count = myPage.total_count
                If myAllOrders.items.Count >= myPage.total_count Then Exit Do
                intPage += 1
            Loop
            paramSuccessResponse = myAllOrders
            paramJsonResult = strJsonResult.ToString
            Return True
        Catch ex As Exception
            paramErrorMessage = ex.Message
            paramJsonResult = strJsonResult.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The searchCriteria query of the orders search: created_at from (gteq) and to (lteq) in two
    ''' filter groups, so both apply, and the page.
    ''' </summary>
    Friend Shared Function BuildOrdersSearchQuery(ByVal paramDateFrom As Date, ByVal paramDateTo As Date,
                                                  ByVal paramPage As Integer, ByVal paramPageSize As Integer) As String
        Dim strFrom As String = Uri.EscapeDataString(paramDateFrom.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
        Dim strTo As String = Uri.EscapeDataString(paramDateTo.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
        Return "searchCriteria[filter_groups][0][filters][0][field]=created_at" &
               "&searchCriteria[filter_groups][0][filters][0][value]=" & strFrom &
               "&searchCriteria[filter_groups][0][filters][0][condition_type]=gteq" &
               "&searchCriteria[filter_groups][1][filters][0][field]=created_at" &
               "&searchCriteria[filter_groups][1][filters][0][value]=" & strTo &
               "&searchCriteria[filter_groups][1][filters][0][condition_type]=lteq" &
               "&searchCriteria[pageSize]=" & paramPageSize.ToString(CultureInfo.InvariantCulture) &
               "&searchCriteria[currentPage]=" & paramPage.ToString(CultureInfo.InvariantCulture)
    End Function
#End Region

#Region "Products API"
    ''' <summary>
    ''' Saves the product's media gallery entries (PUT products/{sku}). paramResult gets the reply
    ''' text, paramErrorMessage the failure.
    ''' </summary>
    Public Function AddMagentoProductImage(ByVal paramSKU As String,
                                           ByVal paramProductImage As SmartMagento_ProductAPI_AddProductImage,
                                           ByRef paramResult As String,
                                           ByRef paramErrorMessage As String) As Boolean
        Try
            Dim strUrl As String = MyAPIUrl("/products/" & Uri.EscapeDataString(paramSKU))
            paramResult = Send(HttpMethod.Put, strUrl, JsonConvert.SerializeObject(paramProductImage))
            Return True
        Catch ex As Exception
            paramErrorMessage = String.Format("Magento store {0}, SKU {1}: {2}", FMyStore.AcMagentoStoreID, paramSKU, ex.Message)
            Return False
        End Try
    End Function
#End Region

#Region "Transport"
    ''' <summary>
    ''' The admin token, requested once per manager with the store's admin user.
    ''' </summary>
    Private Function GetAdminToken() As String
        If FAdminToken <> String.Empty Then Return FAdminToken
        Dim myParams As New SmartMagento_AdminAPI_GetToken_Params With {.username = FMyStore.MagentoAPIUsername, .password = FMyStore.MagentoAPIPassword}
        Dim strResponse As String = Send(HttpMethod.Post, MyAPIUrl("/integration/admin/token"), JsonConvert.SerializeObject(myParams), False)
        ' The reply is the token as a JSON string.
        FAdminToken = JsonConvert.DeserializeObject(Of String)(strResponse)
        Return FAdminToken
    End Function

    ''' <summary>
    ''' Sends one request and returns the reply text; a status other than 2xx throws with the
    ''' reply's message.
    ''' </summary>
    Private Function Send(ByVal paramMethod As HttpMethod, ByVal paramUrl As String, ByVal paramJsonBody As String,
                          Optional ByVal paramWithToken As Boolean = True) As String
        System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12
        Using myClient As New HttpClient()
            Using myRequest As New HttpRequestMessage(paramMethod, paramUrl)
                myRequest.Headers.Accept.ParseAdd(CONTENT_TYPE)
                If paramWithToken Then myRequest.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", GetAdminToken())
                If paramJsonBody IsNot Nothing Then myRequest.Content = New StringContent(paramJsonBody, Encoding.UTF8, CONTENT_TYPE)
                Using myResponse As HttpResponseMessage = myClient.SendAsync(myRequest).GetAwaiter().GetResult()
                    Dim strBody As String = myResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    If Not myResponse.IsSuccessStatusCode Then
                        Throw New HttpRequestException(String.Format("HTTP {0}: {1}", CInt(myResponse.StatusCode), strBody))
                    End If
                    Return strBody
                End Using
            End Using
        End Using
    End Function
#End Region

End Class

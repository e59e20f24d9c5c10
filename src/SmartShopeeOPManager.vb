Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Client of the Shopee Open Platform v1 for one store (SmartShopeeOPStore). Every call is a POST
''' of a JSON body carrying partner_id, shopid and timestamp to the store's ShopeeAPIURL, with an
''' Authorization header of HMAC-SHA256(partner key, URL + "|" + body) in lower-case hex. Each API
''' function returns True when the reply has no error, and hands back the request body and the
''' raw reply through its ByRef texts.
''' </summary>
Public Class SmartShopeeOPManager

    ''' <summary>
    ''' Shopee v1 accepts at most 15 days of create time in one orders call.
    ''' </summary>
    Private Const MAX_ORDER_DAYS As Integer = 15

    Private FMyStore As SmartShopeeOPStore
    Public Property MyStore As SmartShopeeOPStore
        Get
            Return FMyStore
        End Get
        Set(value As SmartShopeeOPStore)
            FMyStore = value
        End Set
    End Property

    Public Sub New(paramStore As SmartShopeeOPStore)
        FMyStore = paramStore
    End Sub

#Region "Signing and sending"
    ''' <summary>
    ''' The Authorization header of one call: HMAC-SHA256 keyed with the partner key over the full
    ''' URL, a "|" and the body.
    ''' </summary>
    Public Function GetAuthorization(paramUrl As String, paramBody As String) As String
        Using myHmac As New HMACSHA256(Encoding.UTF8.GetBytes(MyStore.ShopeePartnerKey))
            Return BitConverter.ToString(myHmac.ComputeHash(Encoding.UTF8.GetBytes(paramUrl & "|" & paramBody))).Replace("-", String.Empty).ToLower
        End Using
    End Function

    ''' <summary>
    ''' Adds partner_id, shopid and timestamp to the body and returns it as JSON.
    ''' </summary>
    Public Function GetRequestBody(paramBody As Object) As String
        Dim myBody As JObject = JObject.FromObject(paramBody)
        myBody("partner_id") = CLng(MyStore.ShopeePartnerID)
        myBody("shopid") = CLng(MyStore.ShopeeShopID)
        myBody("timestamp") = DateTimeOffset.UtcNow.ToUnixTimeSeconds
        Return myBody.ToString(Formatting.None)
    End Function

    ''' <summary>
    ''' Posts one call. Returns False, with the reason in paramJsonResult when there is no reply,
    ''' when the call throws, answers with an HTTP error or carries an error field.
    ''' </summary>
    Private Function DoPost(Of T)(paramPath As String, paramBody As Object, ByRef paramResult As T, ByRef paramRequestJson As String, ByRef paramJsonResult As String) As Boolean
        Try
            Dim strUrl As String = String.Format("{0}/{1}", If(MyStore.ShopeeAPIURL, String.Empty).TrimEnd("/"c), paramPath)
            paramRequestJson = GetRequestBody(paramBody)
            Using myClient As New HttpClient()
                Using myRequest As New HttpRequestMessage(HttpMethod.Post, strUrl)
                    myRequest.Content = New StringContent(paramRequestJson, Encoding.UTF8, "application/json")
                    myRequest.Headers.TryAddWithoutValidation("Authorization", GetAuthorization(strUrl, paramRequestJson))
                    Using myResponse As HttpResponseMessage = myClient.SendAsync(myRequest).Result
                        paramJsonResult = myResponse.Content.ReadAsStringAsync().Result
                        If Not myResponse.IsSuccessStatusCode Then Return False
                    End Using
                End Using
            End Using
            Dim myReply As JObject = JObject.Parse(paramJsonResult)
            If Not String.IsNullOrEmpty(CStr(myReply("error"))) Then Return False
            paramResult = myReply.ToObject(Of T)()
            Return True
        Catch ex As Exception
            paramJsonResult = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Item API"
    Public Function ItemAPI_GetItemDetail(ByRef paramResult As SmartShopeeOP_ItemAPI_GetItemDetail, ByRef paramRequestJson As String, ByRef paramJsonResult As String, paramItemID As Long) As Boolean
        Return DoPost("api/v1/item/get", New With {.item_id = paramItemID}, paramResult, paramRequestJson, paramJsonResult)
    End Function
#End Region

#Region "Orders API"
    ''' <summary>
    ''' Pages every order created from paramDateFrom to the end of paramDateTo, in windows of at most
    ''' 15 days, adding one entry to paramResult per page. On the first failing page it stops, puts
    ''' the reason in paramErrorDesc and paramErrors, sets paramIsContinue to False and returns
    ''' False.
    ''' </summary>
    Public Function OrderAPI_GetOrdersByStatusAndDate(ByRef paramResult As List(Of SmartShopeeOP_OrdersAPI_GetOrdersByStatus), ByRef paramErrorDesc As String, ByRef paramErrors As StringBuilder, ByRef paramIsContinue As Boolean, paramFilter As SmartShopeeOP_OrdersAPI_GetOrdersByStatus_Params, paramDateFrom As Date, paramDateTo As Date) As Boolean
        Dim dtFrom As Date = paramDateFrom.Date
        Dim dtEnd As Date = paramDateTo.Date.AddDays(1)
        While dtFrom < dtEnd
            Dim dtTo As Date = dtFrom.AddDays(MAX_ORDER_DAYS)
            If dtTo > dtEnd Then dtTo = dtEnd
            paramFilter.create_time_from = New DateTimeOffset(dtFrom).ToUnixTimeSeconds
            paramFilter.create_time_to = New DateTimeOffset(dtTo).ToUnixTimeSeconds - 1
            paramFilter.pagination_offset = 0
            Do
                Dim myPage As SmartShopeeOP_OrdersAPI_GetOrdersByStatus = Nothing
                Dim strRequest As String = String.Empty
                Dim strReply As String = String.Empty
                If Not DoPost("api/v1/orders/get", paramFilter, myPage, strRequest, strReply) Then
                    paramErrorDesc = String.Format("Shopee orders {0:dd/MM/yyyy} - {1:dd/MM/yyyy} offset {2}: {3}", dtFrom, dtTo.AddDays(-1), paramFilter.pagination_offset, strReply)
                    paramErrors.AppendLine(paramErrorDesc)
                    paramIsContinue = False
                    Return False
                End If
                paramResult.Add(myPage)
                If Not myPage.More Then Exit Do
                paramFilter.pagination_offset += paramFilter.pagination_entries_per_page
            Loop
            dtFrom = dtTo
        End While
        Return True
    End Function

    Public Function OrderAPI_GetOrderDetails(ByRef paramResult As SmartShopeeOP_OrdersAPI_GetOrderDetails, ByRef paramRequestJson As String, ByRef paramJsonResult As String, paramOrderSN As String) As Boolean
        Return DoPost("api/v1/orders/detail", New With {.ordersn_list = New String() {paramOrderSN}}, paramResult, paramRequestJson, paramJsonResult)
    End Function

    Public Function OrderAPI_GetEscrowDetails(ByRef paramResult As SmartShopeeOP_OrdersAPI_Orders_GetEscrowDetails, paramOrderSN As String, ByRef paramRequestJson As String, ByRef paramJsonResult As String) As Boolean
        Return DoPost("api/v1/orders/my_income", New With {.ordersn = paramOrderSN}, paramResult, paramRequestJson, paramJsonResult)
    End Function

    Public Function OrderAPI_GetBuyerPaidShippingFee(ByRef paramResult As SmartShopeeOP_OrderAPI_MyIncome, paramOrderSN As String, ByRef paramRequestJson As String, ByRef paramJsonResult As String) As Boolean
        Return DoPost("api/v1/orders/income", New With {.ordersn = paramOrderSN}, paramResult, paramRequestJson, paramJsonResult)
    End Function
#End Region

End Class

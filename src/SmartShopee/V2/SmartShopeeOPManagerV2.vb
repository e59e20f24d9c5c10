Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ValbeRo.SmartShopee.V2.Enums
Imports ValbeRo.SmartShopee.V2.POCO

Namespace SmartShopee.V2
''' <summary>
''' Client of the Shopee Open Platform v2 for one shop. Every call is signed with the partner key:
''' HMAC-SHA256 of partner_id + path + timestamp, followed by access_token + shop_id for shop
''' calls, written as lower-case hex. The reply body is kept in Shopee_WebRequestInfo_Container; a
''' reply with an HTTP error status or a non-empty error field throws ShopeeV2OPAPI_WebException.
''' </summary>
Public Class SmartShopeeOPManagerV2

    Private FBaseUrl As String
    Private FPartnerID As Long
    Private FPartnerKey As String
    Private FShopID As Long
    ''' <summary>
    ''' Empty when built by the four-argument constructor. The token is only read for shop calls, in
    ''' both the sign and the URL, so the refresh call never uses it.
    ''' </summary>
    Private FAccessToken As String

    ''' <summary>
    ''' Without an access token, for the token refresh.
    ''' </summary>
    Public Sub New(paramBaseUrl As String, paramPartnerID As Long, paramPartnerKey As String, paramShopID As Long)
        ' An empty token is enough here, because RefreshAccessToken sends its call as a non-shop
        ' call, which leaves access_token and shop_id out of the sign and the URL.
        Me.New(paramBaseUrl, paramPartnerID, paramPartnerKey, paramShopID, String.Empty)
    End Sub

    Public Sub New(paramBaseUrl As String, paramPartnerID As Long, paramPartnerKey As String, paramShopID As Long, paramAccessToken As String)
        FBaseUrl = If(paramBaseUrl, String.Empty).TrimEnd("/"c)
        FPartnerID = paramPartnerID
        ' Nothing is stored as an empty key, because Encoding.UTF8.GetBytes in GetSign throws on a
        ' Nothing string.
        FPartnerKey = If(paramPartnerKey, String.Empty)
        FShopID = paramShopID
        ' Nothing is stored as empty, because both the sign text and Uri.EscapeDataString in
        ' GetRequestUrl need a non-Nothing string.
        FAccessToken = If(paramAccessToken, String.Empty)
    End Sub

#Region "Signing and sending"
    ''' <summary>
    ''' The sign of one call. For example partner 2001, path /api/v2/product/get_item_list, time
    ''' 1600000000, token T and shop 3 sign "2001/api/v2/product/get_item_list1600000000T3".
    ''' </summary>
    Public Function GetSign(paramPath As String, paramTimestamp As Long, paramIsShopCall As Boolean) As String
        Dim strBase As String = String.Concat(FPartnerID.ToString, paramPath, paramTimestamp.ToString)
        If paramIsShopCall Then
            ' The token and the shop id follow the timestamp with no separator, so the text signed
            ' for a shop call differs from a non-shop call only in this suffix.
            strBase = String.Concat(strBase, FAccessToken, FShopID.ToString)
        End If
        Using myHmac As New HMACSHA256(Encoding.UTF8.GetBytes(FPartnerKey))
            ' BitConverter gives "AB-CD-..." for the 32-byte hash; removing the dashes and
            ' lowering the case leaves 64 lower-case hex characters.
            Return BitConverter.ToString(myHmac.ComputeHash(Encoding.UTF8.GetBytes(strBase))).Replace("-", String.Empty).ToLower
        End Using
    End Function

    ''' <summary>
    ''' The full URL of one call: the common signed values followed by the call's own query values,
    ''' each URL-encoded.
    ''' </summary>
    Public Function GetRequestUrl(paramPath As String, paramTimestamp As Long, paramIsShopCall As Boolean, paramQuery As List(Of KeyValuePair(Of String, String))) As String
        Dim sbUrl As New StringBuilder
        ' The timestamp written into the URL is the same value that was signed. If the two
        ' differed, the sign would not match the call.
        sbUrl.AppendFormat("{0}{1}?partner_id={2}&timestamp={3}&sign={4}", FBaseUrl, paramPath, FPartnerID, paramTimestamp, GetSign(paramPath, paramTimestamp, paramIsShopCall))
        If paramIsShopCall Then
            ' The token is URL-escaped here, but GetSign signs it raw.
            sbUrl.AppendFormat("&access_token={0}&shop_id={1}", Uri.EscapeDataString(FAccessToken), FShopID)
        End If
        If paramQuery IsNot Nothing Then
            For Each myPair As KeyValuePair(Of String, String) In paramQuery
                ' Values are escaped and keys are not. An empty value still adds its pair, such as
                ' "&cursor=". Repeated keys, such as several item_status pairs, keep their order.
                sbUrl.AppendFormat("&{0}={1}", myPair.Key, Uri.EscapeDataString(myPair.Value))
            Next
        End If
        Return sbUrl.ToString
    End Function

    Private Function DoSend(Of T)(paramMethod As HttpMethod, paramPath As String, paramIsShopCall As Boolean, paramQuery As List(Of KeyValuePair(Of String, String)), paramBody As Object) As T
        ' One timestamp is taken per call and used both for the sign and for the URL.
        Dim lTimestamp As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds
        Dim strUrl As String = GetRequestUrl(paramPath, lTimestamp, paramIsShopCall, paramQuery)
        ' The container is shared by the whole program. The URL is set, and the old body cleared,
        ' before sending, so a send that throws leaves this call's URL with an empty body rather
        ' than the previous reply.
        Dim myContainer As Shopee_WebRequestInfo_Container = Shopee_WebRequestInfo_Container.GetInstance
        myContainer.RequestUrl = strUrl
        myContainer.ResponseBody = String.Empty

        Using myClient As New HttpClient()
            Using myRequest As New HttpRequestMessage(paramMethod, strUrl)
                If paramBody IsNot Nothing Then
                    ' Properties that are Nothing are left out of the JSON; for example, a
                    ' SellerStock with location_id Nothing sends only stock.
                    Dim strBody As String = JsonConvert.SerializeObject(paramBody, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
                    myRequest.Content = New StringContent(strBody, Encoding.UTF8, "application/json")
                End If
                ' .Result blocks until the reply arrives. A transport failure comes out wrapped in
                ' an AggregateException, not as ShopeeV2OPAPI_WebException.
                Using myResponse As HttpResponseMessage = myClient.SendAsync(myRequest).Result
                    Dim strResponse As String = myResponse.Content.ReadAsStringAsync().Result
                    ' The body is stored before the error check, so a caller that catches the
                    ' exception can still read the raw reply from the container.
                    myContainer.ResponseBody = strResponse
                    Dim strError As String = GetReplyError(strResponse)
                    ' Either a non-2xx status or a non-empty error field throws. For example, HTTP
                    ' 200 with error "error_auth" and message "Invalid token" gives "Shopee
                    ' /api/v2/... failed (200): error_auth Invalid token". An HTTP error with no
                    ' error field uses the reason phrase instead.
                    If Not myResponse.IsSuccessStatusCode OrElse Not String.IsNullOrEmpty(strError) Then
                        Throw New ShopeeV2OPAPI_WebException(myResponse.StatusCode, strResponse, String.Format("Shopee {0} failed ({1}): {2}", paramPath, CInt(myResponse.StatusCode), If(String.IsNullOrEmpty(strError), myResponse.ReasonPhrase, strError)))
                    End If
                    ' The reply is read into T only after both checks have passed.
                    Return JsonConvert.DeserializeObject(Of T)(strResponse)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The error and message fields of a reply as one text, or empty when the reply has no error.
    ''' </summary>
    Private Function GetReplyError(paramResponse As String) As String
        Try
            ' A reply that is not a JSON object makes Parse throw, which returns empty; for such
            ' replies only the HTTP status decides failure.
            Dim myReply As JObject = JObject.Parse(paramResponse)
            Dim strError As String = CStr(myReply("error"))
            ' A missing or null error key gives Nothing, which counts as no error.
            If String.IsNullOrEmpty(strError) Then Return String.Empty
            ' A missing message becomes empty, and Trim drops the trailing space, leaving just the
            ' error code.
            Return String.Format("{0} {1}", strError, CStr(myReply("message"))).Trim
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Private Shared Function ToUnixSeconds(paramDate As Date) As Long
        ' The Date's Kind decides the offset: Utc dates are taken as UTC, while Local and
        ' Unspecified dates are taken in the machine's time zone.
        Return New DateTimeOffset(paramDate).ToUnixTimeSeconds
    End Function
#End Region

#Region "Authorization"
    ''' <summary>
    ''' Trades the refresh token for a new access token and refresh token.
    ''' </summary>
    Public Function RefreshAccessToken(paramRefreshToken As String) As RefreshAccessToken_Response
        ' The refresh call is not a shop call, so partner_id and shop_id travel in the JSON body
        ' under these property names instead of in the signed query.
        Dim myBody = New With {.refresh_token = paramRefreshToken, .partner_id = FPartnerID, .shop_id = FShopID}
        Return DoSend(Of RefreshAccessToken_Response)(HttpMethod.Post, "/api/v2/auth/access_token/get", False, Nothing, myBody)
    End Function
#End Region

#Region "Order, payment and logistics"
    Public Function Order_GetOrderList(paramRequest As Order_GetOrderList_RequestParam) As Order_GetOrderList_Response
        ' The enum is sent by its member name. A Nothing cursor is sent as an empty value, which
        ' asks for the first page.
        Dim myQuery As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("time_range_field", paramRequest.time_range_field.ToString),
            New KeyValuePair(Of String, String)("time_from", ToUnixSeconds(paramRequest.time_from).ToString),
            New KeyValuePair(Of String, String)("time_to", ToUnixSeconds(paramRequest.time_to).ToString),
            New KeyValuePair(Of String, String)("page_size", paramRequest.page_size.ToString),
            New KeyValuePair(Of String, String)("cursor", If(paramRequest.cursor, String.Empty))
        }
        Return DoSend(Of Order_GetOrderList_Response)(HttpMethod.Get, "/api/v2/order/get_order_list", True, myQuery, Nothing)
    End Function

    Public Function Order_GetOrderDetail(paramOrderSN As String(), paramOptionalFields As String()) As Order_GetOrderDetail_Response
        Dim myQuery As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("order_sn_list", String.Join(",", paramOrderSN)),
            New KeyValuePair(Of String, String)("response_optional_fields", String.Join(",", paramOptionalFields))
        }
        Return DoSend(Of Order_GetOrderDetail_Response)(HttpMethod.Get, "/api/v2/order/get_order_detail", True, myQuery, Nothing)
    End Function

    Public Function Payment_GetEscrowDetail(paramOrderSN As String) As Payment_GetEscrowDetail_Response
        Dim myQuery As New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("order_sn", paramOrderSN)}
        Return DoSend(Of Payment_GetEscrowDetail_Response)(HttpMethod.Get, "/api/v2/payment/get_escrow_detail", True, myQuery, Nothing)
    End Function

    Public Function Logistics_GetTrackingNumber(paramOrderSN As String) As Logistics_GetTrackingNumber_Response
        Dim myQuery As New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("order_sn", paramOrderSN)}
        Return DoSend(Of Logistics_GetTrackingNumber_Response)(HttpMethod.Get, "/api/v2/logistics/get_tracking_number", True, myQuery, Nothing)
    End Function
#End Region

#Region "Product"
    ''' <summary>
    ''' One page of item ids in the given statuses. Date.MinValue for an update time leaves that
    ''' bound out.
    ''' </summary>
    Public Function Product_GetItemList(paramOffset As Integer, paramPageSize As Integer, paramItemStatus As ItemStatusEnum(), paramUpdateTimeFrom As Date, paramUpdateTimeTo As Date) As Product_GetItemList_Response
        Dim myQuery As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("offset", paramOffset.ToString),
            New KeyValuePair(Of String, String)("page_size", paramPageSize.ToString)
        }
        ' Each status becomes its own item_status pair rather than a joined list; an empty array
        ' adds none.
        For Each myStatus As ItemStatusEnum In paramItemStatus
            myQuery.Add(New KeyValuePair(Of String, String)("item_status", myStatus.ToString))
        Next
        ' Only a date later than Date.MinValue adds the bound, so passing Date.MinValue leaves it
        ' out.
        If paramUpdateTimeFrom > Date.MinValue Then myQuery.Add(New KeyValuePair(Of String, String)("update_time_from", ToUnixSeconds(paramUpdateTimeFrom).ToString))
        If paramUpdateTimeTo > Date.MinValue Then myQuery.Add(New KeyValuePair(Of String, String)("update_time_to", ToUnixSeconds(paramUpdateTimeTo).ToString))
        Return DoSend(Of Product_GetItemList_Response)(HttpMethod.Get, "/api/v2/product/get_item_list", True, myQuery, Nothing)
    End Function

    Public Function Product_GetItemBaseInfo(paramItemIDs As ULong(), paramNeedTaxInfo As Boolean, paramNeedComplaintPolicy As Boolean) As Product_GetItemBaseInfo_Response
        Dim myQuery As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("item_id_list", String.Join(",", paramItemIDs)),
            New KeyValuePair(Of String, String)("need_tax_info", paramNeedTaxInfo.ToString.ToLower),
            New KeyValuePair(Of String, String)("need_complaint_policy", paramNeedComplaintPolicy.ToString.ToLower)
        }
        Return DoSend(Of Product_GetItemBaseInfo_Response)(HttpMethod.Get, "/api/v2/product/get_item_base_info", True, myQuery, Nothing)
    End Function

    Public Function Product_GetModelList(paramItemID As ULong) As Product_GetModelList_Response
        Dim myQuery As New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("item_id", paramItemID.ToString)}
        Return DoSend(Of Product_GetModelList_Response)(HttpMethod.Get, "/api/v2/product/get_model_list", True, myQuery, Nothing)
    End Function

    Public Function Product_UpdateStock(paramItemID As ULong, paramStockList As Product_UpdateStock_RequestBody.StockList()) As Product_UpdateStock_Response
        ' No query values are sent; the item and models go in the JSON body, serialized by DoSend
        ' with Nothing fields dropped.
        Dim myBody As New Product_UpdateStock_RequestBody With {.item_id = paramItemID, .stock_list = paramStockList}
        Return DoSend(Of Product_UpdateStock_Response)(HttpMethod.Post, "/api/v2/product/update_stock", True, Nothing, myBody)
    End Function
#End Region

End Class
End Namespace

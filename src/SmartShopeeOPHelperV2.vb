' Connects the program's SQL Server data to a remote service and to a SmartShopeeOPManagerV2
' supplied by the caller. The server URL and login come from the first AcShopeeStore row and are
' traded for a bearer token, which is then used to fetch partner key data. Other methods use the
' manager to page through products and orders and to request order details with a fixed set of
' optional fields. DoSaveShopeeOrderByOrderID writes one order header and then one row per item
' through stored procedures, reusing the header ID that GetShopeeNewTransactionID finds for the
' same company, store and order number. All database work runs on the caller's connection.
Imports System.Data.SqlClient
Imports ValbeRo.SmartShopee.V2
Imports ValbeRo.SmartShopee.V2.Enums

Imports ValbeRo.SmartShopee.V2.POCO

Public Class SmartShopeeOPHelperV2

    Public Function GetBearerToken(paramConnection As SqlConnection) As String
        Dim result As String = String.Empty

        Dim myDomainURL As String = String.Empty
        Dim myBaseUrl As String = String.Empty
        Dim myDomainUsername As String = String.Empty
        Dim myDomainPassword As String = String.Empty

        Try

            ' The query text is passed through SymeTra, and the adapter runs the text that
            ' GenerateScript returns.
            Dim strSQL As String = "SELECT TOP(1) ShopeeDomainURL, ShopeeDomainUsername, ShopeeDomainPassword FROM AcShopeeStore"
            Dim obj As New SymeTra(strSQL)
            strSQL = obj.GenerateScript(False)

            Dim dt As New DataTable
            Using adapter As New SqlClient.SqlDataAdapter(strSQL, paramConnection)
                adapter.Fill(dt)
                ' Application.DoEvents processes pending Windows messages after the fill, so the
                ' UI can repaint during the read; the same call follows every fill in this class.
                Application.DoEvents()
            End Using

            ' TOP(1) returns at most one row; if it returns none, the URL and credentials stay
            ' empty strings and the request below is built from them.
            For Each row As DataRow In dt.Rows
                myDomainURL = row("ShopeeDomainURL")
                ' The path is appended after a slash, so a stored value X gives
                ' X/api/v1.0/Functions/GetAccessToken, and a stored value that ends in a slash
                ' gives a doubled slash.
                myBaseUrl = String.Format("{0}/api/v1.0/Functions/GetAccessToken", myDomainURL)
                myDomainUsername = row("ShopeeDomainUsername")
                myDomainPassword = row("ShopeeDomainPassword")
            Next

            'Using HttpClient
            Using client As New Net.Http.HttpClient()
                ' The credentials are sent as a JSON object with keys email and password, encoded
                ' as UTF-8 and sent as application/json.
                Dim inputPayload = New With {.email = myDomainUsername, .password = myDomainPassword}
                Dim jsonPayload As String = Newtonsoft.Json.JsonConvert.SerializeObject(inputPayload)
                Dim content As New Net.Http.StringContent(jsonPayload, System.Text.Encoding.UTF8, "application/json")
                ' .Result blocks until the call finishes; an exception raised while sending then
                ' arrives wrapped in an AggregateException, so it reaches the general catch rather
                ' than the HttpRequestException one.
                Dim response As Net.Http.HttpResponseMessage = client.PostAsync(myBaseUrl, content).Result
                ' A non-success status throws HttpRequestException here, and the first catch wraps
                ' it with the access token message.
                response.EnsureSuccessStatusCode()

                Dim resultContent As String = response.Content.ReadAsStringAsync().Result
                ' Only the top level is typed here; the nested payload stays a Json.NET token
                ' until it is parsed again below.
                Dim jsonResponse As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(resultContent)


                ' The two exceptions thrown in this block are caught by the general catch below
                ' and wrapped again under "An unexpected error occurred.", with the original as
                ' the inner exception.
                If jsonResponse.ContainsKey("payload") Then
                    ' The payload token is turned back into JSON text with ToString and parsed a
                    ' second time as string pairs, so it must be a JSON object whose values can be
                    ' read as strings.
                    Dim payload As Dictionary(Of String, String) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jsonResponse("payload").ToString())

                    If payload.ContainsKey("accessToken") Then
                        result = payload("accessToken")
                    Else
                        Throw New Exception("Access token not found in the response payload.")
                    End If
                Else
                    Throw New Exception("Payload not found in the response.")
                End If
            End Using

        Catch ex As Net.Http.HttpRequestException
            Throw New Exception("An error occurred while retrieving the access token.", ex)

        Catch ex As Exception
            Throw New Exception("An unexpected error occurred.", ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Gets the bearer token first, then reads the domain URL again and posts the sandbox flag to
    ''' the partner info endpoint with that token in the Authorization header; the whole response
    ''' body is deserialized into the returned object.
    ''' </summary>
    Public Function GetShopeeLivePartnerKey(paramIsSandbox As Boolean, paramConnection As SqlConnection) As Authorization_GetPartnerKey_Response
        ' On success this empty instance is replaced by the deserialized response; on any failure
        ' the method throws instead of returning it.
        Dim result As New Authorization_GetPartnerKey_Response

        Try

            ' GetBearerToken does its own database read and login request, so each partner key
            ' lookup makes two HTTP calls and two queries.
            Dim token As String = Me.GetBearerToken(paramConnection)

            Using client As New Net.Http.HttpClient()
                Dim myDomainURL As String = String.Empty
                Dim myBaseUrl As String = String.Empty

                'GET DOMAIN URL
                Dim strSQL As String = "SELECT TOP(1) ShopeeDomainURL, ShopeeDomainUsername, ShopeeDomainPassword FROM AcShopeeStore"
                Dim obj As New SymeTra(strSQL)
                strSQL = obj.GenerateScript(False)

                Dim dt As New DataTable
                Using adapter As New SqlClient.SqlDataAdapter(strSQL, paramConnection)
                    adapter.Fill(dt)
                    Application.DoEvents()
                End Using

                ' Only the URL is used here; the username and password columns are read but
                ' ignored.
                For Each row As DataRow In dt.Rows
                    myDomainURL = row("ShopeeDomainURL")
                    myBaseUrl = String.Format("{0}/api/v1.0/Galsaro/GetShopeePartnerInfo", myDomainURL)
                Next

                'AUTHORIZATION USING TOKEN

                'GET PARTNER KEY FROM SERVER
                client.DefaultRequestHeaders.Authorization = New Net.Http.Headers.AuthenticationHeaderValue("Bearer", token)
                ' Serializes to a body such as {"isSandbox":true}.
                Dim inputPayload = New With {.isSandbox = paramIsSandbox}
                Dim jsonPayload As String = Newtonsoft.Json.JsonConvert.SerializeObject(inputPayload)
                ' Convert the request body to JSON and set the content type
                Dim content As New Net.Http.StringContent(jsonPayload, System.Text.Encoding.UTF8, "application/json")
                ' Make the POST request
                Dim response As Net.Http.HttpResponseMessage = client.PostAsync(myBaseUrl, content).Result
                ' Ensure the request was successful
                response.EnsureSuccessStatusCode()
                ' Read the response
                Dim resultContent As String = response.Content.ReadAsStringAsync().Result
                ' Parse the JSON response
                result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Authorization_GetPartnerKey_Response)(resultContent)

            End Using

        Catch ex As Net.Http.HttpRequestException
            Throw New Exception("An error occurred while retrieving the partner key from Shopee API.", ex)

        Catch ex As Exception
            Throw New Exception("An unexpected error occurred.", ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Pages through the item list using offset paging and returns every page response in request
    ''' order, so callers must combine the pages themselves.
    ''' </summary>
    Public Function GetAllShopeeProducts(paramManager As SmartShopeeOPManagerV2) As List(Of Product_GetItemList_Response)
        Dim result As New List(Of Product_GetItemList_Response)

        Dim myOffset As Integer = 0
        ' The offset grows by the page size: requests go out at 0, 100, 200 and so on until a page
        ' reports no next page.
        Dim myPageSize As Integer = 100
        Dim myItemStatus = New List(Of ItemStatusEnum)
        myItemStatus.Add(ItemStatusEnum.NORMAL)
        myItemStatus.Add(ItemStatusEnum.BANNED)
        myItemStatus.Add(ItemStatusEnum.DELETED)
        myItemStatus.Add(ItemStatusEnum.UNLIST)
        ' All four statuses are requested together on every page.
        Dim pStatus As ItemStatusEnum() = myItemStatus.ToArray

        Dim IsContinueLoop As Boolean = True
        Try
            'GET SHOPEE PRODUCT
            While IsContinueLoop
                ' Date.MinValue is passed for both date arguments; Product_GetItemList decides
                ' what those values mean.
                Dim myResult As Product_GetItemList_Response = paramManager.Product_GetItemList(myOffset, myPageSize, pStatus, Date.MinValue, Date.MinValue)
                result.Add(myResult)

                If myResult.response.has_next_page Then
                    myOffset += myPageSize
                Else
                    IsContinueLoop = False
                End If
            End While
        Catch ex As ShopeeV2OPAPI_WebException
            IsContinueLoop = False
            Throw ex
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Splits the requested days into windows of at most intShopeeMax days and, inside each window,
    ''' pages through orders filtered on create_time; each page response is appended in order.
    ''' </summary>
    Public Function GetAllShopeeOrdersByDate(paramManager As SmartShopeeOPManagerV2, paramStartDate As Date, paramEndDate As Date) As List(Of Order_GetOrderList_Response)
        ' The time of day is dropped from both arguments: the range runs from midnight of the
        ' start day to 23:59:59 on the end day.
        Dim myDateTimeFrom As New Date(paramStartDate.Year, paramStartDate.Month, paramStartDate.Day, 0, 0, 0)
        Dim myDateTimeTo As New Date(paramEndDate.Year, paramEndDate.Month, paramEndDate.Day, 23, 59, 59)
        Dim orderStatuses As New List(Of OrderStatusEnum)
        Dim myOrderStatus As OrderStatusEnum() = orderStatuses.ToArray


        Dim result As New List(Of Order_GetOrderList_Response)

        'CHECK PARAMETER SHOPEE MAX DATE FOR 15 DAYS
        Dim intShopeeMax = 14
        ' Example for 1 to 20 March: the first window runs from 1 March 00:00 to 15 March
        ' 23:59:59; the next starts at 15 March 00:00, and because 29 March is past the end it
        ' stops at 20 March 23:59:59; the following start of 29 March ends the loop.
        While myDateTimeFrom <= myDateTimeTo
            Dim myOffset As Integer = 0
            Dim myPageSize As Integer = 100
            Dim IsContinueLoopByOffset As Boolean = True
            ' Set to Now here, but one of the two branches below always overwrites it.
            Dim MyCurrentAddedDateTimeTo As DateTime = Now

            'IF MAX DAYS OVER, SET AS TO-DATE
            If myDateTimeFrom.AddDays(intShopeeMax) > myDateTimeTo Then
                ' Fewer than intShopeeMax days remain, so the window ends exactly at the overall
                ' end time.
                MyCurrentAddedDateTimeTo = myDateTimeTo
            Else
                'IF NO, PUT MAX DAYS
                'set to the end of the day
                MyCurrentAddedDateTimeTo = myDateTimeFrom.AddDays(intShopeeMax)
                ' Otherwise the window ends at 23:59:59 on the day intShopeeMax days after its
                ' start.
                MyCurrentAddedDateTimeTo = New Date(MyCurrentAddedDateTimeTo.Year, MyCurrentAddedDateTimeTo.Month, MyCurrentAddedDateTimeTo.Day, 23, 59, 59)
            End If

            Try
                'GET SHOPEE ORDERS
                While IsContinueLoopByOffset
                    ' A new request object is built for each page, so only the cursor changes
                    ' between calls within a window.
                    Dim paramGetOrderList As New Order_GetOrderList_RequestParam
                    With paramGetOrderList
                        .time_range_field = Enums.TimeRangeShopeeParamEnum.create_time
                        .time_from = myDateTimeFrom
                        .time_to = MyCurrentAddedDateTimeTo
                        .page_size = myPageSize
                        ' The cursor is the running offset as a decimal string: "0", then "100",
                        ' then "200".
                        .cursor = myOffset.ToString
                    End With

                    Dim myResult As Order_GetOrderList_Response = paramManager.Order_GetOrderList(paramGetOrderList)
                    result.Add(myResult)

                    ' Paging stops when the more flag is false; the next window starts again with
                    ' the offset at 0.
                    If myResult.response.more Then
                        myOffset += myPageSize
                    Else
                        IsContinueLoopByOffset = False
                    End If
                End While
            Catch ex As ShopeeV2OPAPI_WebException
                IsContinueLoopByOffset = False
                Throw ex
            End Try

            'ADD MAX DAYS
            myDateTimeFrom = myDateTimeFrom.AddDays(intShopeeMax)
        End While


        Return result
    End Function

    ''' <summary>
    ''' Requests details for all the given order serial numbers in one call, asking for the optional
    ''' fields listed below, and returns the response unchanged.
    ''' </summary>
    Public Function GetShopeeOrderDetailsByOrderID(paramManager As SmartShopeeOPManagerV2, paramOrderID As String()) As Order_GetOrderDetail_Response
        Dim myResult As Order_GetOrderDetail_Response
        Dim myResponseOptionalFields As New List(Of String)
        ' These names are passed to Order_GetOrderDetail as an array, in the order they are added
        ' here.
        With myResponseOptionalFields
            .Add("buyer_user_id")
            .Add("buyer_username")
            .Add("estimated_shipping_fee")
            .Add("recipient_address")
            .Add("actual_shipping_fee")
            .Add("goods_to_declare")
            .Add("note")
            .Add("note_update_time")
            .Add("item_list")
            .Add("pay_time")
            .Add("dropshipper")
            .Add("dropshipper_phone")
            .Add("split_up")
            .Add("buyer_cancel_reason")
            .Add("cancel_by")
            .Add("cancel_reason")
            .Add("actual_shipping_fee_confirmed")
            .Add("buyer_cpf_id")
            .Add("fulfillment_flag")
            .Add("pickup_done_time")
            .Add("package_list")
            .Add("shipping_carrier")
            .Add("payment_method")
            .Add("total_amount")
            .Add("buyer_username")
            .Add("invoice_data")
            .Add("checkout_shipping_carrier")
            .Add("reverse_shipping_fee")
            .Add("order_chargeable_weight_gram")
        End With

        myResult = paramManager.Order_GetOrderDetail(paramOrderID, myResponseOptionalFields.ToArray)
        Return myResult
    End Function

    ''' <summary>
    ''' Saves one order: looks up its tracking number, resolves the header ID, runs the header
    ''' stored procedure, then runs one detail procedure per item with ItemNo counting up from 1. No
    ''' transaction is used here, so if a later call fails, the header and any earlier item rows
    ''' stay written.
    ''' </summary>
    Public Sub DoSaveShopeeOrderByOrderID(myShopeeOrderID As String, MyStore As SmartShopeeOPStoreV2, myShopeeManager As SmartShopeeOPManagerV2, myShopeeOrderDetail As Order_GetOrderDetail_Response.Order_List, orderBuyerPaidShippingFee As Decimal, CompanyID As String, myConnection As SqlConnection)
        ' Stays empty when the tracking call returns Nothing, has no response, or fails.
        Dim tracking_no As String = String.Empty
        Try
            'GET TRACKING NUMBER VIA API
            Dim trackingResponse As Logistics_GetTrackingNumber_Response
            trackingResponse = myShopeeManager.Logistics_GetTrackingNumber(myShopeeOrderID)
            If trackingResponse IsNot Nothing Then
                If trackingResponse.response IsNot Nothing Then
                    Dim responseResult As Logistics_GetTrackingNumber_Response.ResponseResult = trackingResponse.response
                    tracking_no = responseResult.tracking_number
                End If
            End If
        Catch sX As ShopeeV2OPAPI_WebException
            ' The catch swallows every ShopeeV2OPAPI_WebException, whether or not it is Forbidden,
            ' so the order is still saved without a tracking number; other exception types
            ' propagate.
            If sX.StatusCode = Net.HttpStatusCode.Forbidden Then
                'skip
            End If
        End Try

        ' Read from the shared container instance straight after the tracking call and stored with
        ' the header as SHP_JsonResult.
        Dim MyJsonResult As String = Shopee_WebRequestInfo_Container.GetInstance.ResponseBody
        Dim MyAcShopeeOrderMID As String = String.Empty
        ' Returns the existing header ID for this company, store and order number, or a new GUID
        ' if there is none, so saving the same order again passes the same ID to the procedure.
        MyAcShopeeOrderMID = SmartShopeeOPHelperV2.GetShopeeNewTransactionID(CompanyID, MyStore.AcShopeeStoreID, myShopeeOrderDetail.order_sn, myConnection)

        'INSERT ORDER HEADER
        Dim cmdAdd As New SqlCommand("pfims50960AcShopeeOrderMAddNewUpdateExists", myConnection)
        cmdAdd.CommandType = CommandType.StoredProcedure
        ' 600 seconds, which is ten minutes; every detail command uses the same timeout.
        cmdAdd.CommandTimeout = 600

        With cmdAdd.Parameters
            .AddWithValue("AcShopeeOrderMID", MyAcShopeeOrderMID)
            .AddWithValue("AcShopeeStoreID", MyStore.AcShopeeStoreID)
            .AddWithValue("AcCompanyID", CompanyID)
            .AddWithValue("SHP_OrderSN", myShopeeOrderDetail.order_sn)
            .AddWithValue("SHP_Order_Status", myShopeeOrderDetail.order_status)

            ' update_time is in Unix seconds: it is added to 1970-01-01, and ToLocalTime treats
            ' that Unspecified-kind value as UTC, so 86400 becomes 1970-01-02 00:00 UTC shown in
            ' local time. A zero or negative value stores 1899-01-01 instead, and the other time
            ' fields below follow the same rule.
            Dim dfShopeeDate As New DateTime(1970, 1, 1)
            If myShopeeOrderDetail.update_time > 0 Then .AddWithValue("SHP_Update_Time", dfShopeeDate.AddSeconds(myShopeeOrderDetail.update_time).ToLocalTime) Else .AddWithValue("SHP_Update_Time", New Date(1899, 1, 1))

            .AddWithValue("SHP_Country", myShopeeOrderDetail.region)
            .AddWithValue("SHP_Currency", myShopeeOrderDetail.currency)
            .AddWithValue("SHP_COD", If(myShopeeOrderDetail.cod, "Y", "N"))
            .AddWithValue("SHP_Tracking_No", tracking_no)

            ' A non-positive value is stored as 0; the fee, amount, shipping and item price checks
            ' below follow the same rule.
            If myShopeeOrderDetail.days_to_ship > 0 Then .AddWithValue("SHP_Days_To_Ship", myShopeeOrderDetail.days_to_ship) Else .AddWithValue("SHP_Days_To_Ship", 0)

            ' recipient_address must not be Nothing; if it is, these lines throw
            ' NullReferenceException before the procedure runs.
            .AddWithValue("SHP_Recipient_Name", myShopeeOrderDetail.recipient_address.name)
            .AddWithValue("SHP_Recipient_Phone", myShopeeOrderDetail.recipient_address.phone)
            .AddWithValue("SHP_Recipient_Town", myShopeeOrderDetail.recipient_address.town)
            .AddWithValue("SHP_Recipient_District", myShopeeOrderDetail.recipient_address.district)
            .AddWithValue("SHP_Recipient_City", myShopeeOrderDetail.recipient_address.city)
            .AddWithValue("SHP_Recipient_State", myShopeeOrderDetail.recipient_address.state)
            .AddWithValue("SHP_Recipient_Country", myShopeeOrderDetail.recipient_address.region)
            .AddWithValue("SHP_Recipient_ZipCode", myShopeeOrderDetail.recipient_address.zipcode)
            .AddWithValue("SHP_Recipient_Full_Address", myShopeeOrderDetail.recipient_address.full_address)

            If myShopeeOrderDetail.estimated_shipping_fee > 0 Then .AddWithValue("SHP_Estimated_Shipping_Fee", myShopeeOrderDetail.estimated_shipping_fee) Else .AddWithValue("SHP_Estimated_Shipping_Fee", 0)

            If myShopeeOrderDetail.actual_shipping_fee > 0 Then .AddWithValue("SHP_Actual_Shipping_Cost", myShopeeOrderDetail.actual_shipping_fee) Else .AddWithValue("SHP_Actual_Shipping_Cost", 0)

            If myShopeeOrderDetail.total_amount > 0 Then .AddWithValue("SHP_Total_Amount", myShopeeOrderDetail.total_amount) Else .AddWithValue("SHP_Total_Amount", 0)

            ' The escrow amount is always sent as zero by this method.
            .AddWithValue("SHP_Escrow_Amount", Convert.ToDecimal(0.0))
            .AddWithValue("SHP_Shipping_Carrier", myShopeeOrderDetail.shipping_carrier)
            .AddWithValue("SHP_Payment_Method", myShopeeOrderDetail.payment_method)
            .AddWithValue("SHP_Goods_To_Declare", If(myShopeeOrderDetail.goods_to_declare, "Y", "N"))
            .AddWithValue("SHP_Message_To_Seller", myShopeeOrderDetail.message_to_seller)
            .AddWithValue("SHP_Note", myShopeeOrderDetail.note)

            Dim dfShopeeDate1 As New DateTime(1970, 1, 1)
            If myShopeeOrderDetail.note_update_time > 0 Then .AddWithValue("SHP_Note_Update_Time", dfShopeeDate1.AddSeconds(myShopeeOrderDetail.note_update_time).ToLocalTime) Else .AddWithValue("SHP_Note_Update_Time", New Date(1899, 1, 1))

            Dim dfShopeeDate2 As New DateTime(1970, 1, 1)
            If myShopeeOrderDetail.create_time > 0 Then
                .AddWithValue("SHP_Create_Time", dfShopeeDate2.AddSeconds(myShopeeOrderDetail.create_time).ToLocalTime)
                ' OrderDate keeps only the local calendar date of the create time, so it can
                ' differ from the UTC date of the same moment.
                .AddWithValue("OrderDate", dfShopeeDate2.AddSeconds(myShopeeOrderDetail.create_time).ToLocalTime.Date)
            Else
                .AddWithValue("SHP_Create_Time", New Date(1899, 1, 1))
                .AddWithValue("OrderDate", New Date(1899, 1, 1))
            End If

            ' The item count is always sent as 0, however many item rows are saved below.
            .AddWithValue("SHP_Items_Count", 0)

            Dim dfShopeeDate3 As New DateTime(1970, 1, 1)
            If myShopeeOrderDetail.pay_time > 0 Then .AddWithValue("SHP_Pay_Time", dfShopeeDate3.AddSeconds(myShopeeOrderDetail.pay_time).ToLocalTime) Else .AddWithValue("SHP_Pay_Time", New Date(1899, 1, 1))
            If orderBuyerPaidShippingFee > 0 Then .AddWithValue("SHP_Buyer_Paid_Shipping_Fee", orderBuyerPaidShippingFee) Else .AddWithValue("SHP_Buyer_Paid_Shipping_Fee", 0)
            .AddWithValue("UserID", "SMART")
            .AddWithValue("SHP_JsonResult", MyJsonResult)
            ' ExecuteNonQuery needs myConnection to be open already; unlike the adapter fills, it
            ' does not open the connection itself.
            cmdAdd.ExecuteNonQuery()
        End With


        'INSERT ORDER DETAILS
        Dim ItemNo As Integer = 1
        ' If item_list is Nothing, this loop throws after the header has already been saved.
        For Each ItemList In myShopeeOrderDetail.item_list
            Dim cmdAddDetail As New SqlCommand("pfims50960AcShopeeOrderDAddNewUpdateExists", myConnection)
            cmdAddDetail.CommandType = CommandType.StoredProcedure
            cmdAddDetail.CommandTimeout = 600

            With cmdAddDetail.Parameters
                ' A new detail ID is generated on every save, so repeated saves reuse the header
                ' ID but never a detail ID.
                .AddWithValue("AcShopeeOrderDID", System.Guid.NewGuid.ToString)
                .AddWithValue("AcShopeeOrderMID", MyAcShopeeOrderMID)
                .AddWithValue("AcShopeeStoreID", MyStore.AcShopeeStoreID)

                .AddWithValue("SHP_OrderSN", myShopeeOrderDetail.order_sn)
                .AddWithValue("ItemNo", ItemNo)
                .AddWithValue("AcCompanyID", CompanyID)
                .AddWithValue("AcStockID", String.Empty)
                .AddWithValue("AcStockUOMID", String.Empty)
                ' Convert.ToInt64 on item_id, model_id and promotion_id throws for values that do
                ' not fit in a 64-bit integer.
                .AddWithValue("SHP_Item_ID", Convert.ToInt64(ItemList.item_id)) 'big int
                .AddWithValue("SHP_Item_Name", ItemList.item_name)
                .AddWithValue("SHP_Item_SKU", ItemList.item_sku)
                .AddWithValue("SHP_Variation_ID", Convert.ToInt64(ItemList.model_id)) 'big int
                .AddWithValue("SHP_Variation_Name", ItemList.model_name)
                .AddWithValue("SHP_Variation_SKU", ItemList.model_sku)

                If ItemList.model_quantity_purchased > 0 Then .AddWithValue("SHP_Variation_Quantity_Purchased", ItemList.model_quantity_purchased) Else .AddWithValue("SHP_Variation_Quantity_Purchased", 0)

                If ItemList.model_original_price > 0 Then .AddWithValue("SHP_Variation_Original_Price", ItemList.model_original_price) Else .AddWithValue("SHP_Variation_Original_Price", 0)

                If ItemList.model_discounted_price > 0 Then .AddWithValue("SHP_Variation_Discounted_Price", ItemList.model_discounted_price) Else .AddWithValue("SHP_Variation_Discounted_Price", 0)

                .AddWithValue("SHP_Is_Wholesales", If(ItemList.wholesale, "Y", "N"))
                .AddWithValue("UserID", "SMART")
                .AddWithValue("SHP_Promotion_ID", Convert.ToInt64(ItemList.promotion_id))
                .AddWithValue("SHP_Promotion_Type", ItemList.promotion_type)

                cmdAddDetail.ExecuteNonQuery()

                ItemNo += 1
            End With
        Next
    End Sub

    ''' <summary>
    ''' Returns the stored access token for the shop, or an empty string when no row matches.
    ''' </summary>
    Public Function GetAccessToken(paramShopeeShopID As Long, paramConnection As SqlConnection) As String
        Dim result As String = String.Empty

        ' The shop ID is bound with SymeTra.SetParameter before GenerateScript produces the text
        ' that runs.
        Dim strSQL As String = "SELECT TOP(1) ShopeeAccessToken FROM AcShopeeStore WHERE ShopeeShopID = @ShopeeShopID#n"
        Dim obj As New SymeTra(strSQL)
        obj.SetParameter("ShopeeShopID", paramShopeeShopID)
        strSQL = obj.GenerateScript(False)

        Dim dt As New DataTable
        Using adapter As New SqlClient.SqlDataAdapter(strSQL, paramConnection)
            adapter.Fill(dt)
            Application.DoEvents()
        End Using

        For Each row As DataRow In dt.Rows
            ' A NULL ShopeeAccessToken makes this assignment throw, because DBNull cannot be
            ' converted to String.
            result = row("ShopeeAccessToken")
        Next

        Return result
    End Function


    ''' <summary>
    ''' Shared, so it can be called without a helper instance. It looks up the header ID with a
    ''' parameterised query and returns it, or returns the GUID made in advance when there is no
    ''' match.
    ''' </summary>
    Public Shared Function GetShopeeNewTransactionID(paramAcCompanyID As String, paramAcShopeeStoreID As String, paramSHP_OrderSN As String, paramConnection As SqlConnection) As String
        Dim myConnection As SqlConnection = paramConnection
        Dim strcode As String = System.Guid.NewGuid.ToString
        Dim dt As New DataTable

        Using adapter As New SqlClient.SqlDataAdapter("SELECT AcShopeeOrderMID FROM AcShopeeOrderM WHERE AcCompanyID = @AcCompanyID AND AcShopeeStoreID = @AcShopeeStoreID AND SHP_OrderSN = @SHP_OrderSN", myConnection)
            ' The parameter names have no @ prefix; SqlClient accepts this when it matches them to
            ' the placeholders in the query.
            adapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", paramAcCompanyID)
            adapter.SelectCommand.Parameters.AddWithValue("AcShopeeStoreID", paramAcShopeeStoreID)
            adapter.SelectCommand.Parameters.AddWithValue("SHP_OrderSN", paramSHP_OrderSN)
            adapter.Fill(dt)
            Application.DoEvents()
        End Using

        Try
            If dt.Rows.Count > 0 Then
                ' If several headers share the key, only the first row is used; any error while
                ' reading it is ignored and the new GUID is returned.
                strcode = dt.Rows(0)("AcShopeeOrderMID").ToString


            End If
        Catch ex As Exception
        End Try

        Return strcode
    End Function

End Class

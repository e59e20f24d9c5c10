' Fetches TikTok products and orders through a SmartTikTokManager and writes them to SQL Server by
' running stored procedure scripts built with SymeTra. Products are read either as a list of pages
' numbered from 1, or one product at a time by ID, with one procedure call per SKU. Orders take
' two steps: DownloadOrderbyDate gathers cursor-paged order lists for whole days, and
' DownloadAndSaveTikTokOrders fetches each listed order's detail and writes a master row plus one
' row per item, linked by a new GUID. The manager given at construction serves the first three
' methods, while the progress bar and label must be assigned before orders are saved.
Imports ValbeRo.TikTok
Imports ValbeRo.TikTok.POCO
Imports System.Data.SqlClient

Public Class SmartTikTokHelper

    ''' <summary>
    ''' Progress bar whose Maximum and Position are set by DownloadAndSaveTikTokOrders. That method
    ''' uses it without a Nothing check, so it must be assigned first, either by the three-argument
    ''' constructor or directly.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl

    ''' <summary>
    ''' Label that receives the per-order progress text. Like pbarMaster, it must be set before
    ''' DownloadAndSaveTikTokOrders runs.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl

    ''' <summary>
    ''' Manager used by GetTikTokProductList, DownloadAndSaveTikTokProductByID and
    ''' DownloadOrderbyDate. DownloadAndSaveTikTokOrders builds its own manager instead.
    ''' </summary>
    Private myTikTokManager As SmartTikTokManager

    ''' <summary>
    ''' Sets only the manager and leaves both progress controls Nothing. This suits the product and
    ''' order-list methods, but not DownloadAndSaveTikTokOrders.
    ''' </summary>
    Public Sub New(ByVal paramTikTokManager As SmartTikTokManager)
        myTikTokManager = paramTikTokManager
    End Sub

    ''' <summary>
    ''' Stores the manager and both progress controls. The controls are only read here, so passing
    ''' them ByRef has no visible effect on the caller's variables.
    ''' </summary>
    Public Sub New(ByVal paramTikTokManager As SmartTikTokManager, ByRef paramProgressBar As DevExpress.XtraEditors.ProgressBarControl, ByRef paramLabel As DevExpress.XtraEditors.LabelControl)
        myTikTokManager = paramTikTokManager
        pbarMaster = paramProgressBar
        lblProgress = paramLabel
    End Sub

    ''' <summary>
    ''' Pages through products 100 at a time, starting at page 1, until a page has no product list.
    ''' A failed call ends paging and its exception is passed on to the caller.
    ''' </summary>
    Public Function GetTikTokProductList() As List(Of GetProductList_ResponseParam)
        ' Page numbers start at 1 and rise by one for each kept page, so the third request asks
        ' for page 3 with a size of 100.
        Dim vPage As Integer = 1
        Const PAGE_SIZE As Integer = 100
        Dim vResponseModelList As List(Of GetProductList_ResponseParam) = New List(Of GetProductList_ResponseParam)
        Dim vContinue As Boolean = True

        Try
            While vContinue
                Dim vProductListResponse As GetProductList_ResponseParam = myTikTokManager.GetProductList(vPage, PAGE_SIZE)

                ' Paging stops when products is Nothing, not when it has zero items. A response
                ' whose data is Nothing raises NullReferenceException, which the Catch rethrows.
                ' Kept pages stay in request order, so index 0 holds page 1.
                If vProductListResponse.data.products IsNot Nothing Then
                    vResponseModelList.Add(vProductListResponse)

                    vPage = vPage + 1
                Else
                    vContinue = False
                    Exit While
                End If

            End While

        Catch ex As Exception
            vContinue = False
            ' The bare Throw keeps the original stack trace. Pages gathered before the failure are
            ' not returned to the caller.
            Throw
        End Try


        Return vResponseModelList
    End Function

    ''' <summary>
    ''' Writes one procedure call per SKU. Every exception, including a non-numeric
    ''' paramProductID, is passed on to the caller. Rows already executed before a
    ''' failure remain.
    ''' </summary>
    Public Sub DownloadAndSaveTikTokProductByID(ByVal paramStoreID As String, ByVal paramCompanyID As String, ByVal paramProductID As String, ByVal paramConnection As SqlConnection)
        Dim vProductDetailResponse As New GetProductDetail_ResponseParam
        Dim vJSON As String = String.Empty

        Try
            ' The ID string is converted before the request, so a value that cannot be converted
            ' fails without calling the service.
            vProductDetailResponse = myTikTokManager.GetProductDetail(CLng(paramProductID))
            ' The raw response JSON is taken from RequestDebugInfo when it exists and is saved on
            ' every SKU row. Without debug info, an empty string is stored.
            If myTikTokManager.RequestDebugInfo IsNot Nothing Then
                vJSON = myTikTokManager.RequestDebugInfo.LastResponseJson
            End If
            ' A Nothing response or data writes no rows and returns normally. A Nothing skus list
            ' makes the For Each throw NullReferenceException, which reaches the caller.
            If vProductDetailResponse IsNot Nothing AndAlso vProductDetailResponse.data IsNot Nothing Then
                Dim vProduct As GetProductDetail_ResponseParam.ProductDetail_Data = vProductDetailResponse.data

                ' One procedure call is built per SKU and repeats the product-level values on
                ' each. A product with three SKUs therefore produces three calls that differ only
                ' in their SKU fields.
                For Each vSKU As GetProductDetail_ResponseParam.ProductDetail_Sku In vProductDetailResponse.data.skus
                    ' Each @Name#x placeholder in this script has a SetParameter call with the
                    ' same name below. A placeholder added or renamed here needs its matching call
                    ' changed too.
                    Dim vCmd As New SymeTra("EXEC dbo.pfMarketplaceTikTokProductAddNewUpdateExists @AcTikTokStoreID#s, @AcCompanyID#s, @AcStockID#s, @AcStockUOMID#s, @TT_ProductID#n, @TT_ProductName#s, @TT_ProductStatus#n, @TT_Brand_ID#n, @TT_Brand_Name#s, @TT_Brand_Status#n, @TT_CreateTime#t, @TT_Description#s, @TT_IsCODOpen#s, @TT_PackageHeight#n, @TT_PackageLength#n, @TT_PackageWeight#n, @TT_PackageWidth#n, @TT_SKU_ID#n, @TT_SKU_Price_Currency#s, @TT_SKU_Price_OriginalPrice#n, @TT_SKU_SellerSKU#s, @TT_SKU_StockInfo_AvailableStock#n, @TT_SKU_StockInfo_WarehouseID#n, @TT_UpdateTime#t, @JSONResult#s, @AcUserID#s")
                    vCmd.SetParameter("AcTikTokStoreID", paramStoreID, True)
                    vCmd.SetParameter("AcCompanyID", paramCompanyID, True)
                    ' Stock and unit IDs are always sent as empty strings from this method.
                    vCmd.SetParameter("AcStockID", String.Empty, True)
                    vCmd.SetParameter("AcStockUOMID", String.Empty, True)
                    vCmd.SetParameter("TT_ProductID", vProduct.product_id)
                    vCmd.SetParameter("TT_ProductName", vProduct.product_name, True)
                    vCmd.SetParameter("TT_ProductStatus", vProduct.product_status)
                    ' A missing brand is sent as ID 0, an empty name and status 0, so the row is
                    ' still written.
                    If vProduct.brand IsNot Nothing Then
                        vCmd.SetParameter("TT_Brand_ID", vProduct.brand.id)
                        vCmd.SetParameter("TT_Brand_Name", vProduct.brand.name, True)
                        vCmd.SetParameter("TT_Brand_Status", vProduct.brand.status)
                    Else
                        vCmd.SetParameter("TT_Brand_ID", 0)
                        vCmd.SetParameter("TT_Brand_Name", String.Empty, True)
                        vCmd.SetParameter("TT_Brand_Status", 0)
                    End If
                    Dim vCreateTime As New DateTime(1970, 1, 1)
                    ' create_time is read as milliseconds since the Unix epoch and converted to
                    ' the machine's local zone. For example, 86400000 is midnight UTC one day
                    ' after the epoch, which becomes 08:00 that day on a UTC+8 machine.
                    Dim dateTimeOffset2 As DateTimeOffset = DateTimeOffset.FromUnixTimeMilliseconds(vProduct.create_time)
                    vCreateTime = dateTimeOffset2.LocalDateTime
                    vCmd.SetParameter("TT_CreateTime", vCreateTime)
                    ' Tags are stripped first, then any character that is neither word nor
                    ' whitespace, then anything outside ASCII letters, digits and whitespace. For
                    ' example, "<p>Café & Tea!</p>" becomes "Café  Tea" after the second pass and
                    ' "Caf  Tea" after the third. A Nothing description makes Regex.Replace throw
                    ' ArgumentNullException.
                    Dim vDescriptionPlain As String = System.Text.RegularExpressions.Regex.Replace(vProduct.description, "<[^>]+>", String.Empty)
                    vDescriptionPlain = System.Text.RegularExpressions.Regex.Replace(vDescriptionPlain, "[^\w\s]", String.Empty).Trim()
                    vDescriptionPlain = System.Text.RegularExpressions.Regex.Replace(vDescriptionPlain, "[^A-Za-z0-9\s]", String.Empty).Trim()
                    vCmd.SetParameter("TT_Description", vDescriptionPlain, True)
                    ' The boolean is_cod_open is stored as the text flag Y or N.
                    If vProduct.is_cod_open = True Then
                        vCmd.SetParameter("TT_IsCODOpen", "Y", True)
                    Else
                        vCmd.SetParameter("TT_IsCODOpen", "N", True)
                    End If
                    vCmd.SetParameter("TT_PackageHeight", vProduct.package_height)
                    vCmd.SetParameter("TT_PackageLength", vProduct.package_length)
                    vCmd.SetParameter("TT_PackageWeight", vProduct.package_weight)
                    vCmd.SetParameter("TT_PackageWidth", vProduct.package_width)
                    vCmd.SetParameter("TT_SKU_ID", vSKU.id)
                    ' A missing price sends an empty currency and a price of 0.
                    If vSKU.price IsNot Nothing Then
                        vCmd.SetParameter("TT_SKU_Price_Currency", vSKU.price.currency, True)
                        vCmd.SetParameter("TT_SKU_Price_OriginalPrice", vSKU.price.original_price)
                    Else
                        vCmd.SetParameter("TT_SKU_Price_Currency", String.Empty, True)
                        vCmd.SetParameter("TT_SKU_Price_OriginalPrice", 0)
                    End If
                    vCmd.SetParameter("TT_SKU_SellerSKU", vSKU.seller_sku, True)
                    For Each vStockInfo As GetProductDetail_ResponseParam.ProductDetail_Stock_Infos In vSKU.stock_infos
                        vCmd.SetParameter("TT_SKU_StockInfo_AvailableStock", vStockInfo.available_stock)
                        vCmd.SetParameter("TT_SKU_StockInfo_WarehouseID", vStockInfo.warehouse_id)
                    Next
                    Dim vUpdateTime As New DateTime(1970, 1, 1)
                    ' update_time uses the same millisecond-to-local conversion as create_time.
                    dateTimeOffset2 = DateTimeOffset.FromUnixTimeMilliseconds(vProduct.update_time)
                    vUpdateTime = dateTimeOffset2.LocalDateTime
                    vCmd.SetParameter("TT_UpdateTime", vUpdateTime)
                    vCmd.SetParameter("JSONResult", vJSON, True)
                    ' Rows are stamped with the fixed user name SMART.
                    vCmd.SetParameter("AcUserID", "SMART", True)

                    ' The generated script runs as plain text on the caller's connection, which
                    ' must already be open. No transaction is started here, and the timeout of 600
                    ' seconds allows ten minutes per SKU call.
                    Dim vSqlCmd As New SqlCommand(vCmd.GenerateScript(False), paramConnection)
                    vSqlCmd.CommandType = CommandType.Text
                    vSqlCmd.CommandTimeout = 600
                    vSqlCmd.ExecuteNonQuery()
                Next
                vProduct = Nothing
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Returns every order-list page for whole days, from paramDateFrom's day through paramDateTo's
    ''' day, using the manager given at construction. Pages come back in the order received; order
    ''' details are not fetched here.
    ''' </summary>
    Public Function DownloadOrderbyDate(ByVal paramDateFrom As DateTime, ByVal paramDateTo As DateTime) As List(Of GetOrderList_ResponseParam)
        ' Up to 50 orders are requested per page.
        Dim vPageSize As Integer = 50
        Dim vLastCursor As String = String.Empty
        ' The start drops its time of day and the end is set to 23:59:59, so a range from 14:30 on
        ' one day to 09:00 on a later day covers both days fully. The new values have Unspecified
        ' Kind, so ToUniversalTime below treats them as local time.
        Dim vDateFrom As DateTime = New DateTime(paramDateFrom.Year, paramDateFrom.Month, paramDateFrom.Day)
        Dim vDateTo As DateTime = New DateTime(paramDateTo.Year, paramDateTo.Month, paramDateTo.Day, 23, 59, 59)

        Dim vResponseModelList As List(Of GetOrderList_ResponseParam) = New List(Of GetOrderList_ResponseParam)
        Dim vContinue As Boolean = True

        Try
            Dim vRequestParam As New GetOrderList_RequestParam
            With vRequestParam
                ' The local wall-clock values are converted to UTC before counting from the epoch.
                ' For example, a start of 1970-01-02 00:00 on a UTC machine gives
                ' 86400. This filter is in seconds, while the order detail times below are read as
                ' milliseconds.
                .create_time_from = CLng((vDateFrom.ToUniversalTime() - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
                .create_time_to = CLng((vDateTo.ToUniversalTime() - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
            End With
            While vContinue
                ' Cursor paging starts with an empty cursor. Each page is kept before "more" is
                ' checked, so the last page is included. Any exception, such as a Nothing data,
                ' ends paging and is passed on to the caller.
                Dim vOrderListResponse As GetOrderList_ResponseParam = myTikTokManager.GetOrderList(vPageSize, vRequestParam.create_time_from, vRequestParam.create_time_to, vLastCursor)
                vResponseModelList.Add(vOrderListResponse)

                ' next_cursor is read only when more is True. The time filters stay the same on
                ' every page; only the cursor changes.
                If vOrderListResponse.data.more = True Then
                    vLastCursor = vOrderListResponse.data.next_cursor
                Else
                    vContinue = False

                    Exit While
                End If

            End While

        Catch ex As Exception
            vContinue = False
            ' The bare Throw keeps the stack trace. Pages fetched before the failure are discarded
            ' along with the list.
            Throw
        End Try


        Return vResponseModelList
    End Function

    ''' <summary>
    ''' Downloads one store's orders for whole days, then fetches each order's detail and writes a
    ''' master row and its item rows, showing progress on pbarMaster and lblProgress. Errors are
    ''' appended to paramError rather than thrown: one message if the list download fails, and one
    ''' for each order whose detail or writes fail. The company ID written comes from
    ''' paramStore.AcCompanyID.
    ''' </summary>
    Public Function DownloadAndSaveTikTokOrders(ByVal paramStore As SmartTikTokStore, ByVal paramCompanyID As String, ByVal paramOrderDateFrom As DateTime, ByVal paramOrderDateTo As DateTime, ByVal paramError As Text.StringBuilder, ByVal paramConnection As SqlConnection) As Boolean
        Dim vResult As Boolean = True
        Dim vStore As SmartTikTokStore = paramStore
        ' A new manager and helper are built for this store and connection, so myTikTokManager is
        ' not used here. The helper serves only the list download.
        Dim vTikTokManager As New SmartTikTokManager(vStore, paramConnection)
        Dim vThis As New SmartTikTokHelper(vTikTokManager)

        Dim vList As List(Of GetOrderList_ResponseParam) = New List(Of GetOrderList_ResponseParam)
        Try
            ' If listing fails, the error is recorded and vList stays empty, so the loops below do
            ' nothing and the bar's Maximum becomes 0.
            vList = vThis.DownloadOrderbyDate(paramOrderDateFrom, paramOrderDateTo)
        Catch ex As Exception
            paramError.AppendLine($"Error downloading orders from TikTok.{vbCrLf}{vbCrLf}{ex.Message}")
        End Try
        ' A first pass totals the orders across all pages so the bar's Maximum is known before any
        ' detail request. Pages whose data or order_list is Nothing count as 0.
        Dim vMaxCount As Integer = 0
        Dim vCount As Integer = 0
        For Each vResponse As GetOrderList_ResponseParam In vList
            If vResponse.data IsNot Nothing AndAlso vResponse.data.order_list IsNot Nothing Then
                vMaxCount = vMaxCount + vResponse.data.order_list.Count
            End If
        Next
        pbarMaster.Properties.Maximum = vMaxCount

        For Each vResponse As GetOrderList_ResponseParam In vList
            If vResponse.data IsNot Nothing AndAlso vResponse.data.order_list IsNot Nothing Then
                For Each vOrder As GetOrderList_ResponseParam.OrderList In vResponse.data.order_list
                    ' Each order is fetched on its own; the ID list holds only this order's ID, as
                    ' text.
                    Dim vOrderID As Long = vOrder.order_id
                    Dim vOrderIDList As List(Of String) = New List(Of String)
                    vOrderIDList.Add(vOrderID.ToString())
                    Dim vOrderDetailResponse As New GetOrderDetail_ResponseParam
                    Dim vJSON As String = String.Empty

                    ' vCount rises before the request, so the label shows, for example, 3/40 while
                    ' the third order is being fetched.
                    vCount = vCount + 1
                    lblProgress.Text = $"Downloading from TikTok [{vStore.AcTikTokStoreDesc}] [{vCount.ToString()}/{vMaxCount.ToString()}]..."
                    pbarMaster.Position = vCount
                    ' DoEvents lets the form repaint the label and bar while this loop runs. It
                    ' also processes other pending UI messages, so user actions can be handled in
                    ' the middle of the download.
                    Application.DoEvents()
                    Try
                        vOrderDetailResponse = vTikTokManager.GetOrderDetail(vOrderIDList)
                        ' The raw response JSON is kept with the master row, or an empty string
                        ' when debug info is Nothing.
                        If vTikTokManager.RequestDebugInfo IsNot Nothing Then
                            vJSON = vTikTokManager.RequestDebugInfo.LastResponseJson
                        End If
                        ' data itself is not checked here. A Nothing data or order_list throws
                        ' inside the Try and is reported as a detail error for this order.
                        If vOrderDetailResponse IsNot Nothing Then
                            For Each vOrderHeader In vOrderDetailResponse.data.order_list
                                ' A new GUID per header links the master row to its item rows
                                ' through AcTikTokOrderMID. A fresh value is generated on every
                                ' run, even for an order fetched before.
                                Dim vNewGuid As Guid = Guid.NewGuid()
                                Dim vAcTikTokOrderMID As String = vNewGuid.ToString()
                                Dim vCmd As New SymeTra("EXEC dbo.pfims51560AcTikTokOrderMAddNewUpdateExists @AcTikTokOrderMID#s, @AcTikTokStoreID#s, @AcCompanyID#s, @TT_OrderID#n, @TT_BuyerMessage#s, @TT_BuyerUID#n, @TT_CancelOrderSLA#t, @TT_CancelReason#s, @TT_CancelUser#s, @TT_CODRiskType#n, @TT_CreateTime#t, @TT_DeliveryOption#s, @TT_DeliveryOptionDescription#s, @TT_DeliveryOptionID#n, @TT_DeliveryOptionType#n, @TT_ExtStatus#n, @TT_FulfillmentType#n, @TT_IsCOD#s, @TT_OrderStatus#n, @TT_PaymentInfo_Currency#s, @TT_PaymentInfo_OriginalShippingFee#n, @TT_PaymentInfo_OriginalTotalProductPrice#n, @TT_PaymentInfo_PlatformDiscount#n, @TT_PaymentInfo_SellerDiscount#n, @TT_PaymentInfo_ShippingFee#n, @TT_PaymentInfo_ShippingFeePlatformDiscount#n, @TT_PaymentInfo_ShippingFeeSellerDiscount#n, @TT_PaymentInfo_SubTotal#n, @TT_PaymentInfo_Taxes#n, @TT_PaymentInfo_TotalAmount#n, @TT_PaymentMethod#s, @TT_PaymentMethodName#s, @TT_PaymentMethodType#n, @TT_ReceiverAddressUpdated#s, @TT_RecipientAddress_AddressDetail#s, @TT_RecipientAddress_AddressLineList#s, @TT_RecipientAddress_City#s, @TT_RecipientAddress_District#s, @TT_RecipientAddress_FullAddress#s, @TT_RecipientAddress_Name#s, @TT_RecipientAddress_Phone#s, @TT_RecipientAddress_Region#s, @TT_RecipientAddress_RegionCode#s, @TT_RecipientAddress_State#s, @TT_RecipientAddress_Town#s, @TT_RecipientAddress_ZipCode#s, @TT_RTSSLA#t, @TT_ShippingProvider#s, @TT_ShippingProviderID#n, @TT_TrackingNumber#s, @TT_TTSSLA#t, @TT_UpdateTime#t, @TT_WarehouseID#n, @OrderDate#d, @JSONResult#s, @UserID#s")
                                With vCmd
                                    .SetParameter("AcTikTokOrderMID", vAcTikTokOrderMID, True)
                                    .SetParameter("AcTikTokStoreID", vStore.AcTikTokStoreID, True)
                                    .SetParameter("AcCompanyID", vStore.AcCompanyID, True)
                                    ' TT_OrderID comes from the list entry, not from the detail
                                    ' header.
                                    .SetParameter("TT_OrderID", vOrderID)
                                    .SetParameter("TT_BuyerMessage", vOrderHeader.buyer_message, True)
                                    .SetParameter("TT_BuyerUID", vOrderHeader.buyer_uid, True)

                                    Dim vCancelOrderSLA As New DateTime(1970, 1, 1)
                                    ' Each SLA and time field is milliseconds since the Unix epoch
                                    ' converted to local time. A value of 0 gives the epoch in
                                    ' local time, for example 08:00 on the epoch day on a UTC+8
                                    ' machine.
                                    Dim dateTimeOffset2 As DateTimeOffset = DateTimeOffset.FromUnixTimeMilliseconds(vOrderHeader.cancel_order_sla)
                                    vCancelOrderSLA = dateTimeOffset2.LocalDateTime
                                    .SetParameter("TT_CancelOrderSLA", vCancelOrderSLA)
                                    .SetParameter("TT_CancelReason", vOrderHeader.cancel_reason, True)
                                    .SetParameter("TT_CancelUser", vOrderHeader.cancel_user, True)
                                    .SetParameter("TT_CODRiskType", vOrderHeader.cod_risk_type)

                                    Dim vCreateTime As New DateTime(1970, 1, 1)
                                    dateTimeOffset2 = DateTimeOffset.FromUnixTimeMilliseconds(vOrderHeader.create_time)
                                    vCreateTime = dateTimeOffset2.LocalDateTime
                                    .SetParameter("TT_CreateTime", vCreateTime)

                                    .SetParameter("TT_DeliveryOption", vOrderHeader.delivery_option, True)
                                    .SetParameter("TT_DeliveryOptionDescription", vOrderHeader.delivery_option_description, True)
                                    .SetParameter("TT_DeliveryOptionID", vOrderHeader.delivery_option_id, True)
                                    .SetParameter("TT_DeliveryOptionType", vOrderHeader.delivery_option_type)
                                    .SetParameter("TT_ExtStatus", vOrderHeader.ext_status)
                                    .SetParameter("TT_FulfillmentType", vOrderHeader.fulfillment_type)
                                    If vOrderHeader.is_cod = True Then
                                        .SetParameter("TT_IsCOD", "Y", True)
                                    Else
                                        .SetParameter("TT_IsCOD", "N", True)
                                    End If

                                    .SetParameter("TT_OrderStatus", vOrderHeader.order_status)

                                    ' payment_info and recipient_address are used without Nothing
                                    ' checks. If either is missing, an exception ends this order
                                    ' with a message in paramError.
                                    .SetParameter("TT_PaymentInfo_Currency", vOrderHeader.payment_info.currency, True)
                                    .SetParameter("TT_PaymentInfo_OriginalShippingFee", vOrderHeader.payment_info.original_shipping_fee)
                                    .SetParameter("TT_PaymentInfo_OriginalTotalProductPrice", vOrderHeader.payment_info.original_total_product_price)
                                    .SetParameter("TT_PaymentInfo_PlatformDiscount", vOrderHeader.payment_info.platform_discount)
                                    .SetParameter("TT_PaymentInfo_SellerDiscount", vOrderHeader.payment_info.seller_discount)
                                    .SetParameter("TT_PaymentInfo_ShippingFee", vOrderHeader.payment_info.shipping_fee)
                                    .SetParameter("TT_PaymentInfo_ShippingFeePlatformDiscount", vOrderHeader.payment_info.shipping_fee_platform_discount)
                                    .SetParameter("TT_PaymentInfo_ShippingFeeSellerDiscount", vOrderHeader.payment_info.shipping_fee_seller_discount)
                                    .SetParameter("TT_PaymentInfo_SubTotal", vOrderHeader.payment_info.sub_total)
                                    .SetParameter("TT_PaymentInfo_Taxes", vOrderHeader.payment_info.taxes)
                                    .SetParameter("TT_PaymentInfo_TotalAmount", vOrderHeader.payment_info.total_amount)
                                    .SetParameter("TT_PaymentMethod", vOrderHeader.payment_method, True)
                                    .SetParameter("TT_PaymentMethodName", vOrderHeader.payment_method_name, True)
                                    .SetParameter("TT_PaymentMethodType", vOrderHeader.payment_method_type)
                                    ' Any positive receiver_address_updated gives Y; zero or a
                                    ' negative value gives N.
                                    If vOrderHeader.receiver_address_updated > 0 Then
                                        .SetParameter("TT_ReceiverAddressUpdated", "Y", True)
                                    Else
                                        .SetParameter("TT_ReceiverAddressUpdated", "N", True)
                                    End If

                                    .SetParameter("TT_RecipientAddress_AddressDetail", vOrderHeader.recipient_address.address_detail, True)

                                    ' The address lines are joined with AppendLine, so every line,
                                    ' including the last, ends with a newline. Lines A and B give
                                    ' "A", newline, "B", newline. A Nothing address_line_list
                                    ' throws and ends this order.
                                    Dim vAddressLineList As New Text.StringBuilder
                                    For Each vAddress As String In vOrderHeader.recipient_address.address_line_list
                                        vAddressLineList.AppendLine(vAddress)
                                    Next
                                    .SetParameter("TT_RecipientAddress_AddressLineList", vAddressLineList.ToString(), True)
                                    .SetParameter("TT_RecipientAddress_City", vOrderHeader.recipient_address.city, True)
                                    .SetParameter("TT_RecipientAddress_District", vOrderHeader.recipient_address.district, True)
                                    .SetParameter("TT_RecipientAddress_FullAddress", vOrderHeader.recipient_address.full_address, True)
                                    .SetParameter("TT_RecipientAddress_Name", vOrderHeader.recipient_address.name, True)
                                    .SetParameter("TT_RecipientAddress_Phone", vOrderHeader.recipient_address.phone, True)
                                    .SetParameter("TT_RecipientAddress_Region", vOrderHeader.recipient_address.region, True)
                                    .SetParameter("TT_RecipientAddress_RegionCode", vOrderHeader.recipient_address.region_code, True)
                                    .SetParameter("TT_RecipientAddress_State", vOrderHeader.recipient_address.state, True)
                                    .SetParameter("TT_RecipientAddress_Town", vOrderHeader.recipient_address.town, True)
                                    .SetParameter("TT_RecipientAddress_ZipCode", vOrderHeader.recipient_address.zipcode, True)

                                    Dim vRTSSLA As New DateTime(1970, 1, 1)
                                    dateTimeOffset2 = DateTimeOffset.FromUnixTimeMilliseconds(vOrderHeader.rts_sla)
                                    vRTSSLA = dateTimeOffset2.LocalDateTime
                                    .SetParameter("TT_RTSSLA", vRTSSLA)

                                    .SetParameter("TT_ShippingProvider", vOrderHeader.shipping_provider, True)
                                    .SetParameter("TT_ShippingProviderID", vOrderHeader.shipping_provider_id)
                                    .SetParameter("TT_TrackingNumber", vOrderHeader.tracking_number, True)

                                    Dim vTTSSLA As New DateTime(1970, 1, 1)
                                    dateTimeOffset2 = DateTimeOffset.FromUnixTimeMilliseconds(vOrderHeader.tts_sla)
                                    vTTSSLA = dateTimeOffset2.LocalDateTime
                                    .SetParameter("TT_TTSSLA", vTTSSLA)

                                    Dim vUpdateTime As New DateTime(1970, 1, 1)
                                    dateTimeOffset2 = DateTimeOffset.FromUnixTimeMilliseconds(vOrderHeader.update_time)
                                    vUpdateTime = dateTimeOffset2.LocalDateTime
                                    .SetParameter("TT_UpdateTime", vUpdateTime)

                                    .SetParameter("TT_WarehouseID", vOrderHeader.warehouse_id)
                                    ' OrderDate is the local date part of create_time. An order
                                    ' created at 23:30 UTC therefore lands on the next day on a
                                    ' UTC+8 machine.
                                    .SetParameter("OrderDate", vCreateTime.Date)
                                    .SetParameter("JSONResult", vJSON, True)
                                    .SetParameter("UserID", "SMART", True)
                                End With

                                ' The master row is written before its items. If an item write
                                ' fails, the master row and any earlier items stay written, and
                                ' the rest of that order is skipped.
                                Dim vSqlCmd As New SqlCommand(vCmd.GenerateScript(False), paramConnection)
                                vSqlCmd.CommandType = CommandType.Text
                                vSqlCmd.CommandTimeout = 600
                                vSqlCmd.ExecuteNonQuery()

                                vCmd = Nothing
                                ' Item numbers restart at 1 for each header and follow the order
                                ' of item_list.
                                Dim vOrderItemNo As Integer = 1
                                For Each vOrderItem In vOrderHeader.item_list
                                    Dim vOrderDtlCmd As New SymeTra("EXEC dbo.pfims51560AcTikTokOrderDAddNewUpdateExists @AcTikTokOrderMID#s, @AcTikTokStoreID#s, @AcCompanyID#s, @TT_OrderID#n, @ItemNo#n, @TT_ProductID#n, @TT_ProductName#s, @TT_Quantity#n, @TT_SellerSKU#s, @TT_SKUCancelReason#s, @TT_SKUCancelUser#s, @TT_SKUDisplayStatus#n, @TT_SKUExtStatus#n, @TT_SKUID#n, @TT_SKUImage#s, @TT_SKUName#s, @TT_SKUOriginalPrice#n, @TT_SKUPlatformDiscount#n, @TT_SKUPlatformDiscountTotal#n, @TT_SKUSalePrice#n, @TT_SKUSellerDiscount#n, @TT_SKUType#n, @UserID#s")
                                    vOrderDtlCmd.SetParameter("AcTikTokOrderMID", vAcTikTokOrderMID, True)
                                    vOrderDtlCmd.SetParameter("AcTikTokStoreID", vStore.AcTikTokStoreID, True)
                                    vOrderDtlCmd.SetParameter("AcCompanyID", vStore.AcCompanyID, True)
                                    vOrderDtlCmd.SetParameter("TT_OrderID", vOrderID)
                                    vOrderDtlCmd.SetParameter("ItemNo", vOrderItemNo)
                                    vOrderDtlCmd.SetParameter("TT_ProductID", vOrderItem.product_id)
                                    vOrderDtlCmd.SetParameter("TT_ProductName", vOrderItem.product_name, True)
                                    vOrderDtlCmd.SetParameter("TT_Quantity", vOrderItem.quantity)
                                    vOrderDtlCmd.SetParameter("TT_SellerSKU", vOrderItem.seller_sku, True)
                                    vOrderDtlCmd.SetParameter("TT_SKUCancelReason", vOrderItem.sku_cancel_reason, True)
                                    vOrderDtlCmd.SetParameter("TT_SKUCancelUser", vOrderItem.sku_cancel_user, True)
                                    vOrderDtlCmd.SetParameter("TT_SKUDisplayStatus", vOrderItem.sku_display_status)
                                    vOrderDtlCmd.SetParameter("TT_SKUExtStatus", vOrderItem.sku_ext_status)
                                    vOrderDtlCmd.SetParameter("TT_SKUID", vOrderItem.sku_id, True)
                                    vOrderDtlCmd.SetParameter("TT_SKUImage", vOrderItem.sku_image, True)
                                    vOrderDtlCmd.SetParameter("TT_SKUName", vOrderItem.sku_name, True)
                                    vOrderDtlCmd.SetParameter("TT_SKUOriginalPrice", vOrderItem.sku_original_price)
                                    vOrderDtlCmd.SetParameter("TT_SKUPlatformDiscount", vOrderItem.sku_platform_discount)
                                    vOrderDtlCmd.SetParameter("TT_SKUPlatformDiscountTotal", vOrderItem.sku_platform_discount_total)
                                    vOrderDtlCmd.SetParameter("TT_SKUSalePrice", vOrderItem.sku_sale_price)
                                    vOrderDtlCmd.SetParameter("TT_SKUSellerDiscount", vOrderItem.sku_seller_discount)
                                    vOrderDtlCmd.SetParameter("TT_SKUType", vOrderItem.sku_type)
                                    vOrderDtlCmd.SetParameter("UserID", "SMART", True)

                                    ' Each item runs as its own command on the same connection,
                                    ' with the same ten-minute timeout as the master row.
                                    Dim vSqlOrderDtlCmd As New SqlCommand(vOrderDtlCmd.GenerateScript(False), paramConnection)
                                    vSqlOrderDtlCmd.CommandType = CommandType.Text
                                    vSqlOrderDtlCmd.CommandTimeout = 600
                                    vSqlOrderDtlCmd.ExecuteNonQuery()

                                    vOrderItemNo = vOrderItemNo + 1
                                Next
                            Next

                        End If


                    Catch ex As Exception
                        ' The error is recorded and the loop moves on to the next order, so one
                        ' bad order does not stop the others.
                        paramError.AppendLine($"Error downloading orders details from TikTok.{vbCrLf}{vbCrLf}{ex.Message}")
                    End Try
                Next

            End If
        Next

        Return vResult
    End Function

End Class

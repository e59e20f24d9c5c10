' Pulls product and order data from TikTok through a SmartTikTokManager and writes it to SQL
' Server through stored procedure calls. Product lists are read by page number and order lists by
' cursor, and both come back as lists of raw page responses. The save methods fetch the detail for
' one product or for each order and flatten the nested response into the parameters of a SymeTra
' script. They then run the generated text on the caller's connection, with one call per SKU,
' order header or order item. The order save builds its own manager for the store it is given and
' reports progress through pbarMaster and lblProgress.
Imports System.Globalization
Imports DevExpress.XtraEditors
Imports ValbeRo.TikTok
Imports ValbeRo.TikTok.POCO

''' <summary>
''' Holds one manager for the product and order-list calls. The two constructors differ only in
''' whether the progress controls are set.
''' </summary>
Public Class SmartTikTokHelper


    ''' <summary>
    ''' DownloadAndSaveTikTokOrders sets this bar's Maximum and Position. After the one-argument
    ''' constructor it stays Nothing, and that method then fails after the order list is fetched but
    ''' before any order is saved.
    ''' </summary>
    Public Property pbarMaster As ProgressBarControl
    ''' <summary>
    ''' Shows the running count, such as Downloading from TikTok [store] [3/112]..., during the
    ''' order save. Like pbarMaster, it must be set before that method runs.
    ''' </summary>
    Public Property lblProgress As LabelControl

    ''' <summary>
    ''' Used by GetTikTokProductList, DownloadAndSaveTikTokProductByID and DownloadOrderbyDate.
    ''' DownloadAndSaveTikTokOrders does not use it and builds its own manager from the store it
    ''' receives.
    ''' </summary>
    Dim myTikTokManager As SmartTikTokManager

    Sub New(ByVal paramTikTokManager As SmartTikTokManager)
        myTikTokManager = paramTikTokManager
    End Sub

    ''' <summary>
    ''' The controls are only stored in the two properties here. They are updated later, row by row,
    ''' from DownloadAndSaveTikTokOrders.
    ''' </summary>
    Sub New(ByVal paramTikTokManager As SmartTikTokManager, ByRef paramProgressBar As ProgressBarControl, ByRef paramLabel As LabelControl)
        myTikTokManager = paramTikTokManager
        pbarMaster = paramProgressBar
        lblProgress = paramLabel
    End Sub

    ''' <summary>
    ''' Reads the product list 100 products at a time, starting at page 1, and returns each page
    ''' response that carried a products list, in page order. Paging stops at the first response
    ''' whose data.products is Nothing. For example, if pages 1 to 3 have products and page 4 has
    ''' none, three responses come back and lPageNumber ends at 4.
    ''' </summary>
    Public Function GetTikTokProductList() As List(Of GetProductList_ResponseParam)

        Dim lPageNumber As Integer = 1
        Dim lPageSize As Integer = 100
        Dim listResult As New List(Of GetProductList_ResponseParam)
        Dim bContinue As Boolean = True

        Try

            Do While bContinue = True
                Dim result As GetProductList_ResponseParam = myTikTokManager.GetProductList(lPageNumber, lPageSize)
                If Not (result.data.products Is Nothing) Then
                    listResult.Add(result)
                    lPageNumber += 1
                Else
                    bContinue = False
                End If
            Loop

        Catch ex As Exception
            ' Any failure, including a Nothing response, ends paging and is passed to the caller.
            bContinue = False
            Throw
        End Try

        Return listResult

    End Function

    ''' <summary>
    ''' Fetches one product's detail and saves one row per SKU through
    ''' dbo.pfMarketplaceTikTokProductAddNewUpdateExists on paramConnection, which must already be
    ''' open. If the result or its data is Nothing, nothing is saved and the method returns without
    ''' error.
    ''' </summary>
    Public Sub DownloadAndSaveTikTokProductByID(ByVal paramStoreID As String, ByVal paramCompanyID As String, ByVal paramProductID As String, ByVal paramConnection As SqlClient.SqlConnection)

        Dim myResult As New GetProductDetail_ResponseParam
        Dim lJSONResult As String = String.Empty

        Try

            ' A non-numeric product ID throws here. Every failure in this method is passed to the caller, and
            ' any SKUs saved before it stay saved.
            myResult = myTikTokManager.GetProductDetail(CLng(paramProductID))
            ' The raw response text is read right after the detail call, so it belongs to this
            ' product. It is stored on every SKU row, and rows get an empty string when no debug
            ' info exists.
            If Not (myTikTokManager.RequestDebugInfo Is Nothing) Then
                lJSONResult = myTikTokManager.RequestDebugInfo.LastResponseJson
            End If

            If Not (myResult Is Nothing) Then
                If Not (myResult.data Is Nothing) Then

                    With myResult.data

                        ' One row is saved per SKU, and the product-level fields are repeated on
                        ' each. If skus is Nothing, the product fails and the failure is passed to
                        ' the caller.
                        For Each oskusData In myResult.data.skus

                            ' A new script is built for each SKU, so each row starts from its own
                            ' parameter set. Each placeholder name, without its @ and suffix, is
                            ' the name SetParameter receives below, so renaming either side must
                            ' keep the two matched.
                            Dim cmd As New SymeTra("EXEC dbo.pfMarketplaceTikTokProductAddNewUpdateExists @AcTikTokStoreID#s, @AcCompanyID#s, @AcStockID#s, @AcStockUOMID#s, @TT_ProductID#n, @TT_ProductName#s, @TT_ProductStatus#n, @TT_Brand_ID#n, @TT_Brand_Name#s, @TT_Brand_Status#n, @TT_CreateTime#t, @TT_Description#s, @TT_IsCODOpen#s, @TT_PackageHeight#n, @TT_PackageLength#n, @TT_PackageWeight#n, @TT_PackageWidth#n, @TT_SKU_ID#n, @TT_SKU_Price_Currency#s, @TT_SKU_Price_OriginalPrice#n, @TT_SKU_SellerSKU#s, @TT_SKU_StockInfo_AvailableStock#n, @TT_SKU_StockInfo_WarehouseID#n, @TT_UpdateTime#t, @JSONResult#s, @AcUserID#s")
                            cmd.SetParameter("AcTikTokStoreID", paramStoreID, True)
                            cmd.SetParameter("AcCompanyID", paramCompanyID, True)

                            ' Stock and unit IDs are always sent empty from this method. No
                            ' attempt is made here to match the product to local stock.
                            cmd.SetParameter("AcStockID", String.Empty, True)
                            cmd.SetParameter("AcStockUOMID", String.Empty, True)

                            cmd.SetParameter("TT_ProductID", .product_id)
                            cmd.SetParameter("TT_ProductName", .product_name, True)
                            cmd.SetParameter("TT_ProductStatus", .product_status)

                            ' A product without a brand is still saved, with brand ID and status 0
                            ' and an empty brand name.
                            If Not (.brand Is Nothing) Then
                                cmd.SetParameter("TT_Brand_ID", .brand.id)
                                cmd.SetParameter("TT_Brand_Name", .brand.name, True)
                                cmd.SetParameter("TT_Brand_Status", .brand.status)
                            Else
                                cmd.SetParameter("TT_Brand_ID", 0)
                                cmd.SetParameter("TT_Brand_Name", String.Empty, True)
                                cmd.SetParameter("TT_Brand_Status", 0)
                            End If

                            ' create_time is in milliseconds since the Unix epoch and is stored as
                            ' this machine's local time, so the 1970 start value is always
                            ' replaced. A value of 0 gives the epoch shifted by the local offset,
                            ' for example 08:00 on that day at UTC+8. A value outside the range
                            ' DateTimeOffset accepts throws.
                            Dim ldtCreateTime As Date = New Date(1970, 1, 1)
                            Dim timestamp As DateTimeOffset = DateTimeOffset.FromUnixTimeMilliseconds(.create_time)
                            ldtCreateTime = timestamp.LocalDateTime
                            cmd.SetParameter("TT_CreateTime", ldtCreateTime)

                            ' Tags are removed first, then any character that is neither a word
                            ' character nor whitespace. A description of Nothing throws here,
                            ' because Regex.Replace does not accept Nothing.
                            Dim lDescription As String = System.Text.RegularExpressions.Regex.Replace(System.Text.RegularExpressions.Regex.Replace(.description, "<[^>]+>", String.Empty), "[^\w\s]", String.Empty).Trim
                            ' This second pass also drops word characters outside plain ASCII
                            ' letters and digits, such as accented letters and underscores.
                            ' Traced: <p>Café & Tea!</p> becomes "Café  Tea" after the line above
                            ' and "Caf  Tea" here. The inner double space stays because only the
                            ' ends are trimmed.
                            lDescription = System.Text.RegularExpressions.Regex.Replace(lDescription, "[^A-Za-z0-9\s]", String.Empty).Trim
                            cmd.SetParameter("TT_Description", lDescription, True)
                            If .is_cod_open = True Then
                                cmd.SetParameter("TT_IsCODOpen", "Y", True)
                            Else
                                cmd.SetParameter("TT_IsCODOpen", "N", True)
                            End If

                            ' Package sizes and weight are passed as received, with no unit
                            ' conversion.
                            cmd.SetParameter("TT_PackageHeight", .package_height)
                            cmd.SetParameter("TT_PackageLength", .package_length)
                            cmd.SetParameter("TT_PackageWeight", .package_weight)
                            cmd.SetParameter("TT_PackageWidth", .package_width)

                            cmd.SetParameter("TT_SKU_ID", oskusData.id)

                            ' A SKU without price info is saved with an empty currency and an
                            ' original price of 0.
                            If Not (oskusData.price Is Nothing) Then
                                cmd.SetParameter("TT_SKU_Price_Currency", oskusData.price.currency, True)
                                cmd.SetParameter("TT_SKU_Price_OriginalPrice", oskusData.price.original_price)
                            Else
                                cmd.SetParameter("TT_SKU_Price_Currency", String.Empty, True)
                                cmd.SetParameter("TT_SKU_Price_OriginalPrice", 0)
                            End If
                            cmd.SetParameter("TT_SKU_SellerSKU", oskusData.seller_sku, True)

                            ' Each entry sets the same two parameter names, and the row is written
                            ' only once per SKU after this loop. Several warehouse entries
                            ' therefore never produce several rows. When stock_infos is empty,
                            ' neither parameter is set here, and when it is Nothing the loop
                            ' throws.
                            For Each osStockInfoData In oskusData.stock_infos
                                cmd.SetParameter("TT_SKU_StockInfo_AvailableStock", osStockInfoData.available_stock)
                                cmd.SetParameter("TT_SKU_StockInfo_WarehouseID", osStockInfoData.warehouse_id)
                            Next

                            ' update_time is converted in the same way as create_time:
                            ' milliseconds to local time.
                            Dim ldtUpdateTime As Date = New Date(1970, 1, 1)
                            timestamp = DateTimeOffset.FromUnixTimeMilliseconds(.update_time)
                            ldtUpdateTime = timestamp.LocalDateTime
                            cmd.SetParameter("TT_UpdateTime", ldtUpdateTime)

                            cmd.SetParameter("JSONResult", lJSONResult, True)
                            ' Every row is attributed to the fixed user SMART.
                            cmd.SetParameter("AcUserID", "SMART", True)

                            ' The generated script text runs as a plain text command with a
                            ' 600-second timeout. This method neither opens nor closes the
                            ' connection.
                            With New SqlClient.SqlCommand(cmd.GenerateScript(False), paramConnection)
                                .CommandType = CommandType.Text
                                .CommandTimeout = 600
                                .ExecuteNonQuery()
                            End With

                        Next

                    End With

                End If
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Returns every page of the order list for orders created within the given days, 50 orders per
    ''' page. The first request goes out with an empty cursor, and next_cursor is followed until
    ''' data.more is False. The time of day on both inputs is ignored.
    ''' </summary>
    Public Function DownloadOrderbyDate(ByVal paramDateFrom As Date, ByVal paramDateTo As Date) As List(Of GetOrderList_ResponseParam)

        Dim lPageSize As Integer = 50
        Dim lCursor As String = String.Empty
        ' Truncating the start to midnight and extending the end to 23:59:59 makes the window
        ' cover whole days. A From of 14:30 and a To of 09:00 on the same date still cover that
        ' entire date.
        Dim ldtStart As New Date(paramDateFrom.Year, paramDateFrom.Month, paramDateFrom.Day)
        Dim ldtEnd As New Date(paramDateTo.Year, paramDateTo.Month, paramDateTo.Day, 23, 59, 59)

        Dim listResult As New List(Of GetOrderList_ResponseParam)
        Dim bContinue As Boolean = True

        Try

            ' The request object only holds the computed bounds. Its two fields are passed to
            ' GetOrderList on every page, so all pages share one window.
            Dim request As New GetOrderList_RequestParam
            With request
                ' The entered calendar times are read as this machine's local times and converted
                ' to Unix seconds. The window runs from 00:00:00 of the first day to 23:59:59 of
                ' the last, so a single day spans 86399 seconds. These bounds are in seconds,
                ' while the times read from the order details are in milliseconds.
                .create_time_from = New DateTimeOffset(ldtStart).ToUnixTimeSeconds()
                .create_time_to = New DateTimeOffset(ldtEnd).ToUnixTimeSeconds()
            End With

            Do While bContinue = True

                Dim result As GetOrderList_ResponseParam = myTikTokManager.GetOrderList(lPageSize, request.create_time_from, request.create_time_to, lCursor)

                ' The page is kept before its data is checked; a page with no data throws below.
                listResult.Add(result)

                ' Only data.more decides whether paging continues. The cursor from this page is
                ' sent with the next call.
                If result.data.more = True Then
                    lCursor = result.data.next_cursor
                Else
                    bContinue = False
                End If

            Loop

        Catch ex As Exception
            ' Any exception, including one from a page with no data, ends paging and is
            ' passed to the caller, so an incomplete list is never returned.
            bContinue = False
            Throw
        End Try

        Return listResult

    End Function

    ''' <summary>
    ''' Saves every order created within the given days for paramStore: one header row per order
    ''' detail and one row per item, each header linked to its items by a new GUID. A failure while
    ''' fetching the order list propagates to the caller. A failure on a single order is appended to
    ''' paramError, and the loop moves on to the next order. The result is True whenever the method
    ''' returns, so callers learn of per-order failures only from paramError. The method must run on
    ''' the UI thread, with pbarMaster, lblProgress and an open paramConnection.
    ''' </summary>
    Public Function DownloadAndSaveTikTokOrders(ByVal paramStore As SmartTikTokStore, ByVal paramCompanyID As String, ByVal paramOrderDateFrom As DateTime, ByVal paramOrderDateTo As DateTime, ByVal paramError As System.Text.StringBuilder, ByVal paramConnection As SqlClient.SqlConnection) As Boolean

        Dim bResult As Boolean = True

        Dim oStore As SmartTikTokStore = paramStore
        ' A manager for this store is created here instead of using the one this helper holds. The
        ' store and connection passed in therefore decide which shop is read.
        Dim oManager As New SmartTikTokManager(oStore, paramConnection)
        Dim oHelper As New SmartTikTokHelper(oManager)
        Dim listTikTokOrder_Response As New List(Of GetOrderList_ResponseParam)

        listTikTokOrder_Response = oHelper.DownloadOrderbyDate(paramOrderDateFrom, paramOrderDateTo)

        Dim iTotRecord As Integer = 0
        Dim iCounter As Integer = 0

        ' This first pass counts orders across all pages, so the progress bar's maximum is known
        ' before any detail is fetched. Pages or order lists that are Nothing count as zero; for
        ' example, pages of 50, 50 and 12 orders give a maximum of 112.
        For Each olOrderRes As GetOrderList_ResponseParam In listTikTokOrder_Response
            If Not (olOrderRes.data Is Nothing) Then
                If Not (olOrderRes.data.order_list Is Nothing) Then
                    iTotRecord += olOrderRes.data.order_list.Count
                End If
            End If
        Next

        pbarMaster.Properties.Maximum = iTotRecord

        For Each olOrderRes As GetOrderList_ResponseParam In listTikTokOrder_Response
            If Not (olOrderRes.data Is Nothing) Then
                If Not (olOrderRes.data.order_list Is Nothing) Then
                    For Each orderList In olOrderRes.data.order_list
                        ' The ID taken from the list, not the one in the detail, is saved as
                        ' TT_OrderID on the header and on every item row.
                        Dim lOrderID As Long = orderList.order_id

                        ' Each detail request carries a single ID, so there is one API call per
                        ' order.
                        Dim listOrderId_Request As New List(Of String)
                        listOrderId_Request.Add(lOrderID.ToString)

                        Dim orderDetail_Response As New GetOrderDetail_ResponseParam
                        Dim lJSONResult As String = String.Empty

                        ' The counter advances before the detail call, so the label shows the
                        ' order being fetched, such as [3/112] while the third is in progress. It
                        ' still advances when that order fails, so the bar reaches its maximum
                        ' either way.
                        iCounter += 1
                        lblProgress.Text = String.Format("Downloading from TikTok [{0}] [{1}/{2}]...", oStore.AcTikTokStoreDesc, iCounter.ToString, iTotRecord.ToString)
                        pbarMaster.Position = iCounter
                        ' DoEvents lets the form repaint the label and bar during this long loop.
                        ' It also processes any other pending UI input in the meantime.
                        Application.DoEvents()

                        ' The try block covers one order: any exception from the detail call or
                        ' the database writes is recorded, and the next order is tried. Rows
                        ' already written for this order stay, so a failing item can leave a
                        ' header with only some of its items.
                        Try

                            orderDetail_Response = oManager.GetOrderDetail(listOrderId_Request)
                            If Not (oManager.RequestDebugInfo Is Nothing) Then
                                lJSONResult = oManager.RequestDebugInfo.LastResponseJson
                            End If

                            If Not (orderDetail_Response Is Nothing) Then

                                ' data must be present. A response whose data is Nothing throws,
                                ' and the failure is recorded for this order.
                                For Each odoOrderDetails In orderDetail_Response.data.order_list

                                    ' A new GUID is made for each detail on every run, so the same
                                    ' order saved twice is sent with a different key each time.
                                    ' The items below reuse it to point at this header.
                                    Dim lAcTikTokOrderMID As String = Guid.NewGuid.ToString

                                    Dim cmd As New SymeTra("EXEC dbo.pfims51560AcTikTokOrderMAddNewUpdateExists @AcTikTokOrderMID#s, @AcTikTokStoreID#s, @AcCompanyID#s, @TT_OrderID#n, @TT_BuyerMessage#s, @TT_BuyerUID#n, @TT_CancelOrderSLA#t, @TT_CancelReason#s, @TT_CancelUser#s, @TT_CODRiskType#n, @TT_CreateTime#t, @TT_DeliveryOption#s, @TT_DeliveryOptionDescription#s, @TT_DeliveryOptionID#n, @TT_DeliveryOptionType#n, @TT_ExtStatus#n, @TT_FulfillmentType#n, @TT_IsCOD#s, @TT_OrderStatus#n, @TT_PaymentInfo_Currency#s, @TT_PaymentInfo_OriginalShippingFee#n, @TT_PaymentInfo_OriginalTotalProductPrice#n, @TT_PaymentInfo_PlatformDiscount#n, @TT_PaymentInfo_SellerDiscount#n, @TT_PaymentInfo_ShippingFee#n, @TT_PaymentInfo_ShippingFeePlatformDiscount#n, @TT_PaymentInfo_ShippingFeeSellerDiscount#n, @TT_PaymentInfo_SubTotal#n, @TT_PaymentInfo_Taxes#n, @TT_PaymentInfo_TotalAmount#n, @TT_PaymentInfo_ProtectionFee#n, @TT_PaymentMethod#s, @TT_PaymentMethodName#s, @TT_PaymentMethodType#n, @TT_ReceiverAddressUpdated#s, @TT_RecipientAddress_AddressDetail#s, @TT_RecipientAddress_AddressLineList#s, @TT_RecipientAddress_City#s, @TT_RecipientAddress_District#s, @TT_RecipientAddress_FullAddress#s, @TT_RecipientAddress_Name#s, @TT_RecipientAddress_Phone#s, @TT_RecipientAddress_Region#s, @TT_RecipientAddress_RegionCode#s, @TT_RecipientAddress_State#s, @TT_RecipientAddress_Town#s, @TT_RecipientAddress_ZipCode#s, @TT_RTSSLA#t, @TT_ShippingProvider#s, @TT_ShippingProviderID#n, @TT_TrackingNumber#s, @TT_TTSSLA#t, @TT_UpdateTime#t, @TT_WarehouseID#n, @OrderDate#d, @JSONResult#s, @UserID#s")
                                    With cmd
                                        .SetParameter("AcTikTokOrderMID", lAcTikTokOrderMID, True)
                                        .SetParameter("AcTikTokStoreID", oStore.AcTikTokStoreID, True)
                                        .SetParameter("AcCompanyID", oStore.AcCompanyID, True)

                                        .SetParameter("TT_OrderID", lOrderID)

                                        .SetParameter("TT_BuyerMessage", odoOrderDetails.buyer_message, True)
                                        .SetParameter("TT_BuyerUID", odoOrderDetails.buyer_uid, True)

                                        ' The SLA times, like every other timestamp in the detail,
                                        ' are milliseconds since the epoch and are stored as local
                                        ' times. A value of 0 saves the epoch in local time.
                                        Dim ldtCancelOrderSLA As Date = New Date(1970, 1, 1)
                                        Dim timestamp As DateTimeOffset = DateTimeOffset.FromUnixTimeMilliseconds(odoOrderDetails.cancel_order_sla)
                                        ldtCancelOrderSLA = timestamp.LocalDateTime
                                        .SetParameter("TT_CancelOrderSLA", ldtCancelOrderSLA)

                                        .SetParameter("TT_CancelReason", odoOrderDetails.cancel_reason, True)
                                        .SetParameter("TT_CancelUser", odoOrderDetails.cancel_user, True)
                                        .SetParameter("TT_CODRiskType", odoOrderDetails.cod_risk_type)

                                        ' The local create time is kept, because OrderDate below
                                        ' is taken from it.
                                        Dim ldtCreateTime As Date = New Date(1970, 1, 1)
                                        timestamp = DateTimeOffset.FromUnixTimeMilliseconds(odoOrderDetails.create_time)
                                        ldtCreateTime = timestamp.LocalDateTime
                                        .SetParameter("TT_CreateTime", ldtCreateTime)

                                        .SetParameter("TT_DeliveryOption", odoOrderDetails.delivery_option, True)
                                        .SetParameter("TT_DeliveryOptionDescription", odoOrderDetails.delivery_option_description, True)
                                        .SetParameter("TT_DeliveryOptionID", odoOrderDetails.delivery_option_id, True)
                                        .SetParameter("TT_DeliveryOptionType", odoOrderDetails.delivery_option_type)
                                        .SetParameter("TT_ExtStatus", odoOrderDetails.ext_status)
                                        .SetParameter("TT_FulfillmentType", odoOrderDetails.fulfillment_type)

                                        If odoOrderDetails.is_cod = True Then
                                            .SetParameter("TT_IsCOD", "Y", True)
                                        Else
                                            .SetParameter("TT_IsCOD", "N", True)
                                        End If

                                        .SetParameter("TT_OrderStatus", odoOrderDetails.order_status)

                                        ' payment_info must be present; if it is Nothing, this
                                        ' order fails and is recorded. The amount fields are
                                        ' passed on as received.
                                        .SetParameter("TT_PaymentInfo_Currency", odoOrderDetails.payment_info.currency, True)

                                        .SetParameter("TT_PaymentInfo_OriginalShippingFee", odoOrderDetails.payment_info.original_shipping_fee)
                                        .SetParameter("TT_PaymentInfo_OriginalTotalProductPrice", odoOrderDetails.payment_info.original_total_product_price)

                                        .SetParameter("TT_PaymentInfo_PlatformDiscount", odoOrderDetails.payment_info.platform_discount)
                                        .SetParameter("TT_PaymentInfo_SellerDiscount", odoOrderDetails.payment_info.seller_discount)

                                        .SetParameter("TT_PaymentInfo_ShippingFee", odoOrderDetails.payment_info.shipping_fee)
                                        .SetParameter("TT_PaymentInfo_ShippingFeePlatformDiscount", odoOrderDetails.payment_info.shipping_fee_platform_discount)
                                        .SetParameter("TT_PaymentInfo_ShippingFeeSellerDiscount", odoOrderDetails.payment_info.shipping_fee_seller_discount)

                                        .SetParameter("TT_PaymentInfo_SubTotal", odoOrderDetails.payment_info.sub_total)
                                        .SetParameter("TT_PaymentInfo_Taxes", odoOrderDetails.payment_info.taxes)
                                        .SetParameter("TT_PaymentInfo_TotalAmount", odoOrderDetails.payment_info.total_amount)

                                        ' The amounts arrive as text and are parsed with the
                                        ' invariant number format. A value that does not
                                        ' parse counts as zero here, while the raw string is still
                                        ' stored above.
                                        Dim totalAmount As Decimal
                                        If Not Decimal.TryParse(odoOrderDetails.payment_info.total_amount, NumberStyles.Number, CultureInfo.InvariantCulture, totalAmount) Then totalAmount = 0D

                                        Dim subTotal As Decimal
                                        If Not Decimal.TryParse(odoOrderDetails.payment_info.sub_total, NumberStyles.Number, CultureInfo.InvariantCulture, subTotal) Then subTotal = 0D

                                        Dim shippingFee As Decimal
                                        If Not Decimal.TryParse(odoOrderDetails.payment_info.shipping_fee, NumberStyles.Number, CultureInfo.InvariantCulture, shippingFee) Then shippingFee = 0D

                                        Dim originalTotal As Decimal
                                        If Not Decimal.TryParse(odoOrderDetails.payment_info.original_total_product_price, NumberStyles.Number, CultureInfo.InvariantCulture, originalTotal) Then originalTotal = 0D

                                        Dim sellerDiscount As Decimal
                                        If Not Decimal.TryParse(odoOrderDetails.payment_info.seller_discount, NumberStyles.Number, CultureInfo.InvariantCulture, sellerDiscount) Then sellerDiscount = 0D

                                        Dim platformDiscount As Decimal
                                        If Not Decimal.TryParse(odoOrderDetails.payment_info.platform_discount, NumberStyles.Number, CultureInfo.InvariantCulture, platformDiscount) Then platformDiscount = 0D

                                        ' This is the amount left after shipping and the
                                        ' discounted product price. For example, a total of
                                        ' 120.50, shipping of 10.00, an original price of 115.00,
                                        ' a seller discount of 3.00 and a platform discount of
                                        ' 2.00 give 120.50 - 10.00 - 110.00 = 0.50.
                                        Dim protectionFee As Decimal = totalAmount - shippingFee - (originalTotal - sellerDiscount - platformDiscount)

                                        ' A negative remainder, for example when the total is
                                        ' smaller than shipping plus the discounted price, is
                                        ' saved as 0 rather than as a negative fee.
                                        If protectionFee < 0 Then
                                            protectionFee = 0D
                                        End If

                                        ' Sent as text, so the decimal is formatted with the
                                        ' invariant culture.
                                        .SetParameter("TT_PaymentInfo_ProtectionFee", protectionFee.ToString(CultureInfo.InvariantCulture), True)

                                        .SetParameter("TT_PaymentMethod", odoOrderDetails.payment_method, True)
                                        .SetParameter("TT_PaymentMethodName", odoOrderDetails.payment_method_name, True)
                                        .SetParameter("TT_PaymentMethodType", odoOrderDetails.payment_method_type)

                                        ' Any positive value counts as updated; zero or a negative
                                        ' value gives N.
                                        If odoOrderDetails.receiver_address_updated > 0 Then
                                            .SetParameter("TT_ReceiverAddressUpdated", "Y", True)
                                        Else
                                            .SetParameter("TT_ReceiverAddressUpdated", "N", True)
                                        End If

                                        ' recipient_address must be present; if it is Nothing,
                                        ' this order fails and is recorded.
                                        .SetParameter("TT_RecipientAddress_AddressDetail", odoOrderDetails.recipient_address.address_detail, True)

                                        ' Each address line is followed by a line break, including
                                        ' the last one, so lines A and B are stored as A, break,
                                        ' B, break. A line list of Nothing throws and fails this
                                        ' order.
                                        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
                                        For Each line As String In odoOrderDetails.recipient_address.address_line_list
                                            sb.AppendLine(line)
                                        Next

                                        .SetParameter("TT_RecipientAddress_AddressLineList", sb.ToString, True)
                                        .SetParameter("TT_RecipientAddress_City", odoOrderDetails.recipient_address.city, True)
                                        .SetParameter("TT_RecipientAddress_District", odoOrderDetails.recipient_address.district, True)
                                        .SetParameter("TT_RecipientAddress_FullAddress", odoOrderDetails.recipient_address.full_address, True)
                                        .SetParameter("TT_RecipientAddress_Name", odoOrderDetails.recipient_address.name, True)
                                        .SetParameter("TT_RecipientAddress_Phone", odoOrderDetails.recipient_address.phone, True)
                                        .SetParameter("TT_RecipientAddress_Region", odoOrderDetails.recipient_address.region, True)
                                        .SetParameter("TT_RecipientAddress_RegionCode", odoOrderDetails.recipient_address.region_code, True)
                                        .SetParameter("TT_RecipientAddress_State", odoOrderDetails.recipient_address.state, True)
                                        .SetParameter("TT_RecipientAddress_Town", odoOrderDetails.recipient_address.town, True)
                                        .SetParameter("TT_RecipientAddress_ZipCode", odoOrderDetails.recipient_address.zipcode, True)

                                        ' The ready-to-ship SLA and the times below use the same
                                        ' millisecond-to-local conversion.
                                        Dim ldtRTSSLA As Date = New Date(1970, 1, 1)
                                        timestamp = DateTimeOffset.FromUnixTimeMilliseconds(odoOrderDetails.rts_sla)
                                        ldtRTSSLA = timestamp.LocalDateTime
                                        .SetParameter("TT_RTSSLA", ldtRTSSLA)

                                        .SetParameter("TT_ShippingProvider", odoOrderDetails.shipping_provider, True)
                                        .SetParameter("TT_ShippingProviderID", odoOrderDetails.shipping_provider_id)
                                        .SetParameter("TT_TrackingNumber", odoOrderDetails.tracking_number, True)

                                        Dim ldtTTSSLA As Date = New Date(1970, 1, 1)
                                        timestamp = DateTimeOffset.FromUnixTimeMilliseconds(odoOrderDetails.tts_sla)
                                        ldtTTSSLA = timestamp.LocalDateTime
                                        .SetParameter("TT_TTSSLA", ldtTTSSLA)

                                        Dim ldtUpdateTime As Date = New Date(1970, 1, 1)
                                        timestamp = DateTimeOffset.FromUnixTimeMilliseconds(odoOrderDetails.update_time)
                                        ldtUpdateTime = timestamp.LocalDateTime
                                        .SetParameter("TT_UpdateTime", ldtUpdateTime)

                                        .SetParameter("TT_WarehouseID", odoOrderDetails.warehouse_id)

                                        ' OrderDate is the local calendar date of create_time. An
                                        ' order created near midnight UTC can therefore fall on
                                        ' different days depending on this machine's time zone.
                                        .SetParameter("OrderDate", ldtCreateTime.Date)

                                        ' Only the header keeps the raw detail response; item rows
                                        ' do not carry it.
                                        .SetParameter("JSONResult", lJSONResult, True)
                                        .SetParameter("UserID", "SMART", True)

                                        ' The header is written before its items, each call
                                        ' running as text with a 600-second timeout on the
                                        ' caller's open connection.
                                        With New SqlClient.SqlCommand(cmd.GenerateScript(False), paramConnection)
                                            .CommandType = CommandType.Text
                                            .CommandTimeout = 600
                                            .ExecuteNonQuery()
                                        End With

                                    End With

                                    ' Items are numbered from 1 within each order detail, in the
                                    ' order the API lists them.
                                    Dim iItemNo As Integer = 1
                                    For Each itListData In odoOrderDetails.item_list

                                        ' Each item row repeats the header's GUID, store, company
                                        ' and order ID, so it can be joined back to its header.
                                        Dim cmdDetail As New SymeTra("EXEC dbo.pfims51560AcTikTokOrderDAddNewUpdateExists @AcTikTokOrderMID#s, @AcTikTokStoreID#s, @AcCompanyID#s, @TT_OrderID#n, @ItemNo#n, @TT_ProductID#n, @TT_ProductName#s, @TT_Quantity#n, @TT_SellerSKU#s, @TT_SKUCancelReason#s, @TT_SKUCancelUser#s, @TT_SKUDisplayStatus#n, @TT_SKUExtStatus#n, @TT_SKUID#n, @TT_SKUImage#s, @TT_SKUName#s, @TT_SKUOriginalPrice#n, @TT_SKUPlatformDiscount#n, @TT_SKUPlatformDiscountTotal#n, @TT_SKUSalePrice#n, @TT_SKUSellerDiscount#n, @TT_SKUType#n, @UserID#s")
                                        cmdDetail.SetParameter("AcTikTokOrderMID", lAcTikTokOrderMID, True)
                                        cmdDetail.SetParameter("AcTikTokStoreID", oStore.AcTikTokStoreID, True)
                                        cmdDetail.SetParameter("AcCompanyID", oStore.AcCompanyID, True)

                                        cmdDetail.SetParameter("TT_OrderID", lOrderID)

                                        cmdDetail.SetParameter("ItemNo", iItemNo)
                                        cmdDetail.SetParameter("TT_ProductID", itListData.product_id)
                                        cmdDetail.SetParameter("TT_ProductName", itListData.product_name, True)
                                        cmdDetail.SetParameter("TT_Quantity", itListData.quantity)
                                        cmdDetail.SetParameter("TT_SellerSKU", itListData.seller_sku, True)
                                        cmdDetail.SetParameter("TT_SKUCancelReason", itListData.sku_cancel_reason, True)
                                        cmdDetail.SetParameter("TT_SKUCancelUser", itListData.sku_cancel_user, True)
                                        cmdDetail.SetParameter("TT_SKUDisplayStatus", itListData.sku_display_status)
                                        cmdDetail.SetParameter("TT_SKUExtStatus", itListData.sku_ext_status)
                                        cmdDetail.SetParameter("TT_SKUID", itListData.sku_id, True)
                                        cmdDetail.SetParameter("TT_SKUImage", itListData.sku_image, True)
                                        cmdDetail.SetParameter("TT_SKUName", itListData.sku_name, True)
                                        cmdDetail.SetParameter("TT_SKUOriginalPrice", itListData.sku_original_price)
                                        cmdDetail.SetParameter("TT_SKUPlatformDiscount", itListData.sku_platform_discount)
                                        cmdDetail.SetParameter("TT_SKUPlatformDiscountTotal", itListData.sku_platform_discount_total)
                                        cmdDetail.SetParameter("TT_SKUSalePrice", itListData.sku_sale_price)
                                        cmdDetail.SetParameter("TT_SKUSellerDiscount", itListData.sku_seller_discount)
                                        cmdDetail.SetParameter("TT_SKUType", itListData.sku_type)

                                        cmdDetail.SetParameter("UserID", "SMART", True)

                                        ' Each item is written by its own call, so a failure here
                                        ' stops the remaining items of this order but keeps those
                                        ' already written.
                                        With New SqlClient.SqlCommand(cmdDetail.GenerateScript(False), paramConnection)
                                            .CommandType = CommandType.Text
                                            .CommandTimeout = 600
                                            .ExecuteNonQuery()
                                        End With

                                        iItemNo += 1
                                    Next

                                Next

                            End If
                        Catch ex As Exception
                            ' The message holds only the exception text, not the order ID, with
                            ' two line breaks separating it from the heading.
                            paramError.AppendLine(String.Format("Error downloading orders details from TikTok.{0}{0}{1}", vbCrLf, ex.Message))
                        End Try

                    Next
                End If
            End If
        Next

        ' bResult is set once, to True, and is never changed in this method.
        Return bResult

    End Function

End Class

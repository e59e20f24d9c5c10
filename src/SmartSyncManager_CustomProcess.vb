' Adds background sync steps to SmartSyncManager: turning fetched marketplace order items into
' batched SQL script text, setting an invoice-generation lock flag on one of four store tables,
' pushing stock quantities and a POS token to an OMS service, and running WMS supplier and
' customer export tasks for each active project. Both OMS routines first call
' GetOMSServiceWithValidToken, which may refresh and save tokens before it returns a service. Both
' also report problems into the shared SyncErrorLog instead of throwing. Progress text goes
' through DoAddLog into mmProcessLog when that control exists, while pbarMaster and lblProgress
' are passed on to the order-item fetch and to the WMS task managers. The WMS routines open their
' own connection, while the lock and OMS routines use the connection passed in.
Imports System.Text
Imports DevExpress.Utils
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports ValbeRo.QuavilorOMSAPI
Imports ValbeRo.QuavilorOMS
Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Fetches item details for every order ID key of sOrderIDs in one manager call, then renders
    ''' one stored-procedure EXEC script per item. The script text is appended to batchCommands in
    ''' chunks rather than executed here. batchCommands is only extended, never cleared, so callers
    ''' receive the chunks through it. The value stored under each order ID key becomes that order's
    ''' AcLazadaOrderMID.
    ''' </summary>
    Private Sub DoGetLazadaOrderItems_ByMultipleOrderID(myStore As SmartLazadaOPStore,
                                                        sOrderIDs As Dictionary(Of String, String),
                                                        sAcCompanyID As String,
                                                        ByRef batchCommands As List(Of String),
                                                        sConnection As SqlConnection)
        ' ItemCmd accumulates script text and itemCount counts the EXEC lines it holds since the
        ' last flush; both are reset together whenever a chunk is handed to batchCommands.
        Dim ItemCmd As New StringBuilder
        Dim lzpManager As New SmartLazadaOPManager(myStore)
        Dim itemCount As Integer = 0
        '01. Get MultipleOrderItems
        Dim allItems As New List(Of SmartLazadaOP_OrderAPI_GetMultipleOrderItems)
        Dim errorResponse As SmartLazadaOP_ErrorResponse = Nothing
        Dim traceCode As String = String.Empty, reqID As String = String.Empty
        Dim OrderIDs As List(Of String)

        ' Only the keys go to the API; the values stay in sOrderIDs for the link lookup inside the
        ' loop.
        OrderIDs = New List(Of String)(sOrderIDs.Keys)
        ' Commands are generated only on a True result; on False, allItems is not read and
        ' batchCommands is left exactly as the caller passed it.
        If lzpManager.GetMultipleOrdersItems(allItems, OrderIDs, errorResponse, traceCode, reqID, pbarMaster, lblProgress) Then
            '02. Generating commands for batch
            For Each item As SmartLazadaOP_OrderAPI_GetMultipleOrderItems In allItems
                For Each itemOrder As SmartLazadaOP_OrderAPI_GetMultipleOrderItems.GetMultipleOrderItemsData In item.Data
                    '02.1. Get related detail ID if any to link the Item.
                    Dim relatedOrderDetailID As String = If(sOrderIDs.ContainsKey(itemOrder.Order_ID), sOrderIDs(itemOrder.Order_ID), String.Empty)
                    '02.2. Batch the commands
                    For Each OrderItem As SmartLazadaOP_OrderAPI_OrderItem In itemOrder.Order_Items
                        ' Every @Name placeholder in this template has a SetParameter call with
                        ' the same name in the With block below, so adding a procedure column
                        ' means changing both places in step.
                        Dim lzpCommand1 As New SymeTra("EXEC pfims50860AcLazadaOrderDAddNewUpdateExists @AcLazadaOrderDID#s,@AcLazadaOrderMID#s,@AcLazadaStoreID#s,@AcCompanyID#s,@AcStockID#s,@AcStockUOMID#s,@LZD_OrderItemId#n,@LZD_OrderId#s,@LZD_ShopId#s,@LZD_Name#s,@LZD_SKU#s,@LZD_SkuID#s, @LZD_ShopSKU#s,@LZD_ShippingType#s,@LZD_ItemPrice#n,@LZD_PaidPrice#n,@LZD_Currency#s,@LZD_WalletCredits#n,@LZD_TaxAmount#n,@LZD_ShippingAmount#n,@LZD_ShippingServiceCost#n,@LZD_VoucherAmount#n,@LZD_VoucherCode#s,@LZD_Status#s,@LZD_ShipmentProvider#s,@LZD_IsDigital#n,@LZD_DigitalDeliveryInfo#s,@LZD_TrackingCode#s,@LZD_TrackingCodePre#s,@LZD_Reason#s,@LZD_ReasonDetail#s,@LZD_PurchaseOrderId#s,@LZD_PurchaseOrderNumber#s,@LZD_PackageId#s,@LZD_PromisedShippingTime#t,@LZD_ExtraAttributes#s,@LZD_ShippingProviderType#s,@LZD_CreatedAt#t,@LZD_UpdatedAt#t,@LZD_ReturnStatus#s,@LZD_ProductMainImage#s,@LZD_Variation#s,@LZD_ProductDetailUrl#s,@LZD_InvoiceNumber#s,@LZD_WarehouseCode#s,@UserID#s,@Stamp#s,@LZD_VoucherCodeSeller#s,@LZD_VoucherCodePlatform#s,@LZD_VoucherSeller#n,@LZD_VoucherPlatform#n,@LZD_VoucherSeller_Lpi#n,@LZD_VoucherPlatform_Lpi#n")

                        With lzpCommand1
                            ' A new GUID is generated for every item on every run, so
                            ' AcLazadaOrderDID does not identify the same item across runs.
                            .SetParameter("AcLazadaOrderDID", Guid.NewGuid.ToString, True)
                            .SetParameter("AcLazadaOrderMID", relatedOrderDetailID, True)
                            .SetParameter("AcLazadaStoreID", myStore.AcLazadaStoreID, True)
                            .SetParameter("AcCompanyID", sAcCompanyID, True)
                            ' Stock and UOM links are sent empty; this method does not match the
                            ' item to a stock record.
                            .SetParameter("AcStockID", String.Empty, True)
                            .SetParameter("AcStockUOMID", String.Empty, True)
                            .SetParameter("LZD_OrderItemId", OrderItem.Order_Item_ID)
                            .SetParameter("LZD_OrderId", OrderItem.Order_ID, True)
                            .SetParameter("LZD_ShopId", OrderItem.Shop_ID, True)
                            .SetParameter("LZD_Name", OrderItem.Name, True)
                            .SetParameter("LZD_SKU", OrderItem.SKU, True)
                            .SetParameter("LZD_ShopSKU", OrderItem.Shop_SKU, True)
                            .SetParameter("LZD_ShippingType", OrderItem.Shipping_Type, True)
                            .SetParameter("LZD_ItemPrice", OrderItem.Item_Price, True)
                            .SetParameter("LZD_PaidPrice", OrderItem.Paid_Price, True)
                            .SetParameter("LZD_Currency", OrderItem.Currency, True)

                            .SetParameter("LZD_SkuID", OrderItem.sku_id, True)

                            ' Amounts arrive as strings, and an empty or Nothing value is sent as
                            ' numeric 0 instead of as text. Example: Tax_Amount "" gives 0, while
                            ' "12.50" is passed through unchanged. The same rule covers the other
                            ' amounts here and the four voucher amounts further down.
                            If String.IsNullOrEmpty(OrderItem.Waller_Credits) Then
                                .SetParameter("LZD_WalletCredits", 0)
                            Else
                                .SetParameter("LZD_WalletCredits", OrderItem.Waller_Credits, True)
                            End If
                            If String.IsNullOrEmpty(OrderItem.Tax_Amount) Then
                                .SetParameter("LZD_TaxAmount", 0)
                            Else
                                .SetParameter("LZD_TaxAmount", OrderItem.Tax_Amount, True)
                            End If
                            If String.IsNullOrEmpty(OrderItem.Shipping_Amount) Then
                                .SetParameter("LZD_ShippingAmount", 0)
                            Else
                                .SetParameter("LZD_ShippingAmount", OrderItem.Shipping_Amount, True)
                            End If
                            If String.IsNullOrEmpty(OrderItem.Shipping_Service_Cost) Then
                                .SetParameter("LZD_ShippingServiceCost", 0)
                            Else
                                .SetParameter("LZD_ShippingServiceCost", OrderItem.Shipping_Service_Cost)
                            End If
                            If String.IsNullOrEmpty(OrderItem.Voucher_Amount) Then
                                .SetParameter("LZD_VoucherAmount", 0)
                            Else
                                .SetParameter("LZD_VoucherAmount", OrderItem.Voucher_Amount, True)
                            End If

                            .SetParameter("LZD_VoucherCode", OrderItem.Voucher_Code, True)
                            .SetParameter("LZD_Status", OrderItem.Status, True)
                            .SetParameter("LZD_ShipmentProvider", OrderItem.Shipment_Provider, True)
                            .SetParameter("LZD_IsDigital", OrderItem.Is_Digital)
                            .SetParameter("LZD_DigitalDeliveryInfo", OrderItem.Digital_Delivery_Info, True)
                            .SetParameter("LZD_TrackingCode", OrderItem.Tracking_Code, True)
                            .SetParameter("LZD_TrackingCodePre", OrderItem.Tracking_Code_Pre, True)
                            .SetParameter("LZD_Reason", OrderItem.Reason, True)
                            .SetParameter("LZD_ReasonDetail", OrderItem.Reason_Detail, True)
                            .SetParameter("LZD_PurchaseOrderId", OrderItem.Purchase_Order_ID, True)
                            .SetParameter("LZD_PurchaseOrderNumber", OrderItem.Purchase_Order_Number, True)
                            .SetParameter("LZD_PackageId", OrderItem.Package_ID, True)
                            ' Date.TryParse resets its output to Date.MinValue when parsing fails,
                            ' so the explicit reassignment is what makes an empty or unparsable
                            ' time fall back to SmartLib.SmartMinDate. Example:
                            ' Promised_Shipping_Time "" ends up as SmartMinDate, not
                            ' Date.MinValue.
                            Dim vPromisedShippingTime As Date = SmartLib.SmartMinDate
                            If Not Date.TryParse(OrderItem.Promised_Shipping_Time, vPromisedShippingTime) Then
                                vPromisedShippingTime = SmartLib.SmartMinDate
                            End If
                            .SetParameter("LZD_PromisedShippingTime", vPromisedShippingTime)
                            .SetParameter("LZD_ExtraAttributes", OrderItem.Extra_Attributes, True)
                            .SetParameter("LZD_ShippingProviderType", OrderItem.Shipping_Provider_Type, True)
                            ' Created and updated times follow the same parse-or-SmartMinDate
                            ' rule, so a bad timestamp never stops the item from being scripted.
                            Dim vCreatedAt As Date = SmartLib.SmartMinDate
                            If Not Date.TryParse(OrderItem.Created_At, vCreatedAt) Then
                                vCreatedAt = SmartLib.SmartMinDate
                            End If
                            Dim vUpdatedAt As Date = SmartLib.SmartMinDate
                            If Not Date.TryParse(OrderItem.Updated_At, vUpdatedAt) Then
                                vUpdatedAt = SmartLib.SmartMinDate
                            End If
                            .SetParameter("LZD_CreatedAt", vCreatedAt)
                            .SetParameter("LZD_UpdatedAt", vUpdatedAt)
                            .SetParameter("LZD_ReturnStatus", OrderItem.Return_Status, True)
                            .SetParameter("LZD_ProductMainImage", OrderItem.Product_Main_Image, True)
                            .SetParameter("LZD_Variation", OrderItem.Variation, True)
                            .SetParameter("LZD_ProductDetailUrl", OrderItem.Product_Detail_URL, True)
                            .SetParameter("LZD_InvoiceNumber", OrderItem.Invoice_Number, True)
                            .SetParameter("LZD_WarehouseCode", OrderItem.Warehouse_Code, True)
                            ' Every row written by this sync carries the fixed user "SMART" and a
                            ' Stamp of 0.
                            .SetParameter("UserID", "SMART", True)
                            .SetParameter("Stamp", 0)
                            '2024-09-23
                            .SetParameter("LZD_VoucherCodeSeller", OrderItem.voucher_code_seller, True)
                            .SetParameter("LZD_VoucherCodePlatform", OrderItem.voucher_code_platform, True)

                            If String.IsNullOrEmpty(OrderItem.voucher_seller) Then
                                .SetParameter("LZD_VoucherSeller", 0)
                            Else
                                .SetParameter("LZD_VoucherSeller", OrderItem.voucher_seller, True)
                            End If

                            If String.IsNullOrEmpty(OrderItem.voucher_platform) Then
                                .SetParameter("LZD_VoucherPlatform", 0)
                            Else
                                .SetParameter("LZD_VoucherPlatform", OrderItem.voucher_platform, True)
                            End If

                            If String.IsNullOrEmpty(OrderItem.voucher_seller_lpi) Then
                                .SetParameter("LZD_VoucherSeller_Lpi", 0)
                            Else
                                .SetParameter("LZD_VoucherSeller_Lpi", OrderItem.voucher_seller_lpi, True)
                            End If

                            If String.IsNullOrEmpty(OrderItem.voucher_platform_lpi) Then
                                .SetParameter("LZD_VoucherPlatform_Lpi", 0)
                            Else
                                .SetParameter("LZD_VoucherPlatform_Lpi", OrderItem.voucher_platform_lpi, True)
                            End If

                        End With
                        ' Each item adds one script line to the current chunk and counts toward
                        ' its size.
                        ItemCmd.AppendLine(lzpCommand1.GenerateScript(False))
                        itemCount += 1
                    Next
                    ' The size is checked only after an order's whole item list, so an order's
                    ' commands are never split across chunks, and a chunk can exceed 50. Example:
                    ' orders with 30 and 25 items leave 30 (no flush) and then 55, which is
                    ' flushed as a single chunk of 55 lines.
                    If itemCount >= 50 Then
                        batchCommands.Add(ItemCmd.ToString)
                        ItemCmd.Clear()
                        itemCount = 0
                    End If
                Next
                ' Any remainder is flushed after each response element, so chunks never span
                ' elements. Example: 55 lines flushed mid-element plus 12 left at its end gives
                ' two entries. Resetting itemCount starts the next element's count at zero.
                If ItemCmd.Length > 0 Then
                    batchCommands.Add(ItemCmd.ToString)
                    ItemCmd.Clear()
                    itemCount = 0
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets IsLockGenerateCusInvoice to paramLock on the store row matching paramStoreID and
    ''' paramCompanyID. The table and key column are chosen by comparing the marketplace name after
    ''' ToUpper, so "lazada" and "LAZADA" match alike. The names "LAZADA", "SHOPEE", "CALTEVAN" and
    ''' "O2OECOM" are recognised, and any other value runs no command. paramMarketplace must not be
    ''' Nothing, and myConnection must already be open because ExecuteNonQuery is called on it
    ''' directly.
    ''' </summary>
    Private Sub DoLockGenerateInvoice(paramMarketplace As String, paramLock As String, paramStoreID As String, paramCompanyID As String, myConnection As SqlClient.SqlConnection)
        Dim SQL As String
        Dim sParam1, sParam2, sParam3 As String


        ' The branches differ only in table name and key column, and the three values bind the
        ' same way in each, so another marketplace needs one more branch of the same shape.
        If paramMarketplace.ToUpper = "LAZADA" Then
            SQL = "UPDATE AcLazadaStore SET IsLockGenerateCusInvoice = @IsLockGenerateCusInvoice WHERE AcLazadaStoreID = @AcLazadaStoreID AND AcCompanyID = @AcCompanyID"
            Dim x As New SqlCommand(SQL, myConnection)
            x.CommandType = CommandType.Text
            ' The 600-second timeout applies to each single-row update.
            x.CommandTimeout = 600
            With x.Parameters

                sParam1 = paramLock
                sParam2 = paramStoreID
                sParam3 = paramCompanyID

                .AddWithValue("@IsLockGenerateCusInvoice", sParam1)
                .AddWithValue("@AcLazadaStoreID", sParam2)
                .AddWithValue("@AcCompanyID", sParam3)

                ' When no row matches the store and company, ExecuteNonQuery affects zero rows and
                ' raises no error, so the caller cannot tell a missing store from a successful
                ' lock.
                x.ExecuteNonQuery()
            End With
        ElseIf paramMarketplace.ToUpper = "SHOPEE" Then
            SQL = "UPDATE AcShopeeStore SET IsLockGenerateCusInvoice = @IsLockGenerateCusInvoice WHERE AcShopeeStoreID = @AcShopeeStoreID AND AcCompanyID = @AcCompanyID"
            Dim x As New SqlCommand(SQL, myConnection)
            x.CommandType = CommandType.Text
            x.CommandTimeout = 600
            With x.Parameters

                sParam1 = paramLock
                sParam2 = paramStoreID
                sParam3 = paramCompanyID

                .AddWithValue("@IsLockGenerateCusInvoice", sParam1)
                .AddWithValue("@AcShopeeStoreID", sParam2)
                .AddWithValue("@AcCompanyID", sParam3)

                x.ExecuteNonQuery()
            End With
        ElseIf paramMarketplace.ToUpper = "CALTEVAN" Then
            SQL = "UPDATE AcCalteVanStore SET IsLockGenerateCusInvoice = @IsLockGenerateCusInvoice WHERE AcCalteVanStoreID = @AcCalteVanStoreID AND AcCompanyID = @AcCompanyID"
            Dim x As New SqlCommand(SQL, myConnection)
            x.CommandType = CommandType.Text
            x.CommandTimeout = 600
            With x.Parameters

                sParam1 = paramLock
                sParam2 = paramStoreID
                sParam3 = paramCompanyID

                .AddWithValue("@IsLockGenerateCusInvoice", sParam1)
                .AddWithValue("@AcCalteVanStoreID", sParam2)
                .AddWithValue("@AcCompanyID", sParam3)

                x.ExecuteNonQuery()
            End With
        ElseIf paramMarketplace.ToUpper = "O2OECOM" Then
            SQL = "UPDATE AcO2OEcomStore SET IsLockGenerateCusInvoice = @IsLockGenerateCusInvoice WHERE AcO2OEcomStoreID = @AcO2OEcomStoreID AND AcCompanyID = @AcCompanyID"
            Dim x As New SqlCommand(SQL, myConnection)
            x.CommandType = CommandType.Text
            x.CommandTimeout = 600
            With x.Parameters

                sParam1 = paramLock
                sParam2 = paramStoreID
                sParam3 = paramCompanyID

                .AddWithValue("@IsLockGenerateCusInvoice", sParam1)
                .AddWithValue("@AcO2OEcomStoreID", sParam2)
                .AddWithValue("@AcCompanyID", sParam3)

                x.ExecuteNonQuery()
            End With
        End If

    End Sub


    ''' <summary>
    ''' Sends the quantities of all stocks from QuavilorStockHelper in one call, after making sure
    ''' the token is current. Failures are written to SyncErrorLog and never thrown.
    ''' </summary>
    Public Sub DoProcess_QUAVILOR_OMS_SH_SEND_QUANTITY(myConnection As SqlClient.SqlConnection)
        Dim curConn As SqlClient.SqlConnection = myConnection


        Try

            ' The container is fetched before the call so that its message_id can be logged after
            ' SendQuavilorStockQuantity returns.
            Dim quavilorContainer = QuavilorOMS_WebRequestInfo_Container.GetInstance()

            ' The token check runs before any stock is read; if the refresh throws, the send is
            ' skipped and the general catch logs the exception.
            Dim oms As SmartQuavilorOMSService = GetOMSServiceWithValidToken(curConn, quavilorContainer)


            Dim quavilorStockHelper As New QuavilorStockHelper(curConn)
            ' All stocks go out in a single call, as many as GetQuavilorStockList returns.
            Dim allStocks As QuavilorOMS.IQuavilorOMSStock() = quavilorStockHelper.GetQuavilorStockList()
            oms.SendQuavilorStockQuantity(allStocks)
            DoAddLog($"SendQuavilorStockQuantity messageID sent:{quavilorContainer.message_id}")
        Catch exAgg As AggregateException
            exAgg.Flatten.Handle(Function(ex)

                                     ' For API web exceptions, the request and response details
                                     ' held by the container are appended after the message, so
                                     ' the log shows what was sent and what came back.
                                     If TypeOf ex Is QuavilorOMSAPI.QuavilorOMSAPI_WebException Then
                                         Dim quavilorAPIEx As QuavilorOMSAPI.QuavilorOMSAPI_WebException = CType(ex, QuavilorOMSAPI.QuavilorOMSAPI_WebException)

                                         SyncErrorLog.AppendLine(quavilorAPIEx.Message)

                                         Dim quavilorContainer = QuavilorOMS_WebRequestInfo_Container.GetInstance()

                                         SyncErrorLog.AppendLine(quavilorContainer.RequestMessageInfo.ToString)
                                         SyncErrorLog.AppendLine(quavilorContainer.RequestBody.ToString)
                                         SyncErrorLog.AppendLine(quavilorContainer.ResponseMessageInfo.ToString)
                                         SyncErrorLog.AppendLine(quavilorContainer.ResponseBody)
                                     Else
                                         SyncErrorLog.AppendLine(ex.ToString)
                                     End If

                                     Return True
                                 End Function)
        Catch ex As Exception
            ' Any other exception, including the token-refresh failure thrown by
            ' GetOMSServiceWithValidToken, is logged with its full text.
            SyncErrorLog.AppendLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Sends the Galsaro API token of the configured user to the OMS. Failures are logged, never
    ''' thrown.
    ''' </summary>
    Public Sub DoProcess_QUAVILOR_OMS_RECEIVE_POS_TOKEN(myConnection As SqlClient.SqlConnection)
        Dim curConn As SqlClient.SqlConnection = myConnection

        Try

            ' Fetched up front so that both the success and the failure messages can quote
            ' message_id.
            Dim quavilorContainer = QuavilorOMS_WebRequestInfo_Container.GetInstance()

            Dim oms As SmartQuavilorOMSService = GetOMSServiceWithValidToken(curConn, quavilorContainer)


            ' The setting is read again here for the username, separately from the read inside
            ' GetOMSServiceWithValidToken.
            Dim quavilorSetting As QuavilorOMS.AcQuavilorOMSStoreSetting = QuavilorOMS.AcQuavilorOMSStoreSetting.GetSettingFromDatabase(curConn)
            Dim galsaroUsername As String = quavilorSetting.GalsaroWebAPIUsername

            ' A blank or whitespace username aborts before any token lookup or send. The reason
            ' goes to SyncErrorLog, while the process log shows only "Process Aborted.".
            If String.IsNullOrWhiteSpace(galsaroUsername) Then
                Dim msgMissingUsername As String = $"Galsaro Web API Username is missing. Please ensure the correct Username is set in OMS Setting."
                SyncErrorLog.AppendLine(msgMissingUsername)
                DoAddLog($"Process Aborted.")
                Return
            End If

            Dim apiTokenHelper As New GalsaroAPITokenHelper(curConn)
            Dim apiToken As String = apiTokenHelper.GetGalsaroAPITokenByUsername(galsaroUsername)

            ' The same abort applies when no token is found for that username, so ReceivePOSToken
            ' is never called with an empty token.
            If String.IsNullOrWhiteSpace(apiToken) Then
                Dim msgMissingToken As String = $"Galsaro API Token is missing. Please ensure the correct Username is set in OMS Setting."
                SyncErrorLog.AppendLine(msgMissingToken)
                DoAddLog($"Process Aborted.")
                Return
            End If


            ' IsRequestSuccess decides the outcome. A rejected request is not thrown but logged
            ' with the response body taken from the container.
            Dim resp = oms.ReceivePOSToken(apiToken)

            If resp.IsRequestSuccess Then
                DoAddLog($"OMS Received new Token. messageID sent:{quavilorContainer.message_id}")
            Else
                Dim strLog As String
                strLog = $"OMS Failed to receive new Token. messageID sent:{quavilorContainer.message_id}. {vbCrLf}Error Response body: {quavilorContainer.ResponseBody}"
                SyncErrorLog.AppendLine(strLog)
            End If
        Catch exAgg As AggregateException
            exAgg.Flatten.Handle(Function(ex)

                                     If TypeOf ex Is QuavilorOMSAPI.QuavilorOMSAPI_WebException Then
                                         Dim quavilorAPIEx As QuavilorOMSAPI.QuavilorOMSAPI_WebException = CType(ex, QuavilorOMSAPI.QuavilorOMSAPI_WebException)

                                         ' This marker line sets these entries apart from the
                                         ' quantity send's entries in the shared SyncErrorLog; the
                                         ' full exception text is logged here rather than only its
                                         ' message.
                                         SyncErrorLog.AppendLine("QUAVILOR_OMS_RECEIVE_POS_TOKEN")
                                         SyncErrorLog.AppendLine(quavilorAPIEx.ToString)


                                         Dim quavilorContainer = QuavilorOMS_WebRequestInfo_Container.GetInstance()

                                         SyncErrorLog.AppendLine(quavilorContainer.RequestMessageInfo.ToString)
                                         SyncErrorLog.AppendLine(quavilorContainer.RequestBody.ToString)
                                         SyncErrorLog.AppendLine(quavilorContainer.ResponseMessageInfo.ToString)
                                         SyncErrorLog.AppendLine(quavilorContainer.ResponseBody)
                                     Else
                                         SyncErrorLog.AppendLine(ex.ToString)
                                     End If

                                     Return True
                                 End Function)
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Returns a service after making sure the stored token is younger than 30 days. When
    ''' TokenCreateDate plus 30 days is on or before today, GetAllTokens is called and the new
    ''' access and refresh tokens are saved through QuavilorOMS_DbRepo. A Nothing result raises an
    ''' Exception, which both callers catch and log. The token fetch needs a service instance, which
    ''' is why one is built before the check.
    ''' </summary>
    Private Function GetOMSServiceWithValidToken(ByVal currentConnection As SqlClient.SqlConnection, ByVal quavilorContainer As QuavilorOMS_WebRequestInfo_Container) As SmartQuavilorOMSService

        Dim quavilorSetting As QuavilorOMS.AcQuavilorOMSStoreSetting = QuavilorOMS.AcQuavilorOMSStoreSetting.GetSettingFromDatabase(currentConnection)

        Dim oms As New SmartQuavilorOMSService(currentConnection)

        ' Today.Date is midnight while DateAdd keeps any time of day. Example: a token created at
        ' 09:00 thirty days ago gives today at 09:00, which is later than today at midnight, so
        ' the refresh starts on day 31; a token stamped at midnight refreshes on day 30.
        If DateAdd(DateInterval.Day, 30, quavilorSetting.TokenCreateDate) <= Today.Date Then
            Dim result As POCO.GetAllTokens_Response = oms.GetAllTokens()
            DoAddLog($"GetAllToken message_id: {quavilorContainer.message_id}")
            If result Is Nothing Then
                Throw New Exception("Failed to get new QuavilorOMS token for send quantity, Do retry or Manually Request for token at Galsaro.")
            End If

            Dim _gettedAccessToken As String = result.access_token
            Dim _gettedRefreshToken As String = result.refresh_token

            Dim quavilorDb As New QuavilorOMS_DbRepo(currentConnection)

            quavilorDb.SaveToken(_gettedAccessToken, _gettedRefreshToken)
        End If

        ' A fresh service is built after any SaveToken, so the returned instance is created once
        ' the database holds the new tokens. When no refresh was needed, it simply replaces the
        ' first instance.
        oms = New SmartQuavilorOMSService(currentConnection)

        Return oms


    End Function
    Private Sub DoAddLog(paramLog As String)
        ' When mmProcessLog is Nothing, the null-conditional drops the message without error. Each
        ' message ends with a CRLF so entries stay one per line.
        mmProcessLog?.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbCrLf))
    End Sub

#Region "DoTask_WMSBCS_EXP_SUPPLIER"
    ''' <summary>
    ''' Runs the supplier export for each project row that the stored procedure returns for the
    ''' WMSBCS_EXP_SUPPLIER task. Returns True when every row completes, including when there are no
    ''' rows; the first failing row stops the loop and gives False. The connection opened here
    ''' serves only the lookup, because each WMSBCSTaskManager is given FAcDBConnection instead.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_SUPPLIER() As Boolean
        Dim boolResult As Boolean = False

        Dim sv_AcCompanyID As String = ""
        Dim sv_AcWMSBCSProjectMID As String = ""
        Dim sv_AcWMSBCSTaskMID As String = ""

        Dim sv_ExportDirectory As String = ""
        Dim sv_ImportDirectory As String = ""

        Dim myDataTable As New DataTable

        Dim myConnection As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            myConnection.Open()

            Dim strSQL As String

            strSQL = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using x As SqlDataAdapter = New SqlDataAdapter(strSQL, myConnection)
                x.SelectCommand.CommandType = CommandType.StoredProcedure
                x.SelectCommand.CommandTimeout = 600

                With x.SelectCommand.Parameters
                    ' The task key is the enum member's name as text, "WMSBCS_EXP_SUPPLIER".
                    .AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_SUPPLIER.ToString)
                End With
                x.Fill(myDataTable)
            End Using

            For Each myDataRow As DataRow In myDataTable.Rows
                sv_AcWMSBCSProjectMID = myDataRow.Item("AcWMSBCSProjectMID").ToString
                sv_AcWMSBCSTaskMID = myDataRow.Item("AcWMSBCSTaskMID").ToString
                sv_AcCompanyID = myDataRow.Item("AcCompanyID").ToString
                sv_ExportDirectory = myDataRow.Item("FileExportDirectory").ToString
                sv_ImportDirectory = myDataRow.Item("FileImportDirectory").ToString


                Try
                    Dim myManager As New WMSBCSTaskManager(FAcDBConnection)
                    myManager.AcCompanyID = sv_AcCompanyID
                    myManager.AcWMSBCSProjectMID = sv_AcWMSBCSProjectMID

                    ' The task manager gets this object's trigger method, progress controls and
                    ' SyncErrorLog, so its progress and errors appear in the same places.
                    myManager.MySyncTriggerMethod = MySyncTriggerMethod
                    myManager.lblProgress = lblProgress
                    myManager.pbarMaster = pbarMaster
                    myManager.SyncErrorLog = SyncErrorLog

                    myManager.SyncBy = "PROCESS MANAGER"

                    myManager.ExportPath = sv_ExportDirectory
                    myManager.ImportPath = sv_ImportDirectory
                    myManager.DoTask_EXP_SUPPLIER()
                    ' The manager's log is assigned back after the task, so this object keeps
                    ' whatever log object the manager ended with.
                    SyncErrorLog = myManager.SyncErrorLog
                    myManager = Nothing

                Catch
                    Dim strErrorMessage As String = "Failed to export to WMS"
                    SyncErrorLog.AppendLine(strErrorMessage)
                    Throw New Exception(strErrorMessage)
                End Try

            Next

            boolResult = True
        Catch ex As Exception
            ' The outer catch swallows the exception, so callers learn of a failure only through
            ' the False result and SyncErrorLog.
            boolResult = False
        Finally
            ' Finally closes the connection on every outcome, including when Open itself failed.
            myConnection.Close()
        End Try

        Return boolResult
    End Function
#End Region

#Region "DoTask_WMSBCS_EXP_CUSTOMER"
    ''' <summary>
    ''' Follows the supplier export exactly, but for rows of the WMSBCS_EXP_CUSTOMER task, and it
    ''' calls DoTask_EXP_CUSTOMER. It also returns True for zero rows and False after the first
    ''' failing project.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_CUSTOMER() As Boolean
        Dim boolResult As Boolean = False

        Dim sv_AcCompanyID As String = ""
        Dim sv_AcWMSBCSProjectMID As String = ""
        Dim sv_AcWMSBCSTaskMID As String = ""

        Dim sv_ExportDirectory As String = ""
        Dim sv_ImportDirectory As String = ""

        Dim myDataTable As New DataTable

        Dim myConnection As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            myConnection.Open()

            Dim strSQL As String

            strSQL = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using x As SqlDataAdapter = New SqlDataAdapter(strSQL, myConnection)
                x.SelectCommand.CommandType = CommandType.StoredProcedure
                x.SelectCommand.CommandTimeout = 600

                With x.SelectCommand.Parameters
                    .AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_CUSTOMER.ToString)
                End With
                x.Fill(myDataTable)
            End Using

            For Each myDataRow As DataRow In myDataTable.Rows
                sv_AcWMSBCSProjectMID = myDataRow.Item("AcWMSBCSProjectMID").ToString
                sv_AcWMSBCSTaskMID = myDataRow.Item("AcWMSBCSTaskMID").ToString
                sv_AcCompanyID = myDataRow.Item("AcCompanyID").ToString
                sv_ExportDirectory = myDataRow.Item("FileExportDirectory").ToString
                sv_ImportDirectory = myDataRow.Item("FileImportDirectory").ToString


                Try

                    Dim myManager As New WMSBCSTaskManager(FAcDBConnection)
                    myManager.AcCompanyID = sv_AcCompanyID
                    myManager.AcWMSBCSProjectMID = sv_AcWMSBCSProjectMID

                    myManager.MySyncTriggerMethod = MySyncTriggerMethod
                    myManager.lblProgress = lblProgress
                    myManager.pbarMaster = pbarMaster
                    myManager.SyncErrorLog = SyncErrorLog

                    myManager.SyncBy = "PROCESS MANAGER"

                    myManager.ExportPath = sv_ExportDirectory
                    myManager.ImportPath = sv_ImportDirectory
                    myManager.DoTask_EXP_CUSTOMER()

                    SyncErrorLog = myManager.SyncErrorLog
                    myManager = Nothing

                Catch
                    ' As in the supplier export, only this generic text is logged, and the rethrow
                    ' stops processing of the remaining projects.
                    Dim strErrorMessage As String = "Failed to export to WMS."
                    SyncErrorLog.AppendLine(strErrorMessage)
                    Throw New Exception(strErrorMessage)
                End Try

            Next

            boolResult = True
        Catch ex As Exception
            boolResult = False
        Finally
            myConnection.Close()
        End Try

        Return boolResult
    End Function
#End Region

End Class

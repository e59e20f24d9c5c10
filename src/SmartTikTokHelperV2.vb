' Pulls product and order data from the TikTok shop service through the shared manager and writes
' it to SQL Server as stored procedure calls, showing progress on a DevExpress label and progress
' bar. The listing functions page through results by feeding each response's next-page token into
' the next request. Each request gets 30 seconds, and the pages gathered so far are returned when
' a request fails or times out. The download-and-save functions work in two phases: they first
' fetch details one request at a time under a 30-second limit and keep the non-null replies, then
' they walk those replies and run one EXEC per SKU, order or grouped order line on the caller's
' connection. Fetch errors are appended to the StringBuilder passed in; the save loops have no
' Catch, so a failing EXEC ends the function with an exception.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports DevExpress.XtraBars.Docking2010.Dialogs
Imports DevExpress.XtraSpreadsheet.Commands
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Stimulsoft.Base.Serializing
Imports Stimulsoft.Base.Drawing


''' <summary>
''' Every public function shares the manager, the two controls and ProcessedOrderCount. Both
''' download-and-save functions reset that counter at their start, so two such calls running at once
''' on one instance would overwrite each other's progress counts.
''' </summary>
Public Class SmartTikTokHelperV2

    ''' <summary>
    ''' Performs every TikTok request in this class. DownloadAndSaveTikTokProductsAsync also reads
    ''' its RequestDebugInfo straight after each product fetch, so that read depends on the order in
    ''' which the fetches run.
    ''' </summary>
    Dim myTikTokManager As TikTokV2.SmartTikTokManagerV2
    ''' <summary>
    ''' Progress label. Most updates go through Invoke or BeginInvoke so that they run on the thread
    ''' that owns the control.
    ''' </summary>
    Dim lblProgress As DevExpress.XtraEditors.LabelControl
    Dim pbarMaster As DevExpress.XtraEditors.ProgressBarControl

    ''' <summary>
    ''' Count of items finished in the current phase, shown as the position on pbarMaster. It is
    ''' changed with Interlocked, but in this code it is only updated from the awaiting loop.
    ''' </summary>
    Dim ProcessedOrderCount As Integer = 0

    ''' <summary>
    ''' Stores the three references as given and checks none of them, so a missing control only
    ''' fails at its first progress update.
    ''' </summary>
    Public Sub New(paramTikTokManager As TikTokV2.SmartTikTokManagerV2, paramlblProgress As DevExpress.XtraEditors.LabelControl, parampbarMaster As DevExpress.XtraEditors.ProgressBarControl)
        myTikTokManager = paramTikTokManager
        lblProgress = paramlblProgress
        pbarMaster = parampbarMaster
    End Sub

    ''' <summary>
    ''' Returns one element per fetched page rather than a flat product list. An empty list means
    ''' the first request failed, timed out or brought back no products.
    ''' </summary>
    Public Async Function GetTikTokProductListAsync(sbError As StringBuilder) As Task(Of List(Of TikTokV2.POCO.GetProductList_ResponseParam))
        Dim myProductList As New List(Of TikTokV2.POCO.GetProductList_ResponseParam)
        Dim morea As Boolean = True
        Dim myreturnfromproductlist As TikTokV2.POCO.GetProductList_ResponseParam
        Dim page As Integer = 1
        ' Passed to GetProductList together with the page number and token. It stays at 100 for
        ' every page.
        Dim params As Integer = 100
        Dim nextpagetoken As String = Nothing
        Try
            ' Use a CancellationTokenSource to enforce a 30-second timeout
            Using cts As New Threading.CancellationTokenSource()
                ' The loop stops on a page with no products, on a missing next-page token, on any
                ' exception, or on a timeout.
                While morea
                    Try
                        ' CancelAfter reschedules the same source's timer on each pass. Each page
                        ' therefore gets 30 seconds counted from this call, not 30 seconds for the
                        ' whole listing.
                        cts.CancelAfter(TimeSpan.FromSeconds(30))
                        ' The token passed to Task.Run only stops the task from starting if
                        ' cancellation has already happened. A GetProductList call that is already
                        ' running is not interrupted when the timer fires.
                        Dim fetchTask = Task.Run(
                        Function() myTikTokManager.GetProductList(page, params, nextpagetoken, sbError),
                        cts.Token
                        )
                        ' A Task.Delay with an infinite wait finishes only when the token is
                        ' cancelled. WhenAny can therefore return something other than fetchTask
                        ' only on timeout, and the exception thrown here goes to the handler that
                        ' logs the timeout.
                        If Await Task.WhenAny(fetchTask, Task.Delay(Threading.Timeout.Infinite, cts.Token)) IsNot fetchTask Then
                            Throw New OperationCanceledException(cts.Token)
                        End If
                        ' fetchTask has already finished at this point. Awaiting it returns the
                        ' page or re-throws its exception into the general Catch below.
                        myreturnfromproductlist = Await fetchTask

                        ' A page without products ends paging even if it carries a next-page
                        ' token, and such a page is not added to the result.
                        If myreturnfromproductlist IsNot Nothing AndAlso
                         myreturnfromproductlist.data IsNot Nothing AndAlso
                         myreturnfromproductlist.data.products IsNot Nothing AndAlso
                         myreturnfromproductlist.data.products.Count > 0 Then

                            ' The whole response is kept, so callers read the products from each
                            ' element's data.products.
                            myProductList.Add(myreturnfromproductlist)

                            ' For example, a first page with a token and a second page without one
                            ' give two list elements and end the loop after the second call.
                            If Not String.IsNullOrEmpty(myreturnfromproductlist.data.next_page_token) Then
                                nextpagetoken = myreturnfromproductlist.data.next_page_token
                            Else
                                morea = False
                            End If
                        Else
                            morea = False
                        End If

                        ' Page advances only after a request that returned in time. In the timeout
                        ' message, page is therefore the number of the request that timed out.
                        page += 1

                    Catch ex As OperationCanceledException
                        ' Exit While leaves at once, and the pages already collected are still
                        ' returned at the end.
                        sbError.AppendLine($"Request timed out after 30 seconds on page {page}.")
                        Exit While
                    Catch ex As Exception
                        sbError.AppendLine($"Error fetching TikTok product list: {ex.Message}")
                        ' Any other failure on a page also ends paging, but earlier pages are
                        ' kept.
                        morea = False
                    End Try
                End While
            End Using
        Catch ex As Exception
            ' Catches failures outside the per-page Try, for example while creating or disposing
            ' the token source. The partial list is still returned.
            sbError.AppendLine($"Unexpected error fetching TikTok product list: {ex.Message}")
        End Try
        Return myProductList

    End Function

    ''' <summary>
    ''' Downloads each product's detail, then saves one row per SKU through a stored procedure on
    ''' paramConnection. That connection must already be open, because this function never opens it.
    ''' The function touches pbarMaster directly and calls Application.DoEvents, so it is meant to
    ''' start on the UI thread.
    ''' </summary>
    Public Async Function DownloadAndSaveTikTokProductsAsync(MyStore As SmartTikTokStoreV2, productIds As List(Of Long), paramConnection As SqlConnection, sbError As StringBuilder) As Task

        ' Resetting here makes the download progress count from zero even if this instance was
        ' used before.
        ProcessedOrderCount = 0
        ' Holds Task.FromResult wrappers of results that have already finished. The WhenAll below
        ' therefore only collects them, in the order the products were fetched.
        Dim myProductList As New List(Of Task(Of (String, TikTokV2.POCO.GetProductDetail_ResponseParam)))
        Dim mylist As New List(Of (String, TikTokV2.POCO.GetProductDetail_ResponseParam))
        ' Set concurrency limit
        Dim concurrencyLimit As Integer = 25
        ' Each pass takes a permit and releases it only after its own request finished or timed
        ' out, so at most one permit is held at a time. A request that timed out may still be
        ' running in the background while the next one starts.
        Dim semaphore As New Threading.SemaphoreSlim(concurrencyLimit)


        ' Maximum is the number of ids requested. Products that time out are never counted, so the
        ' bar can finish short of full in this phase.
        pbarMaster.Properties.Maximum = productIds.Count
        Application.DoEvents()

        For Each orderId In productIds
            ' Returns at once here, because the previous pass has already released its permit.
            Await semaphore.WaitAsync()
            ' The timer starts before the request task, so the 30 seconds also cover the time
            ' Task.Run takes to start it.
            Dim timeoutTask = Task.Delay(30000)
            Dim myTaskOrderDetail = Task.Run(Async Function() As Task(Of (String, TikTokV2.POCO.GetProductDetail_ResponseParam))
                                                 Try
                                                     ' Round-trips the Long id through its string form.
                                                     ' The call gets the same numeric id.
                                                     Dim myresponse = Await myTikTokManager.GetProductDetailAsync(CLng(orderId.ToString()), sbError)
                                                     ' The reply is kept with its product, as the next fetch replaces the debug info.
                                                     If myresponse IsNot Nothing Then myresponse.JSONResult = myTikTokManager.RequestDebugInfo.LastResponseJson
                                                     ' Each result is paired with the store id, but only
                                                     ' Item2 is read later. The save phase uses MyStore
                                                     ' directly.
                                                     Return (MyStore.AcTikTokStoreID, myresponse)
                                                 Catch ex As Exception
                                                     sbError.AppendLine($"Error fetching product {orderId}: {ex.Message}")
                                                     ' A failed fetch yields a Nothing detail. It is
                                                     ' logged here and dropped by the check after the
                                                     ' await.
                                                     Return (MyStore.AcTikTokStoreID, Nothing)
                                                 End Try
                                             End Function)
            ' Wait for either the request to complete or the timeout to occur
            Dim completedTask = Await Task.WhenAny(myTaskOrderDetail, timeoutTask)

            ' The timed-out task is not cancelled and its result is discarded. Its product is left
            ' out of both the save phase and the progress count.
            If completedTask Is timeoutTask Then
                sbError.AppendLine($"Request for product {orderId} timed out after 30 seconds.")
                semaphore.Release()
                Continue For
            End If
            ' Request completed within the timeout period
            Dim myorderdetail = Await myTaskOrderDetail
            ' Only replies that are not Nothing go on to the save phase, so the number of products
            ' saved can be below productIds.Count.
            If myorderdetail.Item2 IsNot Nothing Then
                myProductList.Add(Task.FromResult(myorderdetail))
            End If
            ' For example, with 10 ids of which the third times out, the label moves through 1/10
            ' and 2/10, then 3/10 for the fourth product, and ends at 9/10.
            Dim currentCount As Integer = Threading.Interlocked.Increment(ProcessedOrderCount)
            ' Invoke blocks until the UI thread has applied the text, so the label is current
            ' before the next request starts.
            Me.lblProgress.Invoke(New MethodInvoker(Sub() Me.lblProgress.Text = $"Downloading Products from TikTok [{MyStore.AcTikTokStoreID}] [{currentCount}/{productIds.Count}]..."))
            Me.pbarMaster.Invoke(New MethodInvoker(Sub() Me.pbarMaster.Position = currentCount))
            semaphore.Release()
        Next
        ' Every task in the list has already completed, so this await does not wait on the
        ' network.
        Dim response As (String, TikTokV2.POCO.GetProductDetail_ResponseParam)() = Await Task.WhenAll(myProductList)
        mylist.AddRange(response)
        Dim str_lstOrderId As New List(Of String)
        ' The save phase reuses the same Maximum. Its position counts replies saved, so it stays
        ' below full when fetches failed or timed out.
        pbarMaster.Properties.Maximum = productIds.Count
        ProcessedOrderCount = 0

        ' Each element is one product reply. A reply whose data is Nothing is skipped, but it
        ' still advances the save progress.
        For Each myitem In mylist
            With myitem.Item2
                If myitem.Item2 IsNot Nothing AndAlso .data IsNot Nothing Then
                    With .data
                        ' One EXEC runs per SKU. The product-level values such as title, brand,
                        ' dimensions and times are repeated on every SKU row of that product.
                        For Each sku In .skus
                            ' SymeTra fills this template with the values set through
                            ' SetParameter, by name. GenerateScript(False) then turns it into the
                            ' SQL text that is run below.
                            Dim myOrderMCommand = New SymeTra("EXEC dbo.pfMarketplaceTikTokProductAddNewUpdateExists @AcTikTokStoreID#s, @AcCompanyID#s, @AcStockID#s, @AcStockUOMID#s, @TT_ProductID#n, @TT_ProductName#s, @TT_ProductStatus#s, @TT_Brand_ID#n, @TT_Brand_Name#s, @TT_Brand_Status#n, @TT_CreateTime#t, @TT_Description#s, @TT_IsCODOpen#s, @TT_PackageHeight#n, @TT_PackageLength#n, @TT_PackageWeight#n, @TT_PackageWidth#n, @TT_SKU_ID#n, @TT_SKU_Price_Currency#s, @TT_SKU_Price_OriginalPrice#n, @TT_SKU_SellerSKU#s, @TT_SKU_StockInfo_AvailableStock#n, @TT_SKU_StockInfo_WarehouseID#n, @TT_UpdateTime#t, @JSONResult#s, @AcUserID#s, @TT_Sales_Attributes_Value_Id#s, @TT_Sales_Attributes_Value_Name#s")
                            myOrderMCommand.SetParameter("AcTikTokStoreID", MyStore.AcTikTokStoreID, True)
                            myOrderMCommand.SetParameter("AcCompanyID", MyStore.AcCompanyID, True)
                            ' Stock and unit-of-measure ids are always sent empty from this path.
                            myOrderMCommand.SetParameter("AcStockID", String.Empty, True)
                            myOrderMCommand.SetParameter("AcStockUOMID", String.Empty, True)
                            myOrderMCommand.SetParameter("TT_ProductID", .id, True)
                            myOrderMCommand.SetParameter("TT_ProductName", .title, True)
                            myOrderMCommand.SetParameter("TT_ProductStatus", .status, True)

                            ' With no brand, the id is sent as 0 and the name as an empty string.
                            ' The status is 0 in both branches.
                            If .brand Is Nothing Then
                                myOrderMCommand.SetParameter("TT_Brand_ID", 0)
                                myOrderMCommand.SetParameter("TT_Brand_Name", "", True)
                                myOrderMCommand.SetParameter("TT_Brand_Status", 0)
                            Else
                                myOrderMCommand.SetParameter("TT_Brand_ID", .brand.id, True)
                                myOrderMCommand.SetParameter("TT_Brand_Name", .brand.name, True)
                                myOrderMCommand.SetParameter("TT_Brand_Status", 0)
                            End If

                            ' Convert Unix timestamp (in seconds) to a DateTime object
                            Dim unixTime As Long = .create_time
                            ' The 1970 value is only a placeholder. It is replaced by the
                            ' converted offset before it is used.
                            Dim dateTimedt As New DateTime(1970, 1, 1)
                            ' FromUnixTimeSeconds reads the value as seconds since the epoch in
                            ' UTC. For example, 3600 is one hour after the epoch, then shown in
                            ' this machine's zone by LocalDateTime.
                            Dim unixOffset As DateTimeOffset = DateTimeOffset.FromUnixTimeSeconds(unixTime)
                            ' Convert to local time
                            dateTimedt = unixOffset.LocalDateTime
                            myOrderMCommand.SetParameter("TT_CreateTime", dateTimedt)

                            myOrderMCommand.SetParameter("TT_Description", .description, True)
                            ' False becomes "N"; True becomes "Y".
                            myOrderMCommand.SetParameter("TT_IsCODOpen", If(.is_cod_allowed = False, "N", "Y"), True)

                            myOrderMCommand.SetParameter("TT_PackageHeight", .package_dimensions.height, True)
                            myOrderMCommand.SetParameter("TT_PackageLength", .package_dimensions.length, True)
                            ' Weight comes from package_weight.value, while height, length and
                            ' width come from package_dimensions.
                            myOrderMCommand.SetParameter("TT_PackageWeight", .package_weight.value, True)
                            myOrderMCommand.SetParameter("TT_PackageWidth", .package_dimensions.width, True)

                            myOrderMCommand.SetParameter("TT_SKU_ID", sku.id, True)
                            If sku.price Is Nothing Then
                                myOrderMCommand.SetParameter("TT_SKU_Price_Currency", String.Empty, True)
                                myOrderMCommand.SetParameter("TT_SKU_Price_OriginalPrice", 0)
                            Else
                                myOrderMCommand.SetParameter("TT_SKU_Price_Currency", sku.price.currency, True)
                                ' The tax_exclusive_price is what goes into the OriginalPrice
                                ' parameter. With no price object, the currency is empty and the
                                ' price is 0.
                                myOrderMCommand.SetParameter("TT_SKU_Price_OriginalPrice", sku.price.tax_exclusive_price, True)
                            End If

                            ' A missing seller SKU is sent as an empty string instead of Nothing.
                            myOrderMCommand.SetParameter("TT_SKU_SellerSKU", If(sku.seller_sku IsNot Nothing, sku.seller_sku, String.Empty), True)

                            ' Each pass overwrites the same two parameters, so the row carries the
                            ' quantity and warehouse of the last inventory entry. With no entries,
                            ' neither parameter is set here.
                            For Each inv In sku.inventory
                                myOrderMCommand.SetParameter("TT_SKU_StockInfo_AvailableStock", inv.quantity)
                                myOrderMCommand.SetParameter("TT_SKU_StockInfo_WarehouseID", inv.warehouse_id, True)
                            Next

                            Dim dateTimedt2 As New DateTime(1970, 1, 1)
                            unixOffset = DateTimeOffset.FromUnixTimeSeconds(.update_time)
                            ' Convert to local time
                            dateTimedt2 = unixOffset.LocalDateTime

                            myOrderMCommand.SetParameter("TT_UpdateTime", dateTimedt2)
                            ' Uses the raw reply captured right after this product's fetch, not a
                            ' re-serialized object.
                            myOrderMCommand.SetParameter("JSONResult", myitem.Item2.JSONResult, True)
                            myOrderMCommand.SetParameter("AcUserID", "SMART", True)
                            ' Only the first sales attribute is stored. A SKU with none sends
                            ' DBNull for both the id and the name.
                            If sku.sales_attributes IsNot Nothing AndAlso sku.sales_attributes.Count > 0 Then
                                Dim thisSalesAttribute = sku.sales_attributes(0)
                                myOrderMCommand.SetParameter("TT_Sales_Attributes_Value_Id", thisSalesAttribute.value_id, True)
                                myOrderMCommand.SetParameter("TT_Sales_Attributes_Value_Name", thisSalesAttribute.value_name, True)
                            Else
                                myOrderMCommand.SetParameter("TT_Sales_Attributes_Value_Id", System.DBNull.Value)
                                myOrderMCommand.SetParameter("TT_Sales_Attributes_Value_Name", System.DBNull.Value)
                            End If
                            ' Runs synchronously on the caller's connection with a 600-second
                            ' command timeout. An exception here ends the whole function, and
                            ' later SKUs and products are not saved.
                            Dim mySQLcommand1 As New SqlCommand(myOrderMCommand.GenerateScript(False), paramConnection)
                            mySQLcommand1.CommandType = CommandType.Text
                            mySQLcommand1.CommandTimeout = 600
                            mySQLcommand1.ExecuteNonQuery()
                        Next
                    End With
                End If

            End With
            ' Counts product replies, not SKUs. A product with three SKUs runs three EXECs but
            ' advances the bar by one.
            Dim savedCount As Integer = Threading.Interlocked.Increment(ProcessedOrderCount)
            ' The label's Invoke also updates the bar. Both controls are reached through the UI
            ' thread in a single call.
            Me.lblProgress.Invoke(New MethodInvoker(Sub()
                                                        Me.pbarMaster.Position = savedCount
                                                        ' The save label shows the store description, while
                                                        ' the download label above shows the store id.
                                                        Me.lblProgress.Text = $"Saving Products from TikTok [{MyStore.AcTikTokStoreDesc}] [{savedCount.ToString}/{productIds.Count}]..."
                                                    End Sub))
            ' Lets the UI repaint between products, because the SQL calls above block this thread.
            Application.DoEvents()
        Next

    End Function

    ''' <summary>
    ''' Fetches order details in batches of 50 ids, then saves one header row per order and one
    ''' detail row per group of identical line items. Each header gets a fresh GUID that its detail
    ''' rows share. paramConnection must already be open, and the direct control access means the
    ''' function starts on the UI thread.
    ''' </summary>
    Public Async Function DownloadAndSaveOrdersAsync(mystore As SmartTikTokStoreV2, orderIds As List(Of String), sbError As StringBuilder, paramConnection As SqlConnection) As Task
        ProcessedOrderCount = 0

        ' Holds already-completed tasks wrapped with Task.FromResult. The WhenAll below only
        ' gathers them.
        Dim myOrderList As New List(Of Task(Of (String, TikTokV2.POCO.GetOrderDetail_ResponseParam)))
        Dim myOrderDetailList As New List(Of (String, TikTokV2.POCO.GetOrderDetail_ResponseParam))

        ' Set concurrency limit
        Dim concurrencyLimit As Integer = 25
        ' As in the product function, each permit is released before the next batch starts, so at
        ' most one permit is held at a time.
        Dim semaphore As New Threading.SemaphoreSlim(concurrencyLimit)

        pbarMaster.Properties.Maximum = orderIds.Count
        Application.DoEvents()

        ' Pairs each id with its position and groups by position \ 50. For example, 120 ids give
        ' three batches of 50, 50 and 20, keeping their original order.
        Dim batchedOrderIds As List(Of List(Of String)) = orderIds.Select(Function(id, idx) New With {.Value = id, .Index = idx}) _
               .GroupBy(Function(x) x.Index \ 50) _
               .Select(Function(g) g.Select(Function(x) x.Value).ToList()) _
               .ToList()

        For Each myBatch In batchedOrderIds
            ' Returns immediately, because the previous pass has already released its permit.
            Await semaphore.WaitAsync()

            Dim timeoutTask = Task.Delay(30000)
            Dim myTaskOrderDetail = Task.Run(Async Function() As Task(Of (String, TikTokV2.POCO.GetOrderDetail_ResponseParam))
                                                 Try
                                                     ' The whole batch goes in one GetOrderDetailAsync
                                                     ' call, and the reply may hold several orders.
                                                     Dim myresponse = Await myTikTokManager.GetOrderDetailAsync(myBatch, sbError)
                                                     Return (mystore.AcTikTokStoreID, myresponse)
                                                 Catch ex As Exception
                                                     sbError.AppendLine($"Error fetching order batch: {ex.Message}")
                                                     ' The failure covers the whole batch. Its Nothing
                                                     ' reply is dropped by the check after the await.
                                                     Return (mystore.AcTikTokStoreID, Nothing)
                                                 End Try
                                             End Function)
            ' Wait for either the request to complete or the timeout to occur
            Dim completedTask = Await Task.WhenAny(myTaskOrderDetail, timeoutTask)

            ' A timed-out batch is not cancelled. None of its ids are saved, and none are added to
            ' the progress count.
            If completedTask Is timeoutTask Then
                sbError.AppendLine($"Request for order batch timed out after 30 seconds.")
                semaphore.Release()
                Continue For
            End If
            ' Request completed within the timeout period
            Dim myorderdetail = Await myTaskOrderDetail
            ' Only batches with a reply go on to the save phase.
            If myorderdetail.Item2 IsNot Nothing Then
                myOrderList.Add(Task.FromResult(myorderdetail))
            End If

            ' The count grows by the number of ids in the batch. With batches of 50, 50 and 20,
            ' the label shows 50/120, then 100/120, then 120/120.
            Dim currentCount As Integer = Threading.Interlocked.Add(ProcessedOrderCount, myBatch.Count)
            Me.lblProgress.Invoke(New MethodInvoker(Sub()
                                                        Me.pbarMaster.Position = currentCount
                                                        Me.lblProgress.Text = $"Downloading Order Details from TikTok [{mystore.AcTikTokStoreID}] [{currentCount}/{orderIds.Count}]..."
                                                    End Sub))
            semaphore.Release()
        Next

        ' Every task here has already completed, so this only copies the results out.
        Dim response As (String, TikTokV2.POCO.GetOrderDetail_ResponseParam)() = Await Task.WhenAll(myOrderList)
        myOrderDetailList.AddRange(response)

        ' Set directly rather than through Invoke, which again relies on running on the UI thread.
        pbarMaster.Position = 0

        ProcessedOrderCount = 0
        pbarMaster.Properties.Maximum = orderIds.Count

        ' Each element is one batch reply. A reply with no data is skipped without moving the bar.
        For Each myOrderDetail In myOrderDetailList
            With myOrderDetail.Item2
                If myOrderDetail.Item2 IsNot Nothing AndAlso .data IsNot Nothing Then
                    ' One header EXEC runs per order, followed by the EXECs for its grouped lines.
                    For Each o In .data.orders

                        ' A new GUID is made on every save. Saving the same order again sends a
                        ' different AcTikTokOrderMID, and all detail rows of this save use this
                        ' one.
                        Dim orderGuid As Guid = Guid.NewGuid()
                        Dim generatedGuid As String = orderGuid.ToString()
                        Dim myOrderMCommand = New SymeTra("EXEC dbo.pfims51560AcTikTokOrderMAddNewUpdateExists @AcTikTokOrderMID#s, @AcTikTokStoreID#s, @AcCompanyID#s, @TT_OrderID#n, @TT_BuyerMessage#s, @TT_BuyerUID#n, @TT_CancelOrderSLA#t, @TT_CancelReason#s, @TT_CancelUser#s, @TT_CODRiskType#n, @TT_CreateTime#t, @TT_DeliveryOption#s, @TT_DeliveryOptionDescription#s, @TT_DeliveryOptionID#n, @TT_DeliveryOptionType#s, @TT_ExtStatus#n, @TT_FulfillmentType#s, @TT_IsCOD#s, @TT_OrderStatus#s, @TT_PaymentInfo_Currency#s, @TT_PaymentInfo_OriginalShippingFee#n, @TT_PaymentInfo_OriginalTotalProductPrice#n, @TT_PaymentInfo_PlatformDiscount#n, @TT_PaymentInfo_SellerDiscount#n, @TT_PaymentInfo_ShippingFee#n, @TT_PaymentInfo_ShippingFeePlatformDiscount#n, @TT_PaymentInfo_ShippingFeeSellerDiscount#n, @TT_PaymentInfo_SubTotal#n, @TT_PaymentInfo_Taxes#n, @TT_PaymentInfo_TotalAmount#n, @TT_PaymentMethod#s, @TT_PaymentMethodName#s, @TT_PaymentMethodType#s, @TT_ReceiverAddressUpdated#s, @TT_RecipientAddress_AddressDetail#s, @TT_RecipientAddress_AddressLineList#s, @TT_RecipientAddress_City#s, @TT_RecipientAddress_District#s, @TT_RecipientAddress_FullAddress#s, @TT_RecipientAddress_Name#s, @TT_RecipientAddress_Phone#s, @TT_RecipientAddress_Region#s, @TT_RecipientAddress_RegionCode#s, @TT_RecipientAddress_State#s, @TT_RecipientAddress_Town#s, @TT_RecipientAddress_ZipCode#s, @TT_RTSSLA#t, @TT_ShippingProvider#s, @TT_ShippingProviderID#n, @TT_TrackingNumber#s, @TT_TTSSLA#t, @TT_UpdateTime#t, @TT_WarehouseID#n, @OrderDate#d, @JSONResult#s, @UserID#s")

                        myOrderMCommand.SetParameter("AcTikTokOrderMID", generatedGuid, True)
                        myOrderMCommand.SetParameter("AcTikTokStoreID", mystore.AcTikTokStoreID, True)
                        myOrderMCommand.SetParameter("AcCompanyID", mystore.AcCompanyID, True)
                        myOrderMCommand.SetParameter("TT_OrderID", o.id, True)
                        myOrderMCommand.SetParameter("TT_BuyerMessage", o.buyer_message, True)
                        myOrderMCommand.SetParameter("TT_BuyerUID", o.user_id, True)
                        ' Convert Unix timestamp (in seconds) to a DateTime object
                        Dim dateTimedt0 As New DateTime(1970, 1, 1)
                        ' Each SLA and time field is converted from Unix seconds to this machine's
                        ' local time in the same way.
                        Dim unixOffset As DateTimeOffset = DateTimeOffset.FromUnixTimeSeconds(CLng(o.cancel_order_sla_time))
                        ' Convert to local time
                        dateTimedt0 = unixOffset.LocalDateTime
                        myOrderMCommand.SetParameter("TT_CancelOrderSLA", dateTimedt0)
                        myOrderMCommand.SetParameter("TT_CancelReason", o.cancel_reason, True)
                        myOrderMCommand.SetParameter("TT_CancelUser", o.cancellation_initiator, True)
                        ' COD risk type, ext status and payment method type are always sent as 0
                        ' from this path.
                        myOrderMCommand.SetParameter("TT_CODRiskType", 0)
                        Dim dateTimedt01 As New DateTime(1970, 1, 1)
                        unixOffset = DateTimeOffset.FromUnixTimeSeconds(CLng(o.create_time))
                        ' Convert to local time
                        dateTimedt01 = unixOffset.LocalDateTime
                        myOrderMCommand.SetParameter("TT_CreateTime", dateTimedt01)
                        ' Both TT_DeliveryOption and TT_DeliveryOptionID receive
                        ' delivery_option_id.
                        myOrderMCommand.SetParameter("TT_DeliveryOption", o.delivery_option_id, True)
                        myOrderMCommand.SetParameter("TT_DeliveryOptionDescription", o.delivery_option_name, True)
                        myOrderMCommand.SetParameter("TT_DeliveryOptionID", o.delivery_option_id, True)
                        myOrderMCommand.SetParameter("TT_DeliveryOptionType", o.delivery_type, True)
                        myOrderMCommand.SetParameter("TT_ExtStatus", 0)
                        myOrderMCommand.SetParameter("TT_FulfillmentType", o.fulfillment_type, True)
                        ' Sent as "Y" only when is_cod is True; otherwise it is "N".
                        If o.is_cod = True Then
                            myOrderMCommand.SetParameter("TT_IsCOD", "Y", True)
                        Else
                            myOrderMCommand.SetParameter("TT_IsCOD", "N", True)
                        End If
                        myOrderMCommand.SetParameter("TT_OrderStatus", o.status, True)
                        myOrderMCommand.SetParameter("TT_PaymentInfo_Currency", o.payment.currency, True)
                        myOrderMCommand.SetParameter("TT_PaymentInfo_OriginalShippingFee", o.payment.original_shipping_fee, True)
                        myOrderMCommand.SetParameter("TT_PaymentInfo_OriginalTotalProductPrice", o.payment.original_total_product_price, True)
                        myOrderMCommand.SetParameter("TT_PaymentInfo_PlatformDiscount", o.payment.platform_discount, True)
                        myOrderMCommand.SetParameter("TT_PaymentInfo_SellerDiscount", o.payment.seller_discount, True)
                        myOrderMCommand.SetParameter("TT_PaymentInfo_ShippingFee", o.payment.shipping_fee, True)
                        myOrderMCommand.SetParameter("TT_PaymentInfo_ShippingFeePlatformDiscount", o.payment.shipping_fee_platform_discount, True)
                        myOrderMCommand.SetParameter("TT_PaymentInfo_ShippingFeeSellerDiscount", o.payment.shipping_fee_seller_discount, True)
                        myOrderMCommand.SetParameter("TT_PaymentInfo_SubTotal", o.payment.sub_total, True)
                        myOrderMCommand.SetParameter("TT_PaymentInfo_Taxes", o.payment.tax, True)
                        myOrderMCommand.SetParameter("TT_PaymentInfo_TotalAmount", o.payment.total_amount, True)
                        ' Both TT_PaymentMethod and TT_PaymentMethodName receive
                        ' payment_method_name.
                        myOrderMCommand.SetParameter("TT_PaymentMethod", o.payment_method_name, True)
                        myOrderMCommand.SetParameter("TT_PaymentMethodName", o.payment_method_name, True)
                        myOrderMCommand.SetParameter("TT_PaymentMethodType", 0)
                        If o.has_updated_recipient_address = True Then
                            myOrderMCommand.SetParameter("TT_ReceiverAddressUpdated", "Y", True)
                        Else
                            myOrderMCommand.SetParameter("TT_ReceiverAddressUpdated", "N", True)
                        End If

                        ' Blanks are set first so that all five address-level parameters have a
                        ' value even when the reply carries no district info.
                        myOrderMCommand.SetParameter("TT_RecipientAddress_State", String.Empty, True)
                        myOrderMCommand.SetParameter("TT_RecipientAddress_City", String.Empty, True)
                        myOrderMCommand.SetParameter("TT_RecipientAddress_District", String.Empty, True)
                        myOrderMCommand.SetParameter("TT_RecipientAddress_Town", String.Empty, True)
                        myOrderMCommand.SetParameter("TT_RecipientAddress_Region", String.Empty, True)

                        If o.recipient_address IsNot Nothing AndAlso o.recipient_address.district_info IsNot Nothing Then
                            If o.recipient_address.district_info.Any Then
                                For Each addressInfo In o.recipient_address.district_info
                                    ' Levels are matched without regard to case, and "country"
                                    ' fills the Region parameter. Other level names are ignored,
                                    ' and if a level repeats, its last entry wins.
                                    Select Case addressInfo.address_level_name.ToLower()
                                        Case "state"
                                            myOrderMCommand.SetParameter("TT_RecipientAddress_State", addressInfo.address_name, True)
                                        Case "city"
                                            myOrderMCommand.SetParameter("TT_RecipientAddress_City", addressInfo.address_name, True)
                                        Case "district"
                                            myOrderMCommand.SetParameter("TT_RecipientAddress_District", addressInfo.address_name, True)
                                        Case "town"
                                            myOrderMCommand.SetParameter("TT_RecipientAddress_Town", addressInfo.address_name, True)
                                        Case "country"
                                            myOrderMCommand.SetParameter("TT_RecipientAddress_Region", addressInfo.address_name, True)
                                    End Select
                                Next
                            End If
                        End If

                        ' With the ?. operator, every part is Nothing when the order has no
                        ' recipient address, which gives an empty line list below.
                        Dim addressparts As New List(Of String) From {
                                                            o.recipient_address?.address_detail,
                                                            o.recipient_address?.address_line1,
                                                            o.recipient_address?.address_line2,
                                                            o.recipient_address?.address_line3,
                                                            o.recipient_address?.address_line4
                                                        }
                        ' Skips empty parts and joins the rest with new lines. For example, detail
                        ' "A", an empty line1 and line2 "B" give "A", a line break, then "B".
                        Dim addressLineList As String = String.Join(Environment.NewLine, addressparts.Where(Function(part) Not String.IsNullOrEmpty(part)))
                        myOrderMCommand.SetParameter("TT_RecipientAddress_AddressLineList", addressLineList, True)
                        ' The detail value appears both here and as the first part of the line
                        ' list.
                        myOrderMCommand.SetParameter("TT_RecipientAddress_AddressDetail", o.recipient_address?.address_detail, True)
                        myOrderMCommand.SetParameter("TT_RecipientAddress_FullAddress", o.recipient_address?.full_address, True)
                        myOrderMCommand.SetParameter("TT_RecipientAddress_Name", o.recipient_address?.name, True)
                        myOrderMCommand.SetParameter("TT_RecipientAddress_Phone", o.recipient_address?.phone_number, True)
                        myOrderMCommand.SetParameter("TT_RecipientAddress_RegionCode", o.recipient_address?.region_code, True)
                        myOrderMCommand.SetParameter("TT_RecipientAddress_ZipCode", o.recipient_address?.postal_code, True)
                        Dim dateTimedt1 As New DateTime(1970, 1, 1)
                        unixOffset = DateTimeOffset.FromUnixTimeSeconds(CLng(o.tts_sla_time))
                        ' Convert to local time
                        dateTimedt1 = unixOffset.LocalDateTime
                        myOrderMCommand.SetParameter("TT_TTSSLA", dateTimedt1)
                        Dim dateTimedt2 As New DateTime(1970, 1, 1)
                        unixOffset = DateTimeOffset.FromUnixTimeSeconds(CLng(o.rts_sla_time))
                        ' Convert to local time
                        dateTimedt2 = unixOffset.LocalDateTime
                        myOrderMCommand.SetParameter("TT_RTSSLA", dateTimedt2)
                        myOrderMCommand.SetParameter("TT_ShippingProvider", o.shipping_provider, True)
                        myOrderMCommand.SetParameter("TT_ShippingProviderID", o.shipping_provider_id, True)
                        myOrderMCommand.SetParameter("TT_TrackingNumber", o.tracking_number, True)
                        Dim dateTimedt3 As New DateTime(1970, 1, 1)
                        unixOffset = DateTimeOffset.FromUnixTimeSeconds(CLng(o.update_time))
                        ' Convert to local time
                        dateTimedt3 = unixOffset.LocalDateTime

                        myOrderMCommand.SetParameter("TT_UpdateTime", dateTimedt3)
                        myOrderMCommand.SetParameter("TT_WarehouseID", o.warehouse_id, True)
                        ' OrderDate keeps only the date part of the local creation time, so an
                        ' order created at 23:30 local time gets that day.
                        myOrderMCommand.SetParameter("OrderDate", CDate(dateTimedt01.Date))
                        ' The order object is re-serialized with Newtonsoft rather than stored as
                        ' the raw reply, unlike the product path.
                        Dim jsonResult As String = JsonConvert.SerializeObject(o)
                        myOrderMCommand.SetParameter("JSONResult", jsonResult, True)
                        myOrderMCommand.SetParameter("UserID", "SMART", True)

                        ' The header row is written before its detail rows. An exception here
                        ' leaves the order's lines unsaved and ends the function.
                        Dim mySQLcommand1 As New SqlCommand(myOrderMCommand.GenerateScript(False), paramConnection)
                        mySQLcommand1.CommandType = CommandType.Text
                        mySQLcommand1.CommandTimeout = 600

                        mySQLcommand1.ExecuteNonQuery()

                        ' Lines are grouped by product, SKU and original price. For example, three
                        ' line items where two share all three keys give two groups with
                        ' quantities 2 and 1. Every other field comes from the first item of each
                        ' group.
                        Dim groupedItems = o.line_items _
                                                     .GroupBy(Function(item) New With {Key item.product_id, Key item.sku_id, Key item.original_price}) _
                                                     .Select(Function(group) New With {.groupKey = group.Key, .quantity = group.Count, .firstItem = group.First, group.First.sale_price, group.First.seller_discount, group.First.platform_discount, group.First.package_id, group.First.package_status, group.First.product_name,
                                                             group.First.rts_time, group.First.seller_sku, group.First.shipping_provider_id, group.First.shipping_provider_name, group.First.sku_image, group.First.sku_name, group.First.sku_type, group.First.tracking_number,
                                                             group.First.display_status}).ToList
                        ' ItemNo restarts at 1 for each order and follows the order in which the
                        ' groups first appear.
                        Dim myline As Integer = 1
                        For Each myitemline In groupedItems
                            Dim myOrderDCommand = New SymeTra("EXEC dbo.pfims51560AcTikTokOrderDAddNewUpdateExists @AcTikTokOrderMID#s, @AcTikTokStoreID#s, @AcCompanyID#s, @TT_OrderID#n, @ItemNo#n, @TT_ProductID#n, @TT_ProductName#s, @TT_Quantity#n, @TT_SellerSKU#s, @TT_SKUCancelReason#s, @TT_SKUCancelUser#s, @TT_SKUDisplayStatus#s, @TT_SKUExtStatus#n, @TT_SKUID#n, @TT_SKUImage#s, @TT_SKUName#s, @TT_SKUOriginalPrice#n, @TT_SKUPlatformDiscount#n, @TT_SKUPlatformDiscountTotal#n, @TT_SKUSalePrice#n, @TT_SKUSellerDiscount#n, @TT_SKUType#s, @UserID#s")

                            myOrderDCommand.SetParameter("AcTikTokOrderMID", generatedGuid, True)
                            myOrderDCommand.SetParameter("AcTikTokStoreID", mystore.AcTikTokStoreID, True)
                            myOrderDCommand.SetParameter("AcCompanyID", mystore.AcCompanyID, True)
                            myOrderDCommand.SetParameter("TT_OrderID", o.id, True)
                            myOrderDCommand.SetParameter("ItemNo", myline)
                            myOrderDCommand.SetParameter("TT_ProductID", myitemline.groupKey.product_id, True)
                            ' Quantity is the number of line items in the group; the items' own
                            ' fields are not added up.
                            myOrderDCommand.SetParameter("TT_Quantity", myitemline.quantity)
                            myOrderDCommand.SetParameter("TT_SellerSKU", myitemline.firstItem.seller_sku, True)
                            myOrderDCommand.SetParameter("TT_SKUID", myitemline.groupKey.sku_id, True)
                            myOrderDCommand.SetParameter("TT_SKUSalePrice", myitemline.firstItem.sale_price, True)
                            myOrderDCommand.SetParameter("TT_SKUSellerDiscount", myitemline.firstItem.seller_discount, True)
                            myOrderDCommand.SetParameter("TT_SKUExtStatus", 0)
                            myOrderDCommand.SetParameter("TT_ProductName", myitemline.firstItem.product_name, True)
                            myOrderDCommand.SetParameter("TT_SKUCancelReason", myitemline.firstItem.cancel_reason, True)
                            myOrderDCommand.SetParameter("TT_SKUCancelUser", myitemline.firstItem.cancel_user, True)
                            myOrderDCommand.SetParameter("TT_SKUDisplayStatus", myitemline.firstItem.display_status, True)
                            myOrderDCommand.SetParameter("TT_SKUImage", myitemline.firstItem.sku_image, True)
                            myOrderDCommand.SetParameter("TT_SKUName", myitemline.firstItem.sku_name, True)
                            myOrderDCommand.SetParameter("TT_SKUOriginalPrice", myitemline.firstItem.original_price, True)
                            myOrderDCommand.SetParameter("TT_SKUPlatformDiscount", myitemline.firstItem.platform_discount, True)
                            ' The platform discount total is always sent as 0. The per-item
                            ' platform discount above comes from the first line of the group.
                            myOrderDCommand.SetParameter("TT_SKUPlatformDiscountTotal", 0)

                            myOrderDCommand.SetParameter("TT_SKUType", myitemline.firstItem.sku_type, True)
                            myOrderDCommand.SetParameter("UserID", "SMART", True)

                            Dim mySQLcommand2 As New SqlCommand(myOrderDCommand.GenerateScript(False), paramConnection)
                            mySQLcommand2.CommandType = CommandType.Text
                            mySQLcommand2.CommandTimeout = 600
                            mySQLcommand2.ExecuteNonQuery()
                            myline += 1
                        Next

                        ' Counts orders saved, while the download phase counted ids. If batches
                        ' return fewer orders than ids, this ends below the Maximum until the
                        ' final update.
                        Dim savedCount As Integer = Threading.Interlocked.Increment(ProcessedOrderCount)
                        ' BeginInvoke queues the update without waiting. The DoEvents call that
                        ' follows lets the UI thread apply it before the next order.
                        Me.lblProgress.BeginInvoke(New MethodInvoker(Sub()
                                                                         Me.pbarMaster.Position = savedCount
                                                                         Me.lblProgress.Text = $"Saving Order Details from TikTok [{mystore.AcTikTokStoreID}] [{savedCount.ToString()}/{orderIds.Count.ToString()}]..."
                                                                     End Sub))
                        Application.DoEvents()
                    Next
                End If
            End With
        Next

        ' Forces the bar to full and shows completion, whatever count the save loop reached.
        Me.lblProgress.Invoke(New MethodInvoker(Sub()
                                                    Me.pbarMaster.Position = orderIds.Count
                                                    Me.lblProgress.Text = $"Order saving completed."
                                                End Sub))

    End Function

    ''' <summary>
    ''' Lists the orders created between the start of paramDateFrom's day and the last second of
    ''' paramDateTo's day, one page per request. It returns every page reply it received, including
    ''' Nothing ones, and stops on the first timeout or exception.
    ''' </summary>
    Public Async Function DownloadOrderbyDate(paramDateFrom As DateTime, paramDateTo As DateTime, sbError As StringBuilder) As Task(Of List(Of TikTokV2.POCO.GetOrderList_ResponseParam))
        Dim myOrderList As New List(Of TikTokV2.POCO.GetOrderList_ResponseParam)
        Dim moreData As Boolean = True
        Dim nextpagetoken As String = Nothing
        Dim params As Integer = 100
        Dim search_key As String = String.Empty
        ' The time of day is dropped, so a start of 14:20 on some day becomes 00:00:00 on that
        ' day.
        Dim create_time_from As DateTime = New DateTime(paramDateFrom.Year, paramDateFrom.Month, paramDateFrom.Day)
        ' The end becomes 23:59:59 on its day, so the whole last day is included.
        Dim create_time_to As DateTime = New DateTime(paramDateTo.Year, paramDateTo.Month, paramDateTo.Day, 23, 59, 59)
        ' Taken from the first page that has data and used as the bar's Maximum. Until then the
        ' label shows a total of 0.
        Dim total_count As Integer = 0
        Dim processed_count As Integer = 0

        Try

            Dim myorderrequestparam As New TikTokV2.POCO.GetOrderList_RequestParam
            With myorderrequestparam
                ' These wall-clock values are read in this machine's zone and converted to
                ' seconds since the Unix epoch in UTC.
                .create_time_from = New DateTimeOffset(create_time_from).ToUnixTimeSeconds()
                .create_time_to = New DateTimeOffset(create_time_to).ToUnixTimeSeconds()
            End With

            While moreData

                ' A new 30-second timer is made for each page, counted from this line.
                Dim timeoutTask = Task.Delay(30000)

                ' The token from the previous page is passed in. Nothing on the first call asks
                ' for the first page.
                Dim myTaskorderlist = Task.Run(Function() myTikTokManager.GetOrderList(params, myorderrequestparam.create_time_from, myorderrequestparam.create_time_to, sbError, nextpagetoken))

                ' Wait for either the request to complete or the timeout to occur
                Dim completedTask = Await Task.WhenAny(myTaskorderlist, timeoutTask)

                ' The running request is left as it is. Pages already gathered are returned, and
                ' this one is not added.
                If completedTask Is timeoutTask Then
                    sbError.AppendLine($"Request for order list timed out after 30 seconds.")
                    ' Break out of the loop if the request times out
                    Exit While
                End If

                ' Request completed within the timeout period
                Dim myreturnfromorderlist = Await myTaskorderlist

                ' Add the result to the list
                myOrderList.Add(myreturnfromorderlist)

                ' The Add above runs before this check, so a Nothing reply is also stored in the
                ' returned list.
                If myreturnfromorderlist IsNot Nothing Then
                    ' Only the first reply with data sets the total, and later pages do not change
                    ' Maximum.
                    If total_count = 0 Then
                        If myreturnfromorderlist.data IsNot Nothing Then
                            total_count = myreturnfromorderlist.data.total_count
                            Me.pbarMaster.Invoke(New MethodInvoker(
                                Sub()
                                    Me.pbarMaster.Properties.Maximum = total_count
                                End Sub))
                        End If
                    End If
                    If myreturnfromorderlist.data IsNot Nothing AndAlso myreturnfromorderlist.data.orders IsNot Nothing Then
                        ' Sums the orders actually returned. For example, pages of 100 and 37
                        ' orders move the bar to 100, then 137.
                        processed_count += myreturnfromorderlist.data.orders.Count
                    End If
                End If


                ' Update the progress bar
                Me.lblProgress.Invoke(New MethodInvoker(
                    Sub()
                        ' Runs on the UI thread through Invoke. The DoEvents call inside it lets
                        ' the bar and label repaint while paging goes on.
                        Me.pbarMaster.Position = processed_count
                        Me.lblProgress.Text = $"Downloading orders from TikTok [{processed_count}/{total_count}] from {create_time_from:yyyy-MM-dd} to {create_time_to:yyyy-MM-dd}..."
                        Application.DoEvents()
                    End Sub))

                ' Check if there's a next page token or no more orders
                If myreturnfromorderlist IsNot Nothing Then
                    ' Paging continues only while a page returns a token that is not empty. A
                    ' Nothing reply or a missing token ends the loop.
                    If myreturnfromorderlist.data IsNot Nothing AndAlso
                   myreturnfromorderlist.data.next_page_token IsNot Nothing AndAlso
                   myreturnfromorderlist.data.next_page_token <> String.Empty Then
                        nextpagetoken = myreturnfromorderlist.data.next_page_token
                    Else
                        moreData = False
                    End If
                Else
                    moreData = False
                End If

            End While

        Catch ex As Exception
            ' Exceptions end paging and are noted in sbError. The pages gathered so far
            ' are returned.
            sbError.AppendLine($"Error fetching TikTok order list: {ex.Message}")
            ' Setting this has no effect on the loop, because control has already left it. Paging
            ' ends because the exception reached this Catch.
            moreData = False
        End Try
        ' The pages are returned unmerged, and a caller reads the orders from each element's
        ' data.orders.
        Return myOrderList

    End Function

End Class

Imports System.Linq
Imports Newtonsoft.Json.Linq

''' <summary>
''' The CalteVan store API jobs (Download_CalteVan_Orders, Sync_CalteVan_Quantity) through
''' SmartCalteVanManager, and the CalteVan ERP order download (Download_CalteVanERP_Orders)
''' through SmartCalteVanERPHelper and SmartCalteVanERPManager, against a local server.
''' </summary>
Public Class CalteVanTests

    ''' <summary>
    ''' Store CV1's API is the local server under /api with key RESTKEY. The tests check request
    ''' paths and headers against these two values.
    ''' </summary>
    Private Shared Function NewStoreManager(paramServer As LocalHttpServer) As SmartCalteVanManager
        Return New SmartCalteVanManager(New SmartCalteVanStore(NewStoreRow("AcCalteVanStoreID", "CV1", "CalteVanAPIURL", paramServer.BaseUrl & "/api",
                                                                           "CalteVanAPIKey", "RESTKEY")))
    End Function

    <Fact>
    Public Sub OrdersByDateRange_PostsEachPageUntilTheServiceSaysNoMore()
        Using myServer As New LocalHttpServer(
            Function(r)
                ' The orders call is a POST, so the page number is read from the JSON body, not
                ' the query.
                If CStr(JObject.Parse(r.Body)("page")) = "1" Then
                    ' Page 1 holds one order and success true.
                    Return LocalHttpServer.Ok("{""success"":true,""error"":null,""data"":[{""order_id"":""501"",""invoice_no"":""INV-9"",""firstname"":""Dee""," &
                                              """total"":""88.0000"",""date_added"":""2024-05-01 09:30:00"",""marketplace_order_id"":""MP-1""}]}")
                End If
                ' Any later page answers success false with a 404 "No orders found" error and no
                ' data. The manager must take this as the end of paging, not as a failure.
                Return LocalHttpServer.Ok("{""success"":false,""error"":{""code"":""404"",""msg"":""No orders found""},""data"":[]}")
            End Function)
            Dim myManager As SmartCalteVanManager = NewStoreManager(myServer)
            Dim lstPages As New List(Of SmartCalteVan_OrderAPI_GetOrders)
            Dim myError As New SmartCalteVan_Error

            ' The range ends part way through a day. The two empty strings leave the other filters
            ' unset.
            Dim blnResult As Boolean = myManager.GetOrdersByDateRange(lstPages, New Date(2024, 4, 24), New Date(2024, 5, 1, 14, 30, 0), String.Empty, String.Empty, myError)

            ' The run is a success even though the last page came back as success false.
            Assert.True(blnResult)
            Dim myRequests As List(Of LocalHttpRequest) = myServer.Requests
            ' Two requests: page 1 with data, then page 2 whose no-orders reply ends the loop.
            Assert.Equal(2, myRequests.Count)
            For Each myRequest As LocalHttpRequest In myRequests
                Assert.Equal("POST", myRequest.Method)
                ' Each page goes to the same getorderdetails path; only the page number in the
                ' body changes.
                Assert.Equal("/api/getorderdetails", myRequest.Path)
                ' The store key travels in the x-oc-restadmin-id header on every page.
                Assert.Equal("RESTKEY", myRequest.Headers("x-oc-restadmin-id"))
                Dim myBody As JObject = JObject.Parse(myRequest.Body)
                ' Dates are sent as day-month-year text, with the time of day dropped.
                Assert.Equal("24-04-2024", CStr(myBody("filter_date_added_from")))
                ' The upper bound goes one day past the end of the range.
                Assert.Equal("02-05-2024", CStr(myBody("filter_date_added_to")))
                ' Each page asks for up to 100 orders.
                Assert.Equal(100, CInt(myBody("limit")))
            Next
            ' Only page 1 is kept in lstPages; the empty closing page is not added.
            Dim myOrder As SmartCalteVan_OrderAPI_GetOrders_Orders = lstPages.Single().Data.Single()
            Assert.Equal("501", myOrder.Order_Id)
            Assert.Equal("INV-9", myOrder.Invoice_No)
            Assert.Equal("Dee", myOrder.FirstName)
            Assert.Equal("2024-05-01 09:30:00", myOrder.Date_Added)
            Assert.Equal("MP-1", myOrder.Marketplace_Order_Id)
            ' The closing page's error still reaches myError even though the call returned True,
            ' so callers must not treat a filled error as failure.
            Assert.Equal("No orders found", myError.Msg)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateProduct_PutsTheQuantity_AndAFailureGivesTheServiceError()
        ' Product 77 is updated with success true; any other ID gets success false with code 404
        ' and its message.
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok(If(r.Path.EndsWith("/77"), "{""success"":true}",
                                                                                 "{""success"":false,""error"":{""code"":""404"",""msg"":""Product not found""}}")))
            Dim myManager As SmartCalteVanManager = NewStoreManager(myServer)
            ' The product as DoProcess_Sync_CalteVan_Quantity builds it for a plain product.
            Dim myProduct As New SmartCalteVan_ProductAPI_UpdateProduct_Product With {.model = "SKU-77", .price = "12.50", .quantity = 6}
            Dim strErrors As String = String.Empty

            ' The product ID goes in the path, not the body.
            Assert.True(myManager.UpdateProductByProductID(myProduct, "77", String.Empty, strErrors))
            Dim myRequest As LocalHttpRequest = myServer.Requests.Single()
            Assert.Equal("PUT", myRequest.Method)
            Assert.Equal("/api/updateproduct/77", myRequest.Path)
            Assert.Equal("RESTKEY", myRequest.Headers("x-oc-restadmin-id"))
            Dim myBody As JObject = JObject.Parse(myRequest.Body)
            Assert.Equal("SKU-77", CStr(myBody("model")))
            ' Quantity is sent as a JSON number.
            Assert.Equal(6, CInt(myBody("quantity")))
            ' A plain product has no product_option key at all, rather than an empty one.
            Assert.Null(myBody("product_option"))

            ' The same product under ID 78 fails and the method returns False.
            Assert.False(myManager.UpdateProductByProductID(myProduct, "78", String.Empty, strErrors))
            ' The error is written as "code: message" from the service's error object; Trim lets
            ' only that text count.
            Assert.Equal("404: Product not found", strErrors.Trim())
        End Using
    End Sub

    <Fact>
    Public Async Function ErpOrders_PagesByDate_ThenReadsEachOrder_LeavingOutFailedOnes() As Task
        Using myServer As New LocalHttpServer(
            Function(r)
                ' The order list is paged by a query string on a GET, unlike the store API's POST
                ' body.
                If r.Path = "/orders" Then
                    ' Only page 1 says more is true, so the helper must stop after page 2.
                    Dim blnFirst As Boolean = r.Query("page") = "1"
                    ' Doubled braces are literal JSON braces in String.Format. {0} is the
                    ' lowercase boolean and {1} is order 11 on page 1 or 12 on page 2.
                    Return LocalHttpServer.Ok(String.Format("{{""code"":200,""response"":{{""more"":{0},""order_list"":[{{""order_id"":{1},""order_status"":""PAID""}}]}}}}",
                                                            blnFirst.ToString().ToLower(), If(blnFirst, 11, 12)))
                End If
                ' Reading order 12 fails with status 500, so one ID in the batch is lost.
                If r.Path = "/orders/12" Then Return Tuple.Create(500, "{""message"":""server error""}")
                ' Every other order read, including /orders/11, returns order 11's details with
                ' its channel and address.
                Return LocalHttpServer.Ok("{""code"":200,""response"":{""order_id"":11,""marketplace_order_id"":""MP-11"",""currency"":""SGD"",""total_amount"":""30.00""," &
                                          """channel"":{""channel_id"":4,""channel_name"":""Shopee SG""},""recipient_address"":{""name"":""Eve"",""postal_code"":""018956""}}}")
            End Function)
            ' The manager as the job builds it, with the token its constructor reads from AcCalteVanERPStore.
            Dim myManager As CalteVanERP.SmartCalteVanERPManager = NewWithoutDatabase(Of CalteVanERP.SmartCalteVanERPManager)()
            ' Base URL and token are set by hand, so requests can be checked against known values.
            myManager.BaseUrl = myServer.BaseUrl
            myManager.AccessToken = "ERPTOKEN"
            Dim myStore As New SmartCalteVanERPStore With {.AcCalteVanERPStoreID = "E1", .AcCalteVanERPStoreDesc = "ERP SG"}
            ' A new control installs the WinForms context, whose posts only a message loop runs; the
            ' test has none, so the awaits below keep the test's own context.
            Dim myContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
            Dim myHelper As New SmartCalteVanERPHelper(myManager, New DevExpress.XtraEditors.LabelControl(), New DevExpress.XtraEditors.ProgressBarControl())
            ' The context captured before the controls were made is put back at once.
            Threading.SynchronizationContext.SetSynchronizationContext(myContext)

            ' The range's end carries a time of day; only the date part is expected on the wire.
            Dim lstPages As List(Of CalteVanERP.POCO.GetOrderList_ResponseParam) = myHelper.DownloadOrderbyDate(New Date(2024, 5, 1), New Date(2024, 5, 30, 23, 59, 59), myStore)

            Dim myListRequests As List(Of LocalHttpRequest) = myServer.Requests
            ' Two list requests in order: page 1, then page 2 because page 1 said more.
            Assert.Equal({"1", "2"}, myListRequests.Select(Function(r) r.Query("page")).ToArray())
            For Each myRequest As LocalHttpRequest In myListRequests
                Assert.Equal("ERPTOKEN", myRequest.Headers("Access-Token"))
                ' The page size is 100, sent as a query value.
                Assert.Equal("100", myRequest.Query("limit"))
                Assert.Equal("2024-05-01", myRequest.Query("date_from"))
                ' Both bounds go as year-month-day with no time, so the end time does not push the
                ' range a day further.
                Assert.Equal("2024-05-30", myRequest.Query("date_to"))
            Next
            ' Order IDs are taken from all pages in order, giving 11 then 12.
            Dim lstOrderIDs As List(Of String) = lstPages.SelectMany(Function(p) p.response.order_list).Select(Function(o) CStr(o.order_id)).ToList()
            Assert.Equal({"11", "12"}, lstOrderIDs.ToArray())

            Dim sbError As New System.Text.StringBuilder
            ' Each ID from the list is read one by one. A failed read is written to sbError rather
            ' than thrown.
            Dim lstOrders As List(Of CalteVanERP.POCO.GetOrderByID_ResponseParam) = Await myManager.GetOrderByIDAsync(lstOrderIDs, Nothing, 2, sbError)

            ' Single: order 12's failed read leaves it out of the result instead of adding an
            ' empty entry.
            Dim myOrder As CalteVanERP.POCO.GetOrderByID_ResponseParam = lstOrders.Single()
            Assert.Equal(11L, myOrder.response.order_id)
            Assert.Equal("MP-11", myOrder.response.marketplace_order_id)
            Assert.Equal("Shopee SG", myOrder.response.channel.channel_name)
            Assert.Equal("018956", myOrder.response.recipient_address.postal_code)
            ' JSONResult keeps the raw reply text beside the parsed fields.
            Assert.Contains("""order_id"":11", myOrder.JSONResult)
            ' The error names the URL of the failed order read, so the failing order can be found
            ' from the log.
            Assert.Contains(myServer.BaseUrl & "/orders/12", sbError.ToString())
        End Using
    End Function

    <Fact>
    Public Sub Products_AFailedPageDownload_EndsPagingWithoutRereadingTheLastPage()
        ' Page 1 returns product 77; every other request, page 2 included, gets status 500.
        Using myServer As New LocalHttpServer(Function(r) If(r.Path.EndsWith("/1"), LocalHttpServer.Ok("{""success"":true,""data"":[{""id"":""77""}]}"),
                                                             Tuple.Create(500, "{""message"":""server error""}")))
            Dim myManager As SmartCalteVanManager = NewStoreManager(myServer)
            Dim lstPages As New List(Of SmartCalteVan_ProductAPI_GetProducts)

            ' The empty strings leave the optional filters unset.
            Dim blnResult As Boolean = myManager.GetProducts(lstPages, String.Empty, String.Empty, String.Empty)

            ' Exactly page 1 then page 2. A failed page ends paging; it is not retried, and page 1
            ' is not read again.
            Assert.Equal({"/api/getproductsbypage/1", "/api/getproductsbypage/2"}, myServer.Requests.Select(Function(r) r.Path).ToArray())
            ' A failed page makes the whole call False, even though one page loaded.
            Assert.False(blnResult)
            ' The page that did load is still handed back in lstPages.
            Assert.Equal("77", lstPages.Single().Data.Single().Id)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateProduct_AnHttpErrorGivesItsMessage()
        ' Every request gets status 500 with a JSON message body.
        Using myServer As New LocalHttpServer(Function(r) Tuple.Create(500, "{""message"":""server error""}"))
            Dim myManager As SmartCalteVanManager = NewStoreManager(myServer)
            Dim myProduct As New SmartCalteVan_ProductAPI_UpdateProduct_Product With {.model = "SKU-77", .price = "12.50", .quantity = 6}
            Dim strErrors As String = String.Empty

            Assert.False(myManager.UpdateProductByProductID(myProduct, "77", String.Empty, strErrors))
            ' The error text carries the HTTP status, so an HTTP failure is told apart from a
            ' service-level "success false".
            Assert.Contains("500", strErrors)
        End Using
    End Sub

    <Fact>
    Public Sub SyncQuantity_AFailedChannelUpdate_IsReportedAndKeepsTheStoresLastSyncDate()
        Using myServer As New LocalHttpServer(
            Function(r)
                ' The product update succeeds.
                If r.Path = "/api/updateproduct/77" Then Return LocalHttpServer.Ok("{""success"":true}")
                ' The marketplace inventory update answers success false with a message naming the
                ' channel.
                If r.Path = "/api/updatemarketplaceinventory" Then Return LocalHttpServer.Ok("{""success"":false,""message"":""Channel CH1 is offline""}")
                Return LocalHttpServer.Ok("{""success"":false}")
            End Function),
              myDb As New ScriptedDatabase(), myProcessor As New SmartTaskProcessor()
            ' The processor is used only for its controls and queue table; its task timer is
            ' switched off.
            myProcessor.tmrTaskExecutor.Enabled = False
            ' Store CV1 points at the local API, syncs for the whole company and has a
            ' LastSyncDate the test watches.
            myDb.Answer("SELECT * FROM AcCalteVanStore", JobTestData.NewTable("AcCalteVanStoreID,CalteVanAPIURL,CalteVanAPIKey,AcCompanyID,AutoSyncQuantitySelection,LastSyncDate,AcLocationID",
                                                                              {"CV1", myServer.BaseUrl & "/api", "RESTKEY", "HQ", "COMPANY", New Date(2024, 5, 1), ""}))
            ' One plain product whose stock of 6 differs from the channel quantity of 2, so the
            ' job has something to push.
            myDb.Answer("pfMarketplaceCalteVanSyncQuantityGetProductsByCompany", JobTestData.NewTable("CalteVan_ProductID,CalteVan_VariantOptionValueID,CalteVan_ProductSKU,CalteVan_ProductPrice,StockQuantity,CalteVan_Quantity",
                                                                                                       {"77", "", "SKU-77", "12.50", 6, 2}))
            ' A single channel, CH1, receives the inventory update.
            myDb.Answer("FROM AcCalteVanChannel", JobTestData.NewTable("SG_Channel_ID", {"CH1"}))
            ' The queue row only carries the connection string into SmartSyncManager.
            Dim drQueue As DataRow = myProcessor.dsTaskQueue.Tables("TaskQueue").NewRow()
            drQueue("DBConnectionString") = myDb.ConnectionString
            Dim mySync As New SmartSyncManager(drQueue) With {.pbarMaster = myProcessor.pbarMaster, .lblProgress = myProcessor.lblProgress}

            Dim strResult As String
            ' The job runs on an open connection that the test owns and closes.
            Using myConnection As New SqlClient.SqlConnection(myDb.ConnectionString)
                myConnection.Open()
                ' The job's return value is its report text, checked below.
                strResult = mySync.DoProcess_Sync_CalteVan_Quantity(myConnection)
            End Using

            ' The product update went through; the channel update did not.
            Assert.Contains("/api/updateproduct/77", myServer.Requests.Select(Function(r) r.Path))
            ' The report names the store and product whose update went wrong.
            Assert.Contains("Store ID: CV1, Product ID: 77", strResult)
            ' The channel's own message is passed into the report.
            Assert.Contains("Channel CH1 is offline", strResult)
            ' LastSyncDate stays, so the next run sends the product again.
            Assert.DoesNotContain(myDb.Requests, Function(r) r.Contains("UPDATE AcCalteVanStore SET LastSyncDate"))
        End Using
    End Sub

    <Fact>
    Public Sub ErpOrdersJob_ALineWithoutAKitFlag_IsSavedAsNoKit_WithTheCountryCode()
        Using myServer As New LocalHttpServer(
            Function(r)
                ' The list path returns one paid order, order 11, with more set to false.
                If r.Path.EndsWith("/orders") Then Return LocalHttpServer.Ok("{""code"":200,""response"":{""more"":false,""order_list"":[{""order_id"":11,""order_status"":""PAID""}]}}")
                ' Any other path returns order 11's details: a recipient with country name and
                ' code, and one product line with no kit flag field.
                Return LocalHttpServer.Ok("{""code"":200,""response"":{""order_id"":11,""currency"":""SGD"",""currency_value"":""1"",""total_amount"":""30.00"",""shipping_fee"":""0.00"",""order_time"":""2024-05-01 10:00:00""," &
                                          """recipient_address"":{""name"":""Eve"",""country"":""Singapore"",""country_code"":""SG""}," &
                                          """products"":[{""product_name"":""Mug"",""product_sku"":""MUG-1"",""quantity_purchased"":2,""price"":""15.00"",""total"":""30.00"",""item_id"":501}]}}")
            End Function),
              myDb As New ScriptedDatabase(), myProcessor As New SmartTaskProcessor()
            ' As above, the task timer is off so only the job under test runs.
            myProcessor.tmrTaskExecutor.Enabled = False
            ' The ERP service host the job uses is pointed at the local server.
            LocalWebRequestRedirect.Redirect("https://opensgapi.caltevan.co/", myServer.BaseUrl)
            ' One active ERP store. The 2 and 0 fill the async-limit and from-days columns.
            myDb.Answer("FROM AcCalteVanERPStore WHERE IsActive", JobTestData.NewTable("AcCalteVanERPStoreID,AcCalteVanERPStoreDesc,AcCompanyID,IsActive,StoreEmail,SecretKey,PartnerToken,AccessToken,SGE_OrderDownloadAsyncLimit,SGE_OrderDownloadFromDays",
                                                                                       {"E1", "ERP SG", "HQ", "Y", "", "", "", "ERPTOKEN", 2, 0}))
            ' The access token lookup returns the same token the store row holds.
            myDb.Answer("SELECT TOP(1) AccessToken", JobTestData.NewTable("AccessToken", {"ERPTOKEN"}))
            Dim drQueue As DataRow = myProcessor.dsTaskQueue.Tables("TaskQueue").NewRow()
            drQueue("DBConnectionString") = myDb.ConnectionString
            Dim mySync As New SmartSyncManager(drQueue) With {.pbarMaster = myProcessor.pbarMaster, .lblProgress = myProcessor.lblProgress}

            Dim strResult As String
            Using myConnection As New SqlClient.SqlConnection(myDb.ConnectionString)
                myConnection.Open()
                ' Without a context the job's awaits resume on the thread pool, not through the
                ' WinForms context of a control, which only a message loop runs.
                Dim myContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
                Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
                Try
                    ' Blocking on Result only completes because no context captures the job's
                    ' continuations. With a control's context installed, this wait would never
                    ' end.
                    strResult = mySync.DoProcess_Download_CalteVanERP_Orders(myConnection).Result
                Finally
                    ' The earlier context is restored even when the job throws.
                    Threading.SynchronizationContext.SetSynchronizationContext(myContext)
                End Try
            End Using

            ' The order is saved: the header with the country code, the line as no kit.
            Assert.Equal(String.Empty, strResult)
            ' The header and line procedures arrive in one batch. Splitting on line feeds gives
            ' one procedure call per line.
            Dim strCalls As String() = myDb.Requests.Single(Function(r) r.Contains("pfims51360AcCalteVanERPOrderDAddNewUpdateExists")).Split(ChrW(10))
            ' The header call carries the country name followed by its code.
            Assert.Contains("'Singapore', 'SG',", strCalls.Single(Function(c) c.Contains("pfims51360AcCalteVanERPOrderMAddNewUpdateExists")))
            ' The line ends with item ID 501 and then 'N' for the missing kit flag; a missing flag
            ' must not become 'Y' or NULL.
            Assert.EndsWith("'MUG-1', 2, 15.00, 30.00, 501, '', 0, '', 'N', 'SMART'", strCalls.Single(Function(c) c.Contains("pfims51360AcCalteVanERPOrderDAddNewUpdateExists")).Trim())
        End Using
    End Sub

End Class

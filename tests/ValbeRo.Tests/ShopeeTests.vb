Imports System.Linq
Imports Newtonsoft.Json.Linq
Imports ValbeRo.SmartShopee.V2
Imports ValbeRo.SmartShopee.V2.POCO

''' <summary>
''' Download_Shopee_Orders and Sync_Shopee_Quantity: the v2 calls the jobs make through
''' SmartShopeeOPHelperV2 and SmartShopeeOPManagerV2, signed with the partner key, against the API
''' URL of the AcShopeeStore row.
''' </summary>
Public Class ShopeeTests

    ''' <summary>The AcShopeeStore row of the shop, its API URL the local server.</summary>
    Private Shared Function NewStore(paramServer As LocalHttpServer) As SmartShopeeOPStoreV2
        ' The AcShopeeStore columns and values come in pairs. The ones signing depends on are
        ' partner 2001, key PKEY and shop 3003; ShopeeAPIURL is the local server.
        Dim drStore As DataRow = NewStoreRow("AcShopeeStoreID", "SP1", "ACShopeeStoreDesc", "Shopee MY", "IsActive", "Y", "ShopeePartnerID", "2001",
                                             "ShopeePartnerKey", "PKEY", "ShopeeShopID", "3003", "ShopeeShopName", "", "ShopeeShopDescription", "",
                                             "ShopeeShopCountry", "MY", "ShopeeAccessToken", "", "RefreshToken", "", "RefreshTokenDateGenerated", Now,
                                             "RefreshTokenDateExpire", Now, "AccessTokenExpireIn", 0, "AccessTokenDateExpiry", Now,
                                             "AccessTokenDateGenerated", Now, "ShopeeAuthorizeCode", "", "ShopeeAPIURL", paramServer.BaseUrl)
        Return New SmartShopeeOPStoreV2(drStore)
    End Function

    ''' <summary>The manager as SmartShopeeOPManagerV2Factory builds it once it has the shop's token.</summary>
    Private Shared Function NewManager(paramServer As LocalHttpServer) As SmartShopeeOPManagerV2
        Dim myStore As SmartShopeeOPStoreV2 = NewStore(paramServer)
        ' "TOKEN" is the access token AssertSignedShopCall expects on every shop call.
        Return New SmartShopeeOPManagerV2(myStore.ShopeeAPIURL, myStore.ShopeePartnerID, myStore.ShopeePartnerKey, myStore.ShopeeShopID, "TOKEN")
    End Function

    ''' <summary>
    ''' Checks the query values every signed shop call carries.
    ''' </summary>
    Private Shared Sub AssertSignedShopCall(paramRequest As LocalHttpRequest)
        Assert.Equal("2001", paramRequest.Query("partner_id"))
        Assert.Equal("3003", paramRequest.Query("shop_id"))
        Assert.Equal("TOKEN", paramRequest.Query("access_token"))
        ' The signature is HmacHex with key PKEY over partner ID, path, timestamp, access token
        ' and shop ID joined with no separator. For the order list this is
        ' "2001/api/v2/order/get_order_list" + timestamp + "TOKEN3003".
        Assert.Equal(HmacHex("PKEY", "2001" & paramRequest.Path & paramRequest.Query("timestamp") & "TOKEN3003"), paramRequest.Query("sign"))
    End Sub

    <Fact>
    Public Sub OrdersByDate_PagesWithTheCursor_DetailsMapped_AndAnErrorReplyThrows()
        Using myServer As New LocalHttpServer(
            Function(r)
                If r.Path.EndsWith("/get_order_list") Then
                    ' Only cursor "0" reports more pages, and each reply's order is "SN" plus the
                    ' cursor. The second request, with cursor "100", gives SN100 and ends the
                    ' paging.
                    Dim blnMore As Boolean = r.Query("cursor") = "0"
                    Return LocalHttpServer.Ok(String.Format("{{""error"":"""",""message"":"""",""response"":{{""more"":{0},""order_list"":[{{""order_sn"":""SN{1}""}}]}}}}",
                                                            blnMore.ToString().ToLower(), r.Query("cursor")))
                End If
                ' The "BAD" order gets an error body with HTTP 200. Any other detail request gets
                ' order SN0 with one item line.
                If r.Query("order_sn_list") = "BAD" Then Return LocalHttpServer.Ok("{""error"":""error_auth"",""message"":""Invalid access_token."",""request_id"":""r1""}")
                Return LocalHttpServer.Ok("{""error"":"""",""response"":{""order_list"":[{""order_sn"":""SN0"",""order_status"":""READY_TO_SHIP"",""total_amount"":45.9," &
                                          """recipient_address"":{""name"":""Bob"",""city"":""Ipoh"",""zipcode"":""30000""}," &
                                          """item_list"":[{""item_id"":111,""item_sku"":""SKU-1"",""model_id"":222,""model_quantity_purchased"":3,""model_discounted_price"":15.3}]}]}}")
            End Function)
            Dim myManager As SmartShopeeOPManagerV2 = NewManager(myServer)
            Dim myHelper As New SmartShopeeOPHelperV2

            ' The from-value has a 15:00 time and the to-value is midnight. The requests below
            ' show whole days: time_from is that day's 00:00:00 and time_to its 23:59:59.
            Dim lstPages As List(Of Order_GetOrderList_Response) = myHelper.GetAllShopeeOrdersByDate(myManager, New Date(2024, 5, 1, 15, 0, 0), New Date(2024, 5, 1))

            Assert.Equal({"SN0", "SN100"}, lstPages.Select(Function(p) p.response.order_list.Single().order_sn).ToArray())
            Dim myListRequests As List(Of LocalHttpRequest) = myServer.Requests
            ' The first reply had no next-cursor field, yet the second request sends "100", the
            ' same as page_size.
            Assert.Equal({"0", "100"}, myListRequests.Select(Function(r) r.Query("cursor")).ToArray())
            For Each myRequest As LocalHttpRequest In myListRequests
                Assert.Equal("/api/v2/order/get_order_list", myRequest.Path)
                Assert.Equal("create_time", myRequest.Query("time_range_field"))
                ' New DateTimeOffset from a plain Date takes the local offset, so the expected
                ' seconds are local-time day bounds.
                Assert.Equal(New DateTimeOffset(New Date(2024, 5, 1)).ToUnixTimeSeconds().ToString(), myRequest.Query("time_from"))
                Assert.Equal(New DateTimeOffset(New Date(2024, 5, 1, 23, 59, 59)).ToUnixTimeSeconds().ToString(), myRequest.Query("time_to"))
                Assert.Equal("100", myRequest.Query("page_size"))
                AssertSignedShopCall(myRequest)
            Next

            Dim myOrder As Order_GetOrderDetail_Response.Order_List = myHelper.GetShopeeOrderDetailsByOrderID(myManager, {"SN0"}).response.order_list.Single()
            Dim myDetailRequest As LocalHttpRequest = myServer.Requests.Last()
            Assert.Equal("/api/v2/order/get_order_detail", myDetailRequest.Path)
            AssertSignedShopCall(myDetailRequest)
            ' Only item_list is required among the comma-separated optional fields. The item
            ' asserts below rely on it.
            Assert.Contains("item_list", myDetailRequest.Query("response_optional_fields").Split(","c))
            Assert.Equal("READY_TO_SHIP", myOrder.order_status)
            ' total_amount maps to Decimal, so 45.9 compares exactly as 45.9D.
            Assert.Equal(45.9D, myOrder.total_amount)
            Assert.Equal("Ipoh", myOrder.recipient_address.city)
            ' model_id maps to an unsigned 64-bit value.
            Assert.Equal(222UL, myOrder.item_list.Single().model_id)
            Assert.Equal(3, myOrder.item_list.Single().model_quantity_purchased)
            Assert.Equal(15.3D, myOrder.item_list.Single().model_discounted_price)

            ' An error reply (HTTP 200 with an error field) reaches the job as the exception whose
            ' message it logs.
            Dim myError As ShopeeV2OPAPI_WebException = Assert.Throws(Of ShopeeV2OPAPI_WebException)(Sub() myHelper.GetShopeeOrderDetailsByOrderID(myManager, {"BAD"}))
            ' GetShopeeErrorApiPOCO reads the error body, so the server's message reaches the job
            ' unchanged.
            Assert.Equal("Invalid access_token.", myError.GetShopeeErrorApiPOCO().message)
        End Using
    End Sub

    ''' <summary>
    ''' Refresh_Shopee_Sync_Access_Token through the partner-key gateway: what Fetch refuses to send
    ''' and how it reads the gateway's reply.
    ''' </summary>
    <Fact>
    Public Sub PartnerKeyGateway_RefusesUnsafeSettings_AndChecksTheKeyReply()
        Dim myRefused As SmartShopeePartnerKeyResult = SmartShopeePartnerKeyGateway.Fetch("http://localhost:1", "GWTOKEN", False)
        Assert.Equal(SmartShopeePartnerKeyOutcome.NotConfigured, myRefused.Outcome)
        Assert.Equal("the gateway URL must start with https://", myRefused.Detail)
        Assert.Equal(SmartShopeePartnerKeyOutcome.NotConfigured, SmartShopeePartnerKeyGateway.Fetch("https://localhost:1", "GW TOKEN", True).Outcome)

        ' refresh_after_at is 16:30:45.5 UTC, and refresh_after_at_malaysia is 00:30:45 the next
        ' day, eight hours later on the wall clock. The extra nested "note" field does not cause a
        ' refusal.
        Dim strReply As String = "{""environment"":""production"",""partner_id"":""2001"",""partner_key"":""k3y-Value"",""refresh_after_at"":""2024-05-01T16:30:45.5Z""," &
                                 """refresh_after_at_malaysia"":""2024-05-02T00:30:45"",""revision"":""r7"",""note"":{""any"":[1,2]}}"
        Dim myResult As New SmartShopeePartnerKeyResult
        Assert.True(SmartShopeePartnerKeyGateway.ParseSuccessBody(strReply, "production", myResult))
        Assert.Equal(SmartShopeePartnerKeyOutcome.Success, myResult.Outcome)
        Assert.Equal("2001", myResult.PartnerID)
        Assert.Equal("k3y-Value", myResult.PartnerKey)
        ' ExpireTime takes the Malaysia wall-clock value, whole seconds only.
        Assert.Equal(New Date(2024, 5, 2, 0, 30, 45), myResult.ExpireTime)

        ' The Malaysia wall clock must be the same instant; a key for the other environment or a
        ' repeated field is refused and leaves no key behind.
        Assert.False(SmartShopeePartnerKeyGateway.ParseSuccessBody(strReply.Replace("00:30:45", "01:30:45"), "production", myResult))
        Assert.Equal(SmartShopeePartnerKeyOutcome.InvalidResponse, myResult.Outcome)
        ' The partner key left behind from the previous parse is cleared on refusal, so no key is
        ' kept.
        Assert.Equal(String.Empty, myResult.PartnerKey)
        ' A production reply parsed for a "sandbox" request is refused.
        Assert.False(SmartShopeePartnerKeyGateway.ParseSuccessBody(strReply, "sandbox", myResult))
        Assert.Equal("environment does not match the request", myResult.Detail)
        ' A second partner_key is inserted before "revision", so the key appears twice in one
        ' reply.
        Assert.False(SmartShopeePartnerKeyGateway.ParseSuccessBody(strReply.Replace("""revision""", """partner_key"":""x"",""revision"""), "production", myResult))
        Assert.Equal("partner_key appears more than once", myResult.Detail)
    End Sub

    <Fact>
    Public Sub UpdateStock_PostsTheModelStock_AndReadsTheFailureList()
        ' One model succeeds with stock 7 and model 223 fails, so both lists of the reply are
        ' read.
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok("{""error"":"""",""response"":{""success_list"":[{""model_id"":222,""stock"":7}]," &
                                                                              """failure_list"":[{""model_id"":223,""failed_reason"":""model is locked""}]}}"))
            Dim myManager As SmartShopeeOPManagerV2 = NewManager(myServer)
            ' The stock list as DoProcess_Sync_Shopee_Quantity builds it for one model.
            Dim myStock As New Product_UpdateStock_RequestBody.StockList With {
                .model_id = 222UL,
                .seller_stock = {New Product_UpdateStock_RequestBody.SellerStock With {.stock = 7}}}

            ' The item ID goes as its own argument, and the stock list carries the model and its
            ' seller stock.
            Dim myResponse As Product_UpdateStock_Response = myManager.Product_UpdateStock(111UL, {myStock})

            Dim myRequest As LocalHttpRequest = myServer.Requests.Single()
            Assert.Equal("POST", myRequest.Method)
            Assert.Equal("/api/v2/product/update_stock", myRequest.Path)
            AssertSignedShopCall(myRequest)
            Dim myBody As JObject = JObject.Parse(myRequest.Body)
            Assert.Equal(111, CInt(myBody("item_id")))
            Assert.Equal(222, CInt(myBody.SelectToken("stock_list[0].model_id")))
            Assert.Equal(7, CInt(myBody.SelectToken("stock_list[0].seller_stock[0].stock")))
            ' A seller stock entry with no location has no location_id key in the sent JSON.
            Assert.Null(myBody.SelectToken("stock_list[0].seller_stock[0].location_id"))

            Assert.Equal(7, myResponse.response.success_list.Single().stock)
            Assert.Equal("model is locked", myResponse.response.failure_list.Single().failed_reason)
        End Using
    End Sub

    <Fact>
    Public Sub SyncQuantity_AStoreWhoseStockCallOrSaveFails_KeepsItsLastSyncDate()
        Using myServer As New LocalHttpServer(
            Function(r)
                ' Shop 3003 (SP1) gets an error_busy reply. Any other shop (SP2) gets success for
                ' model 222.
                If r.Query("shop_id") = "3003" Then Return LocalHttpServer.Ok("{""error"":""error_busy"",""message"":""System busy.""}")
                Return LocalHttpServer.Ok("{""error"":"""",""response"":{""success_list"":[{""model_id"":222,""stock"":7}],""failure_list"":[]}}")
            End Function),
              myDb As New ScriptedDatabase()
            ' One product row, item 111, variation 222, SKU-1, stock 7 against 3 on the
            ' marketplace, is served to both stores.
            myDb.Answer("pfMarketplaceShopeeSyncQuantityGetProductsByLocation", JobTestData.NewTable("ShopeeItemID,ShopeeItemVariationID,ShopeeItemSKU,StockQuantity,ShopeeStock", {"111", "222", "SKU-1", 7, 3}))
            ' Saving the pushed stock fails with "Timeout expired", which reaches SP2's line in
            ' the result.
            myDb.Fail("EXEC pfMarketplaceShopeeProductUpdateStock", "Timeout expired")

            ' SP1's stock call is refused; SP2's is taken but its stock cannot be saved.
            Dim strResult As String = DoRunJob(myServer, myDb, Function(s, c) s.DoProcess_Sync_Shopee_Quantity(c), "3003", "4004")

            ' SP1's line is pinned only up to "Error: ", not the text after it.
            Assert.Contains("Store: SP1, SKU: SKU-1, Error: ", strResult)
            Assert.Contains("Store: SP2, Product ID: 111, Variation ID: 222, Error: Timeout expired", strResult)
            ' Neither store's window moves on, so the next run sends the product again.
            Assert.DoesNotContain(myDb.Requests, Function(r) r.Contains("UPDATE AcShopeeStore SET LastSyncDate"))
        End Using
    End Sub

    <Fact>
    Public Sub SaveOrder_StoresTheDiscountedPriceOfALineWithoutAnOriginalPrice()
        ' Every call, such as the tracking-number lookup, gets the same reply carrying tracking
        ' number TRK1.
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok("{""error"":"""",""response"":{""order_sn"":""SN0"",""tracking_number"":""TRK1""}}")),
              myDb As New ScriptedDatabase()
            Dim myManager As SmartShopeeOPManagerV2 = NewManager(myServer)
            Dim myStore As SmartShopeeOPStoreV2 = NewStore(myServer)
            ' The order as get_order_detail sends it: the line carries a discounted price and no
            ' original price.
            Dim myOrder As Order_GetOrderDetail_Response.Order_List = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Order_GetOrderDetail_Response.Order_List)(
                "{""order_sn"":""SN0"",""order_status"":""READY_TO_SHIP"",""total_amount"":45.9,""recipient_address"":{""name"":""Bob"",""city"":""Ipoh""}," &
                """item_list"":[{""item_id"":111,""item_sku"":""SKU-1"",""model_id"":222,""model_quantity_purchased"":3,""model_discounted_price"":15.3}]}")

            Using myConnection As New SqlClient.SqlConnection(myDb.ConnectionString)
                myConnection.Open()
                Dim myHelper As New SmartShopeeOPHelperV2
                ' The order is saved over an opened connection to the scripted database, with 0D
                ' and company "HQ".
                myHelper.DoSaveShopeeOrderByOrderID("SN0", myStore, myManager, myOrder, 0D, "HQ", myConnection)
            End Using

            ' Single: exactly one order line call is made for the one item.
            Dim strLine As String = myDb.Requests.Single(Function(r) r.StartsWith("pfims50960AcShopeeOrderDAddNewUpdateExists"))
            ' The missing original price is stored as "0", and the discounted price 15.3 is kept.
            Assert.Equal("0", JobTestData.ValueOf(strLine, "SHP_Variation_Original_Price"))
            Assert.Equal("15.3", JobTestData.ValueOf(strLine, "SHP_Variation_Discounted_Price"))
        End Using
    End Sub

    ''' <summary>
    ''' Runs one SmartSyncManager job as the task processor does, on the AcShopeeStore rows of the
    ''' shop IDs given (stores SP1, SP2, ... in that order), their API URL the local server.
    ''' </summary>
    Private Shared Function DoRunJob(paramServer As LocalHttpServer, paramDb As ScriptedDatabase, paramJob As Func(Of SmartSyncManager, SqlClient.SqlConnection, String), ParamArray paramShopIDs As String()) As String
        ' Row n gets store ID "SP" & n + 1 and the nth shop ID, with the column order of the table
        ' below. All rows share the token, API URL, location L1 and one LastSyncDate.
        Dim myRows As Object()() = paramShopIDs.Select(Function(s, n) New Object() {"SP" & (n + 1).ToString(), "HQ", "Shop", "Y", "2001", "PKEY", s, "", "", "MY", "TOKEN", "", Now, Now, 0, Now, Now, "",
                                                                                  paramServer.BaseUrl, 1, "N", "N", "LOCATION", New Date(2024, 5, 1), "L1"}).ToArray()
        ' Any access-token lookup gets "TOKEN", the value AssertSignedShopCall expects.
        paramDb.Answer("SELECT TOP(1) ShopeeAccessToken", JobTestData.NewTable("ShopeeAccessToken", {"TOKEN"}))
        paramDb.Answer("FROM AcShopeeStore", JobTestData.NewTable("AcShopeeStoreID,AcCompanyID,ACShopeeStoreDesc,IsActive,ShopeePartnerID,ShopeePartnerKey,ShopeeShopID,ShopeeShopName,ShopeeShopDescription," &
                                                                  "ShopeeShopCountry,ShopeeAccessToken,RefreshToken,RefreshTokenDateGenerated,RefreshTokenDateExpire,AccessTokenExpireIn,AccessTokenDateExpiry," &
                                                                  "AccessTokenDateGenerated,ShopeeAuthorizeCode,ShopeeAPIURL,SHP_OrderDownloadFromDays,IsMatchWithStockID,IsMatchWithBarcode,AutoSyncQuantitySelection,LastSyncDate,AcLocationID", myRows))
        Using myProcessor As New SmartTaskProcessor(), myConnection As New SqlClient.SqlConnection(paramDb.ConnectionString)
            ' The task timer is turned off, so the processor runs no task of its own during the
            ' job.
            myProcessor.tmrTaskExecutor.Enabled = False
            ' The queue row is never added to its table. The manager only reads its
            ' DBConnectionString.
            Dim drQueue As DataRow = myProcessor.dsTaskQueue.Tables("TaskQueue").NewRow()
            drQueue("DBConnectionString") = paramDb.ConnectionString
            myConnection.Open()
            ' The processor's progress bar and label are handed to the manager, and the job's
            ' returned text becomes the result.
            Return paramJob(New SmartSyncManager(drQueue) With {.pbarMaster = myProcessor.pbarMaster, .lblProgress = myProcessor.lblProgress}, myConnection)
        End Using
    End Function

    ''' <summary>Every value a procedure call passed for paramName, in order.</summary>
    Private Shared Function DoValuesOf(paramCall As String, paramName As String) As String()
        ' Each value is every character after " @" + paramName + "=" up to the next \x01 character
        ' or the end. Example: " @SHP_Stock=7" followed by \x01 gives "7".
        Return Text.RegularExpressions.Regex.Matches(paramCall, " @" & paramName & "=([^\x01]*)").Cast(Of Text.RegularExpressions.Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub DownloadOrders_StoresTheBuyerTotalOfAnOrderPaidWithoutCoins_AndReportsAStoreWhoseOrderListFails()
        Using myServer As New LocalHttpServer(
            Function(r)
                If r.Path.EndsWith("/get_order_list") Then
                    ' Shop 4004 (SP2) gets HTTP 500 on its order list. Shop 3003 gets order SN1
                    ' with no further pages.
                    If r.Query("shop_id") = "4004" Then Return Tuple.Create(500, "{""error"":""error_server"",""message"":""Something went wrong.""}")
                    Return LocalHttpServer.Ok("{""error"":"""",""response"":{""more"":false,""order_list"":[{""order_sn"":""SN1""}]}}")
                End If
                If r.Path.EndsWith("/get_escrow_detail") Then
                    ' The buyer paid 50.5 with no coins, while escrow_amount is 40.1.
                    Return LocalHttpServer.Ok("{""error"":"""",""response"":{""order_sn"":""SN1"",""buyer_payment_info"":{""shipping_fee"":5.0}," &
                                              """order_income"":{""buyer_total_amount"":50.5,""coins"":0,""escrow_amount"":40.1,""seller_voucher_code"":[],""items"":[]}}}")
                End If
                If r.Path.EndsWith("/get_tracking_number") Then Return LocalHttpServer.Ok("{""error"":"""",""response"":{""tracking_number"":""TRK1""}}")
                ' Any other path gets an empty order list.
                Return LocalHttpServer.Ok("{""error"":"""",""response"":{""order_list"":[]}}")
            End Function),
              myDb As New ScriptedDatabase()

            Dim strResult As String = DoRunJob(myServer, myDb, Function(s, c) s.DoProcess_Download_Shopee_Orders(c), "3003", "4004")

            Dim strEscrow As String = myDb.Requests.Single(Function(r) r.StartsWith("pfMarketplaceShopeeEscrowMAddNewUpdateExists"))
            ' SHP_Total_Amount holds the buyer total, 50.5, not the escrow amount, 40.1.
            Assert.Equal("50.5", JobTestData.ValueOf(strEscrow, "SHP_Total_Amount"))
            ' The second store's failed order list reaches the returned text.
            Assert.Contains("Error downloading orders from SP2", strResult)
            ' The error code and message are joined by a space in the returned text.
            Assert.Contains("error_server Something went wrong.", strResult)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadProducts_StockAtTwoLocationsAndAVariantWithoutPrice_SendEachParameterOnce()
        Using myServer As New LocalHttpServer(
            Function(r)
                ' One item, 111, and no next page, so the item list is requested once.
                If r.Path.EndsWith("/get_item_list") Then Return LocalHttpServer.Ok("{""error"":"""",""response"":{""has_next_page"":false,""item"":[{""item_id"":111}]}}")
                If r.Path.EndsWith("/get_item_base_info") Then
                    Return LocalHttpServer.Ok("{""error"":"""",""response"":{""item_list"":[{""item_id"":111,""item_name"":""Mug"",""item_sku"":""SKU-1"",""item_status"":""NORMAL""," &
                                              """description_type"":""normal"",""description"":""A mug"",""price_info"":[{""currency"":""MYR"",""original_price"":20,""current_price"":18}]," &
                                              """stock_info_v2"":{""seller_stock"":[{""location_id"":""L1"",""stock"":3},{""location_id"":""L2"",""stock"":4}]}," &
                                              """image"":{""image_url_list"":[]},""weight"":""0.5"",""dimension"":{},""has_model"":true}]}}")
                End If
                ' Any other path gets model 222, with stock 5 at L1 and 6 at L2 (11 in all) and no
                ' price info.
                Return LocalHttpServer.Ok("{""error"":"""",""response"":{""model"":[{""model_id"":222,""model_sku"":""SKU-1-R"",""model_name"":""Red""," &
                                          """stock_info_v2"":{""summary_info"":{},""seller_stock"":[{""location_id"":""L1"",""stock"":5},{""location_id"":""L2"",""stock"":6}]},""pre_order"":{}}]}}")
            End Function),
              myDb As New ScriptedDatabase()

            Dim strResult As String = DoRunJob(myServer, myDb, Function(s, c) s.DoProcess_Download_Shopee_Products(c), "3003")

            ' An empty result means the job reported no error.
            Assert.Equal(String.Empty, strResult)
            ' Stock held at two locations goes as one summed value, and a variant without price
            ' info sends its price once, as 0.
            Dim strProduct As String = myDb.Requests.Single(Function(r) r.StartsWith("pfMarketplaceShopeeProductAddNewUpdateExists"))
            ' One SHP_Stock value, 7 = 3 + 4, so the locations are summed rather than sent once
            ' per location.
            Assert.Equal({"7"}, DoValuesOf(strProduct, "SHP_Stock"))
            Dim strVariant As String = myDb.Requests.Single(Function(r) r.StartsWith("pfMarketplaceShopeeProductVarianceAddNewUpdateExists"))
            Assert.Equal({"11"}, DoValuesOf(strVariant, "SHP_Variation_Stock"))
            ' The variant without price info sends SHP_Variation_Price once, as "0".
            Assert.Equal({"0"}, DoValuesOf(strVariant, "SHP_Variation_Price"))
        End Using
    End Sub

End Class

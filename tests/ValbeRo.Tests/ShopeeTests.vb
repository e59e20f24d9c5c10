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
        Return New SmartShopeeOPManagerV2(myStore.ShopeeAPIURL, myStore.ShopeePartnerID, myStore.ShopeePartnerKey, myStore.ShopeeShopID, "TOKEN")
    End Function

    Private Shared Sub AssertSignedShopCall(paramRequest As LocalHttpRequest)
        Assert.Equal("2001", paramRequest.Query("partner_id"))
        Assert.Equal("3003", paramRequest.Query("shop_id"))
        Assert.Equal("TOKEN", paramRequest.Query("access_token"))
        Assert.Equal(HmacHex("PKEY", "2001" & paramRequest.Path & paramRequest.Query("timestamp") & "TOKEN3003"), paramRequest.Query("sign"))
    End Sub

    <Fact>
    Public Sub OrdersByDate_PagesWithTheCursor_DetailsMapped_AndAnErrorReplyThrows()
        Using myServer As New LocalHttpServer(
            Function(r)
                If r.Path.EndsWith("/get_order_list") Then
                    Dim blnMore As Boolean = r.Query("cursor") = "0"
                    Return LocalHttpServer.Ok(String.Format("{{""error"":"""",""message"":"""",""response"":{{""more"":{0},""order_list"":[{{""order_sn"":""SN{1}""}}]}}}}",
                                                            blnMore.ToString().ToLower(), r.Query("cursor")))
                End If
                If r.Query("order_sn_list") = "BAD" Then Return LocalHttpServer.Ok("{""error"":""error_auth"",""message"":""Invalid access_token."",""request_id"":""r1""}")
                Return LocalHttpServer.Ok("{""error"":"""",""response"":{""order_list"":[{""order_sn"":""SN0"",""order_status"":""READY_TO_SHIP"",""total_amount"":45.9," &
                                          """recipient_address"":{""name"":""Bob"",""city"":""Ipoh"",""zipcode"":""30000""}," &
                                          """item_list"":[{""item_id"":111,""item_sku"":""SKU-1"",""model_id"":222,""model_quantity_purchased"":3,""model_discounted_price"":15.3}]}]}}")
            End Function)
            Dim myManager As SmartShopeeOPManagerV2 = NewManager(myServer)
            Dim myHelper As New SmartShopeeOPHelperV2

            Dim lstPages As List(Of Order_GetOrderList_Response) = myHelper.GetAllShopeeOrdersByDate(myManager, New Date(2024, 5, 1, 15, 0, 0), New Date(2024, 5, 1))

            Assert.Equal({"SN0", "SN100"}, lstPages.Select(Function(p) p.response.order_list.Single().order_sn).ToArray())
            Dim myListRequests As List(Of LocalHttpRequest) = myServer.Requests
            Assert.Equal({"0", "100"}, myListRequests.Select(Function(r) r.Query("cursor")).ToArray())
            For Each myRequest As LocalHttpRequest In myListRequests
                Assert.Equal("/api/v2/order/get_order_list", myRequest.Path)
                Assert.Equal("create_time", myRequest.Query("time_range_field"))
                Assert.Equal(New DateTimeOffset(New Date(2024, 5, 1)).ToUnixTimeSeconds().ToString(), myRequest.Query("time_from"))
                Assert.Equal(New DateTimeOffset(New Date(2024, 5, 1, 23, 59, 59)).ToUnixTimeSeconds().ToString(), myRequest.Query("time_to"))
                Assert.Equal("100", myRequest.Query("page_size"))
                AssertSignedShopCall(myRequest)
            Next

            Dim myOrder As Order_GetOrderDetail_Response.Order_List = myHelper.GetShopeeOrderDetailsByOrderID(myManager, {"SN0"}).response.order_list.Single()
            Dim myDetailRequest As LocalHttpRequest = myServer.Requests.Last()
            Assert.Equal("/api/v2/order/get_order_detail", myDetailRequest.Path)
            AssertSignedShopCall(myDetailRequest)
            Assert.Contains("item_list", myDetailRequest.Query("response_optional_fields").Split(","c))
            Assert.Equal("READY_TO_SHIP", myOrder.order_status)
            Assert.Equal(45.9D, myOrder.total_amount)
            Assert.Equal("Ipoh", myOrder.recipient_address.city)
            Assert.Equal(222UL, myOrder.item_list.Single().model_id)
            Assert.Equal(3, myOrder.item_list.Single().model_quantity_purchased)
            Assert.Equal(15.3D, myOrder.item_list.Single().model_discounted_price)

            ' An error reply (HTTP 200 with an error field) reaches the job as the exception whose
            ' message it logs.
            Dim myError As ShopeeV2OPAPI_WebException = Assert.Throws(Of ShopeeV2OPAPI_WebException)(Sub() myHelper.GetShopeeOrderDetailsByOrderID(myManager, {"BAD"}))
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

        Dim strReply As String = "{""environment"":""production"",""partner_id"":""2001"",""partner_key"":""k3y-Value"",""refresh_after_at"":""2024-05-01T16:30:45.5Z""," &
                                 """refresh_after_at_malaysia"":""2024-05-02T00:30:45"",""revision"":""r7"",""note"":{""any"":[1,2]}}"
        Dim myResult As New SmartShopeePartnerKeyResult
        Assert.True(SmartShopeePartnerKeyGateway.ParseSuccessBody(strReply, "production", myResult))
        Assert.Equal(SmartShopeePartnerKeyOutcome.Success, myResult.Outcome)
        Assert.Equal("2001", myResult.PartnerID)
        Assert.Equal("k3y-Value", myResult.PartnerKey)
        Assert.Equal(New Date(2024, 5, 2, 0, 30, 45), myResult.ExpireTime)

        ' The Malaysia wall clock must be the same instant; a key for the other environment or a
        ' repeated field is refused and leaves no key behind.
        Assert.False(SmartShopeePartnerKeyGateway.ParseSuccessBody(strReply.Replace("00:30:45", "01:30:45"), "production", myResult))
        Assert.Equal(SmartShopeePartnerKeyOutcome.InvalidResponse, myResult.Outcome)
        Assert.Equal(String.Empty, myResult.PartnerKey)
        Assert.False(SmartShopeePartnerKeyGateway.ParseSuccessBody(strReply, "sandbox", myResult))
        Assert.Equal("environment does not match the request", myResult.Detail)
        Assert.False(SmartShopeePartnerKeyGateway.ParseSuccessBody(strReply.Replace("""revision""", """partner_key"":""x"",""revision"""), "production", myResult))
        Assert.Equal("partner_key appears more than once", myResult.Detail)
    End Sub

    <Fact>
    Public Sub UpdateStock_PostsTheModelStock_AndReadsTheFailureList()
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok("{""error"":"""",""response"":{""success_list"":[{""model_id"":222,""stock"":7}]," &
                                                                              """failure_list"":[{""model_id"":223,""failed_reason"":""model is locked""}]}}"))
            Dim myManager As SmartShopeeOPManagerV2 = NewManager(myServer)
            ' The stock list as DoProcess_Sync_Shopee_Quantity builds it for one model.
            Dim myStock As New Product_UpdateStock_RequestBody.StockList With {
                .model_id = 222UL,
                .seller_stock = {New Product_UpdateStock_RequestBody.SellerStock With {.stock = 7}}}

            Dim myResponse As Product_UpdateStock_Response = myManager.Product_UpdateStock(111UL, {myStock})

            Dim myRequest As LocalHttpRequest = myServer.Requests.Single()
            Assert.Equal("POST", myRequest.Method)
            Assert.Equal("/api/v2/product/update_stock", myRequest.Path)
            AssertSignedShopCall(myRequest)
            Dim myBody As JObject = JObject.Parse(myRequest.Body)
            Assert.Equal(111, CInt(myBody("item_id")))
            Assert.Equal(222, CInt(myBody.SelectToken("stock_list[0].model_id")))
            Assert.Equal(7, CInt(myBody.SelectToken("stock_list[0].seller_stock[0].stock")))
            Assert.Null(myBody.SelectToken("stock_list[0].seller_stock[0].location_id"))

            Assert.Equal(7, myResponse.response.success_list.Single().stock)
            Assert.Equal("model is locked", myResponse.response.failure_list.Single().failed_reason)
        End Using
    End Sub

    <Fact>
    Public Sub SaveOrder_StoresTheDiscountedPriceOfALineWithoutAnOriginalPrice()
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
                myHelper.DoSaveShopeeOrderByOrderID("SN0", myStore, myManager, myOrder, 0D, "HQ", myConnection)
            End Using

            Dim strLine As String = myDb.Requests.Single(Function(r) r.StartsWith("pfims50960AcShopeeOrderDAddNewUpdateExists"))
            Assert.Equal("0", JobTestData.ValueOf(strLine, "SHP_Variation_Original_Price"))
            Assert.Equal("15.3", JobTestData.ValueOf(strLine, "SHP_Variation_Discounted_Price"))
        End Using
    End Sub

End Class

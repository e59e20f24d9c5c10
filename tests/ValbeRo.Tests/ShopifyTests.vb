Imports System.Linq
Imports Newtonsoft.Json.Linq
Imports ValbeRo.Shopify

''' <summary>
''' SHOPIFY_DOWNLOAD_ORDERS and SHOPIFY_SYNC_QUANTITY: the GraphQL calls SmartShopifyManager makes
''' for the jobs against the shop domain of the AcShopifyStore row, and what it maps back.
''' </summary>
Public Class ShopifyTests

    ''' <summary>
    ''' Canned OAuth reply that every token request in these tests receives; NEWTOKEN is the value
    ''' the tests then expect in the X-Shopify-Access-Token header and in the persist callback.
    ''' </summary>
    Private Const TokenReply As String = "{""access_token"":""NEWTOKEN"",""scope"":""read_orders,write_inventory"",""expires_in"":86399}"

    ''' <summary>
    ''' Builds a store whose shop domain is the local server's base URL, so every token and GraphQL
    ''' call goes to the test server. The accepted source names are given as "web, pos" with a
    ''' space, and the store's location GID is the one later passed to the inventory calls.
    ''' </summary>
    Private Shared Function NewStore(paramServer As LocalHttpServer, paramAccessToken As String) As SmartShopifyStore
        Return New SmartShopifyStore(NewStoreRow("AcShopifyStoreID", "SF1", "AcCompanyID", "HQ", "ShopifyShopDomain", paramServer.BaseUrl,
                                                 "ShopifyClientID", "CID", "ShopifyClientSecret", "CSECRET", "ShopifyAccessToken", paramAccessToken,
                                                 "ShopifyAPIVersion", "2025-07", "ShopifyLocationGID", "gid://shopify/Location/5",
                                                 "SHP_AcceptedSourceNames", "web, pos"))
    End Function

    <Fact>
    Public Sub OrdersPage_GetsATokenFirst_FiltersBySource_AndMapsAnOrderWithWithheldAddress()
        ' The page holds a single order with data plus a top-level ACCESS_DENIED error on its
        ' shippingAddress. The test shows a partial GraphQL error like this still yields the rest
        ' of the order. The line's own sku is empty while its variant carries TEE-M.
        Dim strOrders As String = "{""data"":{""orders"":{""pageInfo"":{""hasNextPage"":true,""endCursor"":""CUR1""},""nodes"":[{" &
            """id"":""gid://shopify/Order/1"",""legacyResourceId"":""1"",""name"":""#1001"",""updatedAt"":""2024-05-01T02:00:00Z"",""sourceName"":""web""," &
            """totalPriceSet"":{""shopMoney"":{""amount"":""108.00""}},""shippingAddress"":null," &
            """lineItems"":{""pageInfo"":{""hasNextPage"":false},""nodes"":[{""id"":""gid://shopify/LineItem/5"",""name"":""Tee"",""sku"":""""," &
            """variant"":{""id"":""gid://shopify/ProductVariant/9"",""sku"":""TEE-M""},""quantity"":2,""originalTotalSet"":{""shopMoney"":{""amount"":""100.00""}}," &
            """discountAllocations"":[{""allocatedAmountSet"":{""shopMoney"":{""amount"":""10.00""}}}]," &
            """taxLines"":[{""rate"":0.06,""priceSet"":{""shopMoney"":{""amount"":""5.40""}}},{""rate"":0.02,""priceSet"":{""shopMoney"":{""amount"":""1.80""}}}]}]}}]}}," &
            """errors"":[{""message"":""Access denied for shippingAddress field."",""extensions"":{""code"":""ACCESS_DENIED""},""path"":[""orders"",""nodes"",0,""shippingAddress""]}]}"
        ' Routes by path: the OAuth path gets the token reply, and any other request gets the
        ' orders page.
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok(If(r.Path = "/admin/oauth/access_token", TokenReply, strOrders)))
            Dim strPersisted As String = String.Empty
            Dim myManager As New SmartShopifyManager(NewStore(myServer, String.Empty), Sub(s, t) strPersisted = t.AccessToken)

            ' An empty cursor asks for the first page; the since time is midnight UTC.
            Dim myPage As ShopifyPage(Of ShopifyOrder) = myManager.GetOrdersPage(New Date(2024, 5, 1, 0, 0, 0, DateTimeKind.Utc), {"web", "pos"}, String.Empty, 50, 100)

            Dim myRequests As List(Of LocalHttpRequest) = myServer.Requests
            ' Exactly two requests: one token fetch, then one orders query, with no retry after
            ' the partial error.
            Assert.Equal(2, myRequests.Count)
            Assert.Equal("/admin/oauth/access_token", myRequests(0).Path)
            Assert.Contains("grant_type=client_credentials", myRequests(0).Body)
            Assert.Contains("client_secret=CSECRET", myRequests(0).Body)
            Assert.Equal("NEWTOKEN", strPersisted)
            Assert.Equal("/admin/api/2025-07/graphql.json", myRequests(1).Path)
            Assert.Equal("NEWTOKEN", myRequests(1).Headers("X-Shopify-Access-Token"))
            Dim myVariables As JToken = JObject.Parse(myRequests(1).Body)("variables")
            ' The since time is written as an ISO UTC string with a trailing Z, and each accepted
            ' source becomes a source_name term joined with OR inside brackets.
            Assert.Equal("updated_at:>='2024-05-01T00:00:00Z' AND (source_name:web OR source_name:pos)", CStr(myVariables("q")))
            ' The empty cursor is sent as a JSON null, not as an empty string.
            Assert.Equal(JTokenType.Null, myVariables("after").Type)

            ' Only the customer's address was withheld: the rest of the page comes through.
            Assert.True(myPage.HasNextPage)
            Assert.Equal("CUR1", myPage.EndCursor)
            Dim myOrder As ShopifyOrder = myPage.Items.Single()
            Assert.Equal("#1001", myOrder.Name)
            Assert.Equal(108D, myOrder.TotalPrice)
            Assert.False(myOrder.HasShippingAddress)
            ' DateTime equality compares ticks only and ignores Kind, so this holds whatever Kind
            ' the mapped value has.
            Assert.Equal(New Date(2024, 5, 1, 2, 0, 0), myOrder.UpdatedAtUtc)
            Dim myLine As ShopifyOrderLine = myOrder.Lines.Single()
            ' The asserted TEE-M comes from the variant, because the line's own sku is empty.
            Assert.Equal("TEE-M", myLine.SKU)
            ' 100.00 original total minus the 10.00 discount allocation gives 90.
            Assert.Equal(90D, myLine.LineNet)
            ' The two tax line rates are summed: 0.06 + 0.02 = 0.08.
            Assert.Equal(0.08D, myLine.TaxRate)
            ' The tax line amounts are summed: 5.40 + 1.80 = 7.20.
            Assert.Equal(7.2D, myLine.TaxTotal)
        End Using
    End Sub

    <Fact>
    Public Sub SetQuantity_RenewsARefusedToken_SendsTheBaseline_AndReadsStaleErrors()
        ' Switches the mutation reply from success to a stale-baseline user error for the second
        ' SetInventoryQuantity call.
        Dim blnStale As Boolean = False
        Using myServer As New LocalHttpServer(
            Function(r)
                If r.Path = "/admin/oauth/access_token" Then Return LocalHttpServer.Ok(TokenReply)
                ' Any API request without NEWTOKEN gets a 401, so the store's starting OLDTOKEN is
                ' refused and the manager must renew and retry.
                If r.Headers("X-Shopify-Access-Token") <> "NEWTOKEN" Then Return Tuple.Create(401, "{""errors"":""[API] Invalid API key or access token""}")
                ' A request whose body lacks the mutation name is treated as the inventory level
                ' query: 7 available and 9 on hand.
                If Not r.Body.Contains("inventorySetQuantities") Then
                    Return LocalHttpServer.Ok("{""data"":{""inventoryItem"":{""id"":""gid://shopify/InventoryItem/77"",""tracked"":true,""inventoryLevel"":{""isActive"":true," &
                                              """quantities"":[{""name"":""available"",""quantity"":7},{""name"":""on_hand"",""quantity"":9}]}}}}")
                End If
                If blnStale Then
                    Return LocalHttpServer.Ok("{""data"":{""inventorySetQuantities"":{""inventoryAdjustmentGroup"":null,""userErrors"":[{""field"":[""input"",""quantities"",""0"",""changeFromQuantity""]," &
                                              """message"":""The quantity has changed."",""code"":""CHANGE_FROM_QUANTITY_STALE""}]}}}")
                End If
                ' Success reply whose change delta of -2 matches moving 7 available down to 5.
                Return LocalHttpServer.Ok("{""data"":{""inventorySetQuantities"":{""inventoryAdjustmentGroup"":{""id"":""g1"",""changes"":[{""name"":""available"",""delta"":-2}]},""userErrors"":[]}}}")
            End Function)
            Dim myStore As SmartShopifyStore = NewStore(myServer, "OLDTOKEN")
            ' No persist callback: renewal must still work when there is nowhere to store the new
            ' token.
            Dim myManager As New SmartShopifyManager(myStore, Nothing)

            ' As ShopifyPushOneItem: read the level, then set the target with the level as baseline.
            Dim myLevel As ShopifyInventoryLevel = myManager.GetInventoryLevel("gid://shopify/InventoryItem/77", myStore.LocationGID)
            ' Target 5 with baseline myLevel.Available (7); KEY-1 is the idempotency key, followed
            ' by a reference URI and the reason.
            Dim mySet As ShopifyInventorySetResult = myManager.SetInventoryQuantity("gid://shopify/InventoryItem/77", myStore.LocationGID, myStore.InventoryQuantityName,
                                                                                   5, myLevel.Available, "KEY-1", "dynamod://stocksync/HQ/B1", "correction")

            ' Request order: the level query with OLDTOKEN is refused, the token fetch carries no
            ' header, then the level query is retried and the mutation is sent, both with
            ' NEWTOKEN.
            Assert.Equal({"OLDTOKEN", Nothing, "NEWTOKEN", "NEWTOKEN"}, myServer.Requests.Select(Function(r) r.Headers("X-Shopify-Access-Token")).ToArray())
            Assert.True(myLevel.Exists AndAlso myLevel.IsActive)
            Assert.Equal(7, myLevel.Available)
            Assert.Equal(9, myLevel.OnHand)
            Dim myMutation As JObject = JObject.Parse(myServer.Requests.Last().Body)
            ' The idempotency key goes into the query text as a directive, not into the variables.
            Assert.Contains("@idempotent(key: ""KEY-1"")", CStr(myMutation("query")))
            Dim myInput As JToken = myMutation.SelectToken("variables.input")
            Assert.Equal("available", CStr(myInput("name")))
            Assert.Equal("correction", CStr(myInput("reason")))
            Assert.Equal(5, CInt(myInput.SelectToken("quantities[0].quantity")))
            ' The read level (7) is sent as changeFromQuantity, so the server can reject the
            ' change if stock moved in between.
            Assert.Equal(7, CInt(myInput.SelectToken("quantities[0].changeFromQuantity")))
            Assert.True(mySet.Success)
            ' QuantityAfterChange is the target (5), and Delta is read from the reply's change
            ' (-2).
            Assert.Equal(5, mySet.QuantityAfterChange)
            Assert.Equal(-2, mySet.Delta)

            blnStale = True
            ' The baseline 7 is passed directly here; the server now answers with the stale error.
            Dim myStale As ShopifyInventorySetResult = myManager.SetInventoryQuantity("gid://shopify/InventoryItem/77", myStore.LocationGID, "available", 5, 7, "KEY-2", "x", "correction")
            Assert.False(myStale.Success)
            Assert.Equal("CHANGE_FROM_QUANTITY_STALE", myStale.FirstErrorCode)
            ' The first user error's message is followed by its field path, joined with dots, in
            ' brackets.
            Assert.Equal("The quantity has changed. [field: input.quantities.0.changeFromQuantity]", myStale.FirstErrorMessage)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadOrders_AnOrderThatFailsToSave_KeepsTheWatermarkAtOrBeforeIt()
        ' Two orders with rising updatedAt values, both on one final page (no next page, null
        ' cursor).
        Dim strOrders As String = "{""data"":{""orders"":{""pageInfo"":{""hasNextPage"":false,""endCursor"":null},""nodes"":[" &
            OrderNode("1", "#1001", "2024-05-01T02:00:00Z") & "," & OrderNode("2", "#1002", "2024-05-01T03:00:00Z") & "]}}}"
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok(If(r.Path = "/admin/oauth/access_token", TokenReply, strOrders))),
              myDb As New ScriptedDatabase(), myProcessor As New SmartTaskProcessor()
            ' Stops the processor's timer so it does not run queued tasks on its own during the
            ' test.
            myProcessor.tmrTaskExecutor.Enabled = False
            ' The stored watermark is at midnight, before both orders, so both are fetched.
            myDb.Answer("FROM AcShopifyStore", JobTestData.NewTable("AcShopifyStoreID,AcCompanyID,ShopifyShopDomain,ShopifyClientID,ShopifyClientSecret,ShopifyAccessToken,ShopifyAPIVersion,SHP_AcceptedSourceNames,SHP_LastOrderSyncUpdatedAtUTC",
                                                                    {"SF1", "HQ", myServer.BaseUrl, "CID", "CSECRET", "TOKEN", "2025-07", "web", New Date(2024, 5, 1)}))
            ' The earlier order fails to save, the later one saves.
            myDb.Fail("pfMarketplaceShopifyOrderMAddNewUpdateExists&&@ShopifyOrderGID=gid://shopify/Order/1" & ChrW(1), "Transaction was deadlocked.")
            ' The queue row only needs the connection string that the sync manager opens against
            ' the scripted database.
            Dim drQueue As DataRow = myProcessor.dsTaskQueue.Tables("TaskQueue").NewRow()
            drQueue("DBConnectionString") = myDb.ConnectionString

            Dim strResult As String
            Using myConnection As New SqlClient.SqlConnection(myDb.ConnectionString)
                myConnection.Open()
                strResult = New SmartSyncManager(drQueue).DoProcess_Download_Shopify_Orders(myConnection)
            End Using

            ' The result names the store, the order and the database error.
            Assert.StartsWith("Shopify Store SF1, Order #1001: Transaction was deadlocked.", strResult)
            ' The later order saved, so it is not reported.
            Assert.DoesNotContain("#1002", strResult)
            ' The stored watermark goes no further than the order that failed, so the next run fetches it again.
            Dim strState As String = myDb.Requests.Single(Function(r) r.StartsWith("pfMarketplaceShopifyStoreUpdateSyncState"))
            ' The watermark stays at the failed order's 02:00 rather than advancing to the saved
            ' order's 03:00.
            Assert.Equal("2024-05-01 02:00:00", JobTestData.ValueOf(strState, "SHP_LastOrderSyncUpdatedAtUTC"))
        End Using
    End Sub

    ''' <summary>
    ''' Minimal order node with no line items, using the same timestamp for created, processed and
    ''' updated; the doubled braces are literal braces in String.Format.
    ''' </summary>
    Private Shared Function OrderNode(paramID As String, paramName As String, paramUpdatedAt As String) As String
        Return String.Format("{{""id"":""gid://shopify/Order/{0}"",""legacyResourceId"":""{0}"",""name"":""{1}"",""createdAt"":""{2}"",""processedAt"":""{2}"",""updatedAt"":""{2}""," &
                             """sourceName"":""web"",""lineItems"":{{""pageInfo"":{{""hasNextPage"":false}},""nodes"":[]}}}}", paramID, paramName, paramUpdatedAt)
    End Function

End Class

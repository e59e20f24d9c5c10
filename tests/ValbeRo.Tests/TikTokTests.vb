Imports System.Linq
Imports Newtonsoft.Json.Linq

''' <summary>
''' Download_TikTok_Orders and Sync_TikTok_Quantity: the signed requests SmartTikTokManagerV2
''' sends and the replies it maps, against a local server in place of the API host.
''' </summary>
Public Class TikTokTests

    ''' <summary>
    ''' The manager as the jobs build it, with the token its constructor would read from
    ''' AcTikTokStore already on the store, and the API host pointed at the local server.
    ''' </summary>
    Private Shared Function NewManager(paramServer As LocalHttpServer) As TikTokV2.SmartTikTokManagerV2
        ' The store carries the four values every signed request needs; ExpectedSign below
        ' rebuilds the signature from the same "APPSECRET", so the two must change together.
        Dim myStore As New SmartTikTokStoreV2 With {.TikTokAppKey = "APPKEY", .TikTokAppSecret = "APPSECRET",
                                                    .TikTokShopCipher = "CIPHER", .TikTokAccessToken = "TTTOKEN"}
        ' MyStore and BaseUrl are assigned after creation, so every call the tests make reads this
        ' store and goes to paramServer.
        Dim myManager As TikTokV2.SmartTikTokManagerV2 = NewWithoutDatabase(Of TikTokV2.SmartTikTokManagerV2)()
        myManager.MyStore = myStore
        ' Pointing BaseUrl at the local server puts each request in paramServer.Requests, where
        ' the tests read its method, path, query, headers and body.
        myManager.BaseUrl = paramServer.BaseUrl
        Return myManager
    End Function

    ''' <summary>secret + path + sorted key/value pairs (without sign and access_token) + body + secret.</summary>
    Private Shared Function ExpectedSign(paramRequest As LocalHttpRequest, paramBody As String) As String
        ' The pairs are the query keys other than sign and access_token, sorted ordinally and
        ' joined as key then value with no separator. For the order list the known keys sort as
        ' app_key, page_size, page_token, shop_cipher, giving
        ' "app_keyAPPKEYpage_size100page_tokenPAGE1shop_cipherCIPHER", with any other key the
        ' manager adds merged in by the same sort.
        Dim strPairs As String = String.Concat(paramRequest.Query.AllKeys.Where(Function(k) k <> "sign" AndAlso k <> "access_token").
                                               OrderBy(Function(k) k, StringComparer.Ordinal).Select(Function(k) k & paramRequest.Query(k)))
        ' The secret wraps path, pairs and body on both ends and is also the first argument to
        ' HmacHex. A GET passes an empty body, so its string is just secret, path, pairs and
        ' secret.
        Return HmacHex("APPSECRET", "APPSECRET" & paramRequest.Path & strPairs & paramBody & "APPSECRET")
    End Function

    <Fact>
    Public Async Function OrderListAndDetail_AreSigned_AndTheOrderIsMapped() As Task
        ' The handler answers by path: the search endpoint gets a one-page list with a next token,
        ' and every other path gets the detail reply, so both calls in this test share one server.
        Using myServer As New LocalHttpServer(
            Function(r)
                If r.Path = "/order/202309/orders/search" Then
                    Return LocalHttpServer.Ok("{""code"":0,""message"":""Success"",""data"":{""next_page_token"":""PAGE2"",""total_count"":2,""orders"":[{""id"":""576001""},{""id"":""576002""}]}}")
                End If
                Return LocalHttpServer.Ok("{""code"":0,""data"":{""orders"":[{""id"":""576001"",""status"":""AWAITING_SHIPMENT"",""create_time"":1714521600," &
                                          """payment"":{""currency"":""MYR"",""total_amount"":""59.80"",""shipping_fee"":""4.90""}," &
                                          """recipient_address"":{""name"":""Cat"",""postal_code"":""43000""}," &
                                          """line_items"":[{""id"":""L1"",""sku_id"":""SKU9"",""product_id"":""P7"",""seller_sku"":""ABC-1"",""sale_price"":""27.45""}]}]}}")
            End Function)
            Dim myManager As TikTokV2.SmartTikTokManagerV2 = NewManager(myServer)
            Dim sbError As New System.Text.StringBuilder

            ' The arguments are page size 100, the creation-time window and the page token to ask
            ' for. sbError collects any failure text and is asserted empty at the end.
            Dim myPage As TikTokV2.POCO.GetOrderList_ResponseParam = myManager.GetOrderList(100, 1714492800, 1714579199, sbError, "PAGE1")

            ' Single proves that the list call made exactly one HTTP request.
            Dim myListRequest As LocalHttpRequest = myServer.Requests.Single()
            Assert.Equal("POST", myListRequest.Method)
            Assert.Equal("APPKEY", myListRequest.Query("app_key"))
            Assert.Equal("100", myListRequest.Query("page_size"))
            Assert.Equal("PAGE1", myListRequest.Query("page_token"))
            Assert.Equal("CIPHER", myListRequest.Query("shop_cipher"))
            ' The token travels in a request header, not among the signed query pairs.
            Assert.Equal("TTTOKEN", myListRequest.Headers("x-tts-access-token"))
            ' The time window goes in the JSON body as create_time_ge and create_time_lt, not in
            ' the query, and that body is part of the signature checked three lines on.
            Dim myFilter As JObject = JObject.Parse(myListRequest.Body)
            Assert.Equal(1714492800L, CLng(myFilter("create_time_ge")))
            Assert.Equal(1714579199L, CLng(myFilter("create_time_lt")))
            Assert.Equal(ExpectedSign(myListRequest, myListRequest.Body), myListRequest.Query("sign"))
            Assert.Equal("PAGE2", myPage.data.next_page_token)
            ' The order IDs come back in the order the server sent them.
            Assert.Equal({"576001", "576002"}, myPage.data.orders.Select(Function(o) o.id).ToArray())

            ' Both IDs go into one detail request. Last picks that request because the list call
            ' came first.
            Dim myDetail As TikTokV2.POCO.GetOrderDetail_ResponseParam = Await myManager.GetOrderDetailAsync(New List(Of String) From {"576001", "576002"}, sbError)

            Dim myDetailRequest As LocalHttpRequest = myServer.Requests.Last()
            Assert.Equal("GET", myDetailRequest.Method)
            Assert.Equal("/order/202309/orders", myDetailRequest.Path)
            ' The IDs are joined with a comma and no spaces into a single ids value.
            Assert.Equal("576001,576002", myDetailRequest.Query("ids"))
            ' A GET has no body, so the signature is checked against an empty one.
            Assert.Equal(ExpectedSign(myDetailRequest, String.Empty), myDetailRequest.Query("sign"))
            ' The detail reply holds one order. Its amounts stay strings as sent, e.g. total 59.80
            ' and sale price 27.45.
            Dim myOrder As TikTokV2.POCO.OrderDetailData.OrderDetail = myDetail.data.orders.Single()
            Assert.Equal("AWAITING_SHIPMENT", myOrder.status)
            Assert.Equal("59.80", myOrder.payment.total_amount)
            Assert.Equal("43000", myOrder.recipient_address.postal_code)
            Assert.Equal("ABC-1", myOrder.line_items.Single().seller_sku)
            Assert.Equal("27.45", myOrder.line_items.Single().sale_price)
            ' Neither call wrote to sbError, so a mapping failure that logged text would fail here
            ' even if the values above matched.
            Assert.Equal(String.Empty, sbError.ToString())
        End Using
    End Function

    <Fact>
    Public Sub SyncQuantity_SignsTheBody_AndAnErrorStatusGivesNoReply()
        Using myServer As New LocalHttpServer(
            Function(r)
                ' Any product path containing /P404/ gets HTTP 400 with an error body. Every other
                ' path gets a success reply that lists SKU2 as failed.
                If r.Path.Contains("/P404/") Then Return Tuple.Create(400, "{""code"":12052700,""message"":""product not found""}")
                Return LocalHttpServer.Ok("{""code"":0,""message"":""Success"",""data"":{""failed_skus"":[{""id"":""SKU2"",""failed_warehouse_ids"":[""W1""]}]}}")
            End Function)
            Dim myManager As TikTokV2.SmartTikTokManagerV2 = NewManager(myServer)
            ' The SKU list as DoProcess_Sync_TikTok_Quantity builds it per product.
            Dim mySkus = {New TikTokV2.POCO.Product_SyncQuantity_RequestBody.skusList With {.id = "SKU1",
                              .inventory = {New TikTokV2.POCO.Product_SyncQuantity_RequestBody.inventory With {.warehouse_id = "W1", .quantity = 4}}},
                          New TikTokV2.POCO.Product_SyncQuantity_RequestBody.skusList With {.id = "SKU2",
                              .inventory = {New TikTokV2.POCO.Product_SyncQuantity_RequestBody.inventory With {.warehouse_id = "W1", .quantity = 0}}}}

            ' The product ID goes into the path. The SKU array becomes the body's skus list, and
            ' SKU2's zero quantity is sent like any other.
            Dim myResponse As TikTokV2.POCO.Product_SyncQuantity_Response = myManager.Product_SyncQuantity("P7", mySkus)

            Dim myRequest As LocalHttpRequest = myServer.Requests.Single()
            Assert.Equal("POST", myRequest.Method)
            Assert.Equal("/product/202309/products/P7/inventory/update", myRequest.Path)
            Dim myBody As JObject = JObject.Parse(myRequest.Body)
            ' product_id is absent from the body; the product is named only by the path.
            Assert.Null(myBody("product_id"))
            Assert.Equal(4, CInt(myBody.SelectToken("skus[0].inventory[0].quantity")))
            Assert.Equal("W1", CStr(myBody.SelectToken("skus[1].inventory[0].warehouse_id")))
            ' The POST body is part of the signed string, so any change to the JSON after signing
            ' would break this match.
            Assert.Equal(ExpectedSign(myRequest, myRequest.Body), myRequest.Query("sign"))
            ' A success reply can still carry per-SKU failures; they reach the caller in
            ' data.failed_skus.
            Assert.Equal("SKU2", myResponse.data.failed_skus.Single().id)

            ' The 400 reply yields Nothing rather than an exception, and the raw error body stays
            ' readable through RequestDebugInfo.LastResponseJson.
            Assert.Null(myManager.Product_SyncQuantity("P404", mySkus))
            Assert.Contains("product not found", myManager.RequestDebugInfo.LastResponseJson)
        End Using
    End Sub

    <Fact>
    Public Sub BrandsRequest_BuiltWithTheNextPageToken_AsksForThatPage()
        ' Every request gets the same one-brand reply with an empty next_page_token.
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok("{""code"":0,""message"":""Success"",""data"":{""brands"":[{""id"":""B3"",""name"":""Third""}],""next_page_token"":""""}}"))
            Dim myStore As New SmartTikTokStoreV2 With {.TikTokAppKey = "APPKEY", .TikTokAppSecret = "APPSECRET",
                                                        .TikTokShopCipher = "CIPHER", .TikTokAccessToken = "TTTOKEN"}
            ' The request class is built directly from the base URL, a store and a fresh
            ' debug-info object, with no manager involved.
            Dim myBrands As New TikTokV2.Request.GetProductBrandsRequest(myServer.BaseUrl, myStore, New TikTokV2.TikTok_RequestDebugInfo)

            ' The token from the previous reply goes in the constructor, beside the page size.
            Dim myReply As TikTokV2.POCO.GetProductBrands_ResponseParam = myBrands.DoRequest(New TikTokV2.POCO.GetProductBrands_RequestParam("APPKEY", "TTTOKEN", 0, String.Empty, "PAGE3", 50))

            ' One DoRequest call makes exactly one HTTP request.
            Dim myRequest As LocalHttpRequest = myServer.Requests.Single()
            Assert.Equal("/product/202309/brands", myRequest.Path)
            ' The page token and page size from the request parameters land in the query, and the
            ' signature check below covers them.
            Assert.Equal("PAGE3", myRequest.Query("page_token"))
            Assert.Equal("50", myRequest.Query("page_size"))
            Assert.Equal(ExpectedSign(myRequest, String.Empty), myRequest.Query("sign"))
            Assert.Equal("B3", myReply.data.brands.Single().id)
        End Using
    End Sub

    ''' <summary>
    ''' Runs paramWork on a helper built as the jobs build it, on this thread as on the program's
    ''' window thread: the label and bar get handles here, and the helper's Invoke from the thread
    ''' pool, where its awaits resume, runs here while messages are pumped.
    ''' </summary>
    Private Shared Sub DoRunHelper(paramManager As TikTokV2.SmartTikTokManagerV2, paramWork As Func(Of SmartTikTokHelperV2, Task))
        ' The caller's context is saved so the Finally can restore it after the polling loop.
        Dim myContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        Using myLabel As New DevExpress.XtraEditors.LabelControl(), myBar As New DevExpress.XtraEditors.ProgressBarControl()
            Try
                ' Reading Handle creates each control's window handle on this thread. Invoke calls
                ' the helper makes from pool threads are then marshalled here and run when
                ' DoEvents pumps messages.
                Dim ptrHandles As IntPtr() = {myLabel.Handle, myBar.Handle}
                ' With no context set, awaits inside paramWork resume on the thread pool instead
                ' of posting back to a context this loop never runs.
                Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
                Dim myTask As Task = paramWork(New SmartTikTokHelperV2(paramManager, myLabel, myBar))
                ' The loop keeps this thread pumping messages until the work finishes. Sleep(5)
                ' keeps the wait from spinning a core.
                Do Until myTask.IsCompleted
                    System.Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(5)
                Loop
                ' GetResult rethrows the work's exception as it is, not wrapped in an
                ' AggregateException, so a failing assert inside the work fails the test with its
                ' own message.
                myTask.GetAwaiter().GetResult()
            Finally
                Threading.SynchronizationContext.SetSynchronizationContext(myContext)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SaveOrders_AnOrderWithoutRecipientAddress_IsSavedWithTheOthers()
        ' Two orders as the API sends them, the first with no recipient address.
        Dim strPayment As String = """payment"":{""currency"":""MYR"",""original_shipping_fee"":""4.90"",""original_total_product_price"":""27.45"",""platform_discount"":""0"",""seller_discount"":""0""," &
                                   """shipping_fee"":""4.90"",""shipping_fee_platform_discount"":""0"",""shipping_fee_seller_discount"":""0"",""sub_total"":""27.45"",""tax"":""0"",""total_amount"":""32.35""}," &
                                   """user_id"":""7001"",""delivery_option_id"":""8001"",""warehouse_id"":""9001"",""status"":""AWAITING_SHIPMENT"",""create_time"":1714521600," &
                                   """line_items"":[{""id"":""L1"",""sku_id"":""509"",""product_id"":""507"",""seller_sku"":""ABC-1"",""sale_price"":""27.45"",""original_price"":""27.45"",""seller_discount"":""0"",""platform_discount"":""0""}]"
        ' Every reply carries both orders, whatever was asked. The first order has no
        ' recipient_address at all.
        Using myServer As New LocalHttpServer(
            Function(r) LocalHttpServer.Ok("{""code"":0,""data"":{""orders"":[{""id"":""576001""," & strPayment & "}," &
                                           "{""id"":""576002"",""recipient_address"":{""name"":""Cat"",""postal_code"":""43000""}," & strPayment & "}]}}")),
              myDb As New ScriptedDatabase()
            ' API calls go to the local server. Saves go through the connection below to a
            ' ScriptedDatabase with no rules, which answers every call with one row affected.
            Dim myManager As TikTokV2.SmartTikTokManagerV2 = NewManager(myServer)
            ' The helper gets its own store, holding only the IDs the saved rows are keyed by.
            Dim myStore As New SmartTikTokStoreV2 With {.AcTikTokStoreID = "TT1", .AcCompanyID = "HQ"}
            Dim sbError As New System.Text.StringBuilder

            Using myConnection As New SqlClient.SqlConnection(myDb.ConnectionString)
                myConnection.Open()
                ' The connection is opened here and handed to the helper, which saves through it.
                DoRunHelper(myManager, Function(h) h.DownloadAndSaveOrdersAsync(myStore, New List(Of String) From {"576001", "576002"}, sbError, myConnection))
            End Using

            ' Requests keeps each procedure call as its name followed by its parameters, so
            ' Contains finds the header saves and the order ID or postal code each one carried.
            Dim lstOrders As List(Of String) = myDb.Requests.Where(Function(q) q.Contains("pfims51560AcTikTokOrderMAddNewUpdateExists")).ToList()
            Assert.Equal(2, lstOrders.Count)
            Assert.Contains("576001", lstOrders(0))
            Assert.Contains("576002", lstOrders(1))
            ' Only the second order has a postal code, so only the second save carries it; the
            ' first order's missing address did not stop either save.
            Assert.Contains("43000", lstOrders(1))
            ' Each order has one line item, so two detail saves are expected.
            Assert.Equal(2, myDb.Requests.Where(Function(q) q.Contains("pfims51560AcTikTokOrderDAddNewUpdateExists")).Count())
        End Using
    End Sub

    <Fact>
    Public Sub OrderList_AHostThatDoesNotAnswer_IsReported()
        ' The setup matches NewManager, except that the host is a FreePort port whose listener is
        ' already stopped, so every request fails to connect.
        Dim myManager As TikTokV2.SmartTikTokManagerV2 = NewWithoutDatabase(Of TikTokV2.SmartTikTokManagerV2)()
        myManager.MyStore = New SmartTikTokStoreV2 With {.TikTokAppKey = "APPKEY", .TikTokAppSecret = "APPSECRET", .TikTokShopCipher = "CIPHER", .TikTokAccessToken = "TTTOKEN"}
        myManager.BaseUrl = "http://localhost:" & FreePort().ToString()
        Dim sbError As New System.Text.StringBuilder
        Dim lstPages As List(Of TikTokV2.POCO.GetOrderList_ResponseParam) = Nothing

        DoRunHelper(myManager, Async Function(h)
                                   ' Asks for one week of orders. lstPages stays Nothing if the
                                   ' helper throws before it returns.
                                   lstPages = Await h.DownloadOrderbyDate(New Date(2024, 5, 1), New Date(2024, 5, 7), sbError)
                               End Function)

        ' No order came back, and the run says why instead of passing as a day without orders.
        Assert.DoesNotContain(lstPages, Function(p) p IsNot Nothing AndAlso p.data IsNot Nothing)
        ' A failed connection must leave text in sbError; an empty log would look like a week with
        ' no orders.
        Assert.NotEqual(String.Empty, sbError.ToString().Trim())
    End Sub

End Class

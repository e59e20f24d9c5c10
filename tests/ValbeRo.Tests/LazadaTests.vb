Imports System.Linq

''' <summary>
''' Download_Lazada_Orders and Sync_Lazada_Quantity: SmartLazadaOPManager signs each request,
''' maps the order pages the job saves and reads the error replies the jobs report.
''' </summary>
Public Class LazadaTests

    ''' <summary>
    ''' Each test's manager is built on a single store row and sends its requests to that test's
    ''' local server.
    ''' </summary>
    Private Shared Function NewManager(paramServer As LocalHttpServer) As SmartLazadaOPManager
        ' The Malaysia host is a constant of the manager; its requests go to the local server.
        LocalWebRequestRedirect.Redirect("https://api.lazada.com.my/", paramServer.BaseUrl)
        ' Each column's type is taken from its value, so every column here is a string. The app
        ' secret is the signing key and the access token is sent as access_token.
        Dim drStore As DataRow = NewStoreRow("AcLazadaStoreID", "LZ1", "AcLazadaStoreDesc", "Lazada MY", "LazadaAppKey", "100200",
                                             "LazadaAppSecret", "SECRET", "LazadaAuthorizeCode", "", "LazadaAccessToken", "TOKEN1",
                                             "RefreshToken", "", "AccessTokenCountry", "my")
        Return New SmartLazadaOPManager(New SmartLazadaOPStore(drStore))
    End Function

    <Fact>
    Public Sub GetOrdersCreatedByDate_SignsEachPage_AndMapsTheOrders()
        ' One order is placed on the first page; every other offset answers with an empty page.
        Dim strOrders As String = "{""data"":{""count"":1,""orders"":[{""order_id"":9001,""order_number"":""300"",""customer_first_name"":""Ann""," &
                                  """price"":""25.50"",""gift_option"":""false"",""updated_at"":""2024-05-01 10:00:00 +0800""," &
                                  """statuses"":[""pending"",""packed""],""items_count"":2," &
                                  """address_billing"":{""city"":""Kuala Lumpur"",""post_code"":""50000""}," &
                                  """address_shipping"":{""first_name"":""Ann""}}]},""code"":""0""}"
        ' Only offset "0" gets the order, so any further page the manager asks for is empty.
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok(If(r.Query("offset") = "0", strOrders, "{""data"":{""count"":0,""orders"":[]},""code"":""0""}")))
            Dim myManager As SmartLazadaOPManager = NewManager(myServer)
            Dim lstPages As New List(Of SmartLazadaOP_OrderAPI_GetOrders)
            Dim sbError As New System.Text.StringBuilder

            ' The same start and end day make a single window, which is sent as 00:00:00 to
            ' 23:59:59 of that day.
            Dim blnResult As Boolean = myManager.GetOrders_CreatedByDate(lstPages, New Date(2024, 5, 1), New Date(2024, 5, 1), Nothing, String.Empty, String.Empty,
                                                                           sbError, New DevExpress.XtraEditors.LabelControl())

            Assert.True(blnResult, sbError.ToString())
            Dim myRequests As List(Of LocalHttpRequest) = myServer.Requests
            Assert.Equal(2, myRequests.Count)
            ' Offsets step by 100, and the second, empty reply ends the paging after two requests.
            Assert.Equal({"0", "100"}, myRequests.Select(Function(r) r.Query("offset")).ToArray())
            For Each myRequest As LocalHttpRequest In myRequests
                Assert.Equal("/rest/orders/get", myRequest.Path)
                Assert.Equal("2024-05-01T00:00:00.0000000", myRequest.Query("created_after"))
                Assert.Equal("2024-05-01T23:59:59.0000000", myRequest.Query("created_before"))
                Assert.Equal("TOKEN1", myRequest.Query("access_token"))
                ' The sign is HMAC-SHA256 (upper-case hex) of the path and the sorted key/value pairs.
                Dim strSigned As String = "/orders/get" & String.Concat(myRequest.Query.AllKeys.Where(Function(k) k <> "sign").OrderBy(Function(k) k, StringComparer.Ordinal).Select(Function(k) k & myRequest.Query(k)))
                ' HmacHex returns lower-case hex, so it is upper-cased to compare with the sign
                ' sent.
                Assert.Equal(HmacHex("SECRET", strSigned).ToUpperInvariant(), myRequest.Query("sign"))
            Next

            ' Single() shows that only the page with orders was kept; the empty page was not added
            ' to the list.
            Dim myOrder As SmartLazadaOP_OrderAPI_GetOrders_Orders = lstPages.Single().Data.Orders.Single()
            ' The numeric order_id 9001 comes through as the string "9001", and price stays the
            ' string "25.50".
            Assert.Equal("9001", myOrder.Order_ID)
            Assert.Equal("Ann", myOrder.Customer_First_Name)
            Assert.Equal("25.50", myOrder.Price)
            ' The JSON field updated_at is mapped to Update_At.
            Assert.Equal("2024-05-01 10:00:00 +0800", myOrder.Update_At)
            Assert.Equal({"pending", "packed"}, myOrder.Statuses.ToArray())
            Assert.Equal("Kuala Lumpur", myOrder.Address_Billing.City)
            Assert.Equal("50000", myOrder.Address_Billing.Post_Code)
            Assert.Equal(2, myOrder.Items_Count)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateMultiWarehouseQuantity_SendsTheSignedXmlPayload_AndReadsAnErrorReply()
        ' The handler reads this flag on every request, so setting it later turns the following
        ' reply into an error without restarting the server.
        Dim blnRefuse As Boolean = False
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok(If(blnRefuse, "{""type"":""ISP"",""code"":""E0501"",""message"":""Sku not found"",""detail"":[{""field"":""SkuId"",""value"":""502"",""message"":""not found""}]}",
                                                                               "{""code"":""0"",""request_id"":""R1""}")))
            Dim myManager As SmartLazadaOPManager = NewManager(myServer)
            ' One SKU as DoProcess_Sync_Lazada_Quantity builds it: a quantity per warehouse, no price.
            Dim lstSkus As New List(Of SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity) From {
                New SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity With {.ItemID = 501, .SKUID = 502, .SellerSku = "TSHIRT-M", .Price = String.Empty, .SalePrice = String.Empty,
                    .MultiWarehouseInventory = New List(Of SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity_MultiWarehouseInventory) From {
                        New SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity_MultiWarehouseInventory With {.WarehouseCode = "dropshipping", .Quantity = "7"},
                        New SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity_MultiWarehouseInventory With {.WarehouseCode = "WH2", .Quantity = "0"}}}}
            Dim myError As SmartLazadaOP_ErrorResponse = Nothing

            ' A reply with code "0" counts as success.
            Assert.True(myManager.UpdateMultiWarehousePriceQuantity(lstSkus, myError, String.Empty, String.Empty))

            Dim myRequest As LocalHttpRequest = myServer.Requests.Single()
            ' The XML travels in the query string as "payload", so it is covered by the signature.
            Assert.Equal("POST", myRequest.Method)
            Assert.Equal("/rest/product/price_quantity/update", myRequest.Path)
            ' Price and SalePrice are empty, so the Sku element has no price elements. Both
            ' warehouses are sent in list order, and the quantity "0" is sent as well.
            Assert.Equal("<Request><Product><Skus><Sku><ItemId>501</ItemId><SkuId>502</SkuId><SellerSku>TSHIRT-M</SellerSku><MultiWarehouseInventories>" &
                         "<MultiWarehouseInventory><WarehouseCode>dropshipping</WarehouseCode><Quantity>7</Quantity></MultiWarehouseInventory>" &
                         "<MultiWarehouseInventory><WarehouseCode>WH2</WarehouseCode><Quantity>0</Quantity></MultiWarehouseInventory>" &
                         "</MultiWarehouseInventories></Sku></Skus></Product></Request>", myRequest.Query("payload"))
            ' This is the same signing rule as for orders: the path without "/rest", then the
            ' sorted key and value pairs.
            Dim strSigned As String = "/product/price_quantity/update" & String.Concat(myRequest.Query.AllKeys.Where(Function(k) k <> "sign").OrderBy(Function(k) k, StringComparer.Ordinal).Select(Function(k) k & myRequest.Query(k)))
            Assert.Equal(HmacHex("SECRET", strSigned).ToUpperInvariant(), myRequest.Query("sign"))

            blnRefuse = True
            ' An error reply returns False and fills myError from the reply's message and its
            ' detail entries.
            Assert.False(myManager.UpdateMultiWarehousePriceQuantity(lstSkus, myError, String.Empty, String.Empty))
            Assert.Equal("Sku not found", myError.Message)
            Assert.Equal("SkuId", myError.Detail.Single().Field)
        End Using
    End Sub

    <Fact>
    Public Sub GetOrdersCreatedByDate_InvalidToken_StopsEveryWindowAndReportsTheMessage()
        ' The reply that every request receives: an ISV error with code IllegalAccessToken.
        Dim strError As String = "{""type"":""ISV"",""code"":""IllegalAccessToken"",""message"":""The specified access token is invalid or expired""}"
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok(strError))
            Dim myManager As SmartLazadaOPManager = NewManager(myServer)
            Dim lstPages As New List(Of SmartLazadaOP_OrderAPI_GetOrders)
            Dim sbError As New System.Text.StringBuilder

            ' Forty days make two 31-day windows; the invalid token ends both after one request.
            myManager.GetOrders_CreatedByDate(lstPages, New Date(2024, 4, 1), New Date(2024, 5, 10), Nothing, String.Empty, String.Empty,
                                              sbError, New DevExpress.XtraEditors.LabelControl())

            ' After the invalid-token reply on the first window, no request is made for the second
            ' window or for later pages.
            Assert.Single(myServer.Requests)
            ' No page is kept from an error reply.
            Assert.Empty(lstPages)
            ' The error names the store, "Order Master", the first window's dates, the page offset
            ' 0 and the service's message.
            Assert.Contains("Lazada MY Order Master 2024-04-01 - 2024-05-01 Page:0 The specified access token is invalid or expired", sbError.ToString())
        End Using
    End Sub

End Class

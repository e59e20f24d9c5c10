Imports System.Linq

''' <summary>
''' Download_O2OEcom_Products: SmartO2OEcomManager pages the store's product route with its REST
''' admin key and maps the pages the job saves; a failed page ends the download as a failure.
''' Download_O2OEcom_Orders: each order is saved under the ID stored for it.
''' </summary>
Public Class O2OEcomTests

    ''' <summary>
    ''' Paging starts at page 1 and stops at the first empty page. A later broken server must make
    ''' the same call fail and add no page.
    ''' </summary>
    <Fact>
    Public Sub ProductsByPage_StopsAtTheEmptyPage_AndMapsDescriptionsAndAttributes()
        ' One product with two descriptions keyed by language id ("2" before "1") and one
        ' attribute nested three keys deep.
        Dim strProducts As String = "{""success"":1,""data"":[{""id"":""42"",""sku"":""KOPI-1"",""model"":""K1"",""price"":""12.9000"",""tax_value"":""0.77"",""rating"":""4""," &
            """product_description"":{""2"":{""language_id"":""2"",""name"":""Kopi (BM)""},""1"":{""language_id"":""1"",""name"":""Coffee"",""description"":""Roasted""}}," &
            """product_attributes"":{""7"":{""3"":{""1"":{""attribute_id"":""3"",""name"":""Origin"",""text"":""Johor""}}}}}]}"
        ' The handler reads this flag on every request; once it is set, every reply is a 502 with
        ' an HTML body.
        Dim blnBroken As Boolean = False
        Using myServer As New LocalHttpServer(
            Function(r)
                If blnBroken Then Return Tuple.Create(502, "<html>Bad gateway</html>")
                ' Page "1" gets the product and every other page an empty data array.
                Return LocalHttpServer.Ok(If(r.Query("page") = "1", strProducts, "{""success"":1,""data"":[]}"))
            End Function)
            ' The API URL keeps its trailing slash, and the key OCKEY must come back as a request
            ' header.
            Dim myManager As New SmartO2OEcomManager(New SmartO2OEcomStore(NewStoreRow("AcO2OEcomStoreID", "O1", "O2OEcomAPIURL", myServer.BaseUrl & "/",
                                                                                       "O2OEcomAPIKey", "OCKEY")))
            Dim lstPages As New List(Of SmartO2OEcom_ProductsAPI_GetProducts)

            Assert.True(myManager.GetProductsByPage(lstPages, String.Empty, String.Empty))

            Dim myRequests As List(Of LocalHttpRequest) = myServer.Requests
            ' Two requests: page 1 with the product, then an empty page 2 that ends the download.
            Assert.Equal({"1", "2"}, myRequests.Select(Function(r) r.Query("page")).ToArray())
            Assert.All(myRequests, Sub(r)
                                       Assert.Equal("/index.php", r.Path)
                                       ' Every page goes to the same route with limit 100, and the
                                       ' admin key travels in the X-Oc-Restadmin-Id header.
                                       Assert.Equal("rest/product_admin/products", r.Query("route"))
                                       Assert.Equal("100", r.Query("limit"))
                                       Assert.Equal("OCKEY", r.Headers("X-Oc-Restadmin-Id"))
                                   End Sub)
            ' Only the page with products is kept; the empty page is not added.
            Dim myProduct As SmartO2OEcom_ProductsAPI_GetProducts_Products = lstPages.Single().data.Single()
            Assert.Equal("42", myProduct.id)
            Assert.Equal("KOPI-1", myProduct.sku)
            ' The price string "12.9000" converts to 12.9.
            Assert.Equal(12.9D, Convert.ToDecimal(myProduct.price))
            ' The job keeps the first description after sorting by language.
            Dim lstDescriptions = myProduct.product_description.Values.ToList()
            ' After sorting, language 1's "Coffee" comes first, even though language 2 was first
            ' in the reply.
            lstDescriptions.Sort()
            Assert.Equal("Coffee", lstDescriptions(0).name)
            ' Attributes are reached by the three nested keys "7", "3" and "1".
            Assert.Equal("Johor", myProduct.product_attributes("7")("3")("1").text)

            blnBroken = True
            Dim lstFailed As New List(Of SmartO2OEcom_ProductsAPI_GetProducts)
            Dim strJson As String = String.Empty
            ' The 502 makes the call return False, and the text passed in by reference receives a
            ' message that includes "HTTP 502".
            Assert.False(myManager.GetProductsByPage(lstFailed, String.Empty, strJson))
            ' No page is added when the request fails.
            Assert.Empty(lstFailed)
            Assert.Contains("HTTP 502", strJson)
        End Using
    End Sub

    <Fact>
    Public Sub Orders_AFailedLookupOfTheStoredOrder_SavesNoOrderUnderANewID()
        ' date_added is thirty minutes ago, well inside the 7 days that the store row and the
        ' settings give for downloads.
        Dim strAdded As String = Now.AddMinutes(-30).ToString("yyyy-MM-dd HH:mm:ss")
        Dim strOrders As String = "{""success"":1,""data"":[{""order_id"":""501"",""store_id"":""0"",""customer_id"":""77"",""firstname"":""Ann"",""payment_zone_id"":""1""," &
            """payment_country_id"":""129"",""order_status_id"":""2"",""currency_id"":""4"",""currency_code"":""MYR"",""currency_value"":""1"",""total"":""10.00""," &
            """subtotal"":""10.00"",""shipping_total"":""0"",""shipping_tax"":""0"",""shipping_exclude_tax"":""0"",""date_added"":""" & strAdded & """," &
            """date_modified"":""" & strAdded & """,""products"":[],""totals"":[]}]}"
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok(If(r.Query("page") = "1", strOrders, "{""success"":1,""data"":[]}"))),
              myDb As New ScriptedDatabase(), myProcessor As New SmartTaskProcessor()
            ' The processor's task timer is switched off so that it starts no task of its own
            ' during the test.
            myProcessor.tmrTaskExecutor.Enabled = False
            myDb.Answer("FROM AcO2OEcomStore WHERE IsActive", JobTestData.NewTable("AcO2OEcomStoreID,AcCompanyID,O2OEcomAPIURL,O2OEcomAPIKey,O2OEcom_OrderDownloadFromDays",
                                                                                  {"O1", "HQ", myServer.BaseUrl & "/", "OCKEY", 7D}))
            myDb.Answer("SELECT IsAutoDownloadOrders", JobTestData.NewTable("IsAutoDownloadOrders,O2OEcom_OrderDownloadFromDays", {"Y", 7D}))
            ' The order was saved before, but looking up its stored ID times out.
            myDb.Fail("SELECT AcO2OEcomOrderMID", "Execution Timeout Expired.")
            ' The queue row carries only the connection string that SmartSyncManager needs to
            ' reach the scripted database.
            Dim drQueue As DataRow = myProcessor.dsTaskQueue.Tables("TaskQueue").NewRow()
            drQueue("DBConnectionString") = myDb.ConnectionString
            Dim mySync As New SmartSyncManager(drQueue)

            Dim myError As Exception
            Using myConnection As New SqlClient.SqlConnection(myDb.ConnectionString)
                myConnection.Open()
                ' Record.Exception captures the job's exception so the assertions below can
                ' inspect it rather than the test failing.
                myError = Record.Exception(Sub() mySync.DoProcess_Download_O2OEcom_Orders(myConnection))
            End Using

            ' The job did try to look up the ID stored for order 501.
            Assert.Contains(myDb.Requests, Function(r) r.Contains("SELECT AcO2OEcomOrderMID"))
            ' With the lookup failed, the add-or-update procedure is never called, so the order is
            ' not saved under a new ID.
            Assert.DoesNotContain(myDb.Requests, Function(r) r.Contains("pfims51310AcO2OEcomOrderMAddNewUpdateExists"))
            ' The job ends with the lookup's error, which the processor logs for the task.
            Assert.NotNull(myError)
            ' The exception the job raises carries the lookup's own timeout message.
            Assert.Contains("Execution Timeout Expired.", myError.Message)
        End Using
    End Sub

End Class

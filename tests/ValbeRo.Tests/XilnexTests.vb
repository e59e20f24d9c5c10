Imports System.Linq
Imports Newtonsoft.Json.Linq

''' <summary>
''' The Xilnex jobs: XILNEX_SYNC_CASHSALES reads an outlet's sales through
''' SmartXilnexManager.SyncSales, and XILNEX_UPLOAD_SALES_INVOICE posts a sale with
''' PostSalesInvoiceRequest. Both hosts are constants of the requests; they go to a local server.
''' </summary>
Public Class XilnexTests

    ''' <summary>
    ''' Builds the store the sales and invoice tests share: app id "APPID" and token "XTOKEN" are
    ''' the values the later asserts expect in the request headers.
    ''' </summary>
    Private Shared Function NewStore() As SmartXilnexStore
        Return New SmartXilnexStore(NewStoreRow("AcXilnexStoreID", "X1", "AcXilnexStoreDesc", "KL Outlet 1", "AcCompanyID", "HQ", "IsActive", "Y",
                                                "XilnexAPIUrl", "", "XilnexAPIKeyAppID", "APPID", "XilnexAPIKeyToken", "XTOKEN",
                                                "XilnexAPIKeyAuth", "5", "XilnexAPIKeyIdempotencyKey", ""))
    End Function

    <Fact>
    Public Sub SyncSales_SendsOutletAndTimestamp_AndMapsTheSales()
        ' The server answers every request with one sale and a lastTimestamp different from the
        ' one sent. That lets the assert on the response timestamp show the value was read from
        ' the reply, not echoed from the request.
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok("{""ok"":true,""status"":""success"",""data"":{""lastTimestamp"":""0x00000000ABCD""," &
                                                                              """sales"":[{""id"":7001,""outlet"":""KL"",""paid"":21.5,""items"":[{""itemCode"":""A1""}]}]}}"))
            ' Requests to the service host are routed to the local server, so each call is
            ' recorded in myServer.Requests and can be checked.
            LocalWebRequestRedirect.Redirect("https://api.xilnex.com/", myServer.BaseUrl)

            Dim myResponse As Xilnex.POCO.GetSalesApiResponse = New Xilnex.SmartXilnexManager(NewStore(), Nothing).SyncSales("OUT9", "0x00000000AAAA")

            ' Single() also asserts that exactly one request was made.
            Dim myRequest As LocalHttpRequest = myServer.Requests.Single()
            Assert.Equal("/apps/v2/sync/sales", myRequest.Path)
            Assert.Equal("OUT9", myRequest.Query("outletList"))
            Assert.Equal("0x00000000AAAA", myRequest.Query("starttimestamp"))
            Assert.Equal("APPID", myRequest.Headers("appid"))
            Assert.Equal("XTOKEN", myRequest.Headers("token"))
            Assert.True(myResponse.ok)
            Assert.Equal("0x00000000ABCD", myResponse.data.lastTimestamp)
            Dim mySale As Xilnex.POCO.Sale = myResponse.data.sales.Single()
            Assert.Equal(7001, mySale.id)
            Assert.Equal(21.5D, mySale.paid)
            Assert.Single(mySale.items)
        End Using
    End Sub

    <Fact>
    Public Sub SyncSales_ReportsAFailedFetch_RatherThanNoSales()
        ' Every request gets status 500. The test expects a WebException to escape SyncSales, so a
        ' failed fetch cannot be mistaken for an outlet with no sales.
        Using myServer As New LocalHttpServer(Function(r) Tuple.Create(500, "{""ok"":false}"))
            LocalWebRequestRedirect.Redirect("https://api.xilnex.com/", myServer.BaseUrl)

            Assert.Throws(Of Net.WebException)(Function() New Xilnex.SmartXilnexManager(NewStore(), Nothing).SyncSales("OUT9", "0x00000000AAAA"))
        End Using
    End Sub

    <Fact>
    Public Sub SalesDownload_SendsThePriceRowsInTheOutletsBatch_SoAFailedBatchLeavesNone()
        ' One completed, paid sale with a single item whose priceSchemes carry salePrice 21.5.
        ' That figure is what the price insert must later contain.
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok("{""ok"":true,""data"":{""lastTimestamp"":""0x02"",""sales"":[{""id"":7001,""dateTime"":""2024-05-02T01:19:45.121Z""," &
                                                                              """clientId"":""C1"",""status"":""completed"",""paymentStatus"":""paid"",""collection"":[]," &
                                                                              """items"":[{""id"":1,""itemCode"":""A1"",""quantity"":1,""salesDate"":""2024-05-02T01:19:45.121Z""," &
                                                                              """businessDateTime"":""2024-05-02T01:19:45.121Z"",""priceSchemes"":{""salePrice"":21.5}}]}]}}"))
            LocalWebRequestRedirect.Redirect("https://api.xilnex.com/", myServer.BaseUrl)
            Using myDb As New ScriptedDatabase()
                ' The outlet mapping gives outlet "OUT9" for company and location "HQ", with last
                ' sync timestamp "0x01".
                myDb.Answer("AcXilnexOutletMapping", JobTestData.NewTable("AcXilnexOutletId,AcXilnexOutletName,AcCompanyID,AcLocationID,SalesLastSyncTimeStamp",
                                                                          {"OUT9", "KL", "HQ", "HQ", "0x01"}))
                ' The header insert is scripted to fail, so the batch holding the sale cannot
                ' succeed.
                myDb.Fail("INSERT INTO [AcXilnexSalesM]", "The batch failed.")
                ' The empty company settings row: every text setting empty, every other one its default.
                Dim myCacheField As Reflection.FieldInfo = GetType(SmartCompanySystemSettingCache).GetField("FInstance", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
                ' The settings cache lives in a shared static field, so the current instance is
                ' kept and restored in Finally. Otherwise other tests would read the substitute.
                Dim myOldCache As Object = myCacheField.GetValue(Nothing)
                ' GetUninitializedObject makes an instance without running any constructor, so no
                ' settings are loaded. Its fields start as Nothing or zero until the loop below
                ' fills the String ones.
                Dim myCache As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(SmartCompanySystemSettingCache))
                For Each myField As Reflection.FieldInfo In GetType(SmartCompanySystemSettingCache).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    If myField.FieldType Is GetType(String) Then myField.SetValue(myCache, String.Empty)
                Next
                ' Installs the substitute, so the download reads its settings from this object.
                myCacheField.SetValue(Nothing, myCache)
                Try
                    ' A real SqlConnection is opened against the scripted database's connection
                    ' string. It is passed to DownloadXilnexSales together with a second
                    ' connection built from the same database.
                    Using myConnection As New SqlClient.SqlConnection(myDb.ConnectionString)
                        myConnection.Open()
                        Dim myHelper As New Xilnex.SmartXilnexHelper(Nothing, New DevExpress.XtraEditors.LabelControl, New DevExpress.XtraEditors.ProgressBarControl, New DevExpress.XtraEditors.MemoEdit)

                        ' False is expected because the scripted failure stops the batch.
                        Assert.False(myHelper.DownloadXilnexSales(NewStore(), myConnection, JobTestData.NewConnection(myDb), New List(Of String), String.Empty))

                        ' The price row goes only with its header and line, in the batch that is rolled back.
                        Dim strPriceRequest As String = Assert.Single(myDb.Requests, Function(r) r.Contains("INSERT INTO [AcXilnexSalesDPrice]"))
                        ' The price insert is found in the same request text as the header insert.
                        ' That shows both went to the server as one batch, not as separate
                        ' statements.
                        Assert.Contains("INSERT INTO [AcXilnexSalesM]", strPriceRequest)
                        ' The sale price 21.5 from the item's priceSchemes reaches the price
                        ' insert.
                        Assert.Contains("21.5", strPriceRequest)
                    End Using
                Finally
                    ' Restores the original cache even when an assert above fails.
                    myCacheField.SetValue(Nothing, myOldCache)
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub PostSalesInvoice_PostsToTheOutlet_AndReturnsTheServiceErrorBody()
        ' The lambda captures this flag. It starts False so the first post succeeds, and it is set
        ' True before the second post so the same server answers 400.
        Dim blnRefuse As Boolean = False
        Using myServer As New LocalHttpServer(Function(r) If(blnRefuse, Tuple.Create(400, "{""ok"":false,""error"":""Outlet not found""}"),
                                                             LocalHttpServer.Ok("{""ok"":true,""status"":""success"",""data"":{""sale"":{""items"":[{""id"":""991""}]}}}")))
            LocalWebRequestRedirect.Redirect("https://wb-api-public-einvoice.azurewebsites.net/", myServer.BaseUrl)
            Dim myStore As SmartXilnexStore = NewStore()
            Dim strSale As String = "{""sale"":{""outlet"":""KL Outlet 1"",""items"":[]}}"

            ' DoPost takes the sale JSON and the outlet description. The description becomes the
            ' last path segment; its space arrives escaped, hence the unescape before comparing
            ' the path.
            Dim myResult = New Xilnex.Request.PostSalesInvoiceRequest(myStore).DoPost(strSale, myStore.AcXilnexStoreDesc)

            Dim myRequest As LocalHttpRequest = myServer.Requests.Single()
            Assert.Equal("POST", myRequest.Method)
            Assert.Equal("/logic/v2/sales/salesinvoice/KL Outlet 1", Uri.UnescapeDataString(myRequest.Path))
            Assert.Equal("true", myRequest.Query("overrideSalesItemInfo"))
            Assert.Equal("APPID", myRequest.Headers("appid"))
            ' The body is sent exactly as given, with no re-serialisation.
            Assert.Equal(strSale, myRequest.Body)
            Assert.True(myResult.Success)
            ' On success, Response holds the raw reply body, parsed here to reach the first item
            ' id.
            Assert.Equal("991", CStr(JObject.Parse(myResult.Response).SelectToken("data.sale.items[0].id")))

            blnRefuse = True
            myResult = New Xilnex.Request.PostSalesInvoiceRequest(myStore).DoPost(strSale, myStore.AcXilnexStoreDesc)
            Assert.False(myResult.Success)
            ' On a 400, Success is False and Response carries the service's error body unchanged,
            ' so the caller can log the reason.
            Assert.Equal("{""ok"":false,""error"":""Outlet not found""}", myResult.Response)
        End Using
    End Sub

    ''' <summary>
    ''' Unlike NewStore, this sets XilnexAPIUrl to the local server's BaseUrl. The task tests that
    ''' use it make no host redirect, so their requests reach the server through this setting. The
    ''' manager also carries company "HQ", project "P1", an empty error log and its own progress
    ''' controls.
    ''' </summary>
    Private Shared Function NewTaskManager(paramDb As ScriptedDatabase, paramServer As LocalHttpServer) As SmartXilnexTaskManager
        Return New SmartXilnexTaskManager(JobTestData.NewConnection(paramDb)) With {
            .AcCompanyID = "HQ", .AcXilnexProjectMID = "P1", .SyncBy = "PROCESS MANAGER", .SyncErrorLog = New System.Text.StringBuilder,
            .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl, .lblProgress = New DevExpress.XtraEditors.LabelControl,
            .MySmartXilnexStore = New SmartXilnexStore(NewStoreRow("AcXilnexStoreID", "X1", "AcXilnexStoreDesc", "KL Outlet 1", "AcCompanyID", "HQ", "IsActive", "Y",
                                                                   "XilnexAPIUrl", paramServer.BaseUrl, "XilnexAPIKeyAppID", "APPID", "XilnexAPIKeyToken", "XTOKEN",
                                                                   "XilnexAPIKeyAuth", "5", "XilnexAPIKeyIdempotencyKey", ""))}
    End Function

    <Fact>
    Public Sub StockMasterDelta_EndsAtAFailedPage_AfterAGoodOne()
        ' Counts requests across the run, so the answer depends on how many pages were asked for.
        Dim intCalls As Integer = 0
        ' Page 1 brings one deleted item, pages 2 to 4 fail, and any later page is empty.
        Using myServer As New LocalHttpServer(Function(r)
                                                  intCalls += 1
                                                  ' Here "ok" is the string "true", not a JSON boolean
                                                  ' as in the sales replies.
                                                  If intCalls = 1 Then Return LocalHttpServer.Ok("{""ok"":""true"",""data"":{""lastTimestamp"":""0x01"",""items"":[{""id"":11,""deleted"":""true""}]}}")
                                                  If intCalls <= 4 Then Return LocalHttpServer.Ok("{""ok"":""false"",""status"":""error""}")
                                                  Return LocalHttpServer.Ok("{""ok"":""true"",""data"":{""lastTimestamp"":""0x02"",""items"":[]}}")
                                              End Function)
            Using myDb As New ScriptedDatabase()
                Dim myManager As SmartXilnexTaskManager = NewTaskManager(myDb, myServer)

                ' The task still reports True although a page failed. Worked count: stopping at
                ' the first failure gives 2 requests. Retrying until a good page would make calls
                ' 3 and 4 fail too, and call 5 would end the run on the empty page, giving 5.
                Assert.True(myManager.DoTask_XILNEX_IMPORT_STOCK_MASTER_DELTA_FROM())

                ' The failed second page ends the run; it is not asked for again and again.
                Assert.Equal(2, myServer.Requests.Count)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub StockLocationPriceDelta_EndsAtAFailedPage_AfterAGoodOne()
        ' Same scheme as the stock master test, with locationPrices in place of items.
        Dim intCalls As Integer = 0
        ' Page 1 brings one deleted price, pages 2 to 4 fail, and any later page is empty.
        Using myServer As New LocalHttpServer(Function(r)
                                                  intCalls += 1
                                                  If intCalls = 1 Then Return LocalHttpServer.Ok("{""ok"":""true"",""data"":{""lastTimestamp"":""0x01"",""locationPrices"":[{""id"":21,""deleted"":""true""}]}}")
                                                  If intCalls <= 4 Then Return LocalHttpServer.Ok("{""ok"":""false"",""status"":""error""}")
                                                  Return LocalHttpServer.Ok("{""ok"":""true"",""data"":{""lastTimestamp"":""0x02"",""locationPrices"":[]}}")
                                              End Function)
            Using myDb As New ScriptedDatabase()
                Dim myManager As SmartXilnexTaskManager = NewTaskManager(myDb, myServer)

                ' True with exactly 2 requests, by the same count as the stock master delta: a
                ' retrying run would reach 5.
                Assert.True(myManager.DoTask_XILNEX_IMPORT_STOCK_LOCATION_PRICE_DELTA_FROM())

                ' The failed second page ends the run; it is not asked for again and again.
                Assert.Equal(2, myServer.Requests.Count)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub StockType_ReplacesTheTypesForAStoreOfATextCompany()
        ' The single item type is padded with spaces on both sides.
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok("{""ok"":""true"",""data"":{""itemTypes"":["" SHIRT ""]}}"))
            Using myDb As New ScriptedDatabase()
                Dim myManager As SmartXilnexTaskManager = NewTaskManager(myDb, myServer)

                ' The run must leave SyncErrorLog empty and return True.
                Assert.True(myManager.DoTask_XILNEX_IMPORT_STOCK_TYPE())

                ' The company "HQ" is text; the types are written in one script.
                Assert.Equal(String.Empty, myManager.SyncErrorLog.ToString())
                ' The script must both delete the old types and insert the type trimmed to 'SHIRT'
                ' inside its quotes.
                Assert.Contains(myDb.Requests, Function(q) q.Contains("DELETE AcXilnexStockType") AndAlso q.Contains("'SHIRT'"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub StockMasterFull_GoesOnAfterAPageWhoseDownloadFails()
        ' The count probe finds one item; the page download itself fails.
        Using myServer As New LocalHttpServer(Function(r) If(r.Query("limit") = "1",
                                                             LocalHttpServer.Ok("{""ok"":""true"",""data"":{""totalSize"":1,""nextRecordsUrl"":""/apps/v2/items?limit=1&offset=1"",""items"":[]}}"),
                                                             Tuple.Create(500, "{""ok"":""false""}")))
            ' Requests with limit=1 are the count probe and get totalSize 1. Every other request
            ' gets status 500.
            Using myDb As New ScriptedDatabase()
                ' One pending page: page 1 of 1, limit 1000, offset 0. Its download therefore
                ' carries limit 1000 and fails.
                myDb.Answer("pfAcXilnexSyncStockDGetPendingSyncPage", JobTestData.NewTable("PageNumber,SyncTotalPage,SyncLimit,SyncOffset,AcXilnexSyncStockDID,AcXilnexSyncStockMID",
                                                                                           {1, 1, 1000, 0, "D1", "M1"}))
                Dim myManager As SmartXilnexTaskManager = NewTaskManager(myDb, myServer)

                ' The failed page download does not make the task return False.
                Assert.True(myManager.DoTask_XILNEX_IMPORT_STOCK_MASTER_FULL())

                ' The page is written back as not done and the run goes on to its end.
                Assert.Equal(String.Empty, myManager.SyncErrorLog.ToString())
                ' Two requests: the count probe and the one failed page download. A count of 2
                ' shows the failed page was not fetched again before the run ended.
                Assert.Equal(2, myServer.Requests.Count)
            End Using
        End Using
    End Sub

End Class

Imports System.Linq
Imports Newtonsoft.Json.Linq

''' <summary>
''' The Xilnex jobs: XILNEX_SYNC_CASHSALES reads an outlet's sales through
''' SmartXilnexManager.SyncSales, and XILNEX_UPLOAD_SALES_INVOICE posts a sale with
''' PostSalesInvoiceRequest. Both hosts are constants of the requests; they go to a local server.
''' </summary>
Public Class XilnexTests

    Private Shared Function NewStore() As SmartXilnexStore
        Return New SmartXilnexStore(NewStoreRow("AcXilnexStoreID", "X1", "AcXilnexStoreDesc", "KL Outlet 1", "AcCompanyID", "HQ", "IsActive", "Y",
                                                "XilnexAPIUrl", "", "XilnexAPIKeyAppID", "APPID", "XilnexAPIKeyToken", "XTOKEN",
                                                "XilnexAPIKeyAuth", "5", "XilnexAPIKeyIdempotencyKey", ""))
    End Function

    <Fact>
    Public Sub SyncSales_SendsOutletAndTimestamp_AndMapsTheSales()
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok("{""ok"":true,""status"":""success"",""data"":{""lastTimestamp"":""0x00000000ABCD""," &
                                                                              """sales"":[{""id"":7001,""outlet"":""KL"",""paid"":21.5,""items"":[{""itemCode"":""A1""}]}]}}"))
            LocalWebRequestRedirect.Redirect("https://api.xilnex.com/", myServer.BaseUrl)

            Dim myResponse As Xilnex.POCO.GetSalesApiResponse = New Xilnex.SmartXilnexManager(NewStore(), Nothing).SyncSales("OUT9", "0x00000000AAAA")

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
    Public Sub PostSalesInvoice_PostsToTheOutlet_AndReturnsTheServiceErrorBody()
        Dim blnRefuse As Boolean = False
        Using myServer As New LocalHttpServer(Function(r) If(blnRefuse, Tuple.Create(400, "{""ok"":false,""error"":""Outlet not found""}"),
                                                             LocalHttpServer.Ok("{""ok"":true,""status"":""success"",""data"":{""sale"":{""items"":[{""id"":""991""}]}}}")))
            LocalWebRequestRedirect.Redirect("https://wb-api-public-einvoice.azurewebsites.net/", myServer.BaseUrl)
            Dim myStore As SmartXilnexStore = NewStore()
            Dim strSale As String = "{""sale"":{""outlet"":""KL Outlet 1"",""items"":[]}}"

            Dim myResult = New Xilnex.Request.PostSalesInvoiceRequest(myStore).DoPost(strSale, myStore.AcXilnexStoreDesc)

            Dim myRequest As LocalHttpRequest = myServer.Requests.Single()
            Assert.Equal("POST", myRequest.Method)
            Assert.Equal("/logic/v2/sales/salesinvoice/KL Outlet 1", Uri.UnescapeDataString(myRequest.Path))
            Assert.Equal("true", myRequest.Query("overrideSalesItemInfo"))
            Assert.Equal("APPID", myRequest.Headers("appid"))
            Assert.Equal(strSale, myRequest.Body)
            Assert.True(myResult.Success)
            Assert.Equal("991", CStr(JObject.Parse(myResult.Response).SelectToken("data.sale.items[0].id")))

            blnRefuse = True
            myResult = New Xilnex.Request.PostSalesInvoiceRequest(myStore).DoPost(strSale, myStore.AcXilnexStoreDesc)
            Assert.False(myResult.Success)
            Assert.Equal("{""ok"":false,""error"":""Outlet not found""}", myResult.Response)
        End Using
    End Sub

End Class

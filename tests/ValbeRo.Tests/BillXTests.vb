Imports System.Linq
Imports System.Net
Imports Newtonsoft.Json.Linq

''' <summary>
''' SHOPPE2GO_Upload_New_Price_Products, SHOPPE2GO_Upload_Products_Quantity_From_Excel and
''' BILLX_Upload_New_Price_Products: the uploads GivadoAPIManager and BillXAPIManager send to the
''' store's API URL with its bearer token, and how the jobs read the answer.
''' </summary>
Public Class BillXTests

    <Fact>
    Public Sub Shoppe2Go_PriceAndQuantityUploads_PostTheRows_AndARefusedPriceGivesTheErrorBody()
        ' The server lambda reads this flag on each request, so setting it later in the test
        ' switches the same server from accepting to refusing.
        Dim blnRefuse As Boolean = False
        Using myServer As New LocalHttpServer(
            Function(r)
                If blnRefuse Then Return Tuple.Create(422, "{""success"":0,""error"":[""Unknown stock S9""],""data"":[]}")
                Return LocalHttpServer.Ok("{""success"":1,""error"":[],""data"":[""S1""]}")
            End Function)
            ' The manager is expected to append its endpoint name to this base URL and to send the
            ' second argument as the bearer token, as the path and Authorization asserts below
            ' check.
            Dim myManager As New GivadoAPIManager(myServer.BaseUrl & "/api/", "IDENTITY")
            Dim strMessage As String = String.Empty

            Dim myPriceResult As POST_Upload_Result = myManager.UploadProductPrice(New POST_ApiUploadProductPrice_Request With {
                .AcStockID = "S1", .AcStockUOMID = "PCS", .StockPrice1 = "9.90", .StockPrice2 = "8.90"}, strMessage)

            ' Single also proves the price upload made exactly one request; an extra call or a
            ' retry would fail here.
            Dim myPriceRequest As LocalHttpRequest = myServer.Requests.Single()
            Assert.Equal("/api/dynamodUploadPrice", myPriceRequest.Path)
            Assert.Equal("Bearer IDENTITY", myPriceRequest.Headers("Authorization"))
            ' The body must be JSON whose property names match the request class's, and prices go
            ' out as the strings given, so "9.90" keeps its trailing zero.
            Dim myPrice As JObject = JObject.Parse(myPriceRequest.Body)
            Assert.Equal("S1", CStr(myPrice("AcStockID")))
            Assert.Equal("9.90", CStr(myPrice("StockPrice1")))
            Assert.Equal(1, myPriceResult.success)

            ' A batch of quantity rows goes out as one JSON array.
            Dim myRows As New List(Of POST_ApiUploadProductQuantity_Request) From {
                New POST_ApiUploadProductQuantity_Request With {.AcStockID = "S1", .AcStockUOMID = "PCS", .AcLocationID = "L1", .StockQuantity = 12.5D},
                New POST_ApiUploadProductQuantity_Request With {.AcStockID = "S2", .AcStockUOMID = "PCS", .AcLocationID = "L1", .StockQuantity = 3D}}
            Assert.Equal(1, myManager.UploadProductQuantity(myRows, strMessage).success)
            ' Last is used because Requests now also holds the earlier price request.
            Dim myQuantityRequest As LocalHttpRequest = myServer.Requests.Last()
            Assert.Equal("/api/dynamodUploadStock", myQuantityRequest.Path)
            Assert.Equal("Bearer IDENTITY", myQuantityRequest.Headers("Authorization"))
            Assert.Equal({"S1", "S2"}, JArray.Parse(myQuantityRequest.Body).Select(Function(t) CStr(t("AcStockID"))).ToArray())
            ' 12.5D must come back as 12.5, so the decimal quantity is sent without rounding to a
            ' whole number.
            Assert.Equal(12.5D, CDec(JArray.Parse(myQuantityRequest.Body)(0)("StockQuantity")))

            ' A refused price answers with an error status; its JSON body is the result the job reads.
            blnRefuse = True
            ' This request gets status 422, yet the test expects no exception: the error body is
            ' parsed into the result, unlike the BillXAPIManager case below.
            Dim myRefused As POST_Upload_Result = myManager.UploadProductPrice(New POST_ApiUploadProductPrice_Request With {.AcStockID = "S9"}, strMessage)
            Assert.Equal(0, myRefused.success)
            ' The body's "error" array lands in _error, whose first entry is the server's message.
            Assert.Equal("Unknown stock S9", CStr(myRefused._error(0)))
        End Using
    End Sub

    <Fact>
    Public Sub BillX_PriceUpload_GoesToTheMerchantPath_AndAnErrorStatusThrows()
        Dim blnRefuse As Boolean = False
        ' Once blnRefuse is set, each call gets a 401 with a JSON message; before that, each call
        ' gets the success body.
        Using myServer As New LocalHttpServer(Function(r) If(blnRefuse, Tuple.Create(401, "{""message"":""token expired""}"), LocalHttpServer.Ok("{""success"":1,""data"":[]}")))
            ' The third argument is expected between the base path and the endpoint name, giving
            ' /v1/M77/galsaroUploadPrice.
            Dim myManager As New BillXAPIManager(myServer.BaseUrl & "/v1/", "BXTOKEN", "M77")
            Dim myRequestBody As New BillX_POST_ApiUploadProductPrice_Request With {.AcStockID = "S2", .AcStockUOMID = "BOX", .StockPrice1 = "15", .IsOpenPrice = "N"}

            ' The second argument is passed String.Empty; the test checks only the request sent
            ' and the success value returned.
            Dim myResult As BillX_POST_Upload_Result = myManager.UploadProductPrice(myRequestBody, String.Empty)

            Dim myRequest As LocalHttpRequest = myServer.Requests.Single()
            Assert.Equal("/v1/M77/galsaroUploadPrice", myRequest.Path)
            Assert.Equal("Bearer BXTOKEN", myRequest.Headers("Authorization"))
            Assert.Equal("N", CStr(JObject.Parse(myRequest.Body)("IsOpenPrice")))
            Assert.Equal(1, myResult.success)

            blnRefuse = True
            ' Here an error status must surface as a WebException rather than as a parsed result.
            Dim myError As WebException = Assert.Throws(Of WebException)(Sub() myManager.UploadProductPrice(myRequestBody, String.Empty))
            ' The exception's Response keeps the error reply, so its body can still be read, and
            ' the assert expects it unchanged.
            Using myReader As New StreamReader(myError.Response.GetResponseStream())
                Assert.Equal("{""message"":""token expired""}", myReader.ReadToEnd())
            End Using
        End Using
    End Sub

End Class

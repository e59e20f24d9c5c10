Imports System.Linq
Imports Newtonsoft.Json.Linq
Imports ValbeRo.QuavilorOMSAPI
Imports ValbeRo.QuavilorOMSAPI.POCO

''' <summary>
''' QUAVILOR_OMS_SH_SEND_QUANTITY and QUAVILOR_OMS_SH_RECEIVE_POS_TOKEN: the calls
''' QuavilorOMSAPIManager makes to the OMS URL of the store setting, and how their replies read.
''' </summary>
Public Class QuavilorOMSTests

    <Fact>
    Public Async Function SendAvailableStock_PostsTheStockWithTheToken_AndARefusalThrows() As Task
        Dim blnRefuse As Boolean = False
        ' The reply is chosen on each request, so setting blnRefuse to True later turns every
        ' following reply into a 401 without a new server or manager. Until then every request
        ' gets result_code "00", nested under available_create_res.
        Using myServer As New LocalHttpServer(Function(r) If(blnRefuse, Tuple.Create(401, "{""error"":""invalid_token""}"),
                                                             LocalHttpServer.Ok("{""available_create_res"":{""result_code"":""00"",""result_message"":""OK""}}")))
            ' "POS1" comes back in the sent body as send_system and as the start of message_id,
            ' and "OMSTOKEN" comes back as the Bearer value of the Authorization header.
            Dim myManager As New QuavilorOMSAPIManager(myServer.BaseUrl, "POS1", "OMSTOKEN")
            ' The body as SmartQuavilorOMSService builds it from the stock list.
            Dim myBody As New SendAvailableStock_RequestBody("POS1")
            ' The body has one item. Its quantity is the string "12", and it comes back as that
            ' string in the JSON the server receives.
            myBody.available_create_req.available_create_req_items.available_create_req_item = {
                New SendAvailableStock_RequestBody.Available_Create_Req_Item With {.model_code = "STK-1", .available_quantity = "12", .plant = "P100", .storage_location = "SL01"}}

            Dim myResponse As SendAvailableStock_Response = Await myManager.SendAvailableStock(myBody)

            ' Single() also proves that one SendAvailableStock call made exactly one request.
            Dim myRequest As LocalHttpRequest = myServer.Requests.Single()
            Assert.Equal("POST", myRequest.Method)
            Assert.Equal("/oms/bo/availstock/send", myRequest.Path)
            Assert.Equal("Bearer OMSTOKEN", myRequest.Headers("Authorization"))
            Dim mySent As JObject = JObject.Parse(myRequest.Body)
            Assert.Equal("POS1", CStr(mySent.SelectToken("available_create_req.common_header.send_system")))
            ' Only the "POS1_" prefix of message_id is pinned. Whatever follows the underscore is
            ' not checked.
            Assert.StartsWith("POS1_", CStr(mySent.SelectToken("available_create_req.common_header.message_id")))
            Dim myItem As JToken = mySent.SelectToken("available_create_req.available_create_req_items.available_create_req_item[0]")
            Assert.Equal("STK-1", CStr(myItem("model_code")))
            Assert.Equal("12", CStr(myItem("available_quantity")))
            Assert.Equal("SL01", CStr(myItem("storage_location")))
            ' IsRequestSuccess is True here, where the nested result_code is "00".
            Assert.True(myResponse.IsRequestSuccess)

            blnRefuse = True
            ' A non-success HTTP status does not come back as a response object. It is thrown as
            ' QuavilorOMSAPI_WebException, which carries the status, here 401 Unauthorized.
            Dim myError As QuavilorOMSAPI_WebException = Await Assert.ThrowsAsync(Of QuavilorOMSAPI_WebException)(Function() myManager.SendAvailableStock(myBody))
            Assert.Equal(Net.HttpStatusCode.Unauthorized, myError.StatusCode)

            ' Without a token nothing is sent.
            Await Assert.ThrowsAsync(Of DataException)(Function() New QuavilorOMSAPIManager(myServer.BaseUrl, "POS1", " ").SendAvailableStock(myBody))
            ' Still two requests: the successful one and the refused one. The manager whose token
            ' is only a space threw DataException before it sent anything.
            Assert.Equal(2, myServer.Requests.Count)
        End Using
    End Function

    <Fact>
    Public Async Function ReceivePOSToken_PostsTheBackendToken_AndReadsTheNestedResult() As Task
        ' The handler reads bkendtoken from the request body. "GOOD" gets a nested result_code
        ' "00". Anything else gets "00" at the top level but "E1" nested inside
        ' bkendtoken_update_res, so the second call shows which of the two codes decides success.
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok(If(JObject.Parse(r.Body).SelectToken("bkendtoken_update_req.bkendtoken").ToString() = "GOOD",
            "{""bkendtoken_update_res"":{""result_code"":""00"",""result_message"":""Success""}}",
            "{""result_code"":""00"",""bkendtoken_update_res"":{""result_code"":""E1"",""result_message"":""Unknown token""}}")))
            Dim myManager As New QuavilorOMSAPIManager(myServer.BaseUrl, "POS1", "OMSTOKEN")

            Dim myAccepted As ReceivePOSToken_Response = Await myManager.ReceivePOSToken("GOOD")

            ' Taken before the second call, so Single() pins the accepted call to one request.
            Dim myRequest As LocalHttpRequest = myServer.Requests.Single()
            Assert.Equal("/oms/bo/backendtoken/receive", myRequest.Path)
            Assert.Equal("Bearer OMSTOKEN", myRequest.Headers("Authorization"))
            Assert.Equal("POS1", CStr(JObject.Parse(myRequest.Body).SelectToken("bkendtoken_update_req.common_header.send_system")))
            Assert.True(myAccepted.IsRequestSuccess)
            ' Only the nested result code counts.
            Dim myRefused As ReceivePOSToken_Response = Await myManager.ReceivePOSToken("OLD")
            ' False although the top-level result_code is "00", because the nested code is "E1".
            Assert.False(myRefused.IsRequestSuccess)
            ' The refused reply's body can still be read afterwards from the
            ' QuavilorOMS_WebRequestInfo_Container instance, so the refusal text stays available
            ' after the call returns.
            Assert.Contains("Unknown token", QuavilorOMS_WebRequestInfo_Container.GetInstance().ResponseBody)
        End Using
    End Function

End Class

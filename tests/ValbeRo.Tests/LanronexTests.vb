Imports System.Linq
Imports Newtonsoft.Json.Linq

''' <summary>
''' LANRONEX_EXPORT_POS_SALES: SmartIntegrationTaskManager.DoTask_LANRONEX_EXPORT_POS_CASH_SALES
''' turns each pending POS cash sale into an online sales order for the service URL of the project
''' task, posts it with Basic credentials and records the service's answer per document.
''' </summary>
Public Class LanronexTests

    ''' <summary>
    ''' One run posts two sales. The service accepts D1 and refuses D2, and each outcome must be
    ''' stored against its own document number.
    ''' </summary>
    <Fact>
    Public Sub ExportPosSales_PostsEachSaleAsAnOrder_AndRecordsTheStatusPerDocument()
        Using myServer As New LocalHttpServer(
            Function(r)
                ' Requests without an Authorization header get 401, so only requests that carry
                ' credentials are counted as orders further down.
                If r.Headers("Authorization") Is Nothing Then Return Tuple.Create(401, "{""Status"":""401""}")
                ' A Status other than "0" comes with a Message; for D2 the job must store FAILED
                ' together with "Outlet closed".
                If r.Body.Contains("""RefNo"":""D2""") Then Return LocalHttpServer.Ok("{""Status"":""1"",""Message"":""Outlet closed""}")
                Return LocalHttpServer.Ok("{""Status"":""0"",""Message"":""Created"",""Data"":{""SalesOrderNo"":""SO-1""}}")
            End Function), myDb As New ScriptedDatabase()
            Dim dtHeaders As New DataTable
            For Each strColumn As String In {"AcLocationID", "DocumentNo", "DocumentRemark"}
                dtHeaders.Columns.Add(strColumn, GetType(String))
            Next
            dtHeaders.Columns.Add("DocumentDate", GetType(Date))
            For Each strColumn As String In {"AmountCash", "AmountChange", "AmountNet", "AmountCentBalance", "AmountFinal"}
                dtHeaders.Columns.Add(strColumn, GetType(Decimal))
            Next
            ' D1: 50.00 cash less 21.00 change is the 29.00 net and final amount, the same 29
            ' expected as the payment amount.
            dtHeaders.Rows.Add("L1", "D1", "till 3", New Date(2024, 5, 1, 18, 45, 0), 50D, 21D, 29D, 0D, 29D)
            dtHeaders.Rows.Add("L1", "D2", "", New Date(2024, 5, 1, 19, 0, 0), 10D, 0D, 10D, 0D, 10D)
            Dim dtLines As New DataTable
            dtLines.Columns.Add("AcStockID", GetType(String))
            dtLines.Columns.Add("AcStockUOMID", GetType(String))
            For Each strColumn As String In {"StockUOMRate", "ItemPrice", "ItemQuantity", "ItemDiscountAmount", "ItemTotal"}
                dtLines.Columns.Add(strColumn, GetType(Decimal))
            Next
            ' A sale line and a returned line.
            dtLines.Rows.Add("S1", "PCS", 1D, 10D, 2D, 1.5D, 18.5D)
            ' Returned line: a BOX of rate 6 at quantity -1 with a total of -9.50. The net price
            ' is -9.50 / -1 = 9.50, and the discount is sent as +0.50 against the negative
            ' quantity.
            dtLines.Rows.Add("S2", "BOX", 6D, 10D, -1D, 0.5D, -9.5D)
            Dim dtPayments As New DataTable
            dtPayments.Columns.Add("PaymentType", GetType(String))
            ' The headers, the detail lines and the non-cash payments are each answered with a
            ' table. The payments table has no rows, so no non-cash payment is added.
            myDb.Answer("ReadyUpload @AcIntegrationProjectMID", dtHeaders)
            myDb.Answer("ReadyUpload_Detail", dtLines)
            myDb.Answer("ReadyUpload_PaymentNonCash", dtPayments)
            ' The password is stored the way the task-run class encrypts it. The job must turn it
            ' back into "pw1" for the Basic header checked below.
            Dim myManager As New SmartIntegrationTaskManager(New AcDBConnection With {.AcDBConnectionID = "C1", .DBConnectionString = myDb.ConnectionString}) With {
                .AcCompanyID = "HQ", .AcIntegrationProjectMID = "P1", .SyncBy = "PROCESS MANAGER", .SyncErrorLog = New System.Text.StringBuilder,
                .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl, .lblProgress = New DevExpress.XtraEditors.LabelControl,
                .ServiceUrl = myServer.BaseUrl & "/lanronex", .ServiceUsername = "u1",
                .ServicePassword = New SmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES().EncryptData("pw1")}

            ' The job returns True even though D2 was refused, so per-document failures show only
            ' in the recorded statuses.
            Assert.True(myManager.DoTask_LANRONEX_EXPORT_POS_CASH_SALES())

            Dim lstOrders As List(Of LocalHttpRequest) = myServer.Requests.Where(Function(r) r.Headers("Authorization") IsNot Nothing).ToList()
            ' One order is posted per header row, for both D1 and D2.
            Assert.Equal(2, lstOrders.Count)
            Assert.All(lstOrders, Sub(r)
                                      Assert.Equal("/lanronex/salesorder/online/create", r.Path)
                                      ' Basic credentials are the Base64 of the ASCII text
                                      ' "u1:pw1".
                                      Assert.Equal("Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("u1:pw1")), r.Headers("Authorization"))
                                  End Sub)
            Dim myOrder As JObject = JObject.Parse(lstOrders(0).Body)
            Assert.Equal("D1", CStr(myOrder("RefNo")))
            Assert.Equal("L1", CStr(myOrder("CompCode")))
            ' The 18:45 sale time is dropped; only the yyyy-MM-dd date is sent.
            Assert.Equal("2024-05-01", CStr(myOrder("Date")))
            ' The discount goes against the quantity's sign; the unit net price is the line total
            ' over the quantity.
            Dim myItems As JArray = CType(myOrder("Items"), JArray)
            Assert.Equal({-1.5D, 0.5D}, myItems.Select(Function(i) CDec(i("DiscAmt"))).ToArray())
            Assert.Equal({9.25D, 9.5D}, myItems.Select(Function(i) CDec(i("NetPrice"))).ToArray())
            ' PackQty carries the BOX line's StockUOMRate of 6.
            Assert.Equal(6D, CDec(myItems(1)("PackQty")))
            Assert.Equal(29D, CDec(myOrder.SelectToken("Payment[0].['ONLINE SALES'].Amount")))

            ' Each parameter value in the recorded call text ends with ChrW(1). Matching on the
            ' value plus that character keeps "@DocumentNo=D1" from also matching a longer number
            ' such as D10.
            Dim lstStatus As List(Of String) = myDb.Requests.Where(Function(s) s.StartsWith("pfAcLANRONEXUploadCashSalesUpdateSyncStatus")).ToList()
            Assert.Equal(2, lstStatus.Count)
            Assert.Contains("@DocumentNo=D1" & ChrW(1), lstStatus(0))
            Assert.Contains("@SyncStatus=SUCCESS" & ChrW(1), lstStatus(0))
            Assert.Contains("@DocumentNo=D2" & ChrW(1), lstStatus(1))
            Assert.Contains("@SyncStatus=FAILED" & ChrW(1), lstStatus(1))
            Assert.Contains("@ResponseMessage=Outlet closed" & ChrW(1), lstStatus(1))
        End Using
    End Sub

    ''' <summary>
    ''' The first sale fails while its order is being built. The run must still post and record the
    ''' second sale, log the first and mark the task as failed.
    ''' </summary>
    <Fact>
    Public Sub ExportPosSales_ASaleThatCannotBeBuilt_SkipsOnlyThatSale()
        Using myServer As New LocalHttpServer(
            Function(r)
                If r.Headers("Authorization") Is Nothing Then Return Tuple.Create(401, "{""Status"":""401""}")
                Return LocalHttpServer.Ok("{""Status"":""0"",""Message"":""Created""}")
            End Function), myDb As New ScriptedDatabase()
            Dim dtHeaders As New DataTable
            For Each strColumn As String In {"AcLocationID", "DocumentNo", "DocumentRemark"}
                dtHeaders.Columns.Add(strColumn, GetType(String))
            Next
            dtHeaders.Columns.Add("DocumentDate", GetType(Date))
            For Each strColumn As String In {"AmountCash", "AmountChange", "AmountNet", "AmountCentBalance", "AmountFinal"}
                dtHeaders.Columns.Add(strColumn, GetType(Decimal))
            Next
            ' D1 was paid by card, so it has no change amount; D2 is an ordinary cash sale.
            dtHeaders.Rows.Add("L1", "D1", "", New Date(2024, 5, 1, 18, 45, 0), 29D, DBNull.Value, 29D, 0D, 29D)
            dtHeaders.Rows.Add("L1", "D2", "", New Date(2024, 5, 1, 19, 0, 0), 10D, 0D, 10D, 0D, 10D)
            Dim dtLines As New DataTable
            dtLines.Columns.Add("AcStockID", GetType(String))
            dtLines.Columns.Add("AcStockUOMID", GetType(String))
            For Each strColumn As String In {"StockUOMRate", "ItemPrice", "ItemQuantity", "ItemDiscountAmount", "ItemTotal"}
                dtLines.Columns.Add(strColumn, GetType(Decimal))
            Next
            dtLines.Rows.Add("S1", "PCS", 1D, 10D, 1D, 0D, 10D)
            Dim dtPayments As New DataTable
            dtPayments.Columns.Add("PaymentType", GetType(String))
            myDb.Answer("ReadyUpload @AcIntegrationProjectMID", dtHeaders)
            myDb.Answer("ReadyUpload_Detail", dtLines)
            myDb.Answer("ReadyUpload_PaymentNonCash", dtPayments)
            Dim myManager As New SmartIntegrationTaskManager(New AcDBConnection With {.AcDBConnectionID = "C1", .DBConnectionString = myDb.ConnectionString}) With {
                .AcCompanyID = "HQ", .AcIntegrationProjectMID = "P1", .SyncBy = "PROCESS MANAGER", .SyncErrorLog = New System.Text.StringBuilder,
                .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl, .lblProgress = New DevExpress.XtraEditors.LabelControl,
                .ServiceUrl = myServer.BaseUrl & "/lanronex", .ServiceUsername = "u1",
                .ServicePassword = New SmartIntegrationTaskRun_LANRONEX_EXPORT_POS_CASH_SALES().EncryptData("pw1")}

            ' As in the first test, the job returns True even though one sale was skipped.
            Assert.True(myManager.DoTask_LANRONEX_EXPORT_POS_CASH_SALES())

            ' The sale after the one that could not be built is still sent and recorded.
            Dim lstOrders As List(Of LocalHttpRequest) = myServer.Requests.Where(Function(r) r.Headers("Authorization") IsNot Nothing).ToList()
            ' Only D2 reached the service; D1 was never posted.
            Assert.Equal({"D2"}, lstOrders.Select(Function(r) CStr(JObject.Parse(r.Body)("RefNo"))).ToArray())
            Dim lstStatus As List(Of String) = myDb.Requests.Where(Function(s) s.StartsWith("pfAcLANRONEXUploadCashSalesUpdateSyncStatus")).ToList()
            ' No status is written for D1, because it was never sent.
            Assert.Single(lstStatus)
            Assert.Contains("@DocumentNo=D2" & ChrW(1), lstStatus(0))
            Assert.Contains("@SyncStatus=SUCCESS" & ChrW(1), lstStatus(0))
            ' The skipped sale is named in the error log and the run is Failed.
            Assert.Contains("Document Number: D1", myManager.SyncErrorLog.ToString())
            ' The task's process log is written with SyncStatus Failed because of the skipped
            ' sale.
            Assert.Contains(myDb.Requests, Function(s) s.StartsWith("pfSetAcIntegrationProjectTaskAsProcessLog") AndAlso s.Contains("@SyncStatus=Failed" & ChrW(1)))
        End Using
    End Sub

End Class

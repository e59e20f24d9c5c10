Imports System.Linq
Imports System.Text
Imports System.Windows.Forms
Imports ClosedXML.Excel
Imports Newtonsoft.Json.Linq

''' <summary>
''' SmartSyncManager's file and price upload jobs (Sync_Shopee_Quantity_From_Excel,
''' SHOPPE2GO_Upload_New_Price_Products) on plain data that has a gap in it: the run reports the
''' row it cannot use and goes on. And the invoice generation's store lock, which a failed pass
''' must clear, and the scheduled e-mail and WhatsApp runs, which report success when nothing fails.
''' </summary>
Public Class SyncManagerTests

    ''' <summary>
    ''' Each job gets a fresh error log and the processor's progress controls. The timer is disabled
    ''' so the processor does not start tasks by itself.
    ''' </summary>
    Private Shared Function NewSyncManager(paramProcessor As SmartTaskProcessor, paramDb As ScriptedDatabase) As SmartSyncManager
        paramProcessor.tmrTaskExecutor.Enabled = False
        Dim drQueue As DataRow = paramProcessor.dsTaskQueue.Tables("TaskQueue").NewRow()
        drQueue("DBConnectionString") = paramDb.ConnectionString
        Return New SmartSyncManager(drQueue) With {
            .pbarMaster = paramProcessor.pbarMaster, .lblProgress = paramProcessor.lblProgress, .mmProcessLog = paramProcessor.mmProcessLog, .SyncErrorLog = New StringBuilder}
    End Function

    <Fact>
    Public Sub ShopeeQuantityFromExcel_ARowWithABlankStockCell_IsReportedAndTheFileIsFinished()
        ' The folder as the job builds it from the program's folder.
        Dim strFolder As String = String.Format("{0}\{1}", Application.StartupPath, "Export Template\Marketplace\Shopee")
        ' Records which folders already existed, so cleanup removes only what this test created.
        Dim blnNewFolder As Boolean = Not Directory.Exists(strFolder)
        Dim blnNewProcessed As Boolean = Not Directory.Exists(Path.Combine(strFolder, "Processed"))
        Dim strFile As String = Path.Combine(strFolder, "stock-test.xlsx")
        Dim strProcessed As String = Path.Combine(Path.Combine(strFolder, "Processed"), "stock-test.xlsx")
        Try
            Directory.CreateDirectory(strFolder)
            Using myBook As New XLWorkbook()
                Dim mySheet As IXLWorksheet = myBook.Worksheets.Add("Sheet1")
                ' A header row and one data row whose stock cell is blank.
                Dim strCells As String()() = {New String() {"AcShopeeStoreID", "SHP_Item_ID", "SHP_Variation_ID", "SHP_Stock"}, New String() {"SP1", "1001", "2001", ""}}
                For r As Integer = 0 To strCells.Length - 1
                    For c As Integer = 0 To strCells(r).Length - 1
                        mySheet.Cell(r + 1, c + 1).SetValue(strCells(r)(c))
                    Next
                Next
                myBook.SaveAs(strFile)
            End Using
            Using myDb As New ScriptedDatabase(), myProcessor As New SmartTaskProcessor()
                myDb.Answer("FROM AcShopeeStore", JobTestData.NewTable("AcShopeeStoreID,ACShopeeStoreDesc,IsActive,ShopeePartnerID,ShopeePartnerKey,ShopeeShopID,ShopeeShopName,ShopeeShopDescription,ShopeeShopCountry," &
                                                                       "ShopeeAccessToken,RefreshToken,RefreshTokenDateGenerated,RefreshTokenDateExpire,AccessTokenExpireIn,AccessTokenDateExpiry,AccessTokenDateGenerated,ShopeeAuthorizeCode,ShopeeAPIURL",
                                                                       {"SP1", "Shop One", "Y", "P1", "PKEY", "S1", "Shop One", "", "MY", "TOKEN", "REFRESH", New Date(2024, 5, 1), New Date(2024, 6, 1), 14400,
                                                                        New Date(2024, 5, 1, 4, 0, 0), New Date(2024, 5, 1), "", "http://localhost"}))
                Dim mySync As SmartSyncManager = NewSyncManager(myProcessor, myDb)

                Dim strResult As String
                Using myConnection As New SqlClient.SqlConnection(myDb.ConnectionString)
                    myConnection.Open()
                    strResult = mySync.DoProcess_Sync_Shopee_Quantity_From_Excel(myConnection)
                End Using

                ' The blank stock is the only reported error; the store and item ID identify the
                ' row.
                Assert.Equal("Store: SP1, ID: 1001, Error: Invalid stock or ID value", strResult.Trim())
                ' The file is finished, so its rows are not read and sent again on the next run.
                Assert.False(File.Exists(strFile))
                Assert.True(File.Exists(strProcessed))
            End Using
        Finally
            ' File.Delete does not throw when the file is missing, so both paths can be cleared
            ' whichever one exists.
            File.Delete(strFile)
            File.Delete(strProcessed)
            ' Removes the whole folder only if the test created it; otherwise it removes only a
            ' Processed folder the job created.
            If blnNewFolder AndAlso Directory.Exists(strFolder) Then
                Directory.Delete(strFolder, True)
            ElseIf blnNewProcessed AndAlso Directory.Exists(Path.Combine(strFolder, "Processed")) Then
                Directory.Delete(Path.Combine(strFolder, "Processed"), True)
            End If
        End Try
    End Sub

    <Fact>
    Public Sub Shoppe2GoPriceUpload_AProductWithANullCurrentPrice_IsSkippedAndTheRunGoesOn()
        ' Every upload gets a success reply, so any failure in the run comes from the row data.
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok("{""success"":1,""error"":[],""data"":[]}")),
              myDb As New ScriptedDatabase(), myProcessor As New SmartTaskProcessor()
            myDb.Answer("FROM AcShoppe2GoStore", JobTestData.NewTable("AcShoppe2GoStoreID,Shoppe2GoAPIUrl,Shoppe2GoIdentity,AcCompanyID", {"G1", myServer.BaseUrl & "/api/", "IDENTITY", "HQ"}))
            ' Both rows were picked for their first price; S2 has no current second price.
            myDb.Answer("FROM Acvw_AcShoppe2GoProductAs", JobTestData.NewTable("AcStockID,AcStockUOMID,CurrentStockPrice1,StockPrice1,CurrentStockPrice2,StockPrice2,CurrentStockPrice3,StockPrice3,CurrentStockPrice4,StockPrice4,CurrentStockPrice5,StockPrice5",
                                                                                  {"S1", "PCS", 9.9D, 8.9D, 8D, 8D, 0D, 0D, 0D, 0D, 0D, 0D},
                                                                                  {"S2", "PCS", 5D, 4D, DBNull.Value, 3D, 0D, 0D, 0D, 0D, 0D, 0D}))
            Dim mySync As SmartSyncManager = NewSyncManager(myProcessor, myDb)

            Assert.True(mySync.DoProcess_SHOPPE2GO_Upload_New_Price_Products())

            ' Only S1 reaches the server; S2 is dropped before any request is sent.
            Assert.Equal({"S1"}, myServer.Requests.Select(Function(r) CStr(JObject.Parse(r.Body)("AcStockID"))).ToArray())
            ' The skip is written to the error log instead of stopping the run.
            Assert.Contains("Stock ID: S2 UOM PCS skipped: current price is empty.", mySync.SyncErrorLog.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub ShopeeInvoiceGeneration_AFailedOrderLookup_ClearsTheStoresLock()
        Using myDb As New ScriptedDatabase(), myProcessor As New SmartTaskProcessor()
            ' One active store with a 7-day window and empty invoice prefix settings.
            myDb.Answer("FROM AcShopeeStore WHERE IsActive", JobTestData.NewTable("AcShopeeStoreID,ACShopeeStoreDesc,IsActive,ShopeePartnerID,ShopeePartnerKey,ShopeeShopID,ShopeeShopName,ShopeeShopDescription,ShopeeShopCountry," &
                                                                                 "ShopeeAccessToken,RefreshToken,RefreshTokenDateGenerated,RefreshTokenDateExpire,AccessTokenExpireIn,AccessTokenDateExpiry,AccessTokenDateGenerated,ShopeeAuthorizeCode,ShopeeAPIURL," &
                                                                                 "AcCompanyID,SHP_InvoiceGeneratedFromDays,SHP_CusInvoicePrefixSetting,SHP_CusInvoiceDocumentPrefix",
                                                                                 {"SP1", "Shop One", "Y", "P1", "PKEY", "S1", "Shop One", "", "MY", "TOKEN", "REFRESH", New Date(2024, 5, 1), New Date(2024, 6, 1), 14400,
                                                                                  New Date(2024, 5, 1, 4, 0, 0), New Date(2024, 5, 1), "", "http://localhost", "HQ", 7, "", ""}))
            ' Answers the check for order statuses selected for invoicing with a single value.
            myDb.Answer("FROM AcShopeeOrderStatus WHERE IsSelectedForInvoice", JobTestData.NewTable("Result", {1}))
            ' Empty result: no store is currently locked.
            myDb.Answer("WHERE IsLockGenerateCusInvoice = 'Y'", JobTestData.NewTable("Result"))
            ' The unmatched-order lookup fails partway through the store's pass.
            myDb.Fail("pfMarketplaceShopeeGetUnmatchedOrders", "Timeout expired")
            Dim mySync As SmartSyncManager = NewSyncManager(myProcessor, myDb)

            Using myConnection As New SqlClient.SqlConnection(myDb.ConnectionString)
                myConnection.Open()
                ' The failure propagates out of the job.
                Assert.ThrowsAny(Of Exception)(Function() mySync.DoProcess_Generate_Shopee_CusInvoice(myConnection))
            End Using

            ' The store was locked for its pass and is unlocked again, so later runs do not skip it.
            Dim myLocks As List(Of String) = myDb.Requests.Where(Function(r) r.Contains("UPDATE AcShopeeStore SET IsLockGenerateCusInvoice")).ToList()
            ' The lock is set to Y before the pass and reset to N even though the pass threw.
            Assert.Equal({"Y", "N"}, myLocks.Select(Function(r) JobTestData.ValueOf(r, "IsLockGenerateCusInvoice")).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub GrabMartMenuItems_ADecimalMaxStockAndANullPrice_AreSentInTheBatch()
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok("{""errors"":[]}")),
              myDb As New ScriptedDatabase(), myProcessor As New SmartTaskProcessor()
            myDb.Answer("FROM AcGrabMartStore2", JobTestData.NewTable("AcGrabMartStoreID,IsSandBox,GrabMartAPIUrl,AccessToken", {"GM1", "N", myServer.BaseUrl, "TOKEN"}))
            ' Price is an Integer column holding DBNull, and MaxStock is a Decimal column holding
            ' 5.
            Dim dtItems As DataTable = JobTestData.NewTable("AcGrabMartItemID,GrabMartStoreID,AvailableStatus", {"ITEM-1", "M1", "AVAILABLE"})
            dtItems.Columns.Add("GrabMartItemPrice", GetType(Integer))
            dtItems.Columns.Add("MaxStock", GetType(Decimal))
            dtItems.Rows(0)("GrabMartItemPrice") = DBNull.Value
            dtItems.Rows(0)("MaxStock") = 5D
            myDb.Answer("pfGetAcGrabMartItemToUpdate", dtItems)
            Dim mySync As SmartSyncManager = NewSyncManager(myProcessor, myDb)

            ' Without a context the job's awaits resume on the thread pool, not through the
            ' WinForms context of a control, which only a message loop runs.
            Dim myContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
            ' Cleared so Wait below does not block a continuation that is waiting for a context
            ' with no message loop.
            Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
            Try
                mySync.DoProcess_Update_GrabMart_Menu_Item().Wait()
            Finally
                ' Restores the caller's context whether or not the job throws.
                Threading.SynchronizationContext.SetSynchronizationContext(myContext)
            End Try

            ' The one item goes out in one batch request.
            Dim myBody As JObject = JObject.Parse(Assert.Single(myServer.Requests).Body)
            Assert.Equal("M1", CStr(myBody("merchantID")))
            Assert.Equal("ITEM-1", CStr(myBody.SelectToken("menuEntities[0].id")))
            ' The decimal 5 arrives as the integer 5.
            Assert.Equal(5, CInt(myBody.SelectToken("menuEntities[0].maxStock")))
            ' SelectToken returns Nothing only when the key is absent, so the null price is left
            ' out rather than sent as JSON null.
            Assert.Null(myBody.SelectToken("menuEntities[0].price"))
        End Using
    End Sub

    <Fact>
    Public Sub ScheduledEmailsAndWhatsapp_ARunWithNothingFailing_ReportsSuccess()
        Using myDb As New ScriptedDatabase(), myProcessor As New SmartTaskProcessor()
            ' The pending lists are read and hold no schedule due now, so no schedule can fail.
            myDb.Answer("EXEC pfGetPendingScheduledEmail @", JobTestData.NewTable("AcCompanyID,AcEmailScheduleMID,ScheduleDateTime,ReportTitle,EnableEmailSendWithEmptyData"))
            myDb.Answer("EXEC pfGetPendingScheduledWhatsapp @", JobTestData.NewTable("AcCompanyID,AcWhatsappScheduleMID,ScheduleDateTime,ReportTitle"))
            Dim mySync As SmartSyncManager = NewSyncManager(myProcessor, myDb)

            Assert.True(mySync.DoProcess_Send_Scheduled_Emails())
            Assert.True(mySync.DoProcess_Send_Scheduled_Whatsapp())
            ' Nothing was logged, which is the condition for both runs returning True.
            Assert.Equal(String.Empty, mySync.SyncErrorLog.ToString())
        End Using
    End Sub

End Class

' Imports per-outlet location prices from Xilnex into local staging tables as a job that can
' resume after an interruption. When no master sync row is still incomplete, a planning phase asks
' the API for each outlet's record total with a one-record request. For each outlet it writes one
' master row, plus one detail row per page with that page's offset. The download phase then reads
' every pending detail row from the database, fetches that page and writes its records in one
' batched script. It then flags the detail row complete or incomplete. Master statuses are
' refreshed afterwards and the staged prices are applied to the master stock data.
Imports System.Text
Imports DevExpress.XtraEditors
Imports SmartAccLibrary

Public Class SmartXilnexTaskRun_Import_Stock_Location_Price_Full
    Inherits SmartXilnexTaskBase

    Dim myConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' Adds no behaviour of its own and passes the trigger method straight to the base
    ''' implementation.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SmartXilnexTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Tags this task instance with its task identifier before any run starts.
    ''' </summary>
    Public Sub New()
        Me.AcXilnexTaskMID = SmartXilnexTaskEnum.XILNEX_IMPORT_STOCK_LOCATION_PRICE_FULL
    End Sub

    ''' <summary>
    ''' Calls the base sync first and then runs both phases. Any exception raised inside the Try
    ''' block is caught at the end, logged to the task log and error log, and reported as "completed
    ''' with errors" instead of propagating.
    ''' </summary>
    Protected Overloads Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        'Params setup
        Dim xBatchProcessName As String = "AcXilnexSyncStockLocationPriceMID"
        ' A millisecond timestamp used only as the batch key for task-log entries written during
        ' this run.
        Dim xBatchID As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim xProcessCount As Integer = 0
        Dim xSQLCmd As SymeTra

        Dim xCurrMySmartXilnexStore As SmartXilnexStore = Me.MySmartXilnexStore
        Dim xSmartXilnexManager As New SmartXilnexManager(xCurrMySmartXilnexStore)

        ' Page size stored as SyncLimit on every master and detail row. For example, 2,350 records
        ' at 1,000 per page give Ceiling(2.35) = 3 pages.
        Dim xPageSize As Integer = 1000
        ' One parameter object serves both the count requests and the page downloads. Limit,
        ' Offset and OutletName are overwritten before every API call, so their earlier values
        ' never carry over.
        Dim xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params As New SmartXilnexStore_LocationPriceAPI_GetByOutletName_Params("")
        xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.Limit = xPageSize
        xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.Offset = 0
        xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.OutletName = String.Empty
        Dim xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Response As SmartXilnexStore_LocationPriceAPI_GetByOutletName_Response = Nothing
        Dim xErrorMsg As String = String.Empty
        Dim xSyncID As String = String.Empty
        Dim xOutletID As String = String.Empty
        Dim xOutletDesc As String = String.Empty
        Dim xAcCompanyID As String = Me.AcCompanyID
        ' Fixed user identifier passed as AcUserID to every stored procedure call in this run.
        Dim xAcUserID As String = "PROCESS MANAGER"
        Dim xTotalRec As Integer = 0
        Dim xSmartXilnexDataManager As New SmartXilnexDataManager(myDBConnection.DBConnectionString)
        Dim xErrMsg As String = String.Empty

        Try
            ' The status procedure runs before the pending check below. Going by the progress
            ' text, this lets masters whose detail pages were all finished in an earlier run stop
            ' counting as incomplete, so they no longer block a fresh planning phase.
            lblProgress.Text = "Update Master Task Status in case all detail tasks been completed previously..."
            DoAddLog(lblProgress.Text)
            xSQLCmd = New SymeTra("EXEC pfAcXilnexSyncStockLocationPriceM_UpdateStatus @AcUserID#s")
            xSQLCmd.SetParameter("AcUserID", xAcUserID, True)
            If xSmartXilnexDataManager.DoExecuteNonQuery(xSQLCmd.GenerateScript, xErrMsg) = False Then
                Throw New Exception(xErrMsg)
            End If

            'Check any pending tasks
            Dim xCheckSQLCmd As New SymeTra("SELECT TOP 1 AcXilnexSyncStockLocationPriceMID, AcXilnexOutletID, AcXilnexOutletDesc FROM AcXilnexSyncStockLocationPriceM WHERE IsSyncComplete = 'N'")
            Dim xCheckDtl As DataTable = Nothing
            If xSmartXilnexDataManager.DoDatatable(xCheckSQLCmd.GenerateScript, xCheckDtl, xErrMsg) = False Then
                Throw New Exception(xErrMsg)
            End If
            Dim xHasRecords As Boolean = False
            ' An incomplete master means an earlier run was interrupted, so planning is skipped
            ' and this run only works through the remaining pages.
            If xCheckDtl.Rows.Count > 0 Then
                xHasRecords = True
                xSyncID = xCheckDtl.Rows(0).Item("AcXilnexSyncStockLocationPriceMID").ToString
                xOutletID = xCheckDtl.Rows(0).Item("AcXilnexOutletID").ToString
                xOutletDesc = xCheckDtl.Rows(0).Item("AcXilnexOutletDesc").ToString
            Else
                xHasRecords = False
                ' This ID is only a placeholder here. When planning runs, every outlet gets its
                ' own new ID inside the loop.
                xSyncID = $"{Now.ToString("yyyy-MM-dd HH:mm:ss")} {Guid.NewGuid().ToString.Substring(0, 8)}"
                xOutletID = String.Empty
                xOutletDesc = String.Empty
            End If

            If xHasRecords = False Then
                lblProgress.Text = "Identifying number of outlets to be downloaded..."
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
                ' Every outlet in the table is planned, ordered by description, and each
                ' successful count produces one master row.
                xSQLCmd = New SymeTra("SELECT AcXilnexOutletID, AcXilnexOutletDesc FROM AcXilnexOutlet ORDER BY AcXilnexOutletDesc")
                Dim xDtl As DataTable = Nothing
                If xSmartXilnexDataManager.DoDatatable(xSQLCmd.GenerateScript, xDtl, xErrMsg) = False Then
                    Throw New Exception(xErrMsg)
                End If
                Dim xOutletCounter As Integer = 0
                Dim xOutletTotal As Integer = xDtl.Rows.Count
                Dim xSmartXilnexStore_ItemsAPI_GetAllItems_Params As New SmartXilnexStore_ItemsAPI_GetAllItems_Params
                With xSmartXilnexStore_ItemsAPI_GetAllItems_Params
                    .Limit = 1
                    .Offset = 0
                End With
                pbarMaster.Properties.Maximum = xOutletTotal
                pbarMaster.Position = 0
                For Each xDR As DataRow In xDtl.Rows
                    xOutletCounter += 1

                    ' The sync ID is a timestamp to the second plus the first 8 characters of a
                    ' new GUID. The GUID part keeps outlets planned within the same second from
                    ' sharing a master key.
                    xSyncID = $"{Now.ToString("yyyy-MM-dd HH:mm:ss")} {Guid.NewGuid().ToString.Substring(0, 8)}"
                    xOutletID = xDR.Item("AcXilnexOutletID").ToString
                    xOutletDesc = xDR.Item("AcXilnexOutletDesc").ToString

                    pbarMaster.Position += 1
                    lblProgress.Text = $"Getting price records from Xilnex...{xOutletDesc} [{xOutletCounter.ToString}/{xOutletTotal.ToString}]"
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    ' Limit 1 at offset 0 keeps the request small, because only metadata.total is
                    ' needed to plan the pages.
                    xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.Limit = 1
                    xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.Offset = 0
                    xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.OutletName = xOutletDesc
                    If xSmartXilnexManager.DoLocationPriceAPI_GetByOutletName_ByOffsetAndLimit(xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params, xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Response, xErrorMsg) = True Then
                        'Get total records from the results
                        Dim xTotalSize As Integer = xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Response.data.metadata.total
                        ' Integer division by a Double followed by Ceiling rounds any partial page
                        ' up. A total of 0 gives 0 pages, so the master row is written with no
                        ' detail rows.
                        Dim xTotalPage As Integer = Math.Ceiling(xTotalSize / xPageSize)
                        Dim xStartDate As Date = Now
                        ' Fixed far-future end date, so the sync window is open-ended.
                        Dim xEndDate As Date = New Date(3000, 1, 1)

                        lblProgress.Text = $"Total records to be downloaded: {xTotalSize.ToString("n0")}; Records per page: {xPageSize.ToString("n0")}; Total pages: {xTotalPage.ToString("n0")}; Outlet: {xOutletDesc}"
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        'Register M File
                        lblProgress.Text = $"Generating download process header: {xOutletDesc}..."
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()
                        ' Writes the plan header with page size, total records and total pages.
                        ' Offset is still 0 at this point because it was reset before the count
                        ' request.
                        xSQLCmd = New SymeTra("EXEC pfAcXilnexSyncStockLocationPriceMAddNewUpdateExists @AcXilnexSyncStockLocationPriceMID#s, @AcXilnexStoreID#s, @SyncStartDate#t, @SyncEndDate#t, @AcXilnexOutletID#s, @AcXilnexOutletDesc#s, @SyncLimit#n, @SyncOffset#n, @SyncTotalSize#n, @SyncTotalPage#n, @IsSyncComplete#s, @IsPosted#s, @AcUserID#s")
                        xSQLCmd.SetParameter("AcXilnexSyncStockLocationPriceMID", xSyncID, True)
                        xSQLCmd.SetParameter("AcXilnexStoreID", xCurrMySmartXilnexStore.AcXilnexStoreID, True)
                        xSQLCmd.SetParameter("SyncStartDate", xStartDate)
                        xSQLCmd.SetParameter("SyncEndDate", xEndDate)
                        xSQLCmd.SetParameter("AcXilnexOutletID", xOutletID, True)
                        xSQLCmd.SetParameter("AcXilnexOutletDesc", xOutletDesc, True)
                        xSQLCmd.SetParameter("SyncLimit", xPageSize)
                        xSQLCmd.SetParameter("SyncOffset", xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.Offset)
                        xSQLCmd.SetParameter("SyncTotalSize", xTotalSize)
                        xSQLCmd.SetParameter("SyncTotalPage", xTotalPage)
                        xSQLCmd.SetParameter("IsSyncComplete", "N", True)
                        xSQLCmd.SetParameter("IsPosted", "N", True)
                        xSQLCmd.SetParameter("AcUserID", xAcUserID, True)
                        If xSmartXilnexDataManager.DoExecuteNonQuery(xSQLCmd.GenerateScript, xErrMsg) = False Then
                            Throw New Exception(xErrMsg)
                        End If

                        'Prepare D file download process request
                        For xCurrPageNumber As Integer = 1 To xTotalPage
                            lblProgress.Text = $"Generating download process pagination: {xCurrPageNumber.ToString}/{xTotalPage.ToString}..."
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()
                            Dim xBatchDtlID As String = Guid.NewGuid.ToString
                            xSQLCmd = New SymeTra("EXEC pfAcXilnexSyncStockLocationPriceDAddNewUpdateExists @AcXilnexSyncStockLocationPriceDID#s, @AcXilnexSyncStockLocationPriceMID#s, @AcXilnexStoreID#s, @PageNumber#n, @SyncLimit#n, @SyncOffset#n, @IsSyncComplete#n, @ResponseMessageJson#s, @AcUserID#s")
                            xSQLCmd.SetParameter("AcXilnexSyncStockLocationPriceDID", xBatchDtlID, True)
                            xSQLCmd.SetParameter("AcXilnexSyncStockLocationPriceMID", xSyncID, True)
                            xSQLCmd.SetParameter("AcXilnexStoreID", xCurrMySmartXilnexStore.AcXilnexStoreID, True)
                            xSQLCmd.SetParameter("PageNumber", xCurrPageNumber)
                            xSQLCmd.SetParameter("SyncLimit", xPageSize)
                            xSQLCmd.SetParameter("SyncOffset", xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.Offset)
                            xSQLCmd.SetParameter("IsSyncComplete", "N", True)
                            xSQLCmd.SetParameter("ResponseMessageJson", String.Empty, True)
                            xSQLCmd.SetParameter("AcUserID", xAcUserID, True)
                            If xSmartXilnexDataManager.DoExecuteNonQuery(xSQLCmd.GenerateScript, xErrMsg) = False Then
                                Throw New Exception(xErrMsg)
                            End If

                            xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.Offset += xPageSize
                        Next
                    Else
                        ' A failed count is logged and added to the error log, and the loop moves
                        ' on to the next outlet. That outlet gets no master or detail rows this
                        ' run.
                        lblProgress.Text = $"Failed to get price record count from Xilnex...Outlet: {xOutletDesc}{vbNewLine}{xErrorMsg}"
                        DoAddLog(lblProgress.Text)
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        Application.DoEvents()
                    End If
                Next
            End If

            'Start to download all pending/incomplete process
            lblProgress.Text = "Getting download task to run..."
            DoAddLog(lblProgress.Text)
            Application.DoEvents()
            ' Pending pages come from the database, not from the planning loop. The same code path
            ' therefore handles pages planned just now and pages left incomplete by earlier runs.
            xSQLCmd = New SymeTra("EXEC pfAcXilnexSyncStockLocationPriceDGetPendingSyncPage @AcXilnexStoreID#s")
            xSQLCmd.SetParameter("AcXilnexStoreID", xCurrMySmartXilnexStore.AcXilnexStoreID, True)
            Dim xDtlTask As DataTable = Nothing
            If xSmartXilnexDataManager.DoDatatable(xSQLCmd.GenerateScript, xDtlTask, xErrMsg) = False Then
                Throw New Exception(xErrMsg)
            End If
            Dim xTaskTotal As Integer = xDtlTask.Rows.Count
            Dim xTaskCounter As Integer = 0
            pbarMaster.Properties.Maximum = xTaskTotal
            pbarMaster.Position = 0
            ' An empty filter returns every row, sorted by outlet description and then page
            ' number, so each outlet's pages are downloaded in ascending order.
            For Each xDR As DataRow In xDtlTask.Select("", "AcXilnexOutletDesc, PageNumber")
                xTaskCounter += 1
                Dim xCurrPageNumber As Integer = Convert.ToInt32(xDR.Item("PageNumber"))
                Dim xTotalPage As Integer = Convert.ToInt32(xDR.Item("SyncTotalPage"))
                Dim xCurrOutletDesc As String = xDR.Item("AcXilnexOutletDesc").ToString
                Dim xCurrOutletID As String = xDR.Item("AcXilnexOutletID").ToString
                pbarMaster.Position = xTaskCounter
                lblProgress.Text = $"Downloading location price...{xCurrOutletDesc} [Page {xCurrPageNumber}/{xTotalPage}] [Task {xTaskCounter.ToString}/{xTaskTotal.ToString}]"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                ' Limit and offset are taken from the stored detail row rather than recomputed, so
                ' a retried page requests exactly the slice that was planned.
                xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.Limit = Convert.ToInt32(xDR.Item("SyncLimit"))
                xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.Offset = Convert.ToInt32(xDR.Item("SyncOffset"))
                xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.OutletName = xCurrOutletDesc
                ' Clearing the response and error before the call keeps a failure from reporting
                ' the status or message left over from the previous page.
                xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Response = Nothing
                xErrorMsg = String.Empty

                If xSmartXilnexManager.DoLocationPriceAPI_GetByOutletName_ByOffsetAndLimit(xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params, xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Response, xErrorMsg) = True Then
                    ' One task-log entry per downloaded page, with the page's record count passed
                    ' as both count arguments and zero as the fourth.
                    AddToTaskLog(xBatchID, xCurrPageNumber, xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Response.data.locationPrices.Count, xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Response.data.locationPrices.Count, 0, xErrorMsg)
                    lblProgress.Text = $"Total records to be saved to database (AcXilnexStockLocation): {xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Response.data.locationPrices.Count.ToString("n0")} [Page {xCurrPageNumber}/{xTotalPage}] [Task {xTaskCounter.ToString}/{xTaskTotal.ToString}]"
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    ' Every upsert for the page is wrapped in BEGIN TRAN and COMMIT and sent as
                    ' one script, so a page costs one database round trip. If execution fails, an
                    ' exception ends the whole run before this page is marked complete.
                    Dim xLoopSQLBuilder As New StringBuilder
                    xLoopSQLBuilder.AppendLine("BEGIN TRAN")

                    'Create Location Price
                    For Each xData As SmartXilnexStore_LocationPriceAPI_GetByOutletName_Data_LocationPrices In xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Response.data.locationPrices
                        Dim xLoopSQLCmd As New SymeTra("EXEC pfAcXilnexStockLocationAddNewUpdateExists @AcXilnexStockLocationID#s, @AcXilnexOutletID#s, @AcXilnexOutletDesc#s, @AcXilnexItemID#s, @XilnexManufacturerPrice#n, @XilnexSalePrice#n, @XilnexEmployeePrice#n, @XilnexWholeSalePrice#n, @XilnexCustomPrice#n, @XilnexWebPrice#n, @XilnexWebDealerPrice#n, @XilnexCost#n, @XilnexMarkDownCount#n, @XilnexMinimumProfitMargin#n, @AcUserID#s")
                        xLoopSQLCmd.SetParameter("AcXilnexStockLocationID", xData.id)
                        xLoopSQLCmd.SetParameter("AcXilnexOutletID", xData.outletId, True)
                        xLoopSQLCmd.SetParameter("AcXilnexOutletDesc", xData.outlet, True)
                        xLoopSQLCmd.SetParameter("AcXilnexItemID", xData.itemId)
                        xLoopSQLCmd.SetParameter("XilnexManufacturerPrice", xData.priceScheme.manufacturePrice)
                        xLoopSQLCmd.SetParameter("XilnexSalePrice", xData.priceScheme.salePrice)
                        xLoopSQLCmd.SetParameter("XilnexEmployeePrice", xData.priceScheme.employeePrice)
                        xLoopSQLCmd.SetParameter("XilnexWholeSalePrice", xData.priceScheme.wholesalePrice)
                        xLoopSQLCmd.SetParameter("XilnexCustomPrice", xData.priceScheme.customPrice)
                        xLoopSQLCmd.SetParameter("XilnexWebPrice", xData.priceScheme.webPrice)
                        xLoopSQLCmd.SetParameter("XilnexWebDealerPrice", xData.priceScheme.webDealerPrice)
                        xLoopSQLCmd.SetParameter("XilnexCost", xData.priceScheme.cost)
                        xLoopSQLCmd.SetParameter("XilnexMarkDownCount", xData.markDownCount)
                        xLoopSQLCmd.SetParameter("XilnexMinimumProfitMargin", xData.minimumProfitMargin)
                        xLoopSQLCmd.SetParameter("AcUserID", xAcUserID, True)
                        xLoopSQLBuilder.AppendLine(xLoopSQLCmd.GenerateScript)
                    Next

                    xLoopSQLBuilder.AppendLine("COMMIT")
                    Dim xLoopSQLCmd2 As New SymeTra(xLoopSQLBuilder.ToString)
                    If xSmartXilnexDataManager.DoExecuteNonQuery(xLoopSQLCmd2.GenerateScript, xErrMsg) = False Then
                        Throw New Exception(xErrMsg)
                    End If

                    'Mark current task completed
                    xSQLCmd = New SymeTra("EXEC pfAcXilnexSyncStockLocationPriceDAddNewUpdateExists @AcXilnexSyncStockLocationPriceDID#s, @AcXilnexSyncStockLocationPriceMID#s, @AcXilnexStoreID#s, @PageNumber#n, @SyncLimit#n, @SyncOffset#n, @IsSyncComplete#n, @ResponseMessageJson#s, @AcUserID#s")
                    xSQLCmd.SetParameter("AcXilnexSyncStockLocationPriceDID", xDR.Item("AcXilnexSyncStockLocationPriceDID").ToString, True)
                    xSQLCmd.SetParameter("AcXilnexSyncStockLocationPriceMID", xDR.Item("AcXilnexSyncStockLocationPriceMID").ToString, True)
                    xSQLCmd.SetParameter("AcXilnexStoreID", xCurrMySmartXilnexStore.AcXilnexStoreID, True)
                    xSQLCmd.SetParameter("PageNumber", Convert.ToInt32(xDR.Item("PageNumber")))
                    xSQLCmd.SetParameter("SyncLimit", xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.Limit)
                    xSQLCmd.SetParameter("SyncOffset", xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.Offset)
                    xSQLCmd.SetParameter("IsSyncComplete", "Y", True)
                    ' On success this holds whatever message the API call left in xErrorMsg, which
                    ' is stored with the completed page.
                    xSQLCmd.SetParameter("ResponseMessageJson", xErrorMsg, True)
                    xSQLCmd.SetParameter("AcUserID", xAcUserID, True)
                    If xSmartXilnexDataManager.DoExecuteNonQuery(xSQLCmd.GenerateScript, xErrMsg) = False Then
                        Throw New Exception(xErrMsg)
                    End If
                Else
                    ' The response can be Nothing when the call failed before producing one. In
                    ' that case a plain "Failed" is shown instead of the response status. A
                    ' download failure does not throw, so the remaining pages still run.
                    If xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Response IsNot Nothing Then
                        lblProgress.Text = $"Failed to download location price from Xilnex...[Page {xCurrPageNumber}/{xTotalPage}]; Outlet: {xCurrOutletDesc}{vbNewLine}{xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Response.status}"
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()
                    Else
                        lblProgress.Text = $"Failed to download location price from Xilnex...[Page {xCurrPageNumber}/{xTotalPage}]; Outlet: {xCurrOutletDesc}{vbNewLine}Failed"
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()
                    End If

                    'Mark current task not completed
                    xSQLCmd = New SymeTra("EXEC pfAcXilnexSyncStockLocationPriceDAddNewUpdateExists @AcXilnexSyncStockLocationPriceDID#s, @AcXilnexSyncStockLocationPriceMID#s, @AcXilnexStoreID#s, @PageNumber#n, @SyncLimit#n, @SyncOffset#n, @IsSyncComplete#n, @ResponseMessageJson#s, @AcUserID#s")
                    xSQLCmd.SetParameter("AcXilnexSyncStockLocationPriceDID", xDR.Item("AcXilnexSyncStockLocationPriceDID").ToString, True)
                    xSQLCmd.SetParameter("AcXilnexSyncStockLocationPriceMID", xDR.Item("AcXilnexSyncStockLocationPriceMID").ToString, True)
                    xSQLCmd.SetParameter("AcXilnexStoreID", xCurrMySmartXilnexStore.AcXilnexStoreID, True)
                    xSQLCmd.SetParameter("PageNumber", Convert.ToInt32(xDR.Item("PageNumber")))
                    xSQLCmd.SetParameter("SyncLimit", xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.Limit)
                    xSQLCmd.SetParameter("SyncOffset", xSmartXilnexStore_LocationPriceAPI_GetByOutletName_Params.Offset)
                    xSQLCmd.SetParameter("IsSyncComplete", "N", True)
                    xSQLCmd.SetParameter("ResponseMessageJson", xErrorMsg, True)
                    xSQLCmd.SetParameter("AcUserID", xAcUserID, True)
                    If xSmartXilnexDataManager.DoExecuteNonQuery(xSQLCmd.GenerateScript, xErrMsg) = False Then
                        Throw New Exception(xErrMsg)
                    End If
                End If
            Next

            'Update Master status
            lblProgress.Text = "Updating master task status..."
            DoAddLog(lblProgress.Text)
            Application.DoEvents()
            ' Same status procedure as at the start. It now runs after this run's pages have been
            ' flagged, so masters whose pages all succeeded can be closed.
            xSQLCmd = New SymeTra("EXEC pfAcXilnexSyncStockLocationPriceM_UpdateStatus @AcUserID#s")
            xSQLCmd.SetParameter("AcUserID", xAcUserID, True)
            If xSmartXilnexDataManager.DoExecuteNonQuery(xSQLCmd.GenerateScript, xErrMsg) = False Then
                Throw New Exception(xErrMsg)
            End If

            'Start import to Master data
            lblProgress.Text = $"Applying new and changes of stock: {xTotalRec.ToString("n0")}"
            DoAddLog(lblProgress.Text)
            Application.DoEvents()
            Dim xErrMessage As String = String.Empty
            ' Applies the staged location prices to the master stock data. This runs even if some
            ' pages failed to download, so only the pages already staged are applied.
            If xSmartXilnexDataManager.DoSaveToDatabase_Apply_XilnexStock(xErrMessage) = False Then
                Throw New Exception(xErrMessage)
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception
            ' Any thrown error skips the remaining pages, the final status update and the apply
            ' step. Page batches already committed stay in place, and their detail rows keep
            ' whatever flag they had, so a later run resumes from the pending pages.
            AddToTaskLog(xBatchID, xProcessCount, xTotalRec, xTotalRec, 0, ex.Message)

            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

End Class

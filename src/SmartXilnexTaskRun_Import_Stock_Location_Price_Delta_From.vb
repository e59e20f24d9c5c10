' Downloads location price changes from the remote sync API page by page and writes them to the
' local stock location table. It keeps an audit trail for the run: one header row per run and one
' detail row per page. DoSyncData first writes the header. It then loops: it requests up to 400
' records from the stored timestamp, sends that page's deletes and upserts as one transaction
' script, refreshes the header, adds a detail row, and only then advances the stored timestamp.
' After the loop, the imported rows are applied to stock if any records were seen. Errors inside
' the loop are recorded on the header and in SyncErrorLog instead of being rethrown.
Imports ValbeRo.SmartXilnexDataManager
Imports ValbeRo.SmartXilnexManager

''' <summary>
''' Only DoSyncData adds behaviour here. RunProcess passes straight through to the base class, and
''' the constructor only sets the task ID.
''' </summary>
Public Class SmartXilnexTaskRun_Import_Stock_Location_Price_Delta_From
    Inherits SmartXilnexTaskBase

    Private myConnection As New SqlClient.SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Sub New()
        AcXilnexTaskMID = SmartXilnexTaskEnum.XILNEX_IMPORT_STOCK_LOCATION_PRICE_DELTA_FROM
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base work runs first, before the header row for this run is created.
        MyBase.DoSyncData()


        ' This millisecond-precision timestamp is also the batch ID (curBatchID). It keys the
        ' header row, links every detail row to it, and appears in every progress message.
        Dim batchDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' The counter advances once per request, including failed or empty ones. It is stored as
        ' each detail row's PageNumber and as the header's SyncTotalPage.
        Dim curPageNumber As Integer = 0

        Dim xilnexStore = MySmartXilnexStore
        Dim xilnexManager As New SmartXilnexManager(xilnexStore)
        ' This is the page size sent to the API and recorded as SyncLimit. A short page does not
        ' end the loop. Example: if the API returns 400, 400, 150 and then 0 records, the run
        ' makes four requests and ends with curPageNumber 4 and curTotalRecords 950.
        Dim limit As Integer = 400

        ' One params object is reused for every page, and only Limit and StartTimeStamp are set
        ' before each request.
        Dim curParams As New SmartXilnexStore_SyncAPI_SyncLocationPrices_Params
        Dim curResponse As SmartXilnexStore_SyncAPI_SyncLocationPrices_Response = Nothing
        Dim json As String = String.Empty

        Dim curBatchID As String = batchDateTime
        Dim curAcCompanyID As String = AcCompanyID
        ' This fixed user ID is written as AcUserID on every header, detail and stock statement in
        ' the run.
        Dim curAcUserID As String = "PROCESS MANAGER"

        ' All SQL below goes through this data manager, which reports failure by returning False
        ' and filling errMsg. Every call site turns that into an exception.
        Dim xilnexDM As New SmartXilnexDataManager(myDBConnection.DBConnectionString)
        Dim errMsg As String = String.Empty

        lblProgress.Text = String.Format("Generating download process header: {0}...", batchDateTime)
        DoAddLog(lblProgress.Text)
        ' DoEvents lets the form process pending messages so the label and progress bar repaint
        ' during this long-running method.
        System.Windows.Forms.Application.DoEvents()

        ' These are the run-level start and end times for the header. The end time moves forward
        ' after each committed page and again in the Catch block.
        Dim curSyncStartDate As DateTime = Now
        Dim curSyncEndDate As DateTime = Now

        ' Two statement builders are reused for the whole run. The first is keyed by the batch ID
        ' and carries running totals. The second gets a fresh GUID and the page number each time.
        ' SetParameter fills each placeholder, and GenerateScript renders the text that
        ' DoExecuteNonQuery runs.
        Dim psyncUpdateAcXilnexSyncStockLocationPriceDeltaM As SymeTra = New SymeTra("EXEC pfAcXilnexSyncStockLocationPriceDeltaMAddNewUpdateExists @AcXilnexSyncStockLocationPriceDeltaMID#s, @AcXilnexStoreID#s, @SyncStartDate#t, @SyncEndDate#t, @SyncLimit#n, @SyncLastTimestamp#s, @SyncTotalSize#n, @SyncTotalPage#n, @SyncTotalDeleted#n, @SyncTotalNonDeleted#n, @IsSyncComplete#s, @IsPosted#s, @IsError#s, @ResponseMessageJson#s, @ResponseLastTimestamp#s, @ResponseRecords#n, @ResponseRecordsDeleted#n, @ResponseRecordsNonDeleted#n, @AcUserID#s")
        Dim psyncUpdateAcXilnexSyncStockLocationPriceDeltaD As SymeTra = New SymeTra("EXEC pfAcXilnexSyncStockLocationPriceDeltaDAddNewUpdateExists @AcXilnexSyncStockLocationPriceDeltaDID#s, @AcXilnexSyncStockLocationPriceDeltaMID#s, @AcXilnexStoreID#s, @PageNumber#n, @SyncStartDate#t, @SyncEndDate#t, @SyncLimit#n, @SyncLastTimestamp#s, @IsSyncComplete#n, @IsPosted#s, @IsError#s, @ResponseMessageJson#s, @ResponseLastTimestamp#s, @ResponseRecords#n, @ResponseRecordsDeleted#n, @ResponseRecordsNonDeleted#n, @AcUserID#s")

        ' The initial header has zero totals, IsSyncComplete "N", and SyncLastTimestamp from the
        ' stored cursor. It stays that way unless a page succeeds or the Catch block records an
        ' error.
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("AcXilnexSyncStockLocationPriceDeltaMID", curBatchID, True)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("AcXilnexStoreID", xilnexStore.AcXilnexStoreID, True)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncStartDate", curSyncStartDate)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncEndDate", curSyncEndDate)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncLimit", limit)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncLastTimestamp", GetLastSyncTimestampByType(), True)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalSize", 0)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalPage", 0)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalDeleted", 0)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalNonDeleted", 0)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("IsSyncComplete", "N", True)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("IsPosted", "N", True)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("IsError", "N", True)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseMessageJson", "", True)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseLastTimestamp", "", True)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseRecords", 0)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseRecordsDeleted", 0)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseRecordsNonDeleted", 0)
        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("AcUserID", curAcUserID, True)

        ' This write sits outside the Try, so if it fails the exception reaches the caller and no
        ' page is requested.
        If xilnexDM.DoExecuteNonQuery(psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.GenerateScript(False), errMsg) = False Then
            Throw New Exception(errMsg)
        Else

            ' These run totals are declared outside the Try so the Catch block can still write
            ' them to the header.
            Dim curTotalRecords As Integer = 0
            Dim curTotalRecordsDeleted As Integer = 0
            Dim curTotalRecordNonDeleted As Integer = 0
            Try
                Dim curPageRecords As Integer = 0
                Dim curPageRecordsDeleted As Integer = 0
                Dim curPageRecordsNonDeleted As Integer = 0
                ' curRecordCount holds the current page's size and decides whether the loop
                ' continues.
                Dim curRecordCount As Integer = 0

                Dim needLoop As Boolean = True
                Do While needLoop = True

                    ' Pages are numbered from 1 because the counter is incremented before the
                    ' request.
                    curPageNumber = curPageNumber + 1
                    ' Page counters are reset here, but curPageRecords is not. It changes only
                    ' when a download succeeds.
                    curPageRecordsDeleted = 0
                    curPageRecordsNonDeleted = 0
                    curRecordCount = 0
                    ' Clearing these before each request means the previous page's response and
                    ' json are not reused in the failure log if the call does not set them.
                    curResponse = Nothing
                    json = String.Empty
                    curParams.Limit = limit
                    ' The start timestamp is read from storage on every pass rather than kept in a
                    ' variable. It moves only when SetLastSyncTimestampByType runs at the end of a
                    ' fully recorded page, so each request continues from the previous page's
                    ' lastTimestamp.
                    curParams.StartTimeStamp = GetLastSyncTimestampByType()
                    lblProgress.Text = String.Format("Downloading records: Batch ID: {0}; Page: {1}", batchDateTime, curPageNumber)
                    DoAddLog(lblProgress.Text)
                    System.Windows.Forms.Application.DoEvents()

                    Dim curPageSyncStartDate As DateTime = Now
                    Dim curPageSyncEndDate As DateTime = Now

                    ' On success, curResponse and json are filled in. On failure, the Else branch
                    ' logs json and records an error detail row.
                    If xilnexManager.DoSyncAPI_SyncLocationPrices_ByStartTimestampAndLimit(curParams, curResponse, json) = True Then

                        ' AddToTaskLog receives the page count twice, then zero and the raw json,
                        ' before any database work for the page.
                        AddToTaskLog(batchDateTime, curPageNumber, curResponse.data.locationPrices.Count, curResponse.data.locationPrices.Count, 0, json)
                        Dim index As Integer = 0
                        Dim realIndex As Integer = 0
                        curRecordCount = curResponse.data.locationPrices.Count
                        curPageRecords = curRecordCount

                        curTotalRecords += curRecordCount

                        ' The bar is sized to this page and reset, then advanced once per item so
                        ' it reaches its maximum when the item loop ends.
                        pbarMaster.Properties.Maximum = curRecordCount
                        pbarMaster.Position = 0
                        lblProgress.Text = String.Format("Processing records: {0} of {1} Batch ID: {2}; Page: {3}", realIndex.ToString("n0"), curRecordCount.ToString("n0"), batchDateTime, curPageNumber)
                        System.Windows.Forms.Application.DoEvents()

                        ' This first header refresh for the page happens before its items are
                        ' written. SyncTotalSize already includes this page, but the deleted and
                        ' non-deleted totals do not yet. IsSyncComplete is already "Y". The
                        ' refresh after the commit brings the counts up to date.
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("AcXilnexSyncStockLocationPriceDeltaMID", curBatchID, True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("AcXilnexStoreID", xilnexStore.AcXilnexStoreID, True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncStartDate", curSyncStartDate)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncEndDate", curSyncEndDate)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncLimit", limit)
                        ' SyncLastTimestamp records where this page started. Where it ended is
                        ' stored as ResponseLastTimestamp.
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncLastTimestamp", curParams.StartTimeStamp, True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalSize", curTotalRecords)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalPage", curPageNumber)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalDeleted", curTotalRecordsDeleted)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalNonDeleted", curTotalRecordNonDeleted)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("IsSyncComplete", "Y", True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("IsPosted", "N", True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("IsError", "N", True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseMessageJson", json, True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseLastTimestamp", curResponse.data.lastTimestamp, True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseRecords", curPageRecords)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseRecordsDeleted", curPageRecordsDeleted)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseRecordsNonDeleted", curPageRecordsNonDeleted)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("AcUserID", curAcUserID, True)
                        If xilnexDM.DoExecuteNonQuery(psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.GenerateScript(False), errMsg) = False Then
                            Throw New Exception(errMsg)
                        Else

                            ' Both builders are created once per page and reused for each item,
                            ' and the delete keys only on the record id. Each statement's text is
                            ' appended right after its parameters are set, because the next item
                            ' overwrites them.
                            Dim ptransDelete_AcXilnexStockLocation As New SymeTra("DELETE AcXilnexStockLocation WHERE AcXilnexStockLocationID = @AcXilnexStockLocationID#l ")
                            Dim ptransMerge_AcXilnexStockLocation As New SymeTra("EXEC pfAcXilnexStockLocationAddNewUpdateExists @AcXilnexStockLocationID#s, @AcXilnexOutletID#s, @AcXilnexOutletDesc#s, @AcXilnexItemID#s, @XilnexManufacturerPrice#n, @XilnexSalePrice#n, @XilnexEmployeePrice#n, @XilnexWholeSalePrice#n, @XilnexCustomPrice#n, @XilnexWebPrice#n, @XilnexWebDealerPrice#n, @XilnexCost#n, @XilnexMarkDownCount#n, @XilnexMinimumProfitMargin#n, @AcUserID#s")

                            Dim ptrans As New System.Text.StringBuilder
                            ' The page's statements are wrapped in one BEGIN TRAN/COMMIT script
                            ' and sent in a single call, rather than as one call per row.
                            ptrans.AppendLine("BEGIN TRAN")

                            For Each item In curResponse.data.locationPrices
                                realIndex = realIndex + 1
                                lblProgress.Text = String.Format("Processing records: {0} of {1} Batch ID: {2}; Page: {3}", realIndex.ToString("n0"), curRecordCount.ToString("n0"), batchDateTime, curPageNumber)
                                pbarMaster.Position += 1
                                System.Windows.Forms.Application.DoEvents()
                                ' Only the exact string "true" marks a deletion, and any other
                                ' value goes to the upsert branch. Example: a 400-record page with
                                ' 30 items marked "true" produces 30 deletes and 370 upserts, and
                                ' the page counters end at 30 and 370.
                                If item.deleted = "true" Then
                                    curPageRecordsDeleted = curPageRecordsDeleted + 1
                                    curTotalRecordsDeleted = curTotalRecordsDeleted + 1
                                    ptransDelete_AcXilnexStockLocation.SetParameter("AcXilnexStockLocationID", item.id)
                                    ptrans.AppendLine(ptransDelete_AcXilnexStockLocation.GenerateScript(False))
                                Else
                                    index = index + 1
                                    curPageRecordsNonDeleted = curPageRecordsNonDeleted + 1
                                    curTotalRecordNonDeleted = curTotalRecordNonDeleted + 1
                                    With ptransMerge_AcXilnexStockLocation
                                        .SetParameter("AcXilnexStockLocationID", item.id)
                                        .SetParameter("AcXilnexOutletID", item.outletId, True)
                                        ' A missing outlet description is stored as an empty
                                        ' string instead of being passed as Nothing.
                                        If item.outlet IsNot Nothing Then
                                            .SetParameter("AcXilnexOutletDesc", item.outlet, True)
                                        Else
                                            .SetParameter("AcXilnexOutletDesc", String.Empty, True)
                                        End If
                                        .SetParameter("AcXilnexItemID", item.itemId)
                                        ' The eight price fields come from the nested priceScheme
                                        ' object, while markDownCount and minimumProfitMargin come
                                        ' from the item itself.
                                        .SetParameter("XilnexManufacturerPrice", item.priceScheme.manufacturerPrice)
                                        .SetParameter("XilnexSalePrice", item.priceScheme.salePrice)
                                        .SetParameter("XilnexEmployeePrice", item.priceScheme.employeePrice)
                                        .SetParameter("XilnexWholeSalePrice", item.priceScheme.wholesalePrice)
                                        .SetParameter("XilnexCustomPrice", item.priceScheme.customPrice)
                                        .SetParameter("XilnexWebPrice", item.priceScheme.webPrice)
                                        .SetParameter("XilnexWebDealerPrice", item.priceScheme.webDealerPrice)
                                        .SetParameter("XilnexCost", item.priceScheme.cost)
                                        .SetParameter("XilnexMarkDownCount", item.markDownCount)
                                        .SetParameter("XilnexMinimumProfitMargin", item.minimumProfitMargin)
                                        .SetParameter("AcUserID", curAcUserID, True)
                                    End With

                                    ptrans.AppendLine(ptransMerge_AcXilnexStockLocation.GenerateScript(False))

                                End If
                            Next
                            ' For a zero-record page the script is just BEGIN TRAN and COMMIT. It
                            ' is still executed, so the empty final page also gets header and
                            ' detail writes.
                            ptrans.AppendLine("COMMIT")
                            lblProgress.Text = String.Format("Total records to be saved to database (AcXilnexStockLocation): {0} Deleted: {1} Non-Deleted: {2} Batch ID: {3}; Page: {4}", curRecordCount.ToString("n0"), curPageRecordsDeleted.ToString("n0"), curPageRecordsNonDeleted.ToString("n0"), batchDateTime, curPageNumber)
                            DoAddLog(lblProgress.Text)
                            System.Windows.Forms.Application.DoEvents()

                            Dim ptransCommit As SymeTra = New SymeTra(ptrans.ToString())
                            ' If the script fails, the exception skips the header refresh, the
                            ' detail row and the timestamp update. The stored timestamp stays at
                            ' this page's start for the next run.
                            If xilnexDM.DoExecuteNonQuery(ptransCommit.GenerateScript(False), errMsg) = False Then
                                Throw New Exception(errMsg)
                            End If


                            ' The run end time now reflects the last committed page.
                            curSyncEndDate = Now

                            ' This second header refresh uses the same batch ID. It now carries
                            ' this page's deleted and non-deleted counts, the updated run totals,
                            ' and this page's json and lastTimestamp.
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("AcXilnexSyncStockLocationPriceDeltaMID", curBatchID, True)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("AcXilnexStoreID", xilnexStore.AcXilnexStoreID, True)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncStartDate", curSyncStartDate)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncEndDate", curSyncEndDate)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncLimit", limit)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncLastTimestamp", curParams.StartTimeStamp, True)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalSize", curTotalRecords)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalPage", curPageNumber)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalDeleted", curTotalRecordsDeleted)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalNonDeleted", curTotalRecordNonDeleted)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("IsSyncComplete", "Y", True)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("IsPosted", "N", True)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("IsError", "N", True)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseMessageJson", json, True)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseLastTimestamp", curResponse.data.lastTimestamp, True)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseRecords", curPageRecords)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseRecordsDeleted", curPageRecordsDeleted)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseRecordsNonDeleted", curPageRecordsNonDeleted)
                            psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("AcUserID", curAcUserID, True)
                            If xilnexDM.DoExecuteNonQuery(psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.GenerateScript(False), errMsg) = False Then
                                Throw New Exception(errMsg)
                            Else
                                ' The page end time is taken after the stock commit and header
                                ' write, so the detail row's time span covers the download, the
                                ' stock SQL and the header update.
                                curPageSyncEndDate = Now

                                ' A new GUID gives each detail row its own ID, and the batch ID
                                ' ties it to the header. A successful page is stored with IsPosted
                                ' "Y" and IsError "N".
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("AcXilnexSyncStockLocationPriceDeltaDID", Guid.NewGuid.ToString(), True)
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("AcXilnexSyncStockLocationPriceDeltaMID", curBatchID, True)

                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("AcXilnexStoreID", xilnexStore.AcXilnexStoreID, True)
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("PageNumber", curPageNumber)
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("SyncStartDate", curPageSyncStartDate)
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("SyncEndDate", curPageSyncEndDate)
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("SyncLimit", curParams.Limit)
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("SyncLastTimestamp", curParams.StartTimeStamp, True)
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("IsSyncComplete", "Y", True)
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("IsPosted", "Y", True)
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("IsError", "N", True)
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("ResponseMessageJson", json, True)
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("ResponseLastTimestamp", curResponse.data.lastTimestamp, True)
                                ' Each item goes to exactly one branch, so the deleted and
                                ' non-deleted counts written here always add up to
                                ' ResponseRecords.
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("ResponseRecords", curRecordCount)
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("ResponseRecordsDeleted", curPageRecordsDeleted)
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("ResponseRecordsNonDeleted", curPageRecordsNonDeleted)
                                psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("AcUserID", curAcUserID, True)
                                If xilnexDM.DoExecuteNonQuery(psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.GenerateScript(False), errMsg) = False Then
                                    Throw New Exception(errMsg)
                                Else


                                    ' The cursor advances last, only after the stock script,
                                    ' header and detail writes all succeeded. Example: a page
                                    ' requested from timestamp T1 that returns lastTimestamp T2
                                    ' makes the next pass request from T2.
                                    SetLastSyncTimestampByType(curResponse.data.lastTimestamp)
                                End If
                            End If

                        End If

                    Else
                        ' Both branches log the same message with whatever json holds after the
                        ' failed call.
                        If curResponse IsNot Nothing Then
                            lblProgress.Text = String.Format("Failed to download location price records: Batch ID: {0}; Page: {1}{2}{3}", batchDateTime, curPageNumber, vbCrLf, json)
                            DoAddLog(lblProgress.Text)
                            System.Windows.Forms.Application.DoEvents()
                        Else
                            lblProgress.Text = String.Format("Failed to download location price records: Batch ID: {0}; Page: {1}{2}{3}", batchDateTime, curPageNumber, vbCrLf, json)
                            DoAddLog(lblProgress.Text)
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        ' A failed page still gets a detail row, with IsError "Y", zero counts and
                        ' an empty ResponseLastTimestamp. The stored timestamp is not advanced.
                        curPageSyncEndDate = Now

                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("AcXilnexSyncStockLocationPriceDeltaDID", Guid.NewGuid.ToString(), True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("AcXilnexSyncStockLocationPriceDeltaMID", curBatchID, True)

                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("AcXilnexStoreID", xilnexStore.AcXilnexStoreID, True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("PageNumber", curPageNumber)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("SyncStartDate", curPageSyncStartDate)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("SyncEndDate", curPageSyncEndDate)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("SyncLimit", curParams.Limit)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("SyncLastTimestamp", curParams.StartTimeStamp, True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("IsSyncComplete", "Y", True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("IsPosted", "Y", True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("IsError", "Y", True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("ResponseMessageJson", json, True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("ResponseLastTimestamp", String.Empty, True)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("ResponseRecords", 0)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("ResponseRecordsDeleted", 0)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("ResponseRecordsNonDeleted", 0)
                        psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.SetParameter("AcUserID", curAcUserID, True)
                        ' A failure to write this row throws into the Catch, which also marks the
                        ' header as errored.
                        If xilnexDM.DoExecuteNonQuery(psyncUpdateAcXilnexSyncStockLocationPriceDeltaD.GenerateScript(False), errMsg) = False Then
                            Throw New Exception(errMsg)
                        End If
                    End If

                    ' curRecordCount is reset at the top of each pass and set only after a
                    ' successful download, so the loop ends once a page fails or returns zero
                    ' records.
                    If curRecordCount > 0 Then
                        needLoop = True
                    Else
                        needLoop = False
                    End If

                Loop

                ' This is reached only when the loop ends without an exception.
                lblProgress.Text = String.Format("Applying new and changes of stock...")
                DoAddLog(lblProgress.Text)
                System.Windows.Forms.Application.DoEvents()

                ' The apply step runs once, after all pages, not per page. It is skipped when
                ' every successful page came back empty, for example a run whose first page has
                ' zero records.
                If curTotalRecordsDeleted > 0 Or curTotalRecordNonDeleted > 0 Then
                    ' this operation is to apply all imported data in this entire date range
                    Dim errMsgXilnexStock As String = String.Empty
                    ' A failure here also lands in the Catch, after the stock rows have already
                    ' been committed page by page.
                    If xilnexDM.DoSaveToDatabase_Apply_XilnexStock(errMsgXilnexStock) = False Then
                        Throw New Exception(errMsgXilnexStock)
                    End If
                End If

                ' The header keeps IsSyncComplete "Y" and IsPosted "N" from the last successful
                ' page's refresh, or the initial "N" values if no page succeeded. Nothing here
                ' marks it posted.
                lblProgress.Text = "Process completed."
                System.Windows.Forms.Application.DoEvents()

            Catch ex As Exception
                ' The exception is not rethrown, so the caller returns normally unless this header
                ' update also fails. Totals are those of the pages processed so far, and stock rows
                ' from pages committed before the failure stay in place, along with their advanced
                ' timestamps.
                curSyncEndDate = Now

                ' The header is rewritten with IsSyncComplete "N", IsError "Y", zero response
                ' counts and an empty ResponseLastTimestamp. curParams.StartTimeStamp is the start
                ' of the page being processed when the error occurred.
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("AcXilnexSyncStockLocationPriceDeltaMID", curBatchID, True)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("AcXilnexStoreID", xilnexStore.AcXilnexStoreID, True)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncStartDate", curSyncStartDate)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncEndDate", curSyncEndDate)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncLimit", limit)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncLastTimestamp", curParams.StartTimeStamp, True)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalSize", curTotalRecords)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalPage", curPageNumber)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalDeleted", curTotalRecordsDeleted)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("SyncTotalNonDeleted", curTotalRecordNonDeleted)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("IsSyncComplete", "N", True)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("IsPosted", "N", True)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("IsError", "Y", True)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseMessageJson", json, True)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseLastTimestamp", String.Empty, True)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseRecords", 0)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseRecordsDeleted", 0)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("ResponseRecordsNonDeleted", 0)
                psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.SetParameter("AcUserID", curAcUserID, True)
                ' If this header write fails, the new exception leaves the method and the original
                ' message never reaches SyncErrorLog.
                If xilnexDM.DoExecuteNonQuery(psyncUpdateAcXilnexSyncStockLocationPriceDeltaM.GenerateScript(False), errMsg) = False Then
                    Throw New Exception(errMsg)
                End If
                ' Only the message text is kept, and the caller sees no exception from the
                ' original failure.
                SyncErrorLog.AppendLine(ex.Message)
            End Try

        End If

    End Sub

End Class

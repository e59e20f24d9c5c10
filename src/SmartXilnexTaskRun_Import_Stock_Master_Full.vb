' Runs a full, resumable import of the item master from the Xilnex items API into staging tables,
' then applies the staged data. DoSyncData first has the database refresh header status. It then
' either resumes an unfinished header row in AcXilnexSyncStockM or counts the remote items and
' writes one header row plus one detail row per page of 1000 items. Each pending page is
' downloaded in page order, its items are written in one BEGIN TRAN/COMMIT batch, and the page is
' marked complete with its raw JSON; a failed call leaves the page pending. Afterwards the header
' status is refreshed again and DoSaveToDatabase_Apply_XilnexStock applies the staged rows.
Imports SmartAccLibrary
Imports SmartAccLibrary.SharedClass
Imports SmartAccLibrary.SharedClass_Xilnex

''' <summary>
''' All the work of this task is in DoSyncData. RunProcess adds nothing to the base, and the
''' constructor gives the instance its task ID.
''' </summary>
Public Class SmartXilnexTaskRun_Import_Stock_Master_Full
    Inherits SmartXilnexTaskBase

    Private myConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' Passes the trigger method straight to the base implementation and does no extra work of its
    ''' own.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Sets the inherited task ID to the full stock-master import value as soon as the object
        ' is built, before RunProcess can be called on it.
        AcXilnexTaskMID = SmartXilnexTaskBase.SmartXilnexTaskEnum.XILNEX_IMPORT_STOCK_MASTER_FULL
    End Sub

    ''' <summary>
    ''' Calls MyBase.DoSyncData first, then does everything inside one Try block in three steps:
    ''' refresh the header status, plan and download the pages, then refresh the status again and
    ''' apply. Progress goes to lblProgress, pbarMaster and DoAddLog. Application.DoEvents lets the
    ''' form repaint between the long synchronous calls.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' A millisecond timestamp is taken once and passed to every AddToTaskLog call. All log
        ' rows from this run therefore share the same start time, whether they come from a page or
        ' from the Catch.
        Dim TaskStartTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Nothing in this method changes this value, so the error log row written in the Catch
        ' always gets 0 as its cycle argument.
        Dim TaskProcessCycle As Integer = 0
        Dim p_MySmartXilnexStore As SmartXilnexStore = MySmartXilnexStore
        Dim p_SmartXilnexManager As New SmartXilnexManager(p_MySmartXilnexStore)

        'Xilnex's GetAllItems API Parameters
        Dim PageSize As Integer = 1000
        ' This parameter object is reused throughout. Its Limit of PageSize and Offset of 0 seed
        ' the header row, the planning loop moves Offset forward by Limit for each page, and the
        ' download loop overwrites both from each pending row before each call.
        Dim XilnexGetAllItemsParams As New SmartXilnexStore_ItemsAPI_GetAllItems_Params
        XilnexGetAllItemsParams.Limit = PageSize
        XilnexGetAllItemsParams.Offset = 0

        'Xilnex's GetAllItems API Response
        Dim XilnexGetAllItemsResponse As SmartXilnexStore_ItemsAPI_GetAllItems_Response = Nothing
        Dim XilnexGetAllItemsResponseJson As String = String.Empty

        ' ID of the header row for this run. It is either taken from an unfinished header or built
        ' new in step 2, and every detail row and the pending-page query are keyed on it.
        Dim AcXilnexSyncStockMID As String = String.Empty
        Dim AcCompanyID As String = Me.AcCompanyID
        ' A fixed user ID, written as AcUserID on every stored procedure call this task makes.
        Dim p_AcUserID As String = "PROCESS MANAGER"
        ' Counts only items saved by pages downloaded in this run. Pages finished by an earlier
        ' run are not included, so on a resume the apply message can show fewer than the remote
        ' total.
        Dim RecordsTotalCount As Integer = 0
        ' All database work goes through this manager. Each Do... call returns False and fills
        ' ErrorMessage rather than throwing, so every call below is followed by a check that
        ' throws the message into the Catch.
        Dim p_SmartXilnexDataManager As New SmartXilnexDataManager(myDBConnection.DBConnectionString)

        Dim ErrorMessage As String = String.Empty

        ' Any exception in this block ends the whole run in the Catch: a failed database call, a
        ' failed count call or a failed value conversion. The final status update and the apply
        ' step are then skipped, and pages already marked complete keep that status.
        Try
            '---------------------------------------
            '1. Update Master Task Status in case previously all detail tasks has been completed
            '---------------------------------------
            lblProgress.Text = "Update Master Task Status in case all detail tasks been completed previously..."
            DoAddLog(lblProgress.Text)

            ' This runs before the unfinished-header check below, so that check sees whatever
            ' status this procedure sets. It takes only the user ID, so the call is not tied to
            ' one header or one store.
            Dim UpdateMasterStatusCmd As New SymeTra("EXEC pfAcXilnexSyncStockM_UpdateStatus @AcUserID#s")
            UpdateMasterStatusCmd.SetParameter("AcUserID", p_AcUserID, True)
            If p_SmartXilnexDataManager.DoExecuteNonQuery(UpdateMasterStatusCmd.GenerateScript, ErrorMessage) = False Then Throw New Exception(ErrorMessage)

            '---------------------------------------
            '2. Download Item List from Xilnex and Store into Database
            '---------------------------------------
            Dim CheckMasterNotCompletedCmd As New SymeTra("SELECT TOP 1 AcXilnexSyncStockMID FROM AcXilnexSyncStockM WHERE IsSyncComplete = 'N'")
            ' An 'N' in IsSyncComplete marks a header still in progress. The query has no store
            ' filter, so whichever unfinished header comes back is the one resumed.
            Dim CheckMasterNotCompleted As DataTable = Nothing
            If p_SmartXilnexDataManager.DoDatatable(CheckMasterNotCompletedCmd.GenerateScript, CheckMasterNotCompleted, ErrorMessage) = False Then Throw New Exception(ErrorMessage)

            Dim gotPreviousUncompletedTrans As Boolean = False
            ' In the resume case the stored header ID is reused and planning is skipped. The
            ' detail rows, offsets and page count from the earlier run are then used exactly as
            ' they were written.
            If CheckMasterNotCompleted.Rows.Count > 0 Then
                gotPreviousUncompletedTrans = True
                AcXilnexSyncStockMID = CheckMasterNotCompleted.Rows.Item(0).Item("AcXilnexSyncStockMID").ToString
            Else
                gotPreviousUncompletedTrans = False
                ' A new ID is a second-resolution timestamp, a space, and the first eight
                ' characters of a fresh GUID. Two headers created in the same second therefore
                ' still get different IDs in practice.
                AcXilnexSyncStockMID = String.Format("{0} {1}", Now.ToString("yyyy-MM-dd HH:mm:ss"), Guid.NewGuid.ToString.Substring(0, 8))
            End If

            ' Planning happens only for a new header. On a resume the remote total is not read
            ' again, and the page count fixed by the earlier run stands.
            If gotPreviousUncompletedTrans = False Then 'Only count if previous process did not get completed        
                lblProgress.Text = "Identifying number of pages to be downloaded..."
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                '---------------------------------------
                '2.1 Generate detail pages to be downloaded
                '---------------------------------------
                Dim GetAllItemsCountParams As New SmartXilnexStore_ItemsAPI_GetAllItems_Params
                ' A limit of one keeps this call small. Only totalSize and nextRecordsUrl are read
                ' from its response; the returned item itself is not used.
                GetAllItemsCountParams.Limit = 1
                GetAllItemsCountParams.Offset = 0

                ' A False result means the count could not be read. The Else branch then throws,
                ' so no header row is written for the new ID and nothing is downloaded.
                If p_SmartXilnexManager.DoItemsAPI_GetAllItems_ByOffsetAndLimit(GetAllItemsCountParams, XilnexGetAllItemsResponse, XilnexGetAllItemsResponseJson) Then
                    Dim p_SyncTotalSize As Integer = XilnexGetAllItemsResponse.data.totalSize
                    ' Rewrites the next-page link from the one-item call so that both its limit
                    ' and its offset become PageSize, because {0} appears twice in the format.
                    ' With 1000, "limit=1&offset=1" becomes "limit=1000&offset=1000". A link
                    ' without that exact text is stored unchanged.
                    Dim p_SyncNextRecordsUrl As String = XilnexGetAllItemsResponse.data.nextRecordsUrl.Replace("limit=1&offset=1", String.Format("limit={0}&offset={0}", PageSize))
                    ' The / operator divides as Double, so Ceiling rounds a partial page up. For
                    ' example, 2500 items give 2.5 and then 3 pages, at offsets 0, 1000 and 2000.
                    ' A total of 0 gives 0 pages, so the header is written with no detail rows.
                    Dim p_SyncTotalPage As Integer = Math.Ceiling(p_SyncTotalSize / PageSize)
                    ' Here the bar counts planned pages. The download loop later resets Maximum
                    ' and Position from each pending row.
                    pbarMaster.Properties.Maximum = p_SyncTotalPage
                    pbarMaster.Position = 0
                    lblProgress.Text = String.Format("Total records to be downloaded: {0}; Records per page: {1}; Total pages: {2}", p_SyncTotalSize.ToString("n0"), PageSize.ToString("n0"), p_SyncTotalPage.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    lblProgress.Text = String.Format("Generating download process header: {0}...", AcXilnexSyncStockMID)
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    Dim p_SyncStartDate As Date = Now
                    Dim p_SyncEndDate As Date = New Date(3000, 1, 1)
                    ' Writes the header row with the first page's limit and offset (PageSize and 0
                    ' at this point), the total size, the rewritten link and the page count.
                    ' IsSyncComplete and IsPosted are both 'N', so the unfinished-header check
                    ' matches this row on a later run until its status changes.
                    Dim AddNewSyncMCmd As New SymeTra("EXEC pfAcXilnexSyncStockMAddNewUpdateExists @AcXilnexSyncStockMID#s, @AcXilnexStoreID#s, @SyncStartDate#t, @SyncEndDate#t, @SyncLimit#n, @SyncOffset#n, @SyncTotalSize#n, @SyncNextRecordsUrl#s, @SyncTotalPage#n, @IsSyncComplete#s, @IsPosted#s, @AcUserID#s")
                    AddNewSyncMCmd.SetParameter("AcXilnexSyncStockMID", AcXilnexSyncStockMID, True)
                    AddNewSyncMCmd.SetParameter("AcXilnexStoreID", p_MySmartXilnexStore.AcXilnexStoreID, True)
                    AddNewSyncMCmd.SetParameter("SyncStartDate", p_SyncStartDate)
                    AddNewSyncMCmd.SetParameter("SyncEndDate", p_SyncEndDate)
                    AddNewSyncMCmd.SetParameter("SyncLimit", XilnexGetAllItemsParams.Limit)
                    AddNewSyncMCmd.SetParameter("SyncOffset", XilnexGetAllItemsParams.Offset)
                    AddNewSyncMCmd.SetParameter("SyncTotalSize", p_SyncTotalSize)
                    AddNewSyncMCmd.SetParameter("SyncNextRecordsUrl", p_SyncNextRecordsUrl, True)
                    AddNewSyncMCmd.SetParameter("SyncTotalPage", p_SyncTotalPage)
                    AddNewSyncMCmd.SetParameter("IsSyncComplete", "N", True)
                    AddNewSyncMCmd.SetParameter("IsPosted", "N", True)
                    AddNewSyncMCmd.SetParameter("AcUserID", p_AcUserID, True)
                    ' The header is stored before any detail row, so each detail row written below
                    ' has its header ID in place.
                    If p_SmartXilnexDataManager.DoExecuteNonQuery(AddNewSyncMCmd.GenerateScript, ErrorMessage) = False Then Throw New Exception(ErrorMessage)

                    ' One detail row per page is written before any download starts, each marked
                    ' 'N' with an empty response. If the run stops partway through downloading,
                    ' the remaining pages are still recorded for the resume path.
                    For PageNo As Integer = 1 To p_SyncTotalPage
                        pbarMaster.Position += 1
                        lblProgress.Text = String.Format("Generating download process pagination: {0}/{1}...", PageNo.ToString, p_SyncTotalPage.ToString)
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        ' Each page gets a new GUID as its detail ID. The download loop reads this
                        ' ID back from the pending row and passes it again to update the same row.
                        Dim p_AcXilnexSyncStockDID As String = Guid.NewGuid.ToString
                        Dim AddNewSyncDCmd As New SymeTra("EXEC pfAcXilnexSyncStockDAddNewUpdateExists @AcXilnexSyncStockDID#s, @AcXilnexSyncStockMID#s, @AcXilnexStoreID#s, @PageNumber#n, @SyncLimit#n, @SyncOffset#n, @IsSyncComplete#n, @ResponseMessageJson#s, @AcUserID#s")
                        AddNewSyncDCmd.SetParameter("AcXilnexSyncStockDID", p_AcXilnexSyncStockDID, True)
                        AddNewSyncDCmd.SetParameter("AcXilnexSyncStockMID", AcXilnexSyncStockMID, True)
                        AddNewSyncDCmd.SetParameter("AcXilnexStoreID", p_MySmartXilnexStore.AcXilnexStoreID, True)
                        AddNewSyncDCmd.SetParameter("PageNumber", PageNo)
                        AddNewSyncDCmd.SetParameter("SyncLimit", XilnexGetAllItemsParams.Limit)
                        ' The offset written here is the running value. Page 1 gets 0, page 2 gets
                        ' 1000 and so on, because of the increment at the end of the loop.
                        AddNewSyncDCmd.SetParameter("SyncOffset", XilnexGetAllItemsParams.Offset)
                        AddNewSyncDCmd.SetParameter("IsSyncComplete", "N", True)
                        AddNewSyncDCmd.SetParameter("ResponseMessageJson", String.Empty, True)
                        AddNewSyncDCmd.SetParameter("AcUserID", p_AcUserID, True)
                        ' A failed insert throws and ends the run. The header and any detail rows
                        ' already written stay in place, and that header is then found as
                        ' unfinished on the next run.
                        If p_SmartXilnexDataManager.DoExecuteNonQuery(AddNewSyncDCmd.GenerateScript, ErrorMessage) = False Then Throw New Exception(ErrorMessage)

                        ' Moves to the next page's start. After the loop Offset equals the page
                        ' count times Limit, but the download loop reloads it from each row before
                        ' using it.
                        XilnexGetAllItemsParams.Offset += XilnexGetAllItemsParams.Limit
                    Next PageNo
                Else
                    ' Reached only when the count call returns False. The run stops before any
                    ' header is created.
                    Throw New Exception("Failed to identify number of pages to be downloaded from Xilnex.")
                End If
            End If

            '---------------------------------------
            '2.2 Download Items
            '---------------------------------------
            lblProgress.Text = "Getting download task to run..."
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            ' Returns the pending detail rows for this header and store; the procedure decides
            ' which pages count as pending. The loop reads AcXilnexSyncStockDID,
            ' AcXilnexSyncStockMID, PageNumber, SyncTotalPage, SyncLimit and SyncOffset from each
            ' row by name.
            Dim GetPendingSyncCmd As New SymeTra("EXEC pfAcXilnexSyncStockDGetPendingSyncPage @AcXilnexSyncStockMID#s, @AcXilnexStoreID#s")
            GetPendingSyncCmd.SetParameter("AcXilnexSyncStockMID", AcXilnexSyncStockMID, True)
            GetPendingSyncCmd.SetParameter("AcXilnexStoreID", p_MySmartXilnexStore.AcXilnexStoreID, True)

            Dim dtPendingTask As DataTable = Nothing
            If p_SmartXilnexDataManager.DoDatatable(GetPendingSyncCmd.GenerateScript, dtPendingTask, ErrorMessage) = False Then Throw New Exception(ErrorMessage)

            ' Select with an empty filter and PageNumber as the sort returns every row in
            ' ascending page order, whatever order the procedure used. A failed page does not stop
            ' the loop; it stays pending and the next page is tried.
            For Each pendingTask As DataRow In dtPendingTask.Select("", "PageNumber")
                Dim PageNo As Integer = Convert.ToInt32(pendingTask.Item("PageNumber"))
                Dim TotalPage As Integer = Convert.ToInt32(pendingTask.Item("SyncTotalPage"))
                ' Maximum and Position are reset from each row. On a resume the bar therefore
                ' shows the real page number, for example 4 of 10, not a count starting from zero.
                pbarMaster.Properties.Maximum = TotalPage
                pbarMaster.Position = PageNo
                lblProgress.Text = String.Format("Downloading items from Xilnex...[Page {0}/{1}]", PageNo, TotalPage)
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                '---------------------------------------
                '2.2.1 Download
                '---------------------------------------
                XilnexGetAllItemsParams.Limit = Convert.ToInt32(pendingTask.Item("SyncLimit"))
                ' Limit and Offset come from the stored row, not from PageSize. A resumed run
                ' therefore requests exactly the slices that were planned when the header was
                ' created.
                XilnexGetAllItemsParams.Offset = Convert.ToInt32(pendingTask.Item("SyncOffset"))

                ' Cleared before each call so that a failed call cannot carry the previous page's
                ' response or JSON into the failure message or the stored JSON.
                XilnexGetAllItemsResponse = Nothing
                XilnexGetAllItemsResponseJson = String.Empty

                ' On success the page is logged with its item count and raw JSON, and its items
                ' are saved in one batch. The detail row is marked 'Y' only after that batch has
                ' succeeded.
                If p_SmartXilnexManager.DoItemsAPI_GetAllItems_ByOffsetAndLimit(XilnexGetAllItemsParams, XilnexGetAllItemsResponse, XilnexGetAllItemsResponseJson) Then
                    'Success
                    AddToTaskLog(TaskStartTime, PageNo, XilnexGetAllItemsResponse.data.items.Count, XilnexGetAllItemsResponse.data.items.Count, 0, XilnexGetAllItemsResponseJson)
                    ' The same item count is used for the task log, this message and
                    ' RecordsTotalCount, so the three always agree for a page.
                    lblProgress.Text = String.Format("Total records to be saved to database (AcXilnexStockCompany): {0}", XilnexGetAllItemsResponse.data.items.Count.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()


                    '---------------------------------------
                    '2.2.2 Save to Database
                    '---------------------------------------
                    Dim sb As New System.Text.StringBuilder

                    ' Every item's procedure call is appended to one script between BEGIN TRAN and
                    ' COMMIT and sent in a single DoExecuteNonQuery call. A page with no items
                    ' yields just BEGIN TRAN and COMMIT.
                    sb.AppendLine("BEGIN TRAN")

                    ' Each item adds one EXEC line to the batch. The defaults set below change the
                    ' item objects themselves, not copies.
                    For Each Item As SmartXilnexStore_ItemsAPI_GetAllItems_Data_Item In XilnexGetAllItemsResponse.data.items
                        Dim AddNewUpdateCmd As New SymeTra("EXEC pfAcXilnexStockCompanyAddNewUpdateExists @AcXilnexItemID#s, @AcXilnexItemCode#s, @AcXilnexItemName#s, @AcXilnexStockTypeID#s, @AcXilnexItemModel#s, @AcXilnexItemDescription#s, @AcXilnexStockBrandID#s, @AcXilnexStockCategoryID#s, @XilnexDepartmentCode#s, @XilnexDepartmentName#s, @XilnexVendorCode#s, @XilnexActivePrice#s, @XilnexArticleNumber#s, @XilnexCost#n, @XilnexSuggestedPrice#n, @XilnexSalesPrice#n, @XilnexEmployeePrice#n, @XilnexWholeSalesPrice#n, @XilnexCustomPrice#n, @XilnexWebPrice#n, @XilnexWebDealerPrice#n, @XilnexUnitOfMeasurement#s, @XilnexAlternativeLookup#s, @XilnexAttribute#s, @XilnexSize#s, @XilnexImage#s, @XilnexStockType#s, @XilnexMatrixXGroup#s, @XilnexMatrixYGroup#s, @XilnexPromotionName#s, @XilnexCustomField1#s, @XilnexCustomField2#s, @XilnexCustomField3#s, @XilnexCustomField4#s, @XilnexCustomField5#s, @XilnexCustomField6#s, @XilnexCustomField7#s, @XilnexCustomField8#s, @XilnexCustomField9#s, @XilnexCustomField10#s, @XilnexCustomField11#s, @XilnexCustomField12#s, @XilnexCustomField13#s, @XilnexCustomField14#s, @XilnexCustomField15#s, @XilnexGSTRate#n, @XilnexCommission1#n, @XilnexCommission2#n, @XilnexCommissionRate1#n, @XilnexCommissionRate2#n, @XilnexCommission3#n, @XilnexCommission4#n, @XilnexAllowSellingWithoutStock#s, @XilnexParentItemID#s, @XilnexIsLocalPrice#s, @XilnexIsFOC#s, @XilnexIsOpenPrice#s, @XilnexIsDisable#s, @XilnexItemColor#s, @AcXilnexStockDivisionID#s, @XilnexGSTSupplyCode#s, @XilnexGSTPurchaseCode#s, @XilnexWeight#n, @XilnexHeight#n, @XilnexLength#n, @XilnexWidth#n, @XilnexMatrixID#s, @XilnexMatrixCode#s, @XilnexSellingPrice#n, @XilnexIsIgnoreDiscount#s, @XilnexTarrifCode#s, @XilnexTarrifDescription#s, @XilnexUOMFactor#n, @XilnexPurchaseUnavailableRemark#s, @XilnexReoderPoint#n, @XilnexGoGlobal#s, @XilnexIsBranchAssortment#s, @XilnexIsReturnable#s, @XilnexExpiryCalculation#s, @XilnexDaysBeforeExpiry#s, @XilnexDaysInShelfLife#s, @XilnexExcludeServiceCharge#s, @XilnexBatchControl#s, @XilnexDefaultWarrantyMonth#n, @XilnexWarrantyGroup#s, @XilnexWarrantySerialNoPrefix#s, @XilnexMaximumWarrantyMonth#n, @AcUserID#s")
                        With AddNewUpdateCmd
                            ' Missing text fields are turned into empty strings before they are
                            ' passed on, and missing true/false fields into "false". Only the
                            ' fields listed here are covered; itemCode is not.
                            If Item.itemName Is Nothing Then Item.itemName = String.Empty
                            If Item.itemType Is Nothing Then Item.itemType = String.Empty
                            If Item.itemModel Is Nothing Then Item.itemModel = String.Empty
                            If Item.description Is Nothing Then Item.description = String.Empty
                            If Item.brand Is Nothing Then Item.brand = String.Empty
                            If Item.category Is Nothing Then Item.category = String.Empty
                            If Item.departmentCode Is Nothing Then Item.departmentCode = String.Empty
                            If Item.departmentName Is Nothing Then Item.departmentName = String.Empty
                            If Item.vendorCode Is Nothing Then Item.vendorCode = String.Empty
                            If Item.activePrice Is Nothing Then Item.activePrice = String.Empty
                            If Item.articleNumber Is Nothing Then Item.articleNumber = String.Empty
                            If Item.unitOfMeasurement Is Nothing Then Item.unitOfMeasurement = String.Empty
                            If Item.alternateLookup Is Nothing Then Item.alternateLookup = String.Empty
                            If Item.attribute Is Nothing Then Item.attribute = String.Empty
                            If Item.size Is Nothing Then Item.size = String.Empty
                            If Item.image Is Nothing Then Item.image = String.Empty
                            If Item.stockType Is Nothing Then Item.stockType = String.Empty
                            If Item.matrixXGroup Is Nothing Then Item.matrixXGroup = String.Empty
                            If Item.matrixYGroup Is Nothing Then Item.matrixYGroup = String.Empty
                            If Item.groupName Is Nothing Then Item.groupName = String.Empty
                            If Item.discountRate Is Nothing Then Item.discountRate = String.Empty
                            If Item.promotionGroup Is Nothing Then Item.promotionGroup = String.Empty
                            If Item.promotionName Is Nothing Then Item.promotionName = String.Empty
                            If Item.customField1 Is Nothing Then Item.customField1 = String.Empty
                            If Item.customField2 Is Nothing Then Item.customField2 = String.Empty
                            If Item.customField3 Is Nothing Then Item.customField3 = String.Empty
                            If Item.customField4 Is Nothing Then Item.customField4 = String.Empty
                            If Item.customField5 Is Nothing Then Item.customField5 = String.Empty
                            If Item.customField6 Is Nothing Then Item.customField6 = String.Empty
                            If Item.customField7 Is Nothing Then Item.customField7 = String.Empty
                            If Item.customField8 Is Nothing Then Item.customField8 = String.Empty
                            If Item.customField9 Is Nothing Then Item.customField9 = String.Empty
                            If Item.customField10 Is Nothing Then Item.customField10 = String.Empty
                            If Item.customField11 Is Nothing Then Item.customField11 = String.Empty
                            If Item.customField12 Is Nothing Then Item.customField12 = String.Empty
                            If Item.customField13 Is Nothing Then Item.customField13 = String.Empty
                            If Item.customField14 Is Nothing Then Item.customField14 = String.Empty
                            If Item.customField15 Is Nothing Then Item.customField15 = String.Empty
                            If Item.parentItemId Is Nothing Then Item.parentItemId = String.Empty
                            If Item.itemColor Is Nothing Then Item.itemColor = String.Empty
                            If Item.division Is Nothing Then Item.division = String.Empty
                            If Item.gstSupplyCode Is Nothing Then Item.gstSupplyCode = String.Empty
                            If Item.gstPurchaseCode Is Nothing Then Item.gstPurchaseCode = String.Empty
                            If Item.matrixId Is Nothing Then Item.matrixId = String.Empty
                            If Item.matrixCode Is Nothing Then Item.matrixCode = String.Empty
                            If Item.tariffCode Is Nothing Then Item.tariffCode = String.Empty
                            If Item.tariffDescription Is Nothing Then Item.tariffDescription = String.Empty
                            If Item.purchaseUnavailableRemark Is Nothing Then Item.purchaseUnavailableRemark = String.Empty
                            If Item.expiryCalculation Is Nothing Then Item.expiryCalculation = String.Empty
                            If Item.daysBeforeExpiry Is Nothing Then Item.daysBeforeExpiry = String.Empty
                            If Item.daysInShelfLife Is Nothing Then Item.daysInShelfLife = String.Empty
                            If Item.warrantyGroup Is Nothing Then Item.warrantyGroup = String.Empty
                            If Item.warrantySerialNoPrefix Is Nothing Then Item.warrantySerialNoPrefix = String.Empty
                            If Item.allowSellingWithoutStock Is Nothing Then Item.allowSellingWithoutStock = "false"
                            If Item.isLocalPrice Is Nothing Then Item.isLocalPrice = "false"
                            If Item.isFoc Is Nothing Then Item.isFoc = "false"
                            If Item.isOpenPrice Is Nothing Then Item.isOpenPrice = "false"
                            If Item.isDisable Is Nothing Then Item.isDisable = "false"
                            If Item.isIgnoreDiscount Is Nothing Then Item.isIgnoreDiscount = "false"
                            If Item.goGlobal Is Nothing Then Item.goGlobal = "false"
                            If Item.isBranchAssortment Is Nothing Then Item.isBranchAssortment = "false"
                            If Item.isReturnable Is Nothing Then Item.isReturnable = "false"
                            If Item.excludeServiceCharge Is Nothing Then Item.excludeServiceCharge = "false"
                            If Item.batchControl Is Nothing Then Item.batchControl = "false"

                            .SetParameter("AcXilnexItemID", Item.id)
                            .SetParameter("AcXilnexItemCode", Item.itemCode, True)
                            .SetParameter("AcXilnexItemName", Item.itemName, True)
                            ' stockType is sent twice: as AcXilnexStockTypeID here and as
                            ' XilnexStockType further down.
                            .SetParameter("AcXilnexStockTypeID", Item.stockType, True)
                            .SetParameter("AcXilnexItemModel", Item.itemModel, True)
                            .SetParameter("AcXilnexItemDescription", Item.description, True)
                            .SetParameter("AcXilnexStockBrandID", Item.brand, True)
                            .SetParameter("AcXilnexStockCategoryID", Item.category, True)
                            .SetParameter("XilnexDepartmentCode", Item.departmentCode, True)
                            .SetParameter("XilnexDepartmentName", Item.departmentName, True)
                            .SetParameter("XilnexVendorCode", Item.vendorCode, True)
                            .SetParameter("XilnexActivePrice", Item.activePrice, True)
                            .SetParameter("XilnexArticleNumber", Item.articleNumber, True)
                            ' Numeric fields are passed through Convert.ToDecimal as received. A
                            ' value it cannot convert throws, which ends the whole run in the
                            ' Catch instead of skipping the item, and leaves the page pending.
                            .SetParameter("XilnexCost", Convert.ToDecimal(Item.cost))
                            .SetParameter("XilnexSuggestedPrice", Convert.ToDecimal(Item.suggestedPrice))
                            .SetParameter("XilnexSalesPrice", Convert.ToDecimal(Item.salesPrice))
                            .SetParameter("XilnexEmployeePrice", Convert.ToDecimal(Item.employeePrice))
                            .SetParameter("XilnexWholeSalesPrice", Convert.ToDecimal(Item.wholesalesPrice))
                            .SetParameter("XilnexCustomPrice", Convert.ToDecimal(Item.customPrice))
                            .SetParameter("XilnexWebPrice", Convert.ToDecimal(Item.webPrice))
                            .SetParameter("XilnexWebDealerPrice", Convert.ToDecimal(Item.webDealerPrice))
                            .SetParameter("XilnexUnitOfMeasurement", Item.unitOfMeasurement, True)
                            .SetParameter("XilnexAlternativeLookup", Item.alternateLookup, True)
                            .SetParameter("XilnexAttribute", Item.attribute, True)
                            .SetParameter("XilnexSize", Item.size, True)
                            .SetParameter("XilnexImage", Item.image, True)
                            .SetParameter("XilnexStockType", Item.stockType, True)
                            .SetParameter("XilnexMatrixXGroup", Item.matrixXGroup, True)
                            .SetParameter("XilnexMatrixYGroup", Item.matrixYGroup, True)
                            .SetParameter("XilnexPromotionName", Item.promotionName, True)
                            .SetParameter("XilnexCustomField1", Item.customField1, True)
                            .SetParameter("XilnexCustomField2", Item.customField2, True)
                            .SetParameter("XilnexCustomField3", Item.customField3, True)
                            .SetParameter("XilnexCustomField4", Item.customField4, True)
                            .SetParameter("XilnexCustomField5", Item.customField5, True)
                            .SetParameter("XilnexCustomField6", Item.customField6, True)
                            .SetParameter("XilnexCustomField7", Item.customField7, True)
                            .SetParameter("XilnexCustomField8", Item.customField8, True)
                            .SetParameter("XilnexCustomField9", Item.customField9, True)
                            .SetParameter("XilnexCustomField10", Item.customField10, True)
                            .SetParameter("XilnexCustomField11", Item.customField11, True)
                            .SetParameter("XilnexCustomField12", Item.customField12, True)
                            .SetParameter("XilnexCustomField13", Item.customField13, True)
                            .SetParameter("XilnexCustomField14", Item.customField14, True)
                            .SetParameter("XilnexCustomField15", Item.customField15, True)
                            ' VB's = operator treats a Nothing string as equal to String.Empty, so
                            ' both a missing and an empty GST rate are sent as 0. Any other text
                            ' goes through Convert.ToDecimal.
                            If Item.gstRate = String.Empty Then
                                .SetParameter("XilnexGSTRate", 0)
                            Else
                                .SetParameter("XilnexGSTRate", Convert.ToDecimal(Item.gstRate))
                            End If
                            ' Commission amounts and rates have no default for missing values,
                            ' unlike the text and true/false fields above.
                            .SetParameter("XilnexCommission1", Convert.ToDecimal(Item.commission1))
                            .SetParameter("XilnexCommission2", Convert.ToDecimal(Item.commission2))
                            .SetParameter("XilnexCommissionRate1", Convert.ToDecimal(Item.commissionRate1))
                            .SetParameter("XilnexCommissionRate2", Convert.ToDecimal(Item.commissionRate2))
                            .SetParameter("XilnexCommission3", Convert.ToDecimal(Item.commission3))
                            .SetParameter("XilnexCommission4", Convert.ToDecimal(Item.commission4))
                            ' Only "true" in any letter case becomes 'Y'. Every other value, such
                            ' as "1" or an empty string, becomes 'N', and a missing value was
                            ' given "false" above. The same rule holds for every true/false field
                            ' below.
                            If Item.allowSellingWithoutStock.ToLower.Equals("true") Then
                                .SetParameter("XilnexAllowSellingWithoutStock", "Y", True)
                            Else
                                .SetParameter("XilnexAllowSellingWithoutStock", "N", True)
                            End If
                            .SetParameter("XilnexParentItemID", Item.parentItemId, True)
                            If Item.isLocalPrice.ToLower.Equals("true") Then
                                .SetParameter("XilnexIsLocalPrice", "Y", True)
                            Else
                                .SetParameter("XilnexIsLocalPrice", "N", True)
                            End If
                            If Item.isFoc.ToLower.Equals("true") Then
                                .SetParameter("XilnexIsFOC", "Y", True)
                            Else
                                .SetParameter("XilnexIsFOC", "N", True)
                            End If
                            If Item.isOpenPrice.ToLower.Equals("true") Then
                                .SetParameter("XilnexIsOpenPrice", "Y", True)
                            Else
                                .SetParameter("XilnexIsOpenPrice", "N", True)
                            End If
                            If Item.isDisable.ToLower.Equals("true") Then
                                .SetParameter("XilnexIsDisable", "Y", True)
                            Else
                                .SetParameter("XilnexIsDisable", "N", True)
                            End If
                            .SetParameter("XilnexItemColor", Item.itemColor, True)
                            .SetParameter("AcXilnexStockDivisionID", Item.division, True)
                            .SetParameter("XilnexGSTSupplyCode", Item.gstSupplyCode, True)
                            .SetParameter("XilnexGSTPurchaseCode", Item.gstPurchaseCode, True)
                            ' The dimension fields are also decimals, with the same conversion
                            ' behaviour as the price fields.
                            .SetParameter("XilnexWeight", Convert.ToDecimal(Item.weight))
                            .SetParameter("XilnexHeight", Convert.ToDecimal(Item.height))
                            .SetParameter("XilnexLength", Convert.ToDecimal(Item.length))
                            .SetParameter("XilnexWidth", Convert.ToDecimal(Item.width))
                            .SetParameter("XilnexMatrixID", Item.matrixId, True)
                            .SetParameter("XilnexMatrixCode", Item.matrixCode, True)
                            .SetParameter("XilnexSellingPrice", Convert.ToDecimal(Item.sellingPrice))
                            If Item.isIgnoreDiscount.ToLower.Equals("true") Then
                                .SetParameter("XilnexIsIgnoreDiscount", "Y", True)
                            Else
                                .SetParameter("XilnexIsIgnoreDiscount", "N", True)
                            End If
                            .SetParameter("XilnexTarrifCode", Item.tariffCode, True)
                            .SetParameter("XilnexTarrifDescription", Item.tariffDescription, True)
                            ' uomFactor keeps decimals. The reorder point and the two warranty
                            ' month fields are converted with Convert.ToInt32, and a value that
                            ' cannot be converted throws and ends the run.
                            .SetParameter("XilnexUOMFactor", Convert.ToDecimal(Item.uomFactor))
                            .SetParameter("XilnexPurchaseUnavailableRemark", Item.purchaseUnavailableRemark, True)
                            .SetParameter("XilnexReoderPoint", Convert.ToInt32(Item.reorderPoint))
                            If Item.goGlobal.ToLower.Equals("true") Then
                                .SetParameter("XilnexGoGlobal", "Y", True)
                            Else
                                .SetParameter("XilnexGoGlobal", "N", True)
                            End If
                            If Item.isBranchAssortment.ToLower.Equals("true") Then
                                .SetParameter("XilnexIsBranchAssortment", "Y", True)
                            Else
                                .SetParameter("XilnexIsBranchAssortment", "N", True)
                            End If
                            If Item.isReturnable.ToLower.Equals("true") Then
                                .SetParameter("XilnexIsReturnable", "Y", True)
                            Else
                                .SetParameter("XilnexIsReturnable", "N", True)
                            End If
                            ' Expiry and shelf-life values are passed as text, not converted to
                            ' numbers, so unlike the warranty months they cannot fail a conversion
                            ' here.
                            .SetParameter("XilnexExpiryCalculation", Item.expiryCalculation, True)
                            .SetParameter("XilnexDaysBeforeExpiry", Item.daysBeforeExpiry, True)
                            .SetParameter("XilnexDaysInShelfLife", Item.daysInShelfLife, True)
                            If Item.excludeServiceCharge.ToLower.Equals("true") Then
                                .SetParameter("XilnexExcludeServiceCharge", "Y", True)
                            Else
                                .SetParameter("XilnexExcludeServiceCharge", "N", True)
                            End If
                            If Item.batchControl.ToLower.Equals("true") Then
                                .SetParameter("XilnexBatchControl", "Y", True)
                            Else
                                .SetParameter("XilnexBatchControl", "N", True)
                            End If
                            .SetParameter("XilnexDefaultWarrantyMonth", Convert.ToInt32(Item.defaultWarrantyMonth))
                            .SetParameter("XilnexWarrantyGroup", Item.warrantyGroup, True)
                            .SetParameter("XilnexWarrantySerialNoPrefix", Item.warrantySerialNoPrefix, True)
                            .SetParameter("XilnexMaximumWarrantyMonth", Convert.ToInt32(Item.maximumWarrantyMonth))
                            .SetParameter("AcUserID", p_AcUserID, True)
                        End With
                        'Add to transaction
                        sb.AppendLine(AddNewUpdateCmd.GenerateScript)
                    Next Item

                    sb.AppendLine("COMMIT")

                    Dim sbCmd As New SymeTra(sb.ToString)
                    ' If the batch fails, ErrorMessage is thrown and the run ends in the Catch.
                    ' This page is still 'N', so it is downloaded again on a later run.
                    If p_SmartXilnexDataManager.DoExecuteNonQuery(sbCmd.GenerateScript, ErrorMessage) = False Then Throw New Exception(ErrorMessage)
                    ' Added only after the batch has succeeded, so the count covers saved items
                    ' only.
                    RecordsTotalCount += XilnexGetAllItemsResponse.data.items.Count

                    ' Marks the page complete using the row's own DID and MID and the same limit
                    ' and offset it was downloaded with. The raw response JSON is stored on the
                    ' row.
                    Dim UpdateSyncStatusCmd As New SymeTra("EXEC pfAcXilnexSyncStockDAddNewUpdateExists @AcXilnexSyncStockDID#s, @AcXilnexSyncStockMID#s, @AcXilnexStoreID#s, @PageNumber#n, @SyncLimit#n, @SyncOffset#n, @IsSyncComplete#n, @ResponseMessageJson#s, @AcUserID#s")
                    UpdateSyncStatusCmd.SetParameter("AcXilnexSyncStockDID", pendingTask.Item("AcXilnexSyncStockDID").ToString, True)
                    UpdateSyncStatusCmd.SetParameter("AcXilnexSyncStockMID", pendingTask.Item("AcXilnexSyncStockMID").ToString, True)
                    UpdateSyncStatusCmd.SetParameter("AcXilnexStoreID", p_MySmartXilnexStore.AcXilnexStoreID, True)
                    UpdateSyncStatusCmd.SetParameter("PageNumber", Convert.ToInt32(pendingTask.Item("PageNumber")))
                    UpdateSyncStatusCmd.SetParameter("SyncLimit", XilnexGetAllItemsParams.Limit)
                    ' These are the values loaded from this pending row, so the stored offset does
                    ' not change when the row is marked.
                    UpdateSyncStatusCmd.SetParameter("SyncOffset", XilnexGetAllItemsParams.Offset)
                    UpdateSyncStatusCmd.SetParameter("IsSyncComplete", "Y", True)
                    UpdateSyncStatusCmd.SetParameter("ResponseMessageJson", XilnexGetAllItemsResponseJson, True)
                    UpdateSyncStatusCmd.SetParameter("AcUserID", p_AcUserID, True)
                    If p_SmartXilnexDataManager.DoExecuteNonQuery(UpdateSyncStatusCmd.GenerateScript, ErrorMessage) = False Then Throw New Exception(ErrorMessage)

                Else 'Failed to connect Xilnex to get data
                    ' The status from the response is appended only when a response object exists.
                    ' The If operator avoids reading status from Nothing.
                    lblProgress.Text = String.Format("Failed to download items from Xilnex...[Page {0}/{1}]{2}{3}", PageNo, TotalPage, vbNewLine, If(XilnexGetAllItemsResponse Is Nothing, Nothing, XilnexGetAllItemsResponse.status))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    ' Writes the page back with IsSyncComplete 'N' and whatever JSON was received,
                    ' so it stays pending for the next run. The loop then moves on to the next
                    ' page.
                    Dim UpdateSyncStatusCmd As New SymeTra("EXEC pfAcXilnexSyncStockDAddNewUpdateExists @AcXilnexSyncStockDID#s, @AcXilnexSyncStockMID#s, @AcXilnexStoreID#s, @PageNumber#n, @SyncLimit#n, @SyncOffset#n, @IsSyncComplete#n, @ResponseMessageJson#s, @AcUserID#s")
                    UpdateSyncStatusCmd.SetParameter("AcXilnexSyncStockDID", pendingTask.Item("AcXilnexSyncStockDID").ToString, True)
                    UpdateSyncStatusCmd.SetParameter("AcXilnexSyncStockMID", pendingTask.Item("AcXilnexSyncStockMID").ToString, True)
                    UpdateSyncStatusCmd.SetParameter("AcXilnexStoreID", p_MySmartXilnexStore.AcXilnexStoreID, True)
                    UpdateSyncStatusCmd.SetParameter("PageNumber", Convert.ToInt32(pendingTask.Item("PageNumber")))
                    UpdateSyncStatusCmd.SetParameter("SyncLimit", XilnexGetAllItemsParams.Limit)
                    UpdateSyncStatusCmd.SetParameter("SyncOffset", XilnexGetAllItemsParams.Offset)
                    UpdateSyncStatusCmd.SetParameter("IsSyncComplete", "N", True)
                    UpdateSyncStatusCmd.SetParameter("ResponseMessageJson", XilnexGetAllItemsResponseJson, True)
                    UpdateSyncStatusCmd.SetParameter("AcUserID", p_AcUserID, True)
                    If p_SmartXilnexDataManager.DoExecuteNonQuery(UpdateSyncStatusCmd.GenerateScript, ErrorMessage) = False Then Throw New Exception(ErrorMessage)

                End If

            Next

            '---------------------------------------
            '3. Update Master Task Status
            '---------------------------------------
            lblProgress.Text = "Updating master task status..."
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            ' Runs the same status procedure as step 1, now after this run's pages were marked. It
            ' runs even when some pages failed.
            Dim UpdateMasterStatusCmd2 As New SymeTra("EXEC pfAcXilnexSyncStockM_UpdateStatus @AcUserID#s")
            UpdateMasterStatusCmd2.SetParameter("AcUserID", p_AcUserID, True)
            If p_SmartXilnexDataManager.DoExecuteNonQuery(UpdateMasterStatusCmd2.GenerateScript, ErrorMessage) = False Then Throw New Exception(ErrorMessage)

            lblProgress.Text = String.Format("Applying new and changes of stock: {0}", RecordsTotalCount.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim errmsg As String = String.Empty
            ' The apply step runs once per run, after both status updates, including after a run
            ' where some pages failed. Its errors come back in errmsg and are thrown into the
            ' Catch.
            If p_SmartXilnexDataManager.DoSaveToDatabase_Apply_XilnexStock(errmsg) = False Then Throw New Exception(errmsg)

            ' Unlike the earlier steps, this final label text is not written with DoAddLog.
            lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception
            ' Logs the error message with the records saved so far as both counts, then sets the
            ' label and adds the message to SyncErrorLog. The failure is reported without the
            ' exception leaving DoSyncData.
            AddToTaskLog(TaskStartTime, TaskProcessCycle, RecordsTotalCount, RecordsTotalCount, 0, ex.Message)
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()

            Exit Sub
        End Try

    End Sub

End Class

' Downloads changed stock items page by page from the items-sync API and writes them to
' AcXilnexStockCompany. Items flagged deleted are removed and the rest go to an add-or-update
' procedure, in one BEGIN TRAN/COMMIT script per page. Each request starts from
' GetLastSyncTimestampByType; after a page is committed and logged, SetLastSyncTimestampByType
' stores its lastTimestamp, which moves the next request forward. A header row keyed by the run's
' start stamp is written before the loop and rewritten around each page, and each page attempt
' adds a detail row. After the loop DoSaveToDatabase_Apply_XilnexStock runs if any record changed,
' and a caught failure marks the header IsError = 'Y'.
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Task class built on SmartXilnexTaskBase; its own logic sits in the DoSyncData override, while
''' RunProcess and the constructor only hand over to the base class and set the task id.
''' </summary>
Public Class SmartXilnexTaskRun_Import_Stock_Master_Delta_From
    Inherits SmartXilnexTaskBase

    Private myConnection As New SqlConnection

    ''' <summary>
    ''' Passes the trigger method through to the base implementation unchanged and adds nothing of
    ''' its own.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' The only state set here is AcXilnexTaskMID, which tags this instance with the
    ''' stock-master-delta import value of SmartXilnexTaskEnum.
    ''' </summary>
    Sub New()
        AcXilnexTaskMID = SmartXilnexTaskEnum.XILNEX_IMPORT_STOCK_MASTER_DELTA_FROM
    End Sub

    ''' <summary>
    ''' Runs one whole sync batch: base setup first, then the header insert, then the page loop,
    ''' then the apply step. A header insert that fails throws before the Try block below, so that
    ''' failure leaves this method without any IsError mark.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Millisecond stamp in "yyyy-MM-dd HH:mm:ss.fff" form (23 characters). It doubles as the
        ' batch id in every log line and as the header key, so two runs started in the same
        ' millisecond would write to one header row.
        Dim SyncStartDateStamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Starts at 0 and is raised at the top of each pass, so the first request is page 1 and,
        ' after the loop, it holds the number of requests made, including the final empty or
        ' failed one.
        Dim PageNumber As Integer = 0

        Dim paramStore As SmartXilnexStore = MySmartXilnexStore
        ' One manager for the whole run; every page request goes through it with the same store.
        Dim oSmartXilnexManager As New SmartXilnexManager(paramStore)

        ' Sent as Limit on each request and recorded in the header and detail rows. The loop does
        ' not compare a page's size with this limit: a page of 120 items still leads to one more
        ' request, and only an empty or failed page stops the loop.
        Dim SyncLimit As Integer = 400

        ' One params object is reused for all pages; only Limit and StartTimeStamp are set on it,
        ' both at the top of each pass.
        Dim vSmartXilnexStore_SyncAPI_SyncItems_Params As New SmartXilnexStore_SyncAPI_SyncItems_Params
        Dim vSmartXilnexStore_SyncAPI_SyncItems_Response As SmartXilnexStore_SyncAPI_SyncItems_Response = Nothing
        Dim vSmartXilnexStore_SyncAPI_SyncItems_ResponseJson As String = String.Empty
        ' Same value as SyncStartDateStamp; it identifies the header row, and every detail row of
        ' this run refers to it.
        Dim vSyncTriggerMid As String = SyncStartDateStamp
        Dim vAcCompanyId As String = AcCompanyID
        ' Fixed user id passed as AcUserID on every header, detail and item statement of this run.
        Dim vAcUserID As String = "PROCESS MANAGER"

        ' All SQL goes through this manager. DoExecuteNonQuery returns False on failure and fills
        ' lsErr, which the code turns into an exception each time.
        Dim oSmartXilnexDataManager As New SmartXilnexDataManager(myDBConnection.DBConnectionString)
        ' Shared by every DoExecuteNonQuery call, so it holds only the message of the most recent
        ' failure.
        Dim lsErr As String = String.Empty

        lblProgress.Text = String.Format("Generating download process header: {0}...", SyncStartDateStamp)
        DoAddLog(lblProgress.Text)

        ' Lets pending window messages run so the label and progress bar repaint while this long
        ' job runs on the UI thread; the same call follows each status change below.
        System.Windows.Forms.Application.DoEvents()

        'get syncing date from system
        Dim SyncStartDate As Date = Now
        ' Starts equal to SyncStartDate; it is moved to Now after each committed page and again in
        ' the Catch block, so the header's end date is the time of its last write.
        Dim SyncEndDate As Date = Now

        'header record of this sync batch
        Dim oCmdAddActiveProcessQ As New SymeTra("EXEC pfAcXilnexSyncStockDeltaMAddNewUpdateExists @AcXilnexSyncStockDeltaMID#s, @AcXilnexStoreID#s, @SyncStartDate#t, @SyncEndDate#t, " &
                                            "@SyncLimit#n, @SyncLastTimestamp#s, @SyncTotalSize#n, @SyncTotalPage#n, @SyncTotalDeleted#n, @SyncTotalNonDeleted#n, " &
                                            "@IsSyncComplete#s, @IsPosted#s, @IsError#s, @ResponseMessageJson#s, @ResponseLastTimestamp#s, @ResponseRecords#n, @ResponseRecordsDeleted#n, @ResponseRecordsNonDeleted#n, @AcUserID#s")

        ' Detail command: one row per page attempt, written in both the success and the failure
        ' branch.
        Dim oCmdAddActiveProcessQDetail As New SymeTra("EXEC pfAcXilnexSyncStockDeltaDAddNewUpdateExists @AcXilnexSyncStockDeltaDID#s, @AcXilnexSyncStockDeltaMID#s, @AcXilnexStoreID#s, @PageNumber#n, @SyncStartDate#t, @SyncEndDate#t, " &
                                            "@SyncLimit#n, @SyncLastTimestamp#s, @IsSyncComplete#n, @IsPosted#s, @IsError#s, @ResponseMessageJson#s, @ResponseLastTimestamp#s, @ResponseRecords#n, @ResponseRecordsDeleted#n, @ResponseRecordsNonDeleted#n, @AcUserID#s")

        ' Initial header state: all counts 0, all flags 'N', empty response fields, and
        ' SyncLastTimestamp taken from the stored timestamp this run starts from.
        oCmdAddActiveProcessQ.SetParameter("AcXilnexSyncStockDeltaMID", vSyncTriggerMid, True)
        oCmdAddActiveProcessQ.SetParameter("AcXilnexStoreID", paramStore.AcXilnexStoreID, True)

        oCmdAddActiveProcessQ.SetParameter("SyncStartDate", SyncStartDate)
        oCmdAddActiveProcessQ.SetParameter("SyncEndDate", SyncEndDate)
        oCmdAddActiveProcessQ.SetParameter("SyncLimit", SyncLimit)

        oCmdAddActiveProcessQ.SetParameter("SyncLastTimestamp", GetLastSyncTimestampByType(), True)
        oCmdAddActiveProcessQ.SetParameter("SyncTotalSize", 0)
        oCmdAddActiveProcessQ.SetParameter("SyncTotalPage", 0)

        oCmdAddActiveProcessQ.SetParameter("SyncTotalDeleted", 0)
        oCmdAddActiveProcessQ.SetParameter("SyncTotalNonDeleted", 0)

        oCmdAddActiveProcessQ.SetParameter("IsSyncComplete", "N", True)
        oCmdAddActiveProcessQ.SetParameter("IsPosted", "N", True)
        oCmdAddActiveProcessQ.SetParameter("IsError", "N", True)

        oCmdAddActiveProcessQ.SetParameter("ResponseMessageJson", "", True)
        oCmdAddActiveProcessQ.SetParameter("ResponseLastTimestamp", "", True)
        oCmdAddActiveProcessQ.SetParameter("ResponseRecords", 0)
        oCmdAddActiveProcessQ.SetParameter("ResponseRecordsDeleted", 0)
        oCmdAddActiveProcessQ.SetParameter("ResponseRecordsNonDeleted", 0)
        oCmdAddActiveProcessQ.SetParameter("AcUserID", vAcUserID, True)

        ' GenerateScript(False) produces the SQL text that DoExecuteNonQuery runs; the same
        ' pattern is used for every statement in this method.
        If oSmartXilnexDataManager.DoExecuteNonQuery(oCmdAddActiveProcessQ.GenerateScript(False), lsErr) = False Then
            Throw New Exception(lsErr)
        End If

        ' Run-wide totals sit outside the Try so the Catch block can still write them to the
        ' header after a failure.
        Dim TotalRecords As Integer = 0
        Dim RecordsTotalDeleted As Integer = 0
        Dim RecordsTotalNonDeleted As Integer = 0
        Try
            ' Per-page counters. RecordsTotal receives the same value as PageRecordsTotal, so
            ' despite its name it holds the current page's count.
            Dim RecordsTotal As Integer = 0
            Dim RecordCount_Deleted As Integer = 0
            Dim RecordCount_NonDeleted As Integer = 0
            Dim PageRecordsTotal As Integer = 0
            Dim DoProcess As Boolean = True

            Do While DoProcess
                ' Counters are reset before each request, so a failed request leaves
                ' PageRecordsTotal at 0, which ends the loop.
                PageNumber = PageNumber + 1
                RecordCount_Deleted = 0
                RecordCount_NonDeleted = 0
                PageRecordsTotal = 0

                ' Cleared before each call so a failed request cannot be handled with the previous
                ' page's response or JSON.
                vSmartXilnexStore_SyncAPI_SyncItems_Response = Nothing
                vSmartXilnexStore_SyncAPI_SyncItems_ResponseJson = String.Empty

                vSmartXilnexStore_SyncAPI_SyncItems_Params.Limit = SyncLimit
                ' After a successful page, SetLastSyncTimestampByType has stored that page's
                ' lastTimestamp, so this read returns the point where the previous page ended.
                vSmartXilnexStore_SyncAPI_SyncItems_Params.StartTimeStamp = GetLastSyncTimestampByType()

                lblProgress.Text = String.Format("Downloading records: Batch ID: {0}; Page: {1}", SyncStartDateStamp, PageNumber)
                DoAddLog(lblProgress.Text)

                System.Windows.Forms.Application.DoEvents()

                ' Both are set here; dtEndPage is set again just before each detail row is
                ' written, so the detail row records how long the page took.
                Dim dtStartPage As Date = Now
                Dim dtEndPage As Date = Now

                ' True means a usable response: the branch below reads data.items and
                ' data.lastTimestamp from the response object and logs the JSON text set by this
                ' call.
                If oSmartXilnexManager.DoSyncAPI_SyncItems_ByStartTimestampAndLimit(vSmartXilnexStore_SyncAPI_SyncItems_Params, vSmartXilnexStore_SyncAPI_SyncItems_Response, vSmartXilnexStore_SyncAPI_SyncItems_ResponseJson) Then
                    ' Keeps the raw page JSON in the task log under the batch stamp and page
                    ' number before any record of the page is handled.
                    AddToTaskLog(SyncStartDateStamp,
                                 PageNumber,
                                 vSmartXilnexStore_SyncAPI_SyncItems_Response.data.items.Count,
                                 vSmartXilnexStore_SyncAPI_SyncItems_Response.data.items.Count,
                                 0, vSmartXilnexStore_SyncAPI_SyncItems_ResponseJson)

                    Dim PageRecordsTotalNonDeleted As Integer = 0
                    Dim PageCount As Integer = 0
                    ' Worked example: pages of 400, 400, 120 and 0 items give TotalRecords 920 and
                    ' PageNumber 4 when the loop ends.
                    PageRecordsTotal = vSmartXilnexStore_SyncAPI_SyncItems_Response.data.items.Count

                    RecordsTotal = PageRecordsTotal
                    TotalRecords = TotalRecords + PageRecordsTotal

                    ' The progress bar is rescaled per page, so it shows progress within the
                    ' current page, not across the run.
                    pbarMaster.Properties.Maximum = PageRecordsTotal
                    pbarMaster.Position = 0

                    lblProgress.Text = String.Format("Processing records: {0} of {1} Batch ID: {2}; Page: {3}", PageCount.ToString("n0"), PageRecordsTotal.ToString("n0"), SyncStartDateStamp, PageNumber)
                    System.Windows.Forms.Application.DoEvents()

                    ' Header rewrite before this page's records are applied. TotalRecords and
                    ' PageNumber already include this page, while RecordCount_Deleted and
                    ' RecordCount_NonDeleted are still 0 and the run totals for deleted and
                    ' non-deleted exclude it; the rewrite after COMMIT below replaces these
                    ' values.
                    oCmdAddActiveProcessQ.SetParameter("AcXilnexSyncStockDeltaMID", vSyncTriggerMid, True)
                    oCmdAddActiveProcessQ.SetParameter("AcXilnexStoreID", paramStore.AcXilnexStoreID, True)

                    oCmdAddActiveProcessQ.SetParameter("SyncStartDate", SyncStartDate)
                    oCmdAddActiveProcessQ.SetParameter("SyncEndDate", SyncEndDate)
                    oCmdAddActiveProcessQ.SetParameter("SyncLimit", SyncLimit)

                    oCmdAddActiveProcessQ.SetParameter("SyncLastTimestamp", vSmartXilnexStore_SyncAPI_SyncItems_Params.StartTimeStamp, True)
                    oCmdAddActiveProcessQ.SetParameter("SyncTotalSize", TotalRecords)
                    oCmdAddActiveProcessQ.SetParameter("SyncTotalPage", PageNumber)

                    oCmdAddActiveProcessQ.SetParameter("SyncTotalDeleted", RecordsTotalDeleted)
                    oCmdAddActiveProcessQ.SetParameter("SyncTotalNonDeleted", RecordsTotalNonDeleted)

                    oCmdAddActiveProcessQ.SetParameter("IsSyncComplete", "Y", True)
                    oCmdAddActiveProcessQ.SetParameter("IsPosted", "N", True)
                    oCmdAddActiveProcessQ.SetParameter("IsError", "N", True)

                    oCmdAddActiveProcessQ.SetParameter("ResponseMessageJson", vSmartXilnexStore_SyncAPI_SyncItems_ResponseJson, True)
                    oCmdAddActiveProcessQ.SetParameter("ResponseLastTimestamp", vSmartXilnexStore_SyncAPI_SyncItems_Response.data.lastTimestamp, True)
                    oCmdAddActiveProcessQ.SetParameter("ResponseRecords", RecordsTotal)
                    oCmdAddActiveProcessQ.SetParameter("ResponseRecordsDeleted", RecordCount_Deleted)
                    oCmdAddActiveProcessQ.SetParameter("ResponseRecordsNonDeleted", RecordCount_NonDeleted)

                    oCmdAddActiveProcessQ.SetParameter("AcUserID", vAcUserID, True)
                    If oSmartXilnexDataManager.DoExecuteNonQuery(oCmdAddActiveProcessQ.GenerateScript(False), lsErr) = False Then
                        Throw New Exception(lsErr)
                    End If

                    ' Built once per page and rebound for each deleted item; its script must be
                    ' generated right after binding, before the next record overwrites the id.
                    Dim oCmdDeleted As New SymeTra("DELETE AcXilnexStockCompany WHERE AcXilnexItemID = @AcXilnexItemID#l ")
                    ' Add-or-update call for each non-deleted item, also rebound per record and
                    ' turned into script text straight after binding.
                    Dim oCmdNotDeleted As New SymeTra("EXEC pfAcXilnexStockCompanyAddNewUpdateExists @AcXilnexItemID#s, @AcXilnexItemCode#s, @AcXilnexItemName#s, " &
                                                    "@AcXilnexStockTypeID#s, @AcXilnexItemModel#s, @AcXilnexItemDescription#s, @AcXilnexStockBrandID#s, " &
                                                    "@AcXilnexStockCategoryID#s, @XilnexDepartmentCode#s, @XilnexDepartmentName#s, " &
                                                    "@XilnexVendorCode#s, @XilnexActivePrice#s, @XilnexArticleNumber#s, @XilnexCost#n, @XilnexSuggestedPrice#n, " &
                                                    "@XilnexSalesPrice#n, @XilnexEmployeePrice#n, @XilnexWholeSalesPrice#n, " &
                                                    "@XilnexCustomPrice#n, @XilnexWebPrice#n, @XilnexWebDealerPrice#n, " &
                                                    "@XilnexUnitOfMeasurement#s, @XilnexAlternativeLookup#s, @XilnexAttribute#s, @XilnexSize#s, @XilnexImage#s, " &
                                                    "@XilnexStockType#s, @XilnexMatrixXGroup#s, @XilnexMatrixYGroup#s, @XilnexPromotionName#s, " &
                                                    "@XilnexCustomField1#s, @XilnexCustomField2#s, @XilnexCustomField3#s, @XilnexCustomField4#s, @XilnexCustomField5#s, " &
                                                    "@XilnexCustomField6#s, @XilnexCustomField7#s, @XilnexCustomField8#s, @XilnexCustomField9#s, @XilnexCustomField10#s, " &
                                                    "@XilnexCustomField11#s, @XilnexCustomField12#s, @XilnexCustomField13#s, @XilnexCustomField14#s, @XilnexCustomField15#s, " &
                                                    "@XilnexGSTRate#n, @XilnexCommission1#n, @XilnexCommission2#n, @XilnexCommissionRate1#n, @XilnexCommissionRate2#n, @XilnexCommission3#n, @XilnexCommission4#n, @XilnexAllowSellingWithoutStock#s, @XilnexParentItemID#s, " &
                                                    "@XilnexIsLocalPrice#s, @XilnexIsFOC#s, @XilnexIsOpenPrice#s, @XilnexIsDisable#s, @XilnexItemColor#s, @AcXilnexStockDivisionID#s, " &
                                                    "@XilnexGSTSupplyCode#s, @XilnexGSTPurchaseCode#s, @XilnexWeight#n, @XilnexHeight#n, @XilnexLength#n, " &
                                                    "@XilnexWidth#n, @XilnexMatrixID#s, @XilnexMatrixCode#s, @XilnexSellingPrice#n, @XilnexIsIgnoreDiscount#s, " &
                                                    "@XilnexTarrifCode#s, @XilnexTarrifDescription#s, @XilnexUOMFactor#n, @XilnexPurchaseUnavailableRemark#s, @XilnexReoderPoint#n, " &
                                                    "@XilnexGoGlobal#s, @XilnexIsBranchAssortment#s, @XilnexIsReturnable#s, @XilnexExpiryCalculation#s, @XilnexDaysBeforeExpiry#s, " &
                                                    "@XilnexDaysInShelfLife#s, @XilnexExcludeServiceCharge#s, @XilnexBatchControl#s, @XilnexDefaultWarrantyMonth#n, @XilnexWarrantyGroup#s, " &
                                                    "@XilnexWarrantySerialNoPrefix#s, @XilnexMaximumWarrantyMonth#n, @AcUserID#s")

                    ' The whole page becomes one SQL text, wrapped in BEGIN TRAN and COMMIT and
                    ' executed by a single DoExecuteNonQuery call after the loop over records.
                    Dim RecordSqlTrans As New StringBuilder
                    RecordSqlTrans.AppendLine("BEGIN TRAN")

                    For Each Record As SmartXilnexStore_SyncAPI_SyncItems_Data_Item In vSmartXilnexStore_SyncAPI_SyncItems_Response.data.items
                        PageCount = PageCount + 1
                        lblProgress.Text = String.Format("Processing records: {0} of {1} Batch ID: {2}; Page: {3}", PageCount.ToString("n0"), PageRecordsTotal.ToString("n0"), SyncStartDateStamp, PageNumber)
                        pbarMaster.Position += 1

                        System.Windows.Forms.Application.DoEvents()

                        ' Exact, case-sensitive match: only "true" counts as deleted, while any
                        ' other value, "True" included, sends the item down the add-or-update
                        ' path.
                        If Record.deleted = "true" Then
                            RecordCount_Deleted = RecordCount_Deleted + 1
                            RecordsTotalDeleted = RecordsTotalDeleted + 1
                            ' Appended as soon as it is bound; reusing oCmdDeleted for the next
                            ' deleted record would otherwise overwrite this id.
                            oCmdDeleted.SetParameter("AcXilnexItemID", Record.id)

                            RecordSqlTrans.AppendLine(oCmdDeleted.GenerateScript(False))
                        Else
                            PageRecordsTotalNonDeleted = PageRecordsTotalNonDeleted + 1
                            ' RecordCount_NonDeleted counts within the page and goes to the detail
                            ' row and the header's response counts; RecordsTotalNonDeleted counts
                            ' across the run and decides, with RecordsTotalDeleted, whether the
                            ' apply step runs.
                            RecordCount_NonDeleted = RecordCount_NonDeleted + 1
                            RecordsTotalNonDeleted = RecordsTotalNonDeleted + 1
                            With oCmdNotDeleted

                                ' Fills missing values on the response record itself before
                                ' binding: text fields become empty strings, flag fields become
                                ' "false", and some numeric fields checked with IsDBNull become 0.
                                ' The flag defaults are what the later ToLower calls rely on.
                                If Record.itemName Is Nothing Then Record.itemName = String.Empty
                                If Record.itemType Is Nothing Then Record.itemType = String.Empty
                                If Record.itemModel Is Nothing Then Record.itemModel = String.Empty
                                If Record.description Is Nothing Then Record.description = String.Empty

                                If Record.brand Is Nothing Then Record.brand = String.Empty
                                If Record.category Is Nothing Then Record.category = String.Empty
                                If Record.departmentCode Is Nothing Then Record.departmentCode = String.Empty
                                If Record.departmentName Is Nothing Then Record.departmentName = String.Empty
                                If Record.vendorCode Is Nothing Then Record.vendorCode = String.Empty

                                If Record.activePrice Is Nothing Then Record.activePrice = String.Empty
                                If Record.articleNumber Is Nothing Then Record.articleNumber = String.Empty

                                If Record.unitOfMeasurement Is Nothing Then Record.unitOfMeasurement = String.Empty
                                If Record.alternateLookup Is Nothing Then Record.alternateLookup = String.Empty
                                If Record.attribute Is Nothing Then Record.attribute = String.Empty
                                If Record.size Is Nothing Then Record.size = String.Empty

                                If Record.image Is Nothing Then Record.image = String.Empty

                                If Record.stockType Is Nothing Then Record.stockType = String.Empty
                                If Record.matrixXGroup Is Nothing Then Record.matrixXGroup = String.Empty
                                If Record.matrixYGroup Is Nothing Then Record.matrixYGroup = String.Empty

                                If Record.groupName Is Nothing Then Record.groupName = String.Empty
                                If Record.discountRate Is Nothing Then Record.discountRate = String.Empty
                                If Record.promotionGroup Is Nothing Then Record.promotionGroup = String.Empty
                                If Record.promotionName Is Nothing Then Record.promotionName = String.Empty

                                If Record.customField1 Is Nothing Then Record.customField1 = String.Empty
                                If Record.customField2 Is Nothing Then Record.customField2 = String.Empty
                                If Record.customField3 Is Nothing Then Record.customField3 = String.Empty
                                If Record.customField4 Is Nothing Then Record.customField4 = String.Empty
                                If Record.customField5 Is Nothing Then Record.customField5 = String.Empty
                                If Record.customField6 Is Nothing Then Record.customField6 = String.Empty
                                If Record.customField7 Is Nothing Then Record.customField7 = String.Empty
                                If Record.customField8 Is Nothing Then Record.customField8 = String.Empty
                                If Record.customField9 Is Nothing Then Record.customField9 = String.Empty
                                If Record.customField10 Is Nothing Then Record.customField10 = String.Empty
                                If Record.customField11 Is Nothing Then Record.customField11 = String.Empty
                                If Record.customField12 Is Nothing Then Record.customField12 = String.Empty
                                If Record.customField13 Is Nothing Then Record.customField13 = String.Empty
                                If Record.customField14 Is Nothing Then Record.customField14 = String.Empty
                                If Record.customField15 Is Nothing Then Record.customField15 = String.Empty

                                If Record.parentItemId Is Nothing Then Record.parentItemId = String.Empty
                                If Record.color Is Nothing Then Record.color = String.Empty
                                If Record.division Is Nothing Then Record.division = String.Empty

                                If Record.gstSupplyCode Is Nothing Then Record.gstSupplyCode = String.Empty
                                If Record.gstPurchaseCode Is Nothing Then Record.gstPurchaseCode = String.Empty

                                If Record.matrixId Is Nothing Then Record.matrixId = String.Empty

                                If Record.matrixCode Is Nothing Then Record.matrixCode = String.Empty
                                If Record.tariffCode Is Nothing Then Record.tariffCode = String.Empty
                                If Record.tariffDescription Is Nothing Then Record.tariffDescription = String.Empty
                                If Record.purchaseUnavailableRemark Is Nothing Then Record.purchaseUnavailableRemark = String.Empty
                                If Record.expiryCalculation Is Nothing Then Record.expiryCalculation = String.Empty
                                If Record.daysBeforeExpiry Is Nothing Then Record.daysBeforeExpiry = String.Empty
                                If IsDBNull(Record.shelfLifeInDays) Then Record.shelfLifeInDays = 0
                                If Record.warrantyGroup Is Nothing Then Record.warrantyGroup = String.Empty
                                If Record.warrantySerialNoPrefix Is Nothing Then Record.warrantySerialNoPrefix = String.Empty
                                If IsDBNull(Record.cost) Then Record.cost = 0
                                If Record.alternateLookup Is Nothing Then Record.alternateLookup = String.Empty
                                If Record.promotionName Is Nothing Then Record.promotionName = String.Empty
                                If IsDBNull(Record.commission1) Then Record.commission1 = 0
                                If IsDBNull(Record.commission2) Then Record.commission2 = 0
                                If IsDBNull(Record.commissionRate1) Then Record.commissionRate1 = 0
                                If IsDBNull(Record.commissionRate2) Then Record.commissionRate2 = 0
                                If IsDBNull(Record.commission3) Then Record.commission3 = 0
                                If IsDBNull(Record.commission4) Then Record.commission4 = 0

                                If Record.parentItemId Is Nothing Then Record.parentItemId = String.Empty
                                If Record.matrixId Is Nothing Then Record.matrixId = String.Empty
                                If Record.matrixCode Is Nothing Then Record.matrixCode = String.Empty
                                If Record.isIgnoreDiscount Is Nothing Then Record.isIgnoreDiscount = "false"
                                If Record.allowSellingWithoutStock Is Nothing Then Record.allowSellingWithoutStock = "false"
                                If Record.isLocalPrice Is Nothing Then Record.isLocalPrice = "false"
                                If Record.isFoc Is Nothing Then Record.isFoc = "false"
                                If Record.isOpenPrice Is Nothing Then Record.isOpenPrice = "false"
                                If Record.isDisable Is Nothing Then Record.isDisable = "false"
                                If Record.goGlobal Is Nothing Then Record.goGlobal = "false"
                                If Record.isBranchAssortment Is Nothing Then Record.isBranchAssortment = "false"
                                If Record.isReturnable Is Nothing Then Record.isReturnable = "false"
                                If Record.excludeServiceCharge Is Nothing Then Record.excludeServiceCharge = "false"
                                If Record.batchControl Is Nothing Then Record.batchControl = "false"
                                If IsDBNull(Record.reorderPoint) Then Record.reorderPoint = 0
                                If IsDBNull(Record.defaultWarrantyMonth) Then Record.defaultWarrantyMonth = 0
                                If Record.warrantyGroup Is Nothing Then Record.warrantyGroup = String.Empty
                                If Record.warrantySerialNoPrefix Is Nothing Then Record.warrantySerialNoPrefix = String.Empty
                                If IsDBNull(Record.maximumWarrantyMonth) Then Record.maximumWarrantyMonth = 0

                                ' Parameters follow the procedure's placeholder list; stockType is
                                ' bound twice, to AcXilnexStockTypeID and to XilnexStockType.
                                oCmdNotDeleted.SetParameter("AcXilnexItemID", Record.id)
                                oCmdNotDeleted.SetParameter("AcXilnexItemCode", Record.itemCode, True)
                                oCmdNotDeleted.SetParameter("AcXilnexItemName", Record.itemName, True)
                                oCmdNotDeleted.SetParameter("AcXilnexStockTypeID", Record.stockType, True)
                                oCmdNotDeleted.SetParameter("AcXilnexItemModel", Record.itemModel, True)
                                oCmdNotDeleted.SetParameter("AcXilnexItemDescription", Record.description, True)
                                oCmdNotDeleted.SetParameter("AcXilnexStockBrandID", Record.brand, True)
                                oCmdNotDeleted.SetParameter("AcXilnexStockCategoryID", Record.category, True)
                                oCmdNotDeleted.SetParameter("XilnexDepartmentCode", Record.departmentCode, True)
                                oCmdNotDeleted.SetParameter("XilnexDepartmentName", Record.departmentName, True)
                                oCmdNotDeleted.SetParameter("XilnexVendorCode", Record.vendorCode, True)

                                oCmdNotDeleted.SetParameter("XilnexActivePrice", Record.activePrice, True)
                                oCmdNotDeleted.SetParameter("XilnexArticleNumber", Record.articleNumber, True)
                                ' A value Convert.ToDecimal cannot parse throws here, before this
                                ' page's script runs, so none of the page's records are written
                                ' and the Catch block marks the header failed.
                                oCmdNotDeleted.SetParameter("XilnexCost", Convert.ToDecimal(Record.cost))
                                oCmdNotDeleted.SetParameter("XilnexSuggestedPrice", Convert.ToDecimal(Record.suggestedPrice))
                                oCmdNotDeleted.SetParameter("XilnexSalesPrice", Convert.ToDecimal(Record.salesPrice))

                                oCmdNotDeleted.SetParameter("XilnexEmployeePrice", Convert.ToDecimal(Record.employeePrice))
                                oCmdNotDeleted.SetParameter("XilnexWholeSalesPrice", Convert.ToDecimal(Record.wholesalesPrice))
                                oCmdNotDeleted.SetParameter("XilnexCustomPrice", Convert.ToDecimal(Record.customPrice))
                                oCmdNotDeleted.SetParameter("XilnexWebPrice", Convert.ToDecimal(Record.webPrice))
                                oCmdNotDeleted.SetParameter("XilnexWebDealerPrice", Convert.ToDecimal(Record.webDealerPrice))

                                oCmdNotDeleted.SetParameter("XilnexUnitOfMeasurement", Record.unitOfMeasurement, True)
                                oCmdNotDeleted.SetParameter("XilnexAlternativeLookup", Record.alternateLookup, True)
                                oCmdNotDeleted.SetParameter("XilnexAttribute", Record.attribute, True)
                                oCmdNotDeleted.SetParameter("XilnexSize", Record.size, True)
                                oCmdNotDeleted.SetParameter("XilnexImage", Record.image, True)
                                oCmdNotDeleted.SetParameter("XilnexStockType", Record.stockType, True)
                                oCmdNotDeleted.SetParameter("XilnexMatrixXGroup", Record.matrixXGroup, True)
                                oCmdNotDeleted.SetParameter("XilnexMatrixYGroup", Record.matrixYGroup, True)
                                oCmdNotDeleted.SetParameter("XilnexPromotionName", Record.promotionName, True)

                                oCmdNotDeleted.SetParameter("XilnexCustomField1", Record.customField1, True)
                                oCmdNotDeleted.SetParameter("XilnexCustomField2", Record.customField2, True)
                                oCmdNotDeleted.SetParameter("XilnexCustomField3", Record.customField3, True)
                                oCmdNotDeleted.SetParameter("XilnexCustomField4", Record.customField4, True)
                                oCmdNotDeleted.SetParameter("XilnexCustomField5", Record.customField5, True)
                                oCmdNotDeleted.SetParameter("XilnexCustomField6", Record.customField6, True)
                                oCmdNotDeleted.SetParameter("XilnexCustomField7", Record.customField7, True)
                                oCmdNotDeleted.SetParameter("XilnexCustomField8", Record.customField8, True)
                                oCmdNotDeleted.SetParameter("XilnexCustomField9", Record.customField9, True)
                                oCmdNotDeleted.SetParameter("XilnexCustomField10", Record.customField10, True)
                                oCmdNotDeleted.SetParameter("XilnexCustomField11", Record.customField11, True)
                                oCmdNotDeleted.SetParameter("XilnexCustomField12", Record.customField12, True)
                                oCmdNotDeleted.SetParameter("XilnexCustomField13", Record.customField13, True)
                                oCmdNotDeleted.SetParameter("XilnexCustomField14", Record.customField14, True)
                                oCmdNotDeleted.SetParameter("XilnexCustomField15", Record.customField15, True)

                                ' VB string equality treats Nothing as equal to String.Empty, so
                                ' both a missing and an empty gstRate bind 0; any other text must
                                ' parse as a decimal, for example "6" binds 6.
                                If Record.gstRate = String.Empty Then
                                    oCmdNotDeleted.SetParameter("XilnexGSTRate", 0)
                                Else
                                    oCmdNotDeleted.SetParameter("XilnexGSTRate", Convert.ToDecimal(Record.gstRate))
                                End If
                                oCmdNotDeleted.SetParameter("XilnexCommission1", Convert.ToDecimal(Record.commission1))
                                oCmdNotDeleted.SetParameter("XilnexCommission2", Convert.ToDecimal(Record.commission2))
                                oCmdNotDeleted.SetParameter("XilnexCommissionRate1", Convert.ToDecimal(Record.commissionRate1))
                                oCmdNotDeleted.SetParameter("XilnexCommissionRate2", Convert.ToDecimal(Record.commissionRate2))
                                oCmdNotDeleted.SetParameter("XilnexCommission3", Convert.ToDecimal(Record.commission3))
                                oCmdNotDeleted.SetParameter("XilnexCommission4", Convert.ToDecimal(Record.commission4))

                                ' Every flag is given a "false" default above, so a missing flag
                                ' binds 'N' instead of raising on Nothing.
                                If Record.allowSellingWithoutStock.ToLower.Equals("true") Then
                                    oCmdNotDeleted.SetParameter("XilnexAllowSellingWithoutStock", "Y", True)
                                Else
                                    oCmdNotDeleted.SetParameter("XilnexAllowSellingWithoutStock", "N", True)
                                End If

                                oCmdNotDeleted.SetParameter("XilnexParentItemID", Record.parentItemId, True)

                                If Record.isLocalPrice.ToLower.Equals("true") Then
                                    oCmdNotDeleted.SetParameter("XilnexIsLocalPrice", "Y", True)
                                Else
                                    oCmdNotDeleted.SetParameter("XilnexIsLocalPrice", "N", True)
                                End If

                                If Record.isFoc.ToLower.Equals("true") Then
                                    oCmdNotDeleted.SetParameter("XilnexIsFOC", "Y", True)
                                Else
                                    oCmdNotDeleted.SetParameter("XilnexIsFOC", "N", True)
                                End If

                                If Record.isOpenPrice.ToLower.Equals("true") Then
                                    oCmdNotDeleted.SetParameter("XilnexIsOpenPrice", "Y", True)
                                Else
                                    oCmdNotDeleted.SetParameter("XilnexIsOpenPrice", "N", True)
                                End If

                                If Record.isDisable.ToLower.Equals("true") Then
                                    oCmdNotDeleted.SetParameter("XilnexIsDisable", "Y", True)
                                Else
                                    oCmdNotDeleted.SetParameter("XilnexIsDisable", "N", True)
                                End If

                                oCmdNotDeleted.SetParameter("XilnexItemColor", Record.color, True)
                                oCmdNotDeleted.SetParameter("AcXilnexStockDivisionID", Record.division, True)

                                oCmdNotDeleted.SetParameter("XilnexGSTSupplyCode", Record.gstSupplyCode, True)
                                oCmdNotDeleted.SetParameter("XilnexGSTPurchaseCode", Record.gstPurchaseCode, True)
                                ' Dimensions are converted the same way as the prices: an
                                ' unparsable value throws and aborts the page before any of its
                                ' statements run.
                                oCmdNotDeleted.SetParameter("XilnexWeight", Convert.ToDecimal(Record.weight))
                                oCmdNotDeleted.SetParameter("XilnexHeight", Convert.ToDecimal(Record.height))
                                oCmdNotDeleted.SetParameter("XilnexLength", Convert.ToDecimal(Record.length))
                                oCmdNotDeleted.SetParameter("XilnexWidth", Convert.ToDecimal(Record.width))
                                oCmdNotDeleted.SetParameter("XilnexMatrixID", Record.matrixId, True)
                                oCmdNotDeleted.SetParameter("XilnexMatrixCode", Record.matrixCode, True)
                                oCmdNotDeleted.SetParameter("XilnexSellingPrice", Convert.ToDecimal(Record.sellingPrice))
                                If Record.isIgnoreDiscount.ToLower.Equals("true") Then
                                    oCmdNotDeleted.SetParameter("XilnexIsIgnoreDiscount", "Y", True)
                                Else
                                    oCmdNotDeleted.SetParameter("XilnexIsIgnoreDiscount", "N", True)
                                End If

                                oCmdNotDeleted.SetParameter("XilnexTarrifCode", Record.tariffCode, True)
                                oCmdNotDeleted.SetParameter("XilnexTarrifDescription", Record.tariffDescription, True)
                                oCmdNotDeleted.SetParameter("XilnexUOMFactor", Convert.ToDecimal(Record.uomFactor))
                                oCmdNotDeleted.SetParameter("XilnexPurchaseUnavailableRemark", Record.purchaseUnavailableRemark, True)
                                ' Reorder point and the warranty months below go through
                                ' Convert.ToInt32, not Convert.ToDecimal, so they bind as whole
                                ' numbers.
                                oCmdNotDeleted.SetParameter("XilnexReoderPoint", Convert.ToInt32(Record.reorderPoint))

                                If Record.goGlobal.ToLower.Equals("true") Then
                                    oCmdNotDeleted.SetParameter("XilnexGoGlobal", "Y", True)
                                Else
                                    oCmdNotDeleted.SetParameter("XilnexGoGlobal", "N", True)
                                End If

                                If Record.isBranchAssortment.ToLower.Equals("true") Then
                                    oCmdNotDeleted.SetParameter("XilnexIsBranchAssortment", "Y", True)
                                Else
                                    oCmdNotDeleted.SetParameter("XilnexIsBranchAssortment", "N", True)
                                End If

                                If Record.isReturnable.ToLower.Equals("true") Then
                                    oCmdNotDeleted.SetParameter("XilnexIsReturnable", "Y", True)
                                Else
                                    oCmdNotDeleted.SetParameter("XilnexIsReturnable", "N", True)
                                End If

                                oCmdNotDeleted.SetParameter("XilnexExpiryCalculation", Record.expiryCalculation, True)
                                oCmdNotDeleted.SetParameter("XilnexDaysBeforeExpiry", Record.daysBeforeExpiry, True)
                                ' Bound as it stands, without conversion, unlike the other numeric
                                ' fields.
                                oCmdNotDeleted.SetParameter("XilnexDaysInShelfLife", Record.shelfLifeInDays)

                                If Record.excludeServiceCharge.ToLower.Equals("true") Then
                                    oCmdNotDeleted.SetParameter("XilnexExcludeServiceCharge", "Y", True)
                                Else
                                    oCmdNotDeleted.SetParameter("XilnexExcludeServiceCharge", "N", True)
                                End If

                                If Record.batchControl.ToLower.Equals("true") Then
                                    oCmdNotDeleted.SetParameter("XilnexBatchControl", "Y", True)
                                Else
                                    oCmdNotDeleted.SetParameter("XilnexBatchControl", "N", True)
                                End If

                                oCmdNotDeleted.SetParameter("XilnexDefaultWarrantyMonth", Convert.ToInt32(Record.defaultWarrantyMonth))
                                oCmdNotDeleted.SetParameter("XilnexWarrantyGroup", Record.warrantyGroup, True)
                                oCmdNotDeleted.SetParameter("XilnexWarrantySerialNoPrefix", Record.warrantySerialNoPrefix, True)
                                oCmdNotDeleted.SetParameter("XilnexMaximumWarrantyMonth", Convert.ToInt32(Record.maximumWarrantyMonth))

                                oCmdNotDeleted.SetParameter("AcUserID", vAcUserID, True)
                            End With
                            ' Generated right after this record's parameters are set, so each
                            ' appended statement carries its own values.
                            RecordSqlTrans.AppendLine(oCmdNotDeleted.GenerateScript(False))
                        End If
                    Next 'record

                    ' A page with no items still produces BEGIN TRAN followed directly by COMMIT,
                    ' which is executed like any other page.
                    RecordSqlTrans.AppendLine("COMMIT")
                    lblProgress.Text = String.Format("Total records to be saved to database (AcXilnexStockCompany): {0} Deleted: {1} Non-Deleted: {2} Batch ID: {3}; Page: {4}", PageRecordsTotal.ToString("n0"), RecordCount_Deleted.ToString("n0"), RecordCount_NonDeleted.ToString("n0"), SyncStartDateStamp, PageNumber)
                    DoAddLog(lblProgress.Text)

                    System.Windows.Forms.Application.DoEvents()

                    ' The assembled text, which has no placeholders of its own, goes through
                    ' SymeTra and GenerateScript like every other statement before execution.
                    Dim AcItemSqlTrans As New SymeTra(RecordSqlTrans.ToString)
                    ' If this fails, the throw skips the header and detail writes and
                    ' SetLastSyncTimestampByType for this page, so the stored timestamp stays at
                    ' this page's start and the next run asks for the same changes again.
                    If oSmartXilnexDataManager.DoExecuteNonQuery(AcItemSqlTrans.GenerateScript(False), lsErr) = False Then
                        Throw New Exception(lsErr)
                    End If

                    'update header record
                    SyncEndDate = Now
                    oCmdAddActiveProcessQ.SetParameter("AcXilnexSyncStockDeltaMID", vSyncTriggerMid, True)
                    oCmdAddActiveProcessQ.SetParameter("AcXilnexStoreID", paramStore.AcXilnexStoreID, True)

                    oCmdAddActiveProcessQ.SetParameter("SyncStartDate", SyncStartDate)
                    oCmdAddActiveProcessQ.SetParameter("SyncEndDate", SyncEndDate)
                    oCmdAddActiveProcessQ.SetParameter("SyncLimit", SyncLimit)

                    ' SyncLastTimestamp holds the point this page was requested from;
                    ' ResponseLastTimestamp below holds where it ended, which becomes the next
                    ' request's start.
                    oCmdAddActiveProcessQ.SetParameter("SyncLastTimestamp", vSmartXilnexStore_SyncAPI_SyncItems_Params.StartTimeStamp, True)
                    oCmdAddActiveProcessQ.SetParameter("SyncTotalSize", TotalRecords)
                    oCmdAddActiveProcessQ.SetParameter("SyncTotalPage", PageNumber)

                    oCmdAddActiveProcessQ.SetParameter("SyncTotalDeleted", RecordsTotalDeleted)
                    oCmdAddActiveProcessQ.SetParameter("SyncTotalNonDeleted", RecordsTotalNonDeleted)

                    oCmdAddActiveProcessQ.SetParameter("IsSyncComplete", "Y", True)
                    oCmdAddActiveProcessQ.SetParameter("IsPosted", "N", True)
                    oCmdAddActiveProcessQ.SetParameter("IsError", "N", True)

                    oCmdAddActiveProcessQ.SetParameter("ResponseMessageJson", vSmartXilnexStore_SyncAPI_SyncItems_ResponseJson, True)
                    oCmdAddActiveProcessQ.SetParameter("ResponseLastTimestamp", vSmartXilnexStore_SyncAPI_SyncItems_Response.data.lastTimestamp, True)
                    ' Page counts now reflect the records just committed, replacing the zeros
                    ' written before the page was applied.
                    oCmdAddActiveProcessQ.SetParameter("ResponseRecords", RecordsTotal)
                    oCmdAddActiveProcessQ.SetParameter("ResponseRecordsDeleted", RecordCount_Deleted)
                    oCmdAddActiveProcessQ.SetParameter("ResponseRecordsNonDeleted", RecordCount_NonDeleted)

                    oCmdAddActiveProcessQ.SetParameter("AcUserID", vAcUserID, True)
                    If oSmartXilnexDataManager.DoExecuteNonQuery(oCmdAddActiveProcessQ.GenerateScript(False), lsErr) = False Then
                        Throw New Exception(lsErr)
                    End If

                    'detail

                    dtEndPage = Now
                    ' A fresh GUID per attempt makes each page a separate detail row; all of them
                    ' refer to this run's header through vSyncTriggerMid.
                    oCmdAddActiveProcessQDetail.SetParameter("AcXilnexSyncStockDeltaDID", Guid.NewGuid.ToString, True)
                    oCmdAddActiveProcessQDetail.SetParameter("AcXilnexSyncStockDeltaMID", vSyncTriggerMid, True)
                    oCmdAddActiveProcessQDetail.SetParameter("AcXilnexStoreID", paramStore.AcXilnexStoreID, True)
                    oCmdAddActiveProcessQDetail.SetParameter("PageNumber", PageNumber)

                    oCmdAddActiveProcessQDetail.SetParameter("SyncStartDate", dtStartPage)
                    oCmdAddActiveProcessQDetail.SetParameter("SyncEndDate", dtEndPage)
                    oCmdAddActiveProcessQDetail.SetParameter("SyncLimit", vSmartXilnexStore_SyncAPI_SyncItems_Params.Limit)

                    oCmdAddActiveProcessQDetail.SetParameter("SyncLastTimestamp", vSmartXilnexStore_SyncAPI_SyncItems_Params.StartTimeStamp, True)
                    ' A successful page is recorded as complete, posted and not in error.
                    oCmdAddActiveProcessQDetail.SetParameter("IsSyncComplete", "Y", True)
                    oCmdAddActiveProcessQDetail.SetParameter("IsPosted", "Y", True)
                    oCmdAddActiveProcessQDetail.SetParameter("IsError", "N", True)
                    oCmdAddActiveProcessQDetail.SetParameter("ResponseMessageJson", vSmartXilnexStore_SyncAPI_SyncItems_ResponseJson, True)
                    oCmdAddActiveProcessQDetail.SetParameter("ResponseLastTimestamp", vSmartXilnexStore_SyncAPI_SyncItems_Response.data.lastTimestamp, True)
                    oCmdAddActiveProcessQDetail.SetParameter("ResponseRecords", PageRecordsTotal)
                    oCmdAddActiveProcessQDetail.SetParameter("ResponseRecordsDeleted", RecordCount_Deleted)
                    oCmdAddActiveProcessQDetail.SetParameter("ResponseRecordsNonDeleted", RecordCount_NonDeleted)
                    oCmdAddActiveProcessQDetail.SetParameter("AcUserID", vAcUserID, True)

                    If oSmartXilnexDataManager.DoExecuteNonQuery(oCmdAddActiveProcessQDetail.GenerateScript(False), lsErr) = False Then
                        Throw New Exception(lsErr)
                    End If

                    ' Stored last, after the item script, header and detail writes have all
                    ' succeeded; a failure in any of them leaves the timestamp where it was, so
                    ' those changes are requested again later.
                    SetLastSyncTimestampByType(vSmartXilnexStore_SyncAPI_SyncItems_Response.data.lastTimestamp)
                Else
                    ' Both branches log the same text. The JSON part is whatever the failed call
                    ' left in the variable, which is empty if it set nothing, because the variable
                    ' is cleared before each request.
                    If vSmartXilnexStore_SyncAPI_SyncItems_Response IsNot Nothing Then
                        lblProgress.Text = String.Format("Failed to download stock records: Batch ID: {0}; Page: {1}{2}{3}", SyncStartDateStamp, PageNumber, vbCrLf, vSmartXilnexStore_SyncAPI_SyncItems_ResponseJson)
                        DoAddLog(lblProgress.Text)
                        System.Windows.Forms.Application.DoEvents()

                    Else
                        lblProgress.Text = String.Format("Failed to download stock records: Batch ID: {0}; Page: {1}{2}{3}", SyncStartDateStamp, PageNumber, vbCrLf, vSmartXilnexStore_SyncAPI_SyncItems_ResponseJson)
                        DoAddLog(lblProgress.Text)
                        System.Windows.Forms.Application.DoEvents()
                    End If

                    ' Failure detail row: IsError 'Y', zero counts and an empty
                    ' ResponseLastTimestamp. The timestamp is not advanced, so the next run starts
                    ' from the same point.
                    dtEndPage = Now
                    oCmdAddActiveProcessQDetail.SetParameter("AcXilnexSyncStockDeltaDID", Guid.NewGuid.ToString, True)
                    oCmdAddActiveProcessQDetail.SetParameter("AcXilnexSyncStockDeltaMID", vSyncTriggerMid, True)
                    oCmdAddActiveProcessQDetail.SetParameter("AcXilnexStoreID", paramStore.AcXilnexStoreID, True)
                    oCmdAddActiveProcessQDetail.SetParameter("PageNumber", PageNumber)

                    oCmdAddActiveProcessQDetail.SetParameter("SyncStartDate", dtStartPage)
                    oCmdAddActiveProcessQDetail.SetParameter("SyncEndDate", dtEndPage)
                    oCmdAddActiveProcessQDetail.SetParameter("SyncLimit", vSmartXilnexStore_SyncAPI_SyncItems_Params.Limit)

                    oCmdAddActiveProcessQDetail.SetParameter("SyncLastTimestamp", vSmartXilnexStore_SyncAPI_SyncItems_Params.StartTimeStamp, True)
                    oCmdAddActiveProcessQDetail.SetParameter("IsSyncComplete", "Y", True)
                    oCmdAddActiveProcessQDetail.SetParameter("IsPosted", "Y", True)
                    oCmdAddActiveProcessQDetail.SetParameter("IsError", "Y", True)
                    oCmdAddActiveProcessQDetail.SetParameter("ResponseMessageJson", vSmartXilnexStore_SyncAPI_SyncItems_ResponseJson, True)
                    oCmdAddActiveProcessQDetail.SetParameter("ResponseLastTimestamp", String.Empty, True)
                    oCmdAddActiveProcessQDetail.SetParameter("ResponseRecords", 0)
                    oCmdAddActiveProcessQDetail.SetParameter("ResponseRecordsDeleted", 0)
                    oCmdAddActiveProcessQDetail.SetParameter("ResponseRecordsNonDeleted", 0)
                    oCmdAddActiveProcessQDetail.SetParameter("AcUserID", vAcUserID, True)

                    ' A failure here throws into the Catch block, which rewrites the header as
                    ' failed.
                    If oSmartXilnexDataManager.DoExecuteNonQuery(oCmdAddActiveProcessQDetail.GenerateScript(False), lsErr) = False Then
                        Throw New Exception(lsErr)
                    End If
                End If

                ' The loop stops on the first page that returns no items. That empty page still
                ' goes through the success branch: it is logged with zero counts, sends an empty
                ' BEGIN TRAN/COMMIT script and passes its lastTimestamp to
                ' SetLastSyncTimestampByType. PageRecordsTotal is reset at the top of each pass and
                ' assigned only in the success branch, so a failed request leaves it at 0 and ends
                ' the loop.
                If PageRecordsTotal > 0 Then
                    ' Example: an API failure on page 3 writes the error detail row, leaves
                    ' PageRecordsTotal at 0 and ends the loop without an exception, so the run
                    ' then proceeds to the apply step.
                    DoProcess = True
                Else
                    DoProcess = False
                End If
            Loop

            lblProgress.Text = String.Format("Applying new and changes of stock...")
            DoAddLog(lblProgress.Text)
            System.Windows.Forms.Application.DoEvents()
            ' Runs only if this run deleted or upserted at least one record; a run whose first
            ' page is empty or fails skips it. It has its own error string, so lsErr is left
            ' untouched.
            If RecordsTotalDeleted > 0 Or RecordsTotalNonDeleted > 0 Then
                Dim lsApplyErr As String = String.Empty
                ' A failure here goes to the Catch block after the pages are committed and their
                ' timestamps stored, so a later run calls this step only if that run itself
                ' changes records.
                If oSmartXilnexDataManager.DoSaveToDatabase_Apply_XilnexStock(lsApplyErr) = False Then
                    Throw New Exception(lsApplyErr)
                End If
            End If

            ' On success the header keeps the state written after the last page: IsSyncComplete
            ' 'Y', IsPosted 'N', IsError 'N'.
            lblProgress.Text = "Process completed."
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            'mark the header record as failed
            SyncEndDate = Now
            ' The caught exception is not rethrown. When this write succeeds, DoSyncData returns
            ' normally and the failure shows as IsError = 'Y' on the header row and in
            ' SyncErrorLog. When this write fails, lsErr is thrown instead and ex is not passed on.
            oCmdAddActiveProcessQ.SetParameter("AcXilnexSyncStockDeltaMID", vSyncTriggerMid, True)
            oCmdAddActiveProcessQ.SetParameter("AcXilnexStoreID", paramStore.AcXilnexStoreID, True)

            oCmdAddActiveProcessQ.SetParameter("SyncStartDate", SyncStartDate)
            oCmdAddActiveProcessQ.SetParameter("SyncEndDate", SyncEndDate)
            oCmdAddActiveProcessQ.SetParameter("SyncLimit", SyncLimit)

            ' Holds the start timestamp of the page being handled when the failure happened.
            oCmdAddActiveProcessQ.SetParameter("SyncLastTimestamp", vSmartXilnexStore_SyncAPI_SyncItems_Params.StartTimeStamp, True)
            ' Totals are those of the pages processed so far. Pages committed earlier in this run
            ' stay in AcXilnexStockCompany, and their timestamps have already been stored.
            ' Per-page results remain in the detail rows.
            oCmdAddActiveProcessQ.SetParameter("SyncTotalSize", TotalRecords)
            oCmdAddActiveProcessQ.SetParameter("SyncTotalPage", PageNumber)

            oCmdAddActiveProcessQ.SetParameter("SyncTotalDeleted", RecordsTotalDeleted)
            oCmdAddActiveProcessQ.SetParameter("SyncTotalNonDeleted", RecordsTotalNonDeleted)

            ' IsSyncComplete 'N' replaces the 'Y' written by earlier pages, and the response
            ' fields are reset to empty and zero.
            oCmdAddActiveProcessQ.SetParameter("IsSyncComplete", "N", True)
            oCmdAddActiveProcessQ.SetParameter("IsPosted", "N", True)
            oCmdAddActiveProcessQ.SetParameter("IsError", "Y", True)

            oCmdAddActiveProcessQ.SetParameter("ResponseMessageJson", vSmartXilnexStore_SyncAPI_SyncItems_ResponseJson, True)
            oCmdAddActiveProcessQ.SetParameter("ResponseLastTimestamp", String.Empty, True)
            oCmdAddActiveProcessQ.SetParameter("ResponseRecords", 0)
            oCmdAddActiveProcessQ.SetParameter("ResponseRecordsDeleted", 0)
            oCmdAddActiveProcessQ.SetParameter("ResponseRecordsNonDeleted", 0)

            oCmdAddActiveProcessQ.SetParameter("AcUserID", vAcUserID, True)
            If oSmartXilnexDataManager.DoExecuteNonQuery(oCmdAddActiveProcessQ.GenerateScript(False), lsErr) = False Then
                Throw New Exception(lsErr)
            End If
            ' Reached only after the failure header write succeeds; only the exception message is
            ' kept, not its type or stack trace.
            SyncErrorLog.AppendLine(ex.Message)
        End Try

    End Sub

End Class

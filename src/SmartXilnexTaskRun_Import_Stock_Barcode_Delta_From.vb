Imports System.Data.SqlClient
Imports FlexCel.Core
Imports Stimulsoft.Report.Components
Imports System.Text

''' <summary>
''' Pulls barcode lookup changes for one store page by page, starting from a stored last-sync
''' timestamp, and applies them to the AcXilnexStockBarcode table, then runs one stock apply step.
''' DoSyncData first writes a header row keyed by the run's start time. For each page it then
''' downloads up to 400 records, rewrites the header with running totals, commits the page's deletes
''' and saves in one script, writes a child row for the page and stores the response's last
''' timestamp. The loop stops on the first page that comes back empty or fails to download. Any
''' failure inside the loop or the stock step is caught and recorded by rewriting the same header
''' row with IsError set.
''' </summary>
Public Class SmartXilnexTaskRun_Import_Stock_Barcode_Delta_From
    Inherits SmartXilnexTaskBase

    Private myConnection As New SqlClient.SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        Me.AcXilnexTaskMID = SmartXilnexTaskBase.SmartXilnexTaskEnum.XILNEX_IMPORT_STOCK_BARCODE_DELTA_FROM
    End Sub

    ''' <summary>
    ''' Runs one whole delta import. The header row is written before the loop, rewritten twice per
    ''' successful page and once more on failure, always under the same key. The command objects are
    ''' built once and refilled for each write, so each GenerateScript call must follow a full set
    ''' of SetParameter calls for that write.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' The millisecond format makes this string both the header key and the Batch ID in every
        ' message. The key is therefore unique only to the millisecond.
        Dim vSyncProcessStartDateStr As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim vSyncProcessPageNumber As Integer = 0

        Dim vMySmartXilnexStore As SmartXilnexStore = Me.MySmartXilnexStore
        Dim vXilnexhManager As New ValbeRo.SmartXilnexManager(vMySmartXilnexStore)
        ' The same limit goes into the header row, every page request and every child row.
        Dim vSyncLimit As Integer = 400

        Dim SyncParams As New SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Params
        Dim SyncResponse As SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Response = Nothing
        Dim SyncResponseJson As String = String.Empty

        ' The header key reuses the start time text that also labels every progress message as the
        ' Batch ID.
        Dim vSyncProcessMID As String = vSyncProcessStartDateStr
        Dim vSyncProcessCompanyID As String = AcCompanyID
        Dim vSyncProcessUser As String = "PROCESS MANAGER"

        'MODIFIED: 18 AUG 2022 : Change to local function
        Dim vXilnexDataManager As New SmartXilnexDataManager(Me.myDBConnection.DBConnectionString)
        Dim vMessage As String = String.Empty
        '----------------------------------------------------------------------------------------------

        lblProgress.Text = $"Generating download process header: {vSyncProcessStartDateStr}..."
        DoAddLog(lblProgress.Text)
        Application.DoEvents()

        ' Start and end are both set to Now here, so the first header write records a zero-length
        ' span. Only vSyncEndDate moves later.
        Dim vSyncStartDate As Date = Now
        Dim vSyncEndDate As Date = Now

        ' Every header write uses the same key, vSyncProcessMID, and sets every parameter again
        ' rather than relying on values left from the previous write.
        Dim vsmCmd_ParentSync As New SymeTra("EXEC pfAcXilnexSyncStockBarcodeDeltaMAddNewUpdateExists " &
                                           "@AcXilnexSyncStockBarcodeDeltaMID#s, " &
                                           "@AcXilnexStoreID#s, " &
                                           "@SyncStartDate#t, " &
                                           "@SyncEndDate#t, " &
                                           "@SyncLimit#n, " &
                                           "@SyncLastTimestamp#s, " &
                                           "@SyncTotalSize#n, " &
                                           "@SyncTotalPage#n, " &
                                           "@SyncTotalDeleted#n, " &
                                           "@SyncTotalNonDeleted#n, " &
                                           "@IsSyncComplete#s, " &
                                           "@IsPosted#s, " &
                                           "@IsError#s, " &
                                           "@ResponseMessageJson#s, " &
                                           "@ResponseLastTimestamp#s, " &
                                           "@ResponseRecords#n, " &
                                           "@ResponseRecordsDeleted#n, " &
                                           "@ResponseRecordsNonDeleted#n, " &
                                           "@AcUserID#s")
        Dim vsmCmd_ChildSync As New SymeTra("EXEC pfAcXilnexSyncStockBarcodeDeltaDAddNewUpdateExists " &
                                                 "@AcXilnexSyncStockBarcodeDeltaDID#s, " &
                                                 "@AcXilnexSyncStockBarcodeDeltaMID#s, " &
                                                 "@AcXilnexStoreID#s, " &
                                                 "@PageNumber#n, " &
                                                 "@SyncStartDate#t, " &
                                                 "@SyncEndDate#t, " &
                                                 "@SyncLimit#n, " &
                                                 "@SyncLastTimestamp#s, " &
                                                 "@IsSyncComplete#n, " &
                                                 "@IsPosted#s, " &
                                                 "@IsError#s, " &
                                                 "@ResponseMessageJson#s, " &
                                                 "@ResponseLastTimestamp#s, " &
                                                 "@ResponseRecords#n, " &
                                                 "@ResponseRecordsDeleted#n, " &
                                                 "@ResponseRecordsNonDeleted#n, " &
                                                 "@AcUserID#s")

        vsmCmd_ParentSync.SetParameter("AcXilnexSyncStockBarcodeDeltaMID", vSyncProcessMID, True)
        vsmCmd_ParentSync.SetParameter("AcXilnexStoreID", vMySmartXilnexStore.AcXilnexStoreID, True)
        vsmCmd_ParentSync.SetParameter("SyncStartDate", vSyncStartDate)
        vsmCmd_ParentSync.SetParameter("SyncEndDate", vSyncEndDate)
        vsmCmd_ParentSync.SetParameter("SyncLimit", vSyncLimit)
        ' Before any page is fetched, the header records the stored starting timestamp. Later
        ' writes use SyncParams.StartTimeStamp, the value the current page was actually requested
        ' from.
        vsmCmd_ParentSync.SetParameter("SyncLastTimestamp", GetLastSyncTimestampByType, True)
        vsmCmd_ParentSync.SetParameter("SyncTotalSize", 0)
        vsmCmd_ParentSync.SetParameter("SyncTotalPage", 0)
        vsmCmd_ParentSync.SetParameter("SyncTotalDeleted", 0)
        vsmCmd_ParentSync.SetParameter("SyncTotalNonDeleted", 0)
        vsmCmd_ParentSync.SetParameter("IsSyncComplete", "N", True)
        vsmCmd_ParentSync.SetParameter("IsPosted", "N", True)
        vsmCmd_ParentSync.SetParameter("IsError", "N", True)
        vsmCmd_ParentSync.SetParameter("ResponseMessageJson", "", True)
        vsmCmd_ParentSync.SetParameter("ResponseLastTimestamp", "", True)
        vsmCmd_ParentSync.SetParameter("ResponseRecords", 0)
        vsmCmd_ParentSync.SetParameter("ResponseRecordsDeleted", 0)
        vsmCmd_ParentSync.SetParameter("ResponseRecordsNonDeleted", 0)
        vsmCmd_ParentSync.SetParameter("AcUserID", vSyncProcessUser, True)

        ' This is outside the Try block. If the first header write fails, the exception goes to
        ' the caller and no error header is written.
        If vXilnexDataManager.DoExecuteNonQuery(vsmCmd_ParentSync.GenerateScript, vMessage) = False Then
            Throw New Exception(vMessage)
        End If

        ' These run totals are declared outside the Try so that the Catch can still write them
        ' into the error header. They hold whatever had been counted up to the failure.
        Dim vTotalSyncRecordCount As Integer = 0
        Dim vTotalSyncRecordCountDeleted As Integer = 0
        Dim vTotalSyncRecordCountNonDeleted As Integer = 0
        Try
            Dim vTotalNewRecordCount As Integer = 0
            Dim vTotalNewRecordCountDeleted As Integer = 0
            Dim vTotalNewRecordCountNonDeleted As Integer = 0
            ' vTotalCount drives the loop test below. It is reset to 0 at the top of each pass and
            ' only a successful download sets it, so a failed download ends the loop.
            Dim vTotalCount As Integer = 0

            Dim vIsMoreData As Boolean = True
            While vIsMoreData = True
                vSyncProcessPageNumber += 1
                ' The per-page counters are reset here, while the Sync totals declared above keep
                ' adding across pages.
                vTotalNewRecordCountDeleted = 0
                vTotalNewRecordCountNonDeleted = 0
                vTotalCount = 0
                SyncResponse = Nothing
                SyncResponseJson = String.Empty
                ' The limit of 400 is sent with every request. Pages are not assumed to be full,
                ' and only an empty page stops the loop.
                SyncParams.Limit = vSyncLimit
                ' The start point is read again for every page. SyncParams is not advanced from
                ' the response anywhere else, so paging depends on the SetLastSyncTimestampByType
                ' call at the end of each successful page.
                SyncParams.StartTimeStamp = GetLastSyncTimestampByType()

                lblProgress.Text = $"Downloading records: Batch ID: {vSyncProcessStartDateStr}; Page: {vSyncProcessPageNumber}"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                ' The child start time is taken before the download request, so the child row's
                ' span includes the request time.
                Dim vSyncStartDateChild As Date = Now
                Dim vSyncEndDateChild As Date = Now

                'MODIFIED: 29 DEC 2022 : add sync limit
                If vXilnexhManager.DoSyncAPI_SyncBarcodeLookup_ByStartTimestampAndLimit(SyncParams, SyncResponse, SyncResponseJson) = True Then
                    '-----------------------------------------------------------------------------------------
                    AddToTaskLog(vSyncProcessStartDateStr, vSyncProcessPageNumber, SyncResponse.data.barcodeLookups.Count, SyncResponse.data.barcodeLookups.Count, 0, SyncResponseJson)


                    Dim vRowCount As Integer = 0
                    Dim vSaveCount As Integer = 0

                    vTotalCount = SyncResponse.data.barcodeLookups.Count
                    ' vTotalNewRecordCount holds this page's count only, while
                    ' vTotalSyncRecordCount adds across pages. For example, pages of 400 and 150
                    ' give 150 and 550 after the second page.
                    vTotalNewRecordCount = vTotalCount
                    vTotalSyncRecordCount += vTotalCount

                    ' The progress bar is rescaled on every page to that page's record count.
                    pbarMaster.Properties.Maximum = vTotalCount
                    pbarMaster.Position = 0

                    lblProgress.Text = $"Processing records: {vSaveCount.ToString("n0")} of {vTotalCount.ToString("n0")} Batch ID: {vSyncProcessStartDateStr}; Page: {vSyncProcessPageNumber}"
                    Application.DoEvents()

                    '-- UPDATE LOG (BEGIN) ------------------------------------------------------------------------------------------------------------------------------------------------------
                    vsmCmd_ParentSync.SetParameter("AcXilnexSyncStockBarcodeDeltaMID", vSyncProcessMID, True)
                    vsmCmd_ParentSync.SetParameter("AcXilnexStoreID", vMySmartXilnexStore.AcXilnexStoreID, True)
                    vsmCmd_ParentSync.SetParameter("SyncStartDate", vSyncStartDate)
                    vsmCmd_ParentSync.SetParameter("SyncEndDate", vSyncEndDate)
                    vsmCmd_ParentSync.SetParameter("SyncLimit", vSyncLimit)
                    vsmCmd_ParentSync.SetParameter("SyncLastTimestamp", SyncParams.StartTimeStamp, True)
                    vsmCmd_ParentSync.SetParameter("SyncTotalSize", vTotalSyncRecordCount)
                    vsmCmd_ParentSync.SetParameter("SyncTotalPage", vSyncProcessPageNumber)
                    vsmCmd_ParentSync.SetParameter("SyncTotalDeleted", vTotalSyncRecordCountDeleted)
                    vsmCmd_ParentSync.SetParameter("SyncTotalNonDeleted", vTotalSyncRecordCountNonDeleted)
                    vsmCmd_ParentSync.SetParameter("IsSyncComplete", "Y", True)
                    vsmCmd_ParentSync.SetParameter("IsPosted", "N", True)
                    vsmCmd_ParentSync.SetParameter("IsError", "N", True)
                    vsmCmd_ParentSync.SetParameter("ResponseMessageJson", SyncResponseJson, True)
                    vsmCmd_ParentSync.SetParameter("ResponseLastTimestamp", SyncResponse.data.lastTimestamp, True)
                    vsmCmd_ParentSync.SetParameter("ResponseRecords", vTotalNewRecordCount)
                    vsmCmd_ParentSync.SetParameter("ResponseRecordsDeleted", vTotalNewRecordCountDeleted)
                    vsmCmd_ParentSync.SetParameter("ResponseRecordsNonDeleted", vTotalNewRecordCountNonDeleted)
                    vsmCmd_ParentSync.SetParameter("AcUserID", vSyncProcessUser, True)

                    If vXilnexDataManager.DoExecuteNonQuery(vsmCmd_ParentSync.GenerateScript, vMessage) = False Then
                        Throw New Exception(vMessage)
                    End If

                    ' Both commands are refilled for each row. GenerateScript is called right
                    ' after each row's values are set, so each appended line carries that row's
                    ' values before the next row overwrites them.
                    Dim vsmCmd_DeleteStockBarcodeXilnex = New SymeTra("DELETE AcXilnexStockBarcode " &
                                                                           "WHERE AcXilnexStockBarcodeID = @AcXilnexStockBarcodeID#l ")
                    Dim vsmCmdSaveStockBarcodeXilnex = New SymeTra("EXEC pfAcXilnexStockBarcodeAddNewUpdateExists  " &
                                                                         "@AcXilnexStockBarcodeID#s, " &
                                                                         "@AcXilnexItemID#s, " &
                                                                         "@XilnexBarcode#s, " &
                                                                         "@XilnexDeleted#s, " &
                                                                         "@XilnexMatrixID#s, " &
                                                                         "@XilnexMatrixBarcode#s, " &
                                                                         "@XilnexBatchNo#s, " &
                                                                         "@AcUserID#s")
                    Dim vsmCmdStringBuilder As New StringBuilder
                    ' Every delete and save for this page goes into one script wrapped in BEGIN
                    ' TRAN/COMMIT. That script is sent in a single call after the loop over the
                    ' page's rows.
                    vsmCmdStringBuilder.AppendLine("BEGIN TRAN")

                    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------

                    '-- ADD UPDATE IGNORE (BEGIN) ---------------------------------------------------------
                    For Each vBarcodeLookup As SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Data_BarcodeLookups In SyncResponse.data.barcodeLookups
                        ' vSaveCount counts every row, deleted or not, so the progress text
                        ' reaches vTotalCount at the end of the page.
                        vSaveCount += 1

                        lblProgress.Text = $"Processing records: {vSaveCount.ToString("n0")} of {vTotalCount.ToString("n0")} Batch ID: {vSyncProcessStartDateStr}; Page: {vSyncProcessPageNumber}"
                        pbarMaster.Position += 1
                        Application.DoEvents()

                        ' Only the exact lowercase string "true" removes the row. Any other
                        ' spelling, such as "True", falls to the save branch below, where the
                        ' case-insensitive check stores it with XilnexDeleted = "Y".
                        If vBarcodeLookup.deleted = "true" Then
                            vTotalNewRecordCountDeleted += 1
                            vTotalSyncRecordCountDeleted += 1

                            ' Deletes match on the id as passed to a #l parameter, while the save
                            ' path passes the same id as text.
                            vsmCmd_DeleteStockBarcodeXilnex.SetParameter("AcXilnexStockBarcodeID", vBarcodeLookup.id)
                            ' Each delete is only appended here. Nothing reaches the database
                            ' until the whole page script runs after the loop.
                            vsmCmdStringBuilder.AppendLine(vsmCmd_DeleteStockBarcodeXilnex.GenerateScript)

                        Else
                            vRowCount += 1
                            vTotalNewRecordCountNonDeleted += 1
                            vTotalSyncRecordCountNonDeleted += 1

                            With vsmCmdSaveStockBarcodeXilnex
                                ' The id and item id are converted to text for the save procedure.
                                .SetParameter("AcXilnexStockBarcodeID", vBarcodeLookup.id.ToString, True)
                                .SetParameter("AcXilnexItemID", vBarcodeLookup.itemId.ToString, True)
                                .SetParameter("XilnexBarcode", vBarcodeLookup.barcode.Trim, True)

                                ' Only values that are not exactly "true" reach this branch, so
                                ' "Y" is stored only for other spellings of true.
                                If vBarcodeLookup.deleted.ToLower.Equals("true") = True Then
                                    .SetParameter("XilnexDeleted", "Y", True)
                                Else
                                    .SetParameter("XilnexDeleted", "N", True)
                                End If

                                ' Missing matrix and batch values are stored as empty strings
                                ' rather than nulls.
                                If vBarcodeLookup.matrixId IsNot Nothing Then
                                    .SetParameter("XilnexMatrixID", vBarcodeLookup.matrixId, True)
                                Else
                                    .SetParameter("XilnexMatrixID", String.Empty, True)
                                End If

                                If vBarcodeLookup.matrixBarcode IsNot Nothing Then
                                    .SetParameter("XilnexMatrixBarcode", vBarcodeLookup.matrixBarcode, True)
                                Else
                                    .SetParameter("XilnexMatrixBarcode", String.Empty, True)
                                End If

                                If vBarcodeLookup.batchNo IsNot Nothing Then
                                    .SetParameter("XilnexBatchNo", vBarcodeLookup.batchNo, True)
                                Else
                                    .SetParameter("XilnexBatchNo", String.Empty, True)
                                End If
                                ' The save line is generated after the last parameter is set, so
                                ' every field belongs to this row.
                                .SetParameter("AcUserID", vSyncProcessUser, True)
                            End With
                            vsmCmdStringBuilder.AppendLine(vsmCmdSaveStockBarcodeXilnex.GenerateScript)

                        End If
                    Next

                    ' With no rows, the script is just BEGIN TRAN followed by COMMIT and still
                    ' runs. An empty final page therefore still performs both header writes and
                    ' the child write.
                    vsmCmdStringBuilder.AppendLine("COMMIT")

                    lblProgress.Text = $"Total records to be saved to database (AcXilnexStockBarcode): {vTotalCount.ToString("n0")} Deleted: {vTotalNewRecordCountDeleted.ToString("n0")} Non-Deleted: {vTotalNewRecordCountNonDeleted.ToString("n0")} Batch ID: {vSyncProcessStartDateStr}; Page: {vSyncProcessPageNumber}"
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    ' The entire page, up to 400 statements, is sent in one DoExecuteNonQuery
                    ' call. If it fails, the exception goes to the Catch, and pages committed
                    ' earlier stay in place.
                    Dim vsmCmdTest = New SymeTra(vsmCmdStringBuilder.ToString)
                    If vXilnexDataManager.DoExecuteNonQuery(vsmCmdTest.GenerateScript, vMessage) = False Then
                        Throw New Exception(vMessage)
                    End If

                    ' vSyncEndDate moves forward after each saved page, while vSyncStartDate stays
                    ' at the run's start, so the header spans the whole run.
                    vSyncEndDate = Now

                    ' The second header rewrite repeats the first with the new end time and with
                    ' deleted and non-deleted totals that now include this page.
                    vsmCmd_ParentSync.SetParameter("AcXilnexSyncStockBarcodeDeltaMID", vSyncProcessMID, True)
                    vsmCmd_ParentSync.SetParameter("AcXilnexStoreID", vMySmartXilnexStore.AcXilnexStoreID, True)
                    vsmCmd_ParentSync.SetParameter("SyncStartDate", vSyncStartDate)
                    vsmCmd_ParentSync.SetParameter("SyncEndDate", vSyncEndDate)
                    vsmCmd_ParentSync.SetParameter("SyncLimit", vSyncLimit)
                    vsmCmd_ParentSync.SetParameter("SyncLastTimestamp", SyncParams.StartTimeStamp, True)
                    vsmCmd_ParentSync.SetParameter("SyncTotalSize", vTotalSyncRecordCount)
                    vsmCmd_ParentSync.SetParameter("SyncTotalPage", vSyncProcessPageNumber)
                    vsmCmd_ParentSync.SetParameter("SyncTotalDeleted", vTotalSyncRecordCountDeleted)
                    vsmCmd_ParentSync.SetParameter("SyncTotalNonDeleted", vTotalSyncRecordCountNonDeleted)
                    vsmCmd_ParentSync.SetParameter("IsSyncComplete", "Y", True)
                    vsmCmd_ParentSync.SetParameter("IsPosted", "N", True)
                    vsmCmd_ParentSync.SetParameter("IsError", "N", True)
                    vsmCmd_ParentSync.SetParameter("ResponseMessageJson", SyncResponseJson, True)
                    vsmCmd_ParentSync.SetParameter("ResponseLastTimestamp", SyncResponse.data.lastTimestamp, True)
                    vsmCmd_ParentSync.SetParameter("ResponseRecords", vTotalNewRecordCount)
                    vsmCmd_ParentSync.SetParameter("ResponseRecordsDeleted", vTotalNewRecordCountDeleted)
                    vsmCmd_ParentSync.SetParameter("ResponseRecordsNonDeleted", vTotalNewRecordCountNonDeleted)
                    vsmCmd_ParentSync.SetParameter("AcUserID", vSyncProcessUser, True)

                    If vXilnexDataManager.DoExecuteNonQuery(vsmCmd_ParentSync.GenerateScript, vMessage) = False Then
                        Throw New Exception(vMessage)
                    End If

                    ' The child end time is taken after the page script and both header writes, so
                    ' the child span covers download, save and logging.
                    vSyncEndDateChild = Now

                    ' Each page gets its own child row under the header, keyed by a new GUID and
                    ' numbered by page. The empty page that ends the loop gets one too.
                    vsmCmd_ChildSync.SetParameter("AcXilnexSyncStockBarcodeDeltaDID", System.Guid.NewGuid.ToString, True)
                    vsmCmd_ChildSync.SetParameter("AcXilnexSyncStockBarcodeDeltaMID", vSyncProcessMID, True)
                    vsmCmd_ChildSync.SetParameter("AcXilnexStoreID", vMySmartXilnexStore.AcXilnexStoreID, True)
                    vsmCmd_ChildSync.SetParameter("PageNumber", vSyncProcessPageNumber)
                    vsmCmd_ChildSync.SetParameter("SyncStartDate", vSyncStartDateChild)
                    vsmCmd_ChildSync.SetParameter("SyncEndDate", vSyncEndDateChild)
                    vsmCmd_ChildSync.SetParameter("SyncLimit", SyncParams.Limit)
                    vsmCmd_ChildSync.SetParameter("SyncLastTimestamp", SyncParams.StartTimeStamp, True)
                    vsmCmd_ChildSync.SetParameter("IsSyncComplete", "Y", True)
                    vsmCmd_ChildSync.SetParameter("IsPosted", "Y", True)
                    vsmCmd_ChildSync.SetParameter("IsError", "N", True)
                    vsmCmd_ChildSync.SetParameter("ResponseMessageJson", SyncResponseJson, True)
                    vsmCmd_ChildSync.SetParameter("ResponseLastTimestamp", SyncResponse.data.lastTimestamp, True)
                    ' The child row takes this page's counts, while the header holds the run
                    ' totals.
                    vsmCmd_ChildSync.SetParameter("ResponseRecords", vTotalCount)
                    vsmCmd_ChildSync.SetParameter("ResponseRecordsDeleted", vTotalNewRecordCountDeleted)
                    vsmCmd_ChildSync.SetParameter("ResponseRecordsNonDeleted", vTotalNewRecordCountNonDeleted)
                    vsmCmd_ChildSync.SetParameter("AcUserID", vSyncProcessUser, True)

                    If vXilnexDataManager.DoExecuteNonQuery(vsmCmd_ChildSync.GenerateScript, vMessage) = False Then
                        Throw New Exception(vMessage)
                    End If

                    '' MODIFIED 2023-02-17 : ADDED CODE TO STORE THE LAST SYNC TIMESTAMP
                    SetLastSyncTimestampByType(SyncResponse.data.lastTimestamp)
                Else 'if error occured
                    ' Both branches write the same message. SyncResponseJson holds whatever the
                    ' download call left in it, which may be empty.
                    If SyncResponse IsNot Nothing Then
                        lblProgress.Text = $"Failed to download barcode records: Batch ID: {vSyncProcessStartDateStr}; Page: {vSyncProcessPageNumber}{vbNewLine}{SyncResponseJson}"
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()
                    Else
                        lblProgress.Text = $"Failed to download barcode records: Batch ID: {vSyncProcessStartDateStr}; Page: {vSyncProcessPageNumber}{vbNewLine}{SyncResponseJson}"
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()
                    End If

                    'add to child table
                    vSyncEndDateChild = Now

                    ' The failed page gets a child row with IsError = "Y", zero counts, an empty
                    ' last timestamp and the raw response text.
                    vsmCmd_ChildSync.SetParameter("AcXilnexSyncStockBarcodeDeltaDID", System.Guid.NewGuid.ToString, True)
                    vsmCmd_ChildSync.SetParameter("AcXilnexSyncStockBarcodeDeltaMID", vSyncProcessMID, True)
                    vsmCmd_ChildSync.SetParameter("AcXilnexStoreID", vMySmartXilnexStore.AcXilnexStoreID, True)
                    vsmCmd_ChildSync.SetParameter("PageNumber", vSyncProcessPageNumber)
                    vsmCmd_ChildSync.SetParameter("SyncStartDate", vSyncStartDateChild)
                    vsmCmd_ChildSync.SetParameter("SyncEndDate", vSyncEndDateChild)
                    vsmCmd_ChildSync.SetParameter("SyncLimit", SyncParams.Limit)
                    vsmCmd_ChildSync.SetParameter("SyncLastTimestamp", SyncParams.StartTimeStamp, True)
                    vsmCmd_ChildSync.SetParameter("IsSyncComplete", "Y", True)
                    vsmCmd_ChildSync.SetParameter("IsPosted", "Y", True)
                    vsmCmd_ChildSync.SetParameter("IsError", "Y", True)
                    vsmCmd_ChildSync.SetParameter("ResponseMessageJson", SyncResponseJson, True)
                    vsmCmd_ChildSync.SetParameter("ResponseLastTimestamp", String.Empty, True)
                    vsmCmd_ChildSync.SetParameter("ResponseRecords", 0)
                    vsmCmd_ChildSync.SetParameter("ResponseRecordsDeleted", 0)
                    vsmCmd_ChildSync.SetParameter("ResponseRecordsNonDeleted", 0)
                    vsmCmd_ChildSync.SetParameter("AcUserID", vSyncProcessUser, True)

                    ' A failure writing this error row becomes an exception, and the Catch then
                    ' records the error on the header too.
                    If vXilnexDataManager.DoExecuteNonQuery(vsmCmd_ChildSync.GenerateScript, vMessage) = False Then
                        Throw New Exception(vMessage)
                    End If
                End If

                'Are there more data to fetch?
                If vTotalCount > 0 Then
                    vIsMoreData = True
                Else
                    vIsMoreData = False
                End If

            End While

            '-------------------------

            lblProgress.Text = String.Format("Applying new and changes of stock...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            ' Stock is applied once, after all pages, and only if at least one barcode was deleted
            ' or saved during the run. A delta with no changes skips it.
            If vTotalSyncRecordCountDeleted > 0 Or vTotalSyncRecordCountNonDeleted > 0 Then
                Dim vMessageUpdateStockQty As String = String.Empty
                ' A failure here is thrown into the Catch, so the header is marked as an error
                ' even though every page's rows were already committed.
                If vXilnexDataManager.DoSaveToDatabase_Apply_XilnexStock(vMessageUpdateStockQty) = False Then
                    Throw New Exception(vMessageUpdateStockQty)
                End If
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()
        Catch ex As Exception
            ' vSyncProcessPageNumber is the page being handled when the failure happened, or the
            ' last page if the stock step failed.
            lblProgress.Text = $"Failed to process barcode records: Batch ID: {vSyncProcessStartDateStr}; Page: {vSyncProcessPageNumber}{vbNewLine}{ex.Message}"
            DoAddLog(lblProgress.Text)
            ' The error header's span runs from the run's start to the moment of failure.
            vSyncEndDate = Now

            vsmCmd_ParentSync.SetParameter("AcXilnexSyncStockBarcodeDeltaMID", vSyncProcessMID, True)
            vsmCmd_ParentSync.SetParameter("AcXilnexStoreID", vMySmartXilnexStore.AcXilnexStoreID, True)
            vsmCmd_ParentSync.SetParameter("SyncStartDate", vSyncStartDate)
            vsmCmd_ParentSync.SetParameter("SyncEndDate", vSyncEndDate)
            vsmCmd_ParentSync.SetParameter("SyncLimit", vSyncLimit)
            ' SyncParams.StartTimeStamp here is the start point of the last page requested, not
            ' the stored starting timestamp from the first header write.
            vsmCmd_ParentSync.SetParameter("SyncLastTimestamp", SyncParams.StartTimeStamp, True)
            vsmCmd_ParentSync.SetParameter("SyncTotalSize", vTotalSyncRecordCount)
            vsmCmd_ParentSync.SetParameter("SyncTotalPage", vSyncProcessPageNumber)
            vsmCmd_ParentSync.SetParameter("SyncTotalDeleted", vTotalSyncRecordCountDeleted)
            vsmCmd_ParentSync.SetParameter("SyncTotalNonDeleted", vTotalSyncRecordCountNonDeleted)
            ' The run totals are kept, while the per-response counts and last timestamp are
            ' cleared, and the header is flagged incomplete with IsError set.
            vsmCmd_ParentSync.SetParameter("IsSyncComplete", "N", True)
            vsmCmd_ParentSync.SetParameter("IsPosted", "N", True)
            vsmCmd_ParentSync.SetParameter("IsError", "Y", True)
            vsmCmd_ParentSync.SetParameter("ResponseMessageJson", SyncResponseJson, True)
            vsmCmd_ParentSync.SetParameter("ResponseLastTimestamp", String.Empty, True)
            vsmCmd_ParentSync.SetParameter("ResponseRecords", 0)
            vsmCmd_ParentSync.SetParameter("ResponseRecordsDeleted", 0)
            vsmCmd_ParentSync.SetParameter("ResponseRecordsNonDeleted", 0)
            vsmCmd_ParentSync.SetParameter("AcUserID", vSyncProcessUser, True)

            ' The original exception is not rethrown. It leaves DoSyncData only if this error
            ' header write also fails, and in that case the new exception carries the database
            ' message instead.
            If vXilnexDataManager.DoExecuteNonQuery(vsmCmd_ParentSync.GenerateScript, vMessage) = False Then
                Throw New Exception(vMessage)
            End If
            ' Otherwise the failure reaches the caller only through SyncErrorLog, with one line
            ' per failed run.
            SyncErrorLog.AppendLine(ex.Message)
        End Try

    End Sub

End Class

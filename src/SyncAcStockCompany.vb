' Copies stock company records from a parent database into a branch database, as one sync module
' built on SmartSyncBase. The constructor tags the module as the stock company sync, and
' RunProcess hands control to the base, which leads to DoSyncData. DoSyncData reads the parent's
' list through one stored procedure and pushes each row to the branch through another, adding
' extra parameters by the branch's recorded system version, which IsVersionAtLeast compares. Stock
' whose costing method is "FIXED COST" also gets fixed cost history handled on the branch,
' replaced by the parent's history in a transaction when the settings ask for it. Errors do not
' stop the run: each one sets SyncStatus to Failed, appends to SyncErrorLog, and the loop moves
' on.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports SmartAccLibrary
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Public Class SyncAcStockCompany
    Inherits SmartSyncBase

    ''' <summary>
    ''' Adds nothing to the base run, so any change in how the sync starts or reports belongs in
    ''' SmartSyncBase or in DoSyncData.
    ''' </summary>
    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' The sync ID is set here, before any run, so the base class already knows which module it is
    ''' driving when RunProcess is first called.
    ''' </summary>
    Sub New()
        'Specify Main Table Involved By Sync Module
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockCompany
    End Sub

    Protected Overrides Sub DoSyncData()
        Dim mParentConnection As SqlConnection
        Dim mBranchConnection As SqlConnection

        ' The base work runs first, before anything is read from the parent, so any setup it does
        ' is in place for both connections used below.
        MyBase.DoSyncData()

        Dim dtGetSubCompAcStockCompanyList As New DataTable

        ' A fresh GUID per run, passed to the parent select procedure; two runs never share a
        ' session value.
        Dim AcSessionID As String = Guid.NewGuid.ToString
        Dim ParentAcCompanyID As String = GetParentCompanyID()
        ' Read once per run for the branch company rather than per row, so every upsert below
        ' receives the same default costing method.
        Dim DefaultAcCostingMethodID As String = GetSubCompany_DefaultAcCostingMethodID(myDBConnection.BranchAcCompanyID)

        mParentConnection = New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)

        Try
            mParentConnection.Open()

            ' The whole parent list is read into memory before any branch write. A failure here is
            ' logged and leaves the table empty, so the loop below does no work, but the run still
            ' ends as Failed.
            Using mSqlDataAdapter As New SqlClient.SqlDataAdapter("pfSyncSubCompAcStockCompanySelect", mParentConnection)
                mSqlDataAdapter.SelectCommand().CommandType = CommandType.StoredProcedure
                ' A 600-second timeout, used by every command in this method, leaves room for
                ' large stock lists and slow links.
                mSqlDataAdapter.SelectCommand.CommandTimeout = 600
                With mSqlDataAdapter.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketSubCompID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcSessionID", AcSessionID)
                    .AddWithValue("AcCompanyID", ParentAcCompanyID)
                    .AddWithValue("IsUpdateOnly", "Y")
                End With
                mSqlDataAdapter.Fill(dtGetSubCompAcStockCompanyList)
            End Using
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' The parent connection is closed even after a failed read, then reopened below for
            ' the fixed cost history reads.
            mParentConnection.Close()
        End Try


        mBranchConnection = New SqlConnection(myDBConnection.DBConnectionString)

        Try
            SetProgressText("Sync Stock...")

            Dim LoopStepInt As Integer = 0
            ' The count is taken once and sets the progress bar range, so the bar advances by one
            ' for each row, from 0 up to that count.
            Dim row_count As Integer = dtGetSubCompAcStockCompanyList.Rows.Count
            pbarMaster.Properties.Maximum = row_count
            pbarMaster.Position = 0

            mBranchConnection.Open()
            ' Both connections stay open for the whole loop. The parent one is needed only for
            ' fixed cost history, but a failure to open either one skips every row and is logged
            ' once by the outer handler.
            mParentConnection.Open()


            Dim tmpDynaModVersionWithHotfix As String = String.Empty

            ' The version is read from the branch, not the parent, so which optional parameters
            ' are sent depends on the branch's schema. The three parts are joined into one string
            ' such as "2021.2 Build 0000 Hotfix 0006", which IsVersionAtLeast reads as a run of
            ' numbers.
            Using mSqlCommand As New SqlCommand("SELECT SystemVersion + ' Build ' + SystemBuildNumber + ' Hotfix ' + SystemHotfixNumber AS DynaModVersionWithHotfix FROM AcSystem", mBranchConnection)
                mSqlCommand.CommandType = CommandType.Text

                tmpDynaModVersionWithHotfix = mSqlCommand.ExecuteScalar().ToString()
            End Using

            For Each dr As DataRow In dtGetSubCompAcStockCompanyList.Rows
                LoopStepInt += 1

                SetProgressText(String.Format("Sync Stock: {0} [{1} / {2}]...", dr("AcStockID").ToString, LoopStepInt.ToString, row_count.ToString))
                pbarMaster.Position += 1
                ' Lets the form repaint the progress text and bar between rows, since the loop
                ' runs on the UI thread.
                Application.DoEvents()

                ' Each row has its own handler, so one bad row is logged with its stock ID and the
                ' loop goes on to the next.
                Try
                    Using mBranchSqlCommand As New SqlClient.SqlCommand("pfSyncSubCompAcStockCompanyAddNewUpdateExists", mBranchConnection)
                        mBranchSqlCommand.CommandType = CommandType.StoredProcedure
                        mBranchSqlCommand.CommandTimeout = 600
                        With mBranchSqlCommand.Parameters
                            ' Text values go through ToString, so a NULL column becomes an empty
                            ' string. Numeric and date values go through Convert, which throws on
                            ' NULL, so such a row fails its upsert and is logged.
                            .AddWithValue("AcStockCompanyID", dr("AcStockCompanyID").ToString)
                            ' The parent row's company is not passed: the record is written under
                            ' the branch's own company ID.
                            .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                            .AddWithValue("AcStockID", dr("AcStockID").ToString)
                            .AddWithValue("AcStockUOMID", dr("AcStockUOMID").ToString)
                            .AddWithValue("StockDescription1", dr("StockDescription1").ToString)
                            .AddWithValue("StockDescription2", dr("StockDescription2").ToString)
                            .AddWithValue("StockUOMRate", Convert.ToDecimal(dr("StockUOMRate")))
                            .AddWithValue("StockCost", Convert.ToDecimal(dr("StockCost")))
                            .AddWithValue("StockReferenceCost", Convert.ToDecimal(dr("StockReferenceCost")))
                            .AddWithValue("StockPrice1", Convert.ToDecimal(dr("StockPrice1")))
                            .AddWithValue("StockPrice2", Convert.ToDecimal(dr("StockPrice2")))
                            .AddWithValue("StockPrice3", Convert.ToDecimal(dr("StockPrice3")))
                            .AddWithValue("StockPrice4", Convert.ToDecimal(dr("StockPrice4")))
                            .AddWithValue("StockPrice5", Convert.ToDecimal(dr("StockPrice5")))
                            .AddWithValue("StockGovernmentTaxRate", Convert.ToDecimal(dr("StockGovernmentTaxRate")))
                            .AddWithValue("AcCostingMethodID", dr("AcCostingMethodID").ToString)
                            .AddWithValue("StockBarcode", dr("StockBarcode").ToString)
                            .AddWithValue("AcStockTypeID", dr("AcStockTypeID").ToString)
                            .AddWithValue("AcStockBrandID", dr("AcStockBrandID").ToString)
                            .AddWithValue("AcStockCategoryID", dr("AcStockCategoryID").ToString)
                            .AddWithValue("AcStockGroupID", dr("AcStockGroupID").ToString)
                            .AddWithValue("AcStockColorID", dr("AcStockColorID").ToString)
                            .AddWithValue("AcStockSizeID", dr("AcStockSizeID").ToString)
                            .AddWithValue("AcStockUDGroup1ID", dr("AcStockUDGroup1ID").ToString)
                            .AddWithValue("AcStockUDGroup2ID", dr("AcStockUDGroup2ID").ToString)
                            .AddWithValue("AcStockUDGroup3ID", dr("AcStockUDGroup3ID").ToString)
                            .AddWithValue("StockIsNotAllowDiscount", dr("StockIsNotAllowDiscount").ToString)
                            .AddWithValue("StockIsActive", dr("StockIsActive").ToString)
                            .AddWithValue("StockIsOpenPrice", dr("StockIsOpenPrice").ToString)
                            .AddWithValue("StockIsOpenQuantity", dr("StockIsOpenQuantity").ToString)
                            .AddWithValue("StockIsWeightItem", dr("StockIsWeightItem").ToString)
                            .AddWithValue("StockNotes", dr("StockNotes").ToString)
                            .AddWithValue("IsStockNotesAddToSales", dr("IsStockNotesAddToSales").ToString)
                            .AddWithValue("CreateBy", dr("CreateBy").ToString)
                            .AddWithValue("CreateDate", Convert.ToDateTime(dr("CreateDate")))
                            .AddWithValue("EditBy", dr("EditBy").ToString)
                            .AddWithValue("EditDate", Convert.ToDateTime(dr("EditDate")))
                            ' Stamp is sent as a 32-bit integer, so a parent value outside that
                            ' range throws and the row is logged as failed.
                            .AddWithValue("Stamp", Convert.ToInt32(dr("Stamp")))
                            .AddWithValue("StockArticleNo", dr("StockArticleNo").ToString)
                            .AddWithValue("PriceSellAlertLevelMinValue", Convert.ToDecimal(dr("PriceSellAlertLevelMinValue")))
                            .AddWithValue("PriceSellAlertLevelMaxValue", Convert.ToDecimal(dr("PriceSellAlertLevelMaxValue")))
                            .AddWithValue("PricePurchaseAlertLevelMinValue", Convert.ToDecimal(dr("PricePurchaseAlertLevelMinValue")))
                            .AddWithValue("PricePurchaseAlertLevelMaxValue", Convert.ToDecimal(dr("PricePurchaseAlertLevelMaxValue")))
                            .AddWithValue("QuantityAlertLevelOnSell", Convert.ToDecimal(dr("QuantityAlertLevelOnSell")))
                            .AddWithValue("QuantityAlertLevelOnPurchase", Convert.ToDecimal(dr("QuantityAlertLevelOnPurchase")))
                            .AddWithValue("QuantityMinimumLevel", Convert.ToDecimal(dr("QuantityMinimumLevel")))
                            .AddWithValue("QuantityMaximumLevel", Convert.ToDecimal(dr("QuantityMaximumLevel")))
                            .AddWithValue("QuantityReorderLevel", Convert.ToDecimal(dr("QuantityReorderLevel")))
                            .AddWithValue("QuantityReoderDefaultValue", Convert.ToDecimal(dr("QuantityReoderDefaultValue")))
                            .AddWithValue("QuantityNormalLevel", Convert.ToDecimal(dr("QuantityNormalLevel")))
                            .AddWithValue("IsEnablePriceSellAlertLevelMin", dr("IsEnablePriceSellAlertLevelMin").ToString)
                            .AddWithValue("IsEnablePriceSellAlertLevelMax", dr("IsEnablePriceSellAlertLevelMax").ToString)
                            .AddWithValue("IsEnablePricePurchaseAlertLevelMin", dr("IsEnablePricePurchaseAlertLevelMin").ToString)
                            .AddWithValue("IsEnablePricePurchaseAlertLevelMax", dr("IsEnablePricePurchaseAlertLevelMax").ToString)
                            .AddWithValue("IsEnableQuantityAlertLevelOnSell", dr("IsEnableQuantityAlertLevelOnSell").ToString)
                            .AddWithValue("IsEnableQuantityAlertLevelOnPurchase", dr("IsEnableQuantityAlertLevelOnPurchase").ToString)
                            .AddWithValue("StockIsAutoBOM", dr("StockIsAutoBOM").ToString)
                            .AddWithValue("StockIsSerialNumber", dr("StockIsSerialNumber").ToString)
                            .AddWithValue("StockIsConsignIn", dr("StockIsConsignIn").ToString)
                            .AddWithValue("StockISBN", dr("StockISBN").ToString)
                            .AddWithValue("AcStockUOMIDBaseID", dr("AcStockUOMIDBaseID").ToString)
                            .AddWithValue("AcTaxIDSupply", dr("AcTaxIDSupply").ToString)
                            .AddWithValue("AcTaxIDPurchase", dr("AcTaxIDPurchase").ToString)
                            .AddWithValue("StockIsGSTInclusive", dr("StockIsGSTInclusive").ToString)
                            .AddWithValue("StockPrice2IsGSTInclusive", dr("StockPrice2IsGSTInclusive").ToString)
                            .AddWithValue("StockPrice3IsGSTInclusive", dr("StockPrice3IsGSTInclusive").ToString)
                            .AddWithValue("StockPrice4IsGSTInclusive", dr("StockPrice4IsGSTInclusive").ToString)
                            .AddWithValue("StockPrice5IsGSTInclusive", dr("StockPrice5IsGSTInclusive").ToString)
                            .AddWithValue("IsEnableServiceCharge", dr("IsEnableServiceCharge").ToString)
                            .AddWithValue("AcStockGLPostingID", dr("AcStockGLPostingID").ToString)
                            .AddWithValue("StockRootUomCost", Convert.ToDecimal(dr("StockRootUomCost")))
                            .AddWithValue("StockRootUomRate", Convert.ToDecimal(dr("StockRootUomRate")))
                            .AddWithValue("CommissionByAmountStockPrice1", Convert.ToDecimal(dr("CommissionByAmountStockPrice1")))
                            .AddWithValue("CommissionByAmountStockPrice2", Convert.ToDecimal(dr("CommissionByAmountStockPrice2")))
                            .AddWithValue("CommissionByAmountStockPrice3", Convert.ToDecimal(dr("CommissionByAmountStockPrice3")))
                            .AddWithValue("CommissionByAmountStockPrice4", Convert.ToDecimal(dr("CommissionByAmountStockPrice4")))
                            .AddWithValue("CommissionByAmountStockPrice5", Convert.ToDecimal(dr("CommissionByAmountStockPrice5")))
                            .AddWithValue("CommissionByPercentStockPrice1", Convert.ToDecimal(dr("CommissionByPercentStockPrice1")))
                            .AddWithValue("CommissionByPercentStockPrice2", Convert.ToDecimal(dr("CommissionByPercentStockPrice2")))
                            .AddWithValue("CommissionByPercentStockPrice3", Convert.ToDecimal(dr("CommissionByPercentStockPrice3")))
                            .AddWithValue("CommissionByPercentStockPrice4", Convert.ToDecimal(dr("CommissionByPercentStockPrice4")))
                            .AddWithValue("CommissionByPercentStockPrice5", Convert.ToDecimal(dr("CommissionByPercentStockPrice5")))
                            .AddWithValue("StockPriceMarkupByPercent", Convert.ToDecimal(dr("StockPriceMarkupByPercent")))
                            .AddWithValue("StockPrice1ProfitMarginPercent", Convert.ToDecimal(dr("StockPrice1ProfitMarginPercent")))
                            .AddWithValue("StockPrice2ProfitMarginPercent", Convert.ToDecimal(dr("StockPrice2ProfitMarginPercent")))
                            .AddWithValue("StockPrice3ProfitMarginPercent", Convert.ToDecimal(dr("StockPrice3ProfitMarginPercent")))
                            .AddWithValue("StockPrice4ProfitMarginPercent", Convert.ToDecimal(dr("StockPrice4ProfitMarginPercent")))
                            .AddWithValue("StockPrice5ProfitMarginPercent", Convert.ToDecimal(dr("StockPrice5ProfitMarginPercent")))
                            .AddWithValue("StockPriceMarkupOption", dr("StockPriceMarkupOption").ToString)
                            .AddWithValue("StockDimensionHeight", Convert.ToDecimal(dr("StockDimensionHeight")))
                            .AddWithValue("StockDimensionWidth", Convert.ToDecimal(dr("StockDimensionWidth")))
                            .AddWithValue("StockDimensionLength", Convert.ToDecimal(dr("StockDimensionLength")))
                            .AddWithValue("StockWeight", Convert.ToDecimal(dr("StockWeight")))
                            .AddWithValue("AcStockUOMIDDimension", dr("AcStockUOMIDDimension").ToString)
                            .AddWithValue("AcStockUOMIDWeight", dr("AcStockUOMIDWeight").ToString)
                            .AddWithValue("AcStockUOMIDWeighingType", dr("AcStockUOMIDWeighingType").ToString)
                            .AddWithValue("StockExtraRemark1", dr("StockExtraRemark1").ToString)
                            .AddWithValue("StockExtraRemark2", dr("StockExtraRemark2").ToString)
                            .AddWithValue("StockExtraRemark3", dr("StockExtraRemark3").ToString)
                            .AddWithValue("StockExtraRemark4", dr("StockExtraRemark4").ToString)
                            .AddWithValue("AcTaxIDSupplySST", dr("AcTaxIDSupplySST").ToString)
                            .AddWithValue("AcTaxIDPurchaseSST", dr("AcTaxIDPurchaseSST").ToString)
                            .AddWithValue("AcTariffID", dr("AcTariffID").ToString)
                            .AddWithValue("IsStockNotesAddToPurchase", dr("IsStockNotesAddToPurchase").ToString)
                            .AddWithValue("StockNotesPurchase", dr("StockNotesPurchase").ToString)
                            .AddWithValue("AcEInvoiceItemClassificationID", dr("AcEInvoiceItemClassificationID").ToString)
                            .AddWithValue("AcEInvoiceItemTaxTypeID", dr("AcEInvoiceItemTaxTypeID").ToString)
                            .AddWithValue("AcEInvoiceItemOriginCountryID", dr("AcEInvoiceItemOriginCountryID").ToString)
                            .AddWithValue("IsStockForceEInvoice", dr("IsStockForceEInvoice").ToString)
                            .AddWithValue("EInvoiceIsNotApplicable", dr("EInvoiceIsNotApplicable").ToString)

                            ' The branch default costing method is passed beside the row's own
                            ' method, so the procedure receives both values.
                            .AddWithValue("DefaultAcCostingMethodID", DefaultAcCostingMethodID)

                            ' These flags come from the connection settings, not from the row, so
                            ' every row in a run gets the same values. The CopyIfNew and
                            ' CopyIfChange sets are sent as separate parameters.
                            .AddWithValue("CopyIfNewStockCost", myDBConnection.CopyIfNewStockCost)
                            .AddWithValue("CopyIfNewStockReferenceCost", myDBConnection.CopyIfNewStockReferenceCost)
                            .AddWithValue("CopyIfNewStockCostingMethod", myDBConnection.CopyIfNewStockCostingMethod)
                            .AddWithValue("CopyIfNewStockPrice1", myDBConnection.CopyIfNewStockPrice1)
                            .AddWithValue("CopyIfNewStockPrice2", myDBConnection.CopyIfNewStockPrice2)
                            .AddWithValue("CopyIfNewStockPrice3", myDBConnection.CopyIfNewStockPrice3)
                            .AddWithValue("CopyIfNewStockPrice4", myDBConnection.CopyIfNewStockPrice4)
                            .AddWithValue("CopyIfNewStockPrice5", myDBConnection.CopyIfNewStockPrice5)

                            .AddWithValue("CopyIfChangeStockCost", myDBConnection.CopyIfChangeStockCost)
                            .AddWithValue("CopyIfChangeStockReferenceCost", myDBConnection.CopyIfChangeStockReferenceCost)
                            .AddWithValue("CopyIfChangeStockCostingMethod", myDBConnection.CopyIfChangeStockCostingMethod)
                            .AddWithValue("CopyIfChangeStockPrice1", myDBConnection.CopyIfChangeStockPrice1)
                            .AddWithValue("CopyIfChangeStockPrice2", myDBConnection.CopyIfChangeStockPrice2)
                            .AddWithValue("CopyIfChangeStockPrice3", myDBConnection.CopyIfChangeStockPrice3)
                            .AddWithValue("CopyIfChangeStockPrice4", myDBConnection.CopyIfChangeStockPrice4)
                            .AddWithValue("CopyIfChangeStockPrice5", myDBConnection.CopyIfChangeStockPrice5)

                            .AddWithValue("CopyIfChangeStockIsActive", myDBConnection.CopyIfChangeStockIsActive)
                            .AddWithValue("CopyIfChangeStockAlertLevel", myDBConnection.CopyIfChangeStockAlertLevel)
                            .AddWithValue("CopyIfChangeStockReorderLevel", myDBConnection.CopyIfChangeStockReorderLevel)

                            .AddWithValue("CopyIfChangeGLDistribution", myDBConnection.CopyIfChangeGLDistribution)
                            .AddWithValue("CopyIfChangeStockCommissionSetting", myDBConnection.CopyIfChangeStockCommissionSetting)


                            .AddWithValue("CopyIfChangeStockExtraRemark", myDBConnection.CopyIfChangeStockExtraRemark)
                            .AddWithValue("CopyIfChangeStockISBN", myDBConnection.CopyIfChangeStockISBN)
                            .AddWithValue("CopyIfChangeStockNotes", myDBConnection.CopyIfChangeStockNotes)

                            ' The numeric parts of the version are compared one by one, so parts of
                            ' different width, such as "2021.10" against "2021.2", still rank
                            ' correctly. A branch at or
                            ' above this version gets the brand, group, category, color, size and
                            ' user-defined group flags. Older branches get none of them, so their
                            ' procedure must not require them.
                            If IsVersionAtLeast(tmpDynaModVersionWithHotfix, "2021.2 Build 0000 Hotfix 0006") Then
                                .AddWithValue("CopyIfChangeStockBrand", myDBConnection.CopyIfChangeStockBrand)
                                .AddWithValue("CopyIfChangeStockGroup", myDBConnection.CopyIfChangeStockGroup)
                                .AddWithValue("CopyIfChangeStockCategory", myDBConnection.CopyIfChangeStockCategory)
                                .AddWithValue("CopyIfChangeStockColor", myDBConnection.CopyIfChangeStockColor)
                                .AddWithValue("CopyIfChangeStockSize", myDBConnection.CopyIfChangeStockSize)

                                .AddWithValue("CopyIfChangeStockUDGroup1", myDBConnection.CopyIfChangeStockUDGroup1)
                                .AddWithValue("CopyIfChangeStockUDGroup2", myDBConnection.CopyIfChangeStockUDGroup2)
                                .AddWithValue("CopyIfChangeStockUDGroup3", myDBConnection.CopyIfChangeStockUDGroup3)
                            End If

                            ' This column is read from the parent row only when the branch passes
                            ' the check, so the parent result needs it only for branches at or
                            ' above this version.
                            If IsVersionAtLeast(tmpDynaModVersionWithHotfix, "2025.3 Build 0000 Hotfix 0000") Then
                                .AddWithValue("OpticalLensType", dr("OpticalLensType").ToString)
                            End If

                            ' The same gating applies here: the department column is read and sent
                            ' only for branches at or above this later build and hotfix.
                            If IsVersionAtLeast(tmpDynaModVersionWithHotfix, "2026.1 Build 0000 Hotfix 0012") Then
                                .AddWithValue("AcStockDepartmentID", dr("AcStockDepartmentID").ToString)
                            End If

                        End With
                        ' The upsert runs as its own statement with no transaction, so rows
                        ' already written stay written if a later row fails.
                        mBranchSqlCommand.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed
                    ' The message holds the stock ID so a failed row can be traced. The fixed cost
                    ' step below still runs for this row even when the upsert failed.
                    SyncErrorLog.AppendLine($"{ex.Message}{vbNewLine}Error on pfSyncSubCompAcStockCompanyAddNewUpdateExists: {dr("AcStockID").ToString}")
                End Try

                ' An exact, case-sensitive match on the parent row's method; other spellings or
                ' methods skip all fixed cost work.
                If dr("AcCostingMethodID").ToString = "FIXED COST" Then
                    Try
                        Using mSqlDbCommand As New SqlClient.SqlCommand("pfAcStockFixedCostAsAddNew", mBranchConnection)
                            mSqlDbCommand.CommandType = CommandType.StoredProcedure
                            mSqlDbCommand.CommandTimeout = 600
                            With mSqlDbCommand.Parameters
                                .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                                .AddWithValue("AcStockID", dr("AcStockID").ToString)
                                .AddWithValue("AcStockUOMID", dr("AcStockUOMID").ToString)
                                ' The parent row's creator is passed as the user for this call.
                                .AddWithValue("AcUserID", dr("CreateBy").ToString)
                            End With
                            mSqlDbCommand.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        ' A failure here is logged, and the history copy below is still tried for
                        ' the same stock.
                        SyncStatus = SyncStatusEnum.Failed
                        SyncErrorLog.AppendLine($"{ex.Message}{vbNewLine}Error on pfAcStockFixedCostAsAddNew")
                    End Try


                    ' The copy runs only when the setting is exactly "Y"; any other value leaves
                    ' the branch history as it is.
                    If myDBConnection.CopyIfChangeStockCost = "Y" Then
                        Dim tran As SqlTransaction = Nothing
                        Try
                            Dim dt As New DataTable
                            ' The read uses the parent's company ID while the writes below use the
                            ' branch's, so the copied history is re-keyed from one company to the
                            ' other.
                            Using da As New SqlDataAdapter("SELECT * FROM AcStockFixedCostAs WHERE AcCompanyID = @AcCompanyID AND AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID", mParentConnection)
                                da.SelectCommand.CommandType = CommandType.Text
                                da.SelectCommand.CommandTimeout = 600
                                With da.SelectCommand.Parameters
                                    .AddWithValue("@AcCompanyID", ParentAcCompanyID)
                                    .AddWithValue("@AcStockID", dr("AcStockID").ToString)
                                    .AddWithValue("@AcStockUOMID", dr("AcStockUOMID").ToString)
                                End With
                                da.Fill(dt)
                            End Using

                            ' The delete comes after the parent read, so a failed read leaves the
                            ' branch history untouched. The delete and the inserts run in one
                            ' transaction, so a failure part-way rolls back and leaves the branch
                            ' history as it was. An empty parent history leaves the branch with
                            ' none.
                            tran = mBranchConnection.BeginTransaction()
                            ' Only the history of this one stock and unit of measure under the
                            ' branch company is removed, inside the transaction.
                            Using cmd As New SqlCommand("DELETE AcStockFixedCostAs WHERE AcCompanyID = @AcCompanyID AND AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID", mBranchConnection, tran)
                                cmd.CommandType = CommandType.Text
                                cmd.CommandTimeout = 600

                                With cmd.Parameters
                                    .AddWithValue("@AcCompanyID", myDBConnection.BranchAcCompanyID)
                                    .AddWithValue("@AcStockID", dr("AcStockID").ToString)
                                    .AddWithValue("@AcStockUOMID", dr("AcStockUOMID").ToString)
                                End With
                                cmd.ExecuteNonQuery()
                            End Using

                            ' A NULL effective, create or edit date, cost or stamp in a parent row
                            ' throws, which stops the remaining inserts for this stock. It is
                            ' logged once, and the delete is rolled back.
                            For Each updatedr As DataRow In dt.Rows
                                ' Each row gets a new ID from NEWID() instead of the parent's ID,
                                ' so the branch keys never match the parent's. Stock ID and unit
                                ' come from the parent row, and the filter above makes them equal
                                ' to the current stock's.
                                Using cmd As New SqlCommand("INSERT INTO AcStockFixedCostAs " &
                                                            "(AcStockFixedCostAsID," &
                                                            "AcStockFixedCostAsDesc," &
                                                            "AcCompanyID," &
                                                            "AcStockID," &
                                                            "AcStockUOMID," &
                                                            "EffectiveDate," &
                                                            "EffectiveStockCost," &
                                                            "InvalidDate," &
                                                            "CreateBy," &
                                                            "CreateDate," &
                                                            "EditBy," &
                                                            "EditDate," &
                                                            "Stamp) " &
                                                            "VALUES (NEWID(),@AcStockFixedCostAsDesc,@AcCompanyID,@AcStockID,@AcStockUOMID,@EffectiveDate,@EffectiveStockCost,@InvalidDate,@CreateBy,@CreateDate,@EditBy,@EditDate,@Stamp)", mBranchConnection, tran)

                                    cmd.CommandType = CommandType.Text
                                    cmd.CommandTimeout = 600
                                    With cmd.Parameters
                                        .AddWithValue("@AcStockFixedCostAsDesc", updatedr("AcStockFixedCostAsDesc").ToString)
                                        .AddWithValue("@AcCompanyID", myDBConnection.BranchAcCompanyID)
                                        .AddWithValue("@AcStockID", updatedr("AcStockID").ToString)
                                        .AddWithValue("@AcStockUOMID", updatedr("AcStockUOMID").ToString)
                                        .AddWithValue("@EffectiveDate", Convert.ToDateTime(updatedr("EffectiveDate")))
                                        .AddWithValue("@EffectiveStockCost", Convert.ToDecimal(updatedr("EffectiveStockCost")))
                                        ' The invalid date is the one nullable field: a NULL in
                                        ' the parent stays NULL on the branch instead of throwing,
                                        ' so an open-ended entry copies as open-ended.
                                        .AddWithValue("@InvalidDate", If(updatedr.IsNull("InvalidDate"), DBNull.Value, CObj(Convert.ToDateTime(updatedr("InvalidDate")))))
                                        .AddWithValue("@CreateBy", updatedr("CreateBy").ToString)
                                        .AddWithValue("@CreateDate", Convert.ToDateTime(updatedr("CreateDate")))
                                        .AddWithValue("@EditBy", updatedr("EditBy").ToString)
                                        .AddWithValue("@EditDate", Convert.ToDateTime(updatedr("EditDate")))
                                        .AddWithValue("@Stamp", Convert.ToInt32(updatedr("Stamp")))

                                    End With
                                    cmd.ExecuteNonQuery()
                                End Using

                            Next

                            ' Only after every insert succeeds are the delete and the inserts
                            ' committed together.
                            tran.Commit()

                        Catch ex As Exception
                            ' The rollback is wrapped in its own handler, so an error while
                            ' rolling back does not hide the error being logged below.
                            If tran IsNot Nothing Then
                                Try
                                    tran.Rollback()
                                Catch
                                End Try
                            End If
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"{ex.Message}{vbNewLine}Error on Stock Fixed Cost History Sync.")
                        Finally
                            ' The transaction is disposed on every path, committed or not; tran
                            ' stays Nothing if the parent read failed, so nothing is disposed
                            ' then.
                            If tran IsNot Nothing Then tran.Dispose()
                        End Try

                    End If

                End If

            Next

        Catch ex As Exception
            ' Reached when opening a connection or reading the version fails, or on any error
            ' outside the per-row handlers; the rows not yet processed are skipped.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Both connections are closed here whatever happened; closing one that never opened
            ' does nothing.
            mBranchConnection.Close()
            mParentConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when paramVersion is equal to or newer than paramMinVersion, comparing the runs
    ''' of digits in order and ignoring all other text. For example, "2021.2 Build 0000 Hotfix 0005"
    ''' against "2021.2 Build 0000 Hotfix 0006" gives parts 2021, 2, 0, 5 and 2021, 2, 0, 6; the
    ''' first three match and 5 is below 6, so the result is False.
    ''' </summary>
    Private Shared Function IsVersionAtLeast(paramVersion As String, paramMinVersion As String) As Boolean
        Dim _parts = System.Text.RegularExpressions.Regex.Matches(paramVersion, "[0-9]+")
        Dim _minParts = System.Text.RegularExpressions.Regex.Matches(paramMinVersion, "[0-9]+")
        ' The loop runs to the longer of the two lists, so neither string may have more parts than
        ' the other without those parts being checked.
        For i As Integer = 0 To Math.Max(_parts.Count, _minParts.Count) - 1
            ' A missing part counts as zero, so "2021.2" equals "2021.2 Build 0000 Hotfix 0000".
            ' Text with no digits at all compares as all zeros and so fails any minimum above
            ' zero.
            Dim _part As Decimal = If(i < _parts.Count, Decimal.Parse(_parts(i).Value), 0D)
            Dim _minPart As Decimal = If(i < _minParts.Count, Decimal.Parse(_minParts(i).Value), 0D)
            ' The first part that differs decides the result, so later parts matter only when all
            ' earlier ones are equal.
            If _part <> _minPart Then Return _part > _minPart
        Next
        ' Every part matched, so the version equals the minimum and counts as at least that
        ' version.
        Return True
    End Function

End Class

''' <summary>
''' Copies stock matrix data from a parent company database into a branch database as one sync job,
''' using the SmartSyncBase members it inherits. The constructor tags the job with its sync ID, and
''' RunProcess passes straight through to the base. DoSyncData does the work in two phases: it loads
''' the selected masters and all formats from the parent, then opens both the branch and parent
''' connections to write. Formats are upserted one row at a time, and then each master is upserted
''' and its item lines, colours and sizes are replaced in the branch under a transaction of their
''' own. The inherited connection details, status, error log, progress text and progress bar carry
''' the state between these steps.
''' </summary>
Public Class SyncAcStockMatrix
    Inherits SmartSyncBase

#Region "OVERRIDE METHOD"
    Public Overrides Sub RunProcess(ByVal paramAcDBConnection As AcDBConnection, ByVal paramSyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum)
        ' Passes both arguments unchanged to the base RunProcess and adds nothing before or after
        ' that call, so this job runs exactly as the base RunProcess defines it.
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub
#End Region

#Region "CONSTRUCTOR"
    Public Sub New()
        ' Stores the StockMatrix member of AcClientSocketSyncIDEnum in the inherited
        ' AcClientSocketSyncID. Because a constructor runs first, the value is in place before
        ' RunProcess or DoSyncData can be called on the instance.
        MyBase.AcClientSocketSyncID = SmartSyncBase.AcClientSocketSyncIDEnum.StockMatrix
    End Sub
#End Region

#Region "OVERRIDE FUNCTIONS"
    ''' <summary>
    ''' Copies matrix formats first, then each master with its item lines, colours and sizes, from
    ''' the parent database into the branch. Any failure sets SyncStatus to Failed and appends the
    ''' message to SyncErrorLog rather than throwing.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base DoSyncData runs to completion before any table is loaded here. The call sits
        ' outside both Try blocks, so an exception from it leaves this method without setting
        ' SyncStatus or writing to SyncErrorLog here.
        MyBase.DoSyncData()

        ' Both tables live for the whole method. They are filled in the load phase and only read
        ' in the write phase: dtMaster drives the per-master loop and dtMtrxFmt drives the format
        ' loop.
        Dim dtMaster As New System.Data.DataTable
        Dim dtMtrxFmt As New System.Data.DataTable
        ' The parent company ID is passed to the master select below as AcCompanyID. The branch
        ' company ID is used instead when rows are written.
        Dim strCompanyID As String = GetParentCompanyID()

        ' This parent connection is opened twice: once to load the two tables here, and again in
        ' the second block to read each master's child rows.
        Dim sqlCon00 As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            ' This is the load phase. Everything read here comes from the parent database through
            ' sqlCon00, and the branch is not touched until this block finishes without error.
            sqlCon00.Open()
            ' The stored procedure decides which masters come back. This code only supplies the
            ' sub-company ID, the parent company ID and a fixed IsUpdateOnly value, then walks
            ' every row it returns.
            Using sqlDap As New SqlClient.SqlDataAdapter("pfSyncSubCompAcStockMatrixMSelect", sqlCon00)
                sqlDap.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600 seconds, which is ten minutes, for the whole select.
                sqlDap.SelectCommand.CommandTimeout = 600
                With sqlDap.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketSubCompID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcCompanyID", strCompanyID)
                    ' IsUpdateOnly is always sent as the text "Y". No path in this class passes
                    ' any other value.
                    .AddWithValue("IsUpdateOnly", "Y")
                End With
                ' Fill finds sqlCon00 already open, so it leaves the connection open afterwards.
                ' The format adapter below reuses it without reopening.
                sqlDap.Fill(dtMaster)
            End Using
            ' Every format row is read, not only those used by the selected masters.
            Using sqlDap As New SqlClient.SqlDataAdapter("SELECT * FROM AcStockMatrixFormat", sqlCon00)
                sqlDap.SelectCommand.CommandType = CommandType.Text
                ' This command gets no CommandTimeout, so it runs under the SqlCommand default of
                ' 30 seconds rather than the 600 seconds given to the master select.
                sqlDap.Fill(dtMtrxFmt)
            End Using
        Catch ex As Exception
            ' A load failure skips the write phase, so partly filled tables are never written to
            ' the branch.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            ' A Return inside Try still runs the Finally block first. As a result, sqlCon00 is
            ' closed before the method exits and the write phase is never entered.
            Return
        Finally
            ' Close is harmless when Open itself failed and the connection never opened.
            sqlCon00.Close()
        End Try

        ' This is the write phase. sqlCon targets the branch database through DBConnectionString,
        ' and every write command in this method runs on it. sqlCon00 serves only the SELECTs.
        Dim sqlCon As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            ' The branch connection is opened before the parent is reopened. If either Open fails,
            ' the Catch records the error before any format is written, and the Finally still
            ' closes both.
            sqlCon.Open()
            ' Reopened because each master's lines, colours and sizes are read from the parent
            ' inside the master loop.
            sqlCon00.Open()

            ' Formats are written before masters, so every AcStockMatrixFormatID a master carries
            ' is already present in the branch when that master arrives.
            SetProgressText("Sync Stock Matrix Format...")
            ' itmNo counts rows only for the progress text. It is reset to 0 before the master
            ' loop and plays no part in what gets written.
            Dim itmNo As Integer = 0
            Dim maxRows As Integer = dtMtrxFmt.Rows.Count
            ' The bar's maximum equals the row count and each row adds one, so the bar ends full.
            ' With zero rows it stays at 0 / 0 and the loop body never runs.
            pbarMaster.Properties.Maximum = maxRows
            pbarMaster.Position = 0
            ' Each format row is written as read from the parent. Unlike masters and lines, the
            ' format call has no AcCompanyID parameter, so nothing in it is swapped for a branch
            ' value.
            For Each drMfmt As System.Data.DataRow In dtMtrxFmt.Rows
                itmNo = itmNo + 1
                ' For example, the third of 40 formats shows "Sync Stock Matrix Format [3 /
                ' 40]...".
                SetProgressText(String.Format("Sync Stock Matrix Format [{0} / {1}]...", itmNo.ToString, maxRows.ToString))
                ' Position is advanced before the row's command runs. When a write fails, the bar
                ' already counts the failing row.
                pbarMaster.Position += 1
                ' Lets the form repaint and handle input between rows while this long loop holds
                ' the UI thread. It also means other UI events can run mid-sync.
                System.Windows.Forms.Application.DoEvents()
                ' No transaction is attached to format writes, so each call stands on its own. If
                ' the fifth of ten formats throws, the first four remain as written and the last
                ' six are never sent.
                Using sqlCmd As New SqlClient.SqlCommand("pfSyncSubCompAcStockMatrixFormatAddNewUpdateExists", sqlCon)
                    sqlCmd.CommandType = CommandType.StoredProcedure
                    sqlCmd.CommandTimeout = 600
                    With sqlCmd.Parameters
                        ' DBNull.ToString returns an empty string, so null text columns arrive at
                        ' the branch as empty strings, not NULL.
                        .AddWithValue("AcStockMatrixFormatID", drMfmt("AcStockMatrixFormatID").ToString)
                        .AddWithValue("AcStockMatrixFormatDesc", drMfmt("AcStockMatrixFormatDesc").ToString)
                        .AddWithValue("StockMatrixType", drMfmt("StockMatrixType").ToString)
                        .AddWithValue("BarcodeMatrixType", drMfmt("BarcodeMatrixType").ToString)
                        .AddWithValue("StockPattern", drMfmt("StockPattern").ToString)
                        .AddWithValue("BarcodePattern", drMfmt("BarcodePattern").ToString)
                        .AddWithValue("StockDescription1Pattern", drMfmt("StockDescription1Pattern").ToString)
                        .AddWithValue("CreateBy", drMfmt("CreateBy").ToString)
                        ' A null or unparseable date falls back to the current local time of the
                        ' machine running the sync.
                        If Not IsDBNull(drMfmt("CreateDate")) AndAlso IsDate(drMfmt("CreateDate")) Then
                            .AddWithValue("CreateDate", Convert.ToDateTime(drMfmt("CreateDate")))
                        Else
                            ' Now is read again on each call, so rows that fall back in the same
                            ' run get slightly different times.
                            .AddWithValue("CreateDate", Now)
                        End If
                        .AddWithValue("EditBy", drMfmt("EditBy").ToString)
                        ' EditDate is checked separately from CreateDate. A row can arrive with
                        ' its stored CreateDate and a substituted EditDate, or the other way
                        ' round.
                        If Not IsDBNull(drMfmt("EditDate")) AndAlso IsDate(drMfmt("EditDate")) Then
                            .AddWithValue("EditDate", Convert.ToDateTime(drMfmt("EditDate")))
                        Else
                            .AddWithValue("EditDate", Now)
                        End If
                        ' Stamp has no fallback. A null Stamp throws InvalidCastException, which
                        ' stops the rest of the sync.
                        .AddWithValue("Stamp", Convert.ToInt32(drMfmt("Stamp")))
                    End With
                    ' The affected-row count from ExecuteNonQuery is discarded, so a call that
                    ' changes no row goes unnoticed here.
                    sqlCmd.ExecuteNonQuery()
                End Using
            Next

            ' The master loop starts only after every format row has been sent. A format failure
            ' therefore means no master is written in this run.
            SetProgressText("Sync Stock Matrix...")
            itmNo = 0
            ' The same progress bar is reused, so its maximum and position are reset for the
            ' master rows.
            maxRows = dtMaster.Rows.Count
            pbarMaster.Properties.Maximum = maxRows
            pbarMaster.Position = 0
            For Each dr As System.Data.DataRow In dtMaster.Rows
                itmNo = itmNo + 1
                ' For example, with 20 masters the seventh shows "Sync Stock Matrix [7 / 20]...".
                ' The counter and the bar both move before that master is written.
                SetProgressText(String.Format("Sync Stock Matrix [{0} / {1}]...", itmNo.ToString, maxRows.ToString))
                pbarMaster.Position += 1
                System.Windows.Forms.Application.DoEvents()
                ' The master upsert runs on sqlCon with no transaction, before sqlTranChild
                ' begins. If this master's later child work fails, the master row stays as written
                ' here and only its child changes roll back.
                Using sqlCmd As New SqlClient.SqlCommand("pfSyncSubCompAcStockMatrixMAddNewUpdateExists", sqlCon)
                    sqlCmd.CommandType = CommandType.StoredProcedure
                    sqlCmd.CommandTimeout = 600
                    ' Parameters are bound by name, so each name here must match the procedure's
                    ' parameter and each dr key must match a column the master select returns,
                    ' spelled exactly as written. A key the row lacks makes the DataRow indexer
                    ' throw ArgumentException.
                    With sqlCmd.Parameters
                        ' Every numeric, date and Stamp column of the master is converted without
                        ' a null check. One null in any of them throws and ends the sync at this
                        ' master.
                        .AddWithValue("AcStockMatrixMID", dr("AcStockMatrixMID").ToString)
                        .AddWithValue("DocumentDate", Convert.ToDateTime(dr("DocumentDate")))
                        .AddWithValue("StockArticleNo", dr("StockArticleNo").ToString)
                        ' The parent's company ID is replaced with the branch's own, so the copied
                        ' master belongs to the branch company.
                        .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                        .AddWithValue("RefDocumentNo", dr("RefDocumentNo").ToString)
                        .AddWithValue("DocumentRemark", dr("DocumentRemark").ToString)
                        .AddWithValue("ExtraRemark1", dr("ExtraRemark1").ToString)
                        .AddWithValue("ExtraRemark2", dr("ExtraRemark2").ToString)
                        .AddWithValue("ExtraRemark3", dr("ExtraRemark3").ToString)
                        .AddWithValue("ExtraRemark4", dr("ExtraRemark4").ToString)
                        .AddWithValue("DocumentNote", dr("DocumentNote").ToString)
                        .AddWithValue("AcStockMatrixFormatID", dr("AcStockMatrixFormatID").ToString)
                        .AddWithValue("AcStockBrandID", dr("AcStockBrandID").ToString)
                        .AddWithValue("AcStockGroupID", dr("AcStockGroupID").ToString)
                        .AddWithValue("AcStockCategoryID", dr("AcStockCategoryID").ToString)
                        .AddWithValue("AcStockUDGroup1ID", dr("AcStockUDGroup1ID").ToString)
                        .AddWithValue("AcStockUDGroup2ID", dr("AcStockUDGroup2ID").ToString)
                        .AddWithValue("AcStockUDGroup3ID", dr("AcStockUDGroup3ID").ToString)
                        .AddWithValue("AcStockUOMID", dr("AcStockUOMID").ToString)
                        .AddWithValue("AcStockUOMIDBaseID", dr("AcStockUOMIDBaseID").ToString)
                        .AddWithValue("StockDescription1", dr("StockDescription1").ToString)
                        .AddWithValue("IsStockDescription1IncludeBrand", dr("IsStockDescription1IncludeBrand").ToString)
                        .AddWithValue("IsStockDescription1IncludeGroup", dr("IsStockDescription1IncludeGroup").ToString)
                        .AddWithValue("IsStockDescription1IncludeCategory", dr("IsStockDescription1IncludeCategory").ToString)
                        .AddWithValue("IsStockDescription1IncludeColor", dr("IsStockDescription1IncludeColor").ToString)
                        .AddWithValue("IsStockDescription1IncludeSize", dr("IsStockDescription1IncludeSize").ToString)
                        .AddWithValue("IsStockDescription1IncludeUDGroup1", dr("IsStockDescription1IncludeUDGroup1").ToString)
                        .AddWithValue("IsStockDescription1IncludeUDGroup2", dr("IsStockDescription1IncludeUDGroup2").ToString)
                        .AddWithValue("IsStockDescription1IncludeUDGroup3", dr("IsStockDescription1IncludeUDGroup3").ToString)
                        .AddWithValue("StockDescription2", dr("StockDescription2").ToString)
                        .AddWithValue("StockUOMRate", Convert.ToDecimal(dr("StockUOMRate")))
                        .AddWithValue("StockCost", Convert.ToDecimal(dr("StockCost")))
                        .AddWithValue("StockPrice1", Convert.ToDecimal(dr("StockPrice1")))
                        .AddWithValue("StockPrice2", Convert.ToDecimal(dr("StockPrice2")))
                        .AddWithValue("StockPrice3", Convert.ToDecimal(dr("StockPrice3")))
                        .AddWithValue("StockPrice4", Convert.ToDecimal(dr("StockPrice4")))
                        .AddWithValue("StockPrice5", Convert.ToDecimal(dr("StockPrice5")))
                        .AddWithValue("StockGovernmentTaxRate", Convert.ToDecimal(dr("StockGovernmentTaxRate")))
                        .AddWithValue("AcCostingMethodID", dr("AcCostingMethodID").ToString)
                        .AddWithValue("StockIsNotAllowDiscount", dr("StockIsNotAllowDiscount").ToString)
                        .AddWithValue("StockIsActive", dr("StockIsActive").ToString)
                        .AddWithValue("StockIsOpenPrice", dr("StockIsOpenPrice").ToString)
                        .AddWithValue("StockIsWeightItem", dr("StockIsWeightItem").ToString)
                        .AddWithValue("StockIsAutoBOM", dr("StockIsAutoBOM").ToString)
                        .AddWithValue("StockIsConsignIn", dr("StockIsConsignIn").ToString)
                        .AddWithValue("StockNotes", dr("StockNotes").ToString)
                        .AddWithValue("StockISBN", dr("StockISBN").ToString)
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
                        .AddWithValue("MatrixBrandStockID", dr("MatrixBrandStockID").ToString)
                        .AddWithValue("MatrixBrandBarcode", dr("MatrixBrandBarcode").ToString)
                        .AddWithValue("MatrixGroupStockID", dr("MatrixGroupStockID").ToString)
                        .AddWithValue("MatrixGroupBarcode", dr("MatrixGroupBarcode").ToString)
                        .AddWithValue("MatrixCategoryStockID", dr("MatrixCategoryStockID").ToString)
                        .AddWithValue("MatrixCategoryBarcode", dr("MatrixCategoryBarcode").ToString)
                        .AddWithValue("MatrixUDGroup1StockID", dr("MatrixUDGroup1StockID").ToString)
                        .AddWithValue("MatrixUDGroup1Barcode", dr("MatrixUDGroup1Barcode").ToString)
                        .AddWithValue("MatrixUDGroup2StockID", dr("MatrixUDGroup2StockID").ToString)
                        .AddWithValue("MatrixUDGroup2Barcode", dr("MatrixUDGroup2Barcode").ToString)
                        .AddWithValue("MatrixUDGroup3StockID", dr("MatrixUDGroup3StockID").ToString)
                        .AddWithValue("MatrixUDGroup3Barcode", dr("MatrixUDGroup3Barcode").ToString)
                        .AddWithValue("CreateBy", dr("CreateBy").ToString)
                        ' Unlike formats, lines, colours and sizes, master dates get no fallback
                        ' to Now.
                        .AddWithValue("CreateDate", Convert.ToDateTime(dr("CreateDate")))
                        .AddWithValue("EditBy", dr("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(dr("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(dr("Stamp")))
                        .AddWithValue("AcTaxIDSupply", dr("AcTaxIDSupply").ToString)
                        .AddWithValue("AcTaxIDPurchase", dr("AcTaxIDPurchase").ToString)
                        .AddWithValue("StockIsGSTInclusive", dr("StockIsGSTInclusive").ToString)
                        .AddWithValue("IsEnableServiceCharge", dr("IsEnableServiceCharge").ToString)
                        .AddWithValue("AcStockGLPostingID", dr("AcStockGLPostingID").ToString)
                        .AddWithValue("StockReferenceCost", Convert.ToDecimal(dr("StockReferenceCost")))
                        .AddWithValue("AcStockTypeID", dr("AcStockTypeID").ToString)
                        .AddWithValue("StockPrice2IsGSTInclusive", dr("StockPrice2IsGSTInclusive").ToString)
                        .AddWithValue("StockPrice3IsGSTInclusive", dr("StockPrice3IsGSTInclusive").ToString)
                        .AddWithValue("StockPrice4IsGSTInclusive", dr("StockPrice4IsGSTInclusive").ToString)
                        .AddWithValue("StockPrice5IsGSTInclusive", dr("StockPrice5IsGSTInclusive").ToString)
                        .AddWithValue("IsStockNotesAddToSales", dr("IsStockNotesAddToSales").ToString)
                        .AddWithValue("StockIsOpenQuantity", dr("StockIsOpenQuantity").ToString)
                        .AddWithValue("StockIsSerialNumber", dr("StockIsSerialNumber").ToString)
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
                    End With
                    ' The master is sent on its own before any of its child rows are read from the
                    ' parent, so it is already written when the child transaction starts.
                    sqlCmd.ExecuteNonQuery()
                End Using

                ' New tables are created for each master, so child rows never carry over between
                ' masters.
                Dim dtD As New System.Data.DataTable
                ' Like dtD, these tables are created for this master and are filled only after the
                ' rows before them have been handled.
                Dim dtC As New System.Data.DataTable
                Dim dtS As New System.Data.DataTable

                ' The parent's lines are read before the branch's lines are deleted. If this read
                ' fails, the delete is never reached and the branch keeps its old lines.
                Using sqlDap As New SqlClient.SqlDataAdapter("SELECT * FROM AcStockMatrixD WHERE AcStockMatrixMID = @AcStockMatrixMID", sqlCon00)
                    sqlDap.SelectCommand.CommandType = CommandType.Text
                    sqlDap.SelectCommand.CommandTimeout = 600
                    ' The filter takes the master ID from dr, the master being processed, so only
                    ' that master's lines come back.
                    sqlDap.SelectCommand.Parameters.AddWithValue("@AcStockMatrixMID", dr("AcStockMatrixMID").ToString)
                    sqlDap.Fill(dtD)
                End Using
                ' All branch lines for this master are removed and rebuilt from the parent copy.
                ' Lines dropped at the parent therefore disappear from the branch too. The deletes
                ' and re-inserts of lines, colours and sizes run in one transaction, so a failure
                ' part-way leaves this master's child rows as they were.
                Dim sqlTranChild As SqlClient.SqlTransaction = sqlCon.BeginTransaction()
                ' The delete is keyed only on the master ID, so it removes every branch line
                ' carrying that ID, whatever its AcCompanyID.
                Using sqlCmd As New SqlClient.SqlCommand("DELETE AcStockMatrixD WHERE AcStockMatrixMID = @AcStockMatrixMID", sqlCon)
                    sqlCmd.CommandType = CommandType.Text
                    ' Setting Transaction is required. While sqlTranChild is pending on sqlCon,
                    ' SqlClient throws InvalidOperationException for any command on that
                    ' connection whose Transaction is not set.
                    sqlCmd.Transaction = sqlTranChild
                    sqlCmd.CommandTimeout = 600
                    sqlCmd.Parameters.AddWithValue("@AcStockMatrixMID", dr("AcStockMatrixMID").ToString)
                    sqlCmd.ExecuteNonQuery()
                End Using
                ' If the parent has no lines for this master, the loop body never runs. The delete
                ' above then leaves the master with no lines in the branch once the transaction
                ' commits.
                For Each drD As System.Data.DataRow In dtD.Rows
                    Using sqlCmd As New SqlClient.SqlCommand("pfSyncSubCompAcStockMatrixDAddNewUpdateExists", sqlCon)
                        sqlCmd.CommandType = CommandType.StoredProcedure
                        sqlCmd.Transaction = sqlTranChild
                        sqlCmd.CommandTimeout = 600
                        With sqlCmd.Parameters
                            .AddWithValue("AcStockMatrixDID", drD("AcStockMatrixDID").ToString)
                            ' drD's master ID comes from the parent row, which the select filtered
                            ' to equal dr's ID. It therefore matches the ID used in the delete.
                            .AddWithValue("AcStockMatrixMID", drD("AcStockMatrixMID").ToString)
                            ' Lines are also reassigned to the branch company ID.
                            .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                            .AddWithValue("AcStockID", drD("AcStockID").ToString)
                            .AddWithValue("AcStockUOMID", drD("AcStockUOMID").ToString)
                            .AddWithValue("StockBarcode", drD("StockBarcode").ToString)
                            .AddWithValue("StockDescription1", drD("StockDescription1").ToString)
                            ' Colour and size IDs on each line are copied as text. Nothing here
                            ' checks them against the colour and size rows written further down.
                            .AddWithValue("AcStockColorID", drD("AcStockColorID").ToString)
                            .AddWithValue("AcStockSizeID", drD("AcStockSizeID").ToString)
                            .AddWithValue("StockArticleNo", drD("StockArticleNo").ToString)
                            ' These flags are copied as the parent stored them, as text. They are
                            ' not recomputed against branch data.
                            .AddWithValue("IsNewRecord", drD("IsNewRecord").ToString)
                            .AddWithValue("IsStockBarcodeExists", drD("IsStockBarcodeExists").ToString)
                            .AddWithValue("IsStockExists", drD("IsStockExists").ToString)
                            .AddWithValue("CreateBy", drD("CreateBy").ToString)
                            If Not IsDBNull(drD("CreateDate")) AndAlso IsDate(drD("CreateDate")) Then
                                .AddWithValue("CreateDate", Convert.ToDateTime(drD("CreateDate")))
                            Else
                                .AddWithValue("CreateDate", Now)
                            End If
                            .AddWithValue("EditBy", drD("EditBy").ToString)
                            If Not IsDBNull(drD("EditDate")) AndAlso IsDate(drD("EditDate")) Then
                                .AddWithValue("EditDate", Convert.ToDateTime(drD("EditDate")))
                            Else
                                .AddWithValue("EditDate", Now)
                            End If
                            ' As with formats, Stamp has no fallback. A null here throws inside
                            ' the open transaction, and this master's child deletes and inserts
                            ' are never committed.
                            .AddWithValue("Stamp", Convert.ToInt32(drD("Stamp")))
                        End With
                        sqlCmd.ExecuteNonQuery()
                    End Using
                Next

                ' Colours follow the same read, delete, re-insert pattern as the lines, keyed by
                ' the same master ID.
                Using sqlDap As New SqlClient.SqlDataAdapter("SELECT * FROM AcStockMatrixColor WHERE AcStockMatrixMID = @AcStockMatrixMID", sqlCon00)
                    sqlDap.SelectCommand.CommandType = CommandType.Text
                    sqlDap.SelectCommand.CommandTimeout = 600
                    sqlDap.SelectCommand.Parameters.AddWithValue("@AcStockMatrixMID", dr("AcStockMatrixMID").ToString)
                    ' The colour and size reads run on sqlCon00 while sqlTranChild is still open
                    ' on the branch. Whatever locks the line delete took are held across these
                    ' parent queries.
                    sqlDap.Fill(dtC)
                End Using
                ' This delete is also keyed only on the master ID and joins the same transaction,
                ' so it commits or is abandoned together with the line changes.
                Using sqlCmd As New SqlClient.SqlCommand("DELETE AcStockMatrixColor WHERE AcStockMatrixMID = @AcStockMatrixMID", sqlCon)
                    sqlCmd.CommandType = CommandType.Text
                    sqlCmd.Transaction = sqlTranChild
                    sqlCmd.CommandTimeout = 600
                    sqlCmd.Parameters.AddWithValue("@AcStockMatrixMID", dr("AcStockMatrixMID").ToString)
                    sqlCmd.ExecuteNonQuery()
                End Using
                ' An empty dtC leaves the master with no colours in the branch after commit,
                ' mirroring the line case.
                For Each drC As System.Data.DataRow In dtC.Rows
                    Using sqlCmd As New SqlClient.SqlCommand("pfSyncSubCompAcStockMatrixColorAddNewUpdateExists", sqlCon)
                        sqlCmd.CommandType = CommandType.StoredProcedure
                        sqlCmd.Transaction = sqlTranChild
                        sqlCmd.CommandTimeout = 600
                        With sqlCmd.Parameters
                            .AddWithValue("AcStockMatrixColorID", drC("AcStockMatrixColorID").ToString)
                            ' The master ID is taken from the parent colour row, which the select
                            ' filtered to this master.
                            .AddWithValue("AcStockMatrixMID", drC("AcStockMatrixMID").ToString)
                            ' ItemNo and ItemDisplaySeq must be non-null. A null in either throws
                            ' InvalidCastException and ends the sync.
                            .AddWithValue("ItemNo", Convert.ToInt32(drC("ItemNo")))
                            .AddWithValue("ItemDisplaySeq", Convert.ToDecimal(drC("ItemDisplaySeq")))
                            .AddWithValue("AcStockColorID", drC("AcStockColorID").ToString)
                            .AddWithValue("AcStockColorDesc", drC("AcStockColorDesc").ToString)
                            .AddWithValue("MatrixColorStockID", drC("MatrixColorStockID").ToString)
                            .AddWithValue("MatrixColorBarcode", drC("MatrixColorBarcode").ToString)
                            .AddWithValue("CreateBy", drC("CreateBy").ToString)
                            If Not IsDBNull(drC("CreateDate")) AndAlso IsDate(drC("CreateDate")) Then
                                .AddWithValue("CreateDate", Convert.ToDateTime(drC("CreateDate")))
                            Else
                                .AddWithValue("CreateDate", Now)
                            End If
                            .AddWithValue("EditBy", drC("EditBy").ToString)
                            If Not IsDBNull(drC("EditDate")) AndAlso IsDate(drC("EditDate")) Then
                                .AddWithValue("EditDate", Convert.ToDateTime(drC("EditDate")))
                            Else
                                .AddWithValue("EditDate", Now)
                            End If
                            .AddWithValue("Stamp", Convert.ToInt32(drC("Stamp")))
                        End With
                        sqlCmd.ExecuteNonQuery()
                    End Using
                Next

                ' Sizes follow the same read, delete, re-insert pattern as colours.
                Using sqlDap As New SqlClient.SqlDataAdapter("SELECT * FROM AcStockMatrixSize WHERE AcStockMatrixMID = @AcStockMatrixMID", sqlCon00)
                    sqlDap.SelectCommand.CommandType = CommandType.Text
                    sqlDap.SelectCommand.CommandTimeout = 600
                    sqlDap.SelectCommand.Parameters.AddWithValue("@AcStockMatrixMID", dr("AcStockMatrixMID").ToString)
                    sqlDap.Fill(dtS)
                End Using
                ' Sizes are deleted last, inside the same transaction, so all three child tables
                ' for the master change together or not at all.
                Using sqlCmd As New SqlClient.SqlCommand("DELETE AcStockMatrixSize WHERE AcStockMatrixMID = @AcStockMatrixMID", sqlCon)
                    sqlCmd.CommandType = CommandType.Text
                    sqlCmd.Transaction = sqlTranChild
                    sqlCmd.CommandTimeout = 600
                    sqlCmd.Parameters.AddWithValue("@AcStockMatrixMID", dr("AcStockMatrixMID").ToString)
                    sqlCmd.ExecuteNonQuery()
                End Using
                ' An empty dtS leaves the master with no sizes in the branch after commit.
                For Each drS As System.Data.DataRow In dtS.Rows
                    Using sqlCmd As New SqlClient.SqlCommand("pfSyncSubCompAcStockMatrixSizeAddNewUpdateExists", sqlCon)
                        sqlCmd.CommandType = CommandType.StoredProcedure
                        sqlCmd.Transaction = sqlTranChild
                        sqlCmd.CommandTimeout = 600
                        With sqlCmd.Parameters
                            .AddWithValue("AcStockMatrixSizeID", drS("AcStockMatrixSizeID").ToString)
                            .AddWithValue("AcStockMatrixMID", drS("AcStockMatrixMID").ToString)
                            ' As with colours, ItemNo and ItemDisplaySeq have no null check. A
                            ' null in either throws before Commit, so this master's child changes
                            ' are not kept.
                            .AddWithValue("ItemNo", Convert.ToInt32(drS("ItemNo")))
                            .AddWithValue("ItemDisplaySeq", Convert.ToDecimal(drS("ItemDisplaySeq")))
                            .AddWithValue("AcStockSizeID", drS("AcStockSizeID").ToString)
                            .AddWithValue("AcStockSizeDesc", drS("AcStockSizeDesc").ToString)
                            .AddWithValue("MatrixSizeStockID", drS("MatrixSizeStockID").ToString)
                            .AddWithValue("MatrixSizeBarcode", drS("MatrixSizeBarcode").ToString)
                            .AddWithValue("CreateBy", drS("CreateBy").ToString)
                            If Not IsDBNull(drS("CreateDate")) AndAlso IsDate(drS("CreateDate")) Then
                                .AddWithValue("CreateDate", Convert.ToDateTime(drS("CreateDate")))
                            Else
                                .AddWithValue("CreateDate", Now)
                            End If
                            .AddWithValue("EditBy", drS("EditBy").ToString)
                            If Not IsDBNull(drS("EditDate")) AndAlso IsDate(drS("EditDate")) Then
                                .AddWithValue("EditDate", Convert.ToDateTime(drS("EditDate")))
                            Else
                                .AddWithValue("EditDate", Now)
                            End If
                            .AddWithValue("Stamp", Convert.ToInt32(drS("Stamp")))
                        End With
                        sqlCmd.ExecuteNonQuery()
                    End Using
                Next
                ' There is one commit per master, and it comes only after lines, colours and sizes
                ' are all sent. For example, if the third of three masters fails on a size row,
                ' masters one and two keep their new children, while master three keeps its
                ' updated master row and its earlier child rows.
                sqlTranChild.Commit()
            Next

        Catch ex As Exception
            ' One exception abandons all remaining formats and masters. Rows already written stay
            ' in the branch, except the uncommitted child rows of the failing master, which roll back.
            SyncStatus = SyncStatusEnum.Failed
            ' Only ex.Message is kept. The failing master's ID and the stack trace are not added.
            ' AppendLine adds to any text already in SyncErrorLog rather than replacing it.
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Both connections are closed whether or not they were opened. Closing an already
            ' closed SqlConnection does not throw.
            sqlCon.Close()
            ' The parent connection is closed after the branch one. If the load phase returned
            ' early, this block was never entered, and the earlier Finally already closed
            ' sqlCon00.
            sqlCon00.Close()
        End Try
    End Sub
#End Region

End Class

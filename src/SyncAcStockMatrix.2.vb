' Copies stock matrix data from a parent company database into a branch database in two phases:
' read everything first, then write. DoSyncData fills one table with matrix masters through a
' stored procedure and another with every matrix format row, using the parent connection. It then
' writes all formats to the branch. For each master it writes the master row, then replaces that
' master's lines, colours and sizes by deleting the branch rows and adding the parent's. An
' exception in either phase marks SyncStatus as Failed and appends its message to SyncErrorLog
' instead of propagating, and a failure in the read phase does not stop the write phase. The
' constructor tags the instance with the stock matrix sync ID, and RunProcess adds nothing to the
' base run.
Imports System.Data.SqlClient

''' <summary>
''' myDBConnection, SyncStatus, SyncErrorLog, pbarMaster, SetProgressText and GetParentCompanyID are
''' used here but declared outside this file; this class only supplies the stock matrix reads and
''' writes.
''' </summary>
Public Class SyncAcStockMatrix : Inherits SmartSyncBase

    ''' <summary>
    ''' Passes both arguments straight to the base implementation and adds no steps of its own.
    ''' </summary>
    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub

    Public Sub New()

        MyBase.New()

        ' The base constructor has already run by this point, so this assignment replaces any sync
        ' ID the base set and marks the instance as the stock matrix sync.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockMatrix

    End Sub

    Protected Overrides Sub DoSyncData()

        ' The base step runs before anything is read from the parent, so whatever it prepares is
        ' in place for both phases below.
        MyBase.DoSyncData()

        ' Both tables are filled in the read phase and consumed in the write phase. If the master
        ' fetch throws, neither table gets rows and both write loops do nothing. If only the
        ' format fetch throws, the masters are still written.
        Dim drMaster As DataTable = New DataTable
        Dim drMFormat As DataTable = New DataTable

        ' The parent company ID is used only to select masters. Every master and line written
        ' later carries myDBConnection.BranchAcCompanyID instead.
        Dim strAcCompanyID As String = GetParentCompanyID()

        ' This connection is opened for the two reads, closed in the Finally, and opened again
        ' inside the write phase to read each master's lines, colours and sizes.
        Dim myConnection1 As SqlConnection = New SqlConnection(myDBConnection.ParentDBConnectionString)

        Try

            ' The connection is opened once here so both Fill calls share it. Fill leaves an
            ' already open connection open, so it stays open for the second adapter.
            myConnection1.Open()

            Using myCommand As SqlDataAdapter = New SqlDataAdapter("pfSyncSubCompAcStockMatrixMSelect", myConnection1)

                myCommand.SelectCommand.CommandType = CommandType.StoredProcedure
                myCommand.SelectCommand.CommandTimeout = 600

                With myCommand.SelectCommand.Parameters

                    .AddWithValue("AcClientSocketSubCompID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcCompanyID", strAcCompanyID)
                    .AddWithValue("IsUpdateOnly", "Y")

                End With

                ' The procedure decides which masters come back. Its three arguments are the
                ' sub-company ID of this connection, the parent company ID and a fixed "Y" flag.
                myCommand.Fill(drMaster)

            End Using

            ' This query has no WHERE clause, so every format row in the parent is sent to the
            ' branch on each run, whatever company or masters were selected above.
            Using myCommand As SqlDataAdapter = New SqlDataAdapter("SELECT * FROM AcStockMatrixFormat", myConnection1)

                myCommand.SelectCommand.CommandType = CommandType.Text

                myCommand.Fill(drMFormat)

            End Using

        Catch ex As Exception

            ' The error is recorded, not rethrown. Execution falls through to the write phase with
            ' whatever the tables hold.
            SyncStatus = SyncStatusEnum.Failed

            SyncErrorLog.AppendLine(ex.Message)

        Finally

            ' Closing in the Finally releases the parent connection whether or not the reads
            ' succeeded.
            myConnection1.Close()

        End Try

        ' Every insert, update and delete in this method goes through this connection to the
        ' branch database; the parent is only read from.
        Dim myConnection2 As SqlConnection = New SqlConnection(myDBConnection.DBConnectionString)

        Try

            myConnection2.Open()
            ' The parent connection closed after the first phase is opened again here because each
            ' master's lines, colours and sizes are read from the parent inside the loop below.
            ' Every write goes through myConnection2. Apart from each master's lines, whose delete
            ' and re-add share one transaction, each call commits on its own and a failure keeps
            ' everything written before it.
            myConnection1.Open()

            '// Sync Stock Matrix

            SetProgressText("Sync Stock Matrix Format...")

            Dim intRecordCount As Integer = 0
            ' The progress bar is sized to the row count and advanced once per row. For example,
            ' with 3 formats the Maximum is 3 and the text shows "[1 / 3]", "[2 / 3]" and "[3 /
            ' 3]" as Position moves from 1 to 3.
            Dim intTotalRecords As Integer = drMFormat.Rows.Count

            pbarMaster.Properties.Maximum = intTotalRecords
            pbarMaster.Position = 0

            For Each drRow As DataRow In drMFormat.Rows

                intRecordCount += 1

                SetProgressText(String.Format("Sync Stock Matrix Format [{0} / {1}]...", intRecordCount.ToString, intTotalRecords.ToString))

                pbarMaster.Position += 1

                ' Pumping pending window messages lets the form repaint the new progress text and
                ' bar position during a long loop on the UI thread.
                Application.DoEvents()

                ' A new command is built and disposed for each row, so parameters never carry over
                ' from one format to the next.
                Using myCommand As SqlCommand = New SqlCommand("pfSyncSubCompAcStockMatrixFormatAddNewUpdateExists", myConnection2)

                    myCommand.CommandType = CommandType.StoredProcedure
                    myCommand.CommandTimeout = 600

                    With myCommand.Parameters

                        ' Text columns are passed through ToString, so a database null reaches the
                        ' procedure as text, never as a database null.
                        .AddWithValue("AcStockMatrixFormatID", drRow("AcStockMatrixFormatID").ToString)
                        .AddWithValue("AcStockMatrixFormatDesc", drRow("AcStockMatrixFormatDesc").ToString)
                        .AddWithValue("StockMatrixType", drRow("StockMatrixType").ToString)
                        .AddWithValue("BarcodeMatrixType", drRow("BarcodeMatrixType").ToString)
                        .AddWithValue("StockPattern", drRow("StockPattern").ToString)
                        .AddWithValue("BarcodePattern", drRow("BarcodePattern").ToString)
                        .AddWithValue("StockDescription1Pattern", drRow("StockDescription1Pattern").ToString)
                        .AddWithValue("CreateBy", drRow("CreateBy").ToString)

                        ' A null or non-date CreateDate is replaced with the current local time
                        ' instead of failing. For example, a DBNull CreateDate is sent as Now,
                        ' while a valid parent date is sent unchanged. EditDate below follows the
                        ' same rule.
                        If Not IsDBNull(drRow("CreateDate")) AndAlso IsDate(drRow("CreateDate")) Then
                            .AddWithValue("CreateDate", Convert.ToDateTime(drRow("CreateDate")))

                        Else
                            .AddWithValue("CreateDate", Now)

                        End If

                        .AddWithValue("EditBy", drRow("EditBy").ToString)

                        If Not IsDBNull(drRow("EditDate")) AndAlso IsDate(drRow("EditDate")) Then
                            .AddWithValue("EditDate", Convert.ToDateTime(drRow("EditDate")))

                        Else
                            .AddWithValue("EditDate", Now)

                        End If

                        ' Stamp has no fallback: Convert.ToInt32 throws on DBNull, which jumps to
                        ' the Catch and skips every format and master not yet written.
                        .AddWithValue("Stamp", Convert.ToInt32(drRow("Stamp")))

                    End With

                    ' All formats are written before the first master, so any format a master
                    ' names through AcStockMatrixFormatID is already in the branch when the master
                    ' arrives, provided it exists in the parent table.
                    myCommand.ExecuteNonQuery()

                End Using

            Next

            SetProgressText("Sync Stock Matrix...")

            ' The counter and progress bar are reused for the master loop and reset from the
            ' format count, so the bar restarts at 0 with Maximum equal to the number of masters.
            intRecordCount = 0
            intTotalRecords = drMaster.Rows.Count

            pbarMaster.Properties.Maximum = intTotalRecords
            pbarMaster.Position = 0

            For Each drRow As DataRow In drMaster.Rows

                intRecordCount += 1

                SetProgressText(String.Format("Sync Stock Matrix [{0} / {1}]...", intRecordCount.ToString, intTotalRecords.ToString))

                pbarMaster.Position += 1

                Application.DoEvents()

                ' Each master row is written before its lines, colours and sizes are read or
                ' replaced. A failure here leaves this master's children in the branch untouched.
                Using myCommand As SqlCommand = New SqlCommand("pfSyncSubCompAcStockMatrixMAddNewUpdateExists", myConnection2)

                    myCommand.CommandType = CommandType.StoredProcedure
                    myCommand.CommandTimeout = 600

                    With myCommand.Parameters

                        .AddWithValue("AcStockMatrixMID", drRow("AcStockMatrixMID").ToString)
                        ' DocumentDate is converted without the null check used for formats and
                        ' child rows, so a DBNull here throws and ends the whole master loop
                        ' through the Catch.
                        .AddWithValue("DocumentDate", Convert.ToDateTime(drRow("DocumentDate")))
                        .AddWithValue("StockArticleNo", drRow("StockArticleNo").ToString)
                        ' The company ID comes from the branch connection settings, not from the
                        ' parent row, so the master is recorded under the branch company.
                        .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                        .AddWithValue("RefDocumentNo", drRow("RefDocumentNo").ToString)
                        .AddWithValue("DocumentRemark", drRow("DocumentRemark").ToString)
                        .AddWithValue("ExtraRemark1", drRow("ExtraRemark1").ToString)
                        .AddWithValue("ExtraRemark2", drRow("ExtraRemark2").ToString)
                        .AddWithValue("ExtraRemark3", drRow("ExtraRemark3").ToString)
                        .AddWithValue("ExtraRemark4", drRow("ExtraRemark4").ToString)
                        .AddWithValue("DocumentNote", drRow("DocumentNote").ToString)
                        .AddWithValue("AcStockMatrixFormatID", drRow("AcStockMatrixFormatID").ToString)
                        .AddWithValue("AcStockBrandID", drRow("AcStockBrandID").ToString)
                        .AddWithValue("AcStockGroupID", drRow("AcStockGroupID").ToString)
                        .AddWithValue("AcStockCategoryID", drRow("AcStockCategoryID").ToString)
                        .AddWithValue("AcStockUDGroup1ID", drRow("AcStockUDGroup1ID").ToString)
                        .AddWithValue("AcStockUDGroup2ID", drRow("AcStockUDGroup2ID").ToString)
                        .AddWithValue("AcStockUDGroup3ID", drRow("AcStockUDGroup3ID").ToString)
                        .AddWithValue("AcStockUOMID", drRow("AcStockUOMID").ToString)
                        .AddWithValue("AcStockUOMIDBaseID", drRow("AcStockUOMIDBaseID").ToString)
                        .AddWithValue("StockDescription1", drRow("StockDescription1").ToString)
                        .AddWithValue("IsStockDescription1IncludeBrand", drRow("IsStockDescription1IncludeBrand").ToString)
                        .AddWithValue("IsStockDescription1IncludeGroup", drRow("IsStockDescription1IncludeGroup").ToString)
                        .AddWithValue("IsStockDescription1IncludeCategory", drRow("IsStockDescription1IncludeCategory").ToString)
                        .AddWithValue("IsStockDescription1IncludeColor", drRow("IsStockDescription1IncludeColor").ToString)
                        .AddWithValue("IsStockDescription1IncludeSize", drRow("IsStockDescription1IncludeSize").ToString)
                        .AddWithValue("IsStockDescription1IncludeUDGroup1", drRow("IsStockDescription1IncludeUDGroup1").ToString)
                        .AddWithValue("IsStockDescription1IncludeUDGroup2", drRow("IsStockDescription1IncludeUDGroup2").ToString)
                        .AddWithValue("IsStockDescription1IncludeUDGroup3", drRow("IsStockDescription1IncludeUDGroup3").ToString)
                        .AddWithValue("StockDescription2", drRow("StockDescription2").ToString)
                        ' Every numeric column is converted with Convert.ToDecimal. A DBNull in
                        ' any of them throws before the procedure runs, and this master and all
                        ' later masters are skipped.
                        .AddWithValue("StockUOMRate", Convert.ToDecimal(drRow("StockUOMRate")))
                        .AddWithValue("StockCost", Convert.ToDecimal(drRow("StockCost")))
                        .AddWithValue("StockPrice1", Convert.ToDecimal(drRow("StockPrice1")))
                        .AddWithValue("StockPrice2", Convert.ToDecimal(drRow("StockPrice2")))
                        .AddWithValue("StockPrice3", Convert.ToDecimal(drRow("StockPrice3")))
                        .AddWithValue("StockPrice4", Convert.ToDecimal(drRow("StockPrice4")))
                        .AddWithValue("StockPrice5", Convert.ToDecimal(drRow("StockPrice5")))
                        .AddWithValue("StockGovernmentTaxRate", Convert.ToDecimal(drRow("StockGovernmentTaxRate")))
                        .AddWithValue("AcCostingMethodID", drRow("AcCostingMethodID").ToString)
                        .AddWithValue("StockIsNotAllowDiscount", drRow("StockIsNotAllowDiscount").ToString)
                        .AddWithValue("StockIsActive", drRow("StockIsActive").ToString)
                        .AddWithValue("StockIsOpenPrice", drRow("StockIsOpenPrice").ToString)
                        .AddWithValue("StockIsWeightItem", drRow("StockIsWeightItem").ToString)
                        .AddWithValue("StockIsAutoBOM", drRow("StockIsAutoBOM").ToString)
                        .AddWithValue("StockIsConsignIn", drRow("StockIsConsignIn").ToString)
                        .AddWithValue("StockNotes", drRow("StockNotes").ToString)
                        .AddWithValue("StockISBN", drRow("StockISBN").ToString)
                        .AddWithValue("PriceSellAlertLevelMinValue", Convert.ToDecimal(drRow("PriceSellAlertLevelMinValue")))
                        .AddWithValue("PriceSellAlertLevelMaxValue", Convert.ToDecimal(drRow("PriceSellAlertLevelMaxValue")))
                        .AddWithValue("PricePurchaseAlertLevelMinValue", Convert.ToDecimal(drRow("PricePurchaseAlertLevelMinValue")))
                        .AddWithValue("PricePurchaseAlertLevelMaxValue", Convert.ToDecimal(drRow("PricePurchaseAlertLevelMaxValue")))
                        .AddWithValue("QuantityAlertLevelOnSell", Convert.ToDecimal(drRow("QuantityAlertLevelOnSell")))
                        .AddWithValue("QuantityAlertLevelOnPurchase", Convert.ToDecimal(drRow("QuantityAlertLevelOnPurchase")))
                        .AddWithValue("QuantityMinimumLevel", Convert.ToDecimal(drRow("QuantityMinimumLevel")))
                        .AddWithValue("QuantityMaximumLevel", Convert.ToDecimal(drRow("QuantityMaximumLevel")))
                        .AddWithValue("QuantityReorderLevel", Convert.ToDecimal(drRow("QuantityReorderLevel")))
                        .AddWithValue("QuantityReoderDefaultValue", Convert.ToDecimal(drRow("QuantityReoderDefaultValue")))
                        .AddWithValue("QuantityNormalLevel", Convert.ToDecimal(drRow("QuantityNormalLevel")))
                        .AddWithValue("IsEnablePriceSellAlertLevelMin", drRow("IsEnablePriceSellAlertLevelMin").ToString)
                        .AddWithValue("IsEnablePriceSellAlertLevelMax", drRow("IsEnablePriceSellAlertLevelMax").ToString)
                        .AddWithValue("IsEnablePricePurchaseAlertLevelMin", drRow("IsEnablePricePurchaseAlertLevelMin").ToString)
                        .AddWithValue("IsEnablePricePurchaseAlertLevelMax", drRow("IsEnablePricePurchaseAlertLevelMax").ToString)
                        .AddWithValue("IsEnableQuantityAlertLevelOnSell", drRow("IsEnableQuantityAlertLevelOnSell").ToString)
                        .AddWithValue("IsEnableQuantityAlertLevelOnPurchase", drRow("IsEnableQuantityAlertLevelOnPurchase").ToString)
                        .AddWithValue("MatrixBrandStockID", drRow("MatrixBrandStockID").ToString)
                        .AddWithValue("MatrixBrandBarcode", drRow("MatrixBrandBarcode").ToString)
                        .AddWithValue("MatrixGroupStockID", drRow("MatrixGroupStockID").ToString)
                        .AddWithValue("MatrixGroupBarcode", drRow("MatrixGroupBarcode").ToString)
                        .AddWithValue("MatrixCategoryStockID", drRow("MatrixCategoryStockID").ToString)
                        .AddWithValue("MatrixCategoryBarcode", drRow("MatrixCategoryBarcode").ToString)
                        .AddWithValue("MatrixUDGroup1StockID", drRow("MatrixUDGroup1StockID").ToString)
                        .AddWithValue("MatrixUDGroup1Barcode", drRow("MatrixUDGroup1Barcode").ToString)
                        .AddWithValue("MatrixUDGroup2StockID", drRow("MatrixUDGroup2StockID").ToString)
                        .AddWithValue("MatrixUDGroup2Barcode", drRow("MatrixUDGroup2Barcode").ToString)
                        .AddWithValue("MatrixUDGroup3StockID", drRow("MatrixUDGroup3StockID").ToString)
                        .AddWithValue("MatrixUDGroup3Barcode", drRow("MatrixUDGroup3Barcode").ToString)
                        .AddWithValue("CreateBy", drRow("CreateBy").ToString)
                        ' Unlike format, line, colour and size rows, the master's CreateDate and
                        ' EditDate have no fallback to Now; both must hold convertible dates in
                        ' the parent.
                        .AddWithValue("CreateDate", Convert.ToDateTime(drRow("CreateDate")))
                        .AddWithValue("EditBy", drRow("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(drRow("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(drRow("Stamp")))
                        .AddWithValue("AcTaxIDSupply", drRow("AcTaxIDSupply").ToString)
                        .AddWithValue("AcTaxIDPurchase", drRow("AcTaxIDPurchase").ToString)
                        .AddWithValue("StockIsGSTInclusive", drRow("StockIsGSTInclusive").ToString)
                        .AddWithValue("IsEnableServiceCharge", drRow("IsEnableServiceCharge").ToString)
                        .AddWithValue("AcStockGLPostingID", drRow("AcStockGLPostingID").ToString)
                        .AddWithValue("StockReferenceCost", Convert.ToDecimal(drRow("StockReferenceCost")))
                        .AddWithValue("AcStockTypeID", drRow("AcStockTypeID").ToString)
                        .AddWithValue("StockPrice2IsGSTInclusive", drRow("StockPrice2IsGSTInclusive").ToString)
                        .AddWithValue("StockPrice3IsGSTInclusive", drRow("StockPrice3IsGSTInclusive").ToString)
                        .AddWithValue("StockPrice4IsGSTInclusive", drRow("StockPrice4IsGSTInclusive").ToString)
                        .AddWithValue("StockPrice5IsGSTInclusive", drRow("StockPrice5IsGSTInclusive").ToString)
                        .AddWithValue("IsStockNotesAddToSales", drRow("IsStockNotesAddToSales").ToString)
                        .AddWithValue("StockIsOpenQuantity", drRow("StockIsOpenQuantity").ToString)
                        .AddWithValue("StockIsSerialNumber", drRow("StockIsSerialNumber").ToString)
                        .AddWithValue("CommissionByAmountStockPrice1", Convert.ToDecimal(drRow("CommissionByAmountStockPrice1")))
                        .AddWithValue("CommissionByAmountStockPrice2", Convert.ToDecimal(drRow("CommissionByAmountStockPrice2")))
                        .AddWithValue("CommissionByAmountStockPrice3", Convert.ToDecimal(drRow("CommissionByAmountStockPrice3")))
                        .AddWithValue("CommissionByAmountStockPrice4", Convert.ToDecimal(drRow("CommissionByAmountStockPrice4")))
                        .AddWithValue("CommissionByAmountStockPrice5", Convert.ToDecimal(drRow("CommissionByAmountStockPrice5")))
                        .AddWithValue("CommissionByPercentStockPrice1", Convert.ToDecimal(drRow("CommissionByPercentStockPrice1")))
                        .AddWithValue("CommissionByPercentStockPrice2", Convert.ToDecimal(drRow("CommissionByPercentStockPrice2")))
                        .AddWithValue("CommissionByPercentStockPrice3", Convert.ToDecimal(drRow("CommissionByPercentStockPrice3")))
                        .AddWithValue("CommissionByPercentStockPrice4", Convert.ToDecimal(drRow("CommissionByPercentStockPrice4")))
                        .AddWithValue("CommissionByPercentStockPrice5", Convert.ToDecimal(drRow("CommissionByPercentStockPrice5")))
                        .AddWithValue("StockPriceMarkupByPercent", Convert.ToDecimal(drRow("StockPriceMarkupByPercent")))
                        .AddWithValue("StockPrice1ProfitMarginPercent", Convert.ToDecimal(drRow("StockPrice1ProfitMarginPercent")))
                        .AddWithValue("StockPrice2ProfitMarginPercent", Convert.ToDecimal(drRow("StockPrice2ProfitMarginPercent")))
                        .AddWithValue("StockPrice3ProfitMarginPercent", Convert.ToDecimal(drRow("StockPrice3ProfitMarginPercent")))
                        .AddWithValue("StockPrice4ProfitMarginPercent", Convert.ToDecimal(drRow("StockPrice4ProfitMarginPercent")))
                        .AddWithValue("StockPrice5ProfitMarginPercent", Convert.ToDecimal(drRow("StockPrice5ProfitMarginPercent")))
                        .AddWithValue("StockPriceMarkupOption", drRow("StockPriceMarkupOption").ToString)
                        .AddWithValue("StockDimensionHeight", Convert.ToDecimal(drRow("StockDimensionHeight")))
                        .AddWithValue("StockDimensionWidth", Convert.ToDecimal(drRow("StockDimensionWidth")))
                        .AddWithValue("StockDimensionLength", Convert.ToDecimal(drRow("StockDimensionLength")))
                        .AddWithValue("StockWeight", Convert.ToDecimal(drRow("StockWeight")))
                        .AddWithValue("AcStockUOMIDDimension", drRow("AcStockUOMIDDimension").ToString)
                        .AddWithValue("AcStockUOMIDWeight", drRow("AcStockUOMIDWeight").ToString)
                        .AddWithValue("AcStockUOMIDWeighingType", drRow("AcStockUOMIDWeighingType").ToString)
                        .AddWithValue("StockExtraRemark1", drRow("StockExtraRemark1").ToString)
                        .AddWithValue("StockExtraRemark2", drRow("StockExtraRemark2").ToString)
                        .AddWithValue("StockExtraRemark3", drRow("StockExtraRemark3").ToString)
                        .AddWithValue("StockExtraRemark4", drRow("StockExtraRemark4").ToString)
                        .AddWithValue("AcTaxIDSupplySST", drRow("AcTaxIDSupplySST").ToString)
                        .AddWithValue("AcTaxIDPurchaseSST", drRow("AcTaxIDPurchaseSST").ToString)
                        .AddWithValue("AcTariffID", drRow("AcTariffID").ToString)
                        .AddWithValue("IsStockNotesAddToPurchase", drRow("IsStockNotesAddToPurchase").ToString)
                        .AddWithValue("StockNotesPurchase", drRow("StockNotesPurchase").ToString)

                    End With

                    myCommand.ExecuteNonQuery()

                End Using

                '// AcStockMatrixD

                Dim drItems As New DataTable
                ' New tables are created on each pass, so lines, colours or sizes of the previous
                ' master never carry into this one.
                Dim drColor As New DataTable
                Dim drSize As New DataTable

                ' The read is parameterised by the master ID from the parent row. SELECT * returns
                ' whatever columns the parent table has, but only the columns named in the loop
                ' below are sent.
                Using myCommand As SqlDataAdapter = New SqlDataAdapter("SELECT * FROM AcStockMatrixD WHERE AcStockMatrixMID = @AcStockMatrixMID", myConnection1)

                    myCommand.SelectCommand.CommandType = CommandType.Text
                    myCommand.SelectCommand.CommandTimeout = 600

                    myCommand.SelectCommand.Parameters.AddWithValue("@AcStockMatrixMID", drRow("AcStockMatrixMID").ToString)

                    myCommand.Fill(drItems)

                End Using

                '// Delete all related AcStockMatrixD

                Dim trnItems As SqlTransaction = myConnection2.BeginTransaction()

                Using myCommand As SqlCommand = New SqlCommand("DELETE AcStockMatrixD WHERE AcStockMatrixMID = @AcStockMatrixMID", myConnection2)

                    myCommand.CommandType = CommandType.Text
                    myCommand.CommandTimeout = 600
                    ' While trnItems is pending, SqlClient rejects any command on myConnection2
                    ' that lacks this Transaction assignment. Any new command placed between
                    ' BeginTransaction and Commit must set it too.
                    myCommand.Transaction = trnItems

                    myCommand.Parameters.AddWithValue("@AcStockMatrixMID", drRow("AcStockMatrixMID").ToString)

                    ' All branch rows for this master are deleted before the parent's rows are
                    ' added back, so rows removed in the parent also disappear from the branch.
                    ' The delete and the inserts share one transaction that commits after the last
                    ' insert; on a failure it is left uncommitted and closing the connection rolls
                    ' it back. Colours and sizes below follow the same delete-then-add pattern.
                    myCommand.ExecuteNonQuery()

                End Using

                ' If the parent has no lines for this master, the loop does nothing and the commit
                ' leaves the branch with no lines for it.
                For Each drDItems As DataRow In drItems.Rows

                    Using myCommand As SqlCommand = New SqlCommand("pfSyncSubCompAcStockMatrixDAddNewUpdateExists", myConnection2)

                        myCommand.CommandType = CommandType.StoredProcedure
                        myCommand.CommandTimeout = 600
                        ' This command joins the same transaction as the delete, so an insert
                        ' failure leaves the branch lines for this master as they were before the
                        ' delete.
                        myCommand.Transaction = trnItems

                        With myCommand.Parameters

                            .AddWithValue("AcStockMatrixDID", drDItems("AcStockMatrixDID").ToString)
                            ' The master ID comes from the line row itself, which matches the
                            ' delete's filter because the lines were selected by that same ID.
                            .AddWithValue("AcStockMatrixMID", drDItems("AcStockMatrixMID").ToString)
                            .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                            .AddWithValue("AcStockID", drDItems("AcStockID").ToString)
                            .AddWithValue("AcStockUOMID", drDItems("AcStockUOMID").ToString)
                            .AddWithValue("StockBarcode", drDItems("StockBarcode").ToString)
                            .AddWithValue("StockDescription1", drDItems("StockDescription1").ToString)
                            .AddWithValue("AcStockColorID", drDItems("AcStockColorID").ToString)
                            .AddWithValue("AcStockSizeID", drDItems("AcStockSizeID").ToString)
                            .AddWithValue("StockArticleNo", drDItems("StockArticleNo").ToString)
                            ' IsNewRecord, IsStockBarcodeExists and IsStockExists are copied as
                            ' text from the parent row; this method neither sets nor checks them.
                            .AddWithValue("IsNewRecord", drDItems("IsNewRecord").ToString)
                            .AddWithValue("IsStockBarcodeExists", drDItems("IsStockBarcodeExists").ToString)
                            .AddWithValue("IsStockExists", drDItems("IsStockExists").ToString)
                            .AddWithValue("CreateBy", drDItems("CreateBy").ToString)

                            If Not IsDBNull(drDItems("CreateDate")) AndAlso IsDate(drDItems("CreateDate")) Then
                                .AddWithValue("CreateDate", Convert.ToDateTime(drDItems("CreateDate")))

                            Else
                                .AddWithValue("CreateDate", Now)

                            End If

                            .AddWithValue("EditBy", drDItems("EditBy").ToString)

                            If Not IsDBNull(drDItems("EditDate")) AndAlso IsDate(drDItems("EditDate")) Then
                                .AddWithValue("EditDate", Convert.ToDateTime(drDItems("EditDate")))

                            Else
                                .AddWithValue("EditDate", Now)

                            End If

                            ' As with formats, a DBNull Stamp throws. Here that happens before the
                            ' commit, so the transaction is still pending when the Catch runs.
                            .AddWithValue("Stamp", Convert.ToInt32(drDItems("Stamp")))

                        End With

                        myCommand.ExecuteNonQuery()

                    End Using

                Next

                ' After the commit no transaction is pending on myConnection2, so the colour and
                ' size commands below can run without a Transaction assignment.
                trnItems.Commit()

                '// AcStockMatrixColor

                Using myCommand As SqlDataAdapter = New SqlDataAdapter("SELECT * FROM AcStockMatrixColor WHERE AcStockMatrixMID = @AcStockMatrixMID", myConnection1)

                    ' Colours are read from the parent only after the lines are committed, so a
                    ' failure in the line step leaves this master's colours in the branch
                    ' untouched.
                    myCommand.SelectCommand.CommandType = CommandType.Text
                    myCommand.SelectCommand.CommandTimeout = 600

                    myCommand.SelectCommand.Parameters.AddWithValue("@AcStockMatrixMID", drRow("AcStockMatrixMID").ToString)

                    myCommand.Fill(drColor)

                End Using

                '// Delete all related AcStockMatrixColor

                Using myCommand As SqlCommand = New SqlCommand("DELETE AcStockMatrixColor WHERE AcStockMatrixMID = @AcStockMatrixMID", myConnection2)

                    myCommand.CommandType = CommandType.Text
                    myCommand.CommandTimeout = 600

                    myCommand.Parameters.AddWithValue("@AcStockMatrixMID", drRow("AcStockMatrixMID").ToString)

                    ' This delete is outside any transaction. If a later colour insert throws, the
                    ' branch keeps only the colours inserted before the failure, and the Catch
                    ' skips the remaining masters.
                    myCommand.ExecuteNonQuery()

                End Using

                ' The loop variable reuses the name drDItems, but here each row is a colour row
                ' with its own columns.
                For Each drDItems As DataRow In drColor.Rows

                    Using myCommand As SqlCommand = New SqlCommand("pfSyncSubCompAcStockMatrixColorAddNewUpdateExists", myConnection2)

                        myCommand.CommandType = CommandType.StoredProcedure
                        myCommand.CommandTimeout = 600

                        With myCommand.Parameters

                            .AddWithValue("AcStockMatrixColorID", drDItems("AcStockMatrixColorID").ToString)
                            .AddWithValue("AcStockMatrixMID", drDItems("AcStockMatrixMID").ToString)
                            ' ItemNo goes as an integer and ItemDisplaySeq as a decimal. A DBNull
                            ' in either throws, in the same way as Stamp.
                            .AddWithValue("ItemNo", Convert.ToInt32(drDItems("ItemNo")))
                            .AddWithValue("ItemDisplaySeq", Convert.ToDecimal(drDItems("ItemDisplaySeq")))
                            .AddWithValue("AcStockColorID", drDItems("AcStockColorID").ToString)
                            .AddWithValue("AcStockColorDesc", drDItems("AcStockColorDesc").ToString)
                            .AddWithValue("MatrixColorStockID", drDItems("MatrixColorStockID").ToString)
                            .AddWithValue("MatrixColorBarcode", drDItems("MatrixColorBarcode").ToString)
                            .AddWithValue("CreateBy", drDItems("CreateBy").ToString)

                            If Not IsDBNull(drDItems("CreateDate")) AndAlso IsDate(drDItems("CreateDate")) Then
                                .AddWithValue("CreateDate", Convert.ToDateTime(drDItems("CreateDate")))

                            Else
                                .AddWithValue("CreateDate", Now)

                            End If

                            .AddWithValue("EditBy", drDItems("EditBy").ToString)

                            If Not IsDBNull(drDItems("EditDate")) AndAlso IsDate(drDItems("EditDate")) Then
                                .AddWithValue("EditDate", Convert.ToDateTime(drDItems("EditDate")))

                            Else
                                .AddWithValue("EditDate", Now)

                            End If

                            .AddWithValue("Stamp", Convert.ToInt32(drDItems("Stamp")))

                        End With

                        ' Colours carry no company ID parameter, unlike masters and lines; they
                        ' are tied to the branch only through AcStockMatrixMID.
                        myCommand.ExecuteNonQuery()

                    End Using

                Next

                '// AcStockMatrixSize

                Using myCommand As SqlDataAdapter = New SqlDataAdapter("SELECT * FROM AcStockMatrixSize WHERE AcStockMatrixMID = @AcStockMatrixMID", myConnection1)

                    ' Sizes are read only after all colours for this master are written, so a
                    ' colour failure leaves this master's branch sizes untouched.
                    myCommand.SelectCommand.CommandType = CommandType.Text
                    myCommand.SelectCommand.CommandTimeout = 600

                    myCommand.SelectCommand.Parameters.AddWithValue("@AcStockMatrixMID", drRow("AcStockMatrixMID").ToString)

                    myCommand.Fill(drSize)

                End Using

                '// Delete all related AcStockMatrixSize

                Using myCommand As SqlCommand = New SqlCommand("DELETE AcStockMatrixSize WHERE AcStockMatrixMID = @AcStockMatrixMID", myConnection2)

                    myCommand.CommandType = CommandType.Text
                    myCommand.CommandTimeout = 600

                    myCommand.Parameters.AddWithValue("@AcStockMatrixMID", drRow("AcStockMatrixMID").ToString)

                    ' Like the colour delete, this runs outside a transaction. A later size insert
                    ' failure leaves a partial size set for this master.
                    myCommand.ExecuteNonQuery()

                End Using

                For Each drDItems As DataRow In drSize.Rows

                    Using myCommand As SqlCommand = New SqlCommand("pfSyncSubCompAcStockMatrixSizeAddNewUpdateExists", myConnection2)

                        myCommand.CommandType = CommandType.StoredProcedure
                        myCommand.CommandTimeout = 600

                        With myCommand.Parameters

                            .AddWithValue("AcStockMatrixSizeID", drDItems("AcStockMatrixSizeID").ToString)
                            .AddWithValue("AcStockMatrixMID", drDItems("AcStockMatrixMID").ToString)
                            ' Size rows are converted with the same rules as colour rows: integer
                            ' ItemNo, decimal ItemDisplaySeq, and a Now fallback for missing
                            ' dates.
                            .AddWithValue("ItemNo", Convert.ToInt32(drDItems("ItemNo")))
                            .AddWithValue("ItemDisplaySeq", Convert.ToDecimal(drDItems("ItemDisplaySeq")))
                            .AddWithValue("AcStockSizeID", drDItems("AcStockSizeID").ToString)
                            .AddWithValue("AcStockSizeDesc", drDItems("AcStockSizeDesc").ToString)
                            .AddWithValue("MatrixSizeStockID", drDItems("MatrixSizeStockID").ToString)
                            .AddWithValue("MatrixSizeBarcode", drDItems("MatrixSizeBarcode").ToString)
                            .AddWithValue("CreateBy", drDItems("CreateBy").ToString)

                            If Not IsDBNull(drDItems("CreateDate")) AndAlso IsDate(drDItems("CreateDate")) Then
                                .AddWithValue("CreateDate", Convert.ToDateTime(drDItems("CreateDate")))

                            Else
                                .AddWithValue("CreateDate", Now)

                            End If

                            .AddWithValue("EditBy", drDItems("EditBy").ToString)

                            If Not IsDBNull(drDItems("EditDate")) AndAlso IsDate(drDItems("EditDate")) Then
                                .AddWithValue("EditDate", Convert.ToDateTime(drDItems("EditDate")))

                            Else
                                .AddWithValue("EditDate", Now)

                            End If

                            .AddWithValue("Stamp", Convert.ToInt32(drDItems("Stamp")))

                        End With

                        ' This is the last write for the current master. The outer loop then moves
                        ' to the next master with fresh tables.
                        myCommand.ExecuteNonQuery()

                    End Using

                Next

            Next

        Catch ex As Exception

            ' A failure here ends the master loop at once. Masters, lines, colours and sizes
            ' written before it stay in the branch, and later masters are not attempted on this
            ' run.
            SyncStatus = SyncStatusEnum.Failed

            SyncErrorLog.AppendLine(ex.Message)

        Finally

            myConnection2.Close()
            myConnection1.Close()

        End Try

    End Sub

End Class

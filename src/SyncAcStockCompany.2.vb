''' <summary>
''' Copies stock-company records from a parent database into a branch database. DoSyncData first
''' fills a DataTable by calling a selection procedure on the parent connection. It then reopens
''' that parent connection alongside the branch connection and calls an add/update procedure on the
''' branch once per row, passing the row's values with the copy flags held on myDBConnection. Rows
''' whose costing method is exactly "FIXED COST" also get a fixed-cost record added on the branch.
''' When CopyIfChangeStockCost is "Y", their fixed-cost history on the branch is also replaced by
''' the parent's rows. IsVersionAtLeast compares the branch system version against a fixed minimum
''' to decide whether eight further flag parameters go with each call.
''' </summary>
Public Class SyncAcStockCompany : Inherits SmartSyncBase

#Region "Sync Trigger Method"
    ''' <summary>
    ''' Passes both arguments straight to the base implementation and adds no behaviour of its own.
    ''' </summary>
    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub
#End Region

#Region "Form Initialization"
    Public Sub New()
        ' Set in the constructor so the sync ID is in place before any run starts.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockCompany

    End Sub
#End Region

#Region "Data Process Method"
    Protected Overrides Sub DoSyncData()
        ' The base work runs before any reading here, so anything it prepares on myDBConnection is
        ' ready for the steps below.
        MyBase.DoSyncData()

        Dim dtSource As New DataTable
        ' A fresh GUID for each run, sent only to the selection procedure as AcSessionID.
        Dim _SessionID As String = Guid.NewGuid.ToString
        ' The parent company ID is used only for reads from the parent (the selection call and the
        ' fixed-cost history query). Every write to the branch uses BranchAcCompanyID instead.
        Dim _ParentCompanyID As String = GetParentCompanyID()
        ' Looked up once per run and sent unchanged with every row as DefaultAcCostingMethodID.
        Dim _SubCompanyDefaultCostingMethod As String = GetSubCompany_DefaultAcCostingMethodID(Me.myDBConnection.BranchAcCompanyID)

        ' cnDest points at the parent database. It is opened here for the selection, closed in the
        ' Finally, then opened again below for the fixed-cost history reads.
        Dim cnDest As New SqlClient.SqlConnection(Me.myDBConnection.ParentDBConnectionString)
        Try
            cnDest.Open()

            'Select Data
            Using cmd As New SqlClient.SqlDataAdapter("pfSyncSubCompAcStockCompanySelect", cnDest)
                cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                ' Timeout is in seconds, so the selection may run for up to ten minutes before it
                ' fails.
                cmd.SelectCommand.CommandTimeout = 600
                With cmd.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketSubCompID", Me.myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcSessionID", _SessionID)
                    .AddWithValue("AcCompanyID", _ParentCompanyID)
                    .AddWithValue("IsUpdateOnly", "Y")
                End With

                ' The connection is already open, so Fill leaves it open and the Finally below
                ' closes it.
                cmd.Fill(dtSource)
            End Using

        Catch ex As Exception
            ' The failure is logged but execution goes on. dtSource then holds whatever Fill
            ' loaded before the error, usually no rows, so the loop below may do nothing while the
            ' branch connection and version query still run.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Closing here is what lets the same connection object be opened again further down.
            cnDest.Close()
        End Try

        ' cn is the branch database that receives every write in the loop.
        Dim cn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)

        Try
            'Update Progress Bar
            Me.SetProgressText("Sync Stock...")
            Dim _CurrRow As Integer = 0
            ' With zero selected rows the progress maximum is 0 and the loop body never runs.
            Dim _MaxRow As Integer = dtSource.Rows.Count
            pbarMaster.Properties.Maximum = _MaxRow
            pbarMaster.Position = 0

            cn.Open()
            ' If either open throws, the outer catch logs it and no row is processed.
            cnDest.Open()

            Dim _CurrentVersion As String = String.Empty
            ' The three version columns are concatenated in SQL. If any of them is NULL, SQL
            ' Server's default NULL handling makes the result NULL, and ToString then gives an
            ' empty string. If AcSystem has no row, ExecuteScalar returns Nothing and ToString
            ' throws, which the outer catch turns into a failed run with no rows processed.
            Using _cmd As New SqlClient.SqlCommand("SELECT SystemVersion + ' Build ' + SystemBuildNumber + ' Hotfix ' + SystemHotfixNumber AS GalsaRoVersionWithHotfix FROM AcSystem", cn)
                _cmd.CommandType = CommandType.Text
                _CurrentVersion = _cmd.ExecuteScalar.ToString
            End Using

            ' Each row is written with its own commands and no enclosing transaction, so rows that
            ' succeed stay written even when later rows fail.
            For Each _Dr As DataRow In dtSource.Rows
                _CurrRow += 1
                Me.SetProgressText(String.Format("Sync Stock: {0} [{1} / {2}]...", _Dr("AcStockID").ToString, _CurrRow.ToString, _MaxRow.ToString))

                pbarMaster.Position += 1
                ' Lets the form repaint the progress text and bar between rows while the loop runs
                ' on the UI thread.
                Application.DoEvents()

                Try
                    ' This try covers only the add/update call. A failure is logged with the stock
                    ' ID, and the fixed-cost steps and later rows still run.
                    Using cmd As New SqlClient.SqlCommand("pfSyncSubCompAcStockCompanyAddNewUpdateExists", cn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandTimeout = 600
                        With cmd.Parameters
                            ' Text columns go through ToString, so a NULL in the source row is
                            ' sent as an empty string, not as NULL.
                            .AddWithValue("AcStockCompanyID", _Dr("AcStockCompanyID").ToString)
                            ' The parent's company ID is replaced with the branch's, so the record
                            ' is stored under the branch company.
                            .AddWithValue("AcCompanyID", Me.myDBConnection.BranchAcCompanyID)
                            .AddWithValue("AcStockID", _Dr("AcStockID").ToString)
                            .AddWithValue("AcStockUOMID", _Dr("AcStockUOMID").ToString)
                            .AddWithValue("StockDescription1", _Dr("StockDescription1").ToString)
                            .AddWithValue("StockDescription2", _Dr("StockDescription2").ToString)
                            ' CDec on a NULL numeric column throws InvalidCastException. The catch
                            ' below then logs it and this row's add/update is skipped.
                            .AddWithValue("StockUOMRate", CDec(_Dr("StockUOMRate")))
                            .AddWithValue("StockCost", CDec(_Dr("StockCost")))
                            .AddWithValue("StockReferenceCost", CDec(_Dr("StockReferenceCost")))
                            .AddWithValue("StockPrice1", CDec(_Dr("StockPrice1")))
                            .AddWithValue("StockPrice2", CDec(_Dr("StockPrice2")))
                            .AddWithValue("StockPrice3", CDec(_Dr("StockPrice3")))
                            .AddWithValue("StockPrice4", CDec(_Dr("StockPrice4")))
                            .AddWithValue("StockPrice5", CDec(_Dr("StockPrice5")))
                            .AddWithValue("StockGovernmentTaxRate", CDec(_Dr("StockGovernmentTaxRate")))
                            .AddWithValue("AcCostingMethodID", _Dr("AcCostingMethodID").ToString)
                            .AddWithValue("StockBarcode", _Dr("StockBarcode").ToString)
                            .AddWithValue("AcStockTypeID", _Dr("AcStockTypeID").ToString)
                            .AddWithValue("AcStockBrandID", _Dr("AcStockBrandID").ToString)
                            .AddWithValue("AcStockCategoryID", _Dr("AcStockCategoryID").ToString)
                            .AddWithValue("AcStockGroupID", _Dr("AcStockGroupID").ToString)
                            .AddWithValue("AcStockColorID", _Dr("AcStockColorID").ToString)
                            .AddWithValue("AcStockSizeID", _Dr("AcStockSizeID").ToString)
                            .AddWithValue("AcStockUDGroup1ID", _Dr("AcStockUDGroup1ID").ToString)
                            .AddWithValue("AcStockUDGroup2ID", _Dr("AcStockUDGroup2ID").ToString)
                            .AddWithValue("AcStockUDGroup3ID", _Dr("AcStockUDGroup3ID").ToString)
                            .AddWithValue("StockIsNotAllowDiscount", _Dr("StockIsNotAllowDiscount").ToString)
                            .AddWithValue("StockIsActive", _Dr("StockIsActive").ToString)
                            .AddWithValue("StockIsOpenPrice", _Dr("StockIsOpenPrice").ToString)
                            .AddWithValue("StockIsOpenQuantity", _Dr("StockIsOpenQuantity").ToString)
                            .AddWithValue("StockIsWeightItem", _Dr("StockIsWeightItem").ToString)
                            .AddWithValue("StockNotes", _Dr("StockNotes").ToString)
                            .AddWithValue("IsStockNotesAddToSales", _Dr("IsStockNotesAddToSales").ToString)
                            .AddWithValue("CreateBy", _Dr("CreateBy").ToString)
                            ' CDate also throws on a NULL date, with the same result for the row.
                            .AddWithValue("CreateDate", CDate(_Dr("CreateDate")))
                            .AddWithValue("EditBy", _Dr("EditBy").ToString)
                            .AddWithValue("EditDate", CDate(_Dr("EditDate")))
                            .AddWithValue("Stamp", CInt(_Dr("Stamp")))
                            .AddWithValue("StockArticleNo", _Dr("StockArticleNo").ToString)
                            .AddWithValue("PriceSellAlertLevelMinValue", CDec(_Dr("PriceSellAlertLevelMinValue")))
                            .AddWithValue("PriceSellAlertLevelMaxValue", CDec(_Dr("PriceSellAlertLevelMaxValue")))
                            .AddWithValue("PricePurchaseAlertLevelMinValue", CDec(_Dr("PricePurchaseAlertLevelMinValue")))
                            .AddWithValue("PricePurchaseAlertLevelMaxValue", CDec(_Dr("PricePurchaseAlertLevelMaxValue")))
                            .AddWithValue("QuantityAlertLevelOnSell", CDec(_Dr("QuantityAlertLevelOnSell")))
                            .AddWithValue("QuantityAlertLevelOnPurchase", CDec(_Dr("QuantityAlertLevelOnPurchase")))
                            .AddWithValue("QuantityMinimumLevel", CDec(_Dr("QuantityMinimumLevel")))
                            .AddWithValue("QuantityMaximumLevel", CDec(_Dr("QuantityMaximumLevel")))
                            .AddWithValue("QuantityReorderLevel", CDec(_Dr("QuantityReorderLevel")))
                            .AddWithValue("QuantityReoderDefaultValue", CDec(_Dr("QuantityReoderDefaultValue")))
                            .AddWithValue("QuantityNormalLevel", CDec(_Dr("QuantityNormalLevel")))
                            .AddWithValue("IsEnablePriceSellAlertLevelMin", _Dr("IsEnablePriceSellAlertLevelMin").ToString)
                            .AddWithValue("IsEnablePriceSellAlertLevelMax", _Dr("IsEnablePriceSellAlertLevelMax").ToString)
                            .AddWithValue("IsEnablePricePurchaseAlertLevelMin", _Dr("IsEnablePricePurchaseAlertLevelMin").ToString)
                            .AddWithValue("IsEnablePricePurchaseAlertLevelMax", _Dr("IsEnablePricePurchaseAlertLevelMax").ToString)
                            .AddWithValue("IsEnableQuantityAlertLevelOnSell", _Dr("IsEnableQuantityAlertLevelOnSell").ToString)
                            .AddWithValue("IsEnableQuantityAlertLevelOnPurchase", _Dr("IsEnableQuantityAlertLevelOnPurchase").ToString)
                            .AddWithValue("StockIsAutoBOM", _Dr("StockIsAutoBOM").ToString)
                            .AddWithValue("StockIsSerialNumber", _Dr("StockIsSerialNumber").ToString)
                            .AddWithValue("StockIsConsignIn", _Dr("StockIsConsignIn").ToString)
                            .AddWithValue("StockISBN", _Dr("StockISBN").ToString)
                            .AddWithValue("AcStockUOMIDBaseID", _Dr("AcStockUOMIDBaseID").ToString)
                            .AddWithValue("AcTaxIDSupply", _Dr("AcTaxIDSupply").ToString)
                            .AddWithValue("AcTaxIDPurchase", _Dr("AcTaxIDPurchase").ToString)
                            .AddWithValue("StockIsGSTInclusive", _Dr("StockIsGSTInclusive").ToString)
                            .AddWithValue("StockPrice2IsGSTInclusive", _Dr("StockPrice2IsGSTInclusive").ToString)
                            .AddWithValue("StockPrice3IsGSTInclusive", _Dr("StockPrice3IsGSTInclusive").ToString)
                            .AddWithValue("StockPrice4IsGSTInclusive", _Dr("StockPrice4IsGSTInclusive").ToString)
                            .AddWithValue("StockPrice5IsGSTInclusive", _Dr("StockPrice5IsGSTInclusive").ToString)
                            .AddWithValue("IsEnableServiceCharge", _Dr("IsEnableServiceCharge").ToString)
                            .AddWithValue("AcStockGLPostingID", _Dr("AcStockGLPostingID").ToString)
                            .AddWithValue("StockRootUomCost", CDec(_Dr("StockRootUomCost")))
                            .AddWithValue("StockRootUomRate", CDec(_Dr("StockRootUomRate")))
                            .AddWithValue("CommissionByAmountStockPrice1", CDec(_Dr("CommissionByAmountStockPrice1")))
                            .AddWithValue("CommissionByAmountStockPrice2", CDec(_Dr("CommissionByAmountStockPrice2")))
                            .AddWithValue("CommissionByAmountStockPrice3", CDec(_Dr("CommissionByAmountStockPrice3")))
                            .AddWithValue("CommissionByAmountStockPrice4", CDec(_Dr("CommissionByAmountStockPrice4")))
                            .AddWithValue("CommissionByAmountStockPrice5", CDec(_Dr("CommissionByAmountStockPrice5")))
                            .AddWithValue("CommissionByPercentStockPrice1", CDec(_Dr("CommissionByPercentStockPrice1")))
                            .AddWithValue("CommissionByPercentStockPrice2", CDec(_Dr("CommissionByPercentStockPrice2")))
                            .AddWithValue("CommissionByPercentStockPrice3", CDec(_Dr("CommissionByPercentStockPrice3")))
                            .AddWithValue("CommissionByPercentStockPrice4", CDec(_Dr("CommissionByPercentStockPrice4")))
                            .AddWithValue("CommissionByPercentStockPrice5", CDec(_Dr("CommissionByPercentStockPrice5")))
                            .AddWithValue("StockPriceMarkupByPercent", CDec(_Dr("StockPriceMarkupByPercent")))
                            .AddWithValue("StockPrice1ProfitMarginPercent", CDec(_Dr("StockPrice1ProfitMarginPercent")))
                            .AddWithValue("StockPrice2ProfitMarginPercent", CDec(_Dr("StockPrice2ProfitMarginPercent")))
                            .AddWithValue("StockPrice3ProfitMarginPercent", CDec(_Dr("StockPrice3ProfitMarginPercent")))
                            .AddWithValue("StockPrice4ProfitMarginPercent", CDec(_Dr("StockPrice4ProfitMarginPercent")))
                            .AddWithValue("StockPrice5ProfitMarginPercent", CDec(_Dr("StockPrice5ProfitMarginPercent")))
                            .AddWithValue("StockPriceMarkupOption", _Dr("StockPriceMarkupOption").ToString)
                            .AddWithValue("StockDimensionHeight", CDec(_Dr("StockDimensionHeight")))
                            .AddWithValue("StockDimensionWidth", CDec(_Dr("StockDimensionWidth")))
                            .AddWithValue("StockDimensionLength", CDec(_Dr("StockDimensionLength")))
                            .AddWithValue("StockWeight", CDec(_Dr("StockWeight")))
                            .AddWithValue("AcStockUOMIDDimension", _Dr("AcStockUOMIDDimension").ToString)
                            .AddWithValue("AcStockUOMIDWeight", _Dr("AcStockUOMIDWeight").ToString)
                            .AddWithValue("AcStockUOMIDWeighingType", _Dr("AcStockUOMIDWeighingType").ToString)
                            .AddWithValue("StockExtraRemark1", _Dr("StockExtraRemark1").ToString)
                            .AddWithValue("StockExtraRemark2", _Dr("StockExtraRemark2").ToString)
                            .AddWithValue("StockExtraRemark3", _Dr("StockExtraRemark3").ToString)
                            .AddWithValue("StockExtraRemark4", _Dr("StockExtraRemark4").ToString)
                            .AddWithValue("AcTaxIDSupplySST", _Dr("AcTaxIDSupplySST").ToString)
                            .AddWithValue("AcTaxIDPurchaseSST", _Dr("AcTaxIDPurchaseSST").ToString)
                            .AddWithValue("AcTariffID", _Dr("AcTariffID").ToString)
                            .AddWithValue("IsStockNotesAddToPurchase", _Dr("IsStockNotesAddToPurchase").ToString)
                            .AddWithValue("StockNotesPurchase", _Dr("StockNotesPurchase").ToString)
                            ' The same branch default costing method goes with every row. Only the
                            ' procedure decides when it is used.
                            .AddWithValue("DefaultAcCostingMethodID", _SubCompanyDefaultCostingMethod)
                            ' The CopyIfNew flags come from the connection settings and are
                            ' identical for every row. Their effect depends on the procedure, not
                            ' on this code.
                            .AddWithValue("CopyIfNewStockCost", Me.myDBConnection.CopyIfNewStockCost)
                            .AddWithValue("CopyIfNewStockReferenceCost", Me.myDBConnection.CopyIfNewStockReferenceCost)
                            .AddWithValue("CopyIfNewStockCostingMethod", Me.myDBConnection.CopyIfNewStockCostingMethod)
                            .AddWithValue("CopyIfNewStockPrice1", Me.myDBConnection.CopyIfNewStockPrice1)
                            .AddWithValue("CopyIfNewStockPrice2", Me.myDBConnection.CopyIfNewStockPrice2)
                            .AddWithValue("CopyIfNewStockPrice3", Me.myDBConnection.CopyIfNewStockPrice3)
                            .AddWithValue("CopyIfNewStockPrice4", Me.myDBConnection.CopyIfNewStockPrice4)
                            .AddWithValue("CopyIfNewStockPrice5", Me.myDBConnection.CopyIfNewStockPrice5)

                            ' The CopyIfChange flags likewise come from the connection settings
                            ' and stay the same for the whole run.
                            .AddWithValue("CopyIfChangeStockCost", Me.myDBConnection.CopyIfChangeStockCost)
                            .AddWithValue("CopyIfChangeStockReferenceCost", Me.myDBConnection.CopyIfChangeStockReferenceCost)
                            .AddWithValue("CopyIfChangeStockCostingMethod", Me.myDBConnection.CopyIfChangeStockCostingMethod)
                            .AddWithValue("CopyIfChangeStockPrice1", Me.myDBConnection.CopyIfChangeStockPrice1)
                            .AddWithValue("CopyIfChangeStockPrice2", Me.myDBConnection.CopyIfChangeStockPrice2)
                            .AddWithValue("CopyIfChangeStockPrice3", Me.myDBConnection.CopyIfChangeStockPrice3)
                            .AddWithValue("CopyIfChangeStockPrice4", Me.myDBConnection.CopyIfChangeStockPrice4)
                            .AddWithValue("CopyIfChangeStockPrice5", Me.myDBConnection.CopyIfChangeStockPrice5)
                            .AddWithValue("CopyIfChangeStockIsActive", Me.myDBConnection.CopyIfChangeStockIsActive)
                            .AddWithValue("CopyIfChangeStockAlertLevel", Me.myDBConnection.CopyIfChangeStockAlertLevel)
                            .AddWithValue("CopyIfChangeStockReorderLevel", Me.myDBConnection.CopyIfChangeStockReorderLevel)
                            .AddWithValue("CopyIfChangeGLDistribution", Me.myDBConnection.CopyIfChangeGLDistribution)
                            .AddWithValue("CopyIfChangeStockCommissionSetting", Me.myDBConnection.CopyIfChangeStockCommissionSetting)
                            .AddWithValue("CopyIfChangeStockExtraRemark", Me.myDBConnection.CopyIfChangeStockExtraRemark)
                            .AddWithValue("CopyIfChangeStockISBN", Me.myDBConnection.CopyIfChangeStockISBN)
                            .AddWithValue("CopyIfChangeStockNotes", Me.myDBConnection.CopyIfChangeStockNotes)
                            ' The check compares the numeric parts of the version one by one, so
                            ' parts of different width still rank correctly. For example,
                            ' "2021.2 Build 0000 Hotfix 0010" passes because 10 beats 6 at the
                            ' hotfix part. An empty version string
                            ' is below any version, so these eight parameters are left out. If the
                            ' branch's procedure does not declare them, SQL Server would reject
                            ' the call when they are sent.
                            If IsVersionAtLeast(_CurrentVersion, "2021.2 Build 0000 Hotfix 0006") Then
                                .AddWithValue("CopyIfChangeStockBrand", myDBConnection.CopyIfChangeStockBrand)
                                .AddWithValue("CopyIfChangeStockGroup", myDBConnection.CopyIfChangeStockGroup)
                                .AddWithValue("CopyIfChangeStockCategory", myDBConnection.CopyIfChangeStockCategory)
                                .AddWithValue("CopyIfChangeStockColor", myDBConnection.CopyIfChangeStockColor)
                                .AddWithValue("CopyIfChangeStockSize", myDBConnection.CopyIfChangeStockSize)
                                .AddWithValue("CopyIfChangeStockUDGroup1", myDBConnection.CopyIfChangeStockUDGroup1)
                                .AddWithValue("CopyIfChangeStockUDGroup2", myDBConnection.CopyIfChangeStockUDGroup2)
                                .AddWithValue("CopyIfChangeStockUDGroup3", myDBConnection.CopyIfChangeStockUDGroup3)
                            End If

                        End With
                        ' The affected-row count is ignored, so an update that matches nothing is
                        ' not reported.
                        cmd.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    Me.SyncStatus = SyncStatusEnum.Failed
                    ' Includes the stock ID so the failing row can be found in the log.
                    Me.SyncErrorLog.AppendLine($"{ex.Message}{vbCrLf}Error on pfSyncSubCompAcStockCompanyAddNewUpdateExists: {_Dr("AcStockID").ToString}")
                End Try

                'Stock Fixed Cost As
                If _Dr("AcCostingMethodID").ToString = "FIXED COST" Then
                    ' Runs whenever the costing method text is exactly "FIXED COST" (case and
                    ' spacing must match), even if the add/update above failed for this row.
                    Try
                        Using cmd As New SqlClient.SqlCommand("pfAcStockFixedCostAsAddNew", cn)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandTimeout = 600
                            With cmd.Parameters
                                .AddWithValue("AcCompanyID", Me.myDBConnection.BranchAcCompanyID)
                                .AddWithValue("AcStockID", _Dr("AcStockID").ToString)
                                .AddWithValue("AcStockUOMID", _Dr("AcStockUOMID").ToString)
                                ' The row's CreateBy value is sent as the user for the fixed-cost
                                ' record.
                                .AddWithValue("AcUserID", _Dr("CreateBy").ToString)
                            End With
                            cmd.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        Me.SyncStatus = SyncStatusEnum.Failed
                        ' This message carries no stock ID, unlike the add/update failure above.
                        Me.SyncErrorLog.AppendLine($"{ex.Message}{vbCrLf}Error on pfAcStockFixedCostAsAddNew")
                    End Try

                    'Sync Stock Fixed Cost History
                    If Me.myDBConnection.CopyIfChangeStockCost = "Y" Then
                        ' Reached only when CopyIfChangeStockCost is exactly "Y". It runs even if
                        ' pfAcStockFixedCostAsAddNew just failed.
                        Try
                            Dim _dtFixedCostHistory As New DataTable
                            ' Reads the parent's history through cnDest, keyed by the parent
                            ' company ID with this row's stock and UOM.
                            Using cmd As New SqlClient.SqlDataAdapter("SELECT * FROM AcStockFixedCostAs WHERE AcCompanyID = @AcCompanyID AND AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID", cnDest)
                                cmd.SelectCommand.CommandType = CommandType.Text
                                cmd.SelectCommand.CommandTimeout = 600
                                With cmd.SelectCommand.Parameters
                                    .AddWithValue("@AcCompanyID", _ParentCompanyID)
                                    .AddWithValue("@AcStockID", _Dr("AcStockID").ToString)
                                    .AddWithValue("@AcStockUOMID", _Dr("AcStockUOMID").ToString)
                                End With
                                cmd.Fill(_dtFixedCostHistory)
                            End Using

                            ' Removes every branch row for this company, stock and UOM before
                            ' inserting the parent's rows. If the parent has no history rows, the
                            ' branch is left with none.
                            Using cmd As New SqlClient.SqlCommand("DELETE AcStockFixedCostAs WHERE AcCompanyID = @AcCompanyID AND AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID", cn)
                                cmd.CommandType = CommandType.Text
                                cmd.CommandTimeout = 600
                                With cmd.Parameters
                                    .AddWithValue("@AcCompanyID", Me.myDBConnection.BranchAcCompanyID)
                                    .AddWithValue("@AcStockID", _Dr("AcStockID").ToString)
                                    .AddWithValue("@AcStockUOMID", _Dr("AcStockUOMID").ToString)
                                End With
                                cmd.ExecuteNonQuery()
                            End Using

                            ' Each parent history row becomes one branch insert. A failure partway
                            ' stops the remaining inserts for this stock only.
                            For Each _drStockFixedCostHistory As DataRow In _dtFixedCostHistory.Rows
                                ' NEWID gives each copied row a new key, so parent key values are
                                ' never reused. AcCompanyID is again swapped to the branch
                                ' company.
                                Using cmd As New SqlClient.SqlCommand("INSERT INTO AcStockFixedCostAs (AcStockFixedCostAsID,AcStockFixedCostAsDesc,AcCompanyID,AcStockID,AcStockUOMID,EffectiveDate,EffectiveStockCost,InvalidDate,CreateBy,CreateDate,EditBy,EditDate,Stamp) VALUES (NEWID(),@AcStockFixedCostAsDesc,@AcCompanyID,@AcStockID,@AcStockUOMID,@EffectiveDate,@EffectiveStockCost,@InvalidDate,@CreateBy,@CreateDate,@EditBy,@EditDate,@Stamp)", cn)
                                    cmd.CommandType = CommandType.Text
                                    cmd.CommandTimeout = 600
                                    With cmd.Parameters
                                        .AddWithValue("@AcStockFixedCostAsDesc", _drStockFixedCostHistory("AcStockFixedCostAsDesc").ToString)
                                        .AddWithValue("@AcCompanyID", Me.myDBConnection.BranchAcCompanyID)
                                        .AddWithValue("@AcStockID", _drStockFixedCostHistory("AcStockID").ToString)
                                        .AddWithValue("@AcStockUOMID", _drStockFixedCostHistory("AcStockUOMID").ToString)
                                        .AddWithValue("@EffectiveDate", CDate(_drStockFixedCostHistory("EffectiveDate")))
                                        .AddWithValue("@EffectiveStockCost", CDec(_drStockFixedCostHistory("EffectiveStockCost")))
                                        ' A NULL InvalidDate is copied as NULL. A NULL in any other
                                        ' date makes CDate throw. The
                                        ' remaining history rows for this stock are then not
                                        ' inserted, after the delete has already run.
                                        .AddWithValue("@InvalidDate", If(IsDBNull(_drStockFixedCostHistory("InvalidDate")), CObj(DBNull.Value), CObj(CDate(_drStockFixedCostHistory("InvalidDate")))))
                                        .AddWithValue("@CreateBy", _drStockFixedCostHistory("CreateBy").ToString)
                                        .AddWithValue("@CreateDate", CDate(_drStockFixedCostHistory("CreateDate")))
                                        .AddWithValue("@EditBy", _drStockFixedCostHistory("EditBy").ToString)
                                        .AddWithValue("@EditDate", CDate(_drStockFixedCostHistory("EditDate")))
                                        ' CInt on a NULL Stamp throws, with the same effect as a
                                        ' NULL date.
                                        .AddWithValue("@Stamp", CInt(_drStockFixedCostHistory("Stamp")))
                                    End With
                                    cmd.ExecuteNonQuery()
                                End Using
                            Next

                        Catch ex As Exception
                            ' A history failure is logged and the loop goes on to the next stock
                            ' row.
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"{ex.Message}{vbCrLf}Error on Stock Fixed Cost History Sync.")
                        End Try

                    End If

                End If
            Next

        Catch ex As Exception
            ' Reached only for errors outside the per-row try blocks, such as opening connections
            ' or the version query. Any remaining rows are then skipped.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Both connections are closed on every path. Closing one that never opened is harmless
            ' for SqlConnection.
            cn.Close()
            cnDest.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Splits both strings into runs of digits and compares them as numbers, pair by pair, so
    ''' leading zeros and differing widths do not matter. A string with no digits, such as an empty
    ''' one, gives no parts and is treated as all zeros. A digit run longer than Decimal can hold
    ''' makes Decimal.Parse throw, which the caller's per-row catch records.
    ''' </summary>
    Private Shared Function IsVersionAtLeast(paramVersion As String, paramMinVersion As String) As Boolean
        Dim _parts = System.Text.RegularExpressions.Regex.Matches(paramVersion, "[0-9]+")
        Dim _minParts = System.Text.RegularExpressions.Regex.Matches(paramMinVersion, "[0-9]+")
        ' Runs to the longer of the two lists. The shorter list is padded with zeros, so "2021.2"
        ' and "2021.2 Build 0 Hotfix 0" compare equal.
        For i As Integer = 0 To Math.Max(_parts.Count, _minParts.Count) - 1
            Dim _part As Decimal = If(i < _parts.Count, Decimal.Parse(_parts(i).Value), 0D)
            Dim _minPart As Decimal = If(i < _minParts.Count, Decimal.Parse(_minParts(i).Value), 0D)
            ' The first differing part decides. For example, "2021.1 Build 0005 Hotfix 0020" gives
            ' 2021, 1, 5, 20 against 2021, 2, 0, 6. At the second part 1 is below 2, so the result
            ' is False, even though the hotfix part is larger.
            If _part <> _minPart Then Return _part > _minPart
        Next
        ' Every part matched, so a version exactly equal to the minimum counts as at least the
        ' minimum.
        Return True
    End Function

#End Region


End Class

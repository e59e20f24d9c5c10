' Runs two batch jobs over the rows of AcCalteVanERPStore on one caller-supplied connection. The
' first generates customer invoices from unmatched CalteVan ERP orders; for companies whose GST
' country is SGP it also recalculates and posts each invoice. The second pushes sellable
' quantities to CalteVan ERP in batches through SmartCalteVanERPManager and then refreshes each
' accepted item locally. Both report progress through pbarMaster and lblProgress, so those must be
' assigned before either runs, and both call Application.DoEvents to keep the UI responsive. Each
' returns the error text it collected.
Imports System.Data.SqlClient
Imports System.Text
Imports ValbeRo.CalteVanERP.POCO
Imports Newtonsoft.Json.Linq
Imports SmartAccLibrary.AccountingLibrary.Accounting

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Both processes set Maximum and Position on this bar without a null check. Its range is reset
    ''' for each store and set to 100 of 100 when a process finishes.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl


    ''' <summary>
    ''' Generates customer invoices from unmatched CalteVan ERP orders for each active store with
    ''' invoice generation enabled. The result is the text collected in sb.
    ''' </summary>
    Public Function DoProcess_Generate_CalteVanERP_CusInvoice(ByVal paramConnection As SqlConnection) As String

        ' The connection must already be open. ExecuteNonQuery, ExecuteScalar and BeginTransaction
        ' do not open it themselves, unlike SqlDataAdapter.Fill.
        Dim SQLConn As SqlConnection = paramConnection

        Dim strCustomerID As String = String.Empty
        Dim strOrderID As String = String.Empty
        ' strPrefix is reset for each store, while strCustomerID and strOrderID are overwritten
        ' for each order row.
        Dim strPrefix As String = String.Empty

        Dim dtMaster As New DataTable
        ' Only stores that are active, have a store ID and have customer invoice generation
        ' enabled take part.
        Using apt As New SqlDataAdapter("SELECT * FROM AcCalteVanERPStore WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND (IsGenerateCusInvoice = 'Y')", SQLConn)
            apt.Fill(dtMaster)
            Application.DoEvents()
        End Using

        Dim intM = 0
        Dim sb As New StringBuilder

        Dim intOrderStatusCount As Integer = 0
        Dim dtOrderStatusCount As New DataTable
        ' When no order status is marked for invoicing, the whole store loop is skipped and the
        ' method returns empty text after setting progress to complete.
        Using apt As New SqlDataAdapter("SELECT ISNULL(COUNT(*),0) AS Result FROM AcCalteVanERPOrderStatus WHERE IsSelectedForInvoice = 'Y'", SQLConn)
            apt.Fill(dtOrderStatusCount)
            Application.DoEvents()
        End Using
        ' The COUNT query yields a single row, so this loop simply copies its value.
        For Each drOrderStatusCount As DataRow In dtOrderStatusCount.Rows
            intOrderStatusCount = drOrderStatusCount.Item("Result")
        Next

        If intOrderStatusCount > 0 Then

            ' The index is advanced by hand, both when a locked store is skipped and at the end of
            ' a processed store. Removing either increment would loop forever on the same row.
            Do While (intM < dtMaster.Rows.Count)
                Dim drM As DataRow = dtMaster.Rows(intM)
                Dim CalteVanStoreData As New SmartCalteVanERPStore(drM)

                '--------check valid setting start--------
                Dim intGenerateFromDays As Integer = Convert.ToInt32(drM.Item("SGE_InvoiceGeneratedFromDays") * (-1))
                ' The setting is negated and added to today's midnight. For example, a setting of
                ' 7 on the 10th gives the 3rd at 00:00. Together with the 23:59:59 upper bound
                ' passed below, the window covers whole days.
                Dim dteOrderDateFrom As Date = Now.Date.AddDays(intGenerateFromDays)

                Dim dtCheck As New DataTable
                ' A row comes back only when this store's lock flag is already Y.
                Using apt As New SqlCommand("SELECT 1 AS Result FROM AcCalteVanERPStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcCalteVanERPStoreID = @AcCalteVanERPStoreID AND AcCompanyID = @AcCompanyID", SQLConn)
                    apt.CommandType = CommandType.Text
                    apt.CommandTimeout = 600
                    apt.Parameters.AddWithValue("@AcCalteVanERPStoreID", CalteVanStoreData.AcCalteVanERPStoreID)
                    apt.Parameters.AddWithValue("@AcCompanyID", drM.Item("AcCompanyID").ToString)
                    apt.ExecuteNonQuery()
                    Dim aptAdapter = New SqlDataAdapter(apt)
                    ' The adapter runs the SELECT to fill dtCheck, and the row count decides
                    ' whether the store is skipped.
                    aptAdapter.Fill(dtCheck)
                    Application.DoEvents()
                End Using
                ' A store that is already locked is skipped without changing its lock flag.
                If dtCheck.Rows.Count > 0 Then
                    intM += 1
                    Continue Do
                End If

                ' The lock is set to Y before any order is generated and set back to N once this
                ' store's orders are done. An exception raised outside the per-order Try leaves
                ' the flag at Y, so later runs skip the store.
                Call DoLockGenerateInvoice("CALTEVAN_ERP", "Y", CalteVanStoreData.AcCalteVanERPStoreID, drM.Item("AcCompanyID").ToString, SQLConn)
                ''--------check valid setting end--------
                strPrefix = String.Empty

                ' A DBNull setting becomes an empty string through ToString, so it fails the
                ' empty-string test and leaves no prefix. ORDER_ID also gives an empty prefix. Any
                ' other non-empty setting uses SGE_CusInvoiceDocumentPrefix when that is
                ' non-empty.
                If (Not IsDBNull(drM.Item("SGE_CusInvoicePrefixSetting").ToString)) AndAlso (drM.Item("SGE_CusInvoicePrefixSetting").ToString <> String.Empty) Then
                    If drM.Item("SGE_CusInvoicePrefixSetting").ToString = "ORDER_ID" Then
                        strPrefix = String.Empty
                    Else
                        If (Not IsDBNull(drM.Item("SGE_CusInvoiceDocumentPrefix").ToString)) AndAlso (drM.Item("SGE_CusInvoiceDocumentPrefix").ToString <> String.Empty) Then
                            strPrefix = drM.Item("SGE_CusInvoiceDocumentPrefix").ToString
                        End If
                    End If
                End If

                Dim dtOrder As New DataTable
                ' The stored procedure returns this store's unmatched orders dated between
                ' dteOrderDateFrom and the end of today.
                Using cmd As New SqlCommand("pfMarketplaceCalteVanERPGetUnmatchedOrders", SQLConn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600
                    cmd.Parameters.AddWithValue("@AcCompanyID", drM.Item("AcCompanyID").ToString)
                    cmd.Parameters.AddWithValue("@AcCalteVanERPStoreID", CalteVanStoreData.AcCalteVanERPStoreID)
                    cmd.Parameters.AddWithValue("@OrderDateFrom", dteOrderDateFrom)
                    cmd.Parameters.AddWithValue("@OrderDateTo", New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59))
                    cmd.ExecuteNonQuery()
                    Dim cmdAdapter = New SqlDataAdapter(cmd)
                    cmdAdapter.Fill(dtOrder)
                    Application.DoEvents()
                End Using

                Dim intRowCount As Integer = dtOrder.Rows.Count
                Dim intRowCurrent As Integer = 0

                ' The bar's maximum counts every returned row. Rows skipped for a missing order or
                ' customer ID do not advance it, so the bar can stop short of full.
                pbarMaster.Properties.Maximum = intRowCount
                Dim strCompanyID As String = drM.Item("AcCompanyID").ToString
                ' The company's GST country decides whether the SGP recalculation and posting step
                ' runs after each order.
                Dim strCountryID As String = SmartGST.Instance(SQLConn).GSTCountryID(strCompanyID)

                For Each dr As DataRow In dtOrder.Rows

                    ' Rows missing either the order ID or the customer ID are skipped entirely,
                    ' including the SGP step.
                    If dr.Item("SGE_Order_ID").ToString <> String.Empty And dr.Item("CustomerID").ToString <> String.Empty Then

                        strCustomerID = dr.Item("CustomerID").ToString
                        strOrderID = dr.Item("SGE_Order_ID").ToString

                        intRowCurrent = intRowCurrent + 1
                        lblProgress.Text = String.Format("Generating Customer Invoice for Order ID: [{0}] [{1}/{2}]...", strOrderID, intRowCurrent.ToString, intRowCount.ToString)
                        pbarMaster.Position = intRowCurrent
                        Application.DoEvents()

                        '----------------
                        '2024-04-02
                        '----------------
                        Dim SQLTran As SqlTransaction = Nothing
                        ' Each order is generated in its own transaction. A failure rolls back
                        ' only that order, is recorded in the returned text, and the loop goes on
                        ' to the next order.
                        Try
                            ' If BeginTransaction itself throws, SQLTran stays Nothing, which is
                            ' why the rollback below is guarded.
                            SQLTran = SQLConn.BeginTransaction()
                            Using SQLCmd = New SqlCommand("pfMarketplaceCalteVanERPOrderGenerateCustomerInvoice", SQLConn)
                                SQLCmd.CommandType = CommandType.StoredProcedure
                                SQLCmd.CommandTimeout = 600
                                SQLCmd.Transaction = SQLTran
                                With SQLCmd.Parameters
                                    .AddWithValue("@OrderID", strOrderID)
                                    .AddWithValue("@AcCompanyID", drM.Item("AcCompanyID").ToString)
                                    .AddWithValue("@StoreID", CalteVanStoreData.AcCalteVanERPStoreID)
                                    .AddWithValue("@CustomerID", strCustomerID)
                                    ' The prefix is empty unless the store's prefix setting
                                    ' supplied a document prefix.
                                    .AddWithValue("@AcDocumentDID", "2060")
                                    .AddWithValue("@Prefix", strPrefix)
                                End With
                                SQLCmd.ExecuteNonQuery()
                                SQLTran.Commit()
                            End Using
                        Catch eSQLTran As Exception
                            If SQLTran IsNot Nothing Then
                                SQLTran.Rollback()
                            End If
                            ' Each failure adds one line, for example "Order ID: [A100]
                            ' <message>". This text is what the method returns.
                            sb.AppendLine($"Order ID: [{strOrderID}] {eSQLTran.Message}")
                        End Try
                        '----------------
                        '2024-04-02
                        '----------------

                        If strCountryID.Equals("SGP") Then
                            ' This block runs even when generation failed for this order and uses
                            ' no transaction. It works only if a Customer Invoice match already
                            ' exists for the order.
                            Dim strCusInvoiceID As String = String.Empty
                            Dim dtCusInvoice As New DataTable
                            Using apt As New SqlCommand("SELECT TOP 1 DocumentNo FROM AcDocumentMatchMarketPlace WHERE DocumentType = 'Customer Invoice' AND AcDocumentChannelOrderID = @AcDocumentChannelOrderID AND AcDocumentChannelID = 'CALTEVAN_ERP'", SQLConn)
                                apt.Parameters.AddWithValue("@AcDocumentChannelOrderID", strOrderID)
                                ' ExecuteScalar returns Nothing when no match row exists. In that
                                ' case the rest of the block is skipped and the loop moves to the
                                ' next order.
                                If apt.ExecuteScalar IsNot Nothing Then
                                    strCusInvoiceID = apt.ExecuteScalar.ToString
                                Else
                                    strCusInvoiceID = ""
                                    Continue For
                                End If
                            End Using


                            '-----------CusInvoice-----------
                            Dim dtCusInvoiceM As New DataTable("AcCusInvoiceM")
                            Dim dtCusInvoiceD As New DataTable("AcCusInvoiceD")
                            ' The SqlCommandBuilder derives UPDATE commands from this SELECT *,
                            ' which lets dta.Update write the recalculated master totals back.
                            ' This needs the table's primary key among the selected columns.
                            Dim cmd As New SqlCommand("SELECT * FROM AcCusInvoiceM WHERE AcCusInvoiceMID = @AcCusInvoiceMID", SQLConn)
                            cmd.Parameters.AddWithValue("AcCusInvoiceMID", strCusInvoiceID)
                            Dim dta As New SqlDataAdapter
                            dta.SelectCommand = cmd
                            Dim cb As New SqlCommandBuilder(dta)
                            dta.Fill(dtCusInvoiceM)

                            ' The detail rows are loaded with their own builder so their changed
                            ' unit prices can be saved separately.
                            Dim cmdD As New SqlCommand("SELECT * FROM AcCusInvoiceD WHERE AcCusInvoiceMID = @AcCusInvoiceMID", SQLConn)
                            cmdD.Parameters.AddWithValue("AcCusInvoiceMID", strCusInvoiceID)
                            Dim dtaD As New SqlDataAdapter
                            dtaD.SelectCommand = cmdD
                            Dim cbD As New SqlCommandBuilder(dtaD)
                            dtaD.Fill(dtCusInvoiceD)

                            For Each drM2 As DataRow In dtCusInvoiceM.Rows
                                'detail - start
                                For Each drD As DataRow In dtCusInvoiceD.Rows
                                    Dim strItemGSTID As String = drD.Item("AcTaxID").ToString
                                    ' The tax rate is looked up for the document date, so a rate
                                    ' that changed over time is applied as at the invoice date.
                                    Dim decItemGSTPercent As Decimal = SmartGST.Instance(SQLConn).TaxPercent(strItemGSTID, Convert.ToDateTime(drM2.Item("DocumentDate")))
                                    drD.Item("ItemGSTPercent") = decItemGSTPercent

                                    Dim decItemUnitPriceInput As Decimal = Convert.ToDecimal(drD.Item("ItemUnitPriceInput"))
                                    Dim decItemQuantity As Decimal = Convert.ToDecimal(drD.Item("ItemQuantity"))
                                    Dim strItemDiscountType As String = drD.Item("ItemDiscountType").ToString
                                    Dim decItemCurrencyRate As Decimal = Convert.ToDecimal(drD.Item("ItemCurrencyRate"))

                                    Dim blnItemIsGSTInclusive As Boolean = drD.Item("ItemIsGSTInclusive").ToString.Equals("Y")
                                    Dim blnIsEnableGST As Boolean = drM2.Item("IsEnableGST").ToString.Equals("Y")
                                    Dim blnIsEnableSLT As Boolean = drM2.Item("IsEnableSLT").ToString.Equals("Y")
                                    Dim blnIsEnableSVT As Boolean = drM2.Item("IsEnableSVT").ToString.Equals("Y")

                                    ' Only ItemUnitPriceWithoutGST is taken from this calculator
                                    ' and written back into the detail row.
                                    Dim objCal As New SmartCusInvoiceDetailCalculator(decItemUnitPriceInput,
                                                                                       decItemQuantity,
                                                                                       strItemDiscountType,
                                                                                       decItemCurrencyRate,
                                                                                       blnIsEnableGST,
                                                                                       blnItemIsGSTInclusive,
                                                                                       decItemGSTPercent,
                                                                                       blnIsEnableSLT,
                                                                                       blnIsEnableSVT,
                                                                                       "")

                                    drD.Item("ItemUnitPriceWithoutGST") = objCal.ItemUnitPriceWithoutGST
                                Next
                                'detail - end

                                'master - start
                                Dim strDocumentDiscountType As String = drM2.Item("DocumentDiscountType").ToString
                                Dim decCurrencyRate As Decimal = Convert.ToDecimal(drM2.Item("CurrencyRate"))
                                Dim blnIsRoundCent As Boolean = drM2.Item("IsRoundCent").ToString.Equals("Y")

                                ' The master calculator reads dtCusInvoiceD after the detail loop
                                ' has updated it, so the detail loop must run first.
                                Dim objCalM As New SmartCusInvoiceMasterCalculator(dtCusInvoiceD,
                                                                                       strDocumentDiscountType,
                                                                                       decCurrencyRate,
                                                                                       drM2.Item("IsEnableGST").ToString.Equals("Y"),
                                                                                       drM2.Item("IsEnableSLT").ToString.Equals("Y"),
                                                                                       drM2.Item("IsEnableSVT").ToString.Equals("Y"),
                                                                                       True,
                                                                                       blnIsRoundCent)

                                ' Every total from the master calculator is copied onto the master
                                ' row, in both document and local currency, before the rows are
                                ' saved.
                                drM2.Item("DocumentItemGrossTotal") = objCalM.DocumentItemGrossTotal
                                drM2.Item("DocumentItemDiscountTotal") = objCalM.DocumentItemDiscountTotal
                                drM2.Item("DocumentItemTotalPrice") = objCalM.DocumentItemTotalPrice

                                drM2.Item("DocumentDiscountType") = objCalM.DocumentDiscountType
                                drM2.Item("DocumentDiscountAmount") = objCalM.DocumentDiscountAmount

                                drM2.Item("DocumentNetAmount") = objCalM.DocumentNetAmount
                                drM2.Item("DocumentCentBalance") = objCalM.DocumentCentBalance
                                drM2.Item("DocumentFinalAmount") = objCalM.DocumentFinalAmount

                                drM2.Item("DocumentItemGrossTotalWithGST") = objCalM.DocumentItemGrossTotalWithGST
                                drM2.Item("DocumentItemGrossTotalWithoutGST") = objCalM.DocumentItemGrossTotalWithoutGST

                                drM2.Item("DocumentItemDiscountAmountWithGST") = objCalM.DocumentItemDiscountAmountWithGST
                                drM2.Item("DocumentItemDiscountAmountWithoutGST") = objCalM.DocumentItemDiscountAmountWithoutGST

                                drM2.Item("DocumentItemTotalPriceWithGST") = objCalM.DocumentItemTotalPriceWithGST
                                drM2.Item("DocumentItemTotalPriceWithoutGST") = objCalM.DocumentItemTotalPriceWithoutGST

                                drM2.Item("DocumentItemGSTAmount") = objCalM.DocumentItemGSTAmount
                                drM2.Item("DocumentItemLocalGSTAmount") = objCalM.DocumentItemLocalGSTAmount

                                drM2.Item("DocumentLocalItemGrossTotal") = objCalM.DocumentLocalItemGrossTotal
                                drM2.Item("DocumentLocalItemGrossTotalWithGST") = objCalM.DocumentLocalItemGrossTotalWithGST
                                drM2.Item("DocumentLocalItemGrossTotalWithoutGST") = objCalM.DocumentLocalItemGrossTotalWithoutGST

                                drM2.Item("DocumentLocalItemDiscountTotalWithGST") = objCalM.DocumentLocalItemDiscountTotalWithGST
                                drM2.Item("DocumentLocalItemDiscountTotalWithoutGST") = objCalM.DocumentLocalItemDiscountTotalWithoutGST

                                drM2.Item("DocumentLocalItemTotalPrice") = objCalM.DocumentLocalItemTotalPrice

                                drM2.Item("DocumentLocalDiscountAmount") = objCalM.DocumentLocalDiscountAmount

                                drM2.Item("DocumentLocalNetAmount") = objCalM.DocumentLocalNetAmount
                                drM2.Item("DocumentLocalCentBalance") = objCalM.DocumentLocalCentBalance
                                drM2.Item("DocumentLocalFinalAmount") = objCalM.DocumentLocalFinalAmount
                                'master - end

                                dta.Update(dtCusInvoiceM)
                                ' Details are saved after the master row. Both updates use the
                                ' builders' generated commands outside any transaction.
                                dtaD.Update(dtCusInvoiceD)

                                'Post
                                Using cmdPost As New SqlCommand("pfPostCusInvoice", SQLConn)
                                    ' The invoice is posted by its document number, and only after
                                    ' the recalculated rows are saved, so posting sees the new
                                    ' totals.
                                    cmdPost.CommandType = CommandType.StoredProcedure
                                    cmdPost.CommandTimeout = 600
                                    With cmdPost
                                        .Parameters.AddWithValue("@DocumentNumber", strCusInvoiceID)
                                        .ExecuteNonQuery()
                                        Application.DoEvents()
                                    End With
                                End Using
                                'Post
                            Next
                            '-----------CusInvoice-----------
                        End If

                    End If

                Next

                ' The lock is cleared only after every order row of this store has been handled.
                Call DoLockGenerateInvoice("CALTEVAN_ERP", "N", CalteVanStoreData.AcCalteVanERPStoreID, drM.Item("AcCompanyID").ToString, SQLConn)
                intM += 1
            Loop
        End If
        ' The bar and label are set to a finished state whether or not any store was processed.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()
        Return sb.ToString

    End Function


    ''' <summary>
    ''' Pushes sellable quantities to CalteVan ERP in batches of up to 100 items per store. It then
    ''' refreshes the accepted items and stamps the store's LastSyncDate. The result is the error
    ''' text collected across all stores.
    ''' </summary>
    Public Function DoProcess_Sync_CalteVanERP_StockAdjustment(ByVal paramConnection As SqlConnection) As String

        Dim SQLConn As SqlConnection = paramConnection

        Dim intCurrentCount As Integer = 0
        Dim intTotalCount As Integer = 0

        Dim dtbMaster As New DataTable
        ' Only active stores with a store ID and automatic quantity sync enabled are pushed.
        Using dta As New SqlDataAdapter("SELECT * FROM AcCalteVanERPStore WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND IsAutoSyncQuantity = 'Y'", SQLConn)
            dta.Fill(dtbMaster)
            Application.DoEvents()
        End Using

        Dim intRowCurrent As Integer = 0
        Dim sb As New StringBuilder

        ' The loop uses a manual index, which is advanced before the LastSyncDate update below.
        While intRowCurrent < dtbMaster.Rows.Count

            ' The sync time is captured 10 minutes before this store starts. It is used both in
            ' batch reference numbers and as the stamped LastSyncDate. A store starting at
            ' 14:30:05 records 14:20:05, and its first batch reference ends in 142005_0001.
            Dim dteLastSyncDate As Date = Date.Now.AddMinutes(-10)

            Dim intBatch As Integer = 1

            Dim dr As DataRow = dtbMaster.Rows(intRowCurrent)
            Dim CalteVanStoreData As New SmartCalteVanERPStore(dr)

            intCurrentCount = 0
            lblProgress.Text = "Retrieving CalteVan ERP Items..."
            Dim dt As New DataTable
            ' The comparison is case-insensitive. COMPANY picks items company-wide, and any other
            ' value picks them by the store's AcLocationID.
            If dr.Item("AutoSyncQuantitySelection").ToString.ToUpper = "COMPANY" Then
                Using Dta As New SqlDataAdapter("pfMarketplaceCalteVanERPAddStockAdjustmentGetItemsByCompany", SQLConn)
                    Dta.SelectCommand.CommandType = CommandType.StoredProcedure
                    Dta.SelectCommand.CommandTimeout = 600
                    Dta.SelectCommand.Parameters.AddWithValue("AcCalteVanERPStoreID", dr.Item("AcCalteVanERPStoreID").ToString)
                    Dta.Fill(dt)
                End Using
            Else
                Using Dta As New SqlDataAdapter("pfMarketplaceCalteVanERPAddStockAdjustmentGetItemsByLocation", SQLConn)
                    Dta.SelectCommand.CommandType = CommandType.StoredProcedure
                    Dta.SelectCommand.CommandTimeout = 600
                    With Dta.SelectCommand.Parameters
                        .AddWithValue("AcLocationID", dr.Item("AcLocationID").ToString)
                        .AddWithValue("AcCalteVanERPStoreID", dr.Item("AcCalteVanERPStoreID").ToString)
                    End With
                    Dta.Fill(dt)
                End Using
            End If

            Dim intRowCount As Integer = dt.Rows.Count
            ' Progress restarts for each store and is sized to that store's item count.
            intTotalCount = intRowCount
            pbarMaster.Properties.Maximum = intTotalCount
            pbarMaster.Position = 0

            Dim CalteVanERPManager As New ValbeRo.CalteVanERP.SmartCalteVanERPManager(CalteVanStoreData, SQLConn)
            Dim CalteVanERPHelper As New SmartCalteVanERPHelper(CalteVanERPManager)

            ' intRangeCount holds the items not yet sent, intBatchCount is the size of the current
            ' batch, and intRow is the 1-based position within that batch. With 250 items, batches
            ' go out at the 100th and 200th items. The remainder then drops to 50, so the third
            ' batch goes out at the 250th item, giving references 0001 to 0003.
            Dim intRangeCount As Integer = intTotalCount
            Dim intBatchCount As Integer = 100
            Dim intRow As Integer = 1

            Dim objPayload As New AddStockAdjustment_RequestParam
            Dim lstProducts As New List(Of Products)

            For Each drP As DataRow In dt.Rows

                ' When fewer than 100 items remain, the batch size shrinks so the final partial
                ' batch still reaches its send point.
                If intRangeCount < intBatchCount Then
                    intBatchCount = intRangeCount
                End If

                intCurrentCount += 1

                lblProgress.Text = String.Format("Synchronizing CalteVan Stock Adjustment | iSKU: {0} [{1} / {2}]...", drP.Item("CalteVanERP_iSKU").ToString, intCurrentCount.ToString, intTotalCount.ToString)
                pbarMaster.Position += 1
                Application.DoEvents()

                ' SGE_Item_ID becomes the item_id sent to CalteVan ERP and later used to refresh
                ' the item.
                Dim intItemID As Long = drP.Item("SGE_Item_ID")

                Dim intSellableQuantity As Integer
                ' When Dynamod sellable is 0 or less, only the reserved stock is sent. Otherwise
                ' the two are added. For example, sellable 5 with reserved 2 sends 7, and sellable
                ' -3 with reserved 2 sends 2.
                If drP.Item("Dynamod_Sellable_Quantity") <= 0 Then
                    intSellableQuantity = drP.Item("SGE_Reserved_Stock")
                Else
                    intSellableQuantity = drP.Item("Dynamod_Sellable_Quantity") + drP.Item("SGE_Reserved_Stock")
                End If

                Dim objProduct As New Products()
                objProduct.item_id = intItemID
                objProduct.quantity = intSellableQuantity
                lstProducts.Add(objProduct)

                ' The batch is sent when its position equals the current batch size.
                If intRow = intBatchCount And lstProducts.Count > 0 Then

                    ' The reference combines the store's sync time with a zero-padded batch
                    ' counter, so batches in one run are told apart.
                    Dim strReferenceNo As String = String.Format("{0}_{1}", dteLastSyncDate.ToString("yyyyMMddHHmmss"), intBatch.ToString("D4"))
                    ' The default warehouse is looked up again for every batch.
                    objPayload.warehouse_id = CalteVanERPHelper.GetDefaultWarehouseID(CalteVanStoreData.AcCompanyID, CalteVanStoreData.AcCalteVanERPStoreID, SQLConn)
                    objPayload.reason = "Stock Adjustment"
                    objPayload.notes = String.Format("Auto added from DynaMod Process Manager ({0})", strReferenceNo)
                    objPayload.products = lstProducts.ToArray()

                    Dim objResponse As AddStockAdjustment_ResponseParam = CalteVanERPManager.AddStockAdjustment(objPayload)

                    ' A Nothing response records no error, and the batch is still treated as done.
                    ' A code of 201 counts as accepted, and any other code is reported from
                    ' _error.
                    If objResponse IsNot Nothing Then

                        ' Handle response
                        If objResponse.code = 201 Then

                            ' Items are refreshed one by one from CalteVan ERP after the
                            ' adjustment is accepted, so the local copy reflects the new quantity.
                            For Each objProduct In lstProducts

                                ' The counter shown during refresh stays at the position of the
                                ' last queued item.
                                lblProgress.Text = String.Format("Downloading Inventory Item | iSKU: {0} [{1} / {2}]...", objProduct.item_id, intCurrentCount.ToString, intTotalCount.ToString)

                                Dim lngItemID As Long = objProduct.item_id
                                ' Each accepted item is downloaded again from CalteVan ERP and
                                ' saved locally.
                                CalteVanERPHelper.DownloadAndSaveItemByID(CalteVanStoreData.AcCalteVanERPStoreID, CalteVanStoreData.AcCompanyID, lngItemID, SQLConn)

                            Next

                        Else
                            ' _error may be an array of messages or a single string, and each
                            ' message becomes one line. Other token types add only the store line
                            ' below.
                            If objResponse._error.Type = JTokenType.Array Then

                                Dim jErrs As JArray = objResponse._error
                                For Each jErr In jErrs
                                    Dim strError As String = CType(jErr, String)
                                    sb.AppendLine(strError)
                                Next

                            ElseIf objResponse._error.Type = JTokenType.String Then

                                Dim strError As String = CType(objResponse._error, String)
                                sb.AppendLine(strError)

                            End If

                            ' After a rejected batch, a line naming the store follows its
                            ' messages. The SKU part of that line is empty.
                            sb.AppendLine(String.Format("Store ID: {0}, Product SKU: {1}", CalteVanStoreData.AcCalteVanERPStoreID, String.Empty))
                        End If

                    End If

                    ' The position is reset to 0 so the increment at the end of the loop makes the
                    ' next item position 1 of the new batch.
                    intRow = 0
                    intRangeCount = intRangeCount - intBatchCount

                    ' A new list is started. The sent payload already holds its own array from
                    ' ToArray.
                    lstProducts = New List(Of Products)

                    intBatch = intBatch + 1

                End If

                intRow = intRow + 1

            Next

            intRowCurrent = intRowCurrent + 1

            ' LastSyncDate is stamped with the time captured at the store's start, whether or not
            ' every batch was accepted. Stamp is also incremented.
            Using apt As New SqlCommand("UPDATE AcCalteVanERPStore SET LastSyncDate = @LastSyncDate, EditBy = @EditBy, EditDate = @EditDate, Stamp = Stamp + 1 WHERE AcCalteVanERPStoreID = @AcCalteVanERPStoreID AND AcCompanyID = @AcCompanyID", SQLConn)
                apt.CommandTimeout = 600
                apt.CommandType = CommandType.Text
                With apt.Parameters
                    .AddWithValue("LastSyncDate", dteLastSyncDate)
                    .AddWithValue("EditBy", "SMART")
                    .AddWithValue("EditDate", Date.Now)
                    .AddWithValue("AcCalteVanERPStoreID", CalteVanStoreData.AcCalteVanERPStoreID)
                    .AddWithValue("AcCompanyID", dr.Item("AcCompanyID").ToString)
                End With
                apt.ExecuteNonQuery()
            End Using

        End While

        ' Progress is forced to complete after all stores are processed.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"

        Return sb.ToString

    End Function


    ''' <summary>
    ''' Returns the PendingQuantity column from the stored procedure's result, or 0 when it returns
    ''' no rows.
    ''' </summary>
    Private Function GetCalteVanERPPendingQuantity(paramItemID As String, paramStoreID As String, paramCompanyID As String, ByVal paramConnection As SqlConnection) As Integer

        Dim intPendingQuantity As Integer = 0

        Dim dt As New DataTable
        Using dta As New SqlDataAdapter("pfMarketplaceCalteVanERPSyncQuantityGetPendingQuantity", paramConnection)
            dta.SelectCommand.CommandType = CommandType.StoredProcedure
            dta.SelectCommand.CommandTimeout = 600
            With dta.SelectCommand.Parameters
                .AddWithValue("AcCompanyID", paramCompanyID)
                .AddWithValue("AcCalteVanERPStoreID", paramStoreID)
                .AddWithValue("CalteVanItemID", paramItemID)
            End With
            dta.Fill(dt)
        End Using

        For Each dr As DataRow In dt.Rows
            ' With several rows, the last row's value is the one returned.
            intPendingQuantity = dr.Item("PendingQuantity")
        Next

        Return intPendingQuantity

    End Function

End Class

' Runs two marketplace jobs on an open SqlConnection passed in by the caller. Each job loops over
' active AcShopeeStore rows chosen by its own flag and reports progress through lblProgress and
' pbarMaster. DoProcess_Generate_Shopee_CusInvoice fetches each store's recent unmatched orders
' and generates a customer invoice for each one in its own transaction. For SGP companies it then
' reloads that invoice to recompute tax and totals and post it, with a lock flag set around each
' store's work. DoProcess_Sync_Shopee_Quantity compares local stock, less pending order quantity,
' with the marketplace stock, pushes differing values through the V2 API and saves accepted values
' locally. Both gather per-item failures into the returned message string instead of stopping, and
' both call Application.DoEvents between steps so the calling UI thread keeps repainting.
Imports System.Data.SqlClient

Partial Public Class SmartSyncManager

#Region "Process"

    ''' <summary>
    ''' Returns one line per order whose invoice generation failed, or an empty string when none
    ''' failed. An exception outside the per-order transactions releases the store lock and
    ''' propagates to the caller. The connection must already be open, because BeginTransaction is
    ''' called on it directly and nothing here opens it.
    ''' </summary>
    Public Function DoProcess_Generate_Shopee_CusInvoice(paramConnection As SqlClient.SqlConnection) As String
        Dim conn As SqlClient.SqlConnection = paramConnection
        Dim dr As DataRow
        Dim dt As New DataTable

        Dim strCustomerID As String = String.Empty
        Dim strOrderID As String = String.Empty
        Dim strPrefix As String = String.Empty
        Dim strCompanyID As String
        Dim strCountryID As String
        Dim strMessage As System.Text.StringBuilder
        Dim intCount As Int32

        'Load AcShopeeStore
        Using da As New SqlClient.SqlDataAdapter("SELECT * FROM AcShopeeStore WHERE IsActive = 'Y' AND AcShopeeStoreID IS NOT NULL AND IsGenerateCusInvoiceforCompleted = 'Y'", conn)
            ' A store is processed only if it is active, has an ID and opts in through
            ' IsGenerateCusInvoiceforCompleted. The Do loop below walks these rows by index.
            da.Fill(dt)
            Application.DoEvents()
        End Using

        intCount = 0
        strMessage = New System.Text.StringBuilder

        Dim intCountTotalUnfinished As Integer = 0
        Dim dtbResult As New DataTable
        ' This is one count of flagged orders across all stores. When it is zero, every store
        ' skips generation, but it still gets the progress reset and the 'N' lock call at the end
        ' of the loop.
        Using daForTotalCount As New SqlClient.SqlDataAdapter("SELECT ISNULL(COUNT(*),0) AS Result FROM AcShopeeOrderStatus WHERE IsSelectedForInvoice = 'Y'", conn)
            daForTotalCount.Fill(dtbResult)
            Application.DoEvents()
        End Using

        Dim dr3 As DataRow

        ' COUNT(*) always yields exactly one row, so this loop reads a single value.
        For Each dr3 In dtbResult.Rows
            intCountTotalUnfinished = CInt(dr3("Result"))
        Next

        Do While intCount < dt.Rows.Count
            dr = dt.Rows(intCount)

            Dim objShopeeStore As SmartShopeeOPStoreV2
            ' The store object built from the row supplies AcShopeeStoreID to every query and call
            ' made for this store.
            objShopeeStore = New SmartShopeeOPStoreV2(dr)


            If intCountTotalUnfinished > 0 Then
                ' SHP_InvoiceGeneratedFromDays is negated to go back in time. A setting of 7 gives
                ' -7, so the window starts at midnight seven days ago. With the 23:59:59 end time
                ' below, it spans eight calendar days including today.
                Dim resultInterval As Integer = Convert.ToInt32(dr("SHP_InvoiceGeneratedFromDays") * -1)
                Dim intervalDateFrom As DateTime = Now.Date.AddDays(resultInterval)
                Dim dtm As DataTable

                'Check if lock generate
                Dim dtbLock As New DataTable
                ' This reads the store's IsLockGenerateCusInvoice flag. A returned row means the
                ' flag is set, so this store is skipped without touching the flag.
                Using cmdCheck As New SqlClient.SqlCommand("SELECT 1 AS Result FROM AcShopeeStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcShopeeStoreID = @AcShopeeStoreID AND AcCompanyID = @AcCompanyID", conn)
                    cmdCheck.CommandType = CommandType.Text
                    cmdCheck.CommandTimeout = 600
                    cmdCheck.Parameters.AddWithValue("@AcShopeeStoreID", objShopeeStore.AcShopeeStoreID)
                    cmdCheck.Parameters.AddWithValue("@AcCompanyID", dr("AcCompanyID").ToString)
                    cmdCheck.ExecuteNonQuery()
                    Dim daCheck As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(cmdCheck)
                    daCheck.Fill(dtbLock)
                    Application.DoEvents()
                End Using

                ' The counter must advance before Continue Do; otherwise the same store row would
                ' be checked again forever.
                If dtbLock.Rows.Count > 0 Then
                    intCount += 1
                    Continue Do
                End If

                ' The lock is set with 'Y' before any work. Each path out of the following Try
                ' reaches a matching 'N' call, either in the bare Catch or after the Try
                ' completes.
                DoLockGenerateInvoice("SHOPEE", "Y", objShopeeStore.AcShopeeStoreID, dr("AcCompanyID").ToString, conn)
                ' The bare Catch at the end releases the lock and rethrows. Failures outside the
                ' per-order transactions therefore abort the whole run instead of being logged;
                ' these include the order query, the GST country lookup, the SGP recalculation and
                ' posting.
                Try

                ' An empty SHP_CusInvoicePrefixSetting, or the value ORDER_ID, leaves the prefix
                ' empty. Any other setting uses SHP_CusInvoiceDocumentPrefix when that is
                ' non-empty. strPrefix is reset here because it is declared outside the store loop
                ' and would otherwise carry the previous store's value.
                strPrefix = String.Empty
                'Check For Prefix
                If Not IsDBNull(dr("SHP_CusInvoicePrefixSetting").ToString) AndAlso dr("SHP_CusInvoicePrefixSetting").ToString <> String.Empty Then
                    If dr("SHP_CusInvoicePrefixSetting").ToString = "ORDER_ID" Then
                        strPrefix = String.Empty
                    Else
                        If Not IsDBNull(dr("SHP_CusInvoiceDocumentPrefix").ToString) AndAlso dr("SHP_CusInvoiceDocumentPrefix").ToString <> String.Empty Then
                            strPrefix = dr("SHP_CusInvoiceDocumentPrefix").ToString
                        End If
                    End If
                End If

                dtm = New DataTable

                'Generate Customer Invoice
                Using cmdOrder As New SqlCommand("pfMarketplaceShopeeGetUnmatchedOrders", conn)
                    ' The procedure returns the orders in the date window for this company and
                    ' store. Each row must carry SHP_OrderSN and CustomerID, which the loop below
                    ' reads.
                    cmdOrder.CommandType = CommandType.StoredProcedure
                    cmdOrder.CommandTimeout = 600
                    cmdOrder.Parameters.AddWithValue("@AcCompanyID", dr("AcCompanyID").ToString)
                    cmdOrder.Parameters.AddWithValue("@AcShopeeStoreID", objShopeeStore.AcShopeeStoreID)
                    cmdOrder.Parameters.AddWithValue("@OrderDateFrom", intervalDateFrom)
                    cmdOrder.Parameters.AddWithValue("@OrderDateTo", New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59))
                    cmdOrder.ExecuteNonQuery()
                    Dim daOrder As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(cmdOrder)
                    daOrder.Fill(dtm)
                    Application.DoEvents()
                End Using

                strCompanyID = dr("AcCompanyID").ToString
                ' The company's GST country is looked up once per store and decides whether the
                ' SGP recalculation block runs after each order.
                strCountryID = SmartGST.Instance(conn).GSTCountryID(strCompanyID)

                Dim m As Integer = dtm.Rows.Count
                Dim i As Integer = 0

                ' The bar is sized to all returned orders, but i only advances for orders that
                ' have both an order number and a customer ID.
                pbarMaster.Properties.Maximum = m
                Dim dr2 As DataRow

                For Each dr2 In dtm.Rows
                    ' Rows missing either the order number or the customer ID are skipped with no
                    ' message added.
                    If dr2("SHP_OrderSN").ToString <> String.Empty And dr2("CustomerID").ToString <> String.Empty Then

                        strCustomerID = dr2("CustomerID").ToString
                        strOrderID = dr2("SHP_OrderSN").ToString

                        ' Each order gets its own transaction, so a failing order is rolled back
                        ' and logged while the rest of the store's orders still run.
                        Using dbTranCusInvoice As SqlTransaction = conn.BeginTransaction
                            Try

                                'Generate CusInvoice
                                Using cmdPost As New SqlClient.SqlCommand("pfMarketplaceShopeeOrderGenerateCustomerInvoice", conn)
                                    cmdPost.Transaction = dbTranCusInvoice
                                    cmdPost.CommandType = CommandType.StoredProcedure
                                    cmdPost.CommandTimeout = 600
                                    With cmdPost.Parameters
                                        .AddWithValue("@OrderID", strOrderID)
                                        .AddWithValue("@AcCompanyID", dr("AcCompanyID").ToString)
                                        .AddWithValue("@StoreID", objShopeeStore.AcShopeeStoreID)
                                        .AddWithValue("@CustomerID", strCustomerID)
                                        .AddWithValue("@AcDocumentDID", "2060")
                                        .AddWithValue("@Prefix", strPrefix)
                                    End With
                                    cmdPost.ExecuteNonQuery()
                                End Using
                                dbTranCusInvoice.Commit()

                            Catch ex As Exception
                                ' Rollback undoes what the procedure wrote for this order. The
                                ' message names the store, order and error, and the loop continues
                                ' with the next order.
                                dbTranCusInvoice.Rollback()
                                strMessage.AppendLine($"Store ID: {objShopeeStore.AcShopeeStoreID},  Shopee Order: {dr2("SHP_OrderSN")},  Error: {ex.Message}.")
                            End Try
                        End Using

                        i += 1

                        lblProgress.Text = $"Generating Customer Invoice for Order ID: [{strOrderID}] [{i.ToString}/{m.ToString}]..."
                        pbarMaster.Position = i
                        Application.DoEvents()

                        ' The SGP block runs whether or not this order's generation just
                        ' committed. It only needs a Customer Invoice row for the order in
                        ' AcDocumentMatchMarketPlace, and it skips to the next order when there is
                        ' none.
                        If strCountryID.Equals("SGP") Then
                            Dim DocumentNoCusInvoice As String = String.Empty

                            Using cmdCheckForDocumentNoCusInvoice As New SqlClient.SqlCommand("SELECT TOP 1 DocumentNo FROM AcDocumentMatchMarketPlace WHERE DocumentType = 'Customer Invoice' AND AcDocumentChannelOrderID = @AcDocumentChannelOrderID AND AcDocumentChannelID = 'SHOPEE'", conn)
                                cmdCheckForDocumentNoCusInvoice.Parameters.AddWithValue("@AcDocumentChannelOrderID", strOrderID)
                                If cmdCheckForDocumentNoCusInvoice.ExecuteScalar IsNot Nothing Then
                                    DocumentNoCusInvoice = cmdCheckForDocumentNoCusInvoice.ExecuteScalar.ToString()
                                Else
                                    DocumentNoCusInvoice = ""
                                    Continue For
                                End If
                            End Using

                            ' The matched DocumentNo is used as the AcCusInvoiceMID key to load
                            ' both the invoice master and its detail lines.
                            Dim dtCusInvoiceM As New DataTable("AcCusInvoiceM")
                            Dim dtCusInvoiceD As New DataTable("AcCusInvoiceD")

                            ' Each SqlCommandBuilder derives, from its single-table SELECT *, the
                            ' UPDATE statements that the adapters' Update calls use later. This
                            ' requires the selected table to expose a primary key.
                            Dim cmdCusInvoiceM As SqlCommand = New SqlCommand("SELECT * FROM AcCusInvoiceM WHERE AcCusInvoiceMID = @AcCusInvoiceMID", conn)
                            cmdCusInvoiceM.Parameters.AddWithValue("AcCusInvoiceMID", DocumentNoCusInvoice)
                            Dim daCusInvoiceM As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter()
                            daCusInvoiceM.SelectCommand = cmdCusInvoiceM
                            Dim cmbCusInvoiceM As SqlClient.SqlCommandBuilder = New SqlCommandBuilder(daCusInvoiceM)
                            daCusInvoiceM.Fill(dtCusInvoiceM)

                            Dim cmdCusInvoiceD As SqlCommand = New SqlCommand("SELECT * FROM AcCusInvoiceD WHERE AcCusInvoiceMID = @AcCusInvoiceMID", conn)
                            cmdCusInvoiceD.Parameters.AddWithValue("AcCusInvoiceMID", DocumentNoCusInvoice)
                            Dim daCusInvoiceD As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter()
                            daCusInvoiceD.SelectCommand = cmdCusInvoiceD
                            Dim cmbCusInvoiceD As SqlClient.SqlCommandBuilder = New SqlCommandBuilder(daCusInvoiceD)
                            daCusInvoiceD.Fill(dtCusInvoiceD)

                            ' For each master row, every detail row is recalculated first. The
                            ' master calculator below reads dtCusInvoiceD, so it must see the
                            ' updated GST percents and unit prices.
                            For Each drCusInvoiceMUpdateTaxPercent As DataRow In dtCusInvoiceM.Rows
                                For Each drCusInvoiceDUpdateTaxPercent As DataRow In dtCusInvoiceD.Rows
                                    Dim AcTaxForDetail As String = drCusInvoiceDUpdateTaxPercent("AcTaxID").ToString()
                                    ' The GST percent is taken afresh from the line's tax code as
                                    ' of the invoice's DocumentDate and overwrites the stored
                                    ' ItemGSTPercent.
                                    Dim gstPercentForTax As Decimal = SmartGST.Instance(conn).TaxPercent(AcTaxForDetail, Convert.ToDateTime(drCusInvoiceMUpdateTaxPercent("DocumentDate")))
                                    drCusInvoiceDUpdateTaxPercent("ItemGSTPercent") = gstPercentForTax

                                    Dim newItemUnitPrice As New Decimal
                                    newItemUnitPrice = Convert.ToDecimal(drCusInvoiceDUpdateTaxPercent("ItemUnitPriceInput"))

                                    Dim cQty As Decimal = Convert.ToDecimal(drCusInvoiceDUpdateTaxPercent("ItemQuantity"))
                                    Dim cDiscountType As String = drCusInvoiceDUpdateTaxPercent("ItemDiscountType").ToString
                                    Dim cRate As Decimal = Convert.ToDecimal(drCusInvoiceDUpdateTaxPercent("ItemCurrencyRate"))
                                    Dim cIsGSTInclusive As Boolean = (drCusInvoiceDUpdateTaxPercent("ItemIsGSTInclusive").ToString.Equals("Y"))

                                    Dim objCusInvoiceDetailCalculator As SmartCusInvoiceDetailCalculator

                                    ' The detail calculator receives the entered unit price,
                                    ' quantity, discount type, currency rate, the master's GST,
                                    ' SLT and SVT switches, the line's inclusive flag and the new
                                    ' percent. Only its ItemUnitPriceWithoutGST is written back to
                                    ' the line.
                                    objCusInvoiceDetailCalculator = New SmartCusInvoiceDetailCalculator(newItemUnitPrice,
                                                                                                            cQty,
                                                                                                            cDiscountType,
                                                                                                            cRate,
                                                                                                            drCusInvoiceMUpdateTaxPercent("IsEnableGST").ToString.Equals("Y"),
                                                                                                            cIsGSTInclusive,
                                                                                                            gstPercentForTax,
                                                                                                            drCusInvoiceMUpdateTaxPercent("IsEnableSLT").ToString.Equals("Y"),
                                                                                                            drCusInvoiceMUpdateTaxPercent("IsEnableSVT").ToString.Equals("Y"), "")
                                    drCusInvoiceDUpdateTaxPercent("ItemUnitPriceWithoutGST") = objCusInvoiceDetailCalculator.ItemUnitPriceWithoutGST
                                Next
                                Dim DocumentDiscountType As String
                                Dim cRate2 As Decimal
                                Dim cIsRoundUp As Boolean
                                DocumentDiscountType = drCusInvoiceMUpdateTaxPercent("DocumentDiscountType").ToString
                                cRate2 = Convert.ToDecimal(drCusInvoiceMUpdateTaxPercent("CurrencyRate"))
                                cIsRoundUp = (drCusInvoiceMUpdateTaxPercent("IsRoundCent").ToString.Equals("Y"))
                                Dim objCusInvoiceMasterCalculator As SmartCusInvoiceMasterCalculator
                                ' The master calculator totals the updated detail table using the
                                ' master's discount type, currency rate and tax switches, with
                                ' rounding taken from IsRoundCent. Its document-currency and
                                ' local-currency results then replace the master's stored totals.
                                objCusInvoiceMasterCalculator = New SmartCusInvoiceMasterCalculator(dtCusInvoiceD,
                                                                                                DocumentDiscountType,
                                                                                                cRate2,
                                                                                                drCusInvoiceMUpdateTaxPercent("IsEnableGST").ToString.Equals("Y"),
                                                                                                drCusInvoiceMUpdateTaxPercent("IsEnableSLT").ToString.Equals("Y"),
                                                                                                drCusInvoiceMUpdateTaxPercent("IsEnableSVT").ToString.Equals("Y"),
                                                                                                True, cIsRoundUp)
                                drCusInvoiceMUpdateTaxPercent("DocumentItemGrossTotal") = objCusInvoiceMasterCalculator.DocumentItemGrossTotal
                                drCusInvoiceMUpdateTaxPercent("DocumentItemDiscountTotal") = objCusInvoiceMasterCalculator.DocumentItemDiscountTotal
                                drCusInvoiceMUpdateTaxPercent("DocumentItemTotalPrice") = objCusInvoiceMasterCalculator.DocumentItemTotalPrice
                                drCusInvoiceMUpdateTaxPercent("DocumentDiscountType") = objCusInvoiceMasterCalculator.DocumentDiscountType
                                drCusInvoiceMUpdateTaxPercent("DocumentDiscountAmount") = objCusInvoiceMasterCalculator.DocumentDiscountAmount
                                drCusInvoiceMUpdateTaxPercent("DocumentNetAmount") = objCusInvoiceMasterCalculator.DocumentNetAmount
                                drCusInvoiceMUpdateTaxPercent("DocumentCentBalance") = objCusInvoiceMasterCalculator.DocumentCentBalance
                                drCusInvoiceMUpdateTaxPercent("DocumentFinalAmount") = objCusInvoiceMasterCalculator.DocumentFinalAmount
                                drCusInvoiceMUpdateTaxPercent("DocumentItemGrossTotalWithGST") = objCusInvoiceMasterCalculator.DocumentItemGrossTotalWithGST
                                drCusInvoiceMUpdateTaxPercent("DocumentItemGrossTotalWithoutGST") = objCusInvoiceMasterCalculator.DocumentItemGrossTotalWithoutGST
                                drCusInvoiceMUpdateTaxPercent("DocumentItemDiscountAmountWithGST") = objCusInvoiceMasterCalculator.DocumentItemDiscountAmountWithGST
                                drCusInvoiceMUpdateTaxPercent("DocumentItemDiscountAmountWithoutGST") = objCusInvoiceMasterCalculator.DocumentItemDiscountAmountWithoutGST
                                drCusInvoiceMUpdateTaxPercent("DocumentItemTotalPriceWithGST") = objCusInvoiceMasterCalculator.DocumentItemTotalPriceWithGST
                                drCusInvoiceMUpdateTaxPercent("DocumentItemTotalPriceWithoutGST") = objCusInvoiceMasterCalculator.DocumentItemTotalPriceWithoutGST
                                drCusInvoiceMUpdateTaxPercent("DocumentItemGSTAmount") = objCusInvoiceMasterCalculator.DocumentItemGSTAmount
                                drCusInvoiceMUpdateTaxPercent("DocumentItemLocalGSTAmount") = objCusInvoiceMasterCalculator.DocumentItemLocalGSTAmount
                                drCusInvoiceMUpdateTaxPercent("DocumentLocalItemGrossTotal") = objCusInvoiceMasterCalculator.DocumentLocalItemGrossTotal
                                drCusInvoiceMUpdateTaxPercent("DocumentLocalItemGrossTotalWithGST") = objCusInvoiceMasterCalculator.DocumentLocalItemGrossTotalWithGST
                                drCusInvoiceMUpdateTaxPercent("DocumentLocalItemGrossTotalWithoutGST") = objCusInvoiceMasterCalculator.DocumentLocalItemGrossTotalWithoutGST
                                drCusInvoiceMUpdateTaxPercent("DocumentLocalItemDiscountTotalWithGST") = objCusInvoiceMasterCalculator.DocumentLocalItemDiscountTotalWithGST
                                drCusInvoiceMUpdateTaxPercent("DocumentLocalItemDiscountTotalWithoutGST") = objCusInvoiceMasterCalculator.DocumentLocalItemDiscountTotalWithoutGST
                                drCusInvoiceMUpdateTaxPercent("DocumentLocalItemTotalPrice") = objCusInvoiceMasterCalculator.DocumentLocalItemTotalPrice
                                drCusInvoiceMUpdateTaxPercent("DocumentLocalDiscountAmount") = objCusInvoiceMasterCalculator.DocumentLocalDiscountAmount
                                drCusInvoiceMUpdateTaxPercent("DocumentLocalNetAmount") = objCusInvoiceMasterCalculator.DocumentLocalNetAmount
                                drCusInvoiceMUpdateTaxPercent("DocumentLocalCentBalance") = objCusInvoiceMasterCalculator.DocumentLocalCentBalance
                                drCusInvoiceMUpdateTaxPercent("DocumentLocalFinalAmount") = objCusInvoiceMasterCalculator.DocumentLocalFinalAmount
                                ' Master changes are written before detail changes. Both use the
                                ' command-builder statements on the connection, with no
                                ' transaction, since the order's transaction has already ended.
                                daCusInvoiceM.Update(dtCusInvoiceM)
                                daCusInvoiceD.Update(dtCusInvoiceD)

                                ' Posting is called with the invoice number only after the
                                ' recalculated master and detail rows are saved.
                                Using cmdUpdateTax As New SqlClient.SqlCommand("pfPostCusInvoice", conn)
                                    cmdUpdateTax.CommandType = CommandType.StoredProcedure
                                    cmdUpdateTax.CommandTimeout = 600
                                    With cmdUpdateTax
                                        .Parameters.AddWithValue("@DocumentNumber", DocumentNoCusInvoice)
                                        .ExecuteNonQuery()
                                        Application.DoEvents()
                                    End With
                                End Using
                            Next
                        End If

                    End If
                Next
                Catch
                    ' The 'N' call before rethrowing matches the 'Y' call above, so a failure does
                    ' not leave this run's lock call unpaired.
                    DoLockGenerateInvoice("SHOPEE", "N", objShopeeStore.AcShopeeStoreID, dr("AcCompanyID").ToString, conn)
                    Throw
                End Try
            End If

            ' Progress is set to complete after each store, including stores that did no work.
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100
            lblProgress.Text = "Process Completed"
            Application.DoEvents()

            ' This runs for every store not skipped as locked, including stores that did no work
            ' because no order was flagged for invoicing.
            DoLockGenerateInvoice("SHOPEE", "N", objShopeeStore.AcShopeeStoreID, dr("AcCompanyID").ToString, conn)

            intCount += 1
        Loop

        Return strMessage.ToString

    End Function

    ''' <summary>
    ''' Returns the collected per-product failure lines for all opted-in stores; an empty string
    ''' means every pushed quantity was accepted. Each store's LastSyncDate advances only when that
    ''' store had no failure.
    ''' </summary>
    Public Function DoProcess_Sync_Shopee_Quantity(paramConnection As SqlClient.SqlConnection) As String
        Dim conn As SqlClient.SqlConnection = paramConnection
        Dim dr As DataRow
        Dim dt As New DataTable

        Dim strMessage As System.Text.StringBuilder
        Dim intCount As Int32
        Dim intTotalCount As Int32 = 0
        Dim intMessage As Integer = 0

        Dim strShopeeProductID As String
        Dim strShopeeVariationID As String
        Dim strShopeeProductSKU As String
        Dim intShopeeStock As Int32
        Dim intStockQuantity As Int32
        Dim intDifferentQuantity As Int32

        Dim blnSuccess As Boolean
        Dim datSyncDate As DateTime

        'Load AcShopeeStore
        Using da As New SqlClient.SqlDataAdapter("SELECT * FROM AcShopeeStore WHERE IsActive = 'Y' AND AcShopeeStoreID IS NOT NULL AND IsAutoSyncQuantity = 'Y'", conn)
            ' Only active stores that opt in through IsAutoSyncQuantity are synchronized.
            da.Fill(dt)
            Application.DoEvents()
        End Using

        intCount = 0
        strMessage = New System.Text.StringBuilder

        Do While intCount < dt.Rows.Count

            ' blnSuccess starts true for each store, and any product failure in that store clears
            ' it.
            blnSuccess = True
            ' The sync time is taken as ten minutes before now, before products are read. When it
            ' is saved as LastSyncDate, the next run's starting point reaches back before this run
            ' began.
            datSyncDate = System.DateTime.Now.AddMinutes(-10)
            dr = dt.Rows(intCount)

            Dim objShopeeStore As SmartShopeeOPStoreV2
            objShopeeStore = New SmartShopeeOPStoreV2(dr)

            intMessage = 0

            lblProgress.Text = "Retrieving Shopee Products..."

            Dim dtProduct As New DataTable

            ' AutoSyncQuantitySelection is compared case-insensitively. COMPANY uses the
            ' by-company procedure; any other value, including empty, uses the by-location
            ' procedure with the store's AcLocationID added.
            If dr("AutoSyncQuantitySelection").ToString.ToUpper = "COMPANY" Then
                'GET PRODUCTS BY COMPANY
                Using daProduct As New SqlDataAdapter("pfMarketplaceShopeeSyncQuantityGetProductsByCompany", conn)

                    daProduct.SelectCommand.CommandType = CommandType.StoredProcedure
                    daProduct.SelectCommand.CommandTimeout = 3000

                    With daProduct.SelectCommand.Parameters
                        .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)
                        .AddWithValue("AcShopeeStoreID", objShopeeStore.AcShopeeStoreID)
                        ' LastSyncDate is passed as the raw column value, so a store with a null
                        ' LastSyncDate sends DBNull to the procedure.
                        .AddWithValue("LastSyncDate", dr("LastSyncDate"))
                    End With

                    daProduct.Fill(dtProduct)

                End Using
            Else
                'GET PRODUCTS BY LOCATION
                Using daProduct As New SqlDataAdapter("pfMarketplaceShopeeSyncQuantityGetProductsByLocation", conn)

                    daProduct.SelectCommand.CommandType = CommandType.StoredProcedure
                    daProduct.SelectCommand.CommandTimeout = 3000

                    With daProduct.SelectCommand.Parameters
                        .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)
                        .AddWithValue("AcShopeeStoreID", objShopeeStore.AcShopeeStoreID)
                        .AddWithValue("LastSyncDate", dr("LastSyncDate"))
                        .AddWithValue("AcLocationID", dr("AcLocationID").ToString)
                    End With

                    daProduct.Fill(dtProduct)

                End Using
            End If

            ' intTotalCount and intMessage drive the "n / total" progress text; intMessage was
            ' reset to zero for this store above.
            intTotalCount = dtProduct.Rows.Count

            pbarMaster.Properties.Maximum = intTotalCount
            pbarMaster.Position = 0

            For Each drProduct As DataRow In dtProduct.Rows

                intMessage = intMessage + 1

                lblProgress.Text = $"Synchronizing Shopee Quantity | Product SKU: {drProduct("ShopeeItemSKU").ToString} [{intMessage.ToString} / {intTotalCount.ToString}]..."
                pbarMaster.Position += 1
                Application.DoEvents()
                strShopeeProductID = drProduct("ShopeeItemID").ToString
                strShopeeVariationID = drProduct("ShopeeItemVariationID").ToString
                strShopeeProductSKU = drProduct("ShopeeItemSKU").ToString
                intStockQuantity = CInt(drProduct("StockQuantity"))
                intShopeeStock = CInt(drProduct("ShopeeStock"))

                Dim pendingOrderQty As Integer = 0

                lblProgress.Text = $"Calculating pending quantity | Product SKU: {drProduct("ShopeeItemSKU").ToString} [{intMessage.ToString} / {intTotalCount.ToString}]..."
                Application.DoEvents()

                pendingOrderQty = GetShopeePendingQuantity(strShopeeProductID, objShopeeStore.AcShopeeStoreID, dr("AcCompanyID").ToString, strShopeeVariationID, conn)

                ' Quantity available to the marketplace is local stock minus pending orders. For
                ' example, stock 10 with 3 pending gives 7. If the marketplace already shows 7,
                ' the product is skipped without an API call.
                intDifferentQuantity = intStockQuantity - pendingOrderQty

                If intDifferentQuantity = intShopeeStock Then Continue For

                Try
                    lblProgress.Text = $"Updating quantity | Product SKU: {drProduct("ShopeeItemSKU").ToString} [{intMessage.ToString} / {intTotalCount.ToString}]..."
                    Application.DoEvents()

                    '--- UPDATE
                    'Update Quantity
                    Dim componentList As List(Of SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.StockList)
                    Dim componentItem As SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.StockList

                    Dim item As SmartShopee.V2.POCO.Product_UpdateStock_RequestBody

                    item = New SmartShopee.V2.POCO.Product_UpdateStock_RequestBody

                    Dim stockQty As Integer = 0
                    ' A negative result is sent as 0. Stock 2 with 5 pending gives -3. Because the
                    ' comparison above uses -3, a 0 is sent even when the marketplace already
                    ' shows 0.
                    If intDifferentQuantity > 0 Then
                        stockQty = intDifferentQuantity
                    End If

                    componentList = New List(Of SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.StockList)

                    ' item keeps the item ID that the local save reads later. The API call itself
                    ' receives the product ID and the stock list array as separate arguments.
                    item.item_id = strShopeeProductID

                    ' Each call sends one stock entry: the variation ID as model_id, with a single
                    ' seller_stock holding the quantity.
                    componentItem = New SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.StockList
                    componentItem.model_id = strShopeeVariationID

                    Dim componentSellerStockList As New List(Of SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.SellerStock)
                    Dim componentBranchIDStockItem As New SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.SellerStock

                    componentBranchIDStockItem.stock = stockQty
                    componentSellerStockList.Add(componentBranchIDStockItem)

                    componentItem.seller_stock = componentSellerStockList.ToArray()
                    componentList.Add(componentItem)

                    item.stock_list = componentList.ToArray

                    Try
                        Dim shResponse As SmartShopee.V2.POCO.Product_UpdateStock_Response
                        ' A manager is requested for every product from the store's API URL,
                        ' partner ID, partner key and shop ID, through the factory's
                        ' new-access-token method.
                        shResponse = SmartShopeeOPManagerV2Factory.GetInstance().GetManagerWithNewAccessToken(conn,
                                                                   objShopeeStore.ShopeeAPIURL,
                                                                   objShopeeStore.ShopeePartnerID,
                                                                   objShopeeStore.ShopeePartnerKey,
                                                                   objShopeeStore.ShopeeShopID) _
                                                                       .Product_UpdateStock(strShopeeProductID, componentList.ToArray)


                        ' One reply can list failures and successes together. Each failure clears
                        ' blnSuccess and adds its failed_reason, while each success is saved
                        ' locally below.
                        If shResponse.response.failure_list.Length > 0 Then
                            blnSuccess = False

                            For Each f As SmartShopee.V2.POCO.Product_UpdateStock_Response.Failure_List In shResponse.response.failure_list
                                Dim responseBody = SmartShopee.V2.Shopee_WebRequestInfo_Container.GetInstance().ResponseBody

                                strMessage.AppendLine($"Store: {objShopeeStore.AcShopeeStoreID}, SKU: {strShopeeProductSKU}, Reason: {f.failed_reason}")
                            Next

                        End If

                        If shResponse.response.success_list.Length > 0 Then

                            For Each s As SmartShopee.V2.POCO.Product_UpdateStock_Response.Success_List In shResponse.response.success_list

                                Dim responseBody = SmartShopee.V2.Shopee_WebRequestInfo_Container.GetInstance().ResponseBody

                                lblProgress.Text = $"Saving product | Product SKU: {strShopeeProductSKU} [{intMessage.ToString} / {intTotalCount.ToString}]..."
                                Application.DoEvents()

                                ' The saved stock is the value the marketplace returned in the
                                ' success entry, not stockQty. The item and model IDs are
                                ' converted to decimal, and SMART is the user.
                                Dim cmmdUpdate As New SymeTra("EXEC pfMarketplaceShopeeProductUpdateStock @AcShopeeStoreID#s, @AcCompanyID#s, @SHP_Item_ID#n, @SHP_Variation_ID#n, @Stock#n, @UserID#s")
                                cmmdUpdate.SetParameter("AcShopeeStoreID", objShopeeStore.AcShopeeStoreID, True)
                                cmmdUpdate.SetParameter("AcCompanyID", dr("AcCompanyID").ToString, True)
                                cmmdUpdate.SetParameter("SHP_Item_ID", CDec(item.item_id))
                                cmmdUpdate.SetParameter("SHP_Variation_ID", CDec(s.model_id))
                                cmmdUpdate.SetParameter("Stock", s.stock)
                                cmmdUpdate.SetParameter("UserID", "SMART", True)

                                ' The command text is the script that SymeTra generates from the
                                ' parameters set above; it runs on the shared connection with no
                                ' transaction.
                                Dim cmmd As New SqlClient.SqlCommand(cmmdUpdate.GenerateScript(False), conn)
                                cmmd.CommandType = CommandType.Text
                                cmmd.CommandTimeout = 600

                                cmmd.ExecuteNonQuery()

                            Next

                        End If


                    Catch ex As SmartShopee.V2.ShopeeV2OPAPI_WebException

                        ' This catch handles only the API's web exception. Any other error from
                        ' the call or the local save falls to the outer Catch, which logs product
                        ' and variation IDs instead of the SKU.
                        blnSuccess = False
                        strMessage.AppendLine($"Store: {objShopeeStore.AcShopeeStoreID}, SKU: {strShopeeProductSKU}, Error: {ex.Message}")

                    End Try

                Catch ex As Exception
                    ' Either catch clears blnSuccess and moves on to the next product, so one
                    ' failure stops neither the store nor the run.
                    blnSuccess = False
                    strMessage.AppendLine($"Store: {objShopeeStore.AcShopeeStoreID}, Product ID: {strShopeeProductID.ToString}, Variation ID: {strShopeeVariationID.ToString}, Error: {ex.Message}")
                End Try

            Next

            ' LastSyncDate moves forward only when no marketplace reply listed a failure and no
            ' error was caught inside the product loop, so a failed product is read again on the
            ' next run.
            If blnSuccess Then
                ' The stored LastSyncDate is datSyncDate, not the current time, which keeps the
                ' ten-minute lookback. The update is keyed by store and company, and it also sets
                ' the edit fields and increments Stamp.
                Using cmd2 As New SqlClient.SqlCommand("UPDATE AcShopeeStore SET LastSyncDate = @LastSyncDate, EditBy = @EditBy, EditDate = @EditDate, Stamp = Stamp + 1 WHERE AcShopeeStoreID = @AcShopeeStoreID AND AcCompanyID = @AcCompanyID", conn)
                    cmd2.CommandTimeout = 3000
                    cmd2.CommandType = CommandType.Text

                    With cmd2.Parameters
                        .AddWithValue("LastSyncDate", datSyncDate)
                        .AddWithValue("EditBy", "SMART")
                        .AddWithValue("EditDate", Date.Now)
                        .AddWithValue("AcShopeeStoreID", objShopeeStore.AcShopeeStoreID)
                        .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)
                    End With

                    cmd2.ExecuteNonQuery()
                End Using
            End If


            intCount += 1

        Loop

        ' Progress is shown complete once, after all stores; the invoice process instead resets it
        ' after each store.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()

        Return strMessage.ToString

    End Function

#End Region

End Class

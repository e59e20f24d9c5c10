' Pushes local stock quantities to Lazada for each store marked active and set to auto-sync
' quantity, and returns a text report of failures. DoProcess_Sync_Lazada_Quantity reads those
' stores and picks one of three product queries per store. Each product row becomes a quantity
' update, reduced by the amount from GetLazadaPendingQuantity and floored at zero, and updates go
' out through SmartLazadaOPManager in batches of up to 20. After a successful batch, each SKU is
' passed to DoDownloadLazadaProductByID. Failed batches are either written straight into the
' report or collected and later matched to seller SKUs by FindSellerSku. pbarMaster and
' lblProgress must be assigned before the sync runs, because it writes progress to them
' throughout.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports DevExpress.Spreadsheet
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Stimulsoft.Base

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Progress bar driven by the sync. Its maximum is reset to the product count of each store in
    ''' turn, so it shows progress for the current store only.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Status label that the sync rewrites for each product and each batch. Application.DoEvents is
    ''' called after updates so it repaints while the work runs on the calling thread.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl

    ''' <summary>
    ''' Processes stores one at a time and returns the accumulated report text, which is empty when
    ''' nothing failed. The passed connection is used for every query, procedure call and update.
    ''' </summary>
    Public Function DoProcess_Sync_Lazada_Quantity(paramConnection As SqlClient.SqlConnection) As String

        ' Sync Lazada Group with all condition (location based stock)

        Dim vConnection As SqlClient.SqlConnection = paramConnection
        ' Rows processed so far for the current store, shown in the status text; reset per store.
        Dim vProductCounter As Integer = 0
        Dim vProductCount As Integer = 0

        Dim vDtStore As New DataTable
        Using vDaStore As New SqlClient.SqlDataAdapter("SELECT * FROM AcLazadaStore WHERE IsActive = 'Y' AND AcLazadaStoreID IS NOT NULL AND IsAutoSyncQuantity = 'Y'", vConnection)
            vDaStore.Fill(vDtStore)
            Application.DoEvents()
        End Using

        Dim vStoreCount As Integer = 0

        Dim vSbResult As New StringBuilder
        Dim vSbCounter As Integer = 0

        Do While vStoreCount < vDtStore.Rows.Count

            ' Despite its name, True means the store's LastSyncDate will be written at the end.
            ' Any failed batch sets it to False, so the next run reuses the old date and retries
            ' the same products.
            Dim vIsSkipTimeUpdate As Boolean = True
            ' Captured before the store's products are read and set back ten minutes, so the next
            ' run's window overlaps this one. For example, a store started at 10:30 is recorded as
            ' synced at 10:20.
            Dim vLastSyncDate As Date = Date.Now.AddMinutes(-10)

            Dim vStoreRow As DataRow = vDtStore.Rows(vStoreCount)
            Dim vCurrentStoreData As New SmartLazadaOPStore(vStoreRow)
            Dim vIsUpdateFromMultiWarehouse As Boolean = False

            ' The multi-warehouse flag decides how rows are turned into updates. The product query
            ' is chosen separately below, so a store set to COMPANY with this flag on uses the
            ' company query but the multi-warehouse update path.
            If vStoreRow.Item("IsUpdateToMultiWarehouse").ToString().ToUpper() = "Y" Then
                vIsUpdateFromMultiWarehouse = True
            End If

            vProductCounter = 0
            lblProgress.Text = "Retrieving Lazada Products..."

            Dim vDtProduct As New DataTable

            ' Chooses one of three stored procedures. All receive the company, the store and the
            ' stored LastSyncDate; only the location variant also receives AcLocationID.
            If vStoreRow.Item("AutoSyncQuantitySelection").ToString().ToUpper() = "COMPANY" Then

                ' Sync By Company

                Using vDaProduct As New SqlClient.SqlDataAdapter("pfMarketplaceLazadaSyncQuantityGetProductsByCompany", vConnection)
                    vDaProduct.SelectCommand.CommandType = CommandType.StoredProcedure
                    vDaProduct.SelectCommand.CommandTimeout = 600

                    With vDaProduct.SelectCommand.Parameters
                        .AddWithValue("AcCompanyID", vStoreRow.Item("AcCompanyID").ToString())
                        .AddWithValue("AcLazadaStoreID", vCurrentStoreData.AcLazadaStoreID)
                        .AddWithValue("LastSyncDate", vStoreRow.Item("LastSyncDate"))
                    End With

                    vDaProduct.Fill(vDtProduct)

                End Using

            ElseIf vIsUpdateFromMultiWarehouse = False Then

                ' Sync By Location

                Using vDaProduct As New SqlClient.SqlDataAdapter("pfMarketplaceLazadaSyncQuantityGetProductsByLocation", vConnection)
                    vDaProduct.SelectCommand.CommandType = CommandType.StoredProcedure
                    vDaProduct.SelectCommand.CommandTimeout = 600

                    With vDaProduct.SelectCommand.Parameters
                        .AddWithValue("AcCompanyID", vStoreRow.Item("AcCompanyID").ToString())
                        .AddWithValue("AcLazadaStoreID", vCurrentStoreData.AcLazadaStoreID)
                        .AddWithValue("LastSyncDate", vStoreRow.Item("LastSyncDate"))
                        .AddWithValue("AcLocationID", vStoreRow.Item("AcLocationID").ToString())
                    End With

                    vDaProduct.Fill(vDtProduct)

                End Using

            Else

                ' Sync By Multi Warehouse (new update)

                Using vDaProduct As New SqlClient.SqlDataAdapter("pfMarketplaceLazadaSyncQuantityGetProductsByMultiWarehouse", vConnection)
                    vDaProduct.SelectCommand.CommandType = CommandType.StoredProcedure
                    vDaProduct.SelectCommand.CommandTimeout = 600

                    With vDaProduct.SelectCommand.Parameters
                        .AddWithValue("AcCompanyID", vStoreRow.Item("AcCompanyID").ToString())
                        .AddWithValue("AcLazadaStoreID", vCurrentStoreData.AcLazadaStoreID)
                        .AddWithValue("LastSyncDate", vStoreRow.Item("LastSyncDate"))
                    End With

                    vDaProduct.Fill(vDtProduct)

                End Using

            End If

            vProductCount = vDtProduct.Rows.Count

            ' The progress bar maximum equals the row count, and pbarMaster.Position advances by
            ' one per row.
            pbarMaster.Properties.Maximum = vProductCount
            pbarMaster.Position = 0

            Dim vLazadaAPI As New SmartLazadaOPManager(vCurrentStoreData)

            ' Rows not yet covered by a sent batch. It shrinks by vBatchLimit after each flush so
            ' the last, smaller batch can be sized to what remains.
            Dim vBatchLength As Integer = vProductCount

            Dim vBatchLimit As Integer = 20
            ' Starts at 1 and is incremented after each row, so it equals the number of rows in
            ' the current batch when the flush check runs.
            Dim vBatchCount As Integer = 1

            Dim vAllMultiWarehouseProducts As New List(Of SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity)
            ' Ensures each seller SKU is queued for the multi-warehouse update at most once per
            ' store, even when the product query returns one row per warehouse.
            Dim vSentMultiWarehouseSkus As New HashSet(Of String)
            Dim vAllProducts As New List(Of SmartLazadaOP_ProductAPI_UpdatePriceQuantity)
            ' Unlike vAllProducts, this list is never cleared during a store. It keeps every
            ' single-warehouse update so that error details from any batch can be matched back to
            ' a seller SKU.
            Dim vCurrentProducts As New List(Of SmartLazadaOP_ProductAPI_UpdatePriceQuantity)

            ' Groups seller SKUs by error message for the report. It is created per store, so each
            ' store's report section lists only that store's errors.
            Dim vErrorDetails As New Dictionary(Of String, List(Of String))
            Dim vErrorResponse As New List(Of SmartLazadaOP_ErrorResponse)

            ' Existing Data
            '------------------------------------------------------------------------------------------------------------------------------
            For Each vData As DataRow In vDtProduct.Rows
                ' Shrinks the batch size for the final partial batch. With 45 rows, batches flush
                ' at rows 20 and 40, leaving vBatchLength at 5. At row 41 the limit drops to 5,
                ' and the last flush happens at row 45.
                If vBatchLength < vBatchLimit Then
                    vBatchLimit = vBatchLength
                End If
                vProductCounter += 1
                lblProgress.Text = $"Synchronizing Lazada Quantity | Product SKU: {vData.Item("LazadaItemSKU").ToString()} [{vProductCounter.ToString()} / {vProductCount.ToString()}]..."
                pbarMaster.Position += 1
                Application.DoEvents()

                If vIsUpdateFromMultiWarehouse = True Then

                    Dim vDtWarehouses As New DataTable

                    ' update quantity to lazada based on multi warehouse
                    Dim vCmdWarehouse As New SymeTra("SELECT * FROM AcLazadaWarehouse WHERE AcLazadaStoreID = @AcLazadaStoreID#s AND IsActive = 'Y'")
                    vCmdWarehouse.SetParameter("AcLazadaStoreID", vCurrentStoreData.AcLazadaStoreID, True)
                    Dim vCmdWarehouseQuery As String = vCmdWarehouse.GenerateScript(False)

                    Using vDaWarehouses As New SqlClient.SqlDataAdapter(vCmdWarehouseQuery, vConnection)
                        vDaWarehouses.Fill(vDtWarehouses)
                        Application.DoEvents()
                    End Using

                    ' When the store has no active warehouses, no update is built for this row.
                    ' vBatchCount still increases at the bottom of the loop.
                    If vDtWarehouses.Rows.Count > 0 Then

                        Dim vMultiWarehouseProduct As New SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity
                        With vMultiWarehouseProduct
                            .ItemID = CLng(vData.Item("LazadaItemID").ToString())
                            .SKUID = CLng(vData.Item("LazadaSKUID").ToString())
                            .SellerSku = vData.Item("LazadaItemSKU").ToString()
                            Dim vInventories As New List(Of SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity_MultiWarehouseInventory)
                            For Each vWarehouse As DataRow In vDtWarehouses.Rows
                                Dim vInventory As New SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity_MultiWarehouseInventory
                                With vInventory
                                    ' Quotes are doubled because the filter is a DataTable.Select
                                    ' expression built from text values. It finds the product rows
                                    ' for this SKU and this warehouse code within the same result
                                    ' set.
                                    Dim vFilter As String = $"LazadaItemSKU = '{vData.Item("LazadaItemSKU").ToString().Replace("'", "''")}' AND LZD_WarehouseCode = '{vWarehouse.Item("LZD_WarehouseCode").ToString().Replace("'", "''")}'"
                                    Dim vWarehouseRows As DataRow() = vDtProduct.Select(vFilter)
                                    If vWarehouseRows.Length > 0 Then
                                        ' If several rows match, each one overwrites WarehouseCode
                                        ' and Quantity, so the last matching row's values are the
                                        ' ones sent.
                                        For Each vWarehouseRow As DataRow In vWarehouseRows
                                            .WarehouseCode = vWarehouseRow.Item("LZD_WarehouseCode").ToString()
                                            Dim vQuantity As Integer = CInt(vWarehouseRow.Item("StockQuantity"))
                                            ' The pending quantity is looked up by SKU, store and
                                            ' company only, so the same amount is deducted from
                                            ' every warehouse's stock. For example, stock 5 with
                                            ' pending 8 gives -3, which is sent as 0.
                                            vQuantity -= GetLazadaPendingQuantity(vWarehouseRow.Item("LazadaItemSKU").ToString(), vCurrentStoreData.AcLazadaStoreID, vStoreRow.Item("AcCompanyID").ToString(), vConnection)
                                            If vQuantity < 0 Then
                                                .Quantity = CStr(0)
                                            Else
                                                .Quantity = vQuantity.ToString()
                                            End If
                                        Next
                                    Else
                                        ' A warehouse with no row for this SKU is still listed,
                                        ' with quantity 0.
                                        .WarehouseCode = CStr(vWarehouse.Item("LZD_WarehouseCode"))
                                        .Quantity = CStr(0)
                                    End If
                                End With
                                vInventories.Add(vInventory)
                            Next
                            .MultiWarehouseInventory = vInventories
                            ' Only quantities are filled; price and sale price are left empty in
                            ' every update built here.
                            .Price = String.Empty
                            .SalePrice = String.Empty
                        End With

                        ' Only the first occurrence of a SKU is queued. Later rows for the same
                        ' SKU still build an object and count toward the batch, but are discarded.
                        If vSentMultiWarehouseSkus.Add(vMultiWarehouseProduct.SellerSku) Then vAllMultiWarehouseProducts.Add(vMultiWarehouseProduct)

                        If vBatchCount = vBatchLimit Then

                            Dim vErrMessage As String = String.Empty
                            Dim vErrResponse As String = String.Empty
                            Dim vErrResponseObject As SmartLazadaOP_ErrorResponse = Nothing

                            lblProgress.Text = $"Updating quantity | Product SKU: {vData.Item("LazadaItemSKU").ToString()} [{vProductCounter.ToString()} / {vProductCount.ToString()}]..."
                            Application.DoEvents()

                            ' An empty batch, for example one made entirely of duplicate SKUs, is
                            ' treated as successful, and the download loop then has nothing to
                            ' process.
                            If vAllMultiWarehouseProducts.Count = 0 OrElse vLazadaAPI.UpdateMultiWarehousePriceQuantity(vAllMultiWarehouseProducts, vErrResponseObject, vErrMessage, vErrResponse) = True Then

                                For Each vProduct In vAllMultiWarehouseProducts
                                    lblProgress.Text = $"Saving product | Product SKU: {vProduct.SellerSku.ToString()} [{vProductCounter.ToString()} / {vProductCount.ToString()}]..."
                                    Application.DoEvents()
                                    ' Each SKU in a successful batch is passed to
                                    ' DoDownloadLazadaProductByID with the original connection.
                                    DoDownloadLazadaProductByID(vCurrentStoreData, vProduct.SellerSku, vStoreRow.Item("AcCompanyID").ToString(), paramConnection)
                                Next

                            Else

                                ' Multi-warehouse failures are reported SKU by SKU straight into
                                ' the result and counted in vSbCounter. The error response object
                                ' is not examined on this path.
                                vIsSkipTimeUpdate = False

                                For Each vProduct In vAllMultiWarehouseProducts
                                    vSbResult.AppendLine($"Store ID: {vCurrentStoreData.AcLazadaStoreID}, Product SKU: {vProduct.SellerSku}")
                                    vSbCounter += 1
                                Next

                            End If

                            ' Set to 0 rather than 1 because the increment at the end of the loop
                            ' body brings it back to 1 for the next row.
                            vBatchCount = 0
                            vBatchLength -= vBatchLimit

                            ' A new list is created instead of clearing the old one, since the
                            ' previous batch's objects were already passed to the API manager.
                            vAllMultiWarehouseProducts = New List(Of SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity)

                        End If

                    End If

                Else

                    Dim vProductData As New SmartLazadaOP_ProductAPI_UpdatePriceQuantity
                    With vProductData
                        ' Same net-quantity rule as the multi-warehouse path: stock minus pending,
                        ' with negative results sent as 0.
                        Dim vQuantity As Integer = CInt(vData.Item("StockQuantity"))
                        vQuantity -= GetLazadaPendingQuantity(vData.Item("LazadaItemSKU").ToString(), vCurrentStoreData.AcLazadaStoreID, vStoreRow.Item("AcCompanyID").ToString(), vConnection)
                        .ItemID = CLng(vData.Item("LazadaItemID").ToString())
                        .SKUID = CLng(vData.Item("LazadaSKUID").ToString())
                        .SellerSku = vData.Item("LazadaItemSKU").ToString()
                        If vQuantity < 0 Then
                            .Quantity = CStr(0)
                        Else
                            .Quantity = vQuantity.ToString()
                        End If
                        .Price = String.Empty
                        .SalePrice = String.Empty
                    End With

                    vAllProducts.Add(vProductData)
                    vCurrentProducts.Add(vProductData)

                    If vBatchCount = vBatchLimit Then

                        Dim vErrMessage As String = String.Empty
                        Dim vErrResponse As String = String.Empty
                        Dim vErrResponseObject As SmartLazadaOP_ErrorResponse = Nothing

                        lblProgress.Text = $"Updating quantity | Product SKU: {vData.Item("LazadaItemSKU").ToString()} [{vProductCounter.ToString()} / {vProductCount.ToString()}]..."
                        Application.DoEvents()

                        ' On failure, the error response object is kept for the per-SKU report
                        ' built after all rows; nothing is appended to the report here.
                        If vLazadaAPI.UpdatePriceQuantity(vAllProducts, vErrResponseObject, vErrMessage, vErrResponse) = True Then

                            For Each vProduct In vAllProducts
                                lblProgress.Text = $"Saving product | Product SKU: {vProduct.SellerSku.ToString()} [{vProductCounter.ToString()} / {vProductCount.ToString()}]..."
                                Application.DoEvents()
                                DoDownloadLazadaProductByID(vCurrentStoreData, vProduct.SellerSku, vStoreRow.Item("AcCompanyID").ToString(), paramConnection)
                            Next

                        Else

                            vIsSkipTimeUpdate = False

                            ' May add Nothing if the manager did not fill the object; the error
                            ' loop below skips such entries.
                            vErrorResponse.Add(vErrResponseObject)

                        End If

                        vBatchCount = 0
                        vBatchLength -= vBatchLimit

                        vAllProducts = New List(Of SmartLazadaOP_ProductAPI_UpdatePriceQuantity)

                    End If

                End If

                ' Counts every row, including those that produced no update, such as a
                ' multi-warehouse row with no active warehouses.
                vBatchCount += 1

            Next

            ' Handle Error
            '-----------------------------------------------------------------------------------------------------------------
            For Each vError In vErrorResponse
                If vError IsNot Nothing Then
                    ' An error with no details cannot be tied to SKUs, so it is recorded once
                    ' under its message with a placeholder entry.
                    If vError.Detail Is Nothing OrElse vError.Detail.Count = 0 Then
                        Dim vWholeErr As String = vError.Message
                        If Not vErrorDetails.ContainsKey(vWholeErr) Then
                            vErrorDetails.Add(vWholeErr, New List(Of String)({"Detail Not Available"}))
                        End If
                    Else
                        For Each vDet In vError.Detail
                            If vDet IsNot Nothing Then
                                Dim vErr As String = vDet.Message
                                ' Detail entries are matched against every single-warehouse update
                                ' of the store, not just the failing batch. Entries whose SKU
                                ' cannot be found are left out of the report.
                                Dim vSellerSKU As String = FindSellerSku(vDet, vCurrentProducts)
                                If Not String.IsNullOrEmpty(vSellerSKU) AndAlso vSellerSKU <> "SKU/Item Not Found" Then
                                    If vErrorDetails.ContainsKey(vErr) Then
                                        vErrorDetails(vErr).Add(vSellerSKU)
                                    Else
                                        vErrorDetails.Add(vErr, New List(Of String)({vSellerSKU}))
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            ' Writes one header per store, then each distinct error message followed by its
            ' comma-separated seller SKUs.
            If vErrorDetails.Count > 0 Then
                vSbResult.AppendLine($"Store ID: {vCurrentStoreData.AcLazadaStoreID}")
                For Each kvp As KeyValuePair(Of String, List(Of String)) In vErrorDetails
                    Dim errMsg As String = kvp.Key
                    Dim sellerSKUList As List(Of String) = kvp.Value
                    vSbResult.AppendLine($"{Environment.NewLine}Error Message: {errMsg} {Environment.NewLine}Seller_SKU:")
                    vSbResult.AppendLine(String.Join(", ", sellerSKUList))
                Next
            End If

            vLazadaAPI = Nothing

            ' Update Sync Date
            '---------------------------------------------------------------------------------------------------------------------------------
            If vIsSkipTimeUpdate = True Then
                Using vCmd As New SqlClient.SqlCommand("UPDATE AcLazadaStore SET LastSyncDate = @LastSyncDate, EditBy = @EditBy, EditDate = @EditDate, Stamp = Stamp + 1 WHERE AcLazadaStoreID = @AcLazadaStoreID AND AcCompanyID = @AcCompanyID", vConnection)
                    vCmd.CommandTimeout = 600
                    vCmd.CommandType = CommandType.Text

                    With vCmd.Parameters
                        ' Writes the time captured at the start of this store minus ten minutes,
                        ' not the finish time.
                        .AddWithValue("LastSyncDate", vLastSyncDate)
                        .AddWithValue("EditBy", "SMART")
                        .AddWithValue("EditDate", Date.Now)
                        .AddWithValue("AcLazadaStoreID", vCurrentStoreData.AcLazadaStoreID)
                        .AddWithValue("AcCompanyID", vStoreRow.Item("AcCompanyID").ToString())
                    End With

                    vCmd.ExecuteNonQuery()

                End Using
            End If

            vStoreCount += 1

        Loop

        ' The bar is forced to full after all stores, including when there were none.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()

        ' vSbCounter is only incremented on the multi-warehouse failure path, so this total counts
        ' those SKUs only.
        If vSbCounter > 0 Then vSbResult.AppendLine($"Total failed products: {vSbCounter.ToString()}")

        Return vSbResult.ToString()

    End Function

    ''' <summary>
    ''' Maps one error detail back to the seller SKU of a sent update. A Field of "ItemId" is
    ''' matched on ItemID; any other field is matched on SKUID. The detail's Value is converted with
    ''' CLng before comparing. When nothing matches, the text "SKU/Item Not Found" is returned, and
    ''' the caller filters it out.
    ''' </summary>
    Private Function FindSellerSku(detail As ErrorDetail, products As List(Of SmartLazadaOP_ProductAPI_UpdatePriceQuantity)) As String

        Dim vResult As SmartLazadaOP_ProductAPI_UpdatePriceQuantity

        If detail.Field = "ItemId" Then

            vResult = products _
                .FirstOrDefault(Function(p) p.ItemID = CLng(detail.Value))

        Else

            vResult = products _
                .FirstOrDefault(Function(p) p.SKUID = CLng(detail.Value))

        End If

        If vResult IsNot Nothing Then

            Return vResult.SellerSku

        Else

            Return "SKU/Item Not Found"

        End If

    End Function

    ''' <summary>
    ''' Returns the pending quantity for one SKU in one store and company, using a stored procedure.
    ''' It runs once per product row, or once per matching warehouse row, during the sync. With no
    ''' rows it returns 0; with several rows the last row's value is returned.
    ''' </summary>
    Private Function GetLazadaPendingQuantity(paramProductSKU As String, paramStoreID As String, paramCompanyID As String, paramConnection As SqlClient.SqlConnection) As Integer

        Dim vResult As Integer = 0

        Dim vDtResult As New DataTable
        Using vDaResult As New SqlClient.SqlDataAdapter("pfMarketplaceLazadaSyncQuantityGetPendingQuantity", paramConnection)
            vDaResult.SelectCommand.CommandType = CommandType.StoredProcedure
            vDaResult.SelectCommand.CommandTimeout = 600

            With vDaResult.SelectCommand.Parameters
                .AddWithValue("AcCompanyID", paramCompanyID)
                .AddWithValue("AcLazadaStoreID", paramStoreID)
                .AddWithValue("LazadaProductSKU", paramProductSKU)
            End With

            vDaResult.Fill(vDtResult)

        End Using

        For Each vDRresult As DataRow In vDtResult.Rows
            vResult = CInt(vDRresult.Item("PendingQuantity"))
        Next

        Return vResult

    End Function

End Class

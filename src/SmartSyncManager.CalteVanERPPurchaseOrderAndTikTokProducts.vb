' Two sync routines on the SmartSyncManager form class, both working on a caller-supplied open
' SqlConnection and showing progress through lblProgress and pbarMaster. The first picks
' CalteVanERP stores set up for purchase orders, reads pending stock-transit documents for each
' store, maps their detail lines to SGE items, posts one purchase order per document and writes
' the returned order ID back through a stored procedure. The second picks TikTok stores with
' auto-download on, collects every product ID from the listed pages, downloads and saves those
' products, and can then run a stock-matching procedure. Problems are appended to a shared
' StringBuilder whose text is returned, so one bad document or store does not stop the rest.
Imports ATP_LIB
Imports ComponentPro.Compression
Imports CsvHelper
Imports CsvHelper.Configuration
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.Export
Imports DevExpress.Pdf
Imports DevExpress.Pdf.Drawing
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils
Imports DevExpress.XtraCharts.Designer.Native
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports ValbeRo.AutoCountModel
Imports ValbeRo.WooCommerce.POCO
Imports FlexCel.Core
Imports HtmlAgilityPack
Imports MailBee.AntiSpamObjects
Imports SmartAccLibrary
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Net.Http
Imports System.Text
Imports System.Web.Security.AntiXss
Imports System.Windows.Forms

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Nothing in this function is awaited, so the whole run happens on the calling thread, and the
    ''' Application.DoEvents calls keep the form repainting between steps.
    ''' </summary>
    Public Async Function DoProcess_create_CalteVanERP_PurchaseOrder(paramConnection As SqlClient.SqlConnection) As Task(Of String)

        Dim vMessage As New Text.StringBuilder

        Dim vTargetAcStore As New DataTable
        ' In SQL, SGE_Vendor_ID != 0 is not true for NULL, so stores with a NULL vendor are left
        ' out as well as those with zero.
        Using vSqlDataAdapter As New SqlClient.SqlDataAdapter("
            SELECT *
            FROM AcCalteVanERPStore WITH (NOLOCK)
            WHERE IsActive='Y'
              AND AcCalteVanERPStoreID IS NOT NULL
              AND IsEnableSGEPurchaseOrder='Y'
              AND SGE_Vendor_ID != 0
        ", paramConnection)
            vSqlDataAdapter.Fill(vTargetAcStore)
            Application.DoEvents()
        End Using

        For storeIndex As Integer = 0 To vTargetAcStore.Rows.Count - 1

            Dim oStoreRow As DataRow = vTargetAcStore.Rows(storeIndex)
            Dim oAcCalteVanERPStore As New SmartCalteVanERPStore(oStoreRow)
            Dim vSmartCalteVanERPManager As New CalteVanERP.SmartCalteVanERPManager(oAcCalteVanERPStore, paramConnection)
            Dim vSmartCalteVanERPHelper As New SmartCalteVanERPHelper(vSmartCalteVanERPManager, lblProgress, pbarMaster)

            Dim vWarehouseID As Long = vSmartCalteVanERPHelper.GetDefaultWarehouseID(oAcCalteVanERPStore.AcCompanyID, oAcCalteVanERPStore.AcCalteVanERPStoreID, paramConnection)
            Dim vVendorID As Long = vSmartCalteVanERPHelper.GetDefaultVendorID(oAcCalteVanERPStore.AcCompanyID, oAcCalteVanERPStore.AcCalteVanERPStoreID, paramConnection)
            ' The store's own SGE_Vendor_ID replaces the default vendor. The query above already
            ' requires a non-NULL value here, so for every store it returns, this override
            ' applies.
            If oStoreRow.Table.Columns.Contains("SGE_Vendor_ID") _
           AndAlso Not IsDBNull(oStoreRow("SGE_Vendor_ID")) Then
                vVendorID = Convert.ToInt64(oStoreRow("SGE_Vendor_ID"))
            End If
            ' If either ID is zero or negative, the store is skipped. The message names both
            ' columns whichever one was missing.
            If vWarehouseID <= 0 OrElse vVendorID <= 0 Then
                vMessage.AppendLine($"[Store {oAcCalteVanERPStore.AcCalteVanERPStoreID}] Missing SGE_DefaultWarehouse_ID or SGE_Vendor_ID.")
                Continue For
            End If

            Dim vPendingPOList As New DataTable
            ' Pending transits are selected by the store's source location, with 200 passed as
            ' @TopCount and a 10-minute timeout.
            Using vSqlDataAdapter As New SqlClient.SqlDataAdapter("pfMarketplaceCalteVanERPStockTransitGetPendingPOList", paramConnection)
                vSqlDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                vSqlDataAdapter.SelectCommand.CommandTimeout = 600
                vSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@AcLocationIDFrom", oStoreRow("AcLocationID").ToString)
                vSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@TopCount", 200)
                vSqlDataAdapter.Fill(vPendingPOList)
            End Using

            If vPendingPOList.Rows.Count = 0 Then
                Continue For
            End If

            ' The bar is rescaled for each store, so it shows progress within the current store
            ' only.
            pbarMaster.Properties.Maximum = vPendingPOList.Rows.Count
            pbarMaster.Position = 0
            Dim vCurrRow As Integer = 0

            For Each oRow As DataRow In vPendingPOList.Rows
                vCurrRow += 1
                pbarMaster.Position = vCurrRow
                Application.DoEvents()

                Dim vTransitMID As String = SafeStr(oRow("AcStockTransitMID"))
                Dim vLocationToID As String = SafeStr(oRow("AcLocationIDTo"))

                ' A transit whose destination location is not allowed for this store is skipped
                ' without a message.
                If Not IsAllowedCalteVanPOLocation(oAcCalteVanERPStore.AcCompanyID, oAcCalteVanERPStore.AcCalteVanERPStoreID, vLocationToID, paramConnection) Then
                    Continue For
                End If

                lblProgress.Text = String.Format("Creating CalteVan Purchase Order [{0}] [{1}/{2}]...", vTransitMID, vCurrRow, vPendingPOList.Rows.Count)
                Application.DoEvents()

                ' Each transit document has its own Try, so an exception is logged against its MID
                ' and the loop moves on to the next document.
                Try
                    ' ---- Load detail rows ----
                    Dim vDetailTable As New DataTable
                    Using vSqlDataAdapter As New SqlClient.SqlDataAdapter(
                    "
                        SELECT *
                        FROM AcStockTransitD WITH (NOLOCK)
                        WHERE AcStockTransitMID=@MID
                        ORDER BY ItemNo
                    ", paramConnection)
                        vSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@MID", vTransitMID)
                        vSqlDataAdapter.Fill(vDetailTable)
                        Application.DoEvents()
                    End Using

                    ' Inside the Try, Continue For still moves to the next transit document.
                    If vDetailTable.Rows.Count = 0 Then
                        vMessage.AppendLine($"[{vTransitMID}] No detail rows.")
                        Continue For
                    End If

                    ' ---- Build SGE line items by mapping AcStockID -> SGE item_id/isku ----
                    Dim vSGEProducts = New List(Of CalteVanERP.POCO.AddPurchaseOrder_RequestParam.Product)

                    For Each dr As DataRow In vDetailTable.Rows
                        Dim vQty As Decimal = 0D
                        If Not IsDBNull(dr("ItemQuantity")) Then vQty = Convert.ToDecimal(dr("ItemQuantity"))
                        ' A NULL quantity is treated as 0, and lines with zero or negative
                        ' quantity are dropped without a message.
                        If vQty <= 0D Then Continue For

                        ' Convert.ToInt32 rounds a fractional quantity to the nearest whole
                        ' number, with ties going to the even value. For example, 2.5 becomes 2
                        ' and 3.5 becomes 4.
                        Dim intQty = Convert.ToInt32(vQty)

                        Dim sgeItemId As Long = 0
                        Dim sgeIsku As String = ""
                        Dim sgeProductName As String = ""

                        ' A False result logs the unmapped stock ID and drops only that line. The
                        ' document's other lines still go into the order.
                        If Not ResolveCalteVanItemByStockID(
                            oAcCalteVanERPStore.AcCompanyID,
                            oAcCalteVanERPStore.AcCalteVanERPStoreID,
                            SafeStr(dr("AcStockID")),
                            SafeStr(dr("AcStockUOMID")),
                            sgeItemId,
                            sgeIsku,
                            sgeProductName,
                            paramConnection
                        ) Then
                            vMessage.AppendLine($"[{vTransitMID}] Unmapped StockID: {SafeStr(dr("AcStockID"))}")
                            Continue For
                        End If

                        ' The unit price falls back to 0 when the column is absent or NULL, so the
                        ' line is still sent, with zero cost.
                        Dim vUnitPrice As Decimal = 0D
                        If dr.Table.Columns.Contains("ItemUnitPrice") AndAlso Not IsDBNull(dr("ItemUnitPrice")) Then
                            vUnitPrice = Convert.ToDecimal(dr("ItemUnitPrice"))
                        End If

                        ' supplier_sku and reference carry the local stock ID and transit MID,
                        ' which link each SGE line back to its source document.
                        vSGEProducts.Add(New CalteVanERP.POCO.AddPurchaseOrder_RequestParam.Product With {
                        .item_id = sgeItemId,
                        .isku = sgeIsku,
                        .product_name = sgeProductName,
                        .quantity = intQty,
                        .cost = vUnitPrice,
                        .supplier_sku = SafeStr(dr("AcStockID")),
                        .reference = vTransitMID
                    })
                    Next

                    ' When every line was dropped for quantity or mapping reasons, no order is
                    ' posted for this transit.
                    If vSGEProducts.Count = 0 Then
                        vMessage.AppendLine($"[{vTransitMID}] No valid mapped items to create PO.")
                        Continue For
                    End If

                    Dim vDocDate As Date = Date.Now
                    ' The document date defaults to now. Both the order date and the expected date
                    ' use only its date part.
                    If oRow.Table.Columns.Contains("DocumentDate") AndAlso Not IsDBNull(oRow("DocumentDate")) Then vDocDate = Convert.ToDateTime(oRow("DocumentDate"))

                    ' vendor_reference_no is set to the transit MID. The remark becomes an empty
                    ' string when the DocumentRemark column does not exist.
                    Dim vPOParam As New CalteVanERP.POCO.AddPurchaseOrder_RequestParam With {
                    .vendor_id = vVendorID,
                    .vendor_reference_no = vTransitMID,
                    .warehouse_id = vWarehouseID,
                    .purchase_order_date = vDocDate.Date,
                    .expected_date = vDocDate.Date,
                    .remark = SafeStr(If(oRow.Table.Columns.Contains("DocumentRemark"), oRow("DocumentRemark"), "")),
                    .products = vSGEProducts.ToArray()
                }

                    Dim vPOResult = vSmartCalteVanERPManager.AddPurchaseOrder(vPOParam)

                    ' Only HTTP-style code 201 with a non-null response counts as success. Any
                    ' other code, including 200, goes to the failure branch.
                    If vPOResult IsNot Nothing AndAlso vPOResult.code = 201 AndAlso vPOResult.response IsNot Nothing Then
                        Dim vSGEPOID As Long = Convert.ToInt64(vPOResult.response.purchase_order_id)

                        ' ---- Persist back (Smart sync rule: update if POID='') ----
                        Dim vUpdatedCount As Integer = 0
                        ' The procedure returns a scalar count. A NULL or missing result is
                        ' treated as 0 updated rows.
                        Using vSqlCmd As New SqlClient.SqlCommand("pfMarketplaceCalteVanERPStockTransitMarkPOCreated", paramConnection)
                            vSqlCmd.CommandType = CommandType.StoredProcedure
                            vSqlCmd.CommandTimeout = 600
                            vSqlCmd.Parameters.AddWithValue("@AcStockTransitMID", vTransitMID)
                            vSqlCmd.Parameters.AddWithValue("@SGEPOID", vSGEPOID)
                            vSqlCmd.Parameters.AddWithValue("@UserID", "SMART")

                            Dim vObj = vSqlCmd.ExecuteScalar()
                            If vObj IsNot Nothing AndAlso vObj IsNot DBNull.Value Then
                                vUpdatedCount = Convert.ToInt32(vObj)
                            End If
                        End Using

                        ' When this message appears, the purchase order already exists in SGE, and
                        ' this message is the only record that its ID was not stored locally.
                        If vUpdatedCount = 0 Then
                            vMessage.AppendLine($"[{vTransitMID}] POID not updated (already exists or MID not found).")
                        End If
                    Else
                        ' The error text is chosen in order: the _error object first, then a
                        ' non-blank Message, otherwise "Unknown error". A Nothing result also
                        ' gives "Unknown error".
                        Dim vErrMsg As String = "Unknown error"
                        If vPOResult IsNot Nothing Then
                            If vPOResult._error IsNot Nothing Then
                                vErrMsg = vPOResult._error.ToString()
                            ElseIf Not String.IsNullOrWhiteSpace(vPOResult.Message) Then
                                vErrMsg = vPOResult.Message
                            End If
                        End If
                        vMessage.AppendLine($"[{vTransitMID}] Failed create PO: {vErrMsg}")
                    End If

                Catch ex As Exception
                    ' The MID is read from the row again because vTransitMID is declared inside
                    ' the Try and is not in scope here.
                    vMessage.AppendLine($"[{SafeStr(oRow("AcStockTransitMID"))}] {ex.Message}")
                End Try

            Next

        Next

        ' The bar and label are set to a finished state after all stores, including when no store
        ' or document was processed.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()

        Return vMessage.ToString
    End Function

    ''' <summary>
    ''' The outer Try catches failures outside the store loop, such as the store query. The inner
    ''' Try isolates each store, so one failing store does not stop the others.
    ''' </summary>
    Public Async Function DoProcess_Download_TikTok_Products_Async(paramConnection As SqlClient.SqlConnection) As Task(Of String)

        Dim vMessage As New StringBuilder

        Try
            ' Get all active TikTok stores
            Dim vTargetTikTokStore As New DataTable
            Using vSqlDataAdapter As New SqlClient.SqlDataAdapter("SELECT * FROM AcTikTokStore WHERE IsActive = 'Y' AND AcTikTokStoreID IS NOT NULL AND IsAutoDownloadProducts = 'Y'", paramConnection)
                vSqlDataAdapter.Fill(vTargetTikTokStore)
                Application.DoEvents()
            End Using

            Dim iCurrentRow As Integer = 0
            ' The bar first counts stores. Later the maximum is switched to the current store's
            ' product count while the position still advances per store.
            Dim iMaxRow As Integer = vTargetTikTokStore.Rows.Count
            pbarMaster.Properties.Maximum = iMaxRow
            pbarMaster.Position = 0
            lblProgress.Text = "Downloading..."

            ' Process each TikTok store
            For Each oTikTokStoreRow As DataRow In vTargetTikTokStore.Rows
                Dim oAcTikTokStore As New SmartTikTokStoreV2(oTikTokStoreRow)
                iCurrentRow += 1
                lblProgress.Text = $"Downloading from TikTok for [{oAcTikTokStore.AcTikTokStoreDesc}] [{iCurrentRow}/{iMaxRow}]..."
                pbarMaster.Position += 1
                Application.DoEvents()
                Try
                    Dim vSmartTikTokManagerV2 As New TikTokV2.SmartTikTokManagerV2(oAcTikTokStore, paramConnection)
                    Dim vSmartTikTokHelper = New SmartTikTokHelperV2(vSmartTikTokManagerV2, lblProgress, pbarMaster)

                    ' Get all products list from TikTok for this store
                    Dim vAllProducts = Await vSmartTikTokHelper.GetTikTokProductListAsync(vMessage)

                    ' Collect all product IDs to download
                    Dim aProductIDs As New List(Of Long)
                    ' The listing result is a set of pages. Pages with no data object are skipped,
                    ' and the product IDs from all other pages are flattened into a single list.
                    For Each oProductListResponse In vAllProducts
                        If oProductListResponse.data IsNot Nothing Then
                            For Each oProduct In oProductListResponse.data.products
                                aProductIDs.Add(oProduct.id)
                            Next
                        End If
                    Next

                    pbarMaster.Properties.Maximum = aProductIDs.Count
                    Dim processedItems As Integer = 0
                    Dim onDownloadProgressReporter As New Progress(Of Integer)(
                    Sub(value As Integer)
                        processedItems += value
                    End Sub
                    )
                    ' The helper downloads and stores the collected IDs and appends its own
                    ' problems to the same vMessage, so they appear in the returned text.
                    Await vSmartTikTokHelper.DownloadAndSaveTikTokProductsAsync(oAcTikTokStore, aProductIDs, paramConnection, vMessage)

                    ' Stock matching runs only for stores flagged IsMatchWithStockID = 'Y'. It
                    ' runs after the save above, so it works on the products just stored.
                    If oTikTokStoreRow("IsMatchWithStockID").ToString = "Y" Then
                        Using cmd As New Data.SqlClient.SqlCommand("pfMarketplaceTikTokProductMatchStock", paramConnection)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandTimeout = 600
                        With cmd.Parameters
                            .AddWithValue("AcCompanyID", oTikTokStoreRow("AcCompanyID").ToString)
                            .AddWithValue("AcTikTokStoreID", oAcTikTokStore.AcTikTokStoreID)
                        End With
                        Await cmd.ExecuteNonQueryAsync()
                        End Using
                    End If

                Catch ex As Exception
                    ' A store-level error records the store description and moves on to the next
                    ' store.
                    vMessage.AppendLine($"Error in store [{oAcTikTokStore.AcTikTokStoreDesc}]: {ex.Message}")
                End Try
            Next

            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100

            lblProgress.Text = "Process Completed"
            Application.DoEvents()

        Catch ex As Exception
            ' Unlike the per-store messages, this outer handler records ex.ToString, which
            ' includes the exception type and stack trace. Because it returns straight away, the
            ' progress reset above is skipped.
            vMessage.AppendLine("Error downloading products from TikTok: " & ex.ToString)
        End Try

        Return vMessage.ToString
    End Function

End Class

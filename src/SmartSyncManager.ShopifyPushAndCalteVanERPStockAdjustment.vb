' Pushes stock quantities from the database to two outside systems: a single queued quantity to a
' Shopify location, and batched stock adjustments to the CalteVan ERP. For Shopify, each queue row
' goes to ShopifyPushOneItem. That method opens a push record through ShopifyPushCreate and logs
' every step through ShopifyPushUpdate. On success it stamps the variance row through
' ShopifyVarianceRecordPush, so an unchanged target is skipped next time. Store loading, progress
' text, sync-state writes, served-API-version checking and token persistence are supporting
' helpers, and ShopifyRecordServedVersion writes through ShopifyUpdateSyncState.
' DoProcess_Sync_CalteVanERP_StockAdjustment walks each active auto-sync CalteVan store, each of
' its warehouses and each item, posts adjustments in batches of up to 100, reads accepted items
' back, and gathers error text into one returned string.
Imports Newtonsoft.Json.Linq
Imports DevExpress.XtraEditors
Imports Atp.FileSystem
Imports System.Text
Imports SmartAccLibrary.Tools
Imports CsvHelper
Imports CsvHelper.Configuration
Imports SmartAccLibrary
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Stimulsoft.Report
Imports Stimulsoft.Base
Imports LazopSdk
Imports System.Web
Imports FlexCel.Core
Imports FlexCel.Report
Imports DevExpress.Spreadsheet

Imports SmartGrabMartIntegration.GrabMart.Helper
Imports SmartGrabMartIntegration.GrabMart


Imports SmartGrabFoodIntegration.GrabFood.Helper
Imports SmartGrabFoodIntegration.GrabFood


Imports Boost.Deploy.AppExtension.Helper
Imports Boost.Deploy
Imports ComponentPro.IO
Imports ComponentPro.Net
Imports ComponentPro.Compatibility

Partial Public Class SmartSyncManager


#Region "Shopify Inventory Push"

    ''' <summary>
    ''' Pushes ONE ShopifyInventoryQueue row onto the store's Shopify location and
    ''' records the attempt in AcShopifyInventoryPush; returns a one-line summary
    ''' for the cycle log ("" when there is nothing to report).
    ''' A stale baseline (CHANGE_FROM_QUANTITY_STALE / COMPARE_QUANTITY_STALE)
    ''' is retried once with a fresh read; a store-level API fault is rethrown.
    ''' </summary>
    Private Function ShopifyPushOneItem(ByVal myStore As Shopify.SmartShopifyStore, ByVal myManager As Shopify.SmartShopifyManager, ByVal batchID As String, ByVal drItem As DataRow, ByVal paramConnection As SqlClient.SqlConnection) As String

        ' GIDs and SKU are read with ToString, so a DBNull column becomes an empty string; an
        ' empty inventory item id is then caught by the skip check further down.
        Dim tmpInventoryItemGID As String = drItem("ShopifyInventoryItemGID").ToString
        Dim tmpVariantGID As String = drItem("ShopifyVariantGID").ToString
        Dim tmpSKU As String = drItem("SHP_SKU").ToString
        ' The target is floored and then clamped at zero, so a queued 4.7 pushes 4 and -2.5
        ' (floored to -3) pushes 0; Shopify never receives a fraction or a negative number.
        Dim tmpTargetQty As Integer = CInt(Math.Max(0, Math.Floor(Convert.ToDecimal(drItem("TargetQuantity")))))

        Dim tmpLastPushed As Integer? = Nothing
        If Not IsDBNull(drItem("SHP_LastPushedQuantity")) Then tmpLastPushed = Convert.ToInt32(drItem("SHP_LastPushedQuantity"))
        ' SHP_LastPushedQuantity is set by ShopifyVarianceRecordPush after a successful push, so a
        ' match means this number already landed; no push row is created in that case.
        If tmpLastPushed IsNot Nothing AndAlso tmpLastPushed.Value = tmpTargetQty Then Return String.Empty ' nothing changed since we last pushed

        ' The push row is created before the skip checks, so skipped items still leave a row. If
        ' the procedure returns no id, every later ShopifyPushUpdate call does nothing, but the
        ' push itself still goes ahead.
        Dim tmpPushID As String = ShopifyPushCreate(myStore, batchID, drItem, tmpInventoryItemGID, tmpVariantGID, tmpSKU, tmpTargetQty, paramConnection)

        ' The checks run in a fixed order: not tracked, then duplicate SKU, then missing inventory
        ' item id. The first that applies sets the SKIPPED reason, and no API call is made.
        If drItem("SHP_Tracked").ToString <> "Y" Then
            ShopifyPushUpdate(tmpPushID, "SKIPPED", "NOT_TRACKED", "Shopify does not track inventory for this variant.", Nothing, Nothing, Nothing, Nothing, Nothing, paramConnection)
            Return String.Empty ' nothing actionable - do not clutter the report
        End If
        ' Convert.ToInt32 throws on DBNull, so the queue query must supply a number for this
        ' column.
        If Convert.ToInt32(drItem("SHP_DuplicateSkuCount")) > 0 Then
            ShopifyPushUpdate(tmpPushID, "SKIPPED", "DUPLICATE_SKU", "The same SKU exists on more than one Shopify variant; refusing to guess.", Nothing, Nothing, Nothing, Nothing, Nothing, paramConnection)
            Return "duplicate SKU on Shopify - not pushed"
        End If
        If tmpInventoryItemGID = String.Empty Then
            ShopifyPushUpdate(tmpPushID, "SKIPPED", "NO_INVENTORY_ITEM", "Variant has no inventory item id; re-download products.", Nothing, Nothing, Nothing, Nothing, Nothing, paramConnection)
            Return "no inventory item id - not pushed"
        End If

        ' i counts attempts and is recorded as AttemptCount. The loop has no exit test of its own,
        ' so each path must Return, Throw or Continue Do. Continue Do is reached only while i is
        ' 1, which caps an item at two set calls.
        Dim i As Integer = 0
        Do
            i += 1
            Try
                Dim oLevel As Shopify.ShopifyInventoryLevel = myManager.GetInventoryLevel(tmpInventoryItemGID, myStore.LocationGID)

                ' A missing or inactive level at the store's location is activated first, with its
                ' own fresh idempotency key. It is then read again so the baseline comes from the
                ' activated level.
                If oLevel.Exists = False OrElse oLevel.IsActive = False Then
                    Dim oActivate As Shopify.ShopifyInventorySetResult = myManager.ActivateInventory(tmpInventoryItemGID, myStore.LocationGID, Guid.NewGuid.ToString)
                    If oActivate.Success = False Then
                        ' This branch runs only when the level was missing or inactive, so the
                        ' IsLevelActive value recorded here always evaluates to N.
                        ShopifyPushUpdate(tmpPushID, "FAILED", oActivate.FirstErrorCode, "inventoryActivate: " & oActivate.FirstErrorMessage, i, If(oLevel.Exists AndAlso oLevel.IsActive, "Y", "N"), Nothing, Nothing, Nothing, paramConnection)
                        Return "could not activate the item at the location: " & oActivate.FirstErrorMessage
                    End If
                    oLevel = myManager.GetInventoryLevel(tmpInventoryItemGID, myStore.LocationGID)
                End If

                ' The store's InventoryQuantityName picks the baseline: "on_hand" uses OnHand and
                ' any other name uses Available. The same name goes to the set call, so the
                ' baseline and the write concern the same quantity.
                Dim tmpChangeFrom As Integer? = If(myStore.InventoryQuantityName = "on_hand", oLevel.OnHand, oLevel.Available)
                ' A new key is made on each attempt, so the retry after a stale baseline is a new
                ' request rather than a replay of the rejected one.
                Dim tmpIdempotencyKey As String = Guid.NewGuid.ToString
                ' SENT and the key are stored before the call, so if the run stops during the call
                ' the row still shows which request was in flight.
                ShopifyPushUpdate(tmpPushID, "SENT", Nothing, Nothing, i, "Y", tmpChangeFrom, Nothing, Nothing, paramConnection, tmpIdempotencyKey)

                ' The reference string ties the change to the company and batch, and the reason is
                ' always "correction". tmpChangeFrom is the compare value Shopify checks before it
                ' applies the target.
                Dim oSet As Shopify.ShopifyInventorySetResult = myManager.SetInventoryQuantity(tmpInventoryItemGID, myStore.LocationGID, myStore.InventoryQuantityName, tmpTargetQty, tmpChangeFrom, tmpIdempotencyKey, String.Format("dynamod://stocksync/{0}/{1}", myStore.AcCompanyID, batchID), "correction")

                If oSet.Success Then
                    ' read the level back so we confirm what Shopify now reports
                    Dim oAfter As Shopify.ShopifyInventoryLevel = myManager.GetInventoryLevel(tmpInventoryItemGID, myStore.LocationGID)
                    Dim tmpReadback As Integer? = If(myStore.InventoryQuantityName = "on_hand", oAfter.OnHand, oAfter.Available)
                    ' DONE stores three numbers side by side: the baseline compared against, the
                    ' quantity Shopify reported setting, and what the separate readback found.
                    ShopifyPushUpdate(tmpPushID, "DONE", Nothing, Nothing, i, "Y", tmpChangeFrom, oSet.QuantityAfterChange, tmpReadback, paramConnection)

                    ' The variance row is stamped only on success. Failed and skipped items keep
                    ' their old last-pushed value, so they are not short-circuited the next time
                    ' they come through.
                    ShopifyVarianceRecordPush(myStore, tmpVariantGID, tmpTargetQty, paramConnection)

                    ' The readback can legitimately differ from ours - a sale or
                    ' refund may have landed in Shopify between the set call and
                    ' the read; the next cycle corrects it.
                    If tmpReadback IsNot Nothing AndAlso tmpReadback.Value <> tmpTargetQty Then
                        Return String.Format("pushed {0} but Shopify reads back {1} (a sale may have landed in between; next cycle corrects it)", tmpTargetQty, tmpReadback.Value)
                    End If
                    Return String.Empty
                End If

                Select Case oSet.FirstErrorCode.ToUpper
                    Case "CHANGE_FROM_QUANTITY_STALE", "COMPARE_QUANTITY_STALE",
                         "IDEMPOTENCY_PREVIOUS_ATTEMPT_FAILED"
                        ' our baseline was stale (Shopify moved between our read
                        ' and our write): record it and retry once with a fresh
                        ' read and a fresh idempotency key.
                        ShopifyPushUpdate(tmpPushID, "STALE_RETRY", oSet.FirstErrorCode, oSet.FirstErrorMessage, i, "Y", tmpChangeFrom, Nothing, Nothing, paramConnection)
                        ' Trace: a stale first attempt records STALE_RETRY with attempt 1 and
                        ' loops. If the second attempt is also stale, the row gets STALE_RETRY and
                        ' then FAILED, both with attempt 2.
                        If i < 2 Then Continue Do ' goes around for a fresh read

                        ShopifyPushUpdate(tmpPushID, "FAILED", oSet.FirstErrorCode, oSet.FirstErrorMessage, i, "Y", tmpChangeFrom, Nothing, Nothing, paramConnection)
                        Return "quantity changed on Shopify during the push; will retry next cycle"

                    Case "NON_MUTABLE_INVENTORY_ITEM"
                        ' Shopify refuses changes to this inventory item; the push
                        ' is recorded as SKIPPED rather than FAILED.
                        ShopifyPushUpdate(tmpPushID, "SKIPPED", oSet.FirstErrorCode, oSet.FirstErrorMessage, i, "Y", tmpChangeFrom, Nothing, Nothing, paramConnection)
                        Return "Shopify reports the inventory item cannot be changed (" & oSet.FirstErrorMessage & ")"

                    ' Any other error code fails the item at once, with the code and message in
                    ' the returned summary; these are not retried.
                    Case Else
                        ShopifyPushUpdate(tmpPushID, "FAILED", oSet.FirstErrorCode, oSet.FirstErrorMessage, i, "Y", tmpChangeFrom, Nothing, Nothing, paramConnection)
                        Return String.Format("inventorySetQuantities {0}: {1}", oSet.FirstErrorCode, oSet.FirstErrorMessage)
                End Select

            Catch ex As Shopify.ShopifyApiException
                ' The failure is recorded before deciding whether to rethrow, so even a
                ' batch-stopping fault leaves this item's row FAILED. The level and quantity
                ' columns go as NULL because the failing call could be any of the reads or writes.
                ShopifyPushUpdate(tmpPushID, "FAILED", ex.ShopifyCode, ex.Message, i, Nothing, Nothing, Nothing, Nothing, paramConnection)
                ' a store-level fault must stop the batch, so rethrow; anything else is recorded and this item ends here
                If ex.Kind = Shopify.ShopifyErrorKind.StoreUnavailable OrElse ex.Kind = Shopify.ShopifyErrorKind.Unauthorized OrElse ex.Kind = Shopify.ShopifyErrorKind.AccessDenied Then Throw
                ' Other ShopifyApiException kinds end only this item. Exceptions of any other type
                ' are not caught here and reach the caller.
                Return ex.Message
            End Try
        Loop

    End Function

    ''' <summary>
    ''' Creates this cycle's AcShopifyInventoryPush row before the API is called
    ''' and returns its id ("" when none was returned).
    ''' </summary>
    Private Function ShopifyPushCreate(ByVal myStore As Shopify.SmartShopifyStore, ByVal batchID As String, ByVal drItem As DataRow, ByVal inventoryItemGID As String, ByVal variantGID As String, ByVal sku As String, ByVal target As Integer, ByVal paramConnection As SqlClient.SqlConnection) As String
        ' Stays empty unless the procedure selects the new row's id; a missing row or a NULL first
        ' column both give "".
        Dim tmpReturnID As String = String.Empty
        Using cmd As New SqlCommand("pfMarketplaceShopifyInventoryPushCreate", paramConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 600
            With cmd.Parameters
                .AddWithValue("@AcShopifyStoreID", myStore.AcShopifyStoreID)
                .AddWithValue("@AcCompanyID", myStore.AcCompanyID)
                .AddWithValue("@SyncBatchID", batchID)
                .AddWithValue("@ShopifyInventoryItemGID", inventoryItemGID)
                .AddWithValue("@ShopifyLocationGID", myStore.LocationGID)
                .AddWithValue("@ShopifyVariantGID", variantGID)
                ' Stock and UOM ids are sent as text, with DBNull becoming an empty string.
                .AddWithValue("@AcStockID", drItem("AcStockID").ToString)
                .AddWithValue("@AcStockUOMID", drItem("AcStockUOMID").ToString)
                .AddWithValue("@SHP_SKU", sku)
                .AddWithValue("@QuantityName", myStore.InventoryQuantityName)
                .AddWithValue("@TargetQuantity", target)
                ' Every push row is attributed to the fixed user "DPM".
                .AddWithValue("@UserID", "DPM")
                Dim result As Object = cmd.ExecuteScalar
                tmpReturnID = If(result Is Nothing OrElse IsDBNull(result), String.Empty, result.ToString)
            End With
        End Using
        Return tmpReturnID
    End Function

    ''' <summary>
    ''' Records one step of a push attempt. Values passed as Nothing are sent
    ''' to the procedure as NULL. Does nothing when there is no push id.
    ''' </summary>
    Private Sub ShopifyPushUpdate(ByVal pushID As String, ByVal status As String, ByVal errorCode As String, ByVal errorMessage As String, ByVal attempt As Integer?, ByVal isLevelActive As String, ByVal changeFrom As Integer?, ByVal quantityAfter As Integer?, ByVal readback As Integer?, ByVal paramConnection As SqlClient.SqlConnection, Optional ByVal idempotencyKey As String = Nothing)
        ' Lets callers pass whatever ShopifyPushCreate returned without checking it first.
        If pushID = String.Empty Then Return
        Using cmd As New SqlCommand("pfMarketplaceShopifyInventoryPushUpdate", paramConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 600
            With cmd.Parameters
                .AddWithValue("@AcShopifyInventoryPushID", pushID)
                .AddWithValue("@Status", status)
                .AddWithValue("@LastErrorCode", If(errorCode Is Nothing, DirectCast(DBNull.Value, Object), DirectCast(errorCode, Object)))
                ' Strings.Left cuts the message to at most 1000 characters and leaves shorter
                ' messages unchanged.
                .AddWithValue("@LastErrorMessage", If(errorMessage Is Nothing, DirectCast(DBNull.Value, Object), DirectCast(Strings.Left(errorMessage, 1000), Object)))
                ' If(nullable, DBNull) gives the boxed value when there is one and DBNull
                ' otherwise, which AddWithValue sends as SQL NULL; the next lines use the same
                ' pattern.
                .AddWithValue("@AttemptCount", If(attempt, DirectCast(DBNull.Value, Object)))
                .AddWithValue("@IsLevelActive", If(isLevelActive, DirectCast(DBNull.Value, Object)))
                .AddWithValue("@ChangeFromQuantity", If(changeFrom, DirectCast(DBNull.Value, Object)))
                .AddWithValue("@QuantityAfterChange", If(quantityAfter, DirectCast(DBNull.Value, Object)))
                .AddWithValue("@ReadbackQuantity", If(readback, DirectCast(DBNull.Value, Object)))
                ' Only the SENT step passes a key; every other call leaves it Nothing, so NULL is
                ' sent.
                .AddWithValue("@IdempotencyKey", If(idempotencyKey, DirectCast(DBNull.Value, Object)))
            End With
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Records the pushed quantity and time on the variance row itself.
    ''' </summary>
    Private Sub ShopifyVarianceRecordPush(ByVal myStore As Shopify.SmartShopifyStore, ByVal variantGID As String, ByVal pushed As Integer, ByVal paramConnection As SqlClient.SqlConnection)
        ' The stamp uses the database server's UTC clock, not the client's. The WHERE keys on
        ' company, store and variant, and when nothing matches no row changes and no error is
        ' raised.
        Using cmd As New SqlCommand("UPDATE AcShopifyProductVariance SET SHP_LastPushedQuantity = @Qty, SHP_LastPushedDateUTC = GETUTCDATE() WHERE AcCompanyID = @AcCompanyID AND AcShopifyStoreID = @AcShopifyStoreID AND ShopifyVariantGID = @ShopifyVariantGID", paramConnection)
            cmd.CommandTimeout = 600
            cmd.Parameters.AddWithValue("@Qty", pushed)
            cmd.Parameters.AddWithValue("@AcCompanyID", myStore.AcCompanyID)
            cmd.Parameters.AddWithValue("@AcShopifyStoreID", myStore.AcShopifyStoreID)
            cmd.Parameters.AddWithValue("@ShopifyVariantGID", variantGID)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Loads the full AcShopifyStore rows that have a store id and match the
    ''' caller's filter; ends with DoEvents so the form stays responsive.
    ''' </summary>
    Private Function LoadShopifyStores(ByVal whereClause As String, ByVal paramConnection As SqlClient.SqlConnection) As DataTable
        Dim tmpTable As New DataTable
        ' whereClause is appended verbatim after AND, so it must be a complete SQL predicate; rows
        ' with a NULL store id are always excluded.
        Using adp As New SqlClient.SqlDataAdapter("SELECT * FROM AcShopifyStore WHERE AcShopifyStoreID IS NOT NULL AND " & whereClause, paramConnection)
            adp.Fill(tmpTable)
        End Using
        Application.DoEvents()
        Return tmpTable
    End Function

    ''' <summary>
    ''' The guard lets this run even when no progress label exists.
    ''' </summary>
    Private Sub ShopifyProgress(ByVal text As String)
        If lblProgress IsNot Nothing Then lblProgress.Text = text
    End Sub

    ''' <summary>
    ''' Every optional value left as Nothing is sent as NULL; callers pass only the fields they mean
    ''' to set, as ShopifyRecordServedVersion does with servedApiVersion alone.
    ''' </summary>
    Private Sub ShopifyUpdateSyncState(ByVal myStore As Shopify.SmartShopifyStore,
                                       ByVal paramConnection As SqlClient.SqlConnection,
                                       Optional ByVal orderWatermarkUtc As DateTime? = Nothing,
                                       Optional ByVal productWatermarkUtc As DateTime? = Nothing,
                                       Optional ByVal lastSyncDate As DateTime? = Nothing,
                                       Optional ByVal servedApiVersion As String = Nothing)
        Using cmd As New SqlCommand("pfMarketplaceShopifyStoreUpdateSyncState", paramConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 600
            With cmd.Parameters
                .AddWithValue("@AcShopifyStoreID", myStore.AcShopifyStoreID)
                .AddWithValue("@AcCompanyID", myStore.AcCompanyID)
                ' The DirectCast to Object gives both If branches one type, so the date is boxed
                ' when present and DBNull stands in when absent.
                .AddWithValue("@SHP_LastOrderSyncUpdatedAtUTC", If(orderWatermarkUtc Is Nothing, DirectCast(DBNull.Value, Object), DirectCast(orderWatermarkUtc.Value, Object)))
                .AddWithValue("@SHP_LastProductSyncUpdatedAtUTC", If(productWatermarkUtc Is Nothing, DirectCast(DBNull.Value, Object), DirectCast(productWatermarkUtc.Value, Object)))
                .AddWithValue("@LastSyncDate", If(lastSyncDate Is Nothing, DirectCast(DBNull.Value, Object), DirectCast(lastSyncDate.Value, Object)))
                .AddWithValue("@ShopifyLastServedAPIVersion", If(servedApiVersion Is Nothing, DirectCast(DBNull.Value, Object), DirectCast(servedApiVersion, Object)))
            End With
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Records the API version Shopify actually served when it changed, and
    ''' stops with an error when Shopify served a version other than the pinned one.
    ''' </summary>
    Private Sub ShopifyRecordServedVersion(ByVal myStore As Shopify.SmartShopifyStore, ByVal myManager As Shopify.SmartShopifyManager, ByVal paramConnection As SqlClient.SqlConnection)
        ' An empty value means no served version was captured for the last request, so nothing is
        ' recorded or checked.
        Dim tmpServed As String = myManager.RequestDebugInfo.LastServedApiVersion
        If tmpServed = String.Empty Then Return
        ' The comparison ignores case, so a difference only in letter case causes no write.
        If tmpServed.Equals(myStore.LastServedAPIVersion, StringComparison.OrdinalIgnoreCase) = False Then
            ' The served version is saved before the mismatch check, so the database holds what
            ' Shopify served even when the throw below stops the run.
            ShopifyUpdateSyncState(myStore, paramConnection, servedApiVersion:=tmpServed)
        End If
        ' fall-forward: Shopify retired the pinned version and already serves another - fail loudly so the pinned ShopifyAPIVersion gets updated and re-tested
        If myManager.ServedApiVersionMismatch <> String.Empty Then
            Throw New ApplicationException(String.Format("Shopify served API version {0} instead of the pinned {1} - the pinned version has retired (fall-forward). Update ShopifyAPIVersion on the store and re-test.", myManager.ServedApiVersionMismatch, myStore.APIVersion))
        End If
    End Sub

    ''' <summary>
    ''' Returns a handler that writes an access token received from Shopify
    ''' straight to AcShopifyStore.ShopifyAccessToken.
    ''' </summary>
    Private Function ShopifyTokenPersister(ByVal paramConnection As SqlClient.SqlConnection) As Shopify.ShopifyTokenPersistHandler
        ' The returned delegate captures paramConnection. That connection must still be open
        ' whenever the manager calls it with a new token, possibly long after this function has
        ' returned.
        Return Sub(myStore As Shopify.SmartShopifyStore, newToken As String)
                   ' The extra conditions mean the token is written only for a connected store in
                   ' EXTERNAL mode; for any other store the update matches no row and the new
                   ' token is not saved.
                   Using cmd As New SqlCommand("UPDATE AcShopifyStore SET ShopifyAccessToken = @Token, ModifiedDate = @ModifiedDate WHERE AcShopifyStoreID = @AcShopifyStoreID AND AcCompanyID = @AcCompanyID AND ConditionalMode = @ConditionalMode AND IsConnected = @IsConnected", paramConnection)
                       cmd.CommandTimeout = 600
                       With cmd.Parameters
                           .AddWithValue("@Token", newToken)
                           ' ModifiedDate takes the client's local time, unlike the UTC stamp on
                           ' the variance row.
                           .AddWithValue("@ModifiedDate", DateTime.Now)
                           .AddWithValue("@AcShopifyStoreID", myStore.AcShopifyStoreID)
                           .AddWithValue("@AcCompanyID", myStore.AcCompanyID)
                           .AddWithValue("@ConditionalMode", "EXTERNAL")
                           .AddWithValue("@IsConnected", "Y")
                       End With
                       cmd.ExecuteNonQuery()
                   End Using
               End Sub
    End Function

#End Region

    ''' <summary>
    ''' Returns the collected error text, one line per problem, or an empty string when every batch
    ''' and readback succeeded; a store whose batches failed still has its LastSyncDate advanced.
    ''' </summary>
    Public Function DoProcess_Sync_CalteVanERP_StockAdjustment(paramConnection As SqlClient.SqlConnection) As String
        Dim tmpConnection As SqlClient.SqlConnection = paramConnection
        Dim tmpCount As Integer = 0
        Dim tmpTotalItem As Integer = 0
        Dim tmpTable As New DataTable

        ' Only active stores with automatic quantity sync turned on are processed.
        Using adp As New SqlClient.SqlDataAdapter("SELECT * FROM AcCalteVanERPStore WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND IsAutoSyncQuantity = 'Y'", tmpConnection)
            adp.Fill(tmpTable)
            Application.DoEvents()
        End Using
        Dim i As Integer = 0
        Dim strAllMessage As New StringBuilder
        Do While i < tmpTable.Rows.Count
            ' Set once per store, ten minutes before now. It is used both as the prefix of every
            ' adjustment reference and as the store's new LastSyncDate.
            Dim tmpSyncDateTime As DateTime = DateTime.Now.AddMinutes(-10)
            ' Numbers the batches across all warehouses of this store, so the third batch posted
            ' for the store ends in _0003 whichever warehouse it belongs to.
            Dim tmpCountStockAdjustment As Integer = 1
            Dim row As DataRow = tmpTable.Rows(i)
            Dim myCalteVanERPStore As New SmartCalteVanERPStore(row)

            Dim isUpdateToMultipleWarehouse As Boolean = False
            If row("IsUpdateToMultiWarehouse").ToString.ToUpper = "Y" Then
                isUpdateToMultipleWarehouse = True
            End If

            Dim tmpTableMultiWarehouse As New Data.DataTable
            ' One row per warehouse mapped to the store; items are fetched and posted once for
            ' each row.
            Using adp As New SqlClient.SqlDataAdapter("pfMarketplaceCalteVanERPGetMultiWarehouse", tmpConnection)
                adp.SelectCommand.CommandType = 4 'Stored Procedure
                adp.SelectCommand.CommandTimeout = 600
                adp.SelectCommand.Parameters.AddWithValue("AcCalteVanERPStoreID", row("AcCalteVanERPStoreID").ToString)
                adp.Fill(tmpTableMultiWarehouse)
            End Using

            For Each drMultiWarehouse As DataRow In tmpTableMultiWarehouse.Rows
                ' Implicit conversion from the column value, so a DBNull warehouse id throws here.
                Dim CalteVanERP_WarehouseID As Long = drMultiWarehouse("SGE_Warehouse_ID")
                Dim AcLocationID As String = drMultiWarehouse("AcLocationID").ToString

                tmpCount = 0
                lblProgress.Text = "Retrieving CalteVan ERP Items..."
                Dim tmpTableGetProduct As New Data.DataTable
                ' COMPANY selection applies only when multi-warehouse update is off, and LOCATION
                ' needs a non-empty AcLocationID on the warehouse row. In any other case the item
                ' table stays empty and nothing is posted for this warehouse.
                If (Not isUpdateToMultipleWarehouse) And (row("AutoSyncQuantitySelection").ToString.ToUpper = "COMPANY") Then ' SYNC BY COMPANY
                    Using adp As New SqlClient.SqlDataAdapter("pfMarketplaceCalteVanERPAddStockAdjustmentGetItemsByCompany", tmpConnection)
                        adp.SelectCommand.CommandType = 4 'Stored Procedure
                        adp.SelectCommand.CommandTimeout = 600
                        adp.SelectCommand.Parameters.AddWithValue("AcCalteVanERPStoreID", row("AcCalteVanERPStoreID").ToString)
                        adp.Fill(tmpTableGetProduct)
                    End Using
                ElseIf Not String.IsNullOrEmpty(AcLocationID) AndAlso row("AutoSyncQuantitySelection").ToString.ToUpper = "LOCATION" Then ' SYNC BY LOCATION
                    Using adp As New SqlClient.SqlDataAdapter("pfMarketplaceCalteVanERPAddStockAdjustmentGetItemsByLocation", tmpConnection)
                        adp.SelectCommand.CommandType = 4 'Stored Procedure
                        adp.SelectCommand.CommandTimeout = 600
                        With adp.SelectCommand.Parameters
                            .AddWithValue("AcLocationID", AcLocationID)
                            .AddWithValue("AcCalteVanERPStoreID", row("AcCalteVanERPStoreID").ToString)
                        End With
                        adp.Fill(tmpTableGetProduct)
                    End Using
                End If

                tmpTotalItem = tmpTableGetProduct.Rows.Count
                ' The bar restarts for each warehouse, so it shows progress within the current
                ' warehouse only.
                pbarMaster.Properties.Maximum = tmpTotalItem
                pbarMaster.Position = 0

                Dim myCalteVanERPManager As New CalteVanERP.SmartCalteVanERPManager(myCalteVanERPStore, tmpConnection)
                Dim myCalteVanERPHelper As New SmartCalteVanERPHelper(myCalteVanERPManager, lblProgress, pbarMaster)

                ' Batching trace with 250 items: a batch is sent at items 100 and 200, leaving 50.
                ' At item 201, maxItemInRequest drops to 50, so the last batch is sent at item
                ' 250. With 30 items, the first pass sets the size to 30. With no items, nothing
                ' is sent.
                Dim rowCountLeft As Integer = tmpTotalItem
                Dim maxItemInRequest As Integer = 100
                Dim rowNum As Integer = 1
                Dim newParameter As New CalteVanERP.POCO.AddStockAdjustment_RequestParam
                Dim listOfProducts As New List(Of CalteVanERP.POCO.Products)

                For Each dr As DataRow In tmpTableGetProduct.Rows
                    ' Shrinks the batch size to what remains, so the final partial batch still
                    ' reaches the send condition.
                    If rowCountLeft < maxItemInRequest Then
                        maxItemInRequest = rowCountLeft
                    End If
                    tmpCount = tmpCount + 1
                    lblProgress.Text = String.Format("Synchronizing CalteVan Stock Adjustment | iSKU: {0} [{1} / {2}]...", dr("CalteVanERP_iSKU").ToString, tmpCount.ToString, tmpTotalItem.ToString)
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    Dim SGE_ItemID As Long = dr("SGE_Item_ID")
                    Dim totalQuantity As Integer
                    ' Example: sellable 5 and reserved 2 send 7; sellable -3 and reserved 2 send
                    ' 2, so a negative sellable figure never lowers the reserved stock.
                    If dr("Dynamod_Sellable_Quantity") <= 0 Then
                        totalQuantity = dr("SGE_Reserved_Stock")
                    Else
                        totalQuantity = dr("Dynamod_Sellable_Quantity") + dr("SGE_Reserved_Stock")
                    End If

                    Dim tmpNewProduct As New CalteVanERP.POCO.Products
                    tmpNewProduct.item_id = SGE_ItemID
                    tmpNewProduct.quantity = totalQuantity
                    listOfProducts.Add(tmpNewProduct)

                    If ((rowNum = maxItemInRequest) And (listOfProducts.Count > 0)) Then ' sync every 100 items
                        ' The reference is the store's stamp in yyyyMMddHHmmss form plus the
                        ' four-digit batch number, and it also appears in the notes.
                        Dim tmpReferenceNo As String = String.Format("{0}_{1}", tmpSyncDateTime.ToString("yyyyMMddHHmmss"), tmpCountStockAdjustment.ToString("D4"))
                        newParameter.warehouse_id = CalteVanERP_WarehouseID
                        newParameter.reason = "Stock Adjustment"
                        newParameter.notes = String.Format("Auto added from DynaMod Process Manager ({0})", tmpReferenceNo)
                        ' The list is copied to an array and then replaced after the send, so the
                        ' sent array is not changed by later items. newParameter is reused, and
                        ' all four fields are overwritten for each batch.
                        newParameter.products = listOfProducts.ToArray
                        Dim tmpResponse As CalteVanERP.POCO.AddStockAdjustment_ResponseParam = myCalteVanERPManager.AddStockAdjustment(newParameter)
                        ' With no response, neither a readback nor error text happens; the batch
                        ' counters below still advance.
                        If tmpResponse IsNot Nothing Then
                            ' Only code 201 counts as success. Each item in the batch is then
                            ' downloaded again so the local record reflects the ERP; a failing
                            ' download adds a line and the other items continue.
                            If tmpResponse.code = 201 Then ' SUCCESS
                                For Each product As CalteVanERP.POCO.Products In listOfProducts
                                    lblProgress.Text = String.Format("Downloading Inventory Item | iSKU: {0} [{1} / {2}]...", product.item_id, tmpCount.ToString, tmpTotalItem.ToString)
                                    Dim SGE_ItemID2 As Long = product.item_id
                                    Try
                                        myCalteVanERPHelper.DownloadAndSaveItemByID(myCalteVanERPStore.AcCalteVanERPStoreID, myCalteVanERPStore.AcCompanyID, CStr(SGE_ItemID2), tmpConnection)
                                    Catch ex As Exception
                                        strAllMessage.AppendLine(String.Format("Store ID: {0}, Item ID: {1}, {2}", myCalteVanERPStore.AcCalteVanERPStoreID, SGE_ItemID2, ex.Message))
                                    End Try
                                Next
                            Else
                                ' The error field can be an array of strings or a single string,
                                ' and each entry becomes its own line; a store line with an empty
                                ' SKU follows.
                                If tmpResponse._error.Type = JTokenType.Array Then
                                    Dim tmpArray As JArray = tmpResponse._error
                                    For Each str As String In tmpArray
                                        strAllMessage.AppendLine(str)
                                    Next
                                ElseIf tmpResponse._error.Type = JTokenType.String Then
                                    strAllMessage.AppendLine(tmpResponse._error)
                                End If
                                strAllMessage.AppendLine(String.Format("Store ID: {0}, Product SKU: {1}", myCalteVanERPStore.AcCalteVanERPStoreID, String.Empty))
                            End If
                        End If

                        ' rowNum resets to 0 and is raised to 1 just below, so the next item opens
                        ' the next batch at position 1.
                        rowNum = 0
                        rowCountLeft = rowCountLeft - maxItemInRequest
                        listOfProducts = New List(Of CalteVanERP.POCO.Products)
                        tmpCountStockAdjustment += 1
                    End If

                    rowNum = rowNum + 1
                Next
            Next

            ' i is advanced before the sync-date update; row and myCalteVanERPStore still refer to
            ' this store.
            i += 1

            ' UPDATE LAST SYNC DATE =============================================
            Using cmdUpdateSyncDate As New SqlCommand("UPDATE AcCalteVanERPStore SET LastSyncDate = @LastSyncDate, EditBy = @EditBy, EditDate = @EditDate, Stamp = Stamp + 1 WHERE AcCalteVanERPStoreID = @AcCalteVanERPStoreID AND AcCompanyID = @AcCompanyID", tmpConnection)
                cmdUpdateSyncDate.CommandTimeout = 600
                cmdUpdateSyncDate.CommandType = CommandType.Text
                With cmdUpdateSyncDate.Parameters
                    .AddWithValue("LastSyncDate", tmpSyncDateTime)
                    .AddWithValue("EditBy", "SMART")
                    .AddWithValue("EditDate", DateTime.Now)
                    .AddWithValue("AcCalteVanERPStoreID", myCalteVanERPStore.AcCalteVanERPStoreID)
                    .AddWithValue("AcCompanyID", row("AcCompanyID").ToString)
                    cmdUpdateSyncDate.ExecuteNonQuery()
                End With
            End Using

        Loop

        ' The bar is forced to full at the end, after the per-warehouse maximums used above.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Return strAllMessage.ToString
    End Function

    ''' <summary>
    ''' Returns PendingQuantity from the last row the procedure returns, or 0 when it returns no
    ''' rows.
    ''' </summary>
    Private Function GetCalteVanERPPendingQuantity(paramItemID As String, paramStoreID As String, paramCompanyID As String, paramConnection As SqlClient.SqlConnection) As Integer
        Dim tmpResult As Integer = 0
        Dim tmpTable As New Data.DataTable
        Using adp As New SqlClient.SqlDataAdapter("pfMarketplaceCalteVanERPSyncQuantityGetPendingQuantity", paramConnection)
            adp.SelectCommand.CommandType = 4 'Stored Procedure
            adp.SelectCommand.CommandTimeout = 600
            With adp.SelectCommand.Parameters
                .AddWithValue("AcCompanyID", paramCompanyID)
                .AddWithValue("AcCalteVanERPStoreID", paramStoreID)
                .AddWithValue("CalteVanItemID", paramItemID)
            End With
            adp.Fill(tmpTable)
        End Using
        For Each dr As DataRow In tmpTable.Rows
            tmpResult = dr("PendingQuantity")
        Next
        Return tmpResult
    End Function

End Class

' Pushes menu item and modifier changes from the local SQL database to GrabMart for each active
' store row in AcGrabMartStore2. Both methods follow the same path: a flag guards against
' re-entry, one connection is opened, the active stores are loaded, and
' pfGetAcGrabMartItemToUpdate is called per store. They then call SmartGrabMartManager, drive
' pbarMaster with Application.DoEvents, and return the accumulated log text. The item method sends
' entities in per-merchant chunks of up to 200 and passes rows not reported as failed to
' UpdateLastSyncQuantityGrabMart on the same connection. The modifier method sends one request per
' row, built by GrabMartHelper.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Threading
Imports CsvHelper
Imports Newtonsoft.Json
Imports SmartAccLibrary
Imports SmartGrabMartAPI
Imports SmartGrabMartAPI.Class
Imports SmartGrabMartIntegration
Imports SmartGrabMartIntegration.POCO
Imports SmartGrabMartAPI.POCO
Imports System.Threading.Tasks

Partial Public Class SmartSyncManager


    Public Async Function DoProcess_Update_GrabMart_Menu_Item() As Task(Of String)
        ' CompareExchange sets the flag to 1 only if it is 0 and returns the previous value, so a
        ' nonzero result means a call is already in progress, including one re-entered while
        ' Application.DoEvents pumps messages. This early return happens before the Try, so the
        ' Finally does not run and the running call's flag is left set.
        If Interlocked.CompareExchange(_updateGrabMartMenuItemRunning, 1, 0) <> 0 Then
            DoAddLog("UPDATE_GRABMART_MENU_ITEM is already running. Re-entrant call skipped.")
            Return String.Empty
        End If

        Dim lSQLConnection As SqlConnection = Nothing
        Dim logNoties As New StringBuilder

        Try
            lSQLConnection = New SqlConnection(FAcDBConnection.DBConnectionString)
            lSQLConnection.Open()

            ' Load GrabMart config
            Dim grabMartConfig As New DataTable
            Using grabMartCmd As New SqlDataAdapter("SELECT * FROM AcGrabMartStore2 WHERE IsActive='Y' AND AcGrabMartStoreID IS NOT NULL", lSQLConnection)
                grabMartCmd.Fill(grabMartConfig)
            End Using

            ' Returning inside the Try still runs the Finally, which clears the flag, closes the
            ' connection and sets the progress bar to 100.
            If grabMartConfig.Rows.Count = 0 Then
                logNoties.AppendLine("No active GrabMart store found.")
                Return logNoties.ToString()
            End If

            For Each row As DataRow In grabMartConfig.Rows
                Dim GrabMartStoreID As String = row("AcGrabMartStoreID").ToString()
                ' Only an exact "Y" selects sandbox; "y" or a DBNull (which becomes "") gives
                ' False.
                Dim isSandbox As Boolean = (row("IsSandBox").ToString() = "Y")

                ' One manager per store row is reused for every chunk and merchant of that store.
                Dim mySGM As New SmartGrabMartAPI.SmartGrabMartManager(
                    row("GrabMartAPIUrl").ToString(),
                    row("AccessToken").ToString(),
                    isSandbox
                )

                Dim dtItem As New DataTable
                Using dataAdapter As New SqlDataAdapter("pfGetAcGrabMartItemToUpdate", lSQLConnection)
                    dataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    dataAdapter.SelectCommand.CommandTimeout = 600
                    dataAdapter.SelectCommand.Parameters.AddWithValue("@ByAcGrabMartItemID", "N")
                    dataAdapter.SelectCommand.Parameters.AddWithValue("@AcGrabMartStoreID", GrabMartStoreID)
                    dataAdapter.Fill(dtItem)
                End Using

                ' A skipped store leaves the progress bar at whatever the previous store set.
                If dtItem.Rows.Count = 0 Then
                    DoAddLog($"No record to update for store {GrabMartStoreID}.")
                    Continue For
                End If

                ' The bar is reset per store and advanced by entity count per chunk, not by row.
                pbarMaster.Properties.Maximum = dtItem.Rows.Count
                pbarMaster.Position = 0
                Application.DoEvents()

                ' Index rows by AcGrabMartItemID so we can map failed entity IDs
                ' back to their source rows after the batch call.
                Dim rowsByItemId As New Dictionary(Of String, List(Of DataRow))(StringComparer.OrdinalIgnoreCase)
                ' Several rows can share one item ID, and all of them are credited when that ID
                ' succeeds. If the column is absent the index stays empty, so no row can be
                ' recorded as successful.
                For Each r As DataRow In dtItem.Rows
                    Dim idKey As String = ""
                    If dtItem.Columns.Contains("AcGrabMartItemID") AndAlso Not IsDBNull(r("AcGrabMartItemID")) Then
                        idKey = r("AcGrabMartItemID").ToString().Trim()
                    End If
                    If Not String.IsNullOrEmpty(idKey) Then
                        If Not rowsByItemId.ContainsKey(idKey) Then
                            rowsByItemId(idKey) = New List(Of DataRow)
                        End If
                        rowsByItemId(idKey).Add(r)
                    End If
                Next

                ' Group all items by GrabMartStoreID (merchantID).
                ' Each merchant group is sent to the GrabMart API in chunks.
                Dim merchantGroups As New Dictionary(Of String, List(Of DataRow))(StringComparer.OrdinalIgnoreCase)
                ' Grouping uses each row's own GrabMartStoreID column, not the config key, so one
                ' store row can fan out to several merchants. Rows without a merchant are logged
                ' here and are never sent.
                For Each r As DataRow In dtItem.Rows
                    Dim merchantId As String = ""
                    If dtItem.Columns.Contains("GrabMartStoreID") AndAlso Not IsDBNull(r("GrabMartStoreID")) Then
                        merchantId = r("GrabMartStoreID").ToString().Trim()
                    End If
                    If String.IsNullOrEmpty(merchantId) Then
                        logNoties.AppendLine($"Store={GrabMartStoreID}: GrabMartStoreID is NULL/empty.")
                        Continue For
                    End If
                    If Not merchantGroups.ContainsKey(merchantId) Then
                        merchantGroups(merchantId) = New List(Of DataRow)
                    End If
                    merchantGroups(merchantId).Add(r)
                Next

                ' Collect successfully-updated DataRows across all merchants for
                ' this store so we can run UpdateLastSyncQuantityGrabMart afterwards.
                Dim successfulRows As New List(Of DataRow)

                For Each merchantGroup In merchantGroups
                    Dim merchantId As String = merchantGroup.Key
                    Dim merchantRows As List(Of DataRow) = merchantGroup.Value

                    ' Build full merchant payload for the batch call.
                    Dim payload As New List(Of BatchUpdateMenuEntity)
                    For Each r As DataRow In merchantRows
                        ' DBNull.ToString gives "", so rows with a null or blank item ID are
                        ' dropped from the payload as well.
                        Dim itemId As String = r("AcGrabMartItemID").ToString().Trim()
                        If String.IsNullOrEmpty(itemId) Then Continue For
                        ' A null price or stock is sent as Nothing rather than zero.
                        ' Convert.ToInt32 rounds a fractional value to the nearest even integer,
                        ' so 12.5 becomes 12 and 13.5 becomes 14.
                        payload.Add(New BatchUpdateMenuEntity() With {
                            .id = itemId,
                            .price = If(IsDBNull(r("GrabMartItemPrice")), CType(Nothing, Integer?), New Integer?(Convert.ToInt32(r("GrabMartItemPrice")))),
                            .availableStatus = r("AvailableStatus").ToString(),
                            .maxStock = If(IsDBNull(r("MaxStock")), CType(Nothing, Integer?), New Integer?(Convert.ToInt32(r("MaxStock"))))
                        })
                    Next

                    If payload.Count = 0 Then Continue For

                    ' Send payload in chunks but in-order until the merchant batch is exhausted.
                    Const maxEntitiesPerCall As Integer = 200
                    Dim processedInMerchant As Integer = 0
                    While processedInMerchant < payload.Count
                        ' For 450 entities the loop sends chunks of 200, 200 and 50 at offsets 0,
                        ' 200 and 400.
                        Dim currentChunkCount As Integer = Math.Min(maxEntitiesPerCall, payload.Count - processedInMerchant)
                        Dim chunk() As BatchUpdateMenuEntity = payload.GetRange(processedInMerchant, currentChunkCount).ToArray()

                        ' Track chunk IDs before passing the array to BatchUpdateMenuItem.
                        Dim chunkItemIds As New List(Of String)
                        For Each it In chunk
                            chunkItemIds.Add(it.id)
                        Next

                        Try
                            Dim apiResponse = Await mySGM.BatchUpdateMenuItem(merchantId, chunk)
                            ' A Nothing response stops this merchant. The remaining chunks are not
                            ' sent, this chunk's rows are not marked successful, and the progress
                            ' bar is not advanced.
                            If apiResponse Is Nothing Then
                                logNoties.AppendLine($"Store={GrabMartStoreID} Merchant={merchantId}: No response.")
                                Exit While
                            End If

                            ' Anyone not in failedItemIds is considered successful for last-sync update.
                            Dim failedItemIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                            ' An error without an entityID is logged but cannot be matched to an
                            ' item, so it excludes no row and the rest of the chunk still counts
                            ' as successful.
                            If apiResponse.errors IsNot Nothing AndAlso apiResponse.errors.Length > 0 Then
                                For Each batchError In apiResponse.errors
                                    Dim eId As String = If(batchError.entityID Is Nothing, "", batchError.entityID.ToString().Trim())
                                    If Not String.IsNullOrEmpty(eId) Then
                                        failedItemIds.Add(eId)
                                    End If
                                    logNoties.AppendLine($"Store={GrabMartStoreID} Merchant={merchantId} ItemID={batchError.entityID} - {batchError.errMsg}")
                                Next
                            End If

                            ' Mark all chunk IDs that were NOT in failedItemIds → last-sync update.
                            For Each itId In chunkItemIds
                                ' Both sides are trimmed and compared case-insensitively, so "abc"
                                ' in the error list matches "ABC" in the chunk.
                                If Not failedItemIds.Contains(itId) Then
                                    If rowsByItemId.ContainsKey(itId) Then
                                        successfulRows.AddRange(rowsByItemId(itId))
                                    End If
                                End If
                            Next
                        Catch ex As Exception
                            ' Whole-batch failure (network / auth / malformed response).
                            ' Abort this merchant's chunking but still proceed with whatever
                            ' earlier chunks succeeded for this merchant.
                            logNoties.AppendLine($"Store={GrabMartStoreID} Merchant={merchantId} batch at offset {processedInMerchant} ({currentChunkCount} item(s)) failed: {ex.Message}")
                            ' The skipped count includes the failing chunk: with 450 entities and
                            ' a failure at offset 200, it reports 250.
                            DoAddLog($"GrabMart batch update failed. Store={GrabMartStoreID} Merchant={merchantId}: {ex.Message}. Skipping remaining {payload.Count - processedInMerchant} item(s) for this merchant.")
                            Exit While
                        End Try

                        ' Math.Min keeps the position within Maximum. Because rows without a
                        ' merchant or ID are never sent, the bar can finish a store below Maximum.
                        pbarMaster.Position = Math.Min(pbarMaster.Properties.Maximum, pbarMaster.Position + currentChunkCount)
                        Application.DoEvents()
                        processedInMerchant += currentChunkCount
                    End While
                Next

                ' Commit the last-sync values for all successfully-updated
                ' rows in this store.
                If successfulRows.Count > 0 Then
                    ' This runs only after every merchant of the store is done. An exception here
                    ' reaches the outer Catch and abandons all remaining stores.
                    UpdateLastSyncQuantityGrabMart(lSQLConnection, successfulRows)
                End If
            Next

        Catch ex As Exception
            ' Any exception outside the per-chunk Try, such as a SQL error or a missing column,
            ' ends processing of every remaining store; only its message goes into the returned
            ' text.
            logNoties.AppendLine("Message: " & ex.Message)
        Finally
            Interlocked.Exchange(_updateGrabMartMenuItemRunning, 0)
            If lSQLConnection IsNot Nothing Then lSQLConnection.Close()
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100
            DoAddLog("Process Completed")
            Application.DoEvents()
        End Try

        ' The text holds per-item API errors, missing responses, chunk failures and rows without a
        ' merchant; successes are not listed.
        Return logNoties.ToString()
    End Function

    Public Async Function DoProcess_Update_GrabMart_Menu_Item_Modifier() As Task(Of String)
        ' This method has its own flag, separate from the item method's, so the two updates are
        ' not blocked by each other.
        If Interlocked.CompareExchange(_updateGrabMartMenuItemModifierRunning, 1, 0) <> 0 Then
            DoAddLog("UPDATE_GRABMART_MENU_ITEM_MODIFIER is already running. Re-entrant call skipped.")
            Return String.Empty
        End If

        Dim dtItem As New DataTable
        Dim lSQLConnection As SqlConnection = Nothing
        Dim logNoties As New StringBuilder
        Dim countRow As Integer = 0
        Dim totalRow As Integer = 0

        Try
            lSQLConnection = New SqlConnection(FAcDBConnection.DBConnectionString)
            lSQLConnection.Open()
            Dim myGrabMartHelper As New GrabMartHelper
            Dim grabMartConfig As New DataTable
            ' There is no empty-store check here; with no active store the loop below runs zero
            ' times and the method returns an empty log.
            Using grabMartCmd As New SqlDataAdapter("SELECT * FROM AcGrabMartStore2 WHERE IsActive = 'Y' AND AcGrabMartStoreID IS NOT NULL", lSQLConnection)
                grabMartCmd.Fill(grabMartConfig)
                Application.DoEvents()
            End Using

            For x = 0 To grabMartConfig.Rows.Count - 1
                Dim rowConfig As DataRow = grabMartConfig.Rows(x)
                Dim dt As New DataTable
                Dim sQuery As String = "pfGetAcGrabMartItemToUpdate"
                Using dataAdapter As New SqlDataAdapter(sQuery, lSQLConnection)
                    dataAdapter.SelectCommand.Parameters.AddWithValue("@ByAcGrabMartItemID", "N")
                    dataAdapter.SelectCommand.Parameters.AddWithValue("@AcGrabMartStoreID", rowConfig("AcGrabMartStoreID").ToString())
                    dataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    dataAdapter.SelectCommand.CommandTimeout = 600
                    dataAdapter.Fill(dt)
                End Using

                ' totalRow is per store, while countRow is reset only when the store has rows.
                totalRow = dt.Rows.Count
                pbarMaster.Properties.Maximum = totalRow
                pbarMaster.Position = 0
                If dt.Rows.Count > 0 Then
                    countRow = 0
                    For Each myRow As DataRow In dt.Rows
                        Dim myPOCORequest As Object
                        Dim myAPIManager As SmartGrabMartManager

                        Try
                            ' The sandbox test is inside the per-row Try, so a failure evaluating
                            ' it is logged for that row and the loop moves on.
                            Dim isSandbox As Boolean = If(rowConfig("IsSandBox") = "Y", True, False)

                            ' The cast below throws InvalidCastException if the helper returns
                            ' another type; that is caught per row like any other failure.
                            myPOCORequest = myGrabMartHelper.BuildUpdateModifierItemBody(myRow, lSQLConnection)
                            Dim myPOCORequest2 As UpdateMenuModifierPOCORequest = CType(myPOCORequest, UpdateMenuModifierPOCORequest)

                            ' countRow increases only after the body is built. Rows that fail
                            ' earlier are neither counted in the label's numerator nor advance the
                            ' progress bar.
                            countRow = countRow + 1

                            ' Unlike the item method, a new manager is created for every row.
                            myAPIManager = New SmartGrabMartManager(rowConfig("GrabMartAPIUrl").ToString(), rowConfig("AccessToken").ToString(), isSandbox)

                            Dim apiResponse As Boolean

                            apiResponse = Await myAPIManager.UpdateMenuModifier(myPOCORequest2)


                            ' Both outcomes advance the bar, but a False result is shown only in
                            ' lblProgress and is not added to logNoties.
                            If apiResponse = True Then
                                lblProgress.Text = $"Modifier successfully update to Grab: {myRow("AcGrabMartModifierItemName").ToString()} [{countRow.ToString()} / {totalRow.ToString()}]..."
                                pbarMaster.Position += 1
                                Application.DoEvents()
                            Else
                                lblProgress.Text = $"Failed to update modifier to Grab: {myRow("AcGrabMartModifierItemName").ToString()}..."

                                pbarMaster.Position += 1
                                Application.DoEvents()
                            End If

                        Catch ex As Exception
                            ' A per-row failure is recorded with its source and target site, and
                            ' the loop continues with the next row.
                            logNoties.AppendLine("Message: " & ex.Message)
                            logNoties.AppendLine(DescribeGrabFailure(ex))
                            logNoties.AppendLine("Source: " & ex.Source)
                            logNoties.AppendLine("Target Site: " & If(ex.TargetSite Is Nothing, "", ex.TargetSite.ToString()))
                        End Try
                    Next

                Else
                    ' The message does not name the store, so several stores with no rows produce
                    ' identical entries.
                    DoAddLog($"No modifier to update.")
                    Application.DoEvents()
                End If
            Next


        Catch ex As Exception
            ' Reaching this outer Catch, for example through a connection or config error, stops
            ' every remaining store.
            logNoties.AppendLine("Message: " & ex.Message)
            logNoties.AppendLine(DescribeGrabFailure(ex))
            logNoties.AppendLine("Source: " & ex.Source)
            logNoties.AppendLine("Target Site: " & If(ex.TargetSite Is Nothing, "", ex.TargetSite.ToString()))
        Finally
            ' The flag is cleared first in the Finally so later calls can run even if the cleanup
            ' steps after it throw.
            Interlocked.Exchange(_updateGrabMartMenuItemModifierRunning, 0)
            If lSQLConnection IsNot Nothing Then lSQLConnection.Close()
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100
            DoAddLog($"Process Completed")
            Application.DoEvents()
        End Try

        ' For this method the returned text contains only exception details; rows where the API
        ' returned False leave no entry.
        Return logNoties.ToString()
    End Function

End Class

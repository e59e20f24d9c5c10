' Sends pending GrabFood menu item and modifier prices and availability from the database to the
' GrabFood API, and refreshes OAuth2 access tokens for stores chosen by a stored procedure. Each
' of the three processes claims its own Interlocked flag, so a second call made while one is
' running returns at once. Each run opens one SQL connection that it uses for every query and
' write. It then walks the stores and their rows, advancing pbarMaster and calling
' Application.DoEvents so the UI keeps repainting. A failure on one row is logged and the loop
' continues, while a failure outside the row loop ends the whole run.
Imports System.Threading
Imports CsvHelper
Imports Newtonsoft
Imports System.Net.Http.Headers
Imports SmartEInvoiceRestClient.booster
Imports System.Text
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports DevExpress.XtraEditors
Imports DevExpress.Utils
Imports DevExpress.XtraBars

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Returns a text report of warnings and errors, which is empty when every item succeeded or
    ''' when the call was skipped because a run was already in progress.
    ''' </summary>
    Public Async Function DoProcess_Update_GrabFood_Menu_Item() As Task(Of String)

        ' --- Concurrency guard ---
        ' Skip if already running to prevent duplicate concurrent execution.
        If Interlocked.CompareExchange(_updateGrabFoodMenuItemRunning, 1, 0) <> 0 Then
            DoAddLog("UPDATE_GRABFOOD_MENU_ITEM is already running. Re-entrant call skipped.")
            ' The Try block has not started yet, so the Finally is skipped and the flag stays set,
            ' which is correct because the flag belongs to the run already in progress.
            Return String.Empty
        End If
        Dim sbTenant As New StringBuilder
        Dim DBConnection As SqlClient.SqlConnection = Nothing
        Try
            ' The connection is created inside the Try so the Finally can close it, and the
            ' Nothing check there covers a failure in the constructor or in Open.
            DBConnection = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
            DBConnection.Open()

            ' --- Resolve all active GrabFood stores ---
            Dim dtStores As New DataTable
            ' SELECT * is used because later steps read IsSandBox, GrabFoodAPIUrl and AccessToken
            ' by column name, and stores that have no token are left out here instead of failing
            ' later.
            Using da As New SqlClient.SqlDataAdapter(
            "SELECT * FROM AcGrabFoodStore2 WHERE IsActive='Y' AND AcGrabFoodStoreID IS NOT NULL AND AccessToken IS NOT NULL",
            DBConnection)
                da.Fill(dtStores)
            End Using

            If dtStores.Rows.Count = 0 Then
                sbTenant.AppendLine("No active GrabFood store with an access token.")
                ' Returning early still runs the Finally, which releases the flag, closes the
                ' connection and sets the progress bar to full.
                Return sbTenant.ToString
            End If

            For Each rowStore As DataRow In dtStores.Rows

                Dim AcGrabFoodStoreID As String = rowStore!AcGrabFoodStoreID.ToString
                ' Only an exact "Y" selects sandbox mode; a DBNull value (whose ToString is empty)
                ' or any other text means production.
                Dim isSandBox As Boolean = rowStore!IsSandBox.ToString = "Y"

                ' A new API manager is built for each store, so every request uses that store's
                ' own URL and access token.
                Dim grabFoodAPI As New SmartGrabFoodAPI.SmartGrabFoodManager(
                rowStore!GrabFoodAPIUrl.ToString, rowStore!AccessToken.ToString, isSandBox)

                ' --- Fetch pending items to update for this store ---
                Dim dtItems As New DataTable
                Using da As New SqlClient.SqlDataAdapter(
                "EXEC dbo.pfGetAcGrabFoodItemToUpdate @AcGrabFoodStoreID", DBConnection)
                    da.SelectCommand.CommandTimeout = 300
                    da.SelectCommand.Parameters.AddWithValue("@AcGrabFoodStoreID", AcGrabFoodStoreID)
                    da.Fill(dtItems)
                End Using

                DoAddLog($"GrabFood store {AcGrabFoodStoreID}: {dtItems.Rows.Count} item(s) to update")
                ' Math.Max keeps the maximum at 1 or more: a store with 0 items gets Maximum 1 and
                ' Position 0. The bar restarts for each store.
                pbarMaster.Properties.Maximum = Math.Max(dtItems.Rows.Count, 1)
                pbarMaster.Position = 0

                ' Collects only the rows the API confirmed, so unconfirmed or failed rows are left
                ' out of the sync stamp.
                Dim updatedRows As New List(Of DataRow)

                For Each rowItem As DataRow In dtItems.Rows
                    Try
                        Dim params As New SmartGrabFoodAPI.POCO.UpdateMenuItemParam With {
                        .Id = rowItem!AcGrabFoodItemID.ToString,
                        .Price = Convert.ToInt32(rowItem!GrabFoodItemPrice)
                    }
                        ' Any status other than exactly "AVAILABLE", including lowercase text or
                        ' an empty value, is sent as HIDDEN.
                        params.AvailableStatus = If(rowItem!AvailableStatus.ToString = "AVAILABLE",
                        SmartGrabFoodAPI.POCO.ItemAvailabilityStatus.AVAILABLE,
                        SmartGrabFoodAPI.POCO.ItemAvailabilityStatus.HIDDEN)

                        Dim updated As Boolean = Await grabFoodAPI.UpdateMenuItem(rowItem!MerchantID.ToString, params)

                        ' A False result is not an exception, so it is reported as a warning here,
                        ' and the row is not added to updatedRows.
                        If Not updated Then
                            Dim warnMsg As String = $"UpdateMenuItem returned false for item {params.Id} (merchant {rowItem!MerchantID.ToString})"
                            sbTenant.AppendLine(warnMsg)
                            DoAddLog(warnMsg)
                        End If

                        ' Mark for last-sync update only when the API confirmed success.
                        If updated Then updatedRows.Add(rowItem)

                    Catch exItem As Exception
                        ' The row is reported and skipped, and the loop moves on to the next item,
                        ' so one bad item does not stop the rest of the store.
                        Dim errMsg As String = $"Failed to update item {rowItem!AcGrabFoodItemID.ToString}: {exItem.Message}"
                        errMsg &= vbCrLf & DescribeGrabFailure(exItem)
                        sbTenant.AppendLine(errMsg)
                        DoAddLog(errMsg)
                    End Try

                    ' The bar advances after each item whether it succeeded or failed, so it
                    ' reaches Maximum for the store.
                    pbarMaster.Position += 1
                    Application.DoEvents()
                Next

                ' --- Stamp LastSyncQuantity only for items successfully updated ---
                If updatedRows.Count > 0 Then
                    ' The stamp runs once per store after all its items, on the same open
                    ' connection. If it throws, the outer Catch ends the run and any stores not
                    ' yet processed are skipped.
                    UpdateLastSyncQuantityGrabFood(DBConnection, updatedRows)
                End If

            Next

        Catch ex As Exception
            ' Reaching this point stops processing of all remaining stores; the report keeps the
            ' per-item messages already gathered.
            sbTenant.AppendLine("Unable to update GrabFood menu items. Message: " & ex.Message)
            sbTenant.AppendLine(DescribeGrabFailure(ex))
        Finally
            ' Always release the guard so future timer ticks can process normally.
            Interlocked.Exchange(_updateGrabFoodMenuItemRunning, 0)
            If DBConnection IsNot Nothing Then
                DBConnection.Close()
            End If
            ' The bar is set to full whatever the outcome, which overwrites the per-store
            ' progress.
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100
            DoAddLog("Process Completed")
            Application.DoEvents()
        End Try
        Return sbTenant.ToString
    End Function

    ''' <summary>
    ''' Follows the same store-then-row flow as the item update, but with its own flag, so an item
    ''' run and a modifier run can happen at the same time. Nothing is written back to the database
    ''' after a modifier update succeeds.
    ''' </summary>
    Public Async Function DoProcess_Update_GrabFood_Menu_Item_Modifier() As Task(Of String)

        ' --- Concurrency guard ---
        If Interlocked.CompareExchange(_updateGrabFoodMenuItemModifierRunning, 1, 0) <> 0 Then
            DoAddLog("UPDATE_GRABFOOD_MENU_ITEM_MODIFIER is already running. Re-entrant call skipped.")
            Return String.Empty
        End If
        Dim sbTenant As New StringBuilder
        Dim DBConnection As SqlClient.SqlConnection = Nothing
        Try
            DBConnection = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
            DBConnection.Open()

            ' --- Resolve all active GrabFood stores ---
            Dim dtStores As New DataTable
            Using da As New SqlClient.SqlDataAdapter(
            "SELECT * FROM AcGrabFoodStore2 WHERE IsActive='Y' AND AcGrabFoodStoreID IS NOT NULL AND AccessToken IS NOT NULL",
            DBConnection)
                da.Fill(dtStores)
            End Using

            If dtStores.Rows.Count = 0 Then
                sbTenant.AppendLine("No active GrabFood store with an access token.")
                Return sbTenant.ToString
            End If

            For Each rowStore As DataRow In dtStores.Rows

                Dim AcGrabFoodStoreID As String = rowStore!AcGrabFoodStoreID.ToString
                ' As with items, only an exact "Y" selects the sandbox endpoint.
                Dim isSandBox As Boolean = rowStore!IsSandBox.ToString = "Y"

                Dim grabFoodAPI As New SmartGrabFoodAPI.SmartGrabFoodManager(
                rowStore!GrabFoodAPIUrl.ToString, rowStore!AccessToken.ToString, isSandBox)

                ' --- Fetch pending modifiers to update for this store ---
                Dim dtModifiers As New DataTable
                Using da As New SqlClient.SqlDataAdapter(
                "EXEC dbo.pfGetAcGrabFoodModifierItemToUpdate @AcGrabFoodStoreID", DBConnection)
                    da.SelectCommand.CommandTimeout = 300
                    da.SelectCommand.Parameters.AddWithValue("@AcGrabFoodStoreID", AcGrabFoodStoreID)
                    da.Fill(dtModifiers)
                End Using

                DoAddLog($"GrabFood store {AcGrabFoodStoreID}: {dtModifiers.Rows.Count} modifier(s) to update")
                ' The same Math.Max guard keeps a store with no modifiers from getting a progress
                ' maximum of zero.
                pbarMaster.Properties.Maximum = Math.Max(dtModifiers.Rows.Count, 1)
                pbarMaster.Position = 0

                For Each rowItem As DataRow In dtModifiers.Rows
                    Try
                        ' IsFree is always sent as False, and a DBNull ModifierItemPrice throws
                        ' and is caught for this row only.
                        Dim params As New SmartGrabFoodAPI.POCO.UpdateMenuModifierParam With {
                        .Id = rowItem!AcGrabFoodModifierItemID.ToString,
                        .Name = rowItem!AcGrabFoodModifierItemName.ToString,
                        .Price = Convert.ToInt32(rowItem!ModifierItemPrice),
                        .IsFree = False
                    }
                        params.AvailableStatus = If(rowItem!AvailableStatus.ToString = "AVAILABLE",
                        SmartGrabFoodAPI.POCO.ItemAvailabilityStatus.AVAILABLE,
                        SmartGrabFoodAPI.POCO.ItemAvailabilityStatus.HIDDEN)

                        Dim updated As Boolean = Await grabFoodAPI.UpdateMenuModifier(rowItem!MerchantID.ToString, params)

                        ' A False result is reported as a warning, and the loop carries on with
                        ' the next modifier.
                        If Not updated Then
                            Dim warnMsg As String = $"UpdateMenuModifier returned false for modifier {params.Id} (merchant {rowItem!MerchantID.ToString})"
                            sbTenant.AppendLine(warnMsg)
                            DoAddLog(warnMsg)
                        End If

                    Catch exItem As Exception
                        ' The error text uses the modifier ID from the row, because params may
                        ' never have been built if the exception happened while building it.
                        Dim errMsg As String = $"Failed to update modifier {rowItem!AcGrabFoodModifierItemID.ToString}: {exItem.Message}"
                        errMsg &= vbCrLf & DescribeGrabFailure(exItem)
                        sbTenant.AppendLine(errMsg)
                        DoAddLog(errMsg)
                    End Try

                    pbarMaster.Position += 1
                    Application.DoEvents()
                Next

            Next

        Catch ex As Exception
            sbTenant.AppendLine("Unable to update GrabFood menu modifiers. Message: " & ex.Message)
            sbTenant.AppendLine(DescribeGrabFailure(ex))
        Finally
            ' Always release the guard regardless of outcome.
            Interlocked.Exchange(_updateGrabFoodMenuItemModifierRunning, 0)
            If DBConnection IsNot Nothing Then
                DBConnection.Close()
            End If
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100
            DoAddLog("Process Completed")
            Application.DoEvents()
        End Try
        Return sbTenant.ToString
    End Function

    ''' <summary>
    ''' Returns True when the list of stores was loaded and walked, even if some of the single
    ''' refreshes failed. It returns False when the call is skipped because a run is in progress, or
    ''' when the query or connection fails.
    ''' </summary>
    Public Async Function DoProcess_GRABFOOD_REFRESH_TOKEN() As Task(Of Boolean)
        If Interlocked.CompareExchange(_grabFoodRefreshTokenRunning, 1, 0) <> 0 Then
            DoAddLog("GRABFOOD_REFRESH_TOKEN is already running. Re-entrant call skipped.")
            Return False
        End If
        Dim result As Boolean = False
        Dim DBConnection As SqlClient.SqlConnection = Nothing
        Dim rowCount As Integer = 0
        Dim cntr As Integer = 0
        Dim sbTenant As New StringBuilder
        Try
            DBConnection = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
            DBConnection.Open()

            Dim dt As New DataTable
            ' The stored procedure decides which stores need a new token; this code refreshes
            ' every row it returns.
            Using da As New SqlClient.SqlDataAdapter("EXEC dbo.pfGetAcGrabFoodStore2AboutToExpired", DBConnection)
                da.SelectCommand.CommandTimeout = 300
                da.Fill(dt)
                Application.DoEvents()
            End Using

            rowCount = dt.Rows.Count
            ' There is no Math.Max guard here, so when no rows come back the Maximum is 0 until
            ' the Finally sets it to 100.
            pbarMaster.Properties.Maximum = rowCount
            pbarMaster.Position = 0

            If dt.Rows.Count > 0 Then
                cntr = 0

                For Each row As DataRow In dt.Rows
                    Try
                        cntr += 1
                        Dim sandboxVal As Boolean = row!IsSandBox.ToString = "Y"
                        ' The manager is built without an access token, because a new token is
                        ' requested with the store's client ID and secret.
                        Dim smartToken = Await New SmartGrabFoodAPI.SmartGrabFoodManager(row!GrabFoodAPIUrl.ToString, sandboxVal).GetOAuth2Token(row!GrabFoodClientID.ToString, row!GrabFoodClientSecret.ToString)
                        Dim t As SmartGrabFoodAPI.POCO.GetOAuth2TokenResponse = smartToken
                        ' Both the generation date and the expiry date are based on this one Now
                        ' value, so they stay consistent with each other.
                        Dim todayDate As DateTime = Now

                        ' When no token comes back, nothing is written or logged and the bar does
                        ' not advance for this row.
                        If t IsNot Nothing Then
                            Using comm As New SqlClient.SqlCommand("pfAcGrabFoodStore2RefreshToken", DBConnection)
                                comm.CommandType = CommandType.StoredProcedure
                                comm.CommandTimeout = 300 '5 minutes
                                comm.Parameters.AddWithValue("AcGrabFoodStoreID", row!AcGrabFoodStoreID)
                                comm.Parameters.AddWithValue("AcCompanyID", row!AcCompanyID)
                                comm.Parameters.AddWithValue("AccessToken", t.access_token)
                                comm.Parameters.AddWithValue("AccessTokenExpiredIn", t.expires_in)
                                comm.Parameters.AddWithValue("AccessTokenLastGeneratedDate", Convert.ToDateTime(todayDate))
                                ' The expiry is the generation time plus expires_in seconds, so an
                                ' expires_in of 3600 gives an expiry one hour after the generation
                                ' time.
                                comm.Parameters.AddWithValue("AccessTokenExpiryDate", Convert.ToDateTime(todayDate.AddSeconds(t.expires_in)))
                                comm.ExecuteNonQuery()
                            End Using
                            DoAddLog(String.Format("Refresh token successfully: {0} [{1} / {2}]...", row!AcGrabFoodStoreID.ToString, cntr.ToString, rowCount.ToString))
                            pbarMaster.Position += 1
                            Application.DoEvents()
                        End If
                    Catch ex As Exception
                        Dim errMsg As String = String.Format("Failed to refresh token for store {0}: {1}", row!AcGrabFoodStoreID.ToString, ex.Message)
                        errMsg &= vbCrLf & DescribeGrabFailure(ex)
                        ' Per-store failures go to the shared SyncErrorLog as well, because this
                        ' method returns only a Boolean and not the text report.
                        SyncErrorLog.AppendLine(errMsg)
                        sbTenant.AppendLine(errMsg)
                        DoAddLog(errMsg)
                    End Try
                Next
            Else
                DoAddLog(String.Format("No token to refresh"))
                Application.DoEvents()
            End If

            ' Set only after the loop ends, so single-store failures caught inside the loop do not
            ' change the True result.
            result = True

        Catch ex As Exception
            result = False
            sbTenant.AppendLine(String.Format("Unable to refresh token."))
            sbTenant.AppendLine("Message: " & ex.Message)
            sbTenant.AppendLine(DescribeGrabFailure(ex))
            sbTenant.AppendLine("Source: " & ex.Source)
            sbTenant.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString, ""))
            ' After an outer failure, the whole report, including any per-store messages gathered
            ' earlier, is appended to SyncErrorLog.
            SyncErrorLog.AppendLine(sbTenant.ToString)
        Finally
            ' The flag is released in the Finally so that later calls can run again after an
            ' exception.
            Interlocked.Exchange(_grabFoodRefreshTokenRunning, 0)
            If DBConnection IsNot Nothing Then
                DBConnection.Close()
            End If
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100
            DoAddLog(String.Format("Process Completed"))
            Application.DoEvents()
        End Try
        Return result
    End Function
End Class

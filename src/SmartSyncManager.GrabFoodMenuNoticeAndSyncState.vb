' Two async batch routines push GrabFood menu work and record the outcome in a menu sync-state
' table through the stored procedure pfAcGrabFoodMenuSyncStateInsert. The first reads active
' stores, asks a stored procedure which merchants have menus to announce, pings Grab for each one
' and writes a SUCCESS or FAILED row. The second reads active store and location pairs that have
' an access token, asks Grab to trace each merchant's menu sync and stores the returned code,
' times and errors. Each routine guards itself with its own Interlocked flag, opens one connection
' for its whole run, drives pbarMaster, and collects failures into SyncErrorLog.
Imports System.Data.SqlClient
Imports System.Threading
Imports SmartGrabFoodAPI
Imports SmartGrabFoodAPI.POCO

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Returns True only when the run finishes with no failure text collected; any failed notice,
    ''' failed state insert or outer exception makes it False.
    ''' </summary>
    Public Async Function DoProcess_NOTICE_GRABFOOD_NEW_MENU_GET_FROM_DYNAMOD() As Task(Of Boolean)
        'NOTICE GRABS THAT A NEW MENU HAS BEEN CREATED
        If Interlocked.CompareExchange(_noticeGrabFoodNewMenuRunning, 1, 0) <> 0 Then
            Me.DoAddLog("NOTICE_GRABFOOD_NEW_MENU is already running. Re-entrant call skipped.")
            Return False
        End If

        Dim vRes As Boolean
        vRes = False

        Dim vSQLConnection As SqlConnection = Nothing
        Dim vDtStores As DataTable
        Dim vDtFoods As DataTable
        Dim vDrStore As DataRow

        Dim vStoreCount As Integer = 0
        Dim vFoodCount As Integer = 0
        Dim vStringBuilder As New System.Text.StringBuilder
        Try
            ' One open connection serves the store query, every per-store procedure call and every
            ' state insert. It is closed in Finally.
            vSQLConnection = New SqlConnection(FAcDBConnection.DBConnectionString)
            vSQLConnection.Open()

            vDtStores = New DataTable
            ' Rows with a null AcGrabFoodStoreID are excluded because that value is the
            ' procedure's only parameter below.
            Using vSQLDataAdapter = New SqlDataAdapter("SELECT * FROM AcGrabFoodStore2 WHERE IsActive = 'Y' AND AcGrabFoodStoreID IS NOT NULL", vSQLConnection)
                vSQLDataAdapter.SelectCommand.CommandTimeout = 600 ' 10 mins timeout
                vSQLDataAdapter.Fill(vDtStores)
                Application.DoEvents()
            End Using

            For Each vDrStore In vDtStores.Rows
                vDtFoods = New DataTable
                Using vSQLDataAdapter = New SqlDataAdapter("dbo.pfGetGrabFoodMenuForNotificationByAcGrabFoodStoreID", vSQLConnection)
                    vSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    vSQLDataAdapter.SelectCommand.CommandTimeout = 600   'Use long timeout because at times, there is too many menus which takes long time
                    vSQLDataAdapter.SelectCommand.Parameters.AddWithValue("@AcGrabFoodStoreID", vDrStore("AcGrabFoodStoreID"))
                    vSQLDataAdapter.Fill(vDtFoods)
                End Using
                ' The progress bar is reset for each store, so it shows progress within the
                ' current store only.
                vFoodCount = vDtFoods.Rows.Count
                Me.pbarMaster.Properties.Maximum = vFoodCount
                Me.pbarMaster.Position = 0
                If vDtFoods.Rows.Count > 0 Then
                    ' vStoreCount counts menu rows within the current store and restarts at 0 per
                    ' store. With 3 rows the log shows [1 / 3], [2 / 3], [3 / 3].
                    vStoreCount = 0
                    For Each vDrFood As DataRow In vDtFoods.Rows
                        vStoreCount += 1
                        Try
                            Dim vIsSandBox As Boolean = False
                            ' A null IsSandBox, or any value other than Y in any case, leaves the
                            ' manager on the non-sandbox setting.
                            If Not IsDBNull(vDrStore("IsSandBox")) AndAlso vDrStore("IsSandBox").ToString.ToUpper = "Y" Then vIsSandBox = True
                            ' A new manager is built for every menu row from the store's URL and
                            ' token.
                            Dim vGrabFoodManager As SmartGrabFoodManager = New SmartGrabFoodManager(vDrStore("GrabFoodAPIUrl").ToString(), vDrStore("AccessToken").ToString(), vIsSandBox)
                            ' The GrabFoodStoreID column returned by the procedure serves as the
                            ' merchant ID for both the Grab call and the state row.
                            Dim vPreviousGrabFoodMerchantID As String = vDrFood("GrabFoodStoreID").ToString()
                            ' Ping Grab for a merchant menu update asynchronously
                            Dim vSuccess As Boolean = Await vGrabFoodManager.UpdateGrabFoodMenuNotification(vPreviousGrabFoodMerchantID)
                            ' The time is taken after the Grab call returns, and this single value
                            ' fills all five date parameters of the insert.
                            Dim vSyncCreatedTime As DateTime = Now
                            If vSuccess Then
                                Me.DoAddLog(String.Format("Menu update successfully notified to Grab: {0} [{1} / {2}]...", vPreviousGrabFoodMerchantID, vStoreCount.ToString(), vFoodCount.ToString()))
                            Else
                                ' Setting vRes here has no lasting effect because it is recomputed
                                ' after the loop. The appended line is what makes the final result
                                ' False.
                                vRes = False
                                vStringBuilder.AppendLine(String.Format("Fail to notice Grab for merchant {0}", vPreviousGrabFoodMerchantID))
                                Me.DoAddLog(String.Format("Failed to notice Grab: {0}...", vPreviousGrabFoodMerchantID))
                            End If

                            ' The bar advances whether the notice succeeded or not.
                            Me.pbarMaster.Position += 1
                            Application.DoEvents()

                            ' The inner Try keeps a failed insert from being reported as a failed
                            ' notice and lets the loop carry on to the next menu row.
                            Try
                                Using vSQLCommand = New SqlCommand("pfAcGrabFoodMenuSyncStateInsert", vSQLConnection) With
                                                    {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 60}
                                    ' A fresh GUID is generated for every row written.
                                    vSQLCommand.Parameters.AddWithValue("@AcGrabFoodMenuSyncStateID", Guid.NewGuid().ToString())
                                    vSQLCommand.Parameters.AddWithValue("@MerchantID", vPreviousGrabFoodMerchantID)
                                    vSQLCommand.Parameters.AddWithValue("@PartnerMerchantID", DBNull.Value)
                                    vSQLCommand.Parameters.AddWithValue("@SyncCreatedTime", vSyncCreatedTime)
                                    vSQLCommand.Parameters.AddWithValue("@UpdatedAt", vSyncCreatedTime)
                                    ' Only the outcome of the notice call is stored here, and
                                    ' Error is always null. Exception details go to the error text
                                    ' instead.
                                    vSQLCommand.Parameters.AddWithValue("@Status", If(vSuccess, "SUCCESS", "FAILED"))
                                    vSQLCommand.Parameters.AddWithValue("@Error", DBNull.Value)
                                    vSQLCommand.Parameters.AddWithValue("@CreateBy", "PROCESS MANAGER")
                                    vSQLCommand.Parameters.AddWithValue("@CreateDate", vSyncCreatedTime)
                                    vSQLCommand.Parameters.AddWithValue("@EditBy", "PROCESS MANAGER")
                                    vSQLCommand.Parameters.AddWithValue("@EditDate", vSyncCreatedTime)
                                    vSQLCommand.Parameters.AddWithValue("@Stamp", 0)
                                    vSQLCommand.ExecuteNonQuery()
                                End Using
                            Catch exSync As Exception
                                vRes = False
                                vStringBuilder.AppendLine(String.Format("Fail to record menu sync state for {0}", vPreviousGrabFoodMerchantID))
                                vStringBuilder.AppendLine("Message: " & exSync.Message)
                                vStringBuilder.AppendLine(DescribeGrabFailure(exSync))
                            End Try
                        Catch ex As Exception
                            vRes = False
                            vStringBuilder.AppendLine(String.Format("Fail to notice grab for merchant {0}", vDrFood("GrabFoodStoreID").ToString()))
                            vStringBuilder.AppendLine("Message: " & ex.Message)
                            vStringBuilder.AppendLine(DescribeGrabFailure(ex))
                            vStringBuilder.AppendLine("Source: " & ex.Source)
                            vStringBuilder.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
                        End Try
                    Next
                Else
                    Me.DoAddLog(String.Format("No menu change to notify for store {0}.", vDrStore("AcGrabFoodStoreID").ToString()))
                End If
            Next

            ' The result is True exactly when nothing was appended. For example, 5 merchants with
            ' 1 failed notice give one line, so the result is False.
            vRes = vStringBuilder.Length = 0
        Catch ex As Exception
            vRes = False
            vStringBuilder.AppendLine(String.Format("Unable to notice GrabFood."))
            vStringBuilder.AppendLine("Message: " & ex.Message)
            vStringBuilder.AppendLine(DescribeGrabFailure(ex))
            vStringBuilder.AppendLine("Source: " & ex.Source)
            vStringBuilder.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
        Finally
            ' The flag is released in Finally, so an exception cannot block later runs.
            Interlocked.Exchange(_noticeGrabFoodNewMenuRunning, 0)
            If vSQLConnection IsNot Nothing Then
                vSQLConnection.Close()
            End If

            ' The bar is forced to full whatever the outcome.
            Me.pbarMaster.Properties.Maximum = 100
            Me.pbarMaster.Position = 100
            Me.DoAddLog("Process Completed")
            Application.DoEvents()
        End Try

        ' Collected errors are copied to SyncErrorLog only after cleanup, as one block per run.
        If vStringBuilder.Length > 0 Then
            Me.SyncErrorLog.AppendLine(vStringBuilder.ToString())
        End If

        Return vRes
    End Function

    ''' <summary>
    ''' Returns True once the loop has run, even if some merchants failed. Only a failure outside
    ''' the per-merchant Try returns False.
    ''' </summary>
    Public Async Function DoProcess_GRABFOOD_MENU_SYNC_STATE() As Task(Of Boolean)
        If Interlocked.CompareExchange(_grabFoodMenuSyncStateRunning, 1, 0) <> 0 Then
            Me.DoAddLog("GRABFOOD_MENU_SYNC_STATE is already running. Re-entrant call skipped.")
            Return False
        End If

        Dim vRes As Boolean = False
        Dim vSQLConnection As SqlConnection = Nothing

        Try
            vSQLConnection = New SqlConnection(FAcDBConnection.DBConnectionString)
            vSQLConnection.Open()

            Dim vDtStores As New DataTable
            ' The join yields one row per distinct store and location merchant, so a store with
            ' several active locations is traced once per location. Stores without an access token
            ' are skipped.
            Using vSQLDataAdapter = New SqlDataAdapter("SELECT DISTINCT s.AcGrabFoodStoreID, s.GrabFoodAPIUrl, s.AccessToken, s.IsSandBox, " &
                                                      "       l.GrabFoodStoreID AS MerchantID " &
                                                      "FROM AcGrabFoodStore2 s " &
                                                      "JOIN AcGrabFoodStore2LocationAs l ON l.AcGrabFoodStoreID = s.AcGrabFoodStoreID " &
                                                      "WHERE s.IsActive = 'Y' AND l.IsActive = 'Y' AND l.GrabFoodStoreID IS NOT NULL " &
                                                      "  AND s.AccessToken IS NOT NULL", vSQLConnection)
                vSQLDataAdapter.SelectCommand.CommandTimeout = 300
                vSQLDataAdapter.Fill(vDtStores)
            End Using

            ' The bar's maximum is the number of merchant rows across all stores, not per store as
            ' in the notice routine.
            Me.pbarMaster.Properties.Maximum = vDtStores.Rows.Count
            Me.pbarMaster.Position = 0

            ' An empty result is only logged, and the run still returns True.
            If vDtStores.Rows.Count = 0 Then
                Me.DoAddLog("No active GrabFood merchant with an access token.")
            End If

            For Each vDrStore As DataRow In vDtStores.Rows
                Dim vMerchantID As String = vDrStore("MerchantID").ToString()
                Try
                    ' Unlike the notice routine, this comparison is case-sensitive. A null gives
                    ' an empty string, which means not sandbox.
                    Dim vIsSandBox As Boolean = vDrStore("IsSandBox").ToString() = "Y"
                    Dim vGrabFoodManager As New SmartGrabFoodManager(vDrStore("GrabFoodAPIUrl").ToString(), vDrStore("AccessToken").ToString(), vIsSandBox)

                    ' When the trace returns Nothing, no row is written and nothing is logged, but
                    ' the bar still advances.
                    Dim vTrace As TraceMenuSyncResponse = Await vGrabFoodManager.TraceMenuSync(vMerchantID)
                    If vTrace IsNot Nothing Then
                        Dim vCreated As DateTime
                        Dim vUpdated As DateTime
                        ' TryParse uses the current culture. A time that cannot be parsed is
                        ' stored as DBNull instead of throwing.
                        Dim vCreatedOk As Boolean = DateTime.TryParse(vTrace.CreatedTime, vCreated)
                        Dim vUpdatedOk As Boolean = DateTime.TryParse(vTrace.UpdatedTime, vUpdated)

                        Dim vErrors As String = Nothing
                        ' Errors are joined with "; ", so the errors a and b become "a; b". A null
                        ' or empty array stores DBNull.
                        If vTrace.Errors IsNot Nothing AndAlso vTrace.Errors.Length > 0 Then
                            vErrors = String.Join("; ", vTrace.Errors)
                        End If

                        Using vSQLCommand = New SqlCommand("pfAcGrabFoodMenuSyncStateInsert", vSQLConnection) With
                                            {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 300}
                            vSQLCommand.Parameters.AddWithValue("AcGrabFoodMenuSyncStateID", Guid.NewGuid().ToString())
                            vSQLCommand.Parameters.AddWithValue("MerchantID", vMerchantID)
                            vSQLCommand.Parameters.AddWithValue("PartnerMerchantID", DBNull.Value)
                            vSQLCommand.Parameters.AddWithValue("SyncCreatedTime", If(vCreatedOk, CType(vCreated, Object), DBNull.Value))
                            vSQLCommand.Parameters.AddWithValue("UpdatedAt", If(vUpdatedOk, CType(vUpdated, Object), DBNull.Value))
                            ' Status holds Grab's trace code rather than SUCCESS or FAILED, and an
                            ' empty code becomes DBNull.
                            vSQLCommand.Parameters.AddWithValue("Status", If(Not String.IsNullOrEmpty(vTrace.Code), CType(vTrace.Code, Object), DBNull.Value))
                            vSQLCommand.Parameters.AddWithValue("Error", If(vErrors IsNot Nothing, CType(vErrors, Object), DBNull.Value))
                            vSQLCommand.Parameters.AddWithValue("CreateBy", "PROCESS MANAGER")
                            vSQLCommand.Parameters.AddWithValue("CreateDate", Now())
                            ' Edit fields stay null here, while CreateDate uses the local time at
                            ' insert.
                            vSQLCommand.Parameters.AddWithValue("EditBy", DBNull.Value)
                            vSQLCommand.Parameters.AddWithValue("EditDate", DBNull.Value)
                            vSQLCommand.Parameters.AddWithValue("Stamp", 0)
                            vSQLCommand.ExecuteNonQuery()
                        End Using

                        Me.DoAddLog(String.Format("Menu sync state recorded for {0}: code={1} updated={2}", vMerchantID, vTrace.Code, vTrace.UpdatedTime))
                    End If
                Catch ex As Exception
                    Dim vMsg As String = String.Format("Failed to trace menu sync for merchant {0}: {1}", vMerchantID, ex.Message)
                    vMsg &= vbCrLf & DescribeGrabFailure(ex)
                    Me.SyncErrorLog.AppendLine(vMsg)
                    Me.DoAddLog(vMsg)
                End Try

                Me.pbarMaster.Position += 1
                Application.DoEvents()
            Next

            ' Reached after every row has been handled, regardless of how many merchants failed.
            vRes = True
        Catch ex As Exception
            vRes = False
            Me.SyncErrorLog.AppendLine("Unable to trace GrabFood menu sync. Message: " & ex.Message)
            Me.SyncErrorLog.AppendLine(DescribeGrabFailure(ex))
        Finally
            ' The flag is released in Finally so later calls are not skipped after an exception.
            Interlocked.Exchange(_grabFoodMenuSyncStateRunning, 0)
            If vSQLConnection IsNot Nothing Then vSQLConnection.Close()
            Me.pbarMaster.Properties.Maximum = 100
            Me.pbarMaster.Position = 100
            Me.DoAddLog("Process Completed")
            Application.DoEvents()
        End Try

        Return vRes
    End Function

End Class

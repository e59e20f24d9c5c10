' Refreshes GrabMart access tokens for stores that are close to expiry, and tells GrabMart about
' pending menu updates for each active store. Both async methods follow the same path. A re-entry
' flag is set with Interlocked and cleared in Finally. One SqlConnection serves every read and
' write. Store rows are loaded from the database, each row is sent to the GrabMart API through
' SmartGrabMartManager, and the results are written back through stored procedures. Failures on a
' single row are caught so the loop goes on, and both methods share the pbarMaster progress bar,
' the DoAddLog output and SyncErrorLog.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading
Imports Newtonsoft
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Atp.FileSystem
Imports Atp.Ftp
Imports FlexCel
Imports CsvHelper
Imports SmartAccLibrary.POCO
Imports SmartEInvoiceRestClient
Imports LazopSdk.Channel
Imports LazopSdk.Util
Imports LazopSdk.Domain
Imports System.Web
Imports LazopSdk
Imports SmartGrabMartAPI
Imports System.Data
Imports SmartGrabMartAPI.SmartGrabMartManager
Imports SmartGrabFoodAPI
Imports SmartGrabMartAPI.POCO

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Returns True once the loop finishes, even when some stores failed, because per-store errors
    ''' are only logged. It returns False on re-entry or when opening the connection or loading the
    ''' store list throws.
    ''' </summary>
    Public Async Function DoProcess_GRABMART_REFRESH_TOKEN() As Task(Of Boolean)
        ' CompareExchange sets the flag to 1 only when it is 0. A non-zero result means an earlier
        ' call is still awaiting. This return happens before the Try, so it never clears the flag
        ' owned by the running call.
        If Interlocked.CompareExchange(_grabMartRefreshTokenRunning, 1, 0) <> 0 Then
            DoAddLog("GRABMART_REFRESH_TOKEN is already running. Re-entrant call skipped.")
            Return False
        End If

        Dim result As Boolean = False
        Dim dtAcGrabMartStore2 As New DataTable
        Dim objCn As SqlConnection = Nothing

        Dim currentRowCount As Integer = 0
        Dim totalProcessCount As Integer = 0

        Dim sbSyncProcessLog As New StringBuilder

        Try
            objCn = New SqlConnection(FAcDBConnection.DBConnectionString)
            objCn.Open()

            dtAcGrabMartStore2 = New DataTable
            ' The stored procedure decides which stores are due. Each row it returns must carry
            ' IsSandBox, GrabMartAPIUrl, GrabMartClientID, GrabMartClientSecret, AcGrabMartStoreID
            ' and AcCompanyID, since the loop reads them all.
            Using cmd As New SqlDataAdapter($"EXEC dbo.pfGetAcGrabMartStore2AboutToExpired", objCn)
                cmd.SelectCommand.CommandTimeout = 300
                cmd.Fill(dtAcGrabMartStore2)
                Application.DoEvents()
            End Using

            totalProcessCount = dtAcGrabMartStore2.Rows.Count
            pbarMaster.Properties.Maximum = totalProcessCount
            pbarMaster.Position = 0

            If dtAcGrabMartStore2.Rows.Count <= 0 Then
                Me.DoAddLog($"No token to refresh")
                Application.DoEvents()
                ' The jump lands inside the Try, so an empty list still ends with result True.
                GoTo done
            End If

            currentRowCount = 0

            For Each rowGrabMartStore2 As DataRow In dtAcGrabMartStore2.Rows


                Dim refreshTokenResult As GetGrabMartAccessTokenResponse
                Dim generatedDateTime As Date

                currentRowCount += 1

                Dim isSandBox As Boolean = If(rowGrabMartStore2("IsSandBox") = "Y", True, False)
                ' A new manager is built per store because the API URL and the sandbox flag differ
                ' by row.
                Dim smartGrabMartManager As New SmartGrabMartManager(rowGrabMartStore2("GrabMartAPIUrl").ToString, isSandBox)

                Try

                    refreshTokenResult = Await smartGrabMartManager.GetGrabMartAccessToken(rowGrabMartStore2("GrabMartClientID").ToString, rowGrabMartStore2("GrabMartClientSecret").ToString)

                    ' The time is taken after the await returns, so the stored expiry counts from
                    ' when the response arrived, not from when the request was sent.
                    generatedDateTime = Now

                    ' When the call returns Nothing, nothing is written and the progress bar does
                    ' not advance. The Finally later forces the bar to 100 anyway.
                    If refreshTokenResult IsNot Nothing Then
                        Using cmd As New SqlCommand("pfAcGrabMartStore2RefreshToken", objCn)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandTimeout = 300
                            cmd.Parameters.AddWithValue("AcGrabMartStoreID", rowGrabMartStore2("AcGrabMartStoreID"))
                            cmd.Parameters.AddWithValue("AcCompanyID", rowGrabMartStore2("AcCompanyID"))
                            cmd.Parameters.AddWithValue("AccessToken", refreshTokenResult.access_token)
                            cmd.Parameters.AddWithValue("AccessTokenExpiredIn", refreshTokenResult.expires_in)
                            cmd.Parameters.AddWithValue("AccessTokenLastGeneratedDate", Convert.ToDateTime(generatedDateTime))
                            ' Expiry equals generation time plus expires_in seconds, so 10:00:00
                            ' with expires_in 3600 is stored as 11:00:00.
                            cmd.Parameters.AddWithValue("AccessTokenExpiryDate", Convert.ToDateTime(generatedDateTime.AddSeconds(refreshTokenResult.expires_in)))
                            cmd.ExecuteNonQuery()
                        End Using

                        Me.DoAddLog($"Refresh token successfully: {rowGrabMartStore2("AcGrabMartStoreID").ToString} [{currentRowCount.ToString} / {totalProcessCount.ToString}]...")

                        pbarMaster.Position += 1
                        Application.DoEvents()
                    End If
                Catch ex As Exception
                    ' A failure on one store is written to SyncErrorLog, the local buffer and the
                    ' UI log, and the loop goes on to the next store without changing result.
                    Dim errormessage As String = $"Failed to refresh token for store {rowGrabMartStore2("AcGrabMartStoreID").ToString}: {ex.Message}"
                    errormessage = errormessage & vbCrLf & SmartSyncManager.DescribeGrabFailure(ex)
                    SyncErrorLog.AppendLine(errormessage)
                    sbSyncProcessLog.AppendLine(errormessage)
                    Me.DoAddLog(errormessage)
                End Try

            Next

done:

            result = True

        Catch ex As Exception
            result = False

            sbSyncProcessLog.AppendLine($"Unable to refresh token.")
            sbSyncProcessLog.AppendLine("Message: " & ex.Message)
            sbSyncProcessLog.AppendLine(SmartSyncManager.DescribeGrabFailure(ex))
            sbSyncProcessLog.AppendLine("Source: " & ex.Source)
            sbSyncProcessLog.AppendLine("Target Site: " & If(ex.TargetSite Is Nothing, "", ex.TargetSite.ToString))

            SyncErrorLog.AppendLine(sbSyncProcessLog.ToString)

        Finally
            ' The flag is cleared whether the loop finished or threw, so the next scheduled run is
            ' not blocked.
            Interlocked.Exchange(_grabMartRefreshTokenRunning, 0)

            If objCn IsNot Nothing Then
                objCn.Close()
            End If

            ' The bar is forced to full on success, on the empty case and on failure alike.
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100

            Me.DoAddLog($"Process Completed")
            Application.DoEvents()

        End Try


        Return result
    End Function

    ''' <summary>
    ''' Loops over every active store, asks the database which menu notifications are pending, and
    ''' calls UpdateMenuNotification once per pending row. When the response carries a job ID, it
    ''' records a sync-state row. Unlike the token refresh, the result is True only when no failure
    ''' text was collected in sbSyncProcessLog.
    ''' </summary>
    Public Async Function DoProcess_NOTICE_GRABMART_NEW_MENU_GET_FROM_DYNAMOD() As Task(Of Boolean)
        If Interlocked.CompareExchange(_noticeGrabMartNewMenuRunning, 1, 0) <> 0 Then
            DoAddLog("NOTICE_GRABMART_NEW_MENU is already running. Re-entrant call skipped.")
            Return False
        End If

        Dim result As Boolean = False
        Dim dtAcGrabMartStore2 As New DataTable
        Dim objCn As SqlConnection = Nothing

        Dim currentRowCount As Integer = 0
        Dim totalProcessCount As Integer = 0

        Dim sbSyncProcessLog As New StringBuilder

        Try
            objCn = New SqlConnection(FAcDBConnection.DBConnectionString)
            objCn.Open()

            ' --- 1) Get list of GrabMart merchant (table: AcGrabMartStore2).
            dtAcGrabMartStore2 = New DataTable
            ' Each store row must supply IsSandBox, GrabMartAPIUrl, AccessToken and
            ' AcGrabMartStoreID. The AccessToken is used exactly as stored; this method never
            ' refreshes it.
            Using cmd As New SqlDataAdapter($"SELECT * FROM AcGrabMartStore2 WHERE IsActive = 'Y' AND AcGrabMartStoreID IS NOT NULL", objCn)
                cmd.Fill(dtAcGrabMartStore2)
                Application.DoEvents()
            End Using


            ' --- 2) Process each AcGrabMartStore2 (1) calling the stored procedure pfGetGrabMartMenuForNotificationByAcGrabMartStoreID
            '            passing the GrabMartStoreID to see if there is MenuItem not yet inform GrabMart, 
            '            (2) notify GrabMart of the menu update, (3) record the menu sync state.
            For Each rowGrabMartStore2 As DataRow In dtAcGrabMartStore2.Rows
                Dim dtMenuNoti As New DataTable

                ' --- STEP 2.1: Get list of MenuItemID waiting to notify GrabMart.
                Using cmd As New SqlDataAdapter($"dbo.pfGetGrabMartMenuForNotificationByAcGrabMartStoreID", objCn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.CommandTimeout = 600
                    cmd.SelectCommand.Parameters.AddWithValue("@AcGrabMartStoreID", rowGrabMartStore2("AcGrabMartStoreID"))
                    cmd.Fill(dtMenuNoti)
                End Using

                ' The bar and the counters are reset for every store, so "[n / total]" counts only
                ' the current store's pending items.
                totalProcessCount = dtMenuNoti.Rows.Count
                pbarMaster.Properties.Maximum = totalProcessCount
                pbarMaster.Position = 0

                If dtMenuNoti.Rows.Count <= 0 Then
                    Me.DoAddLog($"No new menus to notify { rowGrabMartStore2("AcGrabMartStoreID")}.")
                    Application.DoEvents()
                    ' A store with nothing pending is skipped and is not treated as an error.
                    Continue For
                End If

                ' --- STEP 2.2: Update Menu Item to GrabMart and insert AcGrabMartMenuSyncState.
                currentRowCount = 0
                For Each rowMenuNoti As DataRow In dtMenuNoti.Rows
                    currentRowCount += 1

                    Try
                        ' The manager is built inside the Try, so a bad URL or token only fails
                        ' this item rather than the whole run.
                        Dim isSandBox As Boolean = If(rowGrabMartStore2("IsSandBox") = "Y", True, False)
                        Dim smartGrabMartManager As New SmartGrabMartManager(rowGrabMartStore2("GrabMartAPIUrl").ToString, rowGrabMartStore2("AccessToken").ToString, isSandBox)

                        ' GrabMartStoreID comes from the pending row, not the store row. It is
                        ' both sent to GrabMart and recorded below as MerchantID.
                        Dim notificationStatus As System.Net.Http.HttpResponseMessage = Await smartGrabMartManager.UpdateMenuNotification(rowMenuNoti("GrabMartStoreID").ToString)

                        '--- Check result
                        If notificationStatus.StatusCode = Net.HttpStatusCode.Accepted Or notificationStatus.StatusCode = Net.HttpStatusCode.NoContent Or notificationStatus.StatusCode = Net.HttpStatusCode.OK Then

                            Me.DoAddLog($"Status : {notificationStatus.StatusCode}...")
                            Me.DoAddLog($"Menu update successfully notified to Grab: {rowMenuNoti("GrabMartStoreID").ToString} [{currentRowCount.ToString} / {totalProcessCount.ToString}]...")
                            pbarMaster.Position += 1
                            Application.DoEvents()
                        Else
                            Me.DoAddLog($"Failed to notice Grab: {rowMenuNoti("GrabMartStoreID").ToString}...{notificationStatus.RequestMessage}")
                            Me.DoAddLog($"Failed to notify Grab: {rowMenuNoti("GrabMartStoreID")}... " &
                                        $"Status: {notificationStatus.StatusCode} - {notificationStatus.ReasonPhrase}. ")
                            sbSyncProcessLog.AppendLine($"Failed to notify Grab: {rowMenuNoti("GrabMartStoreID")}... " &
                                        $"Status: {notificationStatus.StatusCode} - {notificationStatus.ReasonPhrase}. ")

                            pbarMaster.Position += 1
                            Application.DoEvents()
                        End If

                        Dim resultJobIDList As IEnumerable(Of String) = Nothing
                        Dim resultJobID As String = ""
                        Dim updatedAt As Date = Now
                        ' A sync-state row is written only when the response has an x-job-id
                        ' header, and this happens after either branch above. Its Status is always
                        ' "SUCCESS". With no header, nothing is recorded for the item.
                        If notificationStatus.Headers.TryGetValues("x-job-id", resultJobIDList) Then
                            ' FirstOrDefault gives Nothing when the header has no values, and the
                            ' If on the JobID parameter then sends DBNull.
                            resultJobID = resultJobIDList.FirstOrDefault()

                            'AcGrabMartMenuSyncStateID, RequestID, MerchantID, PartnerMerchantID, JobID, UpdatedAt, Status, Error, CreateBy, CreateDate, EditBy, EditDate, Stamp
                            Try
                                Using cmd As New SqlCommand($"pfAcGrabMartMenuSyncStateInsert", objCn)
                                    cmd.CommandType = CommandType.StoredProcedure
                                    cmd.CommandTimeout = 60
                                    cmd.Parameters.AddWithValue("@AcGrabMartMenuSyncStateID", Guid.NewGuid)
                                    cmd.Parameters.AddWithValue("@RequestID", DBNull.Value)
                                    ' If(value, DBNull.Value) substitutes DBNull only when the
                                    ' value is Nothing. A DBNull already in the DataRow is passed
                                    ' through unchanged.
                                    cmd.Parameters.AddWithValue("@MerchantID", If(rowMenuNoti("GrabMartStoreID"), DBNull.Value))
                                    cmd.Parameters.AddWithValue("@PartnerMerchantID", DBNull.Value)
                                    cmd.Parameters.AddWithValue("@JobID", If(resultJobID, DBNull.Value))
                                    cmd.Parameters.AddWithValue("@UpdatedAt", updatedAt)
                                    cmd.Parameters.AddWithValue("Status", "SUCCESS")
                                    cmd.Parameters.AddWithValue("@Error", DBNull.Value)
                                    cmd.Parameters.AddWithValue("@CreateBy", "PROCESS MANAGER")
                                    cmd.Parameters.AddWithValue("@CreateDate", updatedAt)
                                    cmd.Parameters.AddWithValue("@EditBy", "PROCESS MANAGER")
                                    cmd.Parameters.AddWithValue("@EditDate", updatedAt)
                                    cmd.Parameters.AddWithValue("@Stamp", 0)
                                    cmd.ExecuteNonQuery()
                                End Using
                            Catch cannotinsertex As Exception
                                result = False
                                sbSyncProcessLog.AppendLine($"Fail to update menu sync state")
                                sbSyncProcessLog.AppendLine("Message: " & cannotinsertex.Message)
                                sbSyncProcessLog.AppendLine(SmartSyncManager.DescribeGrabFailure(cannotinsertex))
                                sbSyncProcessLog.AppendLine("Source: " & cannotinsertex.Source)
                                sbSyncProcessLog.AppendLine("Target Site: " & If(cannotinsertex.TargetSite Is Nothing, "", cannotinsertex.TargetSite.ToString))
                            End Try


                        End If

                    Catch grabapiex As SmartGrabMartAPI.SmartGrabAPI_WebException
                        result = False
                        Dim failnoticeError As String = $"Fail to notice grab for merchant {rowMenuNoti("GrabMartStoreID").ToString}: {If(grabapiex.StatusCode.HasValue, CType(grabapiex.StatusCode.Value, Integer).ToString(), "no status")} {grabapiex.ReasonPhrase} - {grabapiex.Message}"
                        sbSyncProcessLog.AppendLine(failnoticeError)
                        Me.DoAddLog(failnoticeError)
                        pbarMaster.Position += 1
                        Application.DoEvents()
                    Catch ex As Exception
                        result = False
                        sbSyncProcessLog.AppendLine($"Fail to notice grab for merchant {rowMenuNoti("GrabMartStoreID").ToString}")
                        sbSyncProcessLog.AppendLine("Message: " & ex.Message)
                        sbSyncProcessLog.AppendLine(SmartSyncManager.DescribeGrabFailure(ex))
                        sbSyncProcessLog.AppendLine("Source: " & ex.Source)
                        sbSyncProcessLog.AppendLine("Target Site: " & If(ex.TargetSite Is Nothing, "", ex.TargetSite.ToString))
                    End Try

                Next

            Next

            ' Every result = False assignment inside the loop is overwritten here, so the buffer
            ' alone decides the outcome. For example, three stores where one item gets a 500
            ' response leave text in the buffer, and the method returns False.
            result = If(sbSyncProcessLog.Length = 0, True, False)

        Catch ex As Exception
            ' Reached when opening the connection, loading the store list, or a pending-item query
            ' throws. Remaining stores are then not processed.
            result = False

            sbSyncProcessLog.AppendLine($"Unable to notice GrabMart.")
            sbSyncProcessLog.AppendLine("Message: " & ex.Message)
            sbSyncProcessLog.AppendLine(SmartSyncManager.DescribeGrabFailure(ex))
            sbSyncProcessLog.AppendLine("Source: " & ex.Source)
            sbSyncProcessLog.AppendLine("Target Site: " & If(ex.TargetSite Is Nothing, "", ex.TargetSite.ToString))

        Finally
            Interlocked.Exchange(_noticeGrabMartNewMenuRunning, 0)

            If objCn IsNot Nothing Then
                objCn.Close()
            End If

            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100

            Me.DoAddLog($"Process Completed")
            Application.DoEvents()

        End Try

        ' The buffer is written to SyncErrorLog once, after the Finally. Per-item and outer
        ' failures from this method therefore arrive there as a single block.
        If sbSyncProcessLog.Length > 0 Then
            SyncErrorLog.AppendLine(sbSyncProcessLog.ToString)
        End If

        Return result
    End Function


End Class

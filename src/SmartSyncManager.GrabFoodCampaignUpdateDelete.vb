' Pushes locally stored GrabFood campaign changes to Grab: one routine sends updates and the other
' terminates campaigns. Both routines claim the shared _grabFoodCampaignRunning flag with
' Interlocked, so neither starts while the other is running, and both record their name in
' _grabFoodCampaignRunningTask for the skip message. Each routine opens one SQL connection and
' reads the active stores. For each store it asks pfGetAcGrabFoodCampaignMSyncToGrabFood for
' pending campaigns, calls the Grab API once per campaign, and records each success through
' DoUpdateInsertAcGrabFoodCampaignMSyncState. Failures are gathered into a returned text instead
' of being thrown, while the log and pbarMaster show progress.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Text
Imports System.Threading
Imports DevExpress.Spreadsheet
Imports DevExpress.Export
Imports SmartGrabFoodAPI.POCO
Imports SmartGrabFoodAPI

Partial Public Class SmartSyncManager
     

#Region "Grab - Campaign"


    ''' <summary>
    ''' Returns the collected failure text. An empty result means either that the run was skipped or
    ''' that nothing failed, so a caller cannot tell these two cases apart from the return value
    ''' alone.
    ''' </summary>
    Public Async Function DoProcess_UPDATE_GRABFOOD_CAMPAIGN_FROM_DYNAMOD() As Task(Of String)
        ' CompareExchange sets the flag to 1 only if it is 0 and returns the previous value, so a
        ' nonzero result means another campaign task already holds it.
        If Interlocked.CompareExchange(_grabFoodCampaignRunning, 1, 0) <> 0 Then
            DoAddLog(String.Format("UPDATE_GRABFOOD_CAMPAIGN skipped: {0} is still running. Grab does not allow concurrent campaign operations for the same merchant.", _grabFoodCampaignRunningTask))
            ' This return comes before the Try block, so the Finally block does not run and the
            ' flag owned by the running task stays set.
            Return String.Empty
        End If
        _grabFoodCampaignRunningTask = "UPDATE_GRABFOOD_CAMPAIGN"

        ' Starts as Nothing so the Finally block can test it before closing, in case the
        ' connection is never created.
        Dim cnProcess As SqlClient.SqlConnection = Nothing
        Dim totalProcess As Integer = 0
        Dim totalRecord As Integer = 0
        Dim sbDetail = New StringBuilder
        Try

            cnProcess = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
            cnProcess.Open()

            Dim grabHelper As New GrabFoodHelper()

            Dim da As SqlClient.SqlDataAdapter
            Dim dt As DataTable
            dt = New DataTable
            ' Only stores with IsActive = 'Y' and a non-null AcGrabFoodStoreID are processed. The
            ' same open connection serves every later query and every sync-state write.
            da = New SqlClient.SqlDataAdapter("SELECT * FROM AcGrabFoodStore2 WHERE IsActive = 'Y' AND AcGrabFoodStoreID IS NOT NULL", cnProcess)
            da.Fill(dt)
            ' Lets the form process pending messages between blocking database calls.
            Application.DoEvents()

            For Each dr1 As DataRow In dt.Rows

                Dim da2 As SqlClient.SqlDataAdapter
                Dim dt2 As DataTable
                dt2 = New DataTable
                ' Returns the campaigns of this store that wait for the given status. The
                ' 600-second timeout allows for a slow procedure.
                da2 = New SqlClient.SqlDataAdapter("pfGetAcGrabFoodCampaignMSyncToGrabFood", cnProcess)
                da2.SelectCommand.Parameters.AddWithValue("@Status", "UPDATE")
                da2.SelectCommand.Parameters.AddWithValue("@AcGrabFoodStoreID", dr1("AcGrabFoodStoreID").ToString)
                da2.SelectCommand.CommandType = CommandType.StoredProcedure
                da2.SelectCommand.CommandTimeout = 600
                da2.Fill(dt2)

                ' Counts are per store, so the progress bar restarts for each store. Example: a
                ' store with 3 pending campaigns gets Maximum 3; a store with none falls back to
                ' 100, which avoids a zero maximum.
                totalRecord = dt2.Rows.Count
                pbarMaster.Properties.Maximum = If(totalRecord > 0, totalRecord, 100)
                pbarMaster.Position = 0

                If dt2.Rows.Count > 0 Then


                    ' Reset per store so log entries read like [2 / 3] within the current store.
                    totalProcess = 0
                    For Each dr2 As DataRow In dt2.Rows
                        totalProcess += 1
                        ' Each campaign has its own Try block, so an exception for one campaign is
                        ' recorded and the loop moves on to the next.
                        Try

                            ' Convert.ToString turns DBNull into an empty string, so a missing ID
                            ' is caught by the check below instead of throwing.
                            Dim grabFoodCampaignID As String = Convert.ToString(dr2("GrabFoodCampaignID"))

                            If String.IsNullOrEmpty(grabFoodCampaignID) Then
                                sbDetail.AppendLine(String.Format("Campaign {0} has no GrabFoodCampaignID; cannot update.", dr2("AcGrabFoodCampaignMID").ToString))
                                ' Skipped campaigns do not advance the progress bar.
                                Continue For
                            End If

                            ' Sandbox mode is on only when the store's IsSandBox is exactly "Y";
                            ' any other value, including null, selects production.
                            Dim bolIsSandBox As Boolean = False
                            If dr1("IsSandBox").ToString = "Y" Then
                                bolIsSandBox = True
                            End If

                            ' The update payload is produced by the same builder used for
                            ' creation, from the campaign row and the shared connection.
                            Dim reqBody As CreateCampaignRequestBody = grabHelper.BuildCreateCampaignBody(dr2, cnProcess)

                            ' A new API manager is created per campaign with the store's URL,
                            ' access token and sandbox flag.
                            Dim grabFoodAPI As SmartGrabFoodManager = New SmartGrabFoodManager(dr1("GrabFoodAPIUrl").ToString, dr1("AccessToken").ToString, bolIsSandBox)

                            ' Awaiting here means campaigns are sent one at a time, in the order
                            ' the procedure returned them.
                            Dim bolIsUpdateCampaign As Boolean = Await grabFoodAPI.UpdateCampaign(grabFoodCampaignID, reqBody)

                            If bolIsUpdateCampaign Then

                                ' The local sync state is written only after Grab reports success.
                                ' If that write fails, the note is recorded, but the change on
                                ' Grab is not rolled back.
                                If Not DoUpdateInsertAcGrabFoodCampaignMSyncState(cnProcess, dr2("AcGrabFoodCampaignMID").ToString, dr1("AcGrabFoodStoreID").ToString, "UPDATE", grabFoodCampaignID, "Success update to GrabFood") Then
                                    sbDetail.AppendLine("Fail to update campaign sync state")
                                End If

                                DoAddLog(String.Format("Campaign successfully updated on Grab: {0}:{1} [{2} / {3}]...", dr2("AcGrabFoodCampaignMID").ToString, grabFoodCampaignID, totalProcess.ToString, totalRecord.ToString))
                                ' Only successful campaigns move the bar, so after failures or
                                ' skips it can stop short of its maximum.
                                pbarMaster.Position += 1
                                Application.DoEvents()
                            Else
                                sbDetail.AppendLine(String.Format("Fail to update campaign {0} on GrabFood.", dr2("AcGrabFoodCampaignMID").ToString))
                            End If

                        Catch ex As Exception
                            ' Gathers the exception message, the output of DescribeGrabFailure,
                            ' the source and the failing method into the returned text.
                            sbDetail.AppendLine("Message: " & ex.Message)
                            sbDetail.AppendLine(DescribeGrabFailure(ex))
                            sbDetail.AppendLine("Source: " & ex.Source)
                            sbDetail.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
                        End Try

                    Next

                Else

                    DoAddLog(String.Format("No GrabFood campaign to update for store {0}.", dr1("AcGrabFoodStoreID").ToString))
                    Application.DoEvents()

                End If

            Next

        Catch ex As Exception
            ' Reached when the connection, the store query or a per-store query fails. This ends
            ' processing for all remaining stores.
            sbDetail.AppendLine("Message: " & ex.Message)
            sbDetail.AppendLine(DescribeGrabFailure(ex))
            sbDetail.AppendLine("Source: " & ex.Source)
            sbDetail.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
        Finally
            ' Releasing the flag inside Finally ensures an exception cannot leave it set and block
            ' all later campaign runs.
            _grabFoodCampaignRunningTask = String.Empty
            Interlocked.Exchange(_grabFoodCampaignRunning, 0)

            If cnProcess IsNot Nothing Then cnProcess.Close()
            ' The bar is forced to full and "Process Completed" is logged whatever the outcome.
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100
            DoAddLog(String.Format("Process Completed"))
            Application.DoEvents()
        End Try
        Return sbDetail.ToString
    End Function

    ''' <summary>
    ''' Mirrors the update routine but terminates campaigns. It queries with status DELETE, sends
    ''' only the campaign ID and writes an empty sync message.
    ''' </summary>
    Public Async Function DoProcess_DELETE_GRABFOOD_CAMPAIGN_FROM_DYNAMOD() As Task(Of String)
        ' Shares the same flag as the update routine, so an update and a termination never
        ' overlap.
        If Interlocked.CompareExchange(_grabFoodCampaignRunning, 1, 0) <> 0 Then
            DoAddLog(String.Format("DELETE_GRABFOOD_CAMPAIGN skipped: {0} is still running. Grab does not allow concurrent campaign operations for the same merchant.", _grabFoodCampaignRunningTask))
            Return String.Empty
        End If
        ' Set only after the flag is won, so the name always belongs to the task that holds it.
        _grabFoodCampaignRunningTask = "DELETE_GRABFOOD_CAMPAIGN"

        Dim cnProcess As SqlClient.SqlConnection = Nothing
        Dim totalProcess As Integer = 0
        Dim totalRecord As Integer = 0
        Dim sbDetail = New StringBuilder

        Try

            cnProcess = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
            cnProcess.Open()

            Dim da As SqlClient.SqlDataAdapter
            Dim dt As DataTable
            dt = New DataTable
            da = New SqlClient.SqlDataAdapter("SELECT * FROM AcGrabFoodStore2 WHERE IsActive = 'Y' AND AcGrabFoodStoreID IS NOT NULL", cnProcess)
            da.Fill(dt)
            Application.DoEvents()

            For Each dr1 As DataRow In dt.Rows

                Dim da2 As SqlClient.SqlDataAdapter
                Dim dt2 As DataTable
                dt2 = New DataTable
                da2 = New SqlClient.SqlDataAdapter("pfGetAcGrabFoodCampaignMSyncToGrabFood", cnProcess)
                ' The DELETE status makes the procedure return the campaigns marked for
                ' termination instead of those waiting for an update.
                da2.SelectCommand.Parameters.AddWithValue("@Status", "DELETE")
                da2.SelectCommand.Parameters.AddWithValue("@AcGrabFoodStoreID", dr1("AcGrabFoodStoreID").ToString)
                da2.SelectCommand.CommandType = CommandType.StoredProcedure
                da2.SelectCommand.CommandTimeout = 600
                da2.Fill(dt2)

                totalRecord = dt2.Rows.Count
                pbarMaster.Properties.Maximum = If(totalRecord > 0, totalRecord, 100)
                pbarMaster.Position = 0

                If dt2.Rows.Count > 0 Then


                    totalProcess = 0
                    For Each dr2 As DataRow In dt2.Rows
                        totalProcess += 1
                        Try

                            Dim grabFoodCampaignID As String = Convert.ToString(dr2("GrabFoodCampaignID"))

                            ' Without a Grab ID there is nothing to terminate remotely, so the row
                            ' is reported and skipped.
                            If String.IsNullOrEmpty(grabFoodCampaignID) Then
                                sbDetail.AppendLine(String.Format("Campaign {0} has no GrabFoodCampaignID; cannot terminate.", dr2("AcGrabFoodCampaignMID").ToString))
                                Continue For
                            End If

                            Dim bolIsSandBox As Boolean = False
                            If dr1("IsSandBox").ToString = "Y" Then
                                bolIsSandBox = True
                            End If
                            Dim grabFoodAPI As SmartGrabFoodManager = New SmartGrabFoodManager(dr1("GrabFoodAPIUrl").ToString, dr1("AccessToken").ToString, bolIsSandBox)

                            ' Termination needs no request body, only the Grab campaign ID.
                            Dim bolIsDeleteCampaign As Boolean = Await grabFoodAPI.DeleteCampaign(grabFoodCampaignID)

                            If bolIsDeleteCampaign Then
                                ' Recorded with status DELETE and an empty message, unlike the
                                ' update path which stores a success text.
                                If Not DoUpdateInsertAcGrabFoodCampaignMSyncState(cnProcess, dr2("AcGrabFoodCampaignMID").ToString, dr1("AcGrabFoodStoreID").ToString, "DELETE", grabFoodCampaignID, "") Then
                                    sbDetail.AppendLine("Fail to update campaign sync state")
                                End If

                                DoAddLog(String.Format("Campaign successfully terminated on Grab: {0}:{1} [{2} / {3}]...", dr2("AcGrabFoodCampaignMID").ToString, grabFoodCampaignID, totalProcess.ToString, totalRecord.ToString))
                                pbarMaster.Position += 1
                                Application.DoEvents()
                            Else
                                ' A false result from Grab leaves the local sync state unchanged,
                                ' so the campaign is still pending.
                                sbDetail.AppendLine(String.Format("Fail to terminate campaign {0} on GrabFood.", dr2("AcGrabFoodCampaignMID").ToString))
                            End If

                        Catch ex As Exception
                            sbDetail.AppendLine("Message: " & ex.Message)
                            sbDetail.AppendLine(DescribeGrabFailure(ex))
                            sbDetail.AppendLine("Source: " & ex.Source)
                            sbDetail.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
                        End Try

                    Next
                Else

                    DoAddLog(String.Format("No GrabFood campaign to terminate for store {0}.", dr1("AcGrabFoodStoreID").ToString))
                    Application.DoEvents()

                End If
            Next

        Catch ex As Exception
            ' Ends processing for all remaining stores, as in the update routine.
            sbDetail.AppendLine("Message: " & ex.Message)
            sbDetail.AppendLine(DescribeGrabFailure(ex))
            sbDetail.AppendLine("Source: " & ex.Source)
            sbDetail.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
        Finally
            _grabFoodCampaignRunningTask = String.Empty
            ' Released last among the state changes, after the task name is cleared.
            Interlocked.Exchange(_grabFoodCampaignRunning, 0)

            If cnProcess IsNot Nothing Then cnProcess.Close()
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100
            DoAddLog(String.Format("Process Completed"))
            Application.DoEvents()
        End Try
        ' Holds only failure details; success messages go to the log instead.
        Return sbDetail.ToString
    End Function


#End Region

End Class

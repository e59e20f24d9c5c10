' Runs two batch syncs between the local database and Grab's API. One deletes GrabMart campaigns
' flagged for deletion, and the other creates GrabFood campaigns flagged as new. Both follow the
' same path: claim a per-method running flag with Interlocked, open one SqlConnection, load the
' active store rows, then for each store call a stored procedure for the pending campaigns and
' send them one by one. Each outcome is written back through a sync-state method on the same
' connection. Per-campaign failures are collected as text rather than thrown, so one bad campaign
' does not stop the rest, and that text is returned. Finally releases the flag, closes the
' connection and fills the progress bar.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading
Imports SmartGrabFoodAPI.POCO
Imports SmartGrabFoodIntegration

Partial Public Class SmartSyncManager

#Region " DELETE_GRABMART_CAMPAIGN_FROM_GALSARO "
    ''' <summary>
    ''' Returns the collected failure text. An empty string means either nothing failed or the run
    ''' was skipped because the flag was already held, so callers cannot tell these apart from the
    ''' result alone.
    ''' </summary>
    Public Async Function DoProcess_DELETE_GRABMART_CAMPAIGN_FROM_DYNAMOD() As Task(Of String)
        ' CompareExchange sets the flag from 0 to 1 and returns the old value, so only a caller
        ' that saw 0 proceeds, and a concurrent second call sees 1 and leaves. The early return
        ' sits before Try, so the skipping call never reaches Finally and cannot clear the flag
        ' held by the running one.
        If Interlocked.CompareExchange(_grabMartCampaignRunning, 1, 0) <> 0 Then
            DoAddLog($"DELETE_GRABMART_CAMPAIGN skipped: {_grabMartCampaignRunningTask} is still running. Grab does not allow concurrent campaign operations for the same merchant.")
            Return String.Empty
        End If
        ' The task name is only read by the skip message; Finally resets it together with the
        ' flag.
        _grabMartCampaignRunningTask = "DELETE_GRABMART_CAMPAIGN"

        Dim lvDt As New DataTable
        Dim lvConn As SqlConnection = Nothing
        Dim lvNext As Integer = 0
        Dim lvTotal As Integer = 0
        Dim lvResult As New StringBuilder
        Try
            lvConn = New SqlConnection(FAcDBConnection.DBConnectionString)
            lvConn.Open()

            lvDt = New DataTable
            ' Only active stores with an ID are processed. Each store row also supplies the API
            ' URL, access token and sandbox flag used for its calls.
            Using lvDA As New SqlDataAdapter("SELECT * FROM AcGrabMartStore2 WHERE IsActive = 'Y' AND AcGrabMartStoreID IS NOT NULL", lvConn)
                lvDA.Fill(lvDt)
                Application.DoEvents()
            End Using

            For Each lvDrStore As DataRow In lvDt.Rows
                '----- Proses DELETE------------------
                Dim lvDtGrabMart As New DataTable
                Dim lvSPName As String = "pfGetAcGrabMartCampaignMSyncToGrabMart"
                Using lvDA As New SqlDataAdapter(lvSPName, lvConn)
                    ' The stored procedure is filtered by status and store, so it returns only the
                    ' campaigns awaiting deletion for this store.
                    lvDA.SelectCommand.Parameters.AddWithValue("@Status", "DELETE")
                    lvDA.SelectCommand.Parameters.AddWithValue("@AcGrabMartStoreID", lvDrStore("AcGrabMartStoreID").ToString)
                    lvDA.SelectCommand.CommandType = CommandType.StoredProcedure
                    lvDA.SelectCommand.CommandTimeout = 600
                    lvDA.Fill(lvDtGrabMart)
                End Using
                ' The counters and the progress bar restart for each store, so the shown [n /
                ' total] counts within one store, not across the whole run.
                lvTotal = lvDtGrabMart.Rows.Count
                pbarMaster.Properties.Maximum = lvTotal
                pbarMaster.Position = 0
                If lvDtGrabMart.Rows.Count > 0 Then
                    lvNext = 0
                    For Each lvDr As DataRow In lvDtGrabMart.Rows
                        ' This inner Try confines a failure to one campaign, and the loop moves on
                        ' to the next row. Errors outside it, such as a failing store query, land
                        ' in the outer Catch and end the run.
                        Try
                            lvNext += 1
                            ' A store value of "Y" selects sandbox mode; any other value does not.
                            Dim lvIsSandbox As Boolean = If(lvDrStore("IsSandBox") = "Y", True, False)

                            ' A new manager is built for each campaign from the store row's URL
                            ' and token.
                            Dim lvGrabMartManager As New SmartGrabMartAPI.SmartGrabMartManager(lvDrStore("GrabMartAPIUrl").ToString, lvDrStore("AccessToken").ToString, lvIsSandbox)
                            Dim lvDeleteResult As Boolean = Await lvGrabMartManager.DeleteCampaign(lvDr("GrabMartCampaignID").ToString)
                            If lvDeleteResult Then
                                ' Sync state is recorded only after Grab confirms the delete, with
                                ' status DELETE and an empty message. A failed delete writes no
                                ' state here.
                                Dim lvResultMsync As Boolean = DoUpdateInsertAcGrabMartCampaignMSyncState(lvConn, lvDr("AcGrabMartCampaignMID").ToString, lvDrStore("AcGrabMartStoreID").ToString, "DELETE", lvDr("GrabMartCampaignID").ToString, "")
                                If Not lvResultMsync Then
                                    lvResult.AppendLine("Fail to update campaign sync state")
                                End If
                                lblProgress.Text = $"Campaign successfully delete from Grab: {lvDr("AcGrabMartCampaignMID").ToString}:{lvDr("GrabMartCampaignID").ToString} [{lvNext.ToString} / {lvTotal.ToString}]..."
                                ' Progress advances only on success, so after failures the bar
                                ' stops short of its maximum until Finally sets it to 100.
                                pbarMaster.Position += 1
                                Application.DoEvents()
                            Else
                                lvResult.AppendLine("Fail to delete campaign")
                            End If

                        Catch ex As Exception
                            lvResult.AppendLine("Message: " & ex.Message)
                            lvResult.AppendLine(DescribeGrabFailure(ex))
                            lvResult.AppendLine("Source: " & ex.Source)
                            lvResult.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
                        End Try
                    Next
                Else
                    DoAddLog($"No campaigns to delete.")
                    Application.DoEvents()
                End If

            Next

        Catch ex As Exception
            lvResult.AppendLine("Message: " & ex.Message)
            lvResult.AppendLine(DescribeGrabFailure(ex))
            lvResult.AppendLine("Source: " & ex.Source)
            lvResult.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
            ' Unlike the per-campaign handler and the upload method's outer handler, this one also
            ' records the stack trace.
            lvResult.AppendLine("Stack Trace: " & ex.StackTrace)
        Finally
            ' Releasing the flag in Finally lets the next run start even when this one threw.
            _grabMartCampaignRunningTask = String.Empty
            Interlocked.Exchange(_grabMartCampaignRunning, 0)
            If lvConn IsNot Nothing Then lvConn.Close()
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100

            DoAddLog($"Process Completed")
            Application.DoEvents()
        End Try
        Return lvResult.ToString
    End Function
#End Region

#Region " UPLOAD_GRABFOOD_CAMPAIGN_FROM_GALSARO "
    ''' <summary>
    ''' Uses its own flag, separate from the GrabMart one, so a GrabFood upload can run while a
    ''' GrabMart delete is in progress. Returns the collected failure text, which is empty on full
    ''' success or when the run is skipped.
    ''' </summary>
    Public Async Function DoProcess_UPLOAD_GRABFOOD_CAMPAIGN_FROM_DYNAMOD() As Task(Of String)
        If Interlocked.CompareExchange(_grabFoodCampaignRunning, 1, 0) <> 0 Then
            DoAddLog($"UPLOAD_GRABFOOD_CAMPAIGN skipped: {_grabFoodCampaignRunningTask} is still running. Grab does not allow concurrent campaign operations for the same merchant.")
            Return String.Empty
        End If
        _grabFoodCampaignRunningTask = "UPLOAD_GRABFOOD_CAMPAIGN"

        Dim lvConn As SqlConnection = Nothing
        Dim lvNext As Integer = 0
        Dim lvTotal As Integer = 0
        Dim lvResult As New StringBuilder
        Try
            lvConn = New SqlConnection(FAcDBConnection.DBConnectionString)
            lvConn.Open()
            Dim lvGrabFoodHelpler As New GrabFoodHelper

            Dim lvDt As New DataTable
            Using lvDA As New SqlDataAdapter("SELECT * FROM AcGrabFoodStore2 WHERE IsActive = 'Y' AND AcGrabFoodStoreID IS NOT NULL", lvConn)
                lvDA.Fill(lvDt)
                Application.DoEvents()
            End Using

            For Each lvDrStore As DataRow In lvDt.Rows
                '----- Proses NEW------------------
                Dim lvDtGrabFood As New DataTable
                Using lvDA As New SqlDataAdapter("pfGetAcGrabFoodCampaignMSyncToGrabFood", lvConn)
                    lvDA.SelectCommand.Parameters.AddWithValue("@Status", "NEW")
                    lvDA.SelectCommand.Parameters.AddWithValue("@AcGrabFoodStoreID", lvDrStore("AcGrabFoodStoreID").ToString)
                    lvDA.SelectCommand.CommandType = CommandType.StoredProcedure
                    lvDA.SelectCommand.CommandTimeout = 600
                    lvDA.Fill(lvDtGrabFood)
                End Using
                lvTotal = lvDtGrabFood.Rows.Count
                ' Falls back to 100 when the store has no new campaigns, so the bar keeps a
                ' nonzero range.
                pbarMaster.Properties.Maximum = If(lvTotal > 0, lvTotal, 100)
                pbarMaster.Position = 0
                If lvDtGrabFood.Rows.Count > 0 Then
                    lvNext = 0
                    For Each lvDr As DataRow In lvDtGrabFood.Rows
                        Try
                            lvNext += 1
                            Dim lvIsSandbox As Boolean = lvDrStore("IsSandBox").ToString = "Y"
                            ' The request body is built from the campaign row, with the open
                            ' connection passed to the helper. An error here is caught by the
                            ' outer per-row handler, not the inner one around the API call.
                            Dim lvBody As CreateCampaignRequestBody = lvGrabFoodHelpler.BuildCreateCampaignBody(lvDr, lvConn)
                            Dim lvGrabFoodManager As New SmartGrabFoodAPI.SmartGrabFoodManager(lvDrStore("GrabFoodAPIUrl").ToString, lvDrStore("AccessToken").ToString, lvIsSandbox)
                            Try
                                Dim lvResponse As CreateCampaignResponseBundle = Await lvGrabFoodManager.CreateCampaign(lvBody)
                                ' Status 200, 202 and 204 all count as success. Any other status,
                                ' or a missing response or HTTP message, takes the error branch.
                                If lvResponse IsNot Nothing AndAlso lvResponse.httpResponseMessage IsNot Nothing AndAlso
                                    (lvResponse.httpResponseMessage.StatusCode = System.Net.HttpStatusCode.Accepted OrElse lvResponse.httpResponseMessage.StatusCode = System.Net.HttpStatusCode.NoContent OrElse lvResponse.httpResponseMessage.StatusCode = System.Net.HttpStatusCode.OK) Then

                                    ' A success without a parsed body, for example a 204 with no
                                    ' content, still records CREATE, but with an empty campaign
                                    ' ID.
                                    Dim LvCampaignID As String = If(lvResponse.content IsNot Nothing, lvResponse.content.id, String.Empty)
                                    Dim lvResultMsync As Boolean = DoUpdateInsertAcGrabFoodCampaignMSyncState(lvConn, lvDr("AcGrabFoodCampaignMID").ToString, lvDrStore("AcGrabFoodStoreID").ToString, "CREATE",
                                                                                                              LvCampaignID, "Success create to GrabFood")
                                    If Not lvResultMsync Then lvResult.AppendLine("Fail to update campaign sync state")
                                    DoAddLog($"Campaign successfully created on Grab: {lvDr("AcGrabFoodCampaignMID").ToString} [{lvNext.ToString} / {lvTotal.ToString}]...")
                                    pbarMaster.Position += 1
                                    Application.DoEvents()
                                Else
                                    ' Default text for the case where there is no response or HTTP
                                    ' message to describe.
                                    Dim lvStatusDesc As String = "no response"
                                    If lvResponse IsNot Nothing AndAlso lvResponse.httpResponseMessage IsNot Nothing Then
                                        lvStatusDesc = DescribeGrabFailure(lvResponse.httpResponseMessage)
                                    End If
                                    ' A rejected create is recorded as CREATE_ERROR with the
                                    ' status description and no campaign ID.
                                    Dim lvResultMsync As Boolean = DoUpdateInsertAcGrabFoodCampaignMSyncState(lvConn, lvDr("AcGrabFoodCampaignMID").ToString, lvDrStore("AcGrabFoodStoreID").ToString, "CREATE_ERROR",
                                                                                                              "", lvStatusDesc)
                                    If Not lvResultMsync Then lvResult.AppendLine("Fail to update campaign sync state")

                                    lvResult.AppendLine($"Fail to create campaign {lvDr("AcGrabFoodCampaignMID").ToString} on GrabFood: {lvStatusDesc}")
                                End If

                            Catch ex As Exception
                                ' An exception thrown by CreateCampaign itself is only added to
                                ' the returned text. Unlike a rejected status, it writes no
                                ' CREATE_ERROR state.
                                lvResult.AppendLine("Fail to create campaign: " & ex.Message)
                                lvResult.AppendLine(DescribeGrabFailure(ex))
                                lvResult.AppendLine("Source: " & ex.Source)
                                lvResult.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
                            End Try

                        Catch ex As Exception
                            lvResult.AppendLine("Message: " & ex.Message)
                            lvResult.AppendLine(DescribeGrabFailure(ex))
                            lvResult.AppendLine("Source: " & ex.Source)
                            lvResult.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
                        End Try
                    Next
                Else
                    DoAddLog($"No new GrabFood campaign for store {lvDrStore("AcGrabFoodStoreID").ToString}.")
                    Application.DoEvents()
                End If

            Next

        Catch ex As Exception
            lvResult.AppendLine("Message: " & ex.Message)
            lvResult.AppendLine(DescribeGrabFailure(ex))
            lvResult.AppendLine("Source: " & ex.Source)
            lvResult.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
        Finally
            _grabFoodCampaignRunningTask = String.Empty
            Interlocked.Exchange(_grabFoodCampaignRunning, 0)
            ' The single connection served every read and sync-state write in the run, so it is
            ' closed only here, after all stores.
            If lvConn IsNot Nothing Then lvConn.Close()
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100
            DoAddLog($"Process Completed")
            Application.DoEvents()
        End Try
        Return lvResult.ToString
    End Function
#End Region

End Class

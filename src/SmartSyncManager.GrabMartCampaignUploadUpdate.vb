' Pushes campaigns stored in SQL Server to Grab. One routine creates campaigns in NEW status and
' the other updates campaigns in UPDATE status. Both share the _grabMartCampaignRunning flag and
' the _grabMartCampaignRunningTask name, so only one of them runs at a time; a second call returns
' an empty string straight away. For each active store, a run loads pending rows with
' pfGetAcGrabMartCampaignMSyncToGrabMart, builds a request with GrabMartHelper and calls
' SmartGrabMartManager. It records each outcome through DoUpdateInsertAcGrabMartCampaignMSyncState
' and collects error text in a StringBuilder, which it returns.
Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports SmartAccLibrary.API
Imports DevExpress.XtraEditors
Imports System.Text
Imports SmartAccLibrary.CORE
Imports System.Security.Cryptography
Imports System.Net
Imports SmartAccLibrary
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Web
Imports SmartGrabMartAPI
Imports SmartGrabMartAPI.POCO
Imports SmartGrabMartIntegration


Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Creates on Grab every campaign the stored procedure returns in NEW status, one active store
    ''' at a time. The result is the collected error text, so an empty string means either a run
    ''' with no errors or a run that was skipped because another campaign task held the flag.
    ''' </summary>
    Public Async Function DoProcess_UPLOAD_GRABMART_CAMPAIGN_FROM_DYNAMOD() As Task(Of String)
        ' Concurrency guard: all Grab campaign operations for the same merchant must run
        ' one-at-a-time.  Check whether this task (or UPDATE_GRABMART_CAMPAIGN) is already
        ' running and skip if so.
        If Interlocked.CompareExchange(_grabMartCampaignRunning, 1, 0) <> 0 Then
            ' The message names the task that holds the flag, which is the name that run stored in
            ' _grabMartCampaignRunningTask right after it set the flag.
            DoAddLog($"UPLOAD_GRABMART_CAMPAIGN skipped: {_grabMartCampaignRunningTask} is still running. Grab does not allow concurrent campaign operations for the same merchant.")
            ' The return sits before the Try, so the Finally below does not run for a skipped call
            ' and cannot release the flag that the other run still owns.
            Return String.Empty
        End If
        ' The name is set only after the flag is won, so the skip message of the other routine can
        ' report which task is busy.
        _grabMartCampaignRunningTask = "UPLOAD_GRABMART_CAMPAIGN"

        Dim cGrabMartStore As SqlConnection = Nothing

        Dim cnt As Integer = 0
        Dim totalSync As Integer = 0

        Dim sb As New System.Text.StringBuilder

        Try

            ' A single connection serves the store query, every stored procedure call, the body
            ' builder and all sync-state writes for the whole run, and the Finally closes it.
            cGrabMartStore = New SqlConnection(Me.FAcDBConnection.DBConnectionString)
            cGrabMartStore.Open()

            Dim martHelper As New GrabMartHelper()
            Dim dtGrabMartStore As New DataTable

            ' Only active stores with a non-null AcGrabMartStoreID are processed, and each of them
            ' is handled in turn by the loop below.
            Using daHeader As New SqlDataAdapter("SELECT * FROM AcGrabMartStore2 WHERE IsActive = 'Y' AND AcGrabMartStoreID IS NOT NULL", cGrabMartStore)
                daHeader.Fill(dtGrabMartStore)
                Application.DoEvents()
            End Using

            Dim currentActiveStoreRowNum As Integer = 0

            While currentActiveStoreRowNum < dtGrabMartStore.Rows.Count
                Dim drStore As DataRow = dtGrabMartStore.Rows(currentActiveStoreRowNum)

                Dim dtSync As New DataTable

                ' The same procedure serves both routines. The @Status value NEW picks campaigns
                ' waiting to be created for this store, and the 600-second timeout allows for long
                ' queries.
                Dim mySQL As String = "pfGetAcGrabMartCampaignMSyncToGrabMart"
                Using daSync As New SqlDataAdapter(mySQL, cGrabMartStore)
                    daSync.SelectCommand.Parameters.AddWithValue("@Status", "NEW")
                    daSync.SelectCommand.Parameters.AddWithValue("@AcGrabMartStoreID", drStore("AcGrabMartStoreID").ToString())
                    daSync.SelectCommand.CommandType = CommandType.StoredProcedure
                    daSync.SelectCommand.CommandTimeout = 600
                    daSync.Fill(dtSync)
                End Using

                ' The progress bar is reset for each store, so it reflects only the current store.
                ' For example, with 3 rows for the first store and 5 for the second, Maximum
                ' becomes 3 and then 5. A store with no rows sets Maximum to 0.
                totalSync = dtSync.Rows.Count
                pbarMaster.Properties.Maximum = totalSync
                pbarMaster.Position = 0

                If dtSync.Rows.Count > 0 Then
                    ' The counter restarts for each store, so a log entry such as "[2 / 5]" counts
                    ' within the current store only.
                    cnt = 0

                    For Each drSync As DataRow In dtSync.Rows

                        Try
                            Dim IsProduction As Boolean = If(drStore("IsSandBox") = "Y", True, False)
                            ' The body is built before cnt is incremented. If building throws, the
                            ' outer Catch records the error, and that row neither counts nor moves
                            ' the progress bar.
                            Dim createCampaignBody As CreateCampaignPOCORequest = martHelper.BuildCreateCampaignBody(drSync, cGrabMartStore)
                            Dim CampaignMID As String = drSync("AcGrabMartCampaignMID").ToString()

                            cnt += 1
                            ' A new API manager is created for each campaign from the store row's
                            ' URL and access token.
                            Dim api As New SmartGrabMartAPI.SmartGrabMartManager(drStore("GrabMartAPIUrl").ToString(), drStore("AccessToken").ToString(), IsProduction)

                            Try

                                ' An exception thrown by the call is only added to the returned
                                ' text. No sync-state row is written for that campaign, so its
                                ' status does not change to CREATE or CREATE_ERROR.
                                Dim response = Await api.CreateCampaign(createCampaignBody)

                                ' Accepted, NoContent and OK all count as success, and any other
                                ' status code takes the error branch.
                                If response.httpResponseMessage.StatusCode = HttpStatusCode.Accepted Or response.httpResponseMessage.StatusCode = HttpStatusCode.NoContent Or response.httpResponseMessage.StatusCode = HttpStatusCode.OK Then

                                    Dim CreateResult As SmartGrabMartAPI.POCO.CreateCampaignPOCOResponse = response.content

                                    ' On success the id returned by Grab is saved with status
                                    ' CREATE. A failed state write is noted in the result but does
                                    ' not stop the loop.
                                    If DoUpdateInsertAcGrabMartCampaignMSyncState(cGrabMartStore, drSync("AcGrabMartCampaignMID").ToString, drStore("AcGrabMartStoreID").ToString, "CREATE",
                                                                                  CreateResult.id, $"Success create to GrabMart") = False Then
                                        sb.AppendLine("Fail to update campaign sync state")
                                    End If

                                    DoAddLog($"Campaign successfully create to Grab: {drSync("AcGrabMartCampaignMID").ToString} [{cnt.ToString} / {totalSync.ToString}]...")
                                    ' The progress bar advances only on a successful create, so
                                    ' after failures it can stop short of Maximum until the
                                    ' Finally forces it to 100.
                                    Me.pbarMaster.Position += 1
                                    Application.DoEvents()
                                Else
                                    ' API call failed — describe the failure from the response
                                    Dim sErr As String = DescribeGrabFailure(response.httpResponseMessage)

                                    ' On a non-success status the state becomes CREATE_ERROR with
                                    ' an empty id, and the message is the failure that
                                    ' DescribeGrabFailure reads from the response.
                                    If DoUpdateInsertAcGrabMartCampaignMSyncState(cGrabMartStore, drSync("AcGrabMartCampaignMID").ToString, drStore("AcGrabMartStoreID").ToString, "CREATE_ERROR",
                                                                                  "", sErr) = False Then
                                        sb.AppendLine("Fail to update campaign sync state")
                                    End If

                                    sb.AppendLine($"Fail to create campaign to grabmart")
                                End If

                            Catch ex As Exception
                                sb.AppendLine("Fail to create campaign: " & ex.Message)
                                sb.AppendLine(DescribeGrabFailure(ex))
                                sb.AppendLine("Source: " & ex.Source)
                                sb.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
                            End Try

                        Catch ex As Exception
                            ' This catch covers failures before the API call, such as building the
                            ' request body or reading the store's columns.
                            sb.AppendLine("Message: " & ex.Message)
                            sb.AppendLine(DescribeGrabFailure(ex))
                            sb.AppendLine("Source: " & ex.Source)
                            sb.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
                        End Try

                    Next
                Else
                    DoAddLog($"No new Campaign.")
                    Application.DoEvents()
                End If

                currentActiveStoreRowNum += 1
            End While

        Catch ex As Exception
            ' An error here, such as a failed connection or store query, ends the run and skips
            ' any stores that remain.
            sb.AppendLine("Message: " & ex.Message)
            sb.AppendLine(DescribeGrabFailure(ex))
            sb.AppendLine("Source: " & ex.Source)
            sb.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
        Finally
            ' Release the concurrency guard so UPDATE_GRABMART_CAMPAIGN (or a future
            ' re-run of this task) can proceed after this run is fully done.
            _grabMartCampaignRunningTask = String.Empty
            ' The flag is released in the Finally, so an exception cannot leave both routines
            ' blocked for good. The task name is cleared first.
            Interlocked.Exchange(_grabMartCampaignRunning, 0)
            If Not cGrabMartStore Is Nothing Then cGrabMartStore.Close()
            ' The bar is always set to full when the run ends, whatever the outcome.
            Me.pbarMaster.Properties.Maximum = 100
            Me.pbarMaster.Position = 100
            DoAddLog($"Process Completed")
            Application.DoEvents()
        End Try
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Same flow as the create routine, but for rows in UPDATE status. It sends each change to the
    ''' campaign id already stored in GrabMartCampaignID, and it returns the collected error text,
    ''' or an empty string when skipped.
    ''' </summary>
    Public Async Function DoProcess_UPDATE_GRABMART_CAMPAIGN_FROM_DYNAMOD() As Task(Of String)
        ' Concurrency guard: all Grab campaign operations for the same merchant must run
        ' one-at-a-time.  Check whether this task (or UPLOAD_GRABMART_CAMPAIGN) is already
        ' running and skip if so.
        If Interlocked.CompareExchange(_grabMartCampaignRunning, 1, 0) <> 0 Then
            DoAddLog($"UPDATE_GRABMART_CAMPAIGN skipped: {_grabMartCampaignRunningTask} is still running. Grab does not allow concurrent campaign operations for the same merchant.")
            Return String.Empty
        End If
        _grabMartCampaignRunningTask = "UPDATE_GRABMART_CAMPAIGN"

        Dim cGrabMartStore As SqlConnection = Nothing

        Dim cnt As Integer = 0
        Dim totalSync As Integer = 0

        Dim sb As New System.Text.StringBuilder

        Try
            cGrabMartStore = New SqlConnection(Me.FAcDBConnection.DBConnectionString)
            cGrabMartStore.Open()

            Dim martHelper As New GrabMartHelper()
            Dim dtGrabMartStore As New DataTable

            Using daHeader As New SqlDataAdapter("SELECT * FROM AcGrabMartStore2 WHERE IsActive = 'Y' AND AcGrabMartStoreID IS NOT NULL", cGrabMartStore)
                daHeader.Fill(dtGrabMartStore)
                Application.DoEvents()
            End Using

            Dim currentActiveStoreRowNum As Integer = 0

            While currentActiveStoreRowNum < dtGrabMartStore.Rows.Count
                Dim drStore As DataRow = dtGrabMartStore.Rows(currentActiveStoreRowNum)

                Dim dtSync As New DataTable

                Dim mySQL As String = "pfGetAcGrabMartCampaignMSyncToGrabMart"
                Using daSync As New SqlDataAdapter(mySQL, cGrabMartStore)
                    ' The @Status value UPDATE picks campaigns with local changes that have to be
                    ' sent to Grab.
                    daSync.SelectCommand.Parameters.AddWithValue("@Status", "UPDATE")
                    daSync.SelectCommand.Parameters.AddWithValue("@AcGrabMartStoreID", drStore("AcGrabMartStoreID").ToString())
                    daSync.SelectCommand.CommandType = CommandType.StoredProcedure
                    daSync.SelectCommand.CommandTimeout = 600
                    daSync.Fill(dtSync)
                End Using

                totalSync = dtSync.Rows.Count
                pbarMaster.Properties.Maximum = totalSync
                pbarMaster.Position = 0

                If dtSync.Rows.Count > 0 Then
                    cnt = 0

                    For Each drSync As DataRow In dtSync.Rows

                        Try
                            Dim IsProduction As Boolean = If(drStore("IsSandBox") = "Y", True, False)
                            Dim updateCampaignBody As UpdateCampaignPOCORequest = martHelper.BuildUpdateCampaignBody(drSync, cGrabMartStore)
                            Dim CampaignMID As String = drSync("AcGrabMartCampaignMID").ToString()

                            cnt += 1
                            Dim api As New SmartGrabMartAPI.SmartGrabMartManager(drStore("GrabMartAPIUrl").ToString(), drStore("AccessToken").ToString(), IsProduction)

                            ' UpdateCampaign returns only a Boolean, so a failure has no HTTP
                            ' response to describe and a fixed message is recorded instead.
                            If Await api.UpdateCampaign(drSync("GrabMartCampaignID").ToString(), updateCampaignBody) Then

                                ' Success and failure both write the status UPDATE together with
                                ' the existing Grab id. Only the message differs: empty on
                                ' success, text on failure.
                                If DoUpdateInsertAcGrabMartCampaignMSyncState(cGrabMartStore, drSync("AcGrabMartCampaignMID").ToString, drStore("AcGrabMartStoreID").ToString, "UPDATE",
                                                                              drSync("GrabMartCampaignID").ToString, "") = False Then
                                    sb.AppendLine("Fail to update campaign sync state")
                                End If

                                ' Progress for updates is shown in lblProgress and not through
                                ' DoAddLog.
                                lblProgress.Text = $"Campaign successfully update to Grab: {drSync("AcGrabMartCampaignMID").ToString} [{cnt.ToString} / {totalSync.ToString}]..."
                                Me.pbarMaster.Position += 1
                                Application.DoEvents()

                            Else

                                If DoUpdateInsertAcGrabMartCampaignMSyncState(cGrabMartStore, drSync("AcGrabMartCampaignMID").ToString, drStore("AcGrabMartStoreID").ToString, "UPDATE",
                                                                              drSync("GrabMartCampaignID").ToString, $"Failed to update Campaign to Grab") = False Then
                                    sb.AppendLine("Fail to update campaign sync state")
                                End If

                                sb.AppendLine($"Fail to update campaign to grabmart: {drSync("AcGrabMartCampaignMID").ToString}")
                                lblProgress.Text = $"Failed to update Campaign to Grab: {drSync("AcGrabMartCampaignMID").ToString}..."
                                ' Unlike the create routine, a failed update still advances the
                                ' progress bar, so the bar counts attempts, not successes.
                                Me.pbarMaster.Position += 1
                                Application.DoEvents()

                            End If

                        Catch ex As Exception
                            ' Exceptions from building the body or from the API call end up here,
                            ' and no sync-state row is written for that campaign.
                            sb.AppendLine("Message: " & ex.Message)
                            sb.AppendLine(DescribeGrabFailure(ex))
                            sb.AppendLine("Source: " & ex.Source)
                            sb.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
                        End Try

                    Next
                Else
                    DoAddLog($"No campaigns to update.")
                    Application.DoEvents()
                End If

                currentActiveStoreRowNum += 1
            End While

        Catch ex As Exception
            ' A failure at the connection or store level ends the run, and the remaining stores
            ' are not processed.
            sb.AppendLine("Message: " & ex.Message)
            sb.AppendLine(DescribeGrabFailure(ex))
            sb.AppendLine("Source: " & ex.Source)
            sb.AppendLine("Target Site: " & If(ex.TargetSite IsNot Nothing, ex.TargetSite.ToString(), ""))
        Finally
            ' Release the concurrency guard so UPLOAD_GRABMART_CAMPAIGN (or a future
            ' re-run of this task) can proceed after this run is fully done.
            _grabMartCampaignRunningTask = String.Empty
            ' The flag is released only after this run has finished or failed, so the create
            ' routine can then take its turn.
            Interlocked.Exchange(_grabMartCampaignRunning, 0)
            If Not cGrabMartStore Is Nothing Then cGrabMartStore.Close()
            Me.pbarMaster.Properties.Maximum = 100
            Me.pbarMaster.Position = 100
            DoAddLog($"Process Completed")
            Application.DoEvents()
        End Try
        Return sb.ToString()
    End Function

End Class

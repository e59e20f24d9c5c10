' Runs scheduled back-office jobs and holds the database helpers they share, all on partial class
' SmartSyncManager. Each manager-driven job builds a dedicated manager, passes it this instance's
' progress label, progress bar, process log memo and an error log, runs its one Process method,
' and returns error text instead of throwing. The promotion price sweep and the expired purchase
' order job call SQL directly on a connection of their own. UpdateLastSyncQuantityGrabFood writes
' synced quantities back in one transaction under a session application lock. The two
' DescribeGrabFailure overloads turn a failed HTTP call into one readable line, and the two
' sync-state functions record campaign sync results through stored procedures.
Imports System.Net.Mail
Imports System.Text
Imports DevExpress.Utils.CommonDialogs.Internal
Imports DevExpress.XtraEditors.Filtering.Templates
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraSpreadsheet.Model
Imports Newtonsoft.Json
Imports SmartAccLibrary.DTOs
Imports SmartAccLibrary.FormValidators
Imports Stimulsoft.Base
Imports Stimulsoft.Report.CacheHelper
Partial Public Class SmartSyncManager
    ''' <summary>
    ''' Runs the automatic replenishment job through SmartAutoReplenishManager and returns the text
    ''' of the shared SyncErrorLog afterwards. mySb is pointed at SyncErrorLog rather than kept as a
    ''' fresh builder, so the returned string holds everything that log has gathered, not only
    ''' entries from this run.
    ''' </summary>
    Public Function DoProcess_Auto_Replenish_Document(paramConnection As SqlClient.SqlConnection) As String
        Dim MyConnectionString As String = FAcDBConnection.DBConnectionString
        Dim MyQuery As String = String.Empty
        Dim MyDataTable As New DataTable
        Dim MySQLConnection As New SqlClient.SqlConnection(MyConnectionString)
        Dim MyUpdateCommand As String = String.Empty
        Dim MyID As String = String.Empty
        Dim MyName As String = String.Empty
        Dim MySQLCmd As New Text.StringBuilder
        Dim MyVariableValuesSB As New Text.StringBuilder
        Dim dtAPI As New DataTable

        ' StartDateTime is captured once before the manager runs and handed over as
        ' currentDateTime, so the whole run works with one timestamp.
        Dim StartDateTime As DateTime = DateTime.Now
        Dim formattedDateTime As String = StartDateTime.ToString("yyyy/MM/dd HH:mm:ss")

        Dim mySb As New System.Text.StringBuilder

        Try
            MySQLConnection.Open()
            Dim MySyncManager As New SmartAutoReplenishManager(FAcDBConnection)
            MySyncManager.lblProgress = lblProgress
            MySyncManager.pbarMaster = pbarMaster
            MySyncManager.mmProcessLog = mmProcessLog
            MySyncManager.SyncErrorLog = SyncErrorLog
            MySyncManager.SyncBy = "PROCESS MANAGER"
            MySyncManager.currentDateTime = StartDateTime
            MySyncManager.ProcessAutoReplenish()
            ' Reading the manager's SyncErrorLog back makes this instance hold whatever builder
            ' the manager ended with, so later jobs append to that same log.
            SyncErrorLog = MySyncManager.SyncErrorLog
            mySb = SyncErrorLog
            MySyncManager = Nothing
        Catch ex As Exception
            ' Exceptions from the manager are not rethrown. The message is appended to the shared
            ' log and comes back inside the result string, so callers must inspect the text to
            ' detect a failure.
            SyncErrorLog.AppendLine(ex.Message)
            mySb = SyncErrorLog
        Finally
            MySQLConnection.Close()
        End Try
        ' mySb starts as a new builder and is only ever reassigned to SyncErrorLog, so the
        ' empty-string branch is reached only when the manager hands back Nothing as its log.
        If mySb IsNot Nothing Then
            Return mySb.ToString()
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Same flow as the replenishment job, but drives
    ''' SmartAutoApprovalCutOffManager.ProcessAutoApprovalCutOff. The result is again the full
    ''' contents of the shared SyncErrorLog.
    ''' </summary>
    Public Function DoProcess_Auto_Approval_Cut_Off(paramConnection As SqlClient.SqlConnection) As String
        Dim MyConnectionString As String = FAcDBConnection.DBConnectionString
        Dim MyQuery As String = String.Empty
        Dim MyDataTable As New DataTable
        Dim MySQLConnection As New SqlClient.SqlConnection(MyConnectionString)
        Dim MyUpdateCommand As String = String.Empty
        Dim MyID As String = String.Empty
        Dim MyName As String = String.Empty
        Dim MySQLCmd As New Text.StringBuilder
        Dim MyVariableValuesSB As New Text.StringBuilder
        Dim dtAPI As New DataTable

        Dim StartDateTime As DateTime = DateTime.Now
        Dim formattedDateTime As String = StartDateTime.ToString("yyyy/MM/dd HH:mm:ss")

        Dim mySb As New System.Text.StringBuilder

        Try
            MySQLConnection.Open()
            Dim MySyncManager As New SmartAutoApprovalCutOffManager(FAcDBConnection)
            MySyncManager.lblProgress = lblProgress
            MySyncManager.pbarMaster = pbarMaster
            MySyncManager.mmProcessLog = mmProcessLog
            MySyncManager.SyncErrorLog = SyncErrorLog
            MySyncManager.SyncBy = "PROCESS MANAGER"
            MySyncManager.currentDateTime = StartDateTime
            MySyncManager.ProcessAutoApprovalCutOff()
            SyncErrorLog = MySyncManager.SyncErrorLog
            mySb = SyncErrorLog
            MySyncManager = Nothing
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            mySb = SyncErrorLog
        Finally
            MySQLConnection.Close()
        End Try
        If mySb IsNot Nothing Then
            Return mySb.ToString()
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Unlike the other manager-driven jobs, the approval email run gets its own new StringBuilder
    ''' as its error log, so the returned text holds only errors from this call. Neither SyncBy nor
    ''' currentDateTime is set on this manager, and a thrown exception becomes one more line in the
    ''' same builder.
    ''' </summary>
    Public Function DoProcess_Approval_Email(paramConnection As SqlClient.SqlConnection) As String
        Dim mySb As New System.Text.StringBuilder()
        Try
            Dim MySyncManager As New SmartApprovalEmailManager(FAcDBConnection)
            MySyncManager.lblProgress = lblProgress
            MySyncManager.pbarMaster = pbarMaster
            MySyncManager.mmProcessLog = mmProcessLog
            MySyncManager.SyncErrorLog = mySb
            MySyncManager.ProcessApprovalEmail()
        Catch ex As Exception
            mySb.AppendLine(ex.Message)
        End Try

        Return mySb.ToString()
    End Function

    ''' <summary>
    ''' Runs the stock price updater schedule through SmartStockPriceUpdaterScheduleManager with the
    ''' same wiring as the replenishment job, returning the shared SyncErrorLog text.
    ''' </summary>
    Public Function DoProcess_Stock_Price_Updater_Schedule(paramConnection As SqlClient.SqlConnection) As String
        Dim MyConnectionString As String = FAcDBConnection.DBConnectionString

        Dim MySQLConnection As New SqlClient.SqlConnection(MyConnectionString)

        Dim StartDateTime As DateTime = DateTime.Now

        Dim mySb As New System.Text.StringBuilder

        Try
            MySQLConnection.Open()
            Dim MySyncManager As New SmartStockPriceUpdaterScheduleManager(FAcDBConnection)
            MySyncManager.lblProgress = lblProgress
            MySyncManager.pbarMaster = pbarMaster
            MySyncManager.mmProcessLog = mmProcessLog
            MySyncManager.SyncErrorLog = SyncErrorLog
            MySyncManager.SyncBy = "PROCESS MANAGER"
            MySyncManager.currentDateTime = StartDateTime
            MySyncManager.ProcessStockPriceUpdaterSchedule()
            SyncErrorLog = MySyncManager.SyncErrorLog
            mySb = SyncErrorLog
            MySyncManager = Nothing
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            mySb = SyncErrorLog
        Finally
            MySQLConnection.Close()
        End Try
        If mySb IsNot Nothing Then
            Return mySb.ToString()
        Else
            Return String.Empty
        End If

    End Function

    ' Promotion Price Impact backstop sweep.
    ' Calls dbo.pfPromotionPriceImpactDetect with SWEEP scope and logs how many price events
    ' were consumed and how many decisions were queued into the Price impacts inbox.
    ' Guarded by OBJECT_ID so pre-M5 databases that haven't had the proc deployed yet no-op silently.
    Public Function DoProcess_Promotion_Price_Impact_Sweep(paramConnection As SqlClient.SqlConnection) As String
        ' On success mySb stays the new empty builder, so a clean sweep returns an empty string.
        ' Only a failure switches it to the shared SyncErrorLog and returns that log's whole text.
        ' The counts go to the process log through DoAddLog, not into the returned string.
        Dim MyConnectionString As String = FAcDBConnection.DBConnectionString
        Dim MySQLConnection As New SqlClient.SqlConnection(MyConnectionString)
        Dim mySb As New System.Text.StringBuilder()

        Try
            MySQLConnection.Open()

            Using MySQLCmd As New SqlClient.SqlCommand(
                "IF OBJECT_ID('dbo.pfPromotionPriceImpactDetect') IS NOT NULL " &
                "EXEC dbo.pfPromotionPriceImpactDetect @Scope = 'SWEEP', @SuppressResult = 'Y', " &
                "     @EventsProcessed = @Events OUTPUT, @ImpactsQueued = @Impacts OUTPUT",
                MySQLConnection)
                ' The batch may run for up to 600 seconds before ADO.NET gives up on it.
                MySQLCmd.CommandTimeout = 600

                ' These output parameters are declared on the client and bound inside the dynamic
                ' batch. When the IF guard skips the EXEC, nothing assigns them, so they come back
                ' as DBNull.
                Dim MyEventsParam As SqlClient.SqlParameter = MySQLCmd.Parameters.Add("@Events", SqlDbType.Int)
                MyEventsParam.Direction = ParameterDirection.Output
                Dim MyImpactsParam As SqlClient.SqlParameter = MySQLCmd.Parameters.Add("@Impacts", SqlDbType.Int)
                MyImpactsParam.Direction = ParameterDirection.Output

                MySQLCmd.ExecuteNonQuery()

                ' Example: where the procedure exists, the parameters might return 12 and 3,
                ' logged as "12 price event(s) consumed, 3 decision(s) queued". Where it does not
                ' exist, both stay DBNull and the skipped message is written instead. Only the
                ' events value is tested; the impacts value is read whenever events is set.
                If MyEventsParam.Value Is DBNull.Value OrElse MyEventsParam.Value Is Nothing Then
                    ' OBJECT_ID guard skipped the EXEC: proc not deployed on this database yet (pre-M5).
                    DoAddLog("Promotion price impact sweep skipped: pfPromotionPriceImpactDetect not deployed on this database (pre-M5).")
                Else
                    DoAddLog($"Promotion price impact sweep: {Convert.ToInt32(MyEventsParam.Value)} price event(s) consumed, {Convert.ToInt32(MyImpactsParam.Value)} decision(s) queued into the Price impacts inbox.")
                End If
            End Using
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            mySb = SyncErrorLog
        Finally
            MySQLConnection.Close()
        End Try

        If mySb IsNot Nothing Then
            Return mySb.ToString()
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Runs stored procedure pfAcDocumentMatchHVoidAllExpiredPurchaseOrder once, with AcUserID set
    ''' to PROCESS MANAGER, through a data adapter. Any result set it returns is filled into
    ''' MyDataTable. Returns an empty string on success and the whole shared SyncErrorLog text on
    ''' failure.
    ''' </summary>
    Public Function DoProcess_Void_All_Expired_Purchase_Order() As String

        Dim MyQuery As String = String.Empty
        Dim MyDataTable As New DataTable
        Dim MyConnectionString As String = FAcDBConnection.DBConnectionString

        Dim MySQLConnection As New SqlClient.SqlConnection(MyConnectionString)
        Dim mySb As New System.Text.StringBuilder

        Try
            MySQLConnection.Open()

            Dim MySQLSP As String = "pfAcDocumentMatchHVoidAllExpiredPurchaseOrder"

            Using MySQLAdapter As New SqlClient.SqlDataAdapter(MySQLSP, MySQLConnection)
                MySQLAdapter.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                MySQLAdapter.SelectCommand.CommandTimeout = 600
                MySQLAdapter.SelectCommand.Parameters.AddWithValue("AcUserID", "PROCESS MANAGER")
                MySQLAdapter.Fill(MyDataTable)
            End Using
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            mySb = SyncErrorLog
        Finally
            MySQLConnection.Close()
        End Try
        If mySb IsNot Nothing Then
            Return mySb.ToString()
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Directly updates LastSyncQuantityGrabFood from the MaxStock of the successfully synced rows.
    ''' Rows are deduplicated by business key (AcStockID + AcStockUOMID + AcLocationID + AcCompanyID + AcGrabFoodStoreID),
    ''' bulk-copied into a temp table and applied with a single UPDATE ... JOIN inside a transaction.
    ''' </summary>
    Private Sub UpdateLastSyncQuantityGrabFood(conn As SqlClient.SqlConnection, successRows As List(Of DataRow))
        ' A Nothing or empty list returns before the lock is requested, so no database work
        ' happens at all.
        If successRows Is Nothing OrElse successRows.Count = 0 Then Return

        ' Serialize this write-back with the WebAPI on the same database through an application lock,
        ' so the two never write the table concurrently.
        Dim appLockAcquired As Boolean = False
        ' appLockHeld is set before sp_getapplock executes, so Finally attempts a release even if
        ' the request throws or is refused. A release that fails is swallowed there.
        Dim appLockHeld As Boolean = False
        Dim bulkTx As SqlClient.SqlTransaction = Nothing

        Try
            ' Acquire exclusive session app lock; one lock covers the whole batch (not row by row).
            Using lockCmd As New SqlClient.SqlCommand("sp_getapplock", conn)
                lockCmd.CommandType = CommandType.StoredProcedure
                lockCmd.CommandTimeout = 60
                lockCmd.Parameters.AddWithValue("@Resource", "GrabFoodBalanceSync")
                lockCmd.Parameters.AddWithValue("@LockMode", "Exclusive")
                lockCmd.Parameters.AddWithValue("@LockOwner", "Session")
                lockCmd.Parameters.AddWithValue("@LockTimeout", 30000) ' SQL Server will wait up to 30 seconds for the lock to be available (30000 milliseconds)
                Dim lockResultParam As New SqlClient.SqlParameter("@ReturnValue", SqlDbType.Int)
                lockResultParam.Direction = ParameterDirection.ReturnValue
                lockCmd.Parameters.Add(lockResultParam)
                appLockHeld = True
                lockCmd.ExecuteNonQuery()
                ' sp_getapplock returns 0 or 1 when the lock is granted, either at once or after
                ' waiting, and a negative code on timeout, cancellation, deadlock or error. Any
                ' value at or above zero therefore counts as acquired. Example: a wait past 30000
                ' ms returns -1, and the write-back is skipped.
                appLockAcquired = Convert.ToInt32(lockResultParam.Value) >= 0
            End Using

            If Not appLockAcquired Then
                ' Lock not granted: skip the write-back this run; the next run retries.
                DoAddLog("Could not acquire GrabFoodBalanceSync lock (WebAPI is writing). Quantity write-back skipped; will retry next run.")
                ' This Return still passes through Finally, which runs the temp-table drop and the
                ' release call.
                Return
            End If

            ' The temp-table creation, the bulk copy and the UPDATE all run on this transaction. A
            ' failure in any of them rolls back the whole batch, so LastSyncQuantityGrabFood
            ' changes for every deduplicated row or for none.
            bulkTx = conn.BeginTransaction()

            ' Create temp table (transactional so TRUNCATE/INSERT can roll back on failure)
            Using cmd As New SqlClient.SqlCommand("
        IF OBJECT_ID('tempdb..#GF_Success') IS NOT NULL DROP TABLE #GF_Success;
        CREATE TABLE #GF_Success(
            AcStockID NVARCHAR(20) COLLATE DATABASE_DEFAULT,
            AcStockUOMID NVARCHAR(20) COLLATE DATABASE_DEFAULT,
            AcLocationID NVARCHAR(20) COLLATE DATABASE_DEFAULT,
            AcCompanyID NVARCHAR(20) COLLATE DATABASE_DEFAULT,
            AcGrabFoodStoreID NVARCHAR(20) COLLATE DATABASE_DEFAULT,
            LastQty NUMERIC(18, 4)
        );", conn, bulkTx)
                cmd.CommandTimeout = 120
                cmd.ExecuteNonQuery()
            End Using

            ' Build DataTable for bulk insert
            Dim dt As New DataTable()
            dt.Columns.Add("AcStockID", GetType(String))
            dt.Columns.Add("AcStockUOMID", GetType(String))
            dt.Columns.Add("AcLocationID", GetType(String))
            dt.Columns.Add("AcCompanyID", GetType(String))
            dt.Columns.Add("AcGrabFoodStoreID", GetType(String))
            dt.Columns.Add("LastQty", GetType(Decimal))

            ' Keys are compared ignoring case, and the first row for a key wins. For example,
            ' S1|PCS|L1|C1|ST1 arriving after s1|pcs|l1|c1|st1 is skipped even if its MaxStock
            ' differs. This keeps the temp table to one row per target key, so the UPDATE join
            ' meets each target row at most once.
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each row As DataRow In successRows
                Dim key As String = row("AcStockID").ToString() & "|" & row("AcStockUOMID").ToString() & "|" &
                            row("AcLocationID").ToString() & "|" & row("AcCompanyID").ToString() & "|" &
                            row("AcGrabFoodStoreID").ToString()
                If Not seen.Add(key) Then Continue For ' skip duplicate
                Dim qty As Decimal = 0D
                ' A DBNull MaxStock is written as 0 rather than skipping the row, so that item's
                ' last synced quantity becomes zero.
                If Not IsDBNull(row("MaxStock")) Then qty = Convert.ToDecimal(row("MaxStock"))
                dt.Rows.Add(row("AcStockID").ToString(), row("AcStockUOMID").ToString(),
                            row("AcLocationID").ToString(), row("AcCompanyID").ToString(),
                            row("AcGrabFoodStoreID").ToString(), qty)
            Next

            ' Bulk insert (transactional)
            Using bulkCopy As New SqlClient.SqlBulkCopy(conn, SqlClient.SqlBulkCopyOptions.Default, bulkTx)
                bulkCopy.DestinationTableName = "#GF_Success"
                bulkCopy.BulkCopyTimeout = 120
                bulkCopy.WriteToServer(dt)
            End Using

            ' Update synced rows
            Using cmd As New SqlClient.SqlCommand("
        UPDATE t
        SET t.LastSyncQuantityGrabFood = s.LastQty,
            t.EditDate = GETDATE()
        FROM AcGrabFoodItemBalanceLocation t
        JOIN #GF_Success s
          ON t.AcStockID = s.AcStockID
         AND t.AcStockUOMID = s.AcStockUOMID
         AND t.AcLocationID = s.AcLocationID
         AND t.AcCompanyID = s.AcCompanyID
         AND t.AcGrabFoodStoreID = s.AcGrabFoodStoreID;", conn, bulkTx)
                cmd.CommandTimeout = 120
                cmd.ExecuteNonQuery()
            End Using
            bulkTx.Commit()

        Catch ex As Exception
            ' Rollback has its own Try because it can throw when the transaction is already gone,
            ' and that must not hide the original error logged below. The failure goes to both
            ' SyncErrorLog and the process log and is not rethrown, so the caller carries on.
            Try
                If bulkTx IsNot Nothing Then bulkTx.Rollback()
            Catch
            End Try
            SyncErrorLog.AppendLine("Failed to update LastSyncQuantityGrabFood: " & ex.Message)
            DoAddLog("Failed to update LastSyncQuantityGrabFood: " & ex.Message)
        Finally
            ' The transaction is disposed before the cleanup commands run, so the drop and the
            ' unlock below execute outside any transaction on the same connection.
            If bulkTx IsNot Nothing Then bulkTx.Dispose()

            ' Drop #GF_Success (connection-scoped temp table outlives the transaction).
            Try
                ' Cleanup errors are swallowed, so a failing drop cannot replace the outcome
                ' already logged or stop the lock release that follows.
                Using cleanupCmd As New SqlClient.SqlCommand(
                    "IF OBJECT_ID('tempdb..#GF_Success') IS NOT NULL DROP TABLE #GF_Success;", conn)
                    cleanupCmd.CommandTimeout = 60
                    cleanupCmd.ExecuteNonQuery()
                End Using
            Catch
            End Try

            ' Release the write-back lock only if we requested it.
            If appLockHeld Then
                Try
                    ' The release uses the same resource name and Session owner as the request. If
                    ' it fails, the lock stays with the session until that session ends.
                    Using unlockCmd As New SqlClient.SqlCommand("sp_releaseapplock", conn)
                        unlockCmd.CommandType = CommandType.StoredProcedure
                        unlockCmd.CommandTimeout = 60
                        unlockCmd.Parameters.AddWithValue("@Resource", "GrabFoodBalanceSync")
                        unlockCmd.Parameters.AddWithValue("@LockOwner", "Session")
                        unlockCmd.ExecuteNonQuery()
                    End Using
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Extracts the available error context -- HTTP status, Grab reason/message and (when it
    ''' carries extra fields) the raw body -- from a Grab HTTP response. A body that adds nothing
    ''' beyond status+reason+message is dropped; long bodies are capped so the text stays readable.
    ''' </summary>
    Private Shared Function DescribeGrabFailure(Response As Net.Http.HttpResponseMessage) As String
        ' Example: a 400 response whose body is {"reason":"invalid_argument","message":"bad id"}
        ' yields "HTTP 400 Bad Request - invalid_argument: bad id". Add a third field to that
        ' body, and the raw body follows on a new line.
        If Response Is Nothing Then Return "No response from Grab."

        Dim Base As String = $"HTTP {CInt(Response.StatusCode)} {Response.ReasonPhrase}"

        Dim Body As String = String.Empty
        Try
            If Response.Content IsNot Nothing Then
                ' The body is read synchronously by blocking on the task for up to 5000 ms. A read
                ' that throws, including the AggregateException raised through Result, is caught
                ' and reported after the status line instead of propagating.
                Dim R As Task(Of String) = Response.Content.ReadAsStringAsync()
                If Not R.Wait(5000) Then Return Base & " (timed out reading the response body)"
                Body = R.Result
            End If
        Catch ex As Exception
            Return Base & " (response body could not be read: " & ex.Message & ")"
        End Try

        If String.IsNullOrWhiteSpace(Body) Then Return Base & " (empty response body)"
        Body = Body.Trim()

        ' Grab's JSON error shape carries "reason" and "message".
        Try
            ' Parse throws on non-JSON text or on a JSON array, and the empty Catch then sends the
            ' text to the raw-body fallback below. A missing field gives Nothing, which
            ' Convert.ToString turns into an empty string, so a body with only a message yields
            ' "... - : message".
            Dim JSON As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(Body)
            Dim Reason As String = Convert.ToString(JSON("reason"))
            Dim Message As String = Convert.ToString(JSON("message"))
            If Not String.IsNullOrWhiteSpace(Reason) OrElse Not String.IsNullOrWhiteSpace(Message) Then
                Dim Summary As String = $"{Base} - {Reason}: {Message}".Trim()
                ' A body that carries ONLY reason/message is fully captured by the sentence above;
                ' re-echoing the raw JSON verbatim just adds noise. Only surface the raw body when
                ' it carries extra fields a dev may need to diagnose the failure.
                Dim HasExtraFields As Boolean = False
                For Each P As Newtonsoft.Json.Linq.JProperty In JSON.Properties()
                    If P.Name <> "reason" AndAlso P.Name <> "message" Then
                        HasExtraFields = True
                        Exit For
                    End If
                Next
                If Not HasExtraFields Then Return Summary
                Dim BodyText As String = Body
                ' Bodies with extra fields are capped at 1000 characters plus "...", twice the cap
                ' used for bodies that lack the reason/message shape.
                If BodyText.Length > 1000 Then BodyText = BodyText.Substring(0, 1000) & "..."
                Return Summary & vbCrLf & "Grab body: " & BodyText
            End If
        Catch
        End Try

        ' Reached for non-JSON bodies and for JSON with neither a non-blank reason nor a non-blank
        ' message. The raw text is capped at 500 characters plus "...".
        If Body.Length > 500 Then Body = Body.Substring(0, 500) & "..."
        Return Base & " - " & Body
    End Function

    ''' <summary>
    ''' The same extraction for callers holding the raw command exception rather than the HTTP
    ''' response: reads the HTTP response carried by a GrabMart or GrabFood SmartGrabAPI_WebException.
    ''' </summary>
    Private Shared Function DescribeGrabFailure(ex As Exception) As String
        ' Only the exception itself is checked, not its InnerException, so a web exception wrapped
        ' inside another exception reports no detail. The GrabMart type is tried first, and the
        ' GrabFood type only when that gives no response.
        If ex Is Nothing Then Return String.Empty
        Dim Response As Net.Http.HttpResponseMessage = Nothing
        Dim WebEx As SmartGrabMartAPI.SmartGrabAPI_WebException = TryCast(ex, SmartGrabMartAPI.SmartGrabAPI_WebException)
        If WebEx IsNot Nothing Then Response = WebEx.HttpResponseMessage
        If Response Is Nothing Then
            Dim GoFoodEx As SmartGrabFoodAPI.SmartGrabAPI_WebException = TryCast(ex, SmartGrabFoodAPI.SmartGrabAPI_WebException)
            If GoFoodEx IsNot Nothing Then Response = GoFoodEx.HttpResponseMessage
        End If
        ' The distinct "none" text lets the logs tell a non-HTTP failure apart from an HTTP one,
        ' while a Nothing exception yields an empty string.
        If Response Is Nothing Then Return "Grab detail: none - the failure did not come from a Grab HTTP response."
        Return "Grab detail: " & DescribeGrabFailure(Response)
    End Function

    ''' <summary>
    ''' Records one store's campaign sync status through
    ''' pfAcGrabFoodCampaignMSyncStatusAddNewUpdateExists, always as user PROCESS MANAGER, and
    ''' returns True once the call completes. Any exception, including a failing procedure, is
    ''' swallowed and reported only as False, with nothing logged.
    ''' </summary>
    Public Function DoUpdateInsertAcGrabFoodCampaignMSyncState(myConnection As SqlClient.SqlConnection, AcGrabFoodCampaignID As String, AcGrabFoodStoreID As String, Operation As String, Optional GrabFoodCampaignID As String = "", Optional ResponseM As String = "") As Boolean
        Dim Result As Boolean
        Try
            Using CmdInsertUpdate As New SqlClient.SqlCommand("pfAcGrabFoodCampaignMSyncStatusAddNewUpdateExists", myConnection)

                CmdInsertUpdate.CommandType = CommandType.StoredProcedure
                CmdInsertUpdate.CommandTimeout = 300

                ' The caller's AcGrabFoodCampaignID is sent as @AcGrabFoodCampaignMID.
                CmdInsertUpdate.Parameters.AddWithValue("@AcGrabFoodCampaignMID", AcGrabFoodCampaignID)
                CmdInsertUpdate.Parameters.AddWithValue("@AcGrabFoodStoreID", AcGrabFoodStoreID)
                CmdInsertUpdate.Parameters.AddWithValue("@Operation", Operation)
                CmdInsertUpdate.Parameters.AddWithValue("@User", "PROCESS MANAGER")

                ' The remote campaign ID is passed only for CREATE, DELETE and UPDATE; for any
                ' other Operation value the parameter is left off the call entirely.
                ' @ResponseMessage is likewise left off when ResponseM is empty or Nothing.
                If Operation = "CREATE" OrElse Operation = "DELETE" OrElse Operation = "UPDATE" Then
                    CmdInsertUpdate.Parameters.AddWithValue("@GrabFoodCampaignID", GrabFoodCampaignID)
                End If

                If Not String.IsNullOrEmpty(ResponseM) Then
                    CmdInsertUpdate.Parameters.AddWithValue("@ResponseMessage", ResponseM)
                End If

                CmdInsertUpdate.ExecuteNonQuery()
            End Using

            Result = True

        Catch ex As Exception
            Result = False
        End Try
        Return Result

    End Function

    ''' <summary>
    ''' Same as the food variant, but against pfAcGrabMartCampaignMSyncStatusAddNewUpdateExists with
    ''' the mart store and campaign parameters. It also returns False on any exception and logs
    ''' nothing.
    ''' </summary>
    Public Function DoUpdateInsertAcGrabMartCampaignMSyncState(myConnection As SqlClient.SqlConnection, AcGrabMartCampaignID As String, AcGrabMartStoreID As String, Operation As String, Optional GrabMartCampaignID As String = "", Optional ResponseM As String = "") As Boolean
        Dim Result As Boolean
        Try
            Using CmdInsertUpdate As New SqlClient.SqlCommand("pfAcGrabMartCampaignMSyncStatusAddNewUpdateExists", myConnection)

                CmdInsertUpdate.CommandType = CommandType.StoredProcedure
                CmdInsertUpdate.CommandTimeout = 300

                CmdInsertUpdate.Parameters.AddWithValue("@AcGrabMartCampaignMID", AcGrabMartCampaignID)
                CmdInsertUpdate.Parameters.AddWithValue("@AcGrabMartStoreID", AcGrabMartStoreID)
                CmdInsertUpdate.Parameters.AddWithValue("@Operation", Operation)
                CmdInsertUpdate.Parameters.AddWithValue("@User", "PROCESS MANAGER")

                ' As in the food variant, @GrabMartCampaignID is sent only for these three
                ' operations, and @ResponseMessage only when ResponseM is non-empty.
                If Operation = "CREATE" OrElse Operation = "DELETE" OrElse Operation = "UPDATE" Then
                    CmdInsertUpdate.Parameters.AddWithValue("@GrabMartCampaignID", GrabMartCampaignID)
                End If

                If Not String.IsNullOrEmpty(ResponseM) Then
                    CmdInsertUpdate.Parameters.AddWithValue("@ResponseMessage", ResponseM)
                End If

                CmdInsertUpdate.ExecuteNonQuery()
            End Using

            Result = True

        Catch ex As Exception
            Result = False
        End Try
        Return Result

    End Function

End Class

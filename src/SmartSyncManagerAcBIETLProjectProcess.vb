' Runs one or more ETL projects whose IDs are listed in CustomScripts, separated by semicolons,
' and executes each project's task SQL against the accounting database. For each project it opens
' the shared connection and loads the active auto tasks through a stored procedure. For every task
' it then writes a PROCESSING entry, runs the task's SQL, writes the final SUCCESS or FAILED
' entry, and adds a batch log row. All projects in one call share one batch ID, while the task
' sequence restarts at 1 for each project. Progress goes to mmProcessLog, lblProgress and
' pbarMaster, and errors go to SyncErrorLog.
Imports System.Data.SqlClient
Imports System.Web

Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls

Imports SmartAccLibrary

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' The result reflects only the last project processed, because ret is reassigned on every pass
    ''' of the outer loop. True means that project reached the end of its task list without an
    ''' exception escaping to the project-level handler.
    ''' </summary>
    Public Function DoProcess_BI_ETL_PROJECT() As Boolean
        Dim ret As Boolean = False

        ' This one table is cleared before each project's Fill, so rows from earlier projects
        ' do not carry into later runs.
        Dim dt As New DataTable


        ' One connection object serves every project: it is opened at the start of each project
        ' and closed in that project's Finally, so each later Open works on a closed connection.
        Dim acCon As New SqlConnection(FAcDBConnection.DBConnectionString)

        ' An empty CustomScripts still yields one element, an empty string, so the loop runs once.
        ' A trailing semicolon likewise adds an empty ID that is processed as a project of its
        ' own.
        Dim projectMIDArray As String() = CustomScripts.Split(";"c)

        ' Built once per call from the current date as yyyyMMdd, a dash, and the first six
        ' characters of a new GUID, so every project and task in this run is logged under the same
        ' batch ID.
        Dim lProcessBatchID As String = String.Format("{0}-{1}", Today.ToString("yyyyMMdd"), Guid.NewGuid.ToString.Substring(0, 6))

        For Each lAcBIETLProjectMID As String In projectMIDArray
            lAcBIETLProjectMID = lAcBIETLProjectMID.Trim

            Dim lProjectTitle1 As String = String.Format("Running ETL Project: {0}...", lAcBIETLProjectMID)

            ' The rule lines are twice the title's length: for project ID "P1" the title has 26
            ' characters, so 52 dashes are drawn above and below it.
            mmProcessLog.AppendText(String.Format("{0}{0}{1}{0}", vbCrLf, StrDup(lProjectTitle1.Length * 2, "-")))

            mmProcessLog.AppendText(String.Format("Running ETL Project: {0}...", lAcBIETLProjectMID))

            mmProcessLog.AppendText(String.Format("{0}{1}{0}{0}", vbCrLf, StrDup(lProjectTitle1.Length * 2, "-")))

            ' Lets the form repaint the log before the blocking database calls start.
            Application.DoEvents()

            Try
                acCon.Open()

                Dim selectSQL As String = "pfGetAcBIETLProjectTaskAsForActiveAutoTaskByProjectID"
                Using da1 As New SqlClient.SqlDataAdapter(selectSQL, acCon)
                    da1.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Loading the task list may take up to 600 seconds before the adapter gives
                    ' up.
                    da1.SelectCommand.CommandTimeout = 600
                    da1.SelectCommand.Parameters.AddWithValue("AcBIETLProjectMID", lAcBIETLProjectMID)
                    dt.Clear()
                    da1.Fill(dt)
                End Using

                Dim pFilter As New SymeTra("AcBIETLProjectMID = @AcBIETLProjectMID#s")
                pFilter.SetParameter("AcBIETLProjectMID", lAcBIETLProjectMID, True)

                ' The rows are filtered again on the project ID and sorted by project,
                ' ItemDisplaySeq and then task MID. This sort fixes the order in which the tasks
                ' run, so tasks with the same display sequence run in task-ID order.
                Dim results() As DataRow = dt.Select(pFilter.GenerateScript(False), "AcBIETLProjectMID, ItemDisplaySeq, AcBIETLTaskMID")

                Dim lAcCompanyID As String = String.Empty

                Dim lAcBIETLProjectTaskAsID As String = String.Empty
                Dim lAcBIETLTaskMID As String = String.Empty
                Dim lTaskSQL As String = String.Empty
                Dim lTaskRemark As String = String.Empty

                Dim lAcBIETLTaskMDesc As String = String.Empty

                Dim lItemDisplaySeq As Decimal = 1

                Dim lLastSyncDate As Date = Now
                Dim lSyncStartTime As DateTime = Now
                Dim lSyncEndTime As DateTime = Now
                Dim lSyncStatus As String = "NEW"

                Dim lSyncLog As String = String.Empty
                Dim lErrorLog As String = String.Empty
                Dim lActivity As String = String.Empty

                ' Restarts at 1 for each project because it is declared inside the project's Try.
                ' It serves both as the [n/total] counter and as the ProcessBatchSeq value.
                Dim lTaskSeq As Integer = 1
                Dim lRecordCount As Integer = results.Length

                pbarMaster.Position = 0
                ' The maximum is this project's task count, and the position advances before each
                ' task, so the bar is full when the last task starts.
                pbarMaster.Properties.Maximum = lRecordCount

                For Each r As DataRow In results
                    lAcCompanyID = r.Item("AcCompanyID").ToString

                    lAcBIETLProjectMID = r.Item("AcBIETLProjectMID").ToString
                    lAcBIETLTaskMID = r.Item("AcBIETLTaskMID").ToString
                    lAcBIETLProjectTaskAsID = r.Item("AcBIETLProjectTaskAsID").ToString
                    lTaskSQL = r.Item("TaskSQL").ToString
                    lTaskRemark = r.Item("TaskRemark").ToString

                    lAcBIETLTaskMDesc = r.Item("AcBIETLTaskMDesc").ToString

                    lItemDisplaySeq = Convert.ToDecimal(r.Item("ItemDisplaySeq"))

                    lLastSyncDate = Now
                    ' Start and end times are taken when each task begins; the end time is
                    ' overwritten in the Finally once the task SQL returns or fails.
                    lSyncStartTime = Now
                    lSyncEndTime = Now
                    lSyncStatus = "PROCESSING"

                    lSyncLog = String.Empty
                    lErrorLog = String.Empty

                    pbarMaster.Position += 1

                    ' Holds the same text as the progress label without the "Running" prefix, and
                    ' is written to SyncErrorLog as context when the task fails.
                    lActivity = String.Format("ETL Task: {0} ; {1} (Project: {2}; Task Seq: {3})... [{4}/{5}]", lAcBIETLTaskMID, lAcBIETLTaskMDesc, lAcBIETLProjectMID, lItemDisplaySeq.ToString, lTaskSeq.ToString, lRecordCount.ToString)

                    lblProgress.Text = String.Format("Running ETL Task: {0} ; {1} (Project: {2}; Task Seq: {3})... [{4}/{5}]", lAcBIETLTaskMID, lAcBIETLTaskMDesc, lAcBIETLProjectMID, lItemDisplaySeq.ToString, lTaskSeq.ToString, lRecordCount.ToString)

                    mmProcessLog.AppendText(vbCrLf)
                    mmProcessLog.AppendText(lblProgress.Text)

                    Application.DoEvents()

                    Try

                        Using acComm As New SqlClient.SqlCommand
                            With acComm
                                .Connection = acCon
                                .CommandTimeout = 3600
                                .CommandType = CommandType.Text
                                ' Marks the task as PROCESSING before its SQL runs. If this call
                                ' throws, the task SQL is skipped, and the Catch and Finally below
                                ' still record the task as FAILED.
                                .CommandText = "EXEC pfSetAcBIETLProjectTaskAsProcessLog @AcBIETLProjectMID, @AcBIETLTaskMID, @AcBIETLProjectTaskAsID, @LastSyncDate, @SyncStartTime, @SyncEndTime, @SyncStatus, @SyncTriggerMethod, @SyncBy, @SyncLog"

                                .Parameters.AddWithValue("AcBIETLProjectMID", lAcBIETLProjectMID)
                                .Parameters.AddWithValue("AcBIETLTaskMID", lAcBIETLTaskMID)
                                .Parameters.AddWithValue("AcBIETLProjectTaskAsID", lAcBIETLProjectTaskAsID)

                                .Parameters.AddWithValue("LastSyncDate", lLastSyncDate)
                                .Parameters.AddWithValue("SyncStartTime", lSyncStartTime)
                                .Parameters.AddWithValue("SyncEndTime", lSyncEndTime)
                                .Parameters.AddWithValue("SyncStatus", lSyncStatus)
                                .Parameters.AddWithValue("SyncTriggerMethod", MySyncTriggerMethod.ToString)
                                .Parameters.AddWithValue("SyncBy", "PROCESS MANAGER")
                                .Parameters.AddWithValue("SyncLog", lSyncLog)

                                .ExecuteNonQuery()
                            End With
                        End Using

                        Using acComm As New SqlClient.SqlCommand
                            With acComm
                                .Connection = acCon
                                ' The task SQL is allowed 36000 seconds (ten hours), ten times the
                                ' 3600 seconds given to each log call.
                                .CommandTimeout = 36000
                                .CommandType = CommandType.Text
                                .CommandText = lTaskSQL

                                .ExecuteNonQuery()
                            End With
                        End Using

                    Catch ex As Exception
                        ' This message is the flag that the Finally and the batch log row test to
                        ' choose FAILED or SUCCESS. The loop does not stop here, so the next task
                        ' still runs.
                        lErrorLog = ex.Message
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine(ex.Message)
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine(lActivity)
                    Finally

                        ' Set in the Finally so the end time is recorded for both success and
                        ' failure.
                        lSyncEndTime = Now

                        If lErrorLog <> String.Empty Then
                            lSyncStatus = "FAILED"
                            lSyncLog = lErrorLog

                            lblProgress.Text = String.Format("Failed: {0}", lErrorLog)
                            mmProcessLog.AppendText(vbCrLf)
                            mmProcessLog.AppendText(String.Format("Failed: {0}", lErrorLog))
                            mmProcessLog.AppendText(vbCrLf)
                            Application.DoEvents()
                        Else
                            lSyncStatus = "SUCCESS"

                            lblProgress.Text = String.Format("Success")
                            mmProcessLog.AppendText(vbCrLf)
                            mmProcessLog.AppendText(String.Format("Success"))
                            mmProcessLog.AppendText(vbCrLf)
                            Application.DoEvents()
                        End If

                        ' Writes the final status for the same task assignment. This call sits
                        ' outside the inner Catch, so if it throws, the project-level handler
                        ' catches it and the project's remaining tasks are not run.
                        Using acComm As New SqlClient.SqlCommand
                            With acComm
                                .Connection = acCon
                                .CommandTimeout = 3600
                                .CommandType = CommandType.Text
                                .CommandText = "EXEC pfSetAcBIETLProjectTaskAsProcessLog @AcBIETLProjectMID, @AcBIETLTaskMID, @AcBIETLProjectTaskAsID, @LastSyncDate, @SyncStartTime, @SyncEndTime, @SyncStatus, @SyncTriggerMethod, @SyncBy, @SyncLog"

                                .Parameters.AddWithValue("AcBIETLProjectMID", lAcBIETLProjectMID)
                                .Parameters.AddWithValue("AcBIETLTaskMID", lAcBIETLTaskMID)
                                .Parameters.AddWithValue("AcBIETLProjectTaskAsID", lAcBIETLProjectTaskAsID)

                                .Parameters.AddWithValue("LastSyncDate", lLastSyncDate)
                                .Parameters.AddWithValue("SyncStartTime", lSyncStartTime)
                                .Parameters.AddWithValue("SyncEndTime", lSyncEndTime)
                                .Parameters.AddWithValue("SyncStatus", lSyncStatus)
                                .Parameters.AddWithValue("SyncTriggerMethod", MySyncTriggerMethod.ToString)
                                .Parameters.AddWithValue("SyncBy", "PROCESS MANAGER")
                                .Parameters.AddWithValue("SyncLog", lSyncLog)

                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Try

                    ' Adds one batch log row per task, keyed by this run's batch ID and the task's
                    ' sequence number. As with the Finally call, an exception here ends the
                    ' current project.
                    Using acComm As New SqlClient.SqlCommand
                        With acComm
                            .Connection = acCon
                            .CommandTimeout = 3600
                            .CommandType = CommandType.Text
                            .CommandText = "EXEC pfAcBIETLProjectTaskLogMAddNewUpdateExists @AcBIETLProjectMID, @AcBIETLTaskMID, @AcCompanyID, @ProcessBatchID, @ProcessBatchSeq, @ProcessDate, @ProcessStartTime, @ProcessEndTime, @ProcessedFileName, @RecordPresented, @RecordProcessed, @RecordRejected, @RecordLog, @ProcessedFileContent, @AcUserID"

                            .Parameters.AddWithValue("AcBIETLProjectMID", lAcBIETLProjectMID)
                            .Parameters.AddWithValue("AcBIETLTaskMID", lAcBIETLTaskMID)
                            .Parameters.AddWithValue("AcCompanyID", lAcCompanyID)

                            .Parameters.AddWithValue("ProcessBatchID", lProcessBatchID)
                            .Parameters.AddWithValue("ProcessBatchSeq", lTaskSeq)
                            ' ProcessDate is the date part of the task's start time.
                            .Parameters.AddWithValue("ProcessDate", lSyncStartTime.Date)
                            .Parameters.AddWithValue("ProcessStartTime", lSyncStartTime)
                            .Parameters.AddWithValue("ProcessEndTime", lSyncEndTime)

                            ' The task-assignment ID goes into the file-name column, and the task
                            ' SQL goes into the file-content column below.
                            .Parameters.AddWithValue("ProcessedFileName", lAcBIETLProjectTaskAsID)

                            ' Each task counts as one record. A failure logs 1 presented, 0
                            ' processed and 1 rejected, with a RecordLog such as "FAILED:
                            ' <message>". A success logs 1, 1 and 0 with "SUCCESS".
                            If lErrorLog <> String.Empty Then
                                .Parameters.AddWithValue("RecordPresented", 1)
                                .Parameters.AddWithValue("RecordProcessed", 0)
                                .Parameters.AddWithValue("RecordRejected", 1)
                                .Parameters.AddWithValue("RecordLog", String.Format("{0}: {1}", lSyncStatus, lSyncLog))
                            Else
                                .Parameters.AddWithValue("RecordPresented", 1)
                                .Parameters.AddWithValue("RecordProcessed", 1)
                                .Parameters.AddWithValue("RecordRejected", 0)
                                .Parameters.AddWithValue("RecordLog", String.Format("{0}", lSyncStatus))
                            End If

                            .Parameters.AddWithValue("ProcessedFileContent", lTaskSQL)
                            .Parameters.AddWithValue("AcUserID", "PROCESS MANAGER")

                            .ExecuteNonQuery()
                        End With
                    End Using

                    lTaskSeq += 1
                Next


                ' Reached only when every task of this project was logged without an exception
                ' escaping the inner Try.
                ret = True

            Catch ex As Exception
                ' The project's remaining tasks are skipped, but the outer loop goes on with the
                ' next project ID.
                ret = False
                SyncErrorLog.AppendLine()
                SyncErrorLog.AppendLine()
                SyncErrorLog.AppendLine(ex.Message)
                SyncErrorLog.AppendLine()
                SyncErrorLog.AppendLine(String.Format("ETL Project: {0}", lAcBIETLProjectMID))
            Finally
                ' Closing rather than disposing lets the next project reopen the same connection
                ' object.
                acCon.Close()
            End Try

        Next

        mmProcessLog.AppendText(String.Format("{0}{0}", vbCrLf))

        Return ret

    End Function


End Class

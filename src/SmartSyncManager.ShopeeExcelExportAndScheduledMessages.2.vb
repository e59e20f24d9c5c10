' Runs two batch jobs that deliver scheduled report messages, one by email and one by Whatsapp,
' and record each outcome in the database. Each job opens one connection, fetches every schedule
' row due at the current time, and then works through the rows one at a time. For each row it
' loads recipients, data source definitions, company and user profiles and the report data into a
' schedule manager object, builds the report and sends it. It then writes the result back to the
' matching detail row. A failure on one row is caught, recorded as FAILED with a higher retry
' count, and the loop moves on. Progress is shown through the progress bar, the label and
' DoAddLog, and error text is collected in SyncErrorLog.
Imports System.Data.SqlClient

Partial Public Class SmartSyncManager

#Region "Instance Properties"
    ''' <summary>
    ''' Decides whether processed detail rows are stamped AUTO (when AutoRun) or MANUAL (for any
    ''' other trigger value).
    ''' </summary>
    Property MySyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum
    ''' <summary>
    ''' Must be assigned before either job runs, because both jobs reset and advance it for each
    ''' pending row without a null check.
    ''' </summary>
    Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Must be assigned before either job runs; it shows the current row's progress text, which is
    ''' also sent to DoAddLog, and is reset to "-" when the job ends.
    ''' </summary>
    Property lblProgress As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' Collects exception messages from both jobs, one line per failure, whether the failure is on
    ''' a single row or on the whole run; it must be created before either job is called.
    ''' </summary>
    Property SyncErrorLog As System.Text.StringBuilder
#End Region

#Region "Sync Tasks"
    ''' <summary>
    ''' Returns True only if the pending list was fetched and every row went through all ten steps
    ''' without an exception. One failing row makes the result False, but the remaining rows are
    ''' still processed.
    ''' </summary>
    Public Function DoProcess_Send_Scheduled_Emails() As Boolean
        ' Starts False so that a failure while opening the connection or fetching the pending list
        ' returns False.
        DoProcess_Send_Scheduled_Emails = False

        Dim tablePendingScheduledEmail As New DataTable
        ' This single connection is opened once and shared by every query and update in the run,
        ' including those inside the per-row loop; the Finally block closes it.
        Dim sqlConnAcc As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            sqlConnAcc.Open()

            ' The procedure is called through a text batch with the current local time, so which
            ' schedules count as pending is decided on the server relative to that moment.
            Dim SQL As String = "EXEC pfGetPendingScheduledEmail @ScheduleDateTime"
            Using sqlComd As New SqlDataAdapter(SQL, sqlConnAcc)
                sqlComd.SelectCommand.CommandType = CommandType.Text
                ' 600 seconds, that is ten minutes, per command; every query in both jobs uses the
                ' same limit.
                sqlComd.SelectCommand.CommandTimeout = 600
                sqlComd.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now())
                sqlComd.Fill(tablePendingScheduledEmail)
            End Using

            ' Set True only after the pending list loads; from here on, only a row failure or a
            ' later outer exception turns it back to False.
            DoProcess_Send_Scheduled_Emails = True

            Dim intProcessCount = 0
            Dim intTotalCount As Integer = tablePendingScheduledEmail.Rows.Count
            Me.pbarMaster.Position = 0
            ' The bar's maximum equals the row count and it is advanced once per row, so after 3
            ' of 5 rows it sits at position 3 of 5.
            Me.pbarMaster.Properties.Maximum = intTotalCount

            For Each rowTask As DataRow In tablePendingScheduledEmail.Rows

                Dim strAcCompanyID As String = rowTask("AcCompanyID").ToString()
                Dim strAcEmailScheduleMID As String = rowTask("AcEmailScheduleMID").ToString()
                Dim datScheduleDateTime As DateTime = Convert.ToDateTime(rowTask("ScheduleDateTime"))
                Dim strReportTitle As String = rowTask("ReportTitle").ToString

                ' Only the exact text "Y" enables sending with empty data; any other value,
                ' including a lower-case "y", gives False.
                Dim blnEnableSendWithEmptyData As Boolean = IIf(rowTask("EnableEmailSendWithEmptyData").ToString() = "Y", True, False)

                ' Becomes True only when the MasterData source returns at least one row. It is
                ' passed to DoReport_SendEmail and also chooses the process log text.
                Dim blnHasEmptyReportDataSource As Boolean = False

                ' Captured before any work on the row, so it marks when processing of this row
                ' began; the send end time is taken separately at save time.
                Dim ProcessDateTime As DateTime = Now()

                intProcessCount = intProcessCount + 1
                Me.lblProgress.Text = $"Sending scheduled email: {strAcEmailScheduleMID} scheduled on {datScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss")} for report [{strReportTitle}]...[{intProcessCount.ToString}/{intTotalCount.ToString}]"
                Me.DoAddLog(Me.lblProgress.Text)

                Me.pbarMaster.Position += 1
                ' Lets the form repaint the label and progress bar during this long,
                ' single-threaded loop.
                Application.DoEvents()

                ' The manager is built from the pending row, and its EmailHeader supplies the keys
                ' (schedule ID, item number, company, user) used by every later query for this
                ' row.
                Dim clsTask = New SmartEmailScheduleManager(rowTask)
                ' Exceptions in steps 1 to 10 are caught per row, so one bad schedule is recorded
                ' as FAILED without stopping the rest of the batch.
                Try
                    Me.DoAddLog($"  Preparing email recipients...[1/10]")
                    Dim tableEmailRecipients As New DataTable
                    ' Recipients are keyed by schedule ID and company and handed to the manager
                    ' before anything is built, so the send step has addresses to use.
                    Dim strSQLRecipients As String = "EXEC pfGetPendingScheduledEmailRecipient @AcEmailScheduleMID, @AcCompanyID"
                    Using sqlComd As New SqlDataAdapter(strSQLRecipients, sqlConnAcc)
                        sqlComd.SelectCommand.CommandType = CommandType.Text
                        sqlComd.SelectCommand.CommandTimeout = 600
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcEmailScheduleMID", clsTask.EmailHeader.AcEmailScheduleMID)
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcCompanyID", clsTask.EmailHeader.AcCompanyID)
                        sqlComd.Fill(tableEmailRecipients)
                    End Using
                    clsTask.DoAddEmailRecipients(tableEmailRecipients)

                    Me.DoAddLog($"  Preparing email data sources...[2/10]")
                    ' Returns the list of data sources for this schedule item. Each entry carries
                    ' a name and a query, and the entries drive the loop in step 6.
                    Dim strSQLDataSource As String = "EXEC pfGetPendingScheduledEmailReportDataSource @AcEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim tableEmailDataSource As New DataTable
                    Using sqlComd As New SqlDataAdapter(strSQLDataSource, sqlConnAcc)
                        sqlComd.SelectCommand.CommandType = CommandType.Text
                        sqlComd.SelectCommand.CommandTimeout = 600
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcEmailScheduleMID", clsTask.EmailHeader.AcEmailScheduleMID)
                        sqlComd.SelectCommand.Parameters.AddWithValue("ItemNo", clsTask.EmailHeader.ItemNo)
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcCompanyID", clsTask.EmailHeader.AcCompanyID)
                        sqlComd.Fill(tableEmailDataSource)
                    End Using
                    clsTask.DoAddEmailReportDataSources(tableEmailDataSource)

                    Me.DoAddLog($"  Preparing report dataset (Company Profile)...[3/10]")
                    ' Company profile rows for the header's company; this table and the user
                    ' profile are loaded into the manager under fixed names in the next steps.
                    Dim strReportDataSQLCompanyProfile As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim tableReportDataCompanyProfile As New DataTable
                    Using sqlComd As New SqlDataAdapter(strReportDataSQLCompanyProfile, sqlConnAcc)
                        sqlComd.SelectCommand.CommandType = CommandType.Text
                        sqlComd.SelectCommand.CommandTimeout = 600
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcCompanyID", clsTask.EmailHeader.AcCompanyID)
                        sqlComd.Fill(tableReportDataCompanyProfile)
                    End Using

                    Me.DoAddLog($"  Preparing report dataset (User Profile)...[4/10]")
                    ' Only the ID and name columns of the scheduling user are loaded; an unknown
                    ' user ID gives an empty table rather than an error.
                    Dim strReportDataSQLUserProfile As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim tableReportDataUserProfile As New DataTable
                    Using sqlComd As New SqlDataAdapter(strReportDataSQLUserProfile, sqlConnAcc)
                        sqlComd.SelectCommand.CommandType = CommandType.Text
                        sqlComd.SelectCommand.CommandTimeout = 600
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcUserID", clsTask.EmailHeader.AcUserID)
                        sqlComd.Fill(tableReportDataUserProfile)
                    End Using

                    ' The profile tables and the parameter data are added before the data source
                    ' loop, so they are in place before DoReport_Build runs.
                    clsTask.DoAddReportData_CompanyProfile(tableReportDataCompanyProfile, "Company Profile")
                    clsTask.DoAddReportData_UserProfile(tableReportDataUserProfile, "User Profile")

                    Me.DoAddLog($"  Preparing report dataset (Report Parameters)...[5/10]")
                    clsTask.DoAddReportData_ReportParams()

                    Me.DoAddLog($"  Preparing report dataset (Report Data Sources)...[6/10]")
                    ' Runs each configured data source in the order DoAddEmailReportDataSources
                    ' stored them.
                    For Each clsReportDataSource In clsTask.EmailReportDataSource
                        ' The ReportParams source is not queried here; its dataset comes from the
                        ' earlier DoAddReportData_ReportParams call.
                        If clsReportDataSource.DataSourceName.Equals("ReportParams") = False Then
                            ' The stored query text runs as is, with no parameters bound, so it
                            ' must be a complete statement.
                            Dim strReportDataSQL As String = clsReportDataSource.DataSourceQuery
                            Dim tableReportData As New DataTable
                            Using sqlComd As New SqlDataAdapter(strReportDataSQL, sqlConnAcc)
                                sqlComd.SelectCommand.CommandType = CommandType.Text
                                sqlComd.SelectCommand.CommandTimeout = 600
                                sqlComd.Fill(tableReportData)
                            End Using

                            ' Only the source named MasterData affects the flag. For example,
                            ' MasterData returning 12 rows sets it True, while an empty MasterData
                            ' or rows in other sources leave it False.
                            If clsReportDataSource.DataSourceName.Equals("MasterData") AndAlso tableReportData.Rows.Count > 0 Then
                                blnHasEmptyReportDataSource = True
                            End If

                            ' Each result, including an empty one, is added under its data source
                            ' name, which the report build presumably uses to bind datasets.
                            clsTask.DoAddReportData(tableReportData, clsReportDataSource.DataSourceName)
                        End If
                    Next

                    Me.DoAddLog($"  Preparing report...[7/10]")
                    ' Building has to come after all datasets are added, and before sending,
                    ' because the send step and the saved record use header fields such as the
                    ' attachment name and batch ID.
                    clsTask.DoReport_Build()

                    Me.DoAddLog($"  Sending email...[8/10]")
                    ' Both flags are passed on, so whether mail actually goes out for empty data
                    ' is decided inside DoReport_SendEmail.
                    clsTask.DoReport_SendEmail(blnEnableSendWithEmptyData, blnHasEmptyReportDataSource)

                    'update email info into email schedule d table.
                    Me.DoAddLog($"  Saving record state...[9/10]")
                    Dim rowEmailScheduleD As DataRow = Nothing
                    Dim tableEmailScheduleD As New DataTable
                    ' Reloads the detail row for this schedule and item so that the adapter can
                    ' write the outcome back to it.
                    Dim strSQLOutbox As String = "SELECT * FROM AcEmailScheduleD WHERE AcEmailScheduleMID = @AcEmailScheduleMID AND ItemNo = @ItemNo"
                    Using sqlComd As New SqlDataAdapter(strSQLOutbox, sqlConnAcc)
                        sqlComd.SelectCommand.CommandType = CommandType.Text
                        sqlComd.SelectCommand.CommandTimeout = 600
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcEmailScheduleMID", clsTask.EmailHeader.AcEmailScheduleMID)
                        sqlComd.SelectCommand.Parameters.AddWithValue("ItemNo", clsTask.EmailHeader.ItemNo)
                        ' The builder attaches itself to the adapter and produces the UPDATE used
                        ' by Update below from this single-table SELECT; that requires the table
                        ' to have a primary key or a unique column.
                        Dim cmb = New SqlCommandBuilder(sqlComd)
                        sqlComd.Fill(tableEmailScheduleD)
                        ' If no matching detail row exists, nothing is written and the row still
                        ' counts as completed.
                        If tableEmailScheduleD.Rows.Count > 0 Then
                            rowEmailScheduleD = tableEmailScheduleD.Rows(0)
                            ' The stored attachment name is capped at 100 characters; for example,
                            ' a 130-character name is saved as its first 100 characters.
                            If clsTask.EmailHeader.FileNameAttachment.Length > 100 Then
                                rowEmailScheduleD.Item("FileNameAttachment") = clsTask.EmailHeader.FileNameAttachment.Substring(0, 100)
                            Else
                                rowEmailScheduleD.Item("FileNameAttachment") = clsTask.EmailHeader.FileNameAttachment
                            End If
                            rowEmailScheduleD.Item("EmailSubject") = clsTask.EmailHeader.EmailSubject
                            rowEmailScheduleD.Item("EmailMessageBodyMode") = clsTask.EmailHeader.EmailMessageBodyMode
                            rowEmailScheduleD.Item("EmailMessageBodyPlainText") = clsTask.EmailHeader.EmailMessageBodyPlainText
                            rowEmailScheduleD.Item("EmailMessageBodyHTML") = clsTask.EmailHeader.EmailMessageBodyHTML

                            'if success, set to success status
                            rowEmailScheduleD.Item("EmailProcessStatus") = smartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                            ' The remaining fields are written as SUCCESS, even when the
                            ' empty-data rule meant no mail was sent; the log text below records
                            ' that case.
                            rowEmailScheduleD.Item("EmailProcessBy") = "PROCESS MANAGER"
                            ' A trigger other than AutoRun is stamped MANUAL.
                            If MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.AutoRun Then
                                rowEmailScheduleD.Item("EmailProcessMethod") = smartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                            Else
                                rowEmailScheduleD.Item("EmailProcessMethod") = smartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                            End If
                            ' The process date keeps only the date part of the start time, while
                            ' the start and end columns record the full start time and the save
                            ' time.
                            rowEmailScheduleD.Item("EmailProcessDate") = ProcessDateTime.Date
                            rowEmailScheduleD.Item("EmailProcessDateTime") = ProcessDateTime
                            rowEmailScheduleD.Item("EmailSendStartDate") = ProcessDateTime
                            rowEmailScheduleD.Item("EmailSendEndDate") = Now()
                            ' If sending with empty data is enabled, the log always reads sent.
                            ' Otherwise it reads sent only when MasterData had rows; for example,
                            ' with the flag "N" and an empty MasterData, the log reads "No email
                            ' sent due to empty data."
                            If blnEnableSendWithEmptyData = True Then
                                rowEmailScheduleD.Item("EmailProcessLog") = "Email sent successfully."
                            Else
                                If blnHasEmptyReportDataSource = True Then
                                    rowEmailScheduleD.Item("EmailProcessLog") = "Email sent successfully."
                                Else
                                    rowEmailScheduleD.Item("EmailProcessLog") = $"No email sent due to empty data."
                                End If
                            End If

                            ' A success resets the retry counter that the failure path increments.
                            rowEmailScheduleD.Item("EmailRetrySendCount") = 0
                            rowEmailScheduleD.Item("AcEmailBatchID") = clsTask.EmailHeader.FileBatchID
                            ' Writes the changed detail row back to the database; an exception
                            ' here is caught by the row's Catch, which then tries to record
                            ' FAILED.
                            sqlComd.Update(tableEmailScheduleD)
                        End If
                    End Using

                    Me.DoAddLog($"  Process completed.[10/10]")

                Catch ex As Exception
                    ' Marks the whole run as failed but does not leave the loop, so the next
                    ' pending row is still processed.
                    DoProcess_Send_Scheduled_Emails = False

                    Me.DoAddLog(ex.Message)
                    ' The message goes both to the on-screen log and to SyncErrorLog, so the
                    ' caller can report failures after the run.
                    Me.SyncErrorLog.AppendLine(ex.Message)

                    'update email info into email schedule d table.
                    Dim rowEmailScheduleD As DataRow = Nothing
                    ' A fresh table and adapter are used here, so nothing staged in the success
                    ' path carries over; the row is re-read in its current database state.
                    Dim tableEmailScheduleD As New DataTable
                    Dim strSQLOutbox As String = "SELECT * FROM AcEmailScheduleD WHERE AcEmailScheduleMID = @AcEmailScheduleMID AND ItemNo = @ItemNo"
                    Using sqlComd As New SqlDataAdapter(strSQLOutbox, sqlConnAcc)
                        sqlComd.SelectCommand.CommandType = CommandType.Text
                        sqlComd.SelectCommand.CommandTimeout = 600
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcEmailScheduleMID", clsTask.EmailHeader.AcEmailScheduleMID)
                        sqlComd.SelectCommand.Parameters.AddWithValue("ItemNo", clsTask.EmailHeader.ItemNo)
                        Dim cmb = New SqlCommandBuilder(sqlComd)
                        sqlComd.Fill(tableEmailScheduleD)
                        If tableEmailScheduleD.Rows.Count > 0 Then
                            rowEmailScheduleD = tableEmailScheduleD.Rows(0)
                            If clsTask.EmailHeader.FileNameAttachment.Length > 100 Then
                                rowEmailScheduleD.Item("FileNameAttachment") = clsTask.EmailHeader.FileNameAttachment.Substring(0, 100)
                            Else
                                rowEmailScheduleD.Item("FileNameAttachment") = clsTask.EmailHeader.FileNameAttachment
                            End If
                            rowEmailScheduleD.Item("EmailSubject") = clsTask.EmailHeader.EmailSubject
                            rowEmailScheduleD.Item("EmailMessageBodyMode") = clsTask.EmailHeader.EmailMessageBodyMode
                            rowEmailScheduleD.Item("EmailMessageBodyPlainText") = clsTask.EmailHeader.EmailMessageBodyPlainText
                            rowEmailScheduleD.Item("EmailMessageBodyHTML") = clsTask.EmailHeader.EmailMessageBodyHTML

                            'if failed, set to failed status
                            rowEmailScheduleD.Item("EmailProcessStatus") = smartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                            rowEmailScheduleD.Item("EmailProcessBy") = "PROCESS MANAGER"
                            If MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.AutoRun Then
                                rowEmailScheduleD.Item("EmailProcessMethod") = smartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                            Else
                                rowEmailScheduleD.Item("EmailProcessMethod") = smartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                            End If
                            rowEmailScheduleD.Item("EmailProcessDate") = ProcessDateTime.Date
                            rowEmailScheduleD.Item("EmailProcessDateTime") = ProcessDateTime
                            rowEmailScheduleD.Item("EmailSendStartDate") = ProcessDateTime
                            rowEmailScheduleD.Item("EmailSendEndDate") = Now()
                            ' The exception text is stored in the log column, so the reason for
                            ' the failure stays with the schedule row.
                            rowEmailScheduleD.Item("EmailProcessLog") = $"Process failed. {ex.Message}"
                            ' Reads the stored count and adds one, so a row that has failed twice
                            ' now shows 3. The column must hold a number, since Convert.ToInt32
                            ' cannot convert a database null.
                            rowEmailScheduleD.Item("EmailRetrySendCount") = Convert.ToInt32(rowEmailScheduleD.Item("EmailRetrySendCount")) + 1
                            rowEmailScheduleD.Item("AcEmailBatchID") = clsTask.EmailHeader.FileBatchID
                            ' An exception in this recording step is not caught by the inner
                            ' block; it reaches the outer Catch and ends the loop for all
                            ' remaining rows.
                            sqlComd.Update(tableEmailScheduleD)
                        End If
                    End Using
                End Try
            Next


        Catch ex As Exception
            ' Reached when opening the connection, fetching the pending list or recording a
            ' failure throws; the loop stops and the remaining rows stay unprocessed.
            DoProcess_Send_Scheduled_Emails = False

            ' Only SyncErrorLog receives this message, not DoAddLog.
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Runs on every path, so the shared connection is closed and the label cleared whether
            ' the run succeeded, failed on a row or aborted.
            sqlConnAcc.Close()

            Me.lblProgress.Text = "-"
        End Try
    End Function

    ''' <summary>
    ''' Does the same per-row flow as the email job for Whatsapp schedules, with the same return
    ''' rules. Unlike email, it has no empty-data check, so a row that finishes without an exception
    ''' is always logged as sent.
    ''' </summary>
    Public Function DoProcess_Send_Scheduled_Whatsapp() As Boolean
        DoProcess_Send_Scheduled_Whatsapp = False

        Dim tablePendingScheduledWhatsapp As New DataTable
        Dim sqlConnAcc As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            sqlConnAcc.Open()

            ' Fetches the Whatsapp schedules due at the current local time, using the same pattern
            ' as the email fetch.
            Dim SQL As String = "EXEC pfGetPendingScheduledWhatsapp @ScheduleDateTime"
            Using sqlComd As New SqlDataAdapter(SQL, sqlConnAcc)
                sqlComd.SelectCommand.CommandType = CommandType.Text
                sqlComd.SelectCommand.CommandTimeout = 600
                sqlComd.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now())
                sqlComd.Fill(tablePendingScheduledWhatsapp)
            End Using

            DoProcess_Send_Scheduled_Whatsapp = True

            Dim intProcessCount = 0
            Dim intTotalCount As Integer = tablePendingScheduledWhatsapp.Rows.Count
            Me.pbarMaster.Position = 0
            ' The progress bar is reset and sized to this job's row count, so if both jobs run in
            ' turn, each shows its own progress.
            Me.pbarMaster.Properties.Maximum = intTotalCount

            For Each rowTask As DataRow In tablePendingScheduledWhatsapp.Rows

                Dim strAcCompanyID As String = rowTask("AcCompanyID").ToString()
                Dim strAcWhatsappScheduleMID As String = rowTask("AcWhatsappScheduleMID").ToString()
                Dim datScheduleDateTime As DateTime = Convert.ToDateTime(rowTask("ScheduleDateTime"))
                Dim strReportTitle As String = rowTask("ReportTitle").ToString
                Dim ProcessDateTime As DateTime = Now()

                intProcessCount = intProcessCount + 1
                Me.lblProgress.Text = $"Sending scheduled Whatsapp: {strAcWhatsappScheduleMID} scheduled on {datScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss")} for report [{strReportTitle}]...[{intProcessCount.ToString}/{intTotalCount.ToString}]"
                Me.DoAddLog(Me.lblProgress.Text)

                Me.pbarMaster.Position += 1
                Application.DoEvents()

                ' Unlike the email manager, this one also receives the company ID and the open
                ' shared connection, so it may run its own queries on that connection while the
                ' row is processed.
                Dim clsTask = New SmartWhatsappScheduleManager(strAcCompanyID, sqlConnAcc, rowTask)
                Try
                    Me.DoAddLog($"  Preparing Whatsapp recipients...[1/10]")
                    Dim tableWhatsappRecipients As New DataTable
                    Dim strSQLRecipients As String = "EXEC pfGetPendingScheduledWhatsappRecipient @AcWhatsappScheduleMID, @AcCompanyID"
                    Using sqlComd As New SqlDataAdapter(strSQLRecipients, sqlConnAcc)
                        sqlComd.SelectCommand.CommandType = CommandType.Text
                        sqlComd.SelectCommand.CommandTimeout = 600
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcWhatsappScheduleMID", clsTask.WhatsappHeader.AcWhatsappScheduleMID)
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcCompanyID", clsTask.WhatsappHeader.AcCompanyID)
                        sqlComd.Fill(tableWhatsappRecipients)
                    End Using
                    clsTask.DoAddWhatsappRecipients(tableWhatsappRecipients)

                    Me.DoAddLog($"  Preparing Whatsapp data sources...[2/10]")
                    Dim strSQLDataSource As String = "EXEC pfGetPendingScheduledWhatsappReportDataSource @AcWhatsappScheduleMID, @ItemNo, @AcCompanyID"
                    Dim tableWhatsappDataSource As New DataTable
                    Using sqlComd As New SqlDataAdapter(strSQLDataSource, sqlConnAcc)
                        sqlComd.SelectCommand.CommandType = CommandType.Text
                        sqlComd.SelectCommand.CommandTimeout = 600
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcWhatsappScheduleMID", clsTask.WhatsappHeader.AcWhatsappScheduleMID)
                        sqlComd.SelectCommand.Parameters.AddWithValue("ItemNo", clsTask.WhatsappHeader.ItemNo)
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcCompanyID", clsTask.WhatsappHeader.AcCompanyID)
                        sqlComd.Fill(tableWhatsappDataSource)
                    End Using
                    clsTask.DoAddWhatsappReportDataSources(tableWhatsappDataSource)

                    Me.DoAddLog($"  Preparing report dataset (Company Profile)...[3/10]")
                    Dim strReportDataSQLCompanyProfile As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim tableReportDataCompanyProfile As New DataTable
                    Using sqlComd As New SqlDataAdapter(strReportDataSQLCompanyProfile, sqlConnAcc)
                        sqlComd.SelectCommand.CommandType = CommandType.Text
                        sqlComd.SelectCommand.CommandTimeout = 600
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcCompanyID", clsTask.WhatsappHeader.AcCompanyID)
                        sqlComd.Fill(tableReportDataCompanyProfile)
                    End Using

                    Me.DoAddLog($"  Preparing report dataset (User Profile)...[4/10]")
                    Dim strReportDataSQLUserProfile As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim tableReportDataUserProfile As New DataTable
                    Using sqlComd As New SqlDataAdapter(strReportDataSQLUserProfile, sqlConnAcc)
                        sqlComd.SelectCommand.CommandType = CommandType.Text
                        sqlComd.SelectCommand.CommandTimeout = 600
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcUserID", clsTask.WhatsappHeader.AcUserID)
                        sqlComd.Fill(tableReportDataUserProfile)
                    End Using

                    clsTask.DoAddReportData_CompanyProfile(tableReportDataCompanyProfile, "Company Profile")
                    clsTask.DoAddReportData_UserProfile(tableReportDataUserProfile, "User Profile")

                    Me.DoAddLog($"  Preparing report dataset (Report Parameters)...[5/10]")
                    clsTask.DoAddReportData_ReportParams()

                    Me.DoAddLog($"  Preparing report dataset (Report Data Sources)...[6/10]")
                    ' Same loop as for email, but no MasterData check is made, so empty results do
                    ' not change how the row is logged.
                    For Each clsReportDataSource In clsTask.WhatsappReportDataSource
                        If clsReportDataSource.DataSourceName.Equals("ReportParams") = False Then
                            Dim strReportDataSQL As String = clsReportDataSource.DataSourceQuery
                            Dim tableReportData As New DataTable
                            Using sqlComd As New SqlDataAdapter(strReportDataSQL, sqlConnAcc)
                                sqlComd.SelectCommand.CommandType = CommandType.Text
                                sqlComd.SelectCommand.CommandTimeout = 600
                                sqlComd.Fill(tableReportData)
                            End Using

                            clsTask.DoAddReportData(tableReportData, clsReportDataSource.DataSourceName)
                        End If
                    Next

                    Me.DoAddLog($"  Preparing report...[7/10]")
                    clsTask.DoReport_Build()

                    Me.DoAddLog($"  Sending Whatsapp...[8/10]")
                    ' Called with no empty-data flags; any decision about empty data is left to
                    ' DoReport_SendWhatsapp.
                    clsTask.DoReport_SendWhatsapp()

                    'update whatsapp info into whatsapp schedule d table.
                    Me.DoAddLog($"  Saving record state...[9/10]")
                    Dim rowWhatsappScheduleD As DataRow = Nothing
                    Dim tableWhatsappScheduleD As New DataTable
                    Dim strSQLOutbox As String = "SELECT * FROM AcWhatsappScheduleD WHERE AcWhatsappScheduleMID = @AcWhatsappScheduleMID AND ItemNo = @ItemNo"
                    Using sqlComd As New SqlDataAdapter(strSQLOutbox, sqlConnAcc)
                        sqlComd.SelectCommand.CommandType = CommandType.Text
                        sqlComd.SelectCommand.CommandTimeout = 600
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcWhatsappScheduleMID", clsTask.WhatsappHeader.AcWhatsappScheduleMID)
                        sqlComd.SelectCommand.Parameters.AddWithValue("ItemNo", clsTask.WhatsappHeader.ItemNo)
                        Dim cmb = New SqlCommandBuilder(sqlComd)
                        sqlComd.Fill(tableWhatsappScheduleD)
                        If tableWhatsappScheduleD.Rows.Count > 0 Then
                            rowWhatsappScheduleD = tableWhatsappScheduleD.Rows(0)

                            ' The attachment name is cut to 100 characters, as in the email job.
                            If clsTask.WhatsappHeader.FileNameAttachment.Length > 100 Then
                                rowWhatsappScheduleD.Item("FileNameAttachment") = clsTask.WhatsappHeader.FileNameAttachment.Substring(0, 100)
                            Else
                                rowWhatsappScheduleD.Item("FileNameAttachment") = clsTask.WhatsappHeader.FileNameAttachment
                            End If

                            ' The header's WhatsAppMessageBodyText is stored in the
                            ' WhatsAppMessageBodyPlainText column.
                            rowWhatsappScheduleD.Item("WhatsAppMessageBodyPlainText") = clsTask.WhatsappHeader.WhatsAppMessageBodyText

                            'if success, set to success status
                            rowWhatsappScheduleD.Item("WhatsappProcessStatus") = smartWhatsappScheduleManager.SystemWhatsappProcessStatus.SUCCESS.ToString
                            rowWhatsappScheduleD.Item("WhatsappProcessBy") = "PROCESS MANAGER"
                            If MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.AutoRun Then
                                rowWhatsappScheduleD.Item("WhatsappProcessMethod") = smartWhatsappScheduleManager.SystemWhatsappProcessMethod.AUTO.ToString
                            Else
                                rowWhatsappScheduleD.Item("WhatsappProcessMethod") = smartWhatsappScheduleManager.SystemWhatsappProcessMethod.MANUAL.ToString
                            End If
                            rowWhatsappScheduleD.Item("WhatsappProcessDate") = ProcessDateTime.Date
                            rowWhatsappScheduleD.Item("WhatsappProcessDateTime") = ProcessDateTime
                            rowWhatsappScheduleD.Item("WhatsappSendStartDate") = ProcessDateTime
                            rowWhatsappScheduleD.Item("WhatsappSendEndDate") = Now()

                            ' The log text is fixed here, since no data check is made on this
                            ' path.
                            rowWhatsappScheduleD.Item("WhatsappProcessLog") = "Whatsapp sent successfully."

                            ' A success resets the retry count to zero.
                            rowWhatsappScheduleD.Item("WhatsappRetrySendCount") = 0
                            rowWhatsappScheduleD.Item("AcWhatsappBatchID") = clsTask.WhatsappHeader.FileBatchID
                            sqlComd.Update(tableWhatsappScheduleD)
                        End If
                    End Using

                    Me.DoAddLog($"  Process completed.[10/10]")

                Catch ex As Exception
                    ' Marks the run as failed and continues with the next pending row after
                    ' recording this one.
                    DoProcess_Send_Scheduled_Whatsapp = False

                    Me.DoAddLog(ex.Message)
                    Me.SyncErrorLog.AppendLine(ex.Message)

                    'update whatsapp info into whatsapp schedule d table.
                    Dim rowWhatsappScheduleD As DataRow = Nothing
                    Dim tableWhatsappScheduleD As New DataTable
                    Dim strSQLOutbox As String = "SELECT * FROM AcWhatsappScheduleD WHERE AcWhatsappScheduleMID = @AcWhatsappScheduleMID AND ItemNo = @ItemNo"
                    Using sqlComd As New SqlDataAdapter(strSQLOutbox, sqlConnAcc)
                        sqlComd.SelectCommand.CommandType = CommandType.Text
                        sqlComd.SelectCommand.CommandTimeout = 600
                        sqlComd.SelectCommand.Parameters.AddWithValue("AcWhatsappScheduleMID", clsTask.WhatsappHeader.AcWhatsappScheduleMID)
                        sqlComd.SelectCommand.Parameters.AddWithValue("ItemNo", clsTask.WhatsappHeader.ItemNo)
                        Dim cmb = New SqlCommandBuilder(sqlComd)
                        sqlComd.Fill(tableWhatsappScheduleD)
                        If tableWhatsappScheduleD.Rows.Count > 0 Then
                            rowWhatsappScheduleD = tableWhatsappScheduleD.Rows(0)

                            ' The failure path also records the attachment name and message text,
                            ' so the stored row shows what was built before the error.
                            If clsTask.WhatsappHeader.FileNameAttachment.Length > 100 Then
                                rowWhatsappScheduleD.Item("FileNameAttachment") = clsTask.WhatsappHeader.FileNameAttachment.Substring(0, 100)
                            Else
                                rowWhatsappScheduleD.Item("FileNameAttachment") = clsTask.WhatsappHeader.FileNameAttachment
                            End If

                            rowWhatsappScheduleD.Item("WhatsAppMessageBodyPlainText") = clsTask.WhatsappHeader.WhatsAppMessageBodyText

                            'if failed, set to failed status
                            rowWhatsappScheduleD.Item("WhatsappProcessStatus") = smartWhatsappScheduleManager.SystemWhatsappProcessStatus.FAILED.ToString
                            rowWhatsappScheduleD.Item("WhatsappProcessBy") = "PROCESS MANAGER"
                            If MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.AutoRun Then
                                rowWhatsappScheduleD.Item("WhatsappProcessMethod") = smartWhatsappScheduleManager.SystemWhatsappProcessMethod.AUTO.ToString
                            Else
                                rowWhatsappScheduleD.Item("WhatsappProcessMethod") = smartWhatsappScheduleManager.SystemWhatsappProcessMethod.MANUAL.ToString
                            End If
                            rowWhatsappScheduleD.Item("WhatsappProcessDate") = ProcessDateTime.Date
                            rowWhatsappScheduleD.Item("WhatsappProcessDateTime") = ProcessDateTime
                            rowWhatsappScheduleD.Item("WhatsappSendStartDate") = ProcessDateTime
                            rowWhatsappScheduleD.Item("WhatsappSendEndDate") = Now()
                            rowWhatsappScheduleD.Item("WhatsappProcessLog") = $"Process failed. {ex.Message}"
                            ' Adds one to the stored retry count, so 0 becomes 1; as with email,
                            ' the column must hold a number.
                            rowWhatsappScheduleD.Item("WhatsappRetrySendCount") = Convert.ToInt32(rowWhatsappScheduleD.Item("WhatsappRetrySendCount")) + 1
                            rowWhatsappScheduleD.Item("AcWhatsappBatchID") = clsTask.WhatsappHeader.FileBatchID
                            sqlComd.Update(tableWhatsappScheduleD)
                        End If
                    End Using
                End Try
            Next


        Catch ex As Exception
            ' Catches connection and fetch failures, and any exception raised while recording a
            ' row failure, which stops the loop.
            DoProcess_Send_Scheduled_Whatsapp = False

            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Closes the shared connection and clears the label on every exit path.
            sqlConnAcc.Close()

            Me.lblProgress.Text = "-"
        End Try
    End Function

#End Region

End Class

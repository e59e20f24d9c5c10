' Writes synced GrabMart quantities back to the item balance table and sends due scheduled report
' emails, both on one SqlConnection that the caller supplies. The write-back holds a session-owned
' application lock for its whole span. Inside a transaction it stages deduplicated rows in a
' session temp table and applies them with one joined UPDATE; its Finally block then attempts to
' drop the temp table and release the lock. The email routine walks pending schedules one at a
' time, loading recipients, data sources and report datasets into a SmartEmailScheduleManager,
' then builds and sends the report and stamps each schedule detail row SUCCESS or FAILED. Errors
' are logged and collected rather than rethrown to the caller.
Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Stamps LastSyncQuantityGrabMart for each synced key with that row's MaxStock value. conn
    ''' must already be open, because the lock, the temp table and the transaction all belong to its
    ''' session. Failures are rolled back, logged to SyncErrorLog and swallowed, so a later run can
    ''' try again.
    ''' </summary>
    Private Sub UpdateLastSyncQuantityGrabMart(ByVal conn As SqlClient.SqlConnection, ByVal successRows As List(Of DataRow))
        ' With nothing to write, the method returns before taking the lock or touching the
        ' database.
        If successRows Is Nothing OrElse successRows.Count = 0 Then
            Return
        End If

        ' Becomes True only when sp_getapplock reports a grant, and it gates all writing.
        Dim canWriteBack As Boolean = False
        ' Tells Finally to attempt sp_releaseapplock.
        Dim gotLock As Boolean = False
        ' Declared outside Try so that Catch can roll it back and Finally can dispose it.
        Dim trans As SqlClient.SqlTransaction = Nothing

        Try
            ' Client-side advisory lock so a concurrent live GrabMart WebAPI BalanceSync
            ' cannot stamp LastSyncQuantityGrabMart with a stale value after our
            ' transaction. The WebAPI acquires this lock Exclusive while writing.
            Using cmdAcquire As New SqlClient.SqlCommand("sp_getapplock", conn)
                cmdAcquire.CommandType = CommandType.StoredProcedure
                cmdAcquire.CommandTimeout = 60
                cmdAcquire.Parameters.AddWithValue("@Resource", "GrabMartBalanceSync")
                cmdAcquire.Parameters.AddWithValue("@LockMode", "Exclusive")
                ' Session ownership lets the lock outlive the transaction begun below, so it has
                ' to be released explicitly in Finally; a Transaction owner would require a
                ' transaction to be open already at acquire time.
                cmdAcquire.Parameters.AddWithValue("@LockOwner", "Session")
                ' Waits up to 30000 ms for the other holder to finish, and the 60-second
                ' CommandTimeout leaves room beyond that wait.
                cmdAcquire.Parameters.AddWithValue("@LockTimeout", 30000)
                ' sp_getapplock reports through its return value: 0 or 1 means granted, and
                ' negative values mean timeout, cancel, deadlock or error.
                Dim outParam As New SqlClient.SqlParameter("@ReturnValue", SqlDbType.Int) With {.Direction = ParameterDirection.ReturnValue}
                cmdAcquire.Parameters.Add(outParam)
                ' Set before executing, so Finally still tries a release if the acquire call
                ' throws; a release that finds no lock fails inside its own empty Catch.
                gotLock = True
                cmdAcquire.ExecuteNonQuery()
                ' Example: a return of 1 (granted after waiting) gives True, and -1 (timed out
                ' after 30 s) gives False.
                canWriteBack = Convert.ToInt32(outParam.Value) >= 0
            End Using

            If Not canWriteBack Then
                DoAddLog("Could not acquire GrabMartBalanceSync lock (WebAPI is writing). Quantity write-back skipped; will retry next run.")
                ' Returning inside Try still runs Finally, which finds no transaction, drops no
                ' table and attempts the release.
                Return
            End If

            ' Temp table creation, bulk copy and update share this transaction, so either every
            ' staged key is stamped or none is.
            trans = conn.BeginTransaction()

            ' Any leftover #GM_Success is dropped first because a local temp table lives as long
            ' as the session, and a reused connection may still hold one. COLLATE DATABASE_DEFAULT
            ' makes the key columns compare with the user database's collation in the join instead
            ' of tempdb's.
            Using cmdCreate As New SqlClient.SqlCommand("
        IF OBJECT_ID('tempdb..#GM_Success') IS NOT NULL DROP TABLE #GM_Success;
        CREATE TABLE #GM_Success(
            AcStockID NVARCHAR(20) COLLATE DATABASE_DEFAULT,
            AcStockUOMID NVARCHAR(20) COLLATE DATABASE_DEFAULT,
            AcLocationID NVARCHAR(20) COLLATE DATABASE_DEFAULT,
            AcCompanyID NVARCHAR(20) COLLATE DATABASE_DEFAULT,
            AcGrabMartStoreID NVARCHAR(20) COLLATE DATABASE_DEFAULT,
            LastQty NUMERIC(18, 4)
        );", conn, trans)
                cmdCreate.CommandTimeout = 120
                cmdCreate.ExecuteNonQuery()
            End Using

            ' Dedup successRows by composite key to avoid duplicate rows in bulk copy and
            ' duplicate-key assignment errors in the downstream UPDATE joined on the same key.
            Dim dt As New DataTable
            dt.Columns.Add("AcStockID", GetType(String))
            dt.Columns.Add("AcStockUOMID", GetType(String))
            dt.Columns.Add("AcLocationID", GetType(String))
            dt.Columns.Add("AcCompanyID", GetType(String))
            dt.Columns.Add("AcGrabMartStoreID", GetType(String))
            ' Column order matches #GM_Success, because SqlBulkCopy without mappings copies
            ' columns by ordinal.
            dt.Columns.Add("LastQty", GetType(Decimal))

            ' Keys are case-insensitive, so rows that differ only by letter case count as
            ' duplicates, and the first one seen supplies LastQty.
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each dr As DataRow In successRows
                Dim stockID As String = dr("AcStockID").ToString()
                Dim uomID As String = dr("AcStockUOMID").ToString()
                Dim locID As String = dr("AcLocationID").ToString()
                Dim companyID As String = dr("AcCompanyID").ToString()
                Dim gmStoreID As String = dr("AcGrabMartStoreID").ToString()
                ' Example: A1|PCS|L1|C1|S9 and a1|pcs|L1|C1|S9 produce a single staged row.
                Dim key As String = stockID & "|" & uomID & "|" & locID & "|" & companyID & "|" & gmStoreID
                If seen.Add(key) Then
                    Dim decMaxStock As Decimal = 0
                    ' LastQty takes the row's MaxStock value, and a DBNull MaxStock is written as
                    ' 0.
                    If Not IsDBNull(dr("MaxStock")) Then decMaxStock = Convert.ToDecimal(dr("MaxStock"))
                    dt.Rows.Add(stockID, uomID, locID, companyID, gmStoreID, decMaxStock)
                End If
            Next

            ' trans must be passed here, because a command on a connection that has a pending
            ' local transaction has to enlist in it.
            Using sb As New SqlClient.SqlBulkCopy(conn, SqlClient.SqlBulkCopyOptions.Default, trans)
                sb.DestinationTableName = "#GM_Success"
                sb.BulkCopyTimeout = 120
                sb.WriteToServer(dt)
            End Using

            ' Only balance rows whose five key columns all match a staged key are updated; staged
            ' keys with no matching row are ignored. EditDate uses the server clock.
            Using cmdUpdate As New SqlClient.SqlCommand("
        UPDATE t
        SET t.LastSyncQuantityGrabMart = s.LastQty,
            t.EditDate = GETDATE()
        FROM AcGrabMartItemBalanceLocation t
        JOIN #GM_Success s
          ON t.AcStockID = s.AcStockID
         AND t.AcStockUOMID = s.AcStockUOMID
         AND t.AcLocationID = s.AcLocationID
         AND t.AcCompanyID = s.AcCompanyID
         AND t.AcGrabMartStoreID = s.AcGrabMartStoreID;", conn, trans)
                cmdUpdate.CommandTimeout = 120
                cmdUpdate.ExecuteNonQuery()
            End Using

            ' The commit happens before Finally releases the lock, so the lock is never free while
            ' these values are still uncommitted.
            trans.Commit()
        Catch ex As Exception
            Try
                ' The rollback is wrapped so that a failure there, such as on a broken connection,
                ' does not replace the original error that is logged next.
                If trans IsNot Nothing Then trans.Rollback()
            Catch
            End Try
            ' The error goes to the run's SyncErrorLog and to the live log, and is not rethrown.
            SyncErrorLog.AppendLine("Failed to update LastSyncQuantityGrabMart: " & ex.Message)
            DoAddLog("Failed to update LastSyncQuantityGrabMart: " & ex.Message)
        Finally
            If trans IsNot Nothing Then trans.Dispose()

            Try
                ' Runs without a transaction because trans is already finished. Errors are ignored
                ' so cleanup cannot override the outcome above.
                Using cmdCleanup As New SqlClient.SqlCommand("IF OBJECT_ID('tempdb..#GM_Success') IS NOT NULL DROP TABLE #GM_Success;", conn)
                    cmdCleanup.CommandTimeout = 60
                    cmdCleanup.ExecuteNonQuery()
                End Using
            Catch
            End Try

            ' The lock is released last, after the data is committed and the temp table is
            ' dropped.
            If gotLock Then
                Try
                    Using cmdRelease As New SqlClient.SqlCommand("sp_releaseapplock", conn)
                        cmdRelease.CommandType = CommandType.StoredProcedure
                        cmdRelease.CommandTimeout = 60
                        cmdRelease.Parameters.AddWithValue("@Resource", "GrabMartBalanceSync")
                        cmdRelease.Parameters.AddWithValue("@LockOwner", "Session")
                        cmdRelease.ExecuteNonQuery()
                    End Using
                Catch
                End Try
            End If
        End Try
    End Sub

#Region "Email Setup"
#Region "Gen Disabled"

#Region "Send Scheduled Report Email"
    ''' <summary>
    ''' Sends every pending scheduled report email and records each outcome in AcEmailScheduleD. It
    ''' returns the collected error messages one per line, so an empty string means no failure was
    ''' caught. Progress controls on the form are updated throughout, so it has to run on the form's
    ''' thread.
    ''' </summary>
    Public Async Function DoProcess_Send_Scheduled_Emails_Async(ByVal paramConnection As SqlClient.SqlConnection) As Task(Of String)

        ' The caller owns the connection and it is neither opened nor closed here; Fill opens and
        ' closes it on its own when it is closed.
        Dim conn As SqlClient.SqlConnection = paramConnection
        Dim dt As New DataTable

        Dim sbLog As New System.Text.StringBuilder

        Try
            'prepare scheduled email data
            Dim strSQL As String = "EXEC pfGetPendingScheduledEmail @ScheduleDateTime"
            Using adapter As New SqlClient.SqlDataAdapter(strSQL, conn)
                With adapter
                    .SelectCommand.CommandType = CommandType.Text
                    'https://stackoverflow.com/questions/43673912/get-timeout-expired-error-from-ado-net-query
                    .SelectCommand.CommandTimeout = 600
                    ' Passes the current local time; the procedure decides which schedules count
                    ' as pending.
                    .SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now())
                    .Fill(dt)
                End With
            End Using

            Dim ctr As Integer = 0
            Dim totalCount As Integer = dt.Rows.Count

            pbarMaster.Position = 0
            ' The bar maximum equals the number of pending rows, and each row advances it by one.
            pbarMaster.Properties.Maximum = totalCount

            For Each dr As DataRow In dt.Rows

                Dim AcCompanyID As String = dr("AcCompanyID").ToString()
                Dim AcEmailScheduleMID As String = dr("AcEmailScheduleMID").ToString()
                Dim ScheduleDateTime As Date = Convert.ToDateTime(dr("ScheduleDateTime"))
                Dim ReportTitle As String = dr("ReportTitle").ToString()
                Dim EmailPreventSendEmptyReport As String = dr("EnableEmailSendWithEmptyData").ToString()
                ' True only when EnableEmailSendWithEmptyData is exactly "Y" (the comparison is
                ' case-sensitive); any other value gives False.
                Dim PreventSendEmptyReport As Boolean = IIf(EmailPreventSendEmptyReport = "Y", True, False)
                ' Set only when the MasterData source returns at least one row.
                Dim isReportFound As Boolean = False
                ' Captured once per row and reused as process date, process time and send start in
                ' the status record.
                Dim processStartDateTime As Date = Now

                ctr += 1
                lblProgress.Text = String.Format("Sending scheduled email: {0} scheduled on {1} for report [{2}]...[{3}/{4}]", _
                                                 AcEmailScheduleMID, ScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"), ReportTitle, ctr.ToString, totalCount.ToString)
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Lets the form repaint the label and bar before the synchronous database work
                ' that follows.
                Application.DoEvents()

                ' Built from the schedule row; its EmailHeader supplies the IDs that every later
                ' query for this schedule uses.
                Dim objEmail As New SmartEmailScheduleManager(dr, conn)

                ' Any failure in steps 1 to 9 lands in the Catch below, which marks this schedule
                ' FAILED and moves on to the next row.
                Try

                    'email recipients
                    DoAddLog("  Preparing email recipients...[1/10]")
                    Dim strSQLEmailRecipients As String = "EXEC pfGetPendingScheduledEmailRecipient @AcEmailScheduleMID, @AcCompanyID"
                    Dim dtEmailRecipients As New DataTable
                    Using adapter2 As New SqlClient.SqlDataAdapter(strSQLEmailRecipients, conn)
                        With adapter2
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcEmailScheduleMID", objEmail.EmailHeader.AcEmailScheduleMID)
                            .SelectCommand.Parameters.AddWithValue("AcCompanyID", objEmail.EmailHeader.AcCompanyID)
                            .Fill(dtEmailRecipients)
                        End With
                    End Using
                    'put data into objEmail
                    objEmail.DoAddEmailRecipients(dtEmailRecipients)


                    'email report data sources list
                    DoAddLog("  Preparing email data sources...[2/10]")
                    Dim strSQLEmailDataSources As String = "EXEC pfGetPendingScheduledEmailReportDataSource @AcEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim dtEmailDataSourceDT As New DataTable
                    Using adapter3 As New SqlClient.SqlDataAdapter(strSQLEmailDataSources, conn)
                        With adapter3
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcEmailScheduleMID", objEmail.EmailHeader.AcEmailScheduleMID)
                            .SelectCommand.Parameters.AddWithValue("ItemNo", objEmail.EmailHeader.ItemNo)
                            .SelectCommand.Parameters.AddWithValue("AcCompanyID", objEmail.EmailHeader.AcCompanyID)
                            .Fill(dtEmailDataSourceDT)
                        End With
                    End Using
                    'put datasource info into objEmail
                    objEmail.DoAddEmailReportDataSources(dtEmailDataSourceDT)


                    'email report report profile
                    DoAddLog("  Preparing report dataset (Company Profile)...[3/10]")
                    Dim str_sqlDSCompany As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim dt_ReportDSCompany As New DataTable
                    Using adapter3 As New SqlClient.SqlDataAdapter(str_sqlDSCompany, conn)
                        With adapter3
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcCompanyID", objEmail.EmailHeader.AcCompanyID)
                            .Fill(dt_ReportDSCompany)
                        End With
                    End Using


                    'email report report profile
                    DoAddLog("  Preparing report dataset (User Profile)...[4/10]")
                    Dim str_sqlDSUser As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim dt_ReportDSUser As New DataTable
                    Using adapter3 As New SqlClient.SqlDataAdapter(str_sqlDSUser, conn)
                        With adapter3
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcUserID", objEmail.EmailHeader.AcUserID)
                            .Fill(dt_ReportDSUser)
                        End With
                    End Using

                    ' Both profile datasets are added only after both queries have succeeded.
                    objEmail.DoAddReportData_CompanyProfile(dt_ReportDSCompany, "Company Profile")
                    objEmail.DoAddReportData_UserProfile(dt_ReportDSUser, "User Profile")

                    'report params datasource
                    DoAddLog("  Preparing report dataset (Report Parameters)...[5/10]")
                    ' ReportParams is produced here rather than by a query, which is why the loop
                    ' below skips that name.
                    objEmail.DoAddReportData_ReportParams()

                    'data for rpt
                    'Report Data Adapter
                    DoAddLog("  Preparing report dataset (Report Data Sources)...[6/10]")
                    For Each emailDataSources As SmartEmailScheduleReportDataSource In objEmail.EmailReportDataSource

                        ' The name match is exact and case-sensitive.
                        If Not emailDataSources.DataSourceName.Equals("ReportParams") Then
                            Dim dtReportData As New DataTable
                            ' The stored query text runs as it is, with no parameters.
                            Dim strReportDataSQL As String = emailDataSources.DataSourceQuery
                            Using adapterReportData As New SqlClient.SqlDataAdapter(strReportDataSQL, conn)
                                With adapterReportData
                                    .SelectCommand.CommandType = CommandType.Text
                                    .SelectCommand.CommandTimeout = 600
                                    .Fill(dtReportData)
                                End With
                            End Using

                            ' Only MasterData decides whether the report counts as non-empty;
                            ' other sources leave isReportFound False even when they return rows.
                            If emailDataSources.DataSourceName.Equals("MasterData") AndAlso dtReportData.Rows.Count > 0 Then
                                isReportFound = True
                            End If

                            'put data set into email object
                            objEmail.DoAddReportData(dtReportData, emailDataSources.DataSourceName)
                        End If

                    Next

                    'Report Template
                    DoAddLog("  Preparing report...[7/10]")
                    ' Builds the report from every dataset added above, so it must come after
                    ' them.
                    objEmail.DoReport_Build()

                    Try
                        'send email process
                        DoAddLog("  Sending email...[8/10]")
                        ' Both flags are handed to the send method, which decides what happens
                        ' with an empty report.
                        Await objEmail.DoReport_SendEmail_Async(PreventSendEmptyReport, isReportFound)
                    Catch ex2 As Exception
                        ' Rewraps the error with only its message, so the per-row Catch records
                        ' that text.
                        Throw New Exception(ex2.Message)
                    End Try

                    'update status success
                    DoAddLog("  Saving record state...[9/10]")
                    Dim dt_Temp As New DataTable
                    Dim strSQLTemp As String = "SELECT * FROM AcEmailScheduleD WHERE AcEmailScheduleMID = @AcEmailScheduleMID AND ItemNo = @ItemNo"
                    Using adapter2 As New SqlClient.SqlDataAdapter(strSQLTemp, conn)
                        With adapter2
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcEmailScheduleMID", objEmail.EmailHeader.AcEmailScheduleMID)
                            .SelectCommand.Parameters.AddWithValue("ItemNo", objEmail.EmailHeader.ItemNo)
                            ' The builder derives the UPDATE that adapter2.Update uses from this
                            ' SELECT *, which requires the table's key columns to be in the
                            ' result.
                            Dim cb As New SqlClient.SqlCommandBuilder(adapter2)
                            .Fill(dt_Temp)
                            If dt_Temp.Rows.Count > 0 Then
                                Dim dr_Temp As DataRow = dt_Temp.Rows(0)
                                ' Keeps at most 100 characters, so a 130-character name is stored
                                ' as its first 100.
                                If objEmail.EmailHeader.FileNameAttachment.Length > 100 Then
                                    dr_Temp("FileNameAttachment") = objEmail.EmailHeader.FileNameAttachment.Substring(0, 100)
                                Else
                                    dr_Temp("FileNameAttachment") = objEmail.EmailHeader.FileNameAttachment
                                End If
                                dr_Temp("EmailSubject") = objEmail.EmailHeader.EmailSubject
                                dr_Temp("EmailMessageBodyMode") = objEmail.EmailHeader.EmailMessageBodyMode
                                dr_Temp("EmailMessageBodyPlainText") = objEmail.EmailHeader.EmailMessageBodyPlainText
                                dr_Temp("EmailMessageBodyHTML") = objEmail.EmailHeader.EmailMessageBodyHTML
                                dr_Temp("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                                dr_Temp("EmailProcessBy") = "PROCESS MANAGER"
                                If MySyncTriggerMethod = SmartFormManager.ProcessTriggerMethod.AUTO Then
                                    dr_Temp("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                Else
                                    dr_Temp("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                End If
                                dr_Temp("EmailProcessDate") = processStartDateTime.Date
                                dr_Temp("EmailProcessDateTime") = processStartDateTime
                                dr_Temp("EmailSendStartDate") = processStartDateTime
                                dr_Temp("EmailSendEndDate") = Now()
                                ' Example: with the flag False and MasterData empty, the log reads
                                ' "No email sent due to empty data."; with the flag True it always
                                ' reads success.
                                If PreventSendEmptyReport = True Then
                                    dr_Temp("EmailProcessLog") = "Email sent successfully."
                                Else
                                    If isReportFound Then
                                        dr_Temp("EmailProcessLog") = "Email sent successfully."
                                    Else
                                        dr_Temp("EmailProcessLog") = "No email sent due to empty data."
                                    End If
                                End If
                                ' A success resets the retry counter.
                                dr_Temp("EmailRetrySendCount") = 0
                                dr_Temp("AcEmailBatchID") = objEmail.EmailHeader.FileBatchID
                                ' Writes only if the detail row exists; when no row matches, no
                                ' status is recorded.
                                adapter2.Update(dt_Temp)
                            End If
                        End With
                    End Using


                    DoAddLog("  Process completed.[10/10]")

                Catch ex As Exception
                    ' The message goes to the live log, to the returned text and to the row's
                    ' EmailProcessLog.
                    DoAddLog(ex.Message)
                    sbLog.AppendLine(ex.Message)
                    'update FAILED status
                    Dim dt_Temp As New DataTable
                    Dim strSQLTemp As String = "SELECT * FROM AcEmailScheduleD WHERE AcEmailScheduleMID = @AcEmailScheduleMID AND ItemNo = @ItemNo"
                    Using adapter2 As New SqlClient.SqlDataAdapter(strSQLTemp, conn)
                        With adapter2
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcEmailScheduleMID", objEmail.EmailHeader.AcEmailScheduleMID)
                            .SelectCommand.Parameters.AddWithValue("ItemNo", objEmail.EmailHeader.ItemNo)
                            Dim cb As New SqlClient.SqlCommandBuilder(adapter2)
                            .Fill(dt_Temp)
                            If dt_Temp.Rows.Count > 0 Then
                                Dim dr_Temp As DataRow = dt_Temp.Rows(0)
                                ' The Nothing check lets a failure that happens before the
                                ' attachment name is set still be recorded.
                                If objEmail.EmailHeader.FileNameAttachment IsNot Nothing AndAlso objEmail.EmailHeader.FileNameAttachment.Length > 100 Then
                                    dr_Temp("FileNameAttachment") = objEmail.EmailHeader.FileNameAttachment.Substring(0, 100)
                                Else
                                    dr_Temp("FileNameAttachment") = objEmail.EmailHeader.FileNameAttachment
                                End If
                                dr_Temp("EmailSubject") = objEmail.EmailHeader.EmailSubject
                                dr_Temp("EmailMessageBodyMode") = objEmail.EmailHeader.EmailMessageBodyMode
                                dr_Temp("EmailMessageBodyPlainText") = objEmail.EmailHeader.EmailMessageBodyPlainText
                                dr_Temp("EmailMessageBodyHTML") = objEmail.EmailHeader.EmailMessageBodyHTML
                                dr_Temp("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                                dr_Temp("EmailProcessBy") = "PROCESS MANAGER"
                                If MySyncTriggerMethod = SmartFormManager.ProcessTriggerMethod.AUTO Then
                                    dr_Temp("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                Else
                                    dr_Temp("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                End If
                                dr_Temp("EmailProcessDate") = processStartDateTime.Date
                                dr_Temp("EmailProcessDateTime") = processStartDateTime
                                dr_Temp("EmailSendStartDate") = processStartDateTime
                                dr_Temp("EmailSendEndDate") = Now()
                                dr_Temp("EmailProcessLog") = String.Format("Process failed. {0}", ex.Message)
                                ' Each failure adds one to the stored retry count, and a success
                                ' resets it to 0.
                                dr_Temp("EmailRetrySendCount") = Convert.ToInt32(dr_Temp("EmailRetrySendCount")) + 1
                                dr_Temp("AcEmailBatchID") = objEmail.EmailHeader.FileBatchID
                                ' An exception from this status write is not caught per row; it
                                ' reaches the outer Catch and stops processing of the remaining
                                ' schedules.
                                adapter2.Update(dt_Temp)
                            End If
                        End With
                    End Using
                End Try
            Next


        Catch ex As Exception
            ' Catches failures of the pending-schedule query or of a FAILED-status write, and ends
            ' the run with that message appended.
            sbLog.AppendLine(ex.Message)
        Finally
            ' Runs after success or failure: it fills the bar and shows completion briefly before
            ' clearing the label.
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100
            lblProgress.Text = "Process Completed"
            Application.DoEvents()
            lblProgress.Text = "-"
        End Try

        Return sbLog.ToString
    End Function
#End Region

#End Region
#End Region

End Class

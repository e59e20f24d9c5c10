' Runs scheduled data jobs from the SmartSyncManager class and reports the outcome of each as True
' or False. The ETL method reads a semicolon-separated list of ETL project IDs from CustomScripts.
' For each project it fetches the active tasks through a stored procedure, runs each task's SQL
' text on the database and writes status and task log rows around every task. The four MyWave
' PowerBI methods each fetch the active rows for one fixed task kind, build API credentials from
' each row and pass them to a new MyWavePowerBITaskManager, together with this form's progress
' controls and SyncErrorLog. Every method opens its own SqlConnection from FAcDBConnection and
' closes it in a Finally block.
Option Strict On
Imports System.Data.SqlClient

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Runs every ETL project listed in CustomScripts, one after another, on one connection that is
    ''' opened and closed for each project. Tasks within a project run in ItemDisplaySeq order. Each
    ''' task gets a status row before and after its SQL, plus a task log row. ProcessSuccess is
    ''' set per project, and a project that fails keeps the return value False for the run.
    ''' </summary>
    Public Function DoProcess_BI_ETL_PROJECT() As Boolean
        ' The returned value always ends up equal to Not ProjectFailed after the last project.
        ' Each project sets it to either Not ProjectFailed or False, and it sets False only
        ' together with ProjectFailed.
        Dim ProcessSuccess As Boolean = False
        Dim ProjectFailed As Boolean = False
        ' One table serves all projects. Fill appends each project's task rows to the rows already
        ' there, so the Select further down has to filter by the current project to leave earlier
        ' projects' tasks out.
        Dim MyDatatable As New DataTable
        Dim DBConnectionX As String = FAcDBConnection.DBConnectionString
        ' One connection object for the whole run, opened at the start of each project's Try and
        ' closed in its Finally. Every fetch, status write, task SQL and log write of a project
        ' goes over it.
        Dim MyConnection As New SqlConnection(DBConnectionX)

        ' Split on the semicolon only; blanks around each ID are trimmed below. An empty entry,
        ' such as one left by a trailing semicolon, still goes through the loop as a project.
        Dim ETLProjectList = CustomScripts.Split(CChar(";"))
        ' One batch ID for the whole run, shared by every project: today's date as eight digits, a
        ' hyphen, then the first six characters of a new Guid's text, which are hex digits.
        Dim AcProcessBatchID = String.Format("{0}-{1}", Today.ToString("yyyyMMdd"), Guid.NewGuid.ToString.Substring(0, 6))
        For Each EtlProject As String In ETLProjectList
            ' The trimmed ID goes both to the fetch procedure and to the row filter, so "A; B"
            ' runs projects "A" and "B".
            EtlProject = EtlProject.Trim()

            ' Used only for its length, since each dash rule around the heading is twice as long
            ' as this text. For project SALES the text has 29 characters, so each rule is 58
            ' dashes.
            Dim TempSyncStartTime = String.Format("Running ETL Project: {0}...", EtlProject)
            mmProcessLog.AppendText(String.Format("{0}{0}{1}{0}", vbCrLf, StrDup(TempSyncStartTime.Length * 2, "-")))
            mmProcessLog.AppendText(String.Format("Running ETL Project: {0}...", EtlProject))
            mmProcessLog.AppendText(String.Format("{0}{1}{0}{0}", vbCrLf, StrDup(TempSyncStartTime.Length * 2, "-")))
            ' Lets the form process pending messages, so the new heading shows before the database
            ' work starts.
            Application.DoEvents()
            Try
                ' Inside the Try, so a failed open counts as a project failure and the next
                ' project still gets its turn.
                MyConnection.Open()
                Dim strSQLCm As String = "pfGetAcBIETLProjectTaskAsForActiveAutoTaskByProjectID"
                Using MyCommand As New SqlDataAdapter(strSQLCm, MyConnection)
                    MyCommand.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The task list fetch may take up to 600 seconds.
                    MyCommand.SelectCommand.CommandTimeout = 600
                    ' The result must carry the columns the task loop reads by name: AcCompanyID,
                    ' AcBIETLProjectMID, AcBIETLTaskMID, AcBIETLProjectTaskAsID, TaskSQL,
                    ' TaskRemark, AcBIETLTaskMDesc and ItemDisplaySeq. A missing column throws
                    ' into the project Catch.
                    MyCommand.SelectCommand.Parameters.AddWithValue("AcBIETLProjectMID", EtlProject)

                    MyCommand.Fill(MyDatatable)
                End Using

                ' The filter text for DataTable.Select comes from SymeTra's GenerateScript, with
                ' the project ID set as its parameter. Only rows of the current project pass,
                ' which keeps rows left in MyDatatable from earlier projects out of this run.
                Dim MyScripts = New SymeTra("AcBIETLProjectMID = @AcBIETLProjectMID#s")
                MyScripts.SetParameter("AcBIETLProjectMID", EtlProject, True)
                ' Sorted by project, then ItemDisplaySeq, then task ID, so tasks with equal
                ' sequence numbers run in task ID order. When nothing matches, Select returns an
                ' empty array and the task loop does nothing.
                Dim AcBIETLProjectTasks() As DataRow = MyDatatable.Select(MyScripts.GenerateScript(False), "AcBIETLProjectMID, ItemDisplaySeq, AcBIETLTaskMID")

                ' These hold the current task's values and are reused for every row. Each one is
                ' overwritten from the row or reset at the top of the loop before it is used, so
                ' none of these starting values is ever written to the database.
                Dim iAcCompanyId As String = String.Empty
                Dim iAcProcessTaskID As String = String.Empty
                Dim iAcProcessActionStoreProcID As String = String.Empty
                Dim iProcessTaskSQL As String = String.Empty
                Dim iAcProcessRemark As String = String.Empty
                Dim iAcProcessTaskMDesc As String = String.Empty
                Dim iTaskSeq = 1D


                Dim iSyncStartTime As Date = Now()
                Dim iSyncEndTime As Date = Now()
                Dim iLastSyncDate As Date = Now()
                Dim iSyncStatus As String = "NEW"
                Dim iSyncLog As String = String.Empty
                Dim iSyncErrorMsg As String = String.Empty
                Dim iTaskActionTitle As String = String.Empty

                ' Counts tasks from 1 within the current project. It feeds the [i/count] progress
                ' text and ProcessBatchSeq, and starts again at 1 for each project.
                Dim i = 1
                Dim SyncCount = AcBIETLProjectTasks.Length
                ' The bar is reset per project and sized to this project's task count, one step
                ' per task.
                Me.pbarMaster.Position = 0
                Me.pbarMaster.Properties.Maximum = SyncCount
                For Each f As DataRow In AcBIETLProjectTasks
                    iAcCompanyId = f("AcCompanyID").ToString()
                    ' EtlProject takes the row's project ID, which the filter makes equal to the
                    ' trimmed list entry. The project Catch reports whatever value it holds at
                    ' that moment.
                    EtlProject = f("AcBIETLProjectMID").ToString()
                    iAcProcessTaskID = f("AcBIETLTaskMID").ToString()
                    iAcProcessActionStoreProcID = f("AcBIETLProjectTaskAsID").ToString()
                    iProcessTaskSQL = f("TaskSQL").ToString()
                    iAcProcessRemark = f("TaskRemark").ToString()
                    iAcProcessTaskMDesc = f("AcBIETLTaskMDesc").ToString()
                    ' A null or non-numeric ItemDisplaySeq throws here, outside the task Try. That
                    ' ends the whole project rather than failing one task.
                    iTaskSeq = Convert.ToDecimal(f("ItemDisplaySeq"))

                    ' All three times are stamped once at task start, so the first status row
                    ' shows start, end and last sync equal. Only the end time is stamped again, in
                    ' the Finally.
                    iSyncStartTime = Now()
                    iSyncEndTime = Now()
                    iLastSyncDate = Now()
                    iSyncStatus = "PROCESSING"
                    iSyncLog = String.Empty
                    iSyncErrorMsg = String.Empty

                    ' The bar steps before the task runs, so it counts tasks started and reaches
                    ' Maximum when the last task begins.
                    pbarMaster.Position += 1
                    ' Kept for SyncErrorLog, where it follows the error message of a failed task.
                    ' For the second of five tasks it reads like "ETL Task: T1 ; Load (Project:
                    ' P1; Task Seq: 2)... [2/5]".
                    iTaskActionTitle = String.Format("ETL Task: {0} ; {1} (Project: {2}; Task Seq: {3})... [{4}/{5}]", iAcProcessTaskID, iAcProcessTaskMDesc, EtlProject, iTaskSeq.ToString, i.ToString, SyncCount.ToString)
                    lblProgress.Text = String.Format("Running ETL Task: {0} ; {1} (Project: {2}; Task Seq: {3})... [{4}/{5}]", iAcProcessTaskID, iAcProcessTaskMDesc, EtlProject, iTaskSeq.ToString, i.ToString, SyncCount.ToString)
                    mmProcessLog.AppendText(vbCrLf)
                    mmProcessLog.AppendText(lblProgress.Text)
                    Application.DoEvents()

                    ' One Try covers both the PROCESSING status write and the task SQL, so an
                    ' error in either marks the task FAILED. If the status write throws, the task
                    ' SQL is not run at all.
                    Try
                        Using MyCommand As New SqlCommand()
                            MyCommand.Connection = MyConnection
                            MyCommand.CommandTimeout = 60 * 60
                            MyCommand.CommandType = CommandType.Text
                            ' Status call before the task runs, with status PROCESSING and an
                            ' empty log. The Finally calls the same procedure again with the same
                            ' keys, the final status and the new end time.
                            MyCommand.CommandText = "EXEC pfSetAcBIETLProjectTaskAsProcessLog @AcBIETLProjectMID, @AcBIETLTaskMID, @AcBIETLProjectTaskAsID, @LastSyncDate, @SyncStartTime, @SyncEndTime, @SyncStatus, @SyncTriggerMethod, @SyncBy, @SyncLog"

                            MyCommand.Parameters.AddWithValue("AcBIETLProjectMID", EtlProject)
                            MyCommand.Parameters.AddWithValue("AcBIETLTaskMID", iAcProcessTaskID)
                            MyCommand.Parameters.AddWithValue("AcBIETLProjectTaskAsID", iAcProcessActionStoreProcID)

                            MyCommand.Parameters.AddWithValue("LastSyncDate", iLastSyncDate)
                            MyCommand.Parameters.AddWithValue("SyncStartTime", iSyncStartTime)
                            MyCommand.Parameters.AddWithValue("SyncEndTime", iSyncEndTime)
                            MyCommand.Parameters.AddWithValue("SyncStatus", iSyncStatus)
                            ' The form's trigger method is sent as its name text.
                            MyCommand.Parameters.AddWithValue("SyncTriggerMethod", MySyncTriggerMethod.ToString)
                            MyCommand.Parameters.AddWithValue("SyncBy", "PROCESS MANAGER")
                            MyCommand.Parameters.AddWithValue("SyncLog", iSyncLog)

                            MyCommand.ExecuteNonQuery()
                        End Using

                        Using MyCommand As New SqlCommand
                            MyCommand.Connection = MyConnection
                            ' Task SQL may run up to 36000 seconds, which is ten hours, against
                            ' the one-hour limit on the log calls.
                            MyCommand.CommandTimeout = 60 * 60 * 10
                            MyCommand.CommandType = CommandType.Text
                            ' The TaskSQL column runs exactly as stored, as one text batch with no
                            ' parameters, and anything it returns is discarded.
                            MyCommand.CommandText = iProcessTaskSQL

                            MyCommand.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        ' A non-empty message is the only failure signal; both the Finally and the
                        ' task log row test it.
                        iSyncErrorMsg = ex.Message

                        ' Two blank lines, then the message, a blank line and the task title, so
                        ' each failure forms its own block in SyncErrorLog.
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine(ex.Message)
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine(iTaskActionTitle)
                    Finally
                        ' Runs after success and after a caught error alike, so every task whose
                        ' fields were read gets an end time and a final status call.
                        iSyncEndTime = Now()
                        If iSyncErrorMsg <> String.Empty Then
                            iSyncStatus = "FAILED"
                            iSyncLog = iSyncErrorMsg
                            lblProgress.Text = String.Format("Failed: {0}", iSyncErrorMsg)
                            mmProcessLog.AppendText(vbCrLf)
                            mmProcessLog.AppendText(String.Format("Failed: {0}", iSyncErrorMsg))
                            mmProcessLog.AppendText(vbCrLf)
                            Application.DoEvents()
                        Else
                            iSyncStatus = "SUCCESS"
                            lblProgress.Text = String.Format("Success")
                            mmProcessLog.AppendText(vbCrLf)
                            mmProcessLog.AppendText(String.Format("Success"))
                            mmProcessLog.AppendText(vbCrLf)
                            Application.DoEvents()
                        End If
                        ' If this final status write throws, nothing here catches it, so the
                        ' project Catch takes over. This task's log row and the project's
                        ' remaining tasks are then skipped.
                        Using MyCommand As New SqlCommand()
                            MyCommand.Connection = MyConnection
                            MyCommand.CommandTimeout = 60 * 60
                            MyCommand.CommandType = CommandType.Text
                            MyCommand.CommandText = "EXEC pfSetAcBIETLProjectTaskAsProcessLog @AcBIETLProjectMID, @AcBIETLTaskMID, @AcBIETLProjectTaskAsID, @LastSyncDate, @SyncStartTime, @SyncEndTime, @SyncStatus, @SyncTriggerMethod, @SyncBy, @SyncLog"

                            MyCommand.Parameters.AddWithValue("AcBIETLProjectMID", EtlProject)
                            MyCommand.Parameters.AddWithValue("AcBIETLTaskMID", iAcProcessTaskID)
                            MyCommand.Parameters.AddWithValue("AcBIETLProjectTaskAsID", iAcProcessActionStoreProcID)

                            MyCommand.Parameters.AddWithValue("LastSyncDate", iLastSyncDate)
                            MyCommand.Parameters.AddWithValue("SyncStartTime", iSyncStartTime)
                            MyCommand.Parameters.AddWithValue("SyncEndTime", iSyncEndTime)
                            MyCommand.Parameters.AddWithValue("SyncStatus", iSyncStatus)
                            MyCommand.Parameters.AddWithValue("SyncTriggerMethod", MySyncTriggerMethod.ToString)
                            MyCommand.Parameters.AddWithValue("SyncBy", "PROCESS MANAGER")
                            MyCommand.Parameters.AddWithValue("SyncLog", iSyncLog)

                            MyCommand.ExecuteNonQuery()
                        End Using
                    End Try

                    ' Task log row, written after both status calls and outside the task Try. Each
                    ' task counts as one record, presented once and then either processed or
                    ' rejected.
                    Using MyCommand As New SqlCommand()
                        MyCommand.Connection = MyConnection
                        MyCommand.CommandTimeout = 60 * 60
                        MyCommand.CommandType = CommandType.Text
                        MyCommand.CommandText = "EXEC pfAcBIETLProjectTaskLogMAddNewUpdateExists @AcBIETLProjectMID, @AcBIETLTaskMID, @AcCompanyID, @ProcessBatchID, @ProcessBatchSeq, @ProcessDate, @ProcessStartTime, @ProcessEndTime, @ProcessedFileName, @RecordPresented, @RecordProcessed, @RecordRejected, @RecordLog, @ProcessedFileContent, @AcUserID"

                        MyCommand.Parameters.AddWithValue("AcBIETLProjectMID", EtlProject)
                        MyCommand.Parameters.AddWithValue("AcBIETLTaskMID", iAcProcessTaskID)
                        MyCommand.Parameters.AddWithValue("AcCompanyID", iAcCompanyId)
                        ' Batch ID plus ProcessBatchSeq place the task within this run. Because i
                        ' restarts per project, every project in one run has its own seq 1.
                        MyCommand.Parameters.AddWithValue("ProcessBatchID", AcProcessBatchID)
                        MyCommand.Parameters.AddWithValue("ProcessBatchSeq", i)
                        ' The date part of the start time only, with the time of day set to
                        ' midnight.
                        MyCommand.Parameters.AddWithValue("ProcessDate", iSyncStartTime.Date())
                        MyCommand.Parameters.AddWithValue("ProcessStartTime", iSyncStartTime)
                        MyCommand.Parameters.AddWithValue("ProcessEndTime", iSyncEndTime)
                        ' The ProcessedFileName slot carries the task-as ID, and
                        ' ProcessedFileContent below carries the task's SQL text.
                        MyCommand.Parameters.AddWithValue("ProcessedFileName", iAcProcessActionStoreProcID)
                        If iSyncErrorMsg <> String.Empty Then
                            MyCommand.Parameters.AddWithValue("RecordPresented", 1)
                            MyCommand.Parameters.AddWithValue("RecordProcessed", 0)
                            MyCommand.Parameters.AddWithValue("RecordRejected", 1)
                            ' A failed task logs "FAILED: " followed by the error message; a
                            ' successful task logs just "SUCCESS".
                            MyCommand.Parameters.AddWithValue("RecordLog", String.Format("{0}: {1}", iSyncStatus, iSyncLog))
                        Else
                            MyCommand.Parameters.AddWithValue("RecordPresented", 1)
                            MyCommand.Parameters.AddWithValue("RecordProcessed", 1)
                            MyCommand.Parameters.AddWithValue("RecordRejected", 0)
                            MyCommand.Parameters.AddWithValue("RecordLog", String.Format("{0}", iSyncStatus))
                        End If
                        MyCommand.Parameters.AddWithValue("ProcessedFileContent", iProcessTaskSQL)
                        MyCommand.Parameters.AddWithValue("AcUserID", "PROCESS MANAGER")

                        MyCommand.ExecuteNonQuery()
                    End Using
                    ' Counts only tasks that reached the end of the loop body, so it also numbers
                    ' the next task's log row.
                    i += 1
                Next
                ' This is set even when some tasks failed, because task errors are caught inside
                ' the loop. It means only that every task of this and each earlier project was reached.
                ProcessSuccess = Not ProjectFailed

            Catch ex As Exception
                ' Project-level errors land here, such as fetching tasks, opening the connection,
                ' an ItemDisplaySeq conversion or a log write. The next project still runs, but
                ' the result stays False.
                ProcessSuccess = False
                ProjectFailed = True
                SyncErrorLog.AppendLine()
                SyncErrorLog.AppendLine(String.Format("ETL Project: {0}; {1}", EtlProject, ex.Message))
            Finally
                MyConnection.Close()
            End Try
        Next
        ' Two line breaks close the run's log output after the last project.
        mmProcessLog.AppendText(String.Format("{0}{0}", vbCrLf))

        Return ProcessSuccess
    End Function

#Region "MYWAVE_POWERBI_FINANCE"
    ''' <summary>
    ''' Handles the MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT task for each active row the fetch
    ''' returns, running the rows in order. True means every row went through its manager call
    ''' without an exception; an empty result also gives True.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT() As Boolean
        Dim ProcessSuccess As Boolean = False
        Dim MyDatatable As New DataTable
        Dim DBConnectionX As String = FAcDBConnection.DBConnectionString
        ' This connection serves only the fetch below; the task manager is given FAcDBConnection
        ' instead. The connection stays open through the row loop and is closed in the Finally.
        Dim MyConnection As New SqlConnection(DBConnectionX)
        Try
            MyConnection.Open()
            Dim strSQLCm As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"
            Using MyCommand As New SqlDataAdapter(strSQLCm, MyConnection)
                MyCommand.SelectCommand.CommandType = CommandType.StoredProcedure
                MyCommand.SelectCommand.CommandTimeout = 600
                ' The enum member's name text is what selects the task kind in the procedure.
                MyCommand.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT.ToString)
                MyCommand.Fill(MyDatatable)
            End Using

            For Each MyRow As DataRow In MyDatatable.Rows
                Dim iAcProjectMID As String = MyRow.Item("AcMyWavePowerBIProjectMID").ToString
                Dim iAcMyWavePowerBITaskMID As String = MyRow.Item("AcMyWavePowerBITaskMID").ToString
                Dim iAcCompanyID As String = MyRow.Item("AcCompanyID").ToString
                ' A null or non-date EffectiveDate throws here, outside the inner Try. The outer
                ' Catch then ends the loop and the method returns False, with no text added to
                ' SyncErrorLog.
                Dim iEffectiveDate As Date = Convert.ToDateTime(MyRow.Item("EffectiveDate"))
                Dim iAcMyWavePowerBIStoreID As String = MyRow.Item("AcMyWavePowerBIStoreID").ToString

                Dim iMyWavePowerBI_API_ClientID As String = MyRow.Item("ClientID").ToString
                ' The ClientPassword column goes into Password_Encrypted as read; this code does
                ' not transform it.
                Dim iMyWavePowerBI_API_ClientPassword As String = MyRow.Item("ClientPassword").ToString
                Dim iMyWavePowerBI_API_Host As String = MyRow.Item("HostName").ToString
                Dim iMyWavePowerBI_API_CompanyUUID As String = MyRow.Item("CompanyUUID").ToString

                Dim iBaseUrl As String = MyRow.Item("BaseUrl").ToString
                Dim iMyWaveFinanceEndPoint As String = MyRow.Item("MyWaveFinanceEndPoint").ToString
                Dim iServiceUrl As String = MyRow.Item("ServiceUrl").ToString
                ' Base URL and finance endpoint are joined with no separator, and the service path
                ' follows after a slash. For example, base "A/", endpoint "fin" and service "acct"
                ' give "A/fin/acct".
                Dim iMyWavePowerBI_API_APIEndPoint As String = String.Format("{0}{1}/{2}", iBaseUrl, iMyWaveFinanceEndPoint, iServiceUrl)

                Dim MyMyWavePowerBI_API_Credentials As New MyWavePowerBI_API_Credentials
                MyMyWavePowerBI_API_Credentials.Username = iMyWavePowerBI_API_ClientID
                MyMyWavePowerBI_API_Credentials.Password_Encrypted = iMyWavePowerBI_API_ClientPassword
                MyMyWavePowerBI_API_Credentials.Host = iMyWavePowerBI_API_Host
                MyMyWavePowerBI_API_Credentials.CompanyUUID = iMyWavePowerBI_API_CompanyUUID
                MyMyWavePowerBI_API_Credentials.APIEndPoint = iMyWavePowerBI_API_APIEndPoint

                Try
                    ' A new manager for each row, so no settings carry over from one row to the
                    ' next.
                    Dim MyWavePowerBITaskManager As New MyWavePowerBITaskManager(FAcDBConnection)
                    '' create and prepare params
                    MyWavePowerBITaskManager.AcCompanyID = iAcCompanyID
                    MyWavePowerBITaskManager.AcMyWavePowerBIProjectMID = iAcProjectMID
                    MyWavePowerBITaskManager.AcMyWavePowerBIStoreID = iAcMyWavePowerBIStoreID
                    '' run process -----------------------------------------------------------------------
                    MyWavePowerBITaskManager.MySyncTriggerMethod = CType(Me.MySyncTriggerMethod, MyWavePowerBITaskBase.SyncTriggerMethodEnum)
                    ' Passing this form's label, progress bar, text log and SyncErrorLog lets the
                    ' manager write to the same display and the same error log.
                    MyWavePowerBITaskManager.lblProgress = Me.lblProgress
                    MyWavePowerBITaskManager.pbarMaster = Me.pbarMaster
                    MyWavePowerBITaskManager.mmProcessLog = Me.mmProcessLog
                    MyWavePowerBITaskManager.SyncErrorLog = Me.SyncErrorLog
                    MyWavePowerBITaskManager.SyncBy = "PROCESS MANAGER"
                    MyWavePowerBITaskManager.MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
                    MyWavePowerBITaskManager.DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT()
                    ' Copied back after the task, so Me.SyncErrorLog refers to the builder the
                    ' manager holds at the end, even if the manager replaced the one it was given.
                    Me.SyncErrorLog = MyWavePowerBITaskManager.SyncErrorLog

                    MyWavePowerBITaskManager = Nothing

                Catch ex As Exception
                    ' This fixed text and the original exception message go into SyncErrorLog,
                    ' and the original is kept as the inner exception. The rethrow ends the row
                    ' loop so later rows are not exported, and the outer Catch turns it into a
                    ' False result.
                    Dim ErrorMsg As String = "Failed to export to MyWave PowerBI"
                    Me.SyncErrorLog.AppendLine(ErrorMsg)
                    Me.SyncErrorLog.AppendLine(ex.Message)
                    Throw New Exception(ErrorMsg, ex)
                End Try

            Next
            ' Reached only when every row finished without the inner rethrow.
            ProcessSuccess = True
        Catch ex As Exception
            ' Takes both the rethrow and any fetch or row-read error. Only the rethrow path has
            ' already written to SyncErrorLog.
            ProcessSuccess = False
        Finally
            ' Runs on both the normal and the failing path; by then the row loop has ended either
            ' way.
            MyConnection.Close()
        End Try
        Return ProcessSuccess
    End Function

    ''' <summary>
    ''' Same flow as the account-department method. Only the task kind sent to the fetch procedure
    ''' and the DoTask method called differ.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACFISCALYEAR() As Boolean
        Dim ProcessSuccess As Boolean = False
        Dim MyDatatable As New DataTable
        Dim DBConnectionX As String = FAcDBConnection.DBConnectionString
        Dim MyConnection As New SqlConnection(DBConnectionX)
        Try
            MyConnection.Open()
            Dim strSQLCm As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"
            Using MyCommand As New SqlDataAdapter(strSQLCm, MyConnection)
                MyCommand.SelectCommand.CommandType = CommandType.StoredProcedure
                MyCommand.SelectCommand.CommandTimeout = 600
                ' Selects the fiscal-year task kind by its enum member name.
                MyCommand.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACFISCALYEAR.ToString)
                MyCommand.Fill(MyDatatable)
            End Using

            For Each MyRow As DataRow In MyDatatable.Rows
                Dim iAcProjectMID As String = MyRow.Item("AcMyWavePowerBIProjectMID").ToString
                Dim iAcMyWavePowerBITaskMID As String = MyRow.Item("AcMyWavePowerBITaskMID").ToString
                Dim iAcCompanyID As String = MyRow.Item("AcCompanyID").ToString
                ' As in the other methods, a bad EffectiveDate here ends the loop through the
                ' outer Catch.
                Dim iEffectiveDate As Date = Convert.ToDateTime(MyRow.Item("EffectiveDate"))
                Dim iAcMyWavePowerBIStoreID As String = MyRow.Item("AcMyWavePowerBIStoreID").ToString

                Dim iMyWavePowerBI_API_ClientID As String = MyRow.Item("ClientID").ToString
                Dim iMyWavePowerBI_API_ClientPassword As String = MyRow.Item("ClientPassword").ToString
                Dim iMyWavePowerBI_API_Host As String = MyRow.Item("HostName").ToString
                Dim iMyWavePowerBI_API_CompanyUUID As String = MyRow.Item("CompanyUUID").ToString

                Dim iBaseUrl As String = MyRow.Item("BaseUrl").ToString
                Dim iMyWaveFinanceEndPoint As String = MyRow.Item("MyWaveFinanceEndPoint").ToString
                Dim iServiceUrl As String = MyRow.Item("ServiceUrl").ToString
                Dim iMyWavePowerBI_API_APIEndPoint As String = String.Format("{0}{1}/{2}", iBaseUrl, iMyWaveFinanceEndPoint, iServiceUrl)

                Dim MyMyWavePowerBI_API_Credentials As New MyWavePowerBI_API_Credentials
                MyMyWavePowerBI_API_Credentials.Username = iMyWavePowerBI_API_ClientID
                MyMyWavePowerBI_API_Credentials.Password_Encrypted = iMyWavePowerBI_API_ClientPassword
                MyMyWavePowerBI_API_Credentials.Host = iMyWavePowerBI_API_Host
                MyMyWavePowerBI_API_Credentials.CompanyUUID = iMyWavePowerBI_API_CompanyUUID
                MyMyWavePowerBI_API_Credentials.APIEndPoint = iMyWavePowerBI_API_APIEndPoint

                Try
                    Dim MyWavePowerBITaskManager As New MyWavePowerBITaskManager(FAcDBConnection)
                    '' create and prepare params
                    MyWavePowerBITaskManager.AcCompanyID = iAcCompanyID
                    MyWavePowerBITaskManager.AcMyWavePowerBIProjectMID = iAcProjectMID
                    MyWavePowerBITaskManager.AcMyWavePowerBIStoreID = iAcMyWavePowerBIStoreID
                    '' run process -----------------------------------------------------------------------
                    MyWavePowerBITaskManager.MySyncTriggerMethod = CType(Me.MySyncTriggerMethod, MyWavePowerBITaskBase.SyncTriggerMethodEnum)
                    MyWavePowerBITaskManager.lblProgress = Me.lblProgress
                    MyWavePowerBITaskManager.pbarMaster = Me.pbarMaster
                    MyWavePowerBITaskManager.mmProcessLog = Me.mmProcessLog
                    MyWavePowerBITaskManager.SyncErrorLog = Me.SyncErrorLog
                    MyWavePowerBITaskManager.SyncBy = "PROCESS MANAGER"
                    MyWavePowerBITaskManager.MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
                    ' The only other change from the account-department method: this row runs the
                    ' fiscal-year task.
                    MyWavePowerBITaskManager.DoTask_MYWAVE_POWERBI_FINANCE_ACFISCALYEAR()
                    Me.SyncErrorLog = MyWavePowerBITaskManager.SyncErrorLog

                    MyWavePowerBITaskManager = Nothing

                Catch ex As Exception
                    Dim ErrorMsg As String = "Failed to export to MyWave PowerBI"
                    Me.SyncErrorLog.AppendLine(ErrorMsg)
                    Me.SyncErrorLog.AppendLine(ex.Message)
                    Throw New Exception(ErrorMsg, ex)
                End Try

            Next
            ' True only if no row raised an exception; an empty result also gives True.
            ProcessSuccess = True
        Catch ex As Exception
            ProcessSuccess = False
        Finally
            MyConnection.Close()
        End Try
        Return ProcessSuccess
    End Function
    ''' <summary>
    ''' Same flow as the account-department method. Only the task kind sent to the fetch procedure
    ''' and the DoTask method called differ.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACFISCALMONTH() As Boolean
        Dim ProcessSuccess As Boolean = False
        Dim MyDatatable As New DataTable
        Dim DBConnectionX As String = FAcDBConnection.DBConnectionString
        Dim MyConnection As New SqlConnection(DBConnectionX)
        Try
            MyConnection.Open()
            Dim strSQLCm As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"
            Using MyCommand As New SqlDataAdapter(strSQLCm, MyConnection)
                MyCommand.SelectCommand.CommandType = CommandType.StoredProcedure
                MyCommand.SelectCommand.CommandTimeout = 600
                ' Selects the fiscal-month task kind by its enum member name.
                MyCommand.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACFISCALMONTH.ToString)
                MyCommand.Fill(MyDatatable)
            End Using

            For Each MyRow As DataRow In MyDatatable.Rows
                Dim iAcProjectMID As String = MyRow.Item("AcMyWavePowerBIProjectMID").ToString
                Dim iAcMyWavePowerBITaskMID As String = MyRow.Item("AcMyWavePowerBITaskMID").ToString
                Dim iAcCompanyID As String = MyRow.Item("AcCompanyID").ToString
                Dim iEffectiveDate As Date = Convert.ToDateTime(MyRow.Item("EffectiveDate"))
                Dim iAcMyWavePowerBIStoreID As String = MyRow.Item("AcMyWavePowerBIStoreID").ToString

                Dim iMyWavePowerBI_API_ClientID As String = MyRow.Item("ClientID").ToString
                Dim iMyWavePowerBI_API_ClientPassword As String = MyRow.Item("ClientPassword").ToString
                Dim iMyWavePowerBI_API_Host As String = MyRow.Item("HostName").ToString
                Dim iMyWavePowerBI_API_CompanyUUID As String = MyRow.Item("CompanyUUID").ToString

                Dim iBaseUrl As String = MyRow.Item("BaseUrl").ToString
                Dim iMyWaveFinanceEndPoint As String = MyRow.Item("MyWaveFinanceEndPoint").ToString
                Dim iServiceUrl As String = MyRow.Item("ServiceUrl").ToString
                Dim iMyWavePowerBI_API_APIEndPoint As String = String.Format("{0}{1}/{2}", iBaseUrl, iMyWaveFinanceEndPoint, iServiceUrl)

                Dim MyMyWavePowerBI_API_Credentials As New MyWavePowerBI_API_Credentials
                MyMyWavePowerBI_API_Credentials.Username = iMyWavePowerBI_API_ClientID
                MyMyWavePowerBI_API_Credentials.Password_Encrypted = iMyWavePowerBI_API_ClientPassword
                MyMyWavePowerBI_API_Credentials.Host = iMyWavePowerBI_API_Host
                MyMyWavePowerBI_API_Credentials.CompanyUUID = iMyWavePowerBI_API_CompanyUUID
                MyMyWavePowerBI_API_Credentials.APIEndPoint = iMyWavePowerBI_API_APIEndPoint

                Try
                    Dim MyWavePowerBITaskManager As New MyWavePowerBITaskManager(FAcDBConnection)
                    '' create and prepare params
                    MyWavePowerBITaskManager.AcCompanyID = iAcCompanyID
                    MyWavePowerBITaskManager.AcMyWavePowerBIProjectMID = iAcProjectMID
                    MyWavePowerBITaskManager.AcMyWavePowerBIStoreID = iAcMyWavePowerBIStoreID
                    '' run process -----------------------------------------------------------------------
                    MyWavePowerBITaskManager.MySyncTriggerMethod = CType(Me.MySyncTriggerMethod, MyWavePowerBITaskBase.SyncTriggerMethodEnum)
                    MyWavePowerBITaskManager.lblProgress = Me.lblProgress
                    MyWavePowerBITaskManager.pbarMaster = Me.pbarMaster
                    MyWavePowerBITaskManager.mmProcessLog = Me.mmProcessLog
                    MyWavePowerBITaskManager.SyncErrorLog = Me.SyncErrorLog
                    MyWavePowerBITaskManager.SyncBy = "PROCESS MANAGER"
                    MyWavePowerBITaskManager.MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
                    ' Runs the fiscal-month task for this row.
                    MyWavePowerBITaskManager.DoTask_MYWAVE_POWERBI_FINANCE_ACFISCALMONTH()
                    Me.SyncErrorLog = MyWavePowerBITaskManager.SyncErrorLog

                    MyWavePowerBITaskManager = Nothing

                Catch ex As Exception
                    Dim ErrorMsg As String = "Failed to export to MyWave PowerBI"
                    Me.SyncErrorLog.AppendLine(ErrorMsg)
                    Me.SyncErrorLog.AppendLine(ex.Message)
                    Throw New Exception(ErrorMsg, ex)
                End Try

            Next
            ' True only if no row raised an exception; an empty result also gives True.
            ProcessSuccess = True
        Catch ex As Exception
            ProcessSuccess = False
        Finally
            MyConnection.Close()
        End Try
        Return ProcessSuccess
    End Function
    ''' <summary>
    ''' Same flow as the account-department method. Only the task kind sent to the fetch procedure
    ''' and the DoTask method called differ.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACCOMPANY() As Boolean
        Dim ProcessSuccess As Boolean = False
        Dim MyDatatable As New DataTable
        Dim DBConnectionX As String = FAcDBConnection.DBConnectionString
        Dim MyConnection As New SqlConnection(DBConnectionX)
        Try
            MyConnection.Open()
            Dim strSQLCm As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"
            Using MyCommand As New SqlDataAdapter(strSQLCm, MyConnection)
                MyCommand.SelectCommand.CommandType = CommandType.StoredProcedure
                MyCommand.SelectCommand.CommandTimeout = 600
                ' Selects the company task kind by its enum member name.
                MyCommand.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACCOMPANY.ToString)
                MyCommand.Fill(MyDatatable)
            End Using

            For Each MyRow As DataRow In MyDatatable.Rows
                Dim iAcProjectMID As String = MyRow.Item("AcMyWavePowerBIProjectMID").ToString
                Dim iAcMyWavePowerBITaskMID As String = MyRow.Item("AcMyWavePowerBITaskMID").ToString
                Dim iAcCompanyID As String = MyRow.Item("AcCompanyID").ToString
                Dim iEffectiveDate As Date = Convert.ToDateTime(MyRow.Item("EffectiveDate"))
                Dim iAcMyWavePowerBIStoreID As String = MyRow.Item("AcMyWavePowerBIStoreID").ToString

                Dim iMyWavePowerBI_API_ClientID As String = MyRow.Item("ClientID").ToString
                Dim iMyWavePowerBI_API_ClientPassword As String = MyRow.Item("ClientPassword").ToString
                Dim iMyWavePowerBI_API_Host As String = MyRow.Item("HostName").ToString
                Dim iMyWavePowerBI_API_CompanyUUID As String = MyRow.Item("CompanyUUID").ToString

                Dim iBaseUrl As String = MyRow.Item("BaseUrl").ToString
                Dim iMyWaveFinanceEndPoint As String = MyRow.Item("MyWaveFinanceEndPoint").ToString
                Dim iServiceUrl As String = MyRow.Item("ServiceUrl").ToString
                Dim iMyWavePowerBI_API_APIEndPoint As String = String.Format("{0}{1}/{2}", iBaseUrl, iMyWaveFinanceEndPoint, iServiceUrl)

                Dim MyMyWavePowerBI_API_Credentials As New MyWavePowerBI_API_Credentials
                MyMyWavePowerBI_API_Credentials.Username = iMyWavePowerBI_API_ClientID
                MyMyWavePowerBI_API_Credentials.Password_Encrypted = iMyWavePowerBI_API_ClientPassword
                MyMyWavePowerBI_API_Credentials.Host = iMyWavePowerBI_API_Host
                MyMyWavePowerBI_API_Credentials.CompanyUUID = iMyWavePowerBI_API_CompanyUUID
                MyMyWavePowerBI_API_Credentials.APIEndPoint = iMyWavePowerBI_API_APIEndPoint

                Try
                    Dim MyWavePowerBITaskManager As New MyWavePowerBITaskManager(FAcDBConnection)
                    '' create and prepare params
                    MyWavePowerBITaskManager.AcCompanyID = iAcCompanyID
                    MyWavePowerBITaskManager.AcMyWavePowerBIProjectMID = iAcProjectMID
                    MyWavePowerBITaskManager.AcMyWavePowerBIStoreID = iAcMyWavePowerBIStoreID
                    '' run process -----------------------------------------------------------------------
                    MyWavePowerBITaskManager.MySyncTriggerMethod = CType(Me.MySyncTriggerMethod, MyWavePowerBITaskBase.SyncTriggerMethodEnum)
                    MyWavePowerBITaskManager.lblProgress = Me.lblProgress
                    MyWavePowerBITaskManager.pbarMaster = Me.pbarMaster
                    MyWavePowerBITaskManager.mmProcessLog = Me.mmProcessLog
                    MyWavePowerBITaskManager.SyncErrorLog = Me.SyncErrorLog
                    MyWavePowerBITaskManager.SyncBy = "PROCESS MANAGER"
                    MyWavePowerBITaskManager.MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
                    ' Runs the company task for this row.
                    MyWavePowerBITaskManager.DoTask_MYWAVE_POWERBI_FINANCE_ACCOMPANY()
                    Me.SyncErrorLog = MyWavePowerBITaskManager.SyncErrorLog

                    MyWavePowerBITaskManager = Nothing

                Catch ex As Exception
                    Dim ErrorMsg As String = "Failed to export to MyWave PowerBI"
                    Me.SyncErrorLog.AppendLine(ErrorMsg)
                    Me.SyncErrorLog.AppendLine(ex.Message)
                    Throw New Exception(ErrorMsg, ex)
                End Try

            Next
            ' True only if no row raised an exception; an empty result also gives True.
            ProcessSuccess = True
        Catch ex As Exception
            ProcessSuccess = False
        Finally
            MyConnection.Close()
        End Try
        ' False whenever the fetch, a row read or any manager call threw. Rows after the failing
        ' one were not run.
        Return ProcessSuccess
    End Function

#End Region

End Class

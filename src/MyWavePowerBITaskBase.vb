''' <summary>
''' Builds JSON request bodies from finance tables for a sync task and records each run in two
''' database logs. RunProcess resets the run state, then calls DoProcess_BeforeRun, the overridable
''' DoSyncData and DoProcess_AfterRun in that order. The before step stamps SyncStartDate and resets
''' SyncStatus. The after step stamps SyncEndDate and writes one process-log row through a stored
''' procedure, so a derived task puts its work in DoSyncData. Each DoGet_*_RequestBody method asks
''' GetLastSyncDateByType for the task's stored date, picks a start date and an INSERT or UPDATE
''' action from it, reads rows from a per-entity stored procedure and serializes them with
''' Newtonsoft.Json into one indented body under a fresh batch id. AddToTaskLog records per-batch
''' request and response details, and every database call opens its own connection from
''' myDBConnection.
''' </summary>
Public Class MyWavePowerBITaskBase

    ''' <summary>
    ''' Task keys start at 1 and each later member is one higher, so ACLOCATION is 2 and
    ''' ACACOUNTGLDETAIL is 18. The stored procedures receive the member name through ToString, not
    ''' the number, so renaming a member changes the key written to and read from the database.
    ''' </summary>
    Enum IntegrationTaskEnum
        MYWAVE_POWERBI_FINANCE_ACCOMPANY = 1    '== 1
        MYWAVE_POWERBI_FINANCE_ACLOCATION
        MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT
        MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB
        MYWAVE_POWERBI_FINANCE_ACFISCALYEAR
        MYWAVE_POWERBI_FINANCE_ACFISCALMONTH
        MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE
        MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE
        MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART
        MYWAVE_POWERBI_FINANCE_ACCUSTOMER
        MYWAVE_POWERBI_FINANCE_ACSUPPLIER
        MYWAVE_POWERBI_FINANCE_ACACCOUNTSTOCKLINK
        MYWAVE_POWERBI_FINANCE_ACACCOUNTFIXEDASSETLINK
        MYWAVE_POWERBI_FINANCE_ACACCOUNTOPENBALANCE
        MYWAVE_POWERBI_FINANCE_ACCUSOPENBALANCE
        MYWAVE_POWERBI_FINANCE_ACSUPOPENBALANCE
        MYWAVE_POWERBI_FINANCE_ACACCOUNTSTOCKBALANCE
        MYWAVE_POWERBI_FINANCE_ACACOUNTGLDETAIL
    End Enum

    ''' <summary>
    ''' Sent to the process-log procedure as the name "Auto" or "Manual" through ToString, not as
    ''' its number.
    ''' </summary>
    Enum SyncTriggerMethodEnum
        Auto
        Manual
    End Enum

    ''' <summary>
    ''' Reset to Success at the start of every run. GetLastSyncDateByType and DoUpdateProcessLog set
    ''' Failed on an exception, and the process log receives the text "Success" or "Failed".
    ''' </summary>
    Enum SyncStatusEnum
        Success
        Failed
    End Enum

    Enum TaskStatus
        Processed
        Err
    End Enum
    ''' <summary>
    ''' Command timeout in seconds, one hour. The project query, the pending-sales query and every
    ''' DoGet_*_RequestBody reader use it. The two logging procedures use 600 seconds, and
    ''' GetLastSyncDateByType and GetLocationList keep the SqlCommand default of 30 seconds.
    ''' </summary>
    Const COMMAND_TIME_OUT As Integer = 3600
    ''' <summary>
    ''' Supplies the connection string for every database call in this class, and each call opens
    ''' and closes its own SqlConnection from it. It must therefore be set before RunProcess or any
    ''' query method runs.
    ''' </summary>
    Public Property myDBConnection As AcDBConnection
    ''' <summary>
    ''' Identifies the project for the sync-date lookup, the process log and the task log.
    ''' GetLastSyncDateByType reads this property, so it must be set before any DoGet_*_RequestBody
    ''' call.
    ''' </summary>
    Public Property AcMyWavePowerBIProjectMID As String
    ''' <summary>
    ''' Only AddToTaskLog uses the store ID. It calls ToString on it, so leaving it Nothing sends
    ''' the task-log write into its Catch and the row is not written.
    ''' </summary>
    Public Property AcMyWavePowerBIStoreID As String
    ''' <summary>
    ''' Filters GetLocationList and is sent to the task log. AddToTaskLog needs it set for the same
    ''' reason as the store ID.
    ''' </summary>
    Public Property AcCompanyID As String
    ''' <summary>
    ''' Chooses which stored sync date GetLastSyncDateByType reads and which task both logs refer
    ''' to. An unset value is 0, which names no member and is sent as the text "0", so set it before
    ''' the lookup.
    ''' </summary>
    Public Property AcMyWavePowerBITaskMID As IntegrationTaskEnum

    Public Property SyncTriggerMethod As SyncTriggerMethodEnum        '== Auto=0, Manual=1
    Public Property SyncStatus As SyncStatusEnum                      '== Success=0, Failed=1
    ''' <summary>
    ''' RunProcess creates a fresh builder each run. Both logging methods append exception messages
    ''' here, and DoUpdateProcessLog stores the whole text as SyncLog, so it gathers the failures of
    ''' the entire run.
    ''' </summary>
    Public Property SyncErrorLog As System.Text.StringBuilder
    ''' <summary>
    ''' Written only to the process log; task-log rows use the fixed user text "PROCESS MANAGER"
    ''' instead.
    ''' </summary>
    Public Property SyncBy As String

    ''' <summary>
    ''' Set by DoProcess_BeforeRun. It is reused as the run start in both logs and as the
    ''' LastSyncDate passed to the process log, so an override of DoProcess_BeforeRun has to keep
    ''' that assignment.
    ''' </summary>
    Protected Property SyncStartDate As DateTime
    ''' <summary>
    ''' Set by DoProcess_AfterRun just before the process log is written, and read only by
    ''' DoUpdateProcessLog.
    ''' </summary>
    Protected Property SyncEndDate As DateTime

    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Optional. SetProgressText does nothing when this is Nothing, so a task run without a form
    ''' can leave it unset.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' Optional target of DoAddLog, which skips the write when this is Nothing.
    ''' </summary>
    Public Property mmProcessLog As DevExpress.XtraEditors.MemoEdit

    ''' <summary>
    ''' Created together with the object, so code filling in its values does not first have to
    ''' create it.
    ''' </summary>
    Public Property MyMyWavePowerBI_API_Credentials As MyWavePowerBI_API_Credentials = New MyWavePowerBI_API_Credentials

    ''' <summary>
    ''' Per-instance message text with a default, which callers can replace through the property.
    ''' </summary>
    Public Property Err_Msg_Import As String = "No records found to be imported"

    ''' <summary>
    ''' Runs one sync from start to finish. Nothing here catches exceptions, so an exception
    ''' escaping DoSyncData skips DoProcess_AfterRun, and no end time or process-log row is written
    ''' for that run.
    ''' </summary>
    Public Overridable Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        ' The error log is replaced first so messages from an earlier run on the same instance are
        ' not stored again in this run's SyncLog.
        SyncErrorLog = New System.Text.StringBuilder
        SyncTriggerMethod = paramSyncTriggerMethod
        ' The order matters: DoSyncData and the logs rely on SyncStartDate and the reset
        ' SyncStatus, and the process-log write in the last step relies on everything before it.
        DoProcess_BeforeRun()
        DoSyncData()
        DoProcess_AfterRun()

    End Sub

    ''' <summary>
    ''' Stamps the start time and resets SyncStatus to Success, so a Failed left by an earlier run
    ''' on this instance does not carry over. The progress label then shows the start message.
    ''' </summary>
    Protected Overridable Sub DoProcess_BeforeRun()
        SyncStartDate = Now()
        SyncStatus = SyncStatusEnum.Success
        SetProgressText("Process start...")
    End Sub

    ''' <summary>
    ''' Empty in the base class, so RunProcess on a plain instance only stamps times, shows progress
    ''' and writes a process-log row.
    ''' </summary>
    Protected Overridable Sub DoSyncData()
        '== Component that extended by task


    End Sub

    ''' <summary>
    ''' SyncEndDate is set before DoUpdateProcessLog because that call writes it as SyncEndTime. The
    ''' completion text appears even if the log write failed, so check SyncStatus, not the label, to
    ''' learn whether the row was stored.
    ''' </summary>
    Protected Overridable Sub DoProcess_AfterRun()
        SyncEndDate = Now()
        DoUpdateProcessLog()
        SetProgressText("Process completed.")
    End Sub

    ''' <summary>
    ''' DoEvents lets the window process pending messages, so the new label text paints while long
    ''' synchronous work keeps the message loop busy. With no label the call does nothing, which
    ''' suits runs without a form.
    ''' </summary>
    Protected Sub SetProgressText(paramText As String)
        If lblProgress IsNot Nothing Then
            lblProgress.Text = paramText
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Writes one process-log row for the run through a stored procedure. Enum values are sent as
    ''' names: task 1 goes as "MYWAVE_POWERBI_FINANCE_ACCOMPANY", SyncStatus as "Success" or
    ''' "Failed", and the trigger as "Auto" or "Manual".
    ''' </summary>
    Protected Sub DoUpdateProcessLog()

        ' A new connection is opened for this write. Close in Finally runs whether Open, the
        ' parameter setup or the call fails, and closing a connection that never opened does
        ' nothing.
        Dim myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            myConn.Open()

            Dim myCmd As New SqlClient.SqlCommand("pfSetAcMyWavePowerBIProjectTaskAsProcessLog", myConn)
            Dim myParam As SqlClient.SqlParameterCollection

            myCmd.CommandType = System.Data.CommandType.StoredProcedure
            myCmd.CommandTimeout = 600
            myParam = myCmd.Parameters
            myParam.AddWithValue("AcMyWavePowerBIProjectMID", Me.AcMyWavePowerBIProjectMID)
            myParam.AddWithValue("AcMyWavePowerBITaskMID", Me.AcMyWavePowerBITaskMID.ToString)
            ' LastSyncDate receives the run's start time, the same value as SyncStartTime, not
            ' SyncEndDate.
            myParam.AddWithValue("LastSyncDate", Me.SyncStartDate)
            myParam.AddWithValue("SyncStartTime", Me.SyncStartDate)
            myParam.AddWithValue("SyncEndTime", Me.SyncEndDate)
            myParam.AddWithValue("SyncStatus", Me.SyncStatus.ToString)
            myParam.AddWithValue("SyncTriggerMethod", Me.SyncTriggerMethod.ToString())
            myParam.AddWithValue("SyncBy", Me.SyncBy)
            ' The whole accumulated error text goes into this one parameter. If RunProcess never
            ' ran, SyncErrorLog is Nothing, and the NullReferenceException raised here lands in
            ' the Catch below.
            myParam.AddWithValue("SyncLog", Me.SyncErrorLog.ToString())

            ' The row count returned by ExecuteNonQuery is not checked; any run without an
            ' exception counts as written.
            myCmd.ExecuteNonQuery()

        Catch myEx As Exception
            ' The stored LastSyncDate stays at its previous value; the error goes to SyncErrorLog
            ' for the caller.
            Me.SyncStatus = SyncStatusEnum.Failed
            ' The null check matters because a Nothing SyncErrorLog is itself one way to reach
            ' this handler; without it, the handler would throw a second exception.
            If Me.SyncErrorLog IsNot Nothing Then Me.SyncErrorLog.AppendLine(myEx.Message)

        Finally
            ' The connection is closed before control returns, so a failed log write leaves no
            ' open connection behind.
            myConn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the LastSyncDate stored for this project and task. It returns the 3000-01-01 marker
    ''' when no row exists or the stored value is null. Any other failure, including an open failure,
    ''' sets SyncStatus to Failed and is thrown to the caller.
    ''' </summary>
    Public Function GetLastSyncDateByType() As DateTime

        ' Apart from the no-row case, this value also stays when the conversion below fails. In
        ' the DoGet methods, 3000-01-01 is later than 1899-01-01, so a task with no stored date is
        ' requested with StartDate 3000-01-01 and action UPDATE.
        Dim dtResult As DateTime = New Date(3000, 1, 1)
        ' Opens its own connection. The DoGet methods call this while their own connection is
        ' already open, so each DoGet call holds two connections until this one closes.
        Dim myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            myConn.Open()

            ' Runs with the default 30-second command timeout, unlike the entity readers, which
            ' use COMMAND_TIME_OUT.
            Using sqlAdapt As New SqlClient.SqlDataAdapter("pfGetAcMyWavePowerBIProjectTaskAsLastSyncDateByID", myConn)
                sqlAdapt.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                Dim myParam As SqlClient.SqlParameterCollection = sqlAdapt.SelectCommand.Parameters
                myParam.AddWithValue("@AcMyWavePowerBIProjectMID", AcMyWavePowerBIProjectMID)
                ' The task is sent as its member name, the same text DoUpdateProcessLog sends, so
                ' both procedures receive the same task key.
                myParam.AddWithValue("@AcMyWavePowerBITaskMID", AcMyWavePowerBITaskMID.ToString)
                Dim sqlTable As New DataTable
                sqlAdapt.Fill(sqlTable)
                If sqlTable.Rows.Count > 0 Then
                    ' Only the first row is read. A null column arrives as DBNull, and
                    ' Convert.ToDateTime throws InvalidCastException for it, which the first Catch
                    ' swallows so the marker stays. A string that cannot be parsed throws
                    ' FormatException instead, which the second Catch marks Failed and rethrows.
                    dtResult = Convert.ToDateTime(sqlTable.Rows(0)("LastSyncDate"))
                End If
            End Using


        Catch ex As InvalidCastException
        Catch ex As Exception
            ' Failed is set before the rethrow, so SyncStatus shows the failure even when a caller
            ' such as a DoGet method turns the exception into a False result.
            Me.SyncStatus = SyncStatusEnum.Failed
            Throw
        Finally
            ' Runs before the exception leaves the method, so a failed lookup still closes its
            ' connection.
            myConn.Close()
        End Try

        ' Reached on success, on no rows and on the swallowed InvalidCastException; every other
        ' failure has already been rethrown.
        Return dtResult
    End Function

    ''' <summary>
    ''' Returns False for Nothing as well as for an empty path, because VB's = treats Nothing as
    ''' equal to String.Empty. DirectoryInfo.Exists also returns False when the path names a file
    ''' rather than a directory.
    ''' </summary>
    Public Function CheckDirectoryExist(paramFilePath As String) As Boolean
        Dim blnIsExists As Boolean = False

        ' The empty branch leaves the result False without building a DirectoryInfo, whose
        ' constructor throws ArgumentException for an empty path.
        If paramFilePath = String.Empty Then
        Else
            Dim info As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(paramFilePath)
            blnIsExists = info.Exists
        End If

        Return blnIsExists
    End Function

    ''' <summary>
    ''' Writes one request and response record for a batch through a stored procedure. Failures are
    ''' appended to SyncErrorLog and never thrown, and SyncStatus is left unchanged. A missing
    ''' task-log row therefore shows up only in the run's SyncLog text.
    ''' </summary>
    Public Sub AddToTaskLog(paramProcessBatchID As String,
                            paramProcessBatchSeq As Int32,
                            paramProcessIsSuccess As Boolean,
                            paramProcessLog As String,
                            paramRequestUrl As String,
                            paramRequestBody As String,
                            paramResponseBody As String,
                            paramResponseStatusCode As String,
                            paramResponseStatusMessage As String,
                            paramResponseAPI As String,
                            paramResponseReason As String,
                            paramResponseErrorCode As String,
                            paramResponseDeveloperMessage As String
                            )

        ' Each call opens a new connection, so logging many batches means one open and close per
        ' record.
        Dim myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)

        Try
            myConn.Open()

            Dim myCmd As New SqlClient.SqlCommand("pfAcMyWavePowerBIProjectTaskLogMAddNewUpdateExists", myConn)
            Dim myParam As SqlClient.SqlParameterCollection
            myCmd.CommandType = System.Data.CommandType.StoredProcedure
            myCmd.CommandTimeout = 600
            myParam = myCmd.Parameters
            ' The three string identity properties and the batch ID go through ToString, so any of
            ' them being Nothing throws NullReferenceException here, which the Catch records. Set
            ' all of them before a task logs a batch.
            myParam.AddWithValue("AcMyWavePowerBIProjectMID", Me.AcMyWavePowerBIProjectMID.ToString)
            myParam.AddWithValue("AcMyWavePowerBIStoreID", Me.AcMyWavePowerBIStoreID.ToString)
            myParam.AddWithValue("AcMyWavePowerBITaskMID", Me.AcMyWavePowerBITaskMID.ToString)
            myParam.AddWithValue("AcCompanyID", Me.AcCompanyID.ToString)
            myParam.AddWithValue("ProcessBatchID", paramProcessBatchID.ToString)
            myParam.AddWithValue("ProcessBatchSeq", paramProcessBatchSeq)
            ' ProcessDate is the run's start date at midnight and ProcessStartTime the run start,
            ' both shared by every record of the run. ProcessEndTime is taken at the moment of the
            ' call, so a run that started at 09:00 and logs a batch at 09:05 gets a row spanning
            ' 09:00 to 09:05.
            myParam.AddWithValue("ProcessDate", Convert.ToDateTime(Me.SyncStartDate.Date))
            ' Call this only after DoProcess_BeforeRun. Before it, SyncStartDate is
            ' DateTime.MinValue, which a SQL datetime parameter cannot hold, so the write would
            ' fail into the Catch.
            myParam.AddWithValue("ProcessStartTime", Convert.ToDateTime(Me.SyncStartDate))
            myParam.AddWithValue("ProcessEndTime", Convert.ToDateTime(DateTime.Now))

            ' The flag is sent as "Y" or "N" text, the same convention as the IsActive filters
            ' used elsewhere in this class.
            If paramProcessIsSuccess = True Then
                myParam.AddWithValue("ProcessIsSuccess", "Y")
            Else
                myParam.AddWithValue("ProcessIsSuccess", "N")
            End If
            ' ProcessLog, RequestUrl, RequestBody and ResponseBody are passed as given, without
            ' the empty-string substitution applied to the response fields below.
            myParam.AddWithValue("ProcessLog", paramProcessLog)
            myParam.AddWithValue("RequestUrl", paramRequestUrl)
            myParam.AddWithValue("RequestBody", paramRequestBody)
            myParam.AddWithValue("ResponseBody", paramResponseBody)
            ' A response field that is Nothing is sent as an empty string. A parameter whose value
            ' is Nothing is not sent at all, and the procedure would then report it as not
            ' supplied unless it declares a default.
            If paramResponseStatusCode IsNot Nothing Then
                myParam.AddWithValue("ResponseStatusCode", paramResponseStatusCode)
            Else
                myParam.AddWithValue("ResponseStatusCode", String.Empty)
            End If
            If paramResponseStatusMessage IsNot Nothing Then
                myParam.AddWithValue("ResponseStatusMessage", paramResponseStatusMessage)
            Else
                myParam.AddWithValue("ResponseStatusMessage", String.Empty)
            End If
            If paramResponseAPI IsNot Nothing Then
                myParam.AddWithValue("ResponseAPI", paramResponseAPI)
            Else
                myParam.AddWithValue("ResponseAPI", String.Empty)
            End If
            If paramResponseReason IsNot Nothing Then
                myParam.AddWithValue("ResponseReason", paramResponseReason)
            Else
                myParam.AddWithValue("ResponseReason", String.Empty)
            End If

            If paramResponseErrorCode IsNot Nothing Then
                myParam.AddWithValue("ResponseErrorCode", paramResponseErrorCode)
            Else
                myParam.AddWithValue("ResponseErrorCode", String.Empty)
            End If

            If paramResponseDeveloperMessage IsNot Nothing Then
                myParam.AddWithValue("ResponseDeveloperMessage", paramResponseDeveloperMessage)
            Else
                myParam.AddWithValue("ResponseDeveloperMessage", String.Empty)
            End If

            ' Task-log rows are attributed to this fixed text rather than to SyncBy.
            myParam.AddWithValue("AcUserID", "PROCESS MANAGER")
            ' Clearing the local reference does not remove anything; the parameters stay attached
            ' to myCmd for the call below.
            myParam = Nothing

            myCmd.ExecuteNonQuery()

        Catch myEx As Exception
            ' Appends without a null check, so SyncErrorLog must already exist, as RunProcess
            ' ensures. SyncStatus is not changed by a task-log failure.
            SyncErrorLog.AppendLine(myEx.Message.ToString())

        Finally
            myConn.Close()

        End Try


    End Sub

    ''' <summary>
    ''' Builds a one-line error text with two spaces after the colon and the record text trimmed:
    ''' ("Timeout", "  ID 7 ") gives "ERROR:  Timeout | ID 7". A Nothing record text throws
    ''' NullReferenceException at Trim, while a Nothing error text is formatted as empty.
    ''' </summary>
    Public Function ErrorLog(paramErrorLog As String, paramRecordLog As String) As String
        Dim str As String = String.Empty
        Return String.Format("ERROR:  {0} | {1}", paramErrorLog, paramRecordLog.Trim)
    End Function

    ''' <summary>
    ''' Appends the text plus CR LF to the memo's inner edit box, so each call adds a line and
    ''' earlier lines stay. Unlike SetProgressText it does not call DoEvents, so the memo repaints
    ''' only when the message loop next runs.
    ''' </summary>
    Protected Sub DoAddLog(paramLog As String)
        If Me.mmProcessLog IsNot Nothing Then
            Me.mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, Chr(13) & Chr(10)))
        End If
    End Sub

    ''' <summary>
    ''' Returns the active locations of AcCompanyID in ID order, and an empty table when none match.
    ''' It returns Nothing when anything fails, because the Catch discards the exception, so check
    ''' for Nothing before using the result.
    ''' </summary>
    Public Function GetLocationList() As DataTable
        Dim dtResult As DataTable = Nothing

        Dim myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            myConn.Open()
            ' The company ID is bound as a parameter rather than joined into the SQL text. The
            ' query keeps the default 30-second timeout.
            Using sqlAdapt As New SqlClient.SqlDataAdapter("SELECT AcLocationID FROM AcLocation WHERE AcCompanyID = @AcCompanyID AND IsActive = 'Y' ORDER BY AcLocationID", myConn)
                sqlAdapt.SelectCommand.CommandType = System.Data.CommandType.Text
                sqlAdapt.SelectCommand.Parameters.AddWithValue("@AcCompanyID", Me.AcCompanyID)
                Dim sqlTable As New DataTable
                sqlAdapt.Fill(sqlTable)
                dtResult = sqlTable
            End Using

        Catch ex As Exception
        Finally
            myConn.Close()
        End Try

        Return dtResult

    End Function


    ''' <summary>
    ''' Fills paramResult with the IDs of active projects whose EffectiveDate is not after the
    ''' server's current time, in ID order, and returns True even when none qualify. On failure it
    ''' returns False and sets paramErrorLog while paramResult keeps the caller's value; on success
    ''' paramErrorLog is untouched, so pass in an empty string.
    ''' </summary>
    Public Function DoGetActiveIntegrateProject(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        Dim bReturn As Boolean = False
        Using myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
            Try
                myConn.Open()
                ' GETDATE() is evaluated on the database server, so the effective-date cutoff
                ' follows the server clock, not this machine's.
                Using fcmd As New SqlClient.SqlCommand("SELECT AcMyWavePowerBIProjectMID FROM AcMyWavePowerBIProjectM WHERE IsActive = 'Y' AND EffectiveDate <= GETDATE() ORDER BY AcMyWavePowerBIProjectMID", myConn)
                    fcmd.CommandType = CommandType.Text
                    fcmd.CommandTimeout = COMMAND_TIME_OUT
                    Using sFadapt As New SqlClient.SqlDataAdapter(fcmd)
                        Using sFTable As New DataTable
                            sFadapt.Fill(sFTable)
                            paramResult = sFTable
                        End Using
                    End Using
                End Using
                bReturn = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                bReturn = False
            Finally
                myConn.Close()
            End Try

        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Runs the stored procedure named in the EXEC text for one project and returns its rows in
    ''' paramResult. The True and False results and the error-text rules are the same as in
    ''' DoGetActiveIntegrateProject.
    ''' </summary>
    Public Function DoGetPendingUploadPOSCashSalesHeader(paramAcMyWavePowerBIProjectMID As String, ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        Dim bReturn As Boolean = False
        Using myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
            Try
                myConn.Open()
                Using fcmd As New SqlClient.SqlCommand("EXEC pfGetLANRONEXPosCashSalesReadyUpload @AcMyWavePowerBIProjectMID", myConn)
                    fcmd.CommandType = CommandType.Text
                    ' The project ID is bound as a parameter of the EXEC text rather than joined
                    ' into it.
                    fcmd.Parameters.AddWithValue("AcMyWavePowerBIProjectMID", paramAcMyWavePowerBIProjectMID)
                    fcmd.CommandTimeout = COMMAND_TIME_OUT
                    Using sFadapt As New SqlClient.SqlDataAdapter(fcmd)
                        Using sFTable As New DataTable
                            sFadapt.Fill(sFTable)
                            paramResult = sFTable
                        End Using
                    End Using
                End Using
                bReturn = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                bReturn = False
            Finally
                myConn.Close()
            End Try

        End Using
        Return bReturn

    End Function

    ''' <summary>
    ''' Builds one JSON body from the rows that pfSyncMyWaveAcAccountDepartmentSelect returns for
    ''' the chosen start date. It returns True with the body and row count when rows come back,
    ''' False with an empty body, a count of 0 and "Table is empty" when none do, and False with the
    ''' exception message on any failure. Every DoGet_*_RequestBody method below keeps this
    ''' contract.
    ''' </summary>
    Public Function DoGet_AcAccountDepartment_RequestBody(paramAcMyWavePowerBIProjectMID As String, ByRef strRequestBody As String, ByRef iTotalCount As Integer, ByRef paramErrorLog As String) As Boolean
        Dim bReturn As Boolean = False
        ' Reset first so the count is 0 on early failures. An exception part-way through the read
        ' leaves the rows counted so far, while strRequestBody keeps the caller's value, because
        ' it is assigned only after the loop.
        iTotalCount = 0
        Using myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
            Try
                myConn.Open()

                ' Uses the instance's project and task properties, so AcMyWavePowerBITaskMID must
                ' name this entity before the call. A lookup failure is rethrown into this
                ' method's Catch.
                Dim LastSyncDate As DateTime = GetLastSyncDateByType()
                Dim StartDate As DateTime = New Date(3000, 1, 1)
                Dim strAction As String = "INSERT"
                ' There are three cases. Exactly 1899-01-01 keeps that date with INSERT. Any later
                ' date, including the 3000-01-01 returned when no row exists, is used as is with
                ' UPDATE. An earlier date leaves StartDate at 3000-01-01 with INSERT.
                If LastSyncDate = New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate

                ElseIf LastSyncDate > New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate
                    strAction = "UPDATE"

                End If

                Dim QueryString As New System.Text.StringBuilder
                QueryString.Append("pfSyncMyWaveAcAccountDepartmentSelect")

                Using fcmd As New SqlClient.SqlCommand(QueryString.ToString, myConn)
                    fcmd.CommandType = CommandType.StoredProcedure
                    fcmd.CommandTimeout = COMMAND_TIME_OUT
                    ' Only the start date reaches the procedure; no company, project or task value
                    ' is passed to it.
                    fcmd.Parameters.AddWithValue("@LastSyncDate", StartDate)

                    Using sqlDR As SqlClient.SqlDataReader = fcmd.ExecuteReader
                        Dim root_request As New MyWavePowerBI_FinanceAPI_AcAccountDepartment_Request
                        Dim JsonSettings As New Newtonsoft.Json.JsonSerializerSettings
                        ' Ignore drops properties whose value is Nothing from the JSON, so an
                        ' unset field is omitted rather than written as null.
                        JsonSettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                        JsonSettings.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

                        Dim strJson As New System.Text.StringBuilder

                        ' An empty result ends in the "Table is empty" False result, so no body
                        ' without data is ever produced.
                        If sqlDR.HasRows Then

                            '== Front Part of the JSON document with additional details.
                            root_request.batchId = Guid.NewGuid().ToString()
                            ' A new GUID on each call gives every request body its own batchId,
                            ' shared by all rows inside it. Action carries the INSERT or UPDATE
                            ' chosen above.
                            root_request.Action = strAction

                            Do While (sqlDR.Read())
                                iTotalCount += 1
                                Dim data_request As New MyWavePowerBI_FinanceAPI_AcAccountDepartment_Data_Request

                                ' ToString turns a null text column into an empty string, because
                                ' DBNull.ToString returns String.Empty, so the field is still
                                ' written.
                                data_request.AcAccountDepartmentID = sqlDR("AcAccountDepartmentID").ToString
                                data_request.AcAccountDepartmentDesc = sqlDR("AcAccountDepartmentDesc").ToString
                                data_request.AcCompanyID = sqlDR("AcCompanyID").ToString
                                data_request.CreateBy = sqlDR("CreateBy").ToString
                                ' Convert.ToDateTime and Convert.ToInt32 throw
                                ' InvalidCastException on DBNull, so a null date or Stamp fails
                                ' the whole method with False. A missing column name fails the
                                ' same way through IndexOutOfRangeException.
                                data_request.CreateDate = Convert.ToDateTime(sqlDR("CreateDate"))
                                data_request.EditBy = sqlDR("EditBy").ToString
                                data_request.EditDate = Convert.ToDateTime(sqlDR("EditDate"))
                                data_request.Stamp = Convert.ToInt32(sqlDR("Stamp"))

                                ' Add relies on a new request object already holding its data
                                ' list.
                                root_request.data.Add(data_request)

                            Loop

                            ' The whole batch is serialized in one call with indentation, so every
                            ' row read stays in memory until here, and the body grows by the
                            ' indentation whitespace.
                            strJson.Append(Newtonsoft.Json.JsonConvert.SerializeObject(root_request, Newtonsoft.Json.Formatting.Indented, JsonSettings))
                            strRequestBody = strJson.ToString()

                            bReturn = True
                        Else
                            iTotalCount = 0
                            strRequestBody = String.Empty
                            bReturn = False
                            ' Only this text tells a caller that no rows came back rather than
                            ' that something failed, since both cases return False.
                            paramErrorLog = "Table is empty"
                        End If
                    End Using
                End Using
            Catch ex As Exception
                ' Errors from GetLastSyncDateByType also arrive here. In that case SyncStatus is
                ' already Failed, while other failures in this method leave it unchanged.
                paramErrorLog = ex.Message
                bReturn = False
            Finally
                myConn.Close()
            End Try
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds a fiscal-year body from pfSyncMyWaveAcFiscalYearSelect, with the same contract as the
    ''' department method.
    ''' </summary>
    Public Function DoGet_AcFiscalYear_RequestBody(paramAcMyWavePowerBIProjectMID As String, ByRef strRequestBody As String, ByRef iTotalCount As Integer, ByRef paramErrorLog As String) As Boolean
        Dim bReturn As Boolean = False
        iTotalCount = 0
        Using myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
            Try
                myConn.Open()

                Dim LastSyncDate As DateTime = GetLastSyncDateByType()
                Dim StartDate As DateTime = New Date(3000, 1, 1)
                Dim strAction As String = "INSERT"
                ' 1899-01-01 gives INSERT from that date. Later dates, including the 3000-01-01
                ' marker, give UPDATE from the stored date. Earlier dates give INSERT from
                ' 3000-01-01.
                If LastSyncDate = New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate

                ElseIf LastSyncDate > New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate
                    strAction = "UPDATE"

                End If

                Dim QueryString As New System.Text.StringBuilder
                QueryString.Append("pfSyncMyWaveAcFiscalYearSelect")

                Using fcmd As New SqlClient.SqlCommand(QueryString.ToString, myConn)
                    fcmd.CommandType = CommandType.StoredProcedure
                    fcmd.CommandTimeout = COMMAND_TIME_OUT
                    ' The stored date is the procedure's only input, as in the other entity
                    ' readers.
                    fcmd.Parameters.AddWithValue("@LastSyncDate", StartDate)

                    Using sqlDR As SqlClient.SqlDataReader = fcmd.ExecuteReader
                        Dim root_request As New MyWavePowerBI_FinanceAPI_AcFiscalYear_Request
                        Dim JsonSettings As New Newtonsoft.Json.JsonSerializerSettings
                        JsonSettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                        JsonSettings.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

                        Dim strJson As New System.Text.StringBuilder

                        If sqlDR.HasRows Then

                            '== Front Part of the JSON document with additional details.
                            root_request.batchId = Guid.NewGuid().ToString()
                            ' Each call gets a new batchId, so retrying the same fiscal years
                            ' produces a body with a different id.
                            root_request.Action = strAction

                            Do While (sqlDR.Read())
                                iTotalCount += 1
                                Dim data_request As New MyWavePowerBI_FinanceAPI_AcFiscalYear_Data_Request

                                data_request.AcFiscalYearID = sqlDR("AcFiscalYearID").ToString
                                data_request.AcFiscalYearDesc = sqlDR("AcFiscalYearDesc").ToString
                                data_request.AcCompanyID = sqlDR("AcCompanyID").ToString
                                ' Both range bounds and FiscalYear are converted strictly, so a
                                ' null in any of them fails the batch.
                                data_request.FiscalYearDateFrom = Convert.ToDateTime(sqlDR("FiscalYearDateFrom"))
                                data_request.FiscalYearDateTo = Convert.ToDateTime(sqlDR("FiscalYearDateTo"))
                                ' The Is* flags are copied as text and become empty strings when
                                ' null, so they never stop the batch.
                                data_request.IsFiscalYear = sqlDR("IsFiscalYear").ToString
                                data_request.CreateBy = sqlDR("CreateBy").ToString
                                data_request.CreateDate = Convert.ToDateTime(sqlDR("CreateDate"))
                                data_request.EditBy = sqlDR("EditBy").ToString
                                data_request.EditDate = Convert.ToDateTime(sqlDR("EditDate"))
                                data_request.Stamp = Convert.ToInt32(sqlDR("Stamp"))
                                data_request.FiscalYear = Convert.ToInt32(sqlDR("FiscalYear"))
                                data_request.IsCutOffFiscalYear = sqlDR("IsCutOffFiscalYear").ToString
                                data_request.IsGLTransactionYear = sqlDR("IsGLTransactionYear").ToString

                                root_request.data.Add(data_request)

                            Loop

                            ' Serialized with the same settings as the other bodies, so
                            ' Nothing-valued properties are left out.
                            strJson.Append(Newtonsoft.Json.JsonConvert.SerializeObject(root_request, Newtonsoft.Json.Formatting.Indented, JsonSettings))
                            strRequestBody = strJson.ToString()

                            bReturn = True
                        Else
                            iTotalCount = 0
                            strRequestBody = String.Empty
                            bReturn = False
                            ' Same no-rows result as the department method: empty body, count 0,
                            ' False.
                            paramErrorLog = "Table is empty"
                        End If
                    End Using
                End Using
            Catch ex As Exception
                paramErrorLog = ex.Message
                bReturn = False
            Finally
                myConn.Close()
            End Try
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds a fiscal-month body from pfSyncMyWaveAcFiscalMonthSelect, with the same contract and
    ''' start-date rules as the other entity methods.
    ''' </summary>
    Public Function DoGet_AcFiscalMonth_RequestBody(paramAcMyWavePowerBIProjectMID As String, ByRef strRequestBody As String, ByRef iTotalCount As Integer, ByRef paramErrorLog As String) As Boolean
        Dim bReturn As Boolean = False
        iTotalCount = 0
        Using myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
            Try
                myConn.Open()

                Dim LastSyncDate As DateTime = GetLastSyncDateByType()
                Dim StartDate As DateTime = New Date(3000, 1, 1)
                Dim strAction As String = "INSERT"
                ' An exact 1899-01-01 keeps INSERT. Any later stored date, and the 3000-01-01
                ' no-row marker, switches to UPDATE.
                If LastSyncDate = New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate

                ElseIf LastSyncDate > New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate
                    strAction = "UPDATE"

                End If

                Dim QueryString As New System.Text.StringBuilder
                QueryString.Append("pfSyncMyWaveAcFiscalMonthSelect")

                Using fcmd As New SqlClient.SqlCommand(QueryString.ToString, myConn)
                    fcmd.CommandType = CommandType.StoredProcedure
                    fcmd.CommandTimeout = COMMAND_TIME_OUT
                    fcmd.Parameters.AddWithValue("@LastSyncDate", StartDate)

                    Using sqlDR As SqlClient.SqlDataReader = fcmd.ExecuteReader
                        Dim root_request As New MyWavePowerBI_FinanceAPI_AcFiscalMonth_Request
                        Dim JsonSettings As New Newtonsoft.Json.JsonSerializerSettings
                        JsonSettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                        JsonSettings.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

                        Dim strJson As New System.Text.StringBuilder

                        If sqlDR.HasRows Then

                            '== Front Part of the JSON document with additional details.
                            root_request.batchId = Guid.NewGuid().ToString()
                            ' The action here depends only on the stored date, never on the rows
                            ' read.
                            root_request.Action = strAction

                            Do While (sqlDR.Read())
                                iTotalCount += 1
                                Dim data_request As New MyWavePowerBI_FinanceAPI_AcFiscalMonth_Data_Request

                                data_request.AcFiscalMonthID = sqlDR("AcFiscalMonthID").ToString
                                data_request.AcFiscalYearID = sqlDR("AcFiscalYearID").ToString
                                data_request.AcCompanyID = sqlDR("AcCompanyID").ToString
                                ' YearMonthID, YearID and MonthID must be present and numeric.
                                ' Convert.ToInt32 throws InvalidCastException on DBNull and
                                ' FormatException on non-numeric text, and either one fails the
                                ' batch.
                                data_request.YearMonthID = Convert.ToInt32(sqlDR("YearMonthID"))
                                data_request.YearID = Convert.ToInt32(sqlDR("YearID"))
                                data_request.MonthID = Convert.ToInt32(sqlDR("MonthID"))
                                data_request.MonthName = sqlDR("MonthName").ToString
                                data_request.MonthNameShort = sqlDR("MonthNameShort").ToString
                                ' The month's date range is converted strictly, so a null bound
                                ' fails the batch.
                                data_request.FiscalMonthDateFrom = Convert.ToDateTime(sqlDR("FiscalMonthDateFrom"))
                                data_request.FiscalMonthDateTo = Convert.ToDateTime(sqlDR("FiscalMonthDateTo"))
                                ' IsLock and the two month-end flags go through ToString and
                                ' become empty strings when null.
                                data_request.IsLock = sqlDR("IsLock").ToString
                                data_request.CreateBy = sqlDR("CreateBy").ToString
                                data_request.CreateDate = Convert.ToDateTime(sqlDR("CreateDate"))
                                data_request.EditBy = sqlDR("EditBy").ToString
                                data_request.EditDate = Convert.ToDateTime(sqlDR("EditDate"))
                                data_request.Stamp = Convert.ToInt32(sqlDR("Stamp"))
                                data_request.IsStockMonthEnd = sqlDR("IsStockMonthEnd").ToString
                                data_request.IsAccountMonthEnd = sqlDR("IsAccountMonthEnd").ToString

                                root_request.data.Add(data_request)

                            Loop

                            ' All months read are sent in one indented body under one batchId.
                            strJson.Append(Newtonsoft.Json.JsonConvert.SerializeObject(root_request, Newtonsoft.Json.Formatting.Indented, JsonSettings))
                            strRequestBody = strJson.ToString()

                            bReturn = True
                        Else
                            iTotalCount = 0
                            strRequestBody = String.Empty
                            bReturn = False
                            paramErrorLog = "Table is empty"
                        End If
                    End Using
                End Using
            Catch ex As Exception
                paramErrorLog = ex.Message
                bReturn = False
            Finally
                myConn.Close()
            End Try
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds an account-chart body from pfSyncMyWaveAcAccountChartSelect, with the same contract
    ''' and start-date rules as the department method.
    ''' </summary>
    Public Function DoGet_AcAccountChart_RequestBody(paramAcMyWavePowerBIProjectMID As String, ByRef strRequestBody As String, ByRef iTotalCount As Integer, ByRef paramErrorLog As String) As Boolean
        Dim bReturn As Boolean = False
        iTotalCount = 0
        Using myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
            Try
                myConn.Open()

                Dim LastSyncDate As DateTime = GetLastSyncDateByType()
                Dim StartDate As DateTime = New Date(3000, 1, 1)
                Dim strAction As String = "INSERT"
                ' Same choice of start date and action as the other entity methods; a missing
                ' stored date gives StartDate 3000-01-01 with UPDATE.
                If LastSyncDate = New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate

                ElseIf LastSyncDate > New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate
                    strAction = "UPDATE"

                End If

                Dim QueryString As New System.Text.StringBuilder
                QueryString.Append("pfSyncMyWaveAcAccountChartSelect")

                Using fcmd As New SqlClient.SqlCommand(QueryString.ToString, myConn)
                    fcmd.CommandType = CommandType.StoredProcedure
                    fcmd.CommandTimeout = COMMAND_TIME_OUT
                    fcmd.Parameters.AddWithValue("@LastSyncDate", StartDate)

                    Using sqlDR As SqlClient.SqlDataReader = fcmd.ExecuteReader
                        Dim root_request As New MyWavePowerBI_FinanceAPI_AcAccountChart_Request
                        Dim JsonSettings As New Newtonsoft.Json.JsonSerializerSettings
                        JsonSettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                        JsonSettings.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

                        Dim strJson As New System.Text.StringBuilder

                        If sqlDR.HasRows Then

                            '== Front Part of the JSON document with additional details.
                            root_request.batchId = Guid.NewGuid().ToString()
                            root_request.Action = strAction

                            Do While (sqlDR.Read())
                                iTotalCount += 1
                                Dim data_request As New MyWavePowerBI_FinanceAPI_AcAccountChart_Data_Request

                                data_request.AcAccountChartID = sqlDR("AcAccountChartID").ToString
                                data_request.AcCompanyID = sqlDR("AcCompanyID").ToString
                                data_request.AccountNo = sqlDR("AccountNo").ToString
                                data_request.AccountDesc = sqlDR("AccountDesc").ToString
                                ' A null ParentAccountNo is written as an empty string, not
                                ' omitted.
                                data_request.ParentAccountNo = sqlDR("ParentAccountNo").ToString
                                data_request.AcAccountTypeID = sqlDR("AcAccountTypeID").ToString
                                data_request.AcAccountSpecialTypeID = sqlDR("AcAccountSpecialTypeID").ToString
                                ' NodeOrderNo goes through Convert.ToDecimal, which throws on
                                ' DBNull, so every chart row needs an order number.
                                data_request.NodeOrderNo = Convert.ToDecimal(sqlDR("NodeOrderNo"))
                                data_request.CreateBy = sqlDR("CreateBy").ToString
                                data_request.CreateDate = Convert.ToDateTime(sqlDR("CreateDate"))
                                data_request.EditBy = sqlDR("EditBy").ToString
                                data_request.EditDate = Convert.ToDateTime(sqlDR("EditDate"))
                                data_request.Stamp = Convert.ToInt32(sqlDR("Stamp"))

                                ' The two tax IDs are assigned only when present. Otherwise the
                                ' property keeps the value a new data object starts with, and a
                                ' Nothing value is left out of the JSON by the Ignore setting.
                                If Not IsDBNull(sqlDR("AcTaxID")) Then
                                    data_request.AcTaxID = sqlDR("AcTaxID").ToString
                                End If
                                ' AcCurrencyID has no null guard, so a null currency arrives as an
                                ' empty string while a null tax ID is omitted.
                                data_request.AcCurrencyID = sqlDR("AcCurrencyID").ToString

                                If Not IsDBNull(sqlDR("AcTaxIDSST")) Then
                                    data_request.AcTaxIDSST = sqlDR("AcTaxIDSST").ToString
                                End If

                                root_request.data.Add(data_request)

                            Loop

                            ' One indented body holds every chart row read, so a large chart
                            ' produces a large request.
                            strJson.Append(Newtonsoft.Json.JsonConvert.SerializeObject(root_request, Newtonsoft.Json.Formatting.Indented, JsonSettings))
                            strRequestBody = strJson.ToString()

                            bReturn = True
                        Else
                            iTotalCount = 0
                            strRequestBody = String.Empty
                            bReturn = False
                            paramErrorLog = "Table is empty"
                        End If
                    End Using
                End Using
            Catch ex As Exception
                paramErrorLog = ex.Message
                bReturn = False
            Finally
                myConn.Close()
            End Try
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds an account-type body from pfSyncMyWaveAcAccountTypeSelect, with the same contract and
    ''' start-date rules as the other entity methods.
    ''' </summary>
    Public Function DoGet_AcAccountType_RequestBody(paramAcMyWavePowerBIProjectMID As String, ByRef strRequestBody As String, ByRef iTotalCount As Integer, ByRef paramErrorLog As String) As Boolean
        Dim bReturn As Boolean = False
        iTotalCount = 0
        Using myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
            Try
                myConn.Open()

                Dim LastSyncDate As DateTime = GetLastSyncDateByType()
                Dim StartDate As DateTime = New Date(3000, 1, 1)
                Dim strAction As String = "INSERT"
                ' 1899-01-01 means INSERT from that date; a later date means UPDATE from it.
                If LastSyncDate = New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate

                ElseIf LastSyncDate > New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate
                    strAction = "UPDATE"

                End If

                Dim QueryString As New System.Text.StringBuilder
                QueryString.Append("pfSyncMyWaveAcAccountTypeSelect")

                Using fcmd As New SqlClient.SqlCommand(QueryString.ToString, myConn)
                    fcmd.CommandType = CommandType.StoredProcedure
                    fcmd.CommandTimeout = COMMAND_TIME_OUT
                    fcmd.Parameters.AddWithValue("@LastSyncDate", StartDate)

                    Using sqlDR As SqlClient.SqlDataReader = fcmd.ExecuteReader
                        Dim root_request As New MyWavePowerBI_FinanceAPI_AcAccountType_Request
                        Dim JsonSettings As New Newtonsoft.Json.JsonSerializerSettings
                        JsonSettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                        JsonSettings.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

                        Dim strJson As New System.Text.StringBuilder

                        If sqlDR.HasRows Then

                            '== Front Part of the JSON document with additional details.
                            root_request.batchId = Guid.NewGuid().ToString()
                            root_request.Action = strAction

                            Do While (sqlDR.Read())
                                iTotalCount += 1
                                Dim data_request As New MyWavePowerBI_FinanceAPI_AcAccountType_Data_Request

                                data_request.AcAccountTypeID = sqlDR("AcAccountTypeID").ToString
                                data_request.AcAccountTypeDesc = sqlDR("AcAccountTypeDesc").ToString
                                data_request.AcCompanyID = sqlDR("AcCompanyID").ToString
                                data_request.AccountCategory = sqlDR("AccountCategory").ToString
                                ' DisplaySeq is converted strictly with Convert.ToDecimal, so a
                                ' null sequence fails the batch.
                                data_request.DisplaySeq = Convert.ToDecimal(sqlDR("DisplaySeq"))
                                ' IsSystem and AccountCategory are copied as text and become empty
                                ' strings when null.
                                data_request.IsSystem = sqlDR("IsSystem").ToString
                                data_request.CreateBy = sqlDR("CreateBy").ToString
                                data_request.CreateDate = Convert.ToDateTime(sqlDR("CreateDate"))
                                data_request.EditBy = sqlDR("EditBy").ToString
                                data_request.EditDate = Convert.ToDateTime(sqlDR("EditDate"))
                                data_request.Stamp = Convert.ToInt32(sqlDR("Stamp"))

                                root_request.data.Add(data_request)

                            Loop

                            ' Types are serialized together under the single batchId set above.
                            strJson.Append(Newtonsoft.Json.JsonConvert.SerializeObject(root_request, Newtonsoft.Json.Formatting.Indented, JsonSettings))
                            strRequestBody = strJson.ToString()

                            bReturn = True
                        Else
                            iTotalCount = 0
                            strRequestBody = String.Empty
                            bReturn = False
                            paramErrorLog = "Table is empty"
                        End If
                    End Using
                End Using
            Catch ex As Exception
                paramErrorLog = ex.Message
                bReturn = False
            Finally
                myConn.Close()
            End Try
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds an account-special-type body from pfSyncMyWaveAcAccountSpecialTypeSelect, with the
    ''' same contract and start-date rules as the other entity methods.
    ''' </summary>
    Public Function DoGet_AcAccountSpecialType_RequestBody(paramAcMyWavePowerBIProjectMID As String, ByRef strRequestBody As String, ByRef iTotalCount As Integer, ByRef paramErrorLog As String) As Boolean
        Dim bReturn As Boolean = False
        iTotalCount = 0
        Using myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
            Try
                myConn.Open()

                Dim LastSyncDate As DateTime = GetLastSyncDateByType()
                Dim StartDate As DateTime = New Date(3000, 1, 1)
                Dim strAction As String = "INSERT"
                ' Same three-way start-date choice as the department method.
                If LastSyncDate = New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate

                ElseIf LastSyncDate > New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate
                    strAction = "UPDATE"

                End If

                Dim QueryString As New System.Text.StringBuilder
                QueryString.Append("pfSyncMyWaveAcAccountSpecialTypeSelect")

                Using fcmd As New SqlClient.SqlCommand(QueryString.ToString, myConn)
                    fcmd.CommandType = CommandType.StoredProcedure
                    fcmd.CommandTimeout = COMMAND_TIME_OUT
                    ' The start date is again the only value handed to the procedure.
                    fcmd.Parameters.AddWithValue("@lastSyncDate", StartDate)

                    Using sqlDR As SqlClient.SqlDataReader = fcmd.ExecuteReader
                        Dim root_request As New MyWavePowerBI_FinanceAPI_AcAccountSpecialType_Request
                        Dim JsonSettings As New Newtonsoft.Json.JsonSerializerSettings
                        JsonSettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                        JsonSettings.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

                        Dim strJson As New System.Text.StringBuilder

                        If sqlDR.HasRows Then

                            '== Front Part of the JSON document with additional details.
                            root_request.batchId = Guid.NewGuid().ToString()
                            root_request.Action = strAction

                            Do While (sqlDR.Read())
                                iTotalCount += 1
                                Dim data_request As New MyWavePowerBI_FinanceAPI_AcAccountSpecialType_Data_Request

                                ' These rows carry no AcCompanyID field, unlike the other entity
                                ' bodies.
                                data_request.AcAccountSpecialTypeID = sqlDR("AcAccountSpecialTypeID").ToString
                                data_request.AcAccountSpecialTypeDesc = sqlDR("AcAccountSpecialTypeDesc").ToString
                                data_request.CreateBy = sqlDR("CreateBy").ToString
                                data_request.CreateDate = Convert.ToDateTime(sqlDR("CreateDate"))
                                data_request.EditBy = sqlDR("EditBy").ToString
                                data_request.EditDate = Convert.ToDateTime(sqlDR("EditDate"))
                                ' Stamp and both dates are converted strictly, as in the other
                                ' entities, so a null in any of them fails the batch.
                                data_request.Stamp = Convert.ToInt32(sqlDR("Stamp"))


                                root_request.data.Add(data_request)

                            Loop

                            ' One indented body under one batchId.
                            strJson.Append(Newtonsoft.Json.JsonConvert.SerializeObject(root_request, Newtonsoft.Json.Formatting.Indented, JsonSettings))
                            strRequestBody = strJson.ToString()

                            bReturn = True
                        Else
                            iTotalCount = 0
                            strRequestBody = String.Empty
                            bReturn = False
                            paramErrorLog = "Table is empty"
                        End If
                    End Using
                End Using
            Catch ex As Exception
                paramErrorLog = ex.Message
                bReturn = False
            Finally
                myConn.Close()
            End Try
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds an account-job body from pfSyncMyWaveAcAccountJobSelect, with the same fields,
    ''' contract and start-date rules as the department method.
    ''' </summary>
    Public Function DoGet_AcAccountJob_RequestBody(paramAcMyWavePowerBIProjectMID As String, ByRef strRequestBody As String, ByRef iTotalCount As Integer, ByRef paramErrorLog As String) As Boolean
        Dim bReturn As Boolean = False
        iTotalCount = 0
        Using myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
            Try
                myConn.Open()

                Dim LastSyncDate As DateTime = GetLastSyncDateByType()
                Dim StartDate As DateTime = New Date(3000, 1, 1)
                Dim strAction As String = "INSERT"
                ' An exact 1899-01-01 gives INSERT; a later stored date or the 3000-01-01 marker
                ' gives UPDATE.
                If LastSyncDate = New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate

                ElseIf LastSyncDate > New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate
                    strAction = "UPDATE"

                End If

                Dim QueryString As New System.Text.StringBuilder
                QueryString.Append("pfSyncMyWaveAcAccountJobSelect")

                Using fcmd As New SqlClient.SqlCommand(QueryString.ToString, myConn)
                    fcmd.CommandType = CommandType.StoredProcedure
                    fcmd.CommandTimeout = COMMAND_TIME_OUT
                    fcmd.Parameters.AddWithValue("@LastSyncDate", StartDate)

                    Using sqlDR As SqlClient.SqlDataReader = fcmd.ExecuteReader
                        Dim root_request As New MyWavePowerBI_FinanceAPI_AcAccountJob_Request
                        Dim JsonSettings As New Newtonsoft.Json.JsonSerializerSettings
                        JsonSettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                        JsonSettings.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

                        Dim strJson As New System.Text.StringBuilder

                        If sqlDR.HasRows Then

                            '== Front Part of the JSON document with additional details.
                            root_request.batchId = Guid.NewGuid().ToString()
                            root_request.Action = strAction

                            Do While (sqlDR.Read())
                                iTotalCount += 1
                                Dim data_request As New MyWavePowerBI_FinanceAPI_AcAccountJob_Data_Request

                                ' Text fields become empty strings when null, while the dates and
                                ' Stamp must be present.
                                data_request.AcAccountJobID = sqlDR("AcAccountJobID").ToString
                                data_request.AcAccountJobDesc = sqlDR("AcAccountJobDesc").ToString
                                data_request.AcCompanyID = sqlDR("AcCompanyID").ToString
                                data_request.CreateBy = sqlDR("CreateBy").ToString
                                data_request.CreateDate = Convert.ToDateTime(sqlDR("CreateDate"))
                                data_request.EditBy = sqlDR("EditBy").ToString
                                data_request.EditDate = Convert.ToDateTime(sqlDR("EditDate"))
                                data_request.Stamp = Convert.ToInt32(sqlDR("Stamp"))

                                root_request.data.Add(data_request)

                            Loop

                            ' All jobs read are sent together under one batchId.
                            strJson.Append(Newtonsoft.Json.JsonConvert.SerializeObject(root_request, Newtonsoft.Json.Formatting.Indented, JsonSettings))
                            strRequestBody = strJson.ToString()

                            bReturn = True
                        Else
                            iTotalCount = 0
                            strRequestBody = String.Empty
                            bReturn = False
                            paramErrorLog = "Table is empty"
                        End If
                    End Using
                End Using
            Catch ex As Exception
                paramErrorLog = ex.Message
                bReturn = False
            Finally
                myConn.Close()
            End Try
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds a location body from pfSyncMyWaveAcLocationSelect, with the same contract and
    ''' start-date rules as the other entity methods, but with many more fields per row.
    ''' </summary>
    Public Function DoGet_AcLocation_RequestBody(paramAcMyWavePowerBIProjectMID As String, ByRef strRequestBody As String, ByRef iTotalCount As Integer, ByRef paramErrorLog As String) As Boolean
        Dim bReturn As Boolean = False
        iTotalCount = 0
        Using myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
            Try
                myConn.Open()

                Dim LastSyncDate As DateTime = GetLastSyncDateByType()
                Dim StartDate As DateTime = New Date(3000, 1, 1)
                Dim strAction As String = "INSERT"
                ' Same three-way start-date choice as the department method.
                If LastSyncDate = New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate

                ElseIf LastSyncDate > New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate
                    strAction = "UPDATE"

                End If

                Dim QueryString As New System.Text.StringBuilder
                QueryString.Append("pfSyncMyWaveAcLocationSelect")

                Using fcmd As New SqlClient.SqlCommand(QueryString.ToString, myConn)
                    fcmd.CommandType = CommandType.StoredProcedure
                    fcmd.CommandTimeout = COMMAND_TIME_OUT
                    fcmd.Parameters.AddWithValue("@LastSyncDate", StartDate)

                    Using sqlDR As SqlClient.SqlDataReader = fcmd.ExecuteReader
                        Dim root_request As New MyWavePowerBI_FinanceAPI_AcLocation_Request
                        Dim JsonSettings As New Newtonsoft.Json.JsonSerializerSettings
                        JsonSettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                        JsonSettings.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

                        Dim strJson As New System.Text.StringBuilder

                        If sqlDR.HasRows Then

                            '== Front Part of the JSON document with additional details.
                            root_request.batchId = Guid.NewGuid().ToString()
                            root_request.Action = strAction

                            Do While (sqlDR.Read())
                                iTotalCount += 1
                                Dim data_request As New MyWavePowerBI_FinanceAPI_AcLocation_Data_Request

                                ' All text columns, including addresses, contacts, receipt texts
                                ' and the ten extra remarks, become empty strings when null.
                                data_request.AcLocationID = sqlDR("AcLocationID").ToString
                                data_request.AcCompanyID = sqlDR("AcCompanyID").ToString
                                data_request.AcLocationDesc = sqlDR("AcLocationDesc").ToString
                                data_request.Address1 = sqlDR("Address1").ToString
                                data_request.Address2 = sqlDR("Address2").ToString
                                data_request.Address3 = sqlDR("Address3").ToString
                                data_request.Address4 = sqlDR("Address4").ToString
                                data_request.Phone1 = sqlDR("Phone1").ToString
                                data_request.Phone2 = sqlDR("Phone2").ToString
                                data_request.Fax = sqlDR("Fax").ToString
                                data_request.Contact1 = sqlDR("Contact1").ToString
                                data_request.Contact2 = sqlDR("Contact2").ToString
                                data_request.Attention = sqlDR("Attention").ToString
                                data_request.CreateBy = sqlDR("CreateBy").ToString
                                data_request.CreateDate = Convert.ToDateTime(sqlDR("CreateDate"))
                                data_request.EditBy = sqlDR("EditBy").ToString
                                data_request.EditDate = Convert.ToDateTime(sqlDR("EditDate"))
                                data_request.Stamp = Convert.ToInt32(sqlDR("Stamp"))
                                data_request.IsActive = sqlDR("IsActive").ToString
                                ' Latitude and Longitude are converted strictly, so a null
                                ' coordinate fails the whole batch, unlike the date and time
                                ' columns below.
                                data_request.Latitude = Convert.ToDecimal(sqlDR("Latitude"))
                                data_request.Longitude = Convert.ToDecimal(sqlDR("Longitude"))
                                data_request.AcLocationZoneID = sqlDR("AcLocationZoneID").ToString
                                data_request.AcLocationRegionID = sqlDR("AcLocationRegionID").ToString
                                data_request.AcLocationAreaID = sqlDR("AcLocationAreaID").ToString
                                data_request.AcLocationSizeID = sqlDR("AcLocationSizeID").ToString
                                data_request.AcLocationLevelID = sqlDR("AcLocationLevelID").ToString
                                data_request.AcLocationStateID = sqlDR("AcLocationStateID").ToString
                                data_request.AcLocationCountryID = sqlDR("AcLocationCountryID").ToString
                                data_request.MobileNo1 = sqlDR("MobileNo1").ToString
                                data_request.MobileNo2 = sqlDR("MobileNo2").ToString
                                data_request.AreaManager = sqlDR("AreaManager").ToString
                                data_request.BranchManager = sqlDR("BranchManager").ToString
                                data_request.LocationGPSUrl = sqlDR("LocationGPSUrl").ToString
                                data_request.LocationCompanyName = sqlDR("LocationCompanyName").ToString
                                data_request.LocationRegistrationNo = sqlDR("LocationRegistrationNo").ToString
                                data_request.LocationTaxGstRegistrationNo = sqlDR("LocationTaxGstRegistrationNo").ToString
                                data_request.LocationTaxSVTRegistrationNo = sqlDR("LocationTaxSVTRegistrationNo").ToString
                                data_request.LocationTaxSLTRegistrationNo = sqlDR("LocationTaxSLTRegistrationNo").ToString
                                data_request.POSReceiptText01 = sqlDR("POSReceiptText01").ToString
                                data_request.POSReceiptText02 = sqlDR("POSReceiptText02").ToString
                                data_request.POSReceiptText03 = sqlDR("POSReceiptText03").ToString
                                data_request.LocationExtraRemark1 = sqlDR("LocationExtraRemark1").ToString
                                data_request.LocationExtraRemark2 = sqlDR("LocationExtraRemark2").ToString
                                data_request.LocationExtraRemark3 = sqlDR("LocationExtraRemark3").ToString
                                data_request.LocationExtraRemark4 = sqlDR("LocationExtraRemark4").ToString
                                data_request.LocationExtraRemark5 = sqlDR("LocationExtraRemark5").ToString
                                data_request.LocationExtraRemark6 = sqlDR("LocationExtraRemark6").ToString
                                data_request.LocationExtraRemark7 = sqlDR("LocationExtraRemark7").ToString
                                data_request.LocationExtraRemark8 = sqlDR("LocationExtraRemark8").ToString
                                data_request.LocationExtraRemark9 = sqlDR("LocationExtraRemark9").ToString
                                data_request.LocationExtraRemark10 = sqlDR("LocationExtraRemark10").ToString

                                ' Sixteen date and time columns are guarded: opening, closing and
                                ' a from and to pair for each weekday. A null becomes 1899-01-01,
                                ' so every row carries a value for each of them;
                                ' Convert.ToDateTime applied to a DateTime just returns it
                                ' unchanged.
                                If Not IsDBNull(sqlDR("OpeningDate")) Then
                                    data_request.OpeningDate = Convert.ToDateTime(sqlDR("OpeningDate"))
                                Else
                                    data_request.OpeningDate = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("ClosingDate")) Then
                                    data_request.ClosingDate = Convert.ToDateTime(sqlDR("ClosingDate"))
                                Else
                                    data_request.ClosingDate = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("BusinessHourMonFrom")) Then
                                    data_request.BusinessHourMonFrom = Convert.ToDateTime(sqlDR("BusinessHourMonFrom"))
                                Else
                                    data_request.BusinessHourMonFrom = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("BusinessHourMonTo")) Then
                                    data_request.BusinessHourMonTo = Convert.ToDateTime(sqlDR("BusinessHourMonTo"))
                                Else
                                    data_request.BusinessHourMonTo = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("BusinessHourTueFrom")) Then
                                    data_request.BusinessHourTueFrom = Convert.ToDateTime(sqlDR("BusinessHourTueFrom"))
                                Else
                                    data_request.BusinessHourTueFrom = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("BusinessHourTueTo")) Then
                                    data_request.BusinessHourTueTo = Convert.ToDateTime(sqlDR("BusinessHourTueTo"))
                                Else
                                    data_request.BusinessHourTueTo = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("BusinessHourWedFrom")) Then
                                    data_request.BusinessHourWedFrom = Convert.ToDateTime(sqlDR("BusinessHourWedFrom"))
                                Else
                                    data_request.BusinessHourWedFrom = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("BusinessHourWedTo")) Then
                                    data_request.BusinessHourWedTo = Convert.ToDateTime(sqlDR("BusinessHourWedTo"))
                                Else
                                    data_request.BusinessHourWedTo = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("BusinessHourThuFrom")) Then
                                    data_request.BusinessHourThuFrom = Convert.ToDateTime(sqlDR("BusinessHourThuFrom"))
                                Else
                                    data_request.BusinessHourThuFrom = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("BusinessHourThuTo")) Then
                                    data_request.BusinessHourThuTo = Convert.ToDateTime(sqlDR("BusinessHourThuTo"))
                                Else
                                    data_request.BusinessHourThuTo = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("BusinessHourFriFrom")) Then
                                    data_request.BusinessHourFriFrom = Convert.ToDateTime(sqlDR("BusinessHourFriFrom"))
                                Else
                                    data_request.BusinessHourFriFrom = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("BusinessHourFriTo")) Then
                                    data_request.BusinessHourFriTo = Convert.ToDateTime(sqlDR("BusinessHourFriTo"))
                                Else
                                    data_request.BusinessHourFriTo = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("BusinessHourSatFrom")) Then
                                    data_request.BusinessHourSatFrom = Convert.ToDateTime(sqlDR("BusinessHourSatFrom"))
                                Else
                                    data_request.BusinessHourSatFrom = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("BusinessHourSatTo")) Then
                                    data_request.BusinessHourSatTo = Convert.ToDateTime(sqlDR("BusinessHourSatTo"))
                                Else
                                    data_request.BusinessHourSatTo = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("BusinessHourSunFrom")) Then
                                    data_request.BusinessHourSunFrom = Convert.ToDateTime(sqlDR("BusinessHourSunFrom"))
                                Else
                                    data_request.BusinessHourSunFrom = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                If Not IsDBNull(sqlDR("BusinessHourSunTo")) Then
                                    data_request.BusinessHourSunTo = Convert.ToDateTime(sqlDR("BusinessHourSunTo"))
                                Else
                                    data_request.BusinessHourSunTo = Convert.ToDateTime(New DateTime(1899, 1, 1))
                                End If

                                ' Each location is added only after all its guarded fields are
                                ' set, so a conversion failure above leaves no half-filled row in
                                ' the body, since the whole method then returns False.
                                root_request.data.Add(data_request)

                            Loop

                            ' Every location read is sent in one indented body under one batchId.
                            strJson.Append(Newtonsoft.Json.JsonConvert.SerializeObject(root_request, Newtonsoft.Json.Formatting.Indented, JsonSettings))
                            strRequestBody = strJson.ToString()

                            bReturn = True
                        Else
                            iTotalCount = 0
                            strRequestBody = String.Empty
                            bReturn = False
                            paramErrorLog = "Table is empty"
                        End If
                    End Using
                End Using
            Catch ex As Exception
                paramErrorLog = ex.Message
                bReturn = False
            Finally
                myConn.Close()
            End Try
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds a company body from pfSyncMyWaveAcCompanySelect, with the same contract and
    ''' start-date rules as the other entity methods.
    ''' </summary>
    Public Function DoGet_AcCompany_RequestBody(paramAcMyWavePowerBIProjectMID As String, ByRef strRequestBody As String, ByRef iTotalCount As Integer, ByRef paramErrorLog As String) As Boolean
        Dim bReturn As Boolean = False
        iTotalCount = 0
        Using myConn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
            Try
                myConn.Open()

                Dim LastSyncDate As DateTime = GetLastSyncDateByType()
                Dim StartDate As DateTime = New Date(3000, 1, 1)
                Dim strAction As String = "INSERT"
                ' An exact 1899-01-01 gives INSERT from that date; later dates, including the
                ' 3000-01-01 marker, give UPDATE.
                If LastSyncDate = New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate

                ElseIf LastSyncDate > New Date(1899, 1, 1) Then
                    StartDate = LastSyncDate
                    strAction = "UPDATE"

                End If

                Dim QueryString As New System.Text.StringBuilder
                QueryString.Append("pfSyncMyWaveAcCompanySelect")

                Using fcmd As New SqlClient.SqlCommand(QueryString.ToString, myConn)
                    fcmd.CommandType = CommandType.StoredProcedure
                    fcmd.CommandTimeout = COMMAND_TIME_OUT
                    ' Only the start date is passed; the procedure receives no AcCompanyID, so the
                    ' rows returned are whatever it selects for that date.
                    fcmd.Parameters.AddWithValue("@LastSyncDate", StartDate)

                    Using sqlDR As SqlClient.SqlDataReader = fcmd.ExecuteReader
                        Dim root_request As New MyWavePowerBI_FinanceAPI_AcCompany_Request
                        Dim JsonSettings As New Newtonsoft.Json.JsonSerializerSettings
                        JsonSettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                        JsonSettings.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore

                        Dim strJson As New System.Text.StringBuilder

                        If sqlDR.HasRows Then

                            '== Front Part of the JSON document with additional details.
                            root_request.batchId = Guid.NewGuid().ToString()
                            root_request.Action = strAction

                            Do While (sqlDR.Read())
                                iTotalCount += 1
                                Dim data_request As New MyWavePowerBI_FinanceAPI_AcCompany_Data_Request

                                ' Every text column, the registration and tax numbers included,
                                ' becomes an empty string when null.
                                data_request.AcCompanyID = sqlDR("AcCompanyID").ToString
                                data_request.AcCompanyName = sqlDR("AcCompanyName").ToString
                                data_request.RegistrationNo = sqlDR("RegistrationNo").ToString
                                data_request.TaxGstRegistrationNo = sqlDR("TaxGstRegistrationNo").ToString
                                data_request.AcCurrencyID = sqlDR("AcCurrencyID").ToString
                                data_request.Address1 = sqlDR("Address1").ToString
                                data_request.Address2 = sqlDR("Address2").ToString
                                data_request.Address3 = sqlDR("Address3").ToString
                                data_request.Address4 = sqlDR("Address4").ToString
                                data_request.Phone = sqlDR("Phone").ToString
                                data_request.Fax = sqlDR("Fax").ToString
                                data_request.Email = sqlDR("Email").ToString
                                data_request.Website = sqlDR("Website").ToString
                                data_request.CreateBy = sqlDR("CreateBy").ToString
                                data_request.CreateDate = Convert.ToDateTime(sqlDR("CreateDate"))
                                data_request.EditBy = sqlDR("EditBy").ToString
                                data_request.EditDate = Convert.ToDateTime(sqlDR("EditDate"))
                                ' Stamp and both dates are converted strictly, so a null in any of
                                ' them fails the batch.
                                data_request.Stamp = Convert.ToInt32(sqlDR("Stamp"))
                                data_request.MSICCode = sqlDR("MSICCode").ToString
                                data_request.TaxSVTRegistrationNo = sqlDR("TaxSVTRegistrationNo").ToString
                                data_request.TaxSLTRegistrationNo = sqlDR("TaxSLTRegistrationNo").ToString

                                root_request.data.Add(data_request)

                            Loop

                            ' All companies read are serialized together under the batchId set
                            ' above.
                            strJson.Append(Newtonsoft.Json.JsonConvert.SerializeObject(root_request, Newtonsoft.Json.Formatting.Indented, JsonSettings))
                            strRequestBody = strJson.ToString()

                            bReturn = True
                        Else
                            iTotalCount = 0
                            strRequestBody = String.Empty
                            bReturn = False
                            ' Same no-rows result as the other entity methods: empty body, count 0
                            ' and False.
                            paramErrorLog = "Table is empty"
                        End If
                    End Using
                End Using
            Catch ex As Exception
                paramErrorLog = ex.Message
                bReturn = False
            Finally
                myConn.Close()
            End Try
        End Using
        Return bReturn
    End Function


End Class

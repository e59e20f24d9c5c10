' Runs five automated e-invoice jobs: validating location, supplier and customer TINs, and
' emailing customer invoices and credit notes. Each job runs for every active project-task row
' that one stored procedure returns for its task name. Each row's API settings go into a new
' credentials object and a new SmartEInvoiceTaskManager. That manager shares this manager's
' trigger mode, progress controls, process log and error builder, then runs the one task
' synchronously. Only the two email jobs also pass CustomScripts. The first row whose task throws
' ends that job's run, its message is appended to SyncErrorLog and the function returns False;
' otherwise it returns True.
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Text
Imports SmartAccLibrary.AcBaseClass
Imports Atp.Ftp
Imports MailBee.Pop3Mail
Imports System.Data.SqlClient
Imports SmartAccLibrary


Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Copied onto every task manager, so each job runs under the trigger mode the caller set here.
    ''' </summary>
    ''' <summary>
    ''' Handed to every task manager by reference, so all rows and all five jobs update this same
    ''' control.
    ''' </summary>
    ''' <summary>
    ''' Must be set before a run. The failure path appends to it directly, and each task manager
    ''' receives this builder and hands it back.
    ''' </summary>

    'CUSTOM_SCRIPTS*2024-11-27

    'STARTER_CUS_CODE_PROCESSMANAGER_ADDRESS 'Do not remove this line

    Public Function DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_LOCATION() As Boolean

        ' Starts False and becomes True only after the loop finishes without an exception. A run
        ' where the procedure returns zero rows also ends True, because the loop body is simply
        ' skipped.
        Dim IsProcessSuccess As Boolean = False
        ' Receives one row per active project, company and store pairing for the location TIN job,
        ' together with the API settings that pairing uses.
        Dim dt As New DataTable

        ' This connection is only used to read the task list here. Each task manager below is
        ' built on FAcDBConnection itself, not on this object.
        Dim connection As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' Opening before Fill matters: SqlDataAdapter.Fill leaves an already-open connection
            ' open, so this one stays open through the whole row loop, including every task run,
            ' until Finally closes it. If Open itself fails, the outer Catch logs it and Close in
            ' Finally does nothing harmful on a connection that never opened.
            connection.Open()

            ' All five jobs here call this same procedure; only the AcEInvoiceTaskMID value
            ' decides which task's rows come back.
            Const sqlCommand As String = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(sqlCommand, connection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600 seconds, ten minutes, replaces the 30-second SqlCommand default, so a slow
                ' task lookup waits instead of failing early.
                da.SelectCommand.CommandTimeout = 600
                ' The value sent is the enum member's name as text, so
                ' "EINVOICE_TIN_VALIDATION_LOCATION" is what the procedure receives. Renaming that
                ' enum member changes the request. AddWithValue infers the type from the .NET
                ' String, so it goes out as nvarchar.
                da.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_TIN_VALIDATION_LOCATION.ToString)
                da.Fill(dt)
            End Using

            ' Rows run one after another in the order the procedure returns them. Each row builds
            ' its own credentials and task manager, so no row's settings carry into the next.
            For Each dr As DataRow In dt.Rows

                ' ToString on a DBNull column yields an empty string rather than throwing, so a
                ' missing ID reaches the task manager as "". A column name absent from the result
                ' set throws ArgumentException instead, and the outer Catch ends the run.
                Dim AcEInvoiceProjectMID = dr!AcEInvoiceProjectMID.ToString
                Dim AcEInvoiceTaskMID = dr!AcEInvoiceTaskMID.ToString
                Dim AcCompanyID = dr!AcCompanyID.ToString
                ' Convert.ToDateTime throws on DBNull or on text it cannot parse. This line is
                ' outside the inner Try, so that message reaches SyncErrorLog without the "Failed
                ' to process" prefix, and no later row runs.
                Dim EffectiveDate = Convert.ToDateTime(dr!EffectiveDate)
                Dim AcEInvoiceStoreID = dr!AcEInvoiceStoreID.ToString

                ' From here the row supplies the login settings and one endpoint per API
                ' operation. They are copied as text into the credentials object below, and none
                ' is checked for emptiness here.
                Dim ClientID = dr!ClientID.ToString
                Dim ClientSecret = dr!ClientSecret.ToString
                Dim ClientLoginOption = dr!ClientLoginOption.ToString
                Dim EInvoiceVersion = dr!EInvoiceVersion.ToString
                Dim APIBaseUrl = dr!APIBaseUrl.ToString
                Dim LoginAsTaxPayerSystemEndpoint = dr!LoginAsTaxPayerSystemEndpoint.ToString
                Dim LoginAsIntermediarySystemEndpoint = dr!LoginAsIntermediarySystemEndpoint.ToString
                Dim GetAllDocumentTypesEndpoint = dr!GetAllDocumentTypesEndpoint.ToString
                Dim GetDocumentTypeEndpoint = dr!GetDocumentTypeEndpoint.ToString
                Dim GetDocumentTypeVersionEndpoint = dr!GetDocumentTypeVersionEndpoint.ToString
                Dim GetNotificationsEndpoint = dr!GetNotificationsEndpoint.ToString
                Dim ValidateTaxpayerTINEndpoint = dr!ValidateTaxpayerTINEndpoint.ToString
                Dim SubmitDocumentsEndpoint = dr!SubmitDocumentsEndpoint.ToString
                Dim CancelDocumentEndpoint = dr!CancelDocumentEndpoint.ToString
                Dim RejectDocumentEndpoint = dr!RejectDocumentEndpoint.ToString
                Dim GetRecentDocumentsEndpoint = dr!GetRecentDocumentsEndpoint.ToString
                Dim GetSubmissionEndpoint = dr!GetSubmissionEndpoint.ToString
                Dim GetDocumentEndpoint = dr!GetDocumentEndpoint.ToString
                Dim GetDocumentDetailsEndpoint = dr!GetDocumentDetailsEndpoint.ToString
                Dim SearchDocumentsEndpoint = dr!SearchDocumentsEndpoint.ToString

                ' A new object per row, so two projects with different clients or base URLs never
                ' share login data.
                Dim MySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials

                MySmartEInvoice_API_Credentials.ClientID = ClientID
                ' The secret column is placed as read into the encrypted-secret property; this
                ' method neither decrypts nor changes it.
                MySmartEInvoice_API_Credentials.ClientSecret_Encrypted = ClientSecret
                MySmartEInvoice_API_Credentials.ClientLoginOption = ClientLoginOption
                MySmartEInvoice_API_Credentials.EInvoiceVersion = EInvoiceVersion
                MySmartEInvoice_API_Credentials.APIBaseUrl = APIBaseUrl
                MySmartEInvoice_API_Credentials.LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint
                MySmartEInvoice_API_Credentials.LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint
                MySmartEInvoice_API_Credentials.GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentTypeEndpoint = GetDocumentTypeEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint
                MySmartEInvoice_API_Credentials.GetNotificationsEndpoint = GetNotificationsEndpoint
                MySmartEInvoice_API_Credentials.ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint
                MySmartEInvoice_API_Credentials.SubmitDocumentsEndpoint = SubmitDocumentsEndpoint
                MySmartEInvoice_API_Credentials.CancelDocumentEndpoint = CancelDocumentEndpoint
                MySmartEInvoice_API_Credentials.RejectDocumentEndpoint = RejectDocumentEndpoint
                MySmartEInvoice_API_Credentials.GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint
                MySmartEInvoice_API_Credentials.GetSubmissionEndpoint = GetSubmissionEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentEndpoint = GetDocumentEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint
                MySmartEInvoice_API_Credentials.SearchDocumentsEndpoint = SearchDocumentsEndpoint


                ' This inner Try only adds the job name to the message before rethrowing. It does
                ' not recover, so the first failing row stops the job for every row after it.
                Try

                    ' One task manager per row, built on the shared FAcDBConnection object.
                    Dim MyTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)

                    ' These three IDs scope the task to the company, project and store of the
                    ' current row.
                    MyTaskManager.AcCompanyID = AcCompanyID
                    MyTaskManager.AcEInvoiceProjectMID = AcEInvoiceProjectMID
                    MyTaskManager.AcEInvoiceStoreID = AcEInvoiceStoreID

                    MyTaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod

                    ' The progress label, progress bar and process log are handed over as
                    ' references, so whatever the task writes to them shows on this manager's own
                    ' controls.
                    MyTaskManager.lblProgress = Me.lblProgress
                    MyTaskManager.pbarMaster = Me.pbarMaster
                    MyTaskManager.mmProcessLog = Me.mmProcessLog
                    ' Sharing one builder lets messages from this row add to those of earlier rows
                    ' and earlier jobs in the same place.
                    MyTaskManager.SyncErrorLog = Me.SyncErrorLog
                    ' Fixed actor text recorded for work started through this path, whatever the
                    ' trigger mode is.
                    MyTaskManager.SyncBy = "PROCESS MANAGER"

                    ' Assigned before the task call so the run uses this row's API settings.
                    MyTaskManager.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

                    ' Runs synchronously; the loop reaches the next row only after this call
                    ' returns.
                    MyTaskManager.DoTask_EINVOICE_TIN_VALIDATION_LOCATION()

                    ' Reads the builder back after the task. If the task manager put a different
                    ' builder in its SyncErrorLog, this line is what makes that builder's contents
                    ' visible here. A throw from the task skips it.
                    Me.SyncErrorLog = MyTaskManager.SyncErrorLog
                    ' Only drops this reference; nothing here disposes the task manager.
                    MyTaskManager = Nothing

                Catch ex As Exception
                    Dim errMsg = "Failed to process EINVOICE_TIN_VALIDATION_LOCATION"
                    ' Rethrowing ends the loop, so rows after a failing one are not run on this
                    ' pass. This fixed message reaches the log with the caught exception's own
                    ' text.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try

            Next

            ' Reached only when every returned row, or none at all, ran without throwing.
            IsProcessSuccess = True

        Catch ex As Exception
            ' The exception stops here and its message is added to SyncErrorLog. Callers see only
            ' False.
            Me.SyncErrorLog.AppendLine(ex.Message)
            IsProcessSuccess = False
        Finally
            ' Runs on success and on failure, so the connection opened above is released even when
            ' a task throws. It is closed, not disposed.
            connection.Close()
        End Try

        ' True means every returned row finished its task. False means the run stopped at the
        ' first failure, and the reason is the last line added to SyncErrorLog.
        Return IsProcessSuccess

    End Function

    ''' <summary>
    ''' Same flow as the location job, but it asks the procedure for the supplier TIN task and runs
    ''' the supplier validation on each returned row.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_SUPPLIER() As Boolean

        ' Left False when the run stops early; True only after the last row's task returns.
        Dim IsProcessSuccess As Boolean = False
        Dim dt As New DataTable

        ' Opened for the task lookup and kept open while each row's task runs. The task managers
        ' themselves work through FAcDBConnection.
        Dim connection As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            connection.Open()

            Const sqlCommand As String = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(sqlCommand, connection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' Sends the text "EINVOICE_TIN_VALIDATION_SUPPLIER". Any row whose task name does
                ' not match this text is not returned.
                da.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_TIN_VALIDATION_SUPPLIER.ToString)
                ' With no matching active rows the table stays empty, the loop below never runs
                ' and the function returns True.
                da.Fill(dt)
            End Using

            ' A failure on one row leaves every later row, even one for another company,
            ' unprocessed until the next call. Row order therefore decides which rows run before a
            ' failure.
            For Each dr As DataRow In dt.Rows

                ' Each ID becomes text; a DBNull ID becomes an empty string and is still passed on
                ' to the task manager.
                Dim AcEInvoiceProjectMID = dr!AcEInvoiceProjectMID.ToString
                Dim AcEInvoiceTaskMID = dr!AcEInvoiceTaskMID.ToString
                Dim AcCompanyID = dr!AcCompanyID.ToString
                ' A DBNull or unparsable date throws outside the inner Try. It stops all remaining
                ' rows, is logged by the outer Catch and returns False.
                Dim EffectiveDate = Convert.ToDateTime(dr!EffectiveDate)
                Dim AcEInvoiceStoreID = dr!AcEInvoiceStoreID.ToString

                ' The API settings come from the row itself, so rows returned for the same task
                ' can point at different base URLs and clients.
                Dim ClientID = dr!ClientID.ToString
                Dim ClientSecret = dr!ClientSecret.ToString
                Dim ClientLoginOption = dr!ClientLoginOption.ToString
                Dim EInvoiceVersion = dr!EInvoiceVersion.ToString
                Dim APIBaseUrl = dr!APIBaseUrl.ToString
                Dim LoginAsTaxPayerSystemEndpoint = dr!LoginAsTaxPayerSystemEndpoint.ToString
                Dim LoginAsIntermediarySystemEndpoint = dr!LoginAsIntermediarySystemEndpoint.ToString
                Dim GetAllDocumentTypesEndpoint = dr!GetAllDocumentTypesEndpoint.ToString
                Dim GetDocumentTypeEndpoint = dr!GetDocumentTypeEndpoint.ToString
                Dim GetDocumentTypeVersionEndpoint = dr!GetDocumentTypeVersionEndpoint.ToString
                Dim GetNotificationsEndpoint = dr!GetNotificationsEndpoint.ToString
                Dim ValidateTaxpayerTINEndpoint = dr!ValidateTaxpayerTINEndpoint.ToString
                Dim SubmitDocumentsEndpoint = dr!SubmitDocumentsEndpoint.ToString
                Dim CancelDocumentEndpoint = dr!CancelDocumentEndpoint.ToString
                Dim RejectDocumentEndpoint = dr!RejectDocumentEndpoint.ToString
                Dim GetRecentDocumentsEndpoint = dr!GetRecentDocumentsEndpoint.ToString
                Dim GetSubmissionEndpoint = dr!GetSubmissionEndpoint.ToString
                Dim GetDocumentEndpoint = dr!GetDocumentEndpoint.ToString
                Dim GetDocumentDetailsEndpoint = dr!GetDocumentDetailsEndpoint.ToString
                Dim SearchDocumentsEndpoint = dr!SearchDocumentsEndpoint.ToString

                ' Filled field by field from the row; anything not set here keeps the value the
                ' credentials type gives it.
                Dim MySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials

                MySmartEInvoice_API_Credentials.ClientID = ClientID
                MySmartEInvoice_API_Credentials.ClientSecret_Encrypted = ClientSecret
                MySmartEInvoice_API_Credentials.ClientLoginOption = ClientLoginOption
                MySmartEInvoice_API_Credentials.EInvoiceVersion = EInvoiceVersion
                MySmartEInvoice_API_Credentials.APIBaseUrl = APIBaseUrl
                MySmartEInvoice_API_Credentials.LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint
                MySmartEInvoice_API_Credentials.LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint
                MySmartEInvoice_API_Credentials.GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentTypeEndpoint = GetDocumentTypeEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint
                MySmartEInvoice_API_Credentials.GetNotificationsEndpoint = GetNotificationsEndpoint
                MySmartEInvoice_API_Credentials.ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint
                MySmartEInvoice_API_Credentials.SubmitDocumentsEndpoint = SubmitDocumentsEndpoint
                MySmartEInvoice_API_Credentials.CancelDocumentEndpoint = CancelDocumentEndpoint
                MySmartEInvoice_API_Credentials.RejectDocumentEndpoint = RejectDocumentEndpoint
                MySmartEInvoice_API_Credentials.GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint
                MySmartEInvoice_API_Credentials.GetSubmissionEndpoint = GetSubmissionEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentEndpoint = GetDocumentEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint
                MySmartEInvoice_API_Credentials.SearchDocumentsEndpoint = SearchDocumentsEndpoint


                ' Any exception raised while the task manager is built, set up or run is wrapped
                ' with the supplier job name before it leaves this Try.
                Try

                    ' Fresh per row, so state the supplier task keeps on its task manager does not
                    ' carry over to the next row.
                    Dim MyTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)

                    MyTaskManager.AcCompanyID = AcCompanyID
                    MyTaskManager.AcEInvoiceProjectMID = AcEInvoiceProjectMID
                    MyTaskManager.AcEInvoiceStoreID = AcEInvoiceStoreID

                    ' Gives the task this manager's trigger mode, the same value for every row of
                    ' this run.
                    MyTaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod

                    MyTaskManager.lblProgress = Me.lblProgress
                    MyTaskManager.pbarMaster = Me.pbarMaster
                    MyTaskManager.mmProcessLog = Me.mmProcessLog
                    ' The same builder goes to each row's task, so messages from all supplier rows
                    ' collect together.
                    MyTaskManager.SyncErrorLog = Me.SyncErrorLog
                    MyTaskManager.SyncBy = "PROCESS MANAGER"

                    MyTaskManager.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

                    ' The loop waits here until the supplier validation for this row returns or
                    ' throws.
                    MyTaskManager.DoTask_EINVOICE_TIN_VALIDATION_SUPPLIER()

                    ' Brings back the builder the task manager ends with. On a throw this line is
                    ' skipped, and Me.SyncErrorLog keeps the builder it already held.
                    Me.SyncErrorLog = MyTaskManager.SyncErrorLog
                    MyTaskManager = Nothing

                Catch ex As Exception
                    Dim errMsg = "Failed to process EINVOICE_TIN_VALIDATION_SUPPLIER"
                    ' Example: if the task throws with message "timeout", the new message is
                    ' "Failed to process EINVOICE_TIN_VALIDATION_SUPPLIER: timeout", and that is
                    ' the text the outer Catch appends. The original exception stays reachable as
                    ' InnerException.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try

            Next

            IsProcessSuccess = True

        Catch ex As Exception
            ' Only the message text is appended, so the stack trace and inner exception are not
            ' kept in the log.
            Me.SyncErrorLog.AppendLine(ex.Message)
            IsProcessSuccess = False
        Finally
            ' The Finally also runs after the rethrown row failure, so the lookup connection does
            ' not stay open after the function returns.
            connection.Close()
        End Try

        Return IsProcessSuccess

    End Function

    ''' <summary>
    ''' Same flow again, for the customer TIN task; the rows it gets are those the procedure returns
    ''' for that task name.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_CUSTOMER() As Boolean

        Dim IsProcessSuccess As Boolean = False
        Dim dt As New DataTable

        ' Built from the same connection string as FAcDBConnection but used only for this lookup
        ' and kept open for the loop.
        Dim connection As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            connection.Open()

            Const sqlCommand As String = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(sqlCommand, connection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The enum member's name is the only thing that separates this lookup from the
                ' other four jobs.
                da.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_TIN_VALIDATION_CUSTOMER.ToString)
                da.Fill(dt)
            End Using

            ' Each row is one unit of work. There is no per-row success flag, so the caller cannot
            ' tell from the result which row failed.
            For Each dr As DataRow In dt.Rows

                Dim AcEInvoiceProjectMID = dr!AcEInvoiceProjectMID.ToString
                Dim AcEInvoiceTaskMID = dr!AcEInvoiceTaskMID.ToString
                Dim AcCompanyID = dr!AcCompanyID.ToString
                ' A DBNull or unparsable date throws outside the inner Try. It stops all remaining
                ' rows, is logged by the outer Catch and returns False.
                Dim EffectiveDate = Convert.ToDateTime(dr!EffectiveDate)
                Dim AcEInvoiceStoreID = dr!AcEInvoiceStoreID.ToString

                ' Empty columns become empty strings, so a row with no ClientID still reaches the
                ' task with "" rather than being skipped here.
                Dim ClientID = dr!ClientID.ToString
                Dim ClientSecret = dr!ClientSecret.ToString
                Dim ClientLoginOption = dr!ClientLoginOption.ToString
                Dim EInvoiceVersion = dr!EInvoiceVersion.ToString
                Dim APIBaseUrl = dr!APIBaseUrl.ToString
                Dim LoginAsTaxPayerSystemEndpoint = dr!LoginAsTaxPayerSystemEndpoint.ToString
                Dim LoginAsIntermediarySystemEndpoint = dr!LoginAsIntermediarySystemEndpoint.ToString
                Dim GetAllDocumentTypesEndpoint = dr!GetAllDocumentTypesEndpoint.ToString
                Dim GetDocumentTypeEndpoint = dr!GetDocumentTypeEndpoint.ToString
                Dim GetDocumentTypeVersionEndpoint = dr!GetDocumentTypeVersionEndpoint.ToString
                Dim GetNotificationsEndpoint = dr!GetNotificationsEndpoint.ToString
                Dim ValidateTaxpayerTINEndpoint = dr!ValidateTaxpayerTINEndpoint.ToString
                Dim SubmitDocumentsEndpoint = dr!SubmitDocumentsEndpoint.ToString
                Dim CancelDocumentEndpoint = dr!CancelDocumentEndpoint.ToString
                Dim RejectDocumentEndpoint = dr!RejectDocumentEndpoint.ToString
                Dim GetRecentDocumentsEndpoint = dr!GetRecentDocumentsEndpoint.ToString
                Dim GetSubmissionEndpoint = dr!GetSubmissionEndpoint.ToString
                Dim GetDocumentEndpoint = dr!GetDocumentEndpoint.ToString
                Dim GetDocumentDetailsEndpoint = dr!GetDocumentDetailsEndpoint.ToString
                Dim SearchDocumentsEndpoint = dr!SearchDocumentsEndpoint.ToString

                ' Holds every endpoint even though this job calls only the customer TIN task; the
                ' task manager receives the full set.
                Dim MySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials

                MySmartEInvoice_API_Credentials.ClientID = ClientID
                MySmartEInvoice_API_Credentials.ClientSecret_Encrypted = ClientSecret
                MySmartEInvoice_API_Credentials.ClientLoginOption = ClientLoginOption
                MySmartEInvoice_API_Credentials.EInvoiceVersion = EInvoiceVersion
                MySmartEInvoice_API_Credentials.APIBaseUrl = APIBaseUrl
                MySmartEInvoice_API_Credentials.LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint
                MySmartEInvoice_API_Credentials.LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint
                MySmartEInvoice_API_Credentials.GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentTypeEndpoint = GetDocumentTypeEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint
                MySmartEInvoice_API_Credentials.GetNotificationsEndpoint = GetNotificationsEndpoint
                MySmartEInvoice_API_Credentials.ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint
                MySmartEInvoice_API_Credentials.SubmitDocumentsEndpoint = SubmitDocumentsEndpoint
                MySmartEInvoice_API_Credentials.CancelDocumentEndpoint = CancelDocumentEndpoint
                MySmartEInvoice_API_Credentials.RejectDocumentEndpoint = RejectDocumentEndpoint
                MySmartEInvoice_API_Credentials.GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint
                MySmartEInvoice_API_Credentials.GetSubmissionEndpoint = GetSubmissionEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentEndpoint = GetDocumentEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint
                MySmartEInvoice_API_Credentials.SearchDocumentsEndpoint = SearchDocumentsEndpoint


                ' A failure inside stops this job but not the other four, since each job has its
                ' own function and its own outer Catch.
                Try

                    ' Constructed on FAcDBConnection; the constructor runs inside this Try, so a
                    ' failure there is also wrapped with the customer job name.
                    Dim MyTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)

                    MyTaskManager.AcCompanyID = AcCompanyID
                    MyTaskManager.AcEInvoiceProjectMID = AcEInvoiceProjectMID
                    MyTaskManager.AcEInvoiceStoreID = AcEInvoiceStoreID

                    MyTaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod

                    MyTaskManager.lblProgress = Me.lblProgress
                    MyTaskManager.pbarMaster = Me.pbarMaster
                    MyTaskManager.mmProcessLog = Me.mmProcessLog
                    ' Every row of this job appends to the same builder, so after the run it holds
                    ' the messages of every row that ran.
                    MyTaskManager.SyncErrorLog = Me.SyncErrorLog
                    MyTaskManager.SyncBy = "PROCESS MANAGER"

                    MyTaskManager.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

                    ' Runs the customer TIN validation for this row's company, project and store.
                    MyTaskManager.DoTask_EINVOICE_TIN_VALIDATION_CUSTOMER()

                    ' Skipped on a throw, so Me.SyncErrorLog then keeps the builder it already
                    ' held, not any builder the task manager switched to.
                    Me.SyncErrorLog = MyTaskManager.SyncErrorLog
                    MyTaskManager = Nothing

                Catch ex As Exception
                    Dim errMsg = "Failed to process EINVOICE_TIN_VALIDATION_CUSTOMER"
                    ' Wrapping with the job name tells apart failures of the three TIN jobs, which
                    ' would otherwise log the task's message alone.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try

            Next

            IsProcessSuccess = True

        Catch ex As Exception
            ' After this the caller sees only False; the detail is the line just added to
            ' SyncErrorLog.
            Me.SyncErrorLog.AppendLine(ex.Message)
            IsProcessSuccess = False
        Finally
            ' Close rather than Dispose; a connection that never opened is closed without error.
            connection.Close()
        End Try

        ' A zero-row run and a full successful run both return True.
        Return IsProcessSuccess

    End Function

    ''' <summary>
    ''' Runs the customer invoice email task for each active row. Unlike the TIN jobs it also passes
    ''' this manager's CustomScripts to each task manager.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_INVOICE() As Boolean

        Dim IsProcessSuccess As Boolean = False
        Dim dt As New DataTable

        ' Stays open from the lookup through every email task below, and is closed only in
        ' Finally.
        Dim connection As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            connection.Open()

            Const sqlCommand As String = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(sqlCommand, connection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' Sends "EINVOICE_EMAIL_CUSTOMER_INVOICE" as the task name; the procedure's answer
                ' decides which companies and stores receive emails on this pass.
                da.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_INVOICE.ToString)
                da.Fill(dt)
            End Using

            ' Rows are emailed for one at a time, and the first failure stops the rest.
            For Each dr As DataRow In dt.Rows

                Dim AcEInvoiceProjectMID = dr!AcEInvoiceProjectMID.ToString
                Dim AcEInvoiceTaskMID = dr!AcEInvoiceTaskMID.ToString
                Dim AcCompanyID = dr!AcCompanyID.ToString
                ' A DBNull or unparsable date throws outside the inner Try. It stops all remaining
                ' rows, is logged by the outer Catch and returns False.
                Dim EffectiveDate = Convert.ToDateTime(dr!EffectiveDate)
                Dim AcEInvoiceStoreID = dr!AcEInvoiceStoreID.ToString

                ' The API settings are loaded for this job as for the TIN jobs, and the
                ' credentials are handed to the task manager in the same way.
                Dim ClientID = dr!ClientID.ToString
                Dim ClientSecret = dr!ClientSecret.ToString
                Dim ClientLoginOption = dr!ClientLoginOption.ToString
                Dim EInvoiceVersion = dr!EInvoiceVersion.ToString
                Dim APIBaseUrl = dr!APIBaseUrl.ToString
                Dim LoginAsTaxPayerSystemEndpoint = dr!LoginAsTaxPayerSystemEndpoint.ToString
                Dim LoginAsIntermediarySystemEndpoint = dr!LoginAsIntermediarySystemEndpoint.ToString
                Dim GetAllDocumentTypesEndpoint = dr!GetAllDocumentTypesEndpoint.ToString
                Dim GetDocumentTypeEndpoint = dr!GetDocumentTypeEndpoint.ToString
                Dim GetDocumentTypeVersionEndpoint = dr!GetDocumentTypeVersionEndpoint.ToString
                Dim GetNotificationsEndpoint = dr!GetNotificationsEndpoint.ToString
                Dim ValidateTaxpayerTINEndpoint = dr!ValidateTaxpayerTINEndpoint.ToString
                Dim SubmitDocumentsEndpoint = dr!SubmitDocumentsEndpoint.ToString
                Dim CancelDocumentEndpoint = dr!CancelDocumentEndpoint.ToString
                Dim RejectDocumentEndpoint = dr!RejectDocumentEndpoint.ToString
                Dim GetRecentDocumentsEndpoint = dr!GetRecentDocumentsEndpoint.ToString
                Dim GetSubmissionEndpoint = dr!GetSubmissionEndpoint.ToString
                Dim GetDocumentEndpoint = dr!GetDocumentEndpoint.ToString
                Dim GetDocumentDetailsEndpoint = dr!GetDocumentDetailsEndpoint.ToString
                Dim SearchDocumentsEndpoint = dr!SearchDocumentsEndpoint.ToString

                ' A new credentials object for this row, so the email task uses only this row's
                ' client and endpoints.
                Dim MySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials

                MySmartEInvoice_API_Credentials.ClientID = ClientID
                MySmartEInvoice_API_Credentials.ClientSecret_Encrypted = ClientSecret
                MySmartEInvoice_API_Credentials.ClientLoginOption = ClientLoginOption
                MySmartEInvoice_API_Credentials.EInvoiceVersion = EInvoiceVersion
                MySmartEInvoice_API_Credentials.APIBaseUrl = APIBaseUrl
                MySmartEInvoice_API_Credentials.LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint
                MySmartEInvoice_API_Credentials.LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint
                MySmartEInvoice_API_Credentials.GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentTypeEndpoint = GetDocumentTypeEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint
                MySmartEInvoice_API_Credentials.GetNotificationsEndpoint = GetNotificationsEndpoint
                MySmartEInvoice_API_Credentials.ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint
                MySmartEInvoice_API_Credentials.SubmitDocumentsEndpoint = SubmitDocumentsEndpoint
                MySmartEInvoice_API_Credentials.CancelDocumentEndpoint = CancelDocumentEndpoint
                MySmartEInvoice_API_Credentials.RejectDocumentEndpoint = RejectDocumentEndpoint
                MySmartEInvoice_API_Credentials.GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint
                MySmartEInvoice_API_Credentials.GetSubmissionEndpoint = GetSubmissionEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentEndpoint = GetDocumentEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint
                MySmartEInvoice_API_Credentials.SearchDocumentsEndpoint = SearchDocumentsEndpoint


                ' Any exception from the invoice email task is rethrown with this job's name in
                ' front.
                Try

                    ' Created per row, so each email run starts from a new task manager state.
                    Dim MyTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)

                    MyTaskManager.AcCompanyID = AcCompanyID
                    MyTaskManager.AcEInvoiceProjectMID = AcEInvoiceProjectMID
                    MyTaskManager.AcEInvoiceStoreID = AcEInvoiceStoreID

                    MyTaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod

                    MyTaskManager.lblProgress = Me.lblProgress
                    MyTaskManager.pbarMaster = Me.pbarMaster
                    MyTaskManager.mmProcessLog = Me.mmProcessLog
                    ' Emailing messages go to the same shared builder as every other job in this
                    ' class.
                    MyTaskManager.SyncErrorLog = Me.SyncErrorLog
                    MyTaskManager.SyncBy = "PROCESS MANAGER"

                    MyTaskManager.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

                    'CUSTOM_SCRIPTS*2024-11-27
                    MyTaskManager.CustomScripts = Me.CustomScripts

                    ' CustomScripts is assigned just above this call, so the invoice email task
                    ' runs with the same script set this manager holds.
                    MyTaskManager.DoTask_EINVOICE_EMAIL_CUSTOMER_INVOICE()

                    ' Picks up the task manager's builder after a normal return; skipped when the
                    ' task throws.
                    Me.SyncErrorLog = MyTaskManager.SyncErrorLog
                    MyTaskManager = Nothing

                Catch ex As Exception
                    ' The wrapped message starts with "Failed to process
                    ' EINVOICE_EMAIL_CUSTOMER_INVOICE: " followed by the task's own message.
                    Dim errMsg = "Failed to process EINVOICE_EMAIL_CUSTOMER_INVOICE"
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try

            Next

            IsProcessSuccess = True

        Catch ex As Exception
            ' Adds that wrapped message, or the raw message of a lookup or conversion failure, to
            ' SyncErrorLog.
            Me.SyncErrorLog.AppendLine(ex.Message)
            IsProcessSuccess = False
        Finally
            connection.Close()
        End Try

        ' False tells the caller that the rows after the failing row were not emailed on this
        ' pass.
        Return IsProcessSuccess

    End Function

    ''' <summary>
    ''' Credit-note counterpart of the invoice email job. It uses the same lookup, wiring and
    ''' CustomScripts handover, and calls the credit-note email task.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE() As Boolean

        Dim IsProcessSuccess As Boolean = False
        Dim dt As New DataTable

        ' Same pattern: open for the lookup, kept open for the loop, closed in Finally.
        Dim connection As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            connection.Open()

            Const sqlCommand As String = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(sqlCommand, connection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The credit-note task name is the only input to the lookup; no company or date
                ' filter is passed from here.
                da.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE.ToString)
                da.Fill(dt)
            End Using

            ' Each returned row runs the credit-note email task once, in the order returned.
            For Each dr As DataRow In dt.Rows

                Dim AcEInvoiceProjectMID = dr!AcEInvoiceProjectMID.ToString
                Dim AcEInvoiceTaskMID = dr!AcEInvoiceTaskMID.ToString
                Dim AcCompanyID = dr!AcCompanyID.ToString
                ' A DBNull or unparsable date throws outside the inner Try. It stops all remaining
                ' rows, is logged by the outer Catch and returns False.
                Dim EffectiveDate = Convert.ToDateTime(dr!EffectiveDate)
                Dim AcEInvoiceStoreID = dr!AcEInvoiceStoreID.ToString

                ' ClientSecret is copied into the encrypted-secret property below without change,
                ' as in the other four jobs.
                Dim ClientID = dr!ClientID.ToString
                Dim ClientSecret = dr!ClientSecret.ToString
                Dim ClientLoginOption = dr!ClientLoginOption.ToString
                Dim EInvoiceVersion = dr!EInvoiceVersion.ToString
                Dim APIBaseUrl = dr!APIBaseUrl.ToString
                Dim LoginAsTaxPayerSystemEndpoint = dr!LoginAsTaxPayerSystemEndpoint.ToString
                Dim LoginAsIntermediarySystemEndpoint = dr!LoginAsIntermediarySystemEndpoint.ToString
                Dim GetAllDocumentTypesEndpoint = dr!GetAllDocumentTypesEndpoint.ToString
                Dim GetDocumentTypeEndpoint = dr!GetDocumentTypeEndpoint.ToString
                Dim GetDocumentTypeVersionEndpoint = dr!GetDocumentTypeVersionEndpoint.ToString
                Dim GetNotificationsEndpoint = dr!GetNotificationsEndpoint.ToString
                Dim ValidateTaxpayerTINEndpoint = dr!ValidateTaxpayerTINEndpoint.ToString
                Dim SubmitDocumentsEndpoint = dr!SubmitDocumentsEndpoint.ToString
                Dim CancelDocumentEndpoint = dr!CancelDocumentEndpoint.ToString
                Dim RejectDocumentEndpoint = dr!RejectDocumentEndpoint.ToString
                Dim GetRecentDocumentsEndpoint = dr!GetRecentDocumentsEndpoint.ToString
                Dim GetSubmissionEndpoint = dr!GetSubmissionEndpoint.ToString
                Dim GetDocumentEndpoint = dr!GetDocumentEndpoint.ToString
                Dim GetDocumentDetailsEndpoint = dr!GetDocumentDetailsEndpoint.ToString
                Dim SearchDocumentsEndpoint = dr!SearchDocumentsEndpoint.ToString

                ' Per-row credentials for the credit-note task.
                Dim MySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials

                MySmartEInvoice_API_Credentials.ClientID = ClientID
                MySmartEInvoice_API_Credentials.ClientSecret_Encrypted = ClientSecret
                MySmartEInvoice_API_Credentials.ClientLoginOption = ClientLoginOption
                MySmartEInvoice_API_Credentials.EInvoiceVersion = EInvoiceVersion
                MySmartEInvoice_API_Credentials.APIBaseUrl = APIBaseUrl
                MySmartEInvoice_API_Credentials.LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint
                MySmartEInvoice_API_Credentials.LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint
                MySmartEInvoice_API_Credentials.GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentTypeEndpoint = GetDocumentTypeEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint
                MySmartEInvoice_API_Credentials.GetNotificationsEndpoint = GetNotificationsEndpoint
                MySmartEInvoice_API_Credentials.ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint
                MySmartEInvoice_API_Credentials.SubmitDocumentsEndpoint = SubmitDocumentsEndpoint
                MySmartEInvoice_API_Credentials.CancelDocumentEndpoint = CancelDocumentEndpoint
                MySmartEInvoice_API_Credentials.RejectDocumentEndpoint = RejectDocumentEndpoint
                MySmartEInvoice_API_Credentials.GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint
                MySmartEInvoice_API_Credentials.GetSubmissionEndpoint = GetSubmissionEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentEndpoint = GetDocumentEndpoint
                MySmartEInvoice_API_Credentials.GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint
                MySmartEInvoice_API_Credentials.SearchDocumentsEndpoint = SearchDocumentsEndpoint


                ' A throw here ends the credit-note run after wrapping the message with the job
                ' name.
                Try

                    ' Built on FAcDBConnection, like every task manager in this class.
                    Dim MyTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)

                    MyTaskManager.AcCompanyID = AcCompanyID
                    MyTaskManager.AcEInvoiceProjectMID = AcEInvoiceProjectMID
                    MyTaskManager.AcEInvoiceStoreID = AcEInvoiceStoreID

                    MyTaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod

                    MyTaskManager.lblProgress = Me.lblProgress
                    MyTaskManager.pbarMaster = Me.pbarMaster
                    MyTaskManager.mmProcessLog = Me.mmProcessLog
                    ' Hands over the shared builder so credit-note messages join those of the
                    ' other jobs.
                    MyTaskManager.SyncErrorLog = Me.SyncErrorLog
                    MyTaskManager.SyncBy = "PROCESS MANAGER"

                    MyTaskManager.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

                    'CUSTOM_SCRIPTS*2024-11-27
                    MyTaskManager.CustomScripts = Me.CustomScripts

                    ' CustomScripts, set just above, reaches this task exactly as it does the
                    ' invoice email task.
                    MyTaskManager.DoTask_EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE()

                    ' Picks up the builder only when the task returns normally.
                    Me.SyncErrorLog = MyTaskManager.SyncErrorLog
                    MyTaskManager = Nothing

                Catch ex As Exception
                    ' Example: a task message "no recipients" becomes "Failed to process
                    ' EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE: no recipients".
                    Dim errMsg = "Failed to process EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE"
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try

            Next

            ' Set only once the loop has finished every returned row.
            IsProcessSuccess = True

        Catch ex As Exception
            ' The appended text is the only record of which job and why; the caller gets False.
            Me.SyncErrorLog.AppendLine(ex.Message)
            IsProcessSuccess = False
        Finally
            ' Releases the lookup connection on both paths.
            connection.Close()
        End Try

        ' Returns True only if every returned credit-note row ran; a zero-row run also returns
        ' True.
        Return IsProcessSuccess

    End Function

End Class

Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports SmartAccLibrary

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Set by the caller before any DoProcess method runs. This class never reads or updates the
    ''' control. It only hands the same reference to each task manager it creates, and if the
    ''' property was never set, Nothing is passed on.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Like pbarMaster, this is forwarded untouched to each task manager created by the five
    ''' DoProcess methods. This class writes nothing to it.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' The memo is shared the same way. This class only passes it on and does not clear it between
    ''' projects or between task types.
    ''' </summary>
    Public Property mmProcessLog As DevExpress.XtraEditors.MemoEdit

    ''' <summary>
    ''' Runs the supplier tax ID validation task for every active project set up for it. Returns
    ''' True when all projects finish or there are none, and False on the first failure, which also
    ''' stops the remaining projects.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_SUPPLIER() As Boolean

        ' Starts False and becomes True only in the last statement of the Try. Every exception
        ' path therefore leaves the method returning False, wherever it begins.
        Dim lRetVal As Boolean = False
        ' The inner Catch sets this once it has written its line, so the outer Catch can tell an
        ' already-logged project failure from an earlier failure that still needs a line. For
        ' example, with three projects where the second throws, one line is logged, not two, and
        ' the third project never runs.
        Dim lTaskFailureLogged As Boolean = False

        ' Created on each call, so rows from an earlier run or from another task type never feed
        ' this loop.
        Dim dtProjectBank As New DataTable
        ' Built before the Try, so an ArgumentException from a malformed connection string leaves
        ' the method as an exception rather than a False result, and neither Catch logs it. This
        ' connection serves only the project lookup. Task managers get FAcDBConnection, not cn.
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' Opened once and held open through the whole loop, including every project's task
            ' call, until the Finally closes it.
            cn.Open()

            ' All five methods in this class use this same procedure and differ only in the
            ' AcEInvoiceTaskMID argument. Its result columns must therefore satisfy every column
            ' read in the loops below.
            Dim SQL As String = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"

            Using da As New SqlClient.SqlDataAdapter(SQL, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600 seconds, so the lookup can block for up to ten minutes before it times out.
                da.SelectCommand.CommandTimeout = 600
                ' The enum member name, such as "EINVOICE_TIN_VALIDATION_SUPPLIER", is the value
                ' the stored procedure filters on. Renaming the member changes which task rows
                ' match.
                da.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_TIN_VALIDATION_SUPPLIER.ToString)

                ' The connection is already open, so Fill leaves it open. The Finally below closes
                ' it.
                da.Fill(dtProjectBank)
            End Using

            ' No rows means no active project has this task. The loop is skipped and the method
            ' returns True.
            For Each oProjectBankDR As DataRow In dtProjectBank.Rows

                ' Columns are read by name. A missing column throws ArgumentException, and a NULL
                ' value becomes an empty string through DBNull.ToString.
                Dim AcEInvoiceProjectMID As String = oProjectBankDR("AcEInvoiceProjectMID").ToString
                Dim AcEInvoiceTaskMID As String = oProjectBankDR("AcEInvoiceTaskMID").ToString
                ' The company, project and store IDs go to the task manager as strings. A NULL
                ' column arrives as an empty string, not Nothing, and nothing here checks for
                ' that.
                Dim AcCompanyID As String = oProjectBankDR("AcCompanyID").ToString
                ' Convert.ToDateTime throws InvalidCastException on a DBNull EffectiveDate. This
                ' line is outside the inner Try, so such a row ends the whole run, and the outer
                ' Catch records it in SyncErrorLog.
                Dim EffectiveDate As Date = Convert.ToDateTime(oProjectBankDR("EffectiveDate"))
                Dim AcEInvoiceStoreID As String = oProjectBankDR("AcEInvoiceStoreID").ToString
                Dim ClientID As String = oProjectBankDR("ClientID").ToString
                Dim ClientSecret As String = oProjectBankDR("ClientSecret").ToString
                Dim ClientLoginOption As String = oProjectBankDR("ClientLoginOption").ToString
                Dim EInvoiceVersion As String = oProjectBankDR("EInvoiceVersion").ToString
                Dim APIBaseUrl As String = oProjectBankDR("APIBaseUrl").ToString
                ' Every endpoint column is read and copied even though this method runs only one
                ' task. The procedure must return all of these columns, or the row read throws
                ' before the task starts.
                Dim LoginAsTaxPayerSystemEndpoint As String = oProjectBankDR("LoginAsTaxPayerSystemEndpoint").ToString
                Dim LoginAsIntermediarySystemEndpoint As String = oProjectBankDR("LoginAsIntermediarySystemEndpoint").ToString
                Dim GetAllDocumentTypesEndpoint As String = oProjectBankDR("GetAllDocumentTypesEndpoint").ToString
                Dim GetDocumentTypeEndpoint As String = oProjectBankDR("GetDocumentTypeEndpoint").ToString
                Dim GetDocumentTypeVersionEndpoint As String = oProjectBankDR("GetDocumentTypeVersionEndpoint").ToString
                Dim GetNotificationsEndpoint As String = oProjectBankDR("GetNotificationsEndpoint").ToString
                Dim ValidateTaxpayerTINEndpoint As String = oProjectBankDR("ValidateTaxpayerTINEndpoint").ToString
                Dim SubmitDocumentsEndpoint As String = oProjectBankDR("SubmitDocumentsEndpoint").ToString
                Dim CancelDocumentEndpoint As String = oProjectBankDR("CancelDocumentEndpoint").ToString
                Dim RejectDocumentEndpoint As String = oProjectBankDR("RejectDocumentEndpoint").ToString
                Dim GetRecentDocumentsEndpoint As String = oProjectBankDR("GetRecentDocumentsEndpoint").ToString
                Dim GetSubmissionEndpoint As String = oProjectBankDR("GetSubmissionEndpoint").ToString
                Dim GetDocumentEndpoint As String = oProjectBankDR("GetDocumentEndpoint").ToString
                Dim GetDocumentDetailsEndpoint As String = oProjectBankDR("GetDocumentDetailsEndpoint").ToString
                Dim SearchDocumentsEndpoint As String = oProjectBankDR("SearchDocumentsEndpoint").ToString

                ' Each row gets a new credentials object, so one project's client and endpoints
                ' never carry over to the next.
                Dim MySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials
                ' Each property receives the same-named value read above. No value is parsed,
                ' trimmed or checked for emptiness before the task manager gets it.
                With MySmartEInvoice_API_Credentials
                    .ClientID = ClientID
                    ' The stored column value is passed as it is. Nothing here decrypts it.
                    .ClientSecret_Encrypted = ClientSecret
                    .ClientLoginOption = ClientLoginOption
                    .EInvoiceVersion = EInvoiceVersion
                    .APIBaseUrl = APIBaseUrl
                    .LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint
                    .LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint
                    .GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint
                    .GetDocumentTypeEndpoint = GetDocumentTypeEndpoint
                    .GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint
                    .GetNotificationsEndpoint = GetNotificationsEndpoint
                    .ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint
                    .SubmitDocumentsEndpoint = SubmitDocumentsEndpoint
                    .CancelDocumentEndpoint = CancelDocumentEndpoint
                    .RejectDocumentEndpoint = RejectDocumentEndpoint
                    .GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint
                    .GetSubmissionEndpoint = GetSubmissionEndpoint
                    .GetDocumentEndpoint = GetDocumentEndpoint
                    .GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint
                    .SearchDocumentsEndpoint = SearchDocumentsEndpoint
                End With

                ' Only task-manager creation and the task call are guarded here. Column reads and
                ' credential building above fail outside this Try, so they reach the outer Catch
                ' with lTaskFailureLogged still False.
                Try

                    ' A new manager is created per project, so no company, project, store or
                    ' credential value set for one row can reach the next. It is built from
                    ' FAcDBConnection, the same settings this method used to build cn.
                    Dim MySmartEInvoiceTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
                    With MySmartEInvoiceTaskManager

                        ' These three values, all from the current row, scope the task to one
                        ' company, project and store.
                        .AcCompanyID = AcCompanyID
                        .AcEInvoiceProjectMID = AcEInvoiceProjectMID
                        .AcEInvoiceStoreID = AcEInvoiceStoreID
                        ' The value is converted through its underlying number, so the trigger
                        ' method values here and in SmartEInvoiceTaskBase must stay aligned.
                        .MySyncTriggerMethod = CType(Me.MySyncTriggerMethod, SmartEInvoiceTaskBase.SyncTriggerMethodEnum)
                        ' The same progress bar, label and memo are handed to each project's task
                        ' manager in turn.
                        .lblProgress = Me.lblProgress
                        .pbarMaster = Me.pbarMaster
                        .mmProcessLog = Me.mmProcessLog
                        ' The shared log is passed in before the task and read back after it.
                        ' Entries build up across projects whether the task appends to this
                        ' builder or replaces it.
                        .SyncErrorLog = Me.SyncErrorLog
                        ' The same value is passed to every project run from this class.
                        .SyncBy = "PROCESS MANAGER"
                        ' Set last, just before the task call. This is the object built for the
                        ' current row only.
                        .MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

                        ' If this call returns, the project counts as done and the loop moves on,
                        ' whatever the task wrote to the log. Only an exception out of this call
                        ' stops the run.
                        .DoTask_EINVOICE_TIN_VALIDATION_SUPPLIER()

                        ' Read back so the next project, and the caller, carry on from whatever
                        ' log the task manager ended with.
                        Me.SyncErrorLog = .SyncErrorLog

                    End With
                    ' Skipped when the task throws. The variable goes out of scope at the end of
                    ' each iteration either way.
                    MySmartEInvoiceTaskManager = Nothing

                Catch ex As Exception
                    ' Of the five methods, only this one keeps ex.Message in the log line. The
                    ' original exception is also chained as the inner exception of the rethrow
                    ' below.
                    Dim ErrorMsg As String = "Failed to process EINVOICE_TIN_VALIDATION_SUPPLIER: " & ex.Message
                    ' On this path the read-back after the task call was skipped. The line
                    ' therefore goes to the builder Me.SyncErrorLog held before the call, and
                    ' entries the task manager put into a different builder are not picked up.
                    Me.SyncErrorLog.AppendLine(ErrorMsg)
                    ' Must be set before the Throw, because the outer Catch reads it to decide
                    ' whether to append a second line.
                    lTaskFailureLogged = True
                    ' Throwing here ends the For Each, so projects after the failing one are
                    ' skipped on this run. The outer Catch turns this into a False return, and the
                    ' record kept is the message just added to SyncErrorLog.
                    Throw New Exception(ErrorMsg, ex)
                End Try
            Next

            ' Reached only when every project's task returned without throwing.
            lRetVal = True

        Catch ex As Exception
            ' Every failure ends up here: opening the connection, the stored procedure call, a
            ' missing column, the EffectiveDate conversion, or a throw from a project's task. The
            ' caller sees only False, and SyncErrorLog gets a line here when the inner Catch did
            ' not already write one.
            If Not lTaskFailureLogged Then
                ' Example: the lookup runs past its 600-second limit and Fill throws. The flag is
                ' still False, so the log gains exactly one line, ending in the timeout message.
                Me.SyncErrorLog.AppendLine("Failed to process EINVOICE_TIN_VALIDATION_SUPPLIER: " & ex.Message)
            End If
            ' lRetVal is already False here, because the only True assignment is the last
            ' statement of the Try.
            lRetVal = False
        Finally
            ' Runs on success and on failure.
            cn.Close()
        End Try

        ' On every path that entered the Try, the connection is closed by this point. Callers see
        ' only True or False, and any reasons are in SyncErrorLog.
        Return lRetVal

    End Function

    ''' <summary>
    ''' Same flow as the supplier check, for customer tax IDs. The first project that fails stops
    ''' the rest and gives False. No projects gives True.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_CUSTOMER() As Boolean

        ' This method has no lTaskFailureLogged flag and its outer Catch writes nothing. The inner
        ' Catch is the only place it adds a line to SyncErrorLog.
        Dim lRetVal As Boolean = False

        Dim dtProjectBank As New DataTable
        ' As in the supplier method, this is built before the Try, so a bad connection string
        ' throws out to the caller instead of returning False.
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' If the open fails, the outer Catch returns False and nothing is added to
            ' SyncErrorLog.
            cn.Open()

            ' The same lookup as the supplier method, here returning the rows configured for the
            ' customer check.
            Dim SQL As String = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"

            Using da As New SqlClient.SqlDataAdapter(SQL, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' A lookup that runs past this limit ends in the outer Catch as a False return
                ' with no log line.
                da.SelectCommand.CommandTimeout = 600
                ' The filter is the enum member name "EINVOICE_TIN_VALIDATION_CUSTOMER". It must
                ' match the task ID stored in the database.
                da.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_TIN_VALIDATION_CUSTOMER.ToString)

                ' The connection was opened beforehand, so it stays open for the loop that
                ' follows.
                da.Fill(dtProjectBank)
            End Using

            ' Projects run in the order the procedure returns them. When a later project fails,
            ' nothing here undoes the work of earlier ones.
            For Each oProjectBankDR As DataRow In dtProjectBank.Rows

                ' A missing column throws ArgumentException here, outside the inner Try, so the
                ' run ends with False and no SyncErrorLog line.
                Dim AcEInvoiceProjectMID As String = oProjectBankDR("AcEInvoiceProjectMID").ToString
                Dim AcEInvoiceTaskMID As String = oProjectBankDR("AcEInvoiceTaskMID").ToString
                Dim AcCompanyID As String = oProjectBankDR("AcCompanyID").ToString
                ' A DBNull EffectiveDate throws here, outside the inner Try, and ends the run with
                ' no SyncErrorLog line.
                Dim EffectiveDate As Date = Convert.ToDateTime(oProjectBankDR("EffectiveDate"))
                Dim AcEInvoiceStoreID As String = oProjectBankDR("AcEInvoiceStoreID").ToString
                Dim ClientID As String = oProjectBankDR("ClientID").ToString
                Dim ClientSecret As String = oProjectBankDR("ClientSecret").ToString
                Dim ClientLoginOption As String = oProjectBankDR("ClientLoginOption").ToString
                Dim EInvoiceVersion As String = oProjectBankDR("EInvoiceVersion").ToString
                Dim APIBaseUrl As String = oProjectBankDR("APIBaseUrl").ToString
                Dim LoginAsTaxPayerSystemEndpoint As String = oProjectBankDR("LoginAsTaxPayerSystemEndpoint").ToString
                Dim LoginAsIntermediarySystemEndpoint As String = oProjectBankDR("LoginAsIntermediarySystemEndpoint").ToString
                Dim GetAllDocumentTypesEndpoint As String = oProjectBankDR("GetAllDocumentTypesEndpoint").ToString
                Dim GetDocumentTypeEndpoint As String = oProjectBankDR("GetDocumentTypeEndpoint").ToString
                Dim GetDocumentTypeVersionEndpoint As String = oProjectBankDR("GetDocumentTypeVersionEndpoint").ToString
                Dim GetNotificationsEndpoint As String = oProjectBankDR("GetNotificationsEndpoint").ToString
                Dim ValidateTaxpayerTINEndpoint As String = oProjectBankDR("ValidateTaxpayerTINEndpoint").ToString
                Dim SubmitDocumentsEndpoint As String = oProjectBankDR("SubmitDocumentsEndpoint").ToString
                Dim CancelDocumentEndpoint As String = oProjectBankDR("CancelDocumentEndpoint").ToString
                Dim RejectDocumentEndpoint As String = oProjectBankDR("RejectDocumentEndpoint").ToString
                Dim GetRecentDocumentsEndpoint As String = oProjectBankDR("GetRecentDocumentsEndpoint").ToString
                Dim GetSubmissionEndpoint As String = oProjectBankDR("GetSubmissionEndpoint").ToString
                Dim GetDocumentEndpoint As String = oProjectBankDR("GetDocumentEndpoint").ToString
                Dim GetDocumentDetailsEndpoint As String = oProjectBankDR("GetDocumentDetailsEndpoint").ToString
                Dim SearchDocumentsEndpoint As String = oProjectBankDR("SearchDocumentsEndpoint").ToString

                ' Fresh for each row, so each project's task sees only its own client and endpoint
                ' values.
                Dim MySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials
                With MySmartEInvoice_API_Credentials
                    .ClientID = ClientID
                    ' The stored text is passed unchanged, as in the supplier method.
                    .ClientSecret_Encrypted = ClientSecret
                    .ClientLoginOption = ClientLoginOption
                    .EInvoiceVersion = EInvoiceVersion
                    .APIBaseUrl = APIBaseUrl
                    .LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint
                    .LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint
                    .GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint
                    .GetDocumentTypeEndpoint = GetDocumentTypeEndpoint
                    .GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint
                    .GetNotificationsEndpoint = GetNotificationsEndpoint
                    .ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint
                    .SubmitDocumentsEndpoint = SubmitDocumentsEndpoint
                    .CancelDocumentEndpoint = CancelDocumentEndpoint
                    .RejectDocumentEndpoint = RejectDocumentEndpoint
                    .GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint
                    .GetSubmissionEndpoint = GetSubmissionEndpoint
                    .GetDocumentEndpoint = GetDocumentEndpoint
                    .GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint
                    .SearchDocumentsEndpoint = SearchDocumentsEndpoint
                End With

                ' Covers the same span as in the supplier method: manager setup and the task call
                ' only.
                Try

                    ' One manager per project, built from FAcDBConnection and not from cn.
                    Dim MySmartEInvoiceTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
                    With MySmartEInvoiceTaskManager

                        .AcCompanyID = AcCompanyID
                        .AcEInvoiceProjectMID = AcEInvoiceProjectMID
                        .AcEInvoiceStoreID = AcEInvoiceStoreID
                        ' Converted through the underlying number, so the two trigger-method enums
                        ' must stay aligned here too.
                        .MySyncTriggerMethod = CType(Me.MySyncTriggerMethod, SmartEInvoiceTaskBase.SyncTriggerMethodEnum)
                        .lblProgress = Me.lblProgress
                        .pbarMaster = Me.pbarMaster
                        .mmProcessLog = Me.mmProcessLog
                        ' The builder handed in here already holds whatever earlier projects in
                        ' this run logged.
                        .SyncErrorLog = Me.SyncErrorLog
                        ' Every project run from this class gets this same value.
                        .SyncBy = "PROCESS MANAGER"
                        .MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

                        ' A normal return counts as success for this project and moves the loop to
                        ' the next row.
                        .DoTask_EINVOICE_TIN_VALIDATION_CUSTOMER()

                        ' Carries the log forward to the next project and to the caller.
                        Me.SyncErrorLog = .SyncErrorLog

                    End With
                    ' Skipped when the task throws. The manager is not used again either way.
                    MySmartEInvoiceTaskManager = Nothing

                Catch ex As Exception
                    ' This message has no ex.Message, so the log shows only the task name and not
                    ' the cause.
                    Dim ErrorMsg As String = "Failed to process EINVOICE_TIN_VALIDATION_CUSTOMER"
                    ' Appended to the builder held before the task call, because the read-back was
                    ' skipped when the task threw.
                    Me.SyncErrorLog.AppendLine(ErrorMsg)
                    ' Stops the remaining projects. The outer Catch returns False.
                    Throw New Exception(ErrorMsg)
                End Try
            Next

            ' Reached only if every project's task returned without throwing.
            lRetVal = True

        Catch ex As Exception
            ' The exception is dropped here. The False result is all the caller gets, plus any
            ' line the inner Catch wrote.
            lRetVal = False
        Finally
            ' Closes the connection on every path once the Try has been entered.
            cn.Close()
        End Try

        ' False covers lookup, row-read and task failures alike.
        Return lRetVal

    End Function
    ''' <summary>
    ''' E-mails customer invoices for each active project set up for this task. The first failure
    ''' stops the remaining projects and gives False.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_INVOICE() As Boolean

        ' Same flow as the customer check: no flag, and only a failing task call adds a log line.
        Dim lRetVal As Boolean = False

        Dim dtProjectBank As New DataTable
        ' Created outside the Try, so a constructor exception skips both Catch blocks and the
        ' Finally.
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' If the open fails, the method returns False with nothing in SyncErrorLog.
            cn.Open()

            ' The task parameter below selects the rows configured for e-mailing customer
            ' invoices.
            Dim SQL As String = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"

            Using da As New SqlClient.SqlDataAdapter(SQL, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The same ten-minute limit as the other lookups. A timeout returns False without
                ' a log line.
                da.SelectCommand.CommandTimeout = 600
                ' The filter is the enum member name "EINVOICE_EMAIL_CUSTOMER_INVOICE".
                da.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_INVOICE.ToString)

                ' Adds one row per active project configured for this task.
                da.Fill(dtProjectBank)
            End Using

            ' An empty result skips the loop, and the method returns True without running any
            ' task.
            For Each oProjectBankDR As DataRow In dtProjectBank.Rows

                Dim AcEInvoiceProjectMID As String = oProjectBankDR("AcEInvoiceProjectMID").ToString
                Dim AcEInvoiceTaskMID As String = oProjectBankDR("AcEInvoiceTaskMID").ToString
                Dim AcCompanyID As String = oProjectBankDR("AcCompanyID").ToString
                ' A DBNull EffectiveDate throws here, outside the inner Try, and ends the run with
                ' no SyncErrorLog line.
                Dim EffectiveDate As Date = Convert.ToDateTime(oProjectBankDR("EffectiveDate"))
                ' The store ID is passed to the task manager as-is. A NULL column gives an empty
                ' string.
                Dim AcEInvoiceStoreID As String = oProjectBankDR("AcEInvoiceStoreID").ToString
                Dim ClientID As String = oProjectBankDR("ClientID").ToString
                Dim ClientSecret As String = oProjectBankDR("ClientSecret").ToString
                Dim ClientLoginOption As String = oProjectBankDR("ClientLoginOption").ToString
                Dim EInvoiceVersion As String = oProjectBankDR("EInvoiceVersion").ToString
                Dim APIBaseUrl As String = oProjectBankDR("APIBaseUrl").ToString
                Dim LoginAsTaxPayerSystemEndpoint As String = oProjectBankDR("LoginAsTaxPayerSystemEndpoint").ToString
                Dim LoginAsIntermediarySystemEndpoint As String = oProjectBankDR("LoginAsIntermediarySystemEndpoint").ToString
                Dim GetAllDocumentTypesEndpoint As String = oProjectBankDR("GetAllDocumentTypesEndpoint").ToString
                Dim GetDocumentTypeEndpoint As String = oProjectBankDR("GetDocumentTypeEndpoint").ToString
                Dim GetDocumentTypeVersionEndpoint As String = oProjectBankDR("GetDocumentTypeVersionEndpoint").ToString
                Dim GetNotificationsEndpoint As String = oProjectBankDR("GetNotificationsEndpoint").ToString
                Dim ValidateTaxpayerTINEndpoint As String = oProjectBankDR("ValidateTaxpayerTINEndpoint").ToString
                Dim SubmitDocumentsEndpoint As String = oProjectBankDR("SubmitDocumentsEndpoint").ToString
                Dim CancelDocumentEndpoint As String = oProjectBankDR("CancelDocumentEndpoint").ToString
                Dim RejectDocumentEndpoint As String = oProjectBankDR("RejectDocumentEndpoint").ToString
                Dim GetRecentDocumentsEndpoint As String = oProjectBankDR("GetRecentDocumentsEndpoint").ToString
                Dim GetSubmissionEndpoint As String = oProjectBankDR("GetSubmissionEndpoint").ToString
                Dim GetDocumentEndpoint As String = oProjectBankDR("GetDocumentEndpoint").ToString
                Dim GetDocumentDetailsEndpoint As String = oProjectBankDR("GetDocumentDetailsEndpoint").ToString
                Dim SearchDocumentsEndpoint As String = oProjectBankDR("SearchDocumentsEndpoint").ToString

                ' A new credentials object per row, filled from this row's columns only.
                Dim MySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials
                With MySmartEInvoice_API_Credentials
                    .ClientID = ClientID
                    .ClientSecret_Encrypted = ClientSecret
                    .ClientLoginOption = ClientLoginOption
                    .EInvoiceVersion = EInvoiceVersion
                    .APIBaseUrl = APIBaseUrl
                    .LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint
                    .LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint
                    .GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint
                    .GetDocumentTypeEndpoint = GetDocumentTypeEndpoint
                    .GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint
                    .GetNotificationsEndpoint = GetNotificationsEndpoint
                    .ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint
                    .SubmitDocumentsEndpoint = SubmitDocumentsEndpoint
                    .CancelDocumentEndpoint = CancelDocumentEndpoint
                    .RejectDocumentEndpoint = RejectDocumentEndpoint
                    .GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint
                    .GetSubmissionEndpoint = GetSubmissionEndpoint
                    .GetDocumentEndpoint = GetDocumentEndpoint
                    .GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint
                    .SearchDocumentsEndpoint = SearchDocumentsEndpoint
                End With

                ' As in the other methods, only the manager setup and the task call sit inside
                ' this Try.
                Try

                    ' A new manager for each project, built from FAcDBConnection.
                    Dim MySmartEInvoiceTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
                    With MySmartEInvoiceTaskManager

                        .AcCompanyID = AcCompanyID
                        .AcEInvoiceProjectMID = AcEInvoiceProjectMID
                        .AcEInvoiceStoreID = AcEInvoiceStoreID
                        ' Same cast through the underlying number as in the other task methods.
                        .MySyncTriggerMethod = CType(Me.MySyncTriggerMethod, SmartEInvoiceTaskBase.SyncTriggerMethodEnum)
                        .lblProgress = Me.lblProgress
                        .pbarMaster = Me.pbarMaster
                        .mmProcessLog = Me.mmProcessLog
                        ' Handed in before the call and read back only if the task returns
                        ' normally.
                        .SyncErrorLog = Me.SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"
                        .MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

                        ' Only an exception from this call stops the remaining projects. A normal
                        ' return moves on to the next row.
                        .DoTask_EINVOICE_EMAIL_CUSTOMER_INVOICE()

                        ' Carries the log forward to the next project and to the caller.
                        Me.SyncErrorLog = .SyncErrorLog

                    End With
                    ' Not reached when the task throws.
                    MySmartEInvoiceTaskManager = Nothing

                Catch ex As Exception
                    ' The message has no ex.Message, and the rethrow carries no inner exception,
                    ' so this method keeps no record of the cause.
                    Dim ErrorMsg As String = "Failed to process EINVOICE_EMAIL_CUSTOMER_INVOICE"
                    ' This line is the only SyncErrorLog entry this method writes for a failed
                    ' project.
                    Me.SyncErrorLog.AppendLine(ErrorMsg)
                    ' Stops the remaining projects. The outer Catch returns False.
                    Throw New Exception(ErrorMsg)
                End Try
            Next

            ' Set only after the last row's task has returned.
            lRetVal = True

        Catch ex As Exception
            ' Every failure, logged or not, becomes False here.
            lRetVal = False
        Finally
            ' Runs whether the loop finished or was cut short.
            cn.Close()
        End Try

        ' Projects before a failing one have already run their task when False comes back.
        Return lRetVal

    End Function
    ''' <summary>
    ''' E-mails customer credit notes for each active project set up for this task. The first
    ''' failure stops the remaining projects and gives False.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE() As Boolean

        ' Starts False, so only a loop that completes over all rows gives True.
        Dim lRetVal As Boolean = False

        ' A new table per call. Rows from the other task types never mix in.
        Dim dtProjectBank As New DataTable
        ' Built outside the Try, as in the other methods, so a constructor exception is not turned
        ' into False.
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' The connection stays open across every credit-note task call until the Finally
            ' closes it.
            cn.Open()

            ' Same procedure as the other methods. Only the task argument below changes.
            Dim SQL As String = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"

            Using da As New SqlClient.SqlDataAdapter(SQL, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' Allows up to 600 seconds for the lookup before it times out.
                da.SelectCommand.CommandTimeout = 600
                ' The filter is the enum member name "EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE".
                da.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE.ToString)

                ' No rows means the loop is skipped and the method returns True.
                da.Fill(dtProjectBank)
            End Using

            ' Each row is one project configured for this task. The first failing row ends the
            ' loop.
            For Each oProjectBankDR As DataRow In dtProjectBank.Rows

                Dim AcEInvoiceProjectMID As String = oProjectBankDR("AcEInvoiceProjectMID").ToString
                Dim AcEInvoiceTaskMID As String = oProjectBankDR("AcEInvoiceTaskMID").ToString
                ' The company ID goes to the task manager as a string, empty when the column is
                ' NULL.
                Dim AcCompanyID As String = oProjectBankDR("AcCompanyID").ToString
                ' A DBNull EffectiveDate throws here, outside the inner Try, and ends the run with
                ' no SyncErrorLog line.
                Dim EffectiveDate As Date = Convert.ToDateTime(oProjectBankDR("EffectiveDate"))
                Dim AcEInvoiceStoreID As String = oProjectBankDR("AcEInvoiceStoreID").ToString
                Dim ClientID As String = oProjectBankDR("ClientID").ToString
                ' Read as plain text and later set on ClientSecret_Encrypted, as in the other
                ' methods.
                Dim ClientSecret As String = oProjectBankDR("ClientSecret").ToString
                Dim ClientLoginOption As String = oProjectBankDR("ClientLoginOption").ToString
                Dim EInvoiceVersion As String = oProjectBankDR("EInvoiceVersion").ToString
                Dim APIBaseUrl As String = oProjectBankDR("APIBaseUrl").ToString
                Dim LoginAsTaxPayerSystemEndpoint As String = oProjectBankDR("LoginAsTaxPayerSystemEndpoint").ToString
                Dim LoginAsIntermediarySystemEndpoint As String = oProjectBankDR("LoginAsIntermediarySystemEndpoint").ToString
                Dim GetAllDocumentTypesEndpoint As String = oProjectBankDR("GetAllDocumentTypesEndpoint").ToString
                Dim GetDocumentTypeEndpoint As String = oProjectBankDR("GetDocumentTypeEndpoint").ToString
                Dim GetDocumentTypeVersionEndpoint As String = oProjectBankDR("GetDocumentTypeVersionEndpoint").ToString
                Dim GetNotificationsEndpoint As String = oProjectBankDR("GetNotificationsEndpoint").ToString
                Dim ValidateTaxpayerTINEndpoint As String = oProjectBankDR("ValidateTaxpayerTINEndpoint").ToString
                Dim SubmitDocumentsEndpoint As String = oProjectBankDR("SubmitDocumentsEndpoint").ToString
                Dim CancelDocumentEndpoint As String = oProjectBankDR("CancelDocumentEndpoint").ToString
                Dim RejectDocumentEndpoint As String = oProjectBankDR("RejectDocumentEndpoint").ToString
                Dim GetRecentDocumentsEndpoint As String = oProjectBankDR("GetRecentDocumentsEndpoint").ToString
                Dim GetSubmissionEndpoint As String = oProjectBankDR("GetSubmissionEndpoint").ToString
                Dim GetDocumentEndpoint As String = oProjectBankDR("GetDocumentEndpoint").ToString
                Dim GetDocumentDetailsEndpoint As String = oProjectBankDR("GetDocumentDetailsEndpoint").ToString
                Dim SearchDocumentsEndpoint As String = oProjectBankDR("SearchDocumentsEndpoint").ToString

                ' A fresh object per row, so endpoints from one project are never reused for the
                ' next.
                Dim MySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials
                With MySmartEInvoice_API_Credentials
                    .ClientID = ClientID
                    .ClientSecret_Encrypted = ClientSecret
                    .ClientLoginOption = ClientLoginOption
                    .EInvoiceVersion = EInvoiceVersion
                    .APIBaseUrl = APIBaseUrl
                    .LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint
                    .LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint
                    .GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint
                    .GetDocumentTypeEndpoint = GetDocumentTypeEndpoint
                    .GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint
                    .GetNotificationsEndpoint = GetNotificationsEndpoint
                    .ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint
                    .SubmitDocumentsEndpoint = SubmitDocumentsEndpoint
                    .CancelDocumentEndpoint = CancelDocumentEndpoint
                    .RejectDocumentEndpoint = RejectDocumentEndpoint
                    .GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint
                    .GetSubmissionEndpoint = GetSubmissionEndpoint
                    .GetDocumentEndpoint = GetDocumentEndpoint
                    .GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint
                    .SearchDocumentsEndpoint = SearchDocumentsEndpoint
                End With

                ' Failures before this point, such as column reads, bypass this Catch and leave no
                ' log line.
                Try

                    ' A new manager per row, built from FAcDBConnection and not from the open cn.
                    Dim MySmartEInvoiceTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
                    With MySmartEInvoiceTaskManager

                        .AcCompanyID = AcCompanyID
                        .AcEInvoiceProjectMID = AcEInvoiceProjectMID
                        .AcEInvoiceStoreID = AcEInvoiceStoreID
                        ' Same underlying-number conversion as in the supplier method.
                        .MySyncTriggerMethod = CType(Me.MySyncTriggerMethod, SmartEInvoiceTaskBase.SyncTriggerMethodEnum)
                        .lblProgress = Me.lblProgress
                        .pbarMaster = Me.pbarMaster
                        .mmProcessLog = Me.mmProcessLog
                        ' The log passed in already holds lines from earlier projects in this run.
                        .SyncErrorLog = Me.SyncErrorLog
                        ' Every project run from this class gets the same SyncBy value.
                        .SyncBy = "PROCESS MANAGER"
                        .MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

                        ' A throw from here is caught below, logged by task name only and
                        ' rethrown.
                        .DoTask_EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE()

                        ' Carries the log forward to the next project and to the caller.
                        Me.SyncErrorLog = .SyncErrorLog

                    End With
                    ' Skipped on exception. Nothing depends on it.
                    MySmartEInvoiceTaskManager = Nothing

                Catch ex As Exception
                    ' The log line carries the task name without the cause.
                    Dim ErrorMsg As String = "Failed to process EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE"
                    ' Written to the builder held before the call, because the read-back above is
                    ' skipped on a throw.
                    Me.SyncErrorLog.AppendLine(ErrorMsg)
                    ' Stops the remaining projects. The outer Catch returns False.
                    Throw New Exception(ErrorMsg)
                End Try
            Next

            ' Reached only when every project's task returned normally.
            lRetVal = True

        Catch ex As Exception
            ' The caught exception is discarded, so only the inner Catch's line, if any, records
            ' the failure.
            lRetVal = False
        Finally
            ' Closes the connection on success and on failure.
            cn.Close()
        End Try

        ' The caller has no way to tell from this value which project failed.
        Return lRetVal

    End Function

    ''' <summary>
    ''' E-mails customer debit notes for each active project set up for this task. The first failure
    ''' stops the remaining projects and gives False.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE() As Boolean

        ' Becomes True only after the loop finishes, so any thrown exception yields False.
        Dim lRetVal As Boolean = False

        ' Filled once per call, for the debit-note task only.
        Dim dtProjectBank As New DataTable
        ' As in the other methods, a bad connection string throws here, outside the Try, and
        ' reaches the caller as an exception.
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' An open failure lands in the outer Catch, which returns False and logs nothing.
            cn.Open()

            ' The same procedure for every task type. The argument below picks the debit-note
            ' rows.
            Dim SQL As String = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"

            Using da As New SqlClient.SqlDataAdapter(SQL, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' Same 600-second limit. A timeout returns False with no log line.
                da.SelectCommand.CommandTimeout = 600
                ' The filter is the enum member name "EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE".
                da.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE.ToString)

                ' Fill leaves the already-open connection open for the loop.
                da.Fill(dtProjectBank)
            End Using

            ' Rows are handled one at a time in returned order. A failing row stops those after
            ' it.
            For Each oProjectBankDR As DataRow In dtProjectBank.Rows

                Dim AcEInvoiceProjectMID As String = oProjectBankDR("AcEInvoiceProjectMID").ToString
                Dim AcEInvoiceTaskMID As String = oProjectBankDR("AcEInvoiceTaskMID").ToString
                ' Empty when the column is NULL. The value is passed on without any check.
                Dim AcCompanyID As String = oProjectBankDR("AcCompanyID").ToString
                ' A DBNull EffectiveDate throws here, outside the inner Try, and ends the run with
                ' no SyncErrorLog line.
                Dim EffectiveDate As Date = Convert.ToDateTime(oProjectBankDR("EffectiveDate"))
                ' The store ID is forwarded as-is to the task manager.
                Dim AcEInvoiceStoreID As String = oProjectBankDR("AcEInvoiceStoreID").ToString
                Dim ClientID As String = oProjectBankDR("ClientID").ToString
                Dim ClientSecret As String = oProjectBankDR("ClientSecret").ToString
                Dim ClientLoginOption As String = oProjectBankDR("ClientLoginOption").ToString
                Dim EInvoiceVersion As String = oProjectBankDR("EInvoiceVersion").ToString
                Dim APIBaseUrl As String = oProjectBankDR("APIBaseUrl").ToString
                Dim LoginAsTaxPayerSystemEndpoint As String = oProjectBankDR("LoginAsTaxPayerSystemEndpoint").ToString
                Dim LoginAsIntermediarySystemEndpoint As String = oProjectBankDR("LoginAsIntermediarySystemEndpoint").ToString
                Dim GetAllDocumentTypesEndpoint As String = oProjectBankDR("GetAllDocumentTypesEndpoint").ToString
                Dim GetDocumentTypeEndpoint As String = oProjectBankDR("GetDocumentTypeEndpoint").ToString
                Dim GetDocumentTypeVersionEndpoint As String = oProjectBankDR("GetDocumentTypeVersionEndpoint").ToString
                Dim GetNotificationsEndpoint As String = oProjectBankDR("GetNotificationsEndpoint").ToString
                Dim ValidateTaxpayerTINEndpoint As String = oProjectBankDR("ValidateTaxpayerTINEndpoint").ToString
                Dim SubmitDocumentsEndpoint As String = oProjectBankDR("SubmitDocumentsEndpoint").ToString
                Dim CancelDocumentEndpoint As String = oProjectBankDR("CancelDocumentEndpoint").ToString
                Dim RejectDocumentEndpoint As String = oProjectBankDR("RejectDocumentEndpoint").ToString
                Dim GetRecentDocumentsEndpoint As String = oProjectBankDR("GetRecentDocumentsEndpoint").ToString
                Dim GetSubmissionEndpoint As String = oProjectBankDR("GetSubmissionEndpoint").ToString
                Dim GetDocumentEndpoint As String = oProjectBankDR("GetDocumentEndpoint").ToString
                Dim GetDocumentDetailsEndpoint As String = oProjectBankDR("GetDocumentDetailsEndpoint").ToString
                Dim SearchDocumentsEndpoint As String = oProjectBankDR("SearchDocumentsEndpoint").ToString

                ' Built per row from this row's values only.
                Dim MySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials
                With MySmartEInvoice_API_Credentials
                    .ClientID = ClientID
                    .ClientSecret_Encrypted = ClientSecret
                    .ClientLoginOption = ClientLoginOption
                    .EInvoiceVersion = EInvoiceVersion
                    .APIBaseUrl = APIBaseUrl
                    .LoginAsTaxPayerSystemEndpoint = LoginAsTaxPayerSystemEndpoint
                    .LoginAsIntermediarySystemEndpoint = LoginAsIntermediarySystemEndpoint
                    .GetAllDocumentTypesEndpoint = GetAllDocumentTypesEndpoint
                    .GetDocumentTypeEndpoint = GetDocumentTypeEndpoint
                    .GetDocumentTypeVersionEndpoint = GetDocumentTypeVersionEndpoint
                    .GetNotificationsEndpoint = GetNotificationsEndpoint
                    .ValidateTaxpayerTINEndpoint = ValidateTaxpayerTINEndpoint
                    .SubmitDocumentsEndpoint = SubmitDocumentsEndpoint
                    .CancelDocumentEndpoint = CancelDocumentEndpoint
                    .RejectDocumentEndpoint = RejectDocumentEndpoint
                    .GetRecentDocumentsEndpoint = GetRecentDocumentsEndpoint
                    .GetSubmissionEndpoint = GetSubmissionEndpoint
                    .GetDocumentEndpoint = GetDocumentEndpoint
                    .GetDocumentDetailsEndpoint = GetDocumentDetailsEndpoint
                    .SearchDocumentsEndpoint = SearchDocumentsEndpoint
                End With

                ' Guards only the manager setup and the task call.
                Try

                    ' A new manager for each project, built from FAcDBConnection.
                    Dim MySmartEInvoiceTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
                    With MySmartEInvoiceTaskManager

                        .AcCompanyID = AcCompanyID
                        .AcEInvoiceProjectMID = AcEInvoiceProjectMID
                        .AcEInvoiceStoreID = AcEInvoiceStoreID
                        ' Same conversion through the underlying number as in the other methods.
                        .MySyncTriggerMethod = CType(Me.MySyncTriggerMethod, SmartEInvoiceTaskBase.SyncTriggerMethodEnum)
                        .lblProgress = Me.lblProgress
                        .pbarMaster = Me.pbarMaster
                        .mmProcessLog = Me.mmProcessLog
                        ' The builder passed in carries lines from earlier projects and is read
                        ' back after a normal return.
                        .SyncErrorLog = Me.SyncErrorLog
                        ' The same value for every project this class runs.
                        .SyncBy = "PROCESS MANAGER"
                        .MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

                        ' A normal return counts as success, and the loop continues to the next
                        ' row.
                        .DoTask_EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE()

                        ' Carries the log forward to the next project and to the caller.
                        Me.SyncErrorLog = .SyncErrorLog

                    End With
                    ' Not reached when the task throws.
                    MySmartEInvoiceTaskManager = Nothing

                Catch ex As Exception
                    ' Only the task name is logged. The exception's message is not included.
                    Dim ErrorMsg As String = "Failed to process EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE"
                    ' Goes to the builder held before the task call, because the read-back was
                    ' skipped.
                    Me.SyncErrorLog.AppendLine(ErrorMsg)
                    ' Stops the remaining projects. The outer Catch returns False.
                    Throw New Exception(ErrorMsg)
                End Try
            Next

            ' Reached only when every row's task returned without throwing.
            lRetVal = True

        Catch ex As Exception
            ' The exception is dropped. The caller gets False and nothing else.
            lRetVal = False
        Finally
            ' Runs on every path once the Try has been entered.
            cn.Close()
        End Try

        ' True also covers the case where no project was configured for this task.
        Return lRetVal

    End Function

End Class

' Runs six scheduled integration jobs: two stock syncs through ALROVIKTaskManager and four
' e-invoice jobs through SmartEInvoiceTaskManager. Each method asks a stored procedure which
' projects have its task active, reads the rows into a DataTable, and runs the task once per row.
' Every run uses a new task manager that gets the row's company and project IDs plus this class's
' trigger method, progress label, progress bar, log memo and SyncErrorLog; SyncErrorLog is read
' back after each run. The e-invoice methods also build a SmartEInvoice_API_Credentials object
' from each row's client and endpoint columns. The first failing row ends the loop and the method
' returns False, so rows after it are not run.
Imports System.Drawing.Text
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraEditors
Imports SmartEInvoiceRestClient
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports CsvHelper
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Partial Public Class SmartSyncManager


#Region "ALROVIK_STOCK_BALANCE_INTEGRATION"

    ''' <summary>
    ''' Returns True only when every row from the stored procedure has had DoTask_SYNC_STOCK_BALANCE
    ''' complete without throwing. An empty result also counts as success. Unlike the other methods
    ''' in this file, its outer Catch also writes the caught message to SyncErrorLog.
    ''' </summary>
    Public Function DoProcess_ALROVIK_STOCK_BALANCE_INTEGRATION() As Boolean
        DoProcess_ALROVIK_STOCK_BALANCE_INTEGRATION = False
        Dim dt As New DataTable
        ' The connection is built outside the Try. A connection string that SqlConnection cannot
        ' parse throws here and reaches the caller as an exception, not as a False result.
        Dim SQLcnx As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' If Open fails, the outer Catch returns False and the Finally still calls Close.
            ' Closing a SqlConnection that never opened does nothing.
            SQLcnx.Open()
            Dim sSQL As String
            ' Both stock methods call the same stored procedure. They differ only in the task name
            ' they pass, which decides which project rows come back.
            sSQL = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, SQLcnx)
                sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout is in seconds, so the query may run for ten minutes. A slower call
                ' raises a timeout exception, which the outer Catch turns into a False result.
                sqlDA.SelectCommand.CommandTimeout = 600
                ' The enum member's name is sent as the parameter text. Renaming
                ' ALROVIK_STOCK_BALANCE_INTEGRATION changes the value the stored procedure is
                ' called with.
                sqlDA.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_STOCK_BALANCE_INTEGRATION.ToString)
                ' Fill leaves an already-open connection open. This connection therefore stays
                ' open while every row's task runs and is closed only in the Finally, although the
                ' tasks are given FAcDBConnection rather than SQLcnx.
                sqlDA.Fill(dt)
            End Using

            ' Each row is one project with the task active. The rows run one after another on this
            ' thread, and each task finishes before the next row starts.
            For Each row As DataRow In dt.Rows
                Dim AcALROVIKProjectMID As String
                ' ToString on a DBNull value gives an empty string, so a null ID is passed on as
                ' "" instead of failing. A column name missing from the result set throws, and the
                ' outer Catch ends the run.
                AcALROVIKProjectMID = row("AcALROVIKProjectMID").ToString
                Dim AcALROVIKTaskMID As String
                AcALROVIKTaskMID = row("AcALROVIKTaskMID").ToString
                Dim AcCompanyID As String
                AcCompanyID = row("AcCompanyID").ToString


                Try
                    ' A new manager for each row means properties set for one project are not left
                    ' on the object used for the next one.
                    Dim Track As New ALROVIKTaskManager(FAcDBConnection)
                    ' Every property is assigned before DoTask_SYNC_STOCK_BALANCE is called,
                    ' because the task receives its inputs only through these properties. The UI
                    ' controls and the error log are the same objects this manager holds, so every
                    ' row reports to one place.
                    Track.AcCompanyID = AcCompanyID
                    Track.AcALROVIKProjectMID = AcALROVIKProjectMID
                    Track.MySyncTriggerMethod = MySyncTriggerMethod
                    Track.lblProgress = lblProgress
                    Track.pbarMaster = pbarMaster
                    Track.mmProcessLog = mmProcessLog
                    Track.SyncErrorLog = SyncErrorLog
                    ' Every run started from this file is labelled with this fixed text, whatever
                    ' started the surrounding sync.
                    Track.SyncBy = "PROCESS MANAGER"
                    Track.DoTask_SYNC_STOCK_BALANCE()
                    ' SyncErrorLog is copied back only when the task returns normally. If the task
                    ' throws, this line is skipped and the field keeps the reference it had before
                    ' the call.
                    SyncErrorLog = Track.SyncErrorLog
                    Track = Nothing
                Catch ex As Exception
                    ' The caught exception is not attached to the new one. Only this fixed text is
                    ' logged and passed on, and it does not say which project failed.
                    Dim sError As String
                    sError = "Failed to upload to ALROVIK"
                    SyncErrorLog.AppendLine(sError)
                    ' Throwing leaves the For Each. For example, with three rows where the second
                    ' task fails, row one runs, row two logs this text, row three never starts,
                    ' and the method returns False.
                    Throw New Exception(sError)
                End Try
            Next

            ' Reached only after every row's task has returned normally, or at once when the
            ' procedure returned no rows.
            Return True
        Catch ex As Exception
            ' When the failure came from the inner Catch, ex.Message is the same fixed text, so it
            ' appears in SyncErrorLog twice. A query or Open failure adds the SqlClient message
            ' instead.
            SyncErrorLog.AppendLine(ex.Message)
            Return False
        Finally
            ' This runs after both Return statements, so the connection is closed on success and
            ' on failure alike.
            SQLcnx.Close()
        End Try
    End Function


#End Region

#Region "ALROVIK_STOCK_MOVEMENT_INTEGRATION"

    ''' <summary>
    ''' Has the same shape as the balance method but calls DoTask_SYNC_STOCK_MOVEMENT for each
    ''' project. Its outer Catch does not log, so a failed Open or query returns False and leaves
    ''' nothing in SyncErrorLog.
    ''' </summary>
    Public Function DoProcess_ALROVIK_STOCK_MOVEMENT_INTEGRATION() As Boolean
        DoProcess_ALROVIK_STOCK_MOVEMENT_INTEGRATION = False
        Dim dt As New DataTable
        Dim SQLcnx As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            SQLcnx.Open()
            Dim sSQL As String
            ' This is the same procedure the balance method calls. Passing the movement task's
            ' name selects the projects where that task is active.
            sSQL = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, SQLcnx)
                sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                sqlDA.SelectCommand.CommandTimeout = 600
                ' The task name comes from the enum member's text, as in the balance method.
                sqlDA.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_STOCK_MOVEMENT_INTEGRATION.ToString)
                sqlDA.Fill(dt)
            End Using

            ' With no rows the loop is skipped and True is returned without any movement task
            ' running.
            For Each row As DataRow In dt.Rows
                Dim AcALROVIKProjectMID As String
                AcALROVIKProjectMID = row("AcALROVIKProjectMID").ToString
                Dim AcALROVIKTaskMID As String
                AcALROVIKTaskMID = row("AcALROVIKTaskMID").ToString
                Dim AcCompanyID As String
                AcCompanyID = row("AcCompanyID").ToString


                Try
                    ' Each row gets its own manager, built from the shared FAcDBConnection object
                    ' rather than the SQLcnx opened above.
                    Dim Track As New ALROVIKTaskManager(FAcDBConnection)
                    Track.AcCompanyID = AcCompanyID
                    Track.AcALROVIKProjectMID = AcALROVIKProjectMID
                    Track.MySyncTriggerMethod = MySyncTriggerMethod
                    Track.lblProgress = lblProgress
                    Track.pbarMaster = pbarMaster
                    Track.mmProcessLog = mmProcessLog
                    Track.SyncErrorLog = SyncErrorLog
                    ' The fixed label matches the one used by the balance method.
                    Track.SyncBy = "PROCESS MANAGER"
                    ' Any exception from the movement task is caught just below and replaced, so
                    ' its own message is lost.
                    Track.DoTask_SYNC_STOCK_MOVEMENT()
                    ' The reference from the manager replaces this class's SyncErrorLog, so later
                    ' rows and callers use whatever object the task left there.
                    SyncErrorLog = Track.SyncErrorLog
                    Track = Nothing
                Catch ex As Exception
                    Dim sError As String
                    sError = "Failed to upload to ALROVIK"
                    SyncErrorLog.AppendLine(sError)
                    ' Throwing here abandons the remaining rows. The outer Catch then returns
                    ' False without adding anything more to the log.
                    Throw New Exception(sError)
                End Try
            Next

            ' True means the procedure's whole result set was processed.
            Return True
        Catch ex As Exception
            ' This catches both failures before the loop and the rethrown per-row failure. Only
            ' the per-row case has left a line in SyncErrorLog.
            Return False
        Finally
            ' Closes the connection opened for the query, after all rows have been handled or the
            ' run has stopped.
            SQLcnx.Close()
        End Try
    End Function


#End Region

#Region "SmartEInvoice_EINVOICE_DOCUMENTS_SUBMIT"

    ''' <summary>
    ''' Submits e-invoice documents for each project and store the procedure returns. Each row's
    ''' task gets its own credentials object built from that row. The method returns True only if
    ''' every row's DoTask_EINVOICE_DOCUMENTS_SUBMIT completes.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_DOCUMENTS_SUBMIT() As Boolean
        DoProcess_SmartEInvoice_EINVOICE_DOCUMENTS_SUBMIT = False
        Dim dt As New DataTable
        Dim SQLcnx As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            SQLcnx.Open()
            Dim sSQL As String
            ' The e-invoice methods call a different procedure from the stock ones, and its
            ' parameter is AcEInvoiceTaskMID.
            sSQL = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, SQLcnx)
                sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                sqlDA.SelectCommand.CommandTimeout = 600
                ' The SmartEInvoiceTaskEnum member's text is sent as the parameter, so that text
                ' must match what the procedure expects.
                sqlDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_DOCUMENTS_SUBMIT.ToString)
                sqlDA.Fill(dt)
            End Using

            ' Each row carries IDs, an effective date, a store ID, client settings and a full set
            ' of API endpoint columns. All of them must exist in the result set or the run ends.
            For Each row As DataRow In dt.Rows
                Dim AcEInvoiceProjectMID As String
                AcEInvoiceProjectMID = row("AcEInvoiceProjectMID").ToString
                Dim AcEInvoiceTaskMID As String
                AcEInvoiceTaskMID = row("AcEInvoiceTaskMID").ToString
                Dim AcCompanyID As String
                AcCompanyID = row("AcCompanyID").ToString
                Dim EffectiveDate As Date
                ' Convert.ToDateTime throws on a DBNull value. This happens outside the inner Try,
                ' so a null EffectiveDate ends the run through the outer Catch with False and no
                ' log entry.
                EffectiveDate = Convert.ToDateTime(row("EffectiveDate"))

                Dim AcEInvoiceStoreID As String
                ' The store ID is passed to the task alongside the company and project IDs.
                AcEInvoiceStoreID = row("AcEInvoiceStoreID").ToString

                Dim ClientID As String
                ClientID = row("ClientID").ToString
                Dim ClientSecret As String
                ' The column value is stored unchanged in ClientSecret_Encrypted. No conversion
                ' happens in this method.
                ClientSecret = row("ClientSecret").ToString
                Dim ClientLoginOption As String
                ClientLoginOption = row("ClientLoginOption").ToString
                Dim EInvoiceVersion As String
                EInvoiceVersion = row("EInvoiceVersion").ToString
                Dim APIBaseUrl As String
                ' A null endpoint column becomes an empty string through ToString. It reaches the
                ' credentials object as "" rather than stopping the run.
                APIBaseUrl = row("APIBaseUrl").ToString
                Dim LoginAsTaxPayerSystemEndpoint As String
                LoginAsTaxPayerSystemEndpoint = row("LoginAsTaxPayerSystemEndpoint").ToString
                Dim LoginAsIntermediarySystemEndpoint As String
                LoginAsIntermediarySystemEndpoint = row("LoginAsIntermediarySystemEndpoint").ToString
                Dim GetAllDocumentTypesEndpoint As String
                GetAllDocumentTypesEndpoint = row("GetAllDocumentTypesEndpoint").ToString
                Dim GetDocumentTypeEndpoint As String
                GetDocumentTypeEndpoint = row("GetDocumentTypeEndpoint").ToString
                Dim GetDocumentTypeVersionEndpoint As String
                GetDocumentTypeVersionEndpoint = row("GetDocumentTypeVersionEndpoint").ToString
                Dim GetNotificationsEndpoint As String
                GetNotificationsEndpoint = row("GetNotificationsEndpoint").ToString
                Dim ValidateTaxpayerTINEndpoint As String
                ValidateTaxpayerTINEndpoint = row("ValidateTaxpayerTINEndpoint").ToString
                Dim SubmitDocumentsEndpoint As String
                SubmitDocumentsEndpoint = row("SubmitDocumentsEndpoint").ToString
                Dim CancelDocumentEndpoint As String
                CancelDocumentEndpoint = row("CancelDocumentEndpoint").ToString
                Dim RejectDocumentEndpoint As String
                RejectDocumentEndpoint = row("RejectDocumentEndpoint").ToString
                Dim GetRecentDocumentsEndpoint As String
                GetRecentDocumentsEndpoint = row("GetRecentDocumentsEndpoint").ToString
                Dim GetSubmissionEndpoint As String
                GetSubmissionEndpoint = row("GetSubmissionEndpoint").ToString
                Dim GetDocumentEndpoint As String
                GetDocumentEndpoint = row("GetDocumentEndpoint").ToString
                Dim GetDocumentDetailsEndpoint As String
                GetDocumentDetailsEndpoint = row("GetDocumentDetailsEndpoint").ToString
                Dim SearchDocumentsEndpoint As String
                SearchDocumentsEndpoint = row("SearchDocumentsEndpoint").ToString

                ' Every column read above is copied into this object, and each row gets a new one.
                ' Projects with different base URLs or endpoints therefore keep their own
                ' settings.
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

                Try
                    ' The task manager for each row gets the same shared objects as the stock
                    ' methods, plus the e-invoice store ID and credentials.
                    Dim Track As New SmartEInvoiceTaskManager(FAcDBConnection)
                    Track.AcCompanyID = AcCompanyID
                    Track.AcEInvoiceProjectMID = AcEInvoiceProjectMID
                    Track.AcEInvoiceStoreID = AcEInvoiceStoreID
                    Track.MySyncTriggerMethod = MySyncTriggerMethod
                    Track.lblProgress = lblProgress
                    Track.pbarMaster = pbarMaster
                    Track.mmProcessLog = mmProcessLog
                    Track.SyncErrorLog = SyncErrorLog
                    Track.SyncBy = "PROCESS MANAGER"

                    ' The credentials are attached after the shared objects and before the task
                    ' call, so the task always sees the current row's settings.
                    Track.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

                    ' If this call throws, the error log is not copied back and the loop ends.
                    Track.DoTask_EINVOICE_DOCUMENTS_SUBMIT()
                    SyncErrorLog = Track.SyncErrorLog
                    Track = Nothing
                Catch ex As Exception
                    Dim sError As String
                    ' The task name in this text is the only clue to which job failed. The project
                    ' and store are not included.
                    sError = "Failed to process EINVOICE_DOCUMENTS_SUBMIT"
                    SyncErrorLog.AppendLine(sError)
                    ' The new exception carries only the fixed text. The outer Catch returns False
                    ' and skips any rows left.
                    Throw New Exception(sError)
                End Try
            Next

            ' Reached after all rows have been submitted, or at once when there are none.
            Return True
        Catch ex As Exception
            ' Nothing is logged here. A query failure or a bad EffectiveDate therefore returns
            ' False silently, while a task failure leaves the fixed line added above.
            Return False
        Finally
            ' Runs after either Return, closing the connection used for the procedure call.
            SQLcnx.Close()
        End Try
    End Function


#End Region

#Region "SmartEInvoice_EINVOICE_DOCUMENTS_GET_SUBMISSION"

    ''' <summary>
    ''' Runs DoTask_EINVOICE_DOCUMENTS_GET_SUBMISSION for each active project. It reads the same
    ''' columns and builds the same credentials as the submit method; only the task name passed to
    ''' the procedure and the task called differ.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_DOCUMENTS_GET_SUBMISSION() As Boolean
        DoProcess_SmartEInvoice_EINVOICE_DOCUMENTS_GET_SUBMISSION = False
        Dim dt As New DataTable
        Dim SQLcnx As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            SQLcnx.Open()
            Dim sSQL As String
            ' The e-invoice procedure is shared by all four e-invoice methods. Here it is filtered
            ' by the get-submission task name.
            sSQL = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, SQLcnx)
                sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                sqlDA.SelectCommand.CommandTimeout = 600
                ' A change to this enum member's text changes which projects the procedure
                ' returns.
                sqlDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_DOCUMENTS_GET_SUBMISSION.ToString)
                sqlDA.Fill(dt)
            End Using

            ' Rows run in the order the procedure returns them. A failure on any row stops the
            ' rows after it.
            For Each row As DataRow In dt.Rows
                Dim AcEInvoiceProjectMID As String
                AcEInvoiceProjectMID = row("AcEInvoiceProjectMID").ToString
                Dim AcEInvoiceTaskMID As String
                AcEInvoiceTaskMID = row("AcEInvoiceTaskMID").ToString
                Dim AcCompanyID As String
                AcCompanyID = row("AcCompanyID").ToString
                Dim EffectiveDate As Date
                ' A null EffectiveDate throws before the task is built and ends the run with
                ' False, even for rows that come later.
                EffectiveDate = Convert.ToDateTime(row("EffectiveDate"))

                Dim AcEInvoiceStoreID As String
                AcEInvoiceStoreID = row("AcEInvoiceStoreID").ToString

                Dim ClientID As String
                ClientID = row("ClientID").ToString
                Dim ClientSecret As String
                ' As in the submit method, the secret column is copied as it stands into
                ' ClientSecret_Encrypted.
                ClientSecret = row("ClientSecret").ToString
                Dim ClientLoginOption As String
                ClientLoginOption = row("ClientLoginOption").ToString
                Dim EInvoiceVersion As String
                EInvoiceVersion = row("EInvoiceVersion").ToString
                Dim APIBaseUrl As String
                APIBaseUrl = row("APIBaseUrl").ToString
                Dim LoginAsTaxPayerSystemEndpoint As String
                LoginAsTaxPayerSystemEndpoint = row("LoginAsTaxPayerSystemEndpoint").ToString
                Dim LoginAsIntermediarySystemEndpoint As String
                LoginAsIntermediarySystemEndpoint = row("LoginAsIntermediarySystemEndpoint").ToString
                Dim GetAllDocumentTypesEndpoint As String
                GetAllDocumentTypesEndpoint = row("GetAllDocumentTypesEndpoint").ToString
                Dim GetDocumentTypeEndpoint As String
                GetDocumentTypeEndpoint = row("GetDocumentTypeEndpoint").ToString
                Dim GetDocumentTypeVersionEndpoint As String
                GetDocumentTypeVersionEndpoint = row("GetDocumentTypeVersionEndpoint").ToString
                Dim GetNotificationsEndpoint As String
                GetNotificationsEndpoint = row("GetNotificationsEndpoint").ToString
                Dim ValidateTaxpayerTINEndpoint As String
                ValidateTaxpayerTINEndpoint = row("ValidateTaxpayerTINEndpoint").ToString
                Dim SubmitDocumentsEndpoint As String
                SubmitDocumentsEndpoint = row("SubmitDocumentsEndpoint").ToString
                Dim CancelDocumentEndpoint As String
                CancelDocumentEndpoint = row("CancelDocumentEndpoint").ToString
                Dim RejectDocumentEndpoint As String
                RejectDocumentEndpoint = row("RejectDocumentEndpoint").ToString
                Dim GetRecentDocumentsEndpoint As String
                GetRecentDocumentsEndpoint = row("GetRecentDocumentsEndpoint").ToString
                Dim GetSubmissionEndpoint As String
                GetSubmissionEndpoint = row("GetSubmissionEndpoint").ToString
                Dim GetDocumentEndpoint As String
                GetDocumentEndpoint = row("GetDocumentEndpoint").ToString
                Dim GetDocumentDetailsEndpoint As String
                GetDocumentDetailsEndpoint = row("GetDocumentDetailsEndpoint").ToString
                Dim SearchDocumentsEndpoint As String
                SearchDocumentsEndpoint = row("SearchDocumentsEndpoint").ToString

                ' A new credentials object is built for each row, so no endpoint value from an
                ' earlier project can reach this row's task.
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

                Try
                    ' A fresh manager per row keeps each project's company, project and store IDs
                    ' apart.
                    Dim Track As New SmartEInvoiceTaskManager(FAcDBConnection)
                    Track.AcCompanyID = AcCompanyID
                    Track.AcEInvoiceProjectMID = AcEInvoiceProjectMID
                    Track.AcEInvoiceStoreID = AcEInvoiceStoreID
                    Track.MySyncTriggerMethod = MySyncTriggerMethod
                    Track.lblProgress = lblProgress
                    Track.pbarMaster = pbarMaster
                    Track.mmProcessLog = mmProcessLog
                    Track.SyncErrorLog = SyncErrorLog
                    Track.SyncBy = "PROCESS MANAGER"

                    ' The credentials must be assigned before the call below, which is the only
                    ' place in this method that runs the task.
                    Track.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

                    ' This is the only line that differs from the submit method's loop body, apart
                    ' from the error text.
                    Track.DoTask_EINVOICE_DOCUMENTS_GET_SUBMISSION()
                    ' On a normal return the manager's SyncErrorLog becomes this class's log for
                    ' the next row.
                    SyncErrorLog = Track.SyncErrorLog
                    Track = Nothing
                Catch ex As Exception
                    Dim sError As String
                    ' This fixed message names the task, so a failure here can be told apart from
                    ' the submit method's failures in SyncErrorLog.
                    sError = "Failed to process EINVOICE_DOCUMENTS_GET_SUBMISSION"
                    SyncErrorLog.AppendLine(sError)
                    ' Rethrowing sends control to the outer Catch. Rows after this one are not
                    ' processed in this run.
                    Throw New Exception(sError)
                End Try
            Next

            ' True means every row's submission lookup returned normally.
            Return True
        Catch ex As Exception
            ' Returns False without logging. Only task failures have already written their fixed
            ' line.
            Return False
        Finally
            ' The connection is closed whether the method returns True or False.
            SQLcnx.Close()
        End Try
    End Function


#End Region

#Region "SmartEInvoice_EINVOICE_TIN_VALIDATION_COMPANY"

    ''' <summary>
    ''' Runs DoTask_EINVOICE_TIN_VALIDATION_COMPANY for each active project. It uses the same column
    ''' reading, credentials building and stop-on-first-failure handling as the other e-invoice
    ''' methods.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_COMPANY() As Boolean
        DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_COMPANY = False
        Dim dt As New DataTable
        Dim SQLcnx As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            SQLcnx.Open()
            Dim sSQL As String
            sSQL = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, SQLcnx)
                sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                sqlDA.SelectCommand.CommandTimeout = 600
                ' The company TIN validation task name selects which project rows the shared
                ' procedure returns.
                sqlDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_TIN_VALIDATION_COMPANY.ToString)
                sqlDA.Fill(dt)
            End Using

            ' With no matching rows nothing is validated and True is returned.
            For Each row As DataRow In dt.Rows
                Dim AcEInvoiceProjectMID As String
                AcEInvoiceProjectMID = row("AcEInvoiceProjectMID").ToString
                Dim AcEInvoiceTaskMID As String
                AcEInvoiceTaskMID = row("AcEInvoiceTaskMID").ToString
                Dim AcCompanyID As String
                AcCompanyID = row("AcCompanyID").ToString
                Dim EffectiveDate As Date
                ' The date is converted before the task is built, so a null value stops the whole
                ' run without touching the task.
                EffectiveDate = Convert.ToDateTime(row("EffectiveDate"))

                Dim AcEInvoiceStoreID As String
                AcEInvoiceStoreID = row("AcEInvoiceStoreID").ToString

                Dim ClientID As String
                ClientID = row("ClientID").ToString
                Dim ClientSecret As String
                ' A null secret becomes "" through ToString and is stored as it stands.
                ClientSecret = row("ClientSecret").ToString
                Dim ClientLoginOption As String
                ClientLoginOption = row("ClientLoginOption").ToString
                Dim EInvoiceVersion As String
                EInvoiceVersion = row("EInvoiceVersion").ToString
                Dim APIBaseUrl As String
                APIBaseUrl = row("APIBaseUrl").ToString
                Dim LoginAsTaxPayerSystemEndpoint As String
                LoginAsTaxPayerSystemEndpoint = row("LoginAsTaxPayerSystemEndpoint").ToString
                Dim LoginAsIntermediarySystemEndpoint As String
                LoginAsIntermediarySystemEndpoint = row("LoginAsIntermediarySystemEndpoint").ToString
                Dim GetAllDocumentTypesEndpoint As String
                GetAllDocumentTypesEndpoint = row("GetAllDocumentTypesEndpoint").ToString
                Dim GetDocumentTypeEndpoint As String
                GetDocumentTypeEndpoint = row("GetDocumentTypeEndpoint").ToString
                Dim GetDocumentTypeVersionEndpoint As String
                GetDocumentTypeVersionEndpoint = row("GetDocumentTypeVersionEndpoint").ToString
                Dim GetNotificationsEndpoint As String
                GetNotificationsEndpoint = row("GetNotificationsEndpoint").ToString
                Dim ValidateTaxpayerTINEndpoint As String
                ValidateTaxpayerTINEndpoint = row("ValidateTaxpayerTINEndpoint").ToString
                Dim SubmitDocumentsEndpoint As String
                SubmitDocumentsEndpoint = row("SubmitDocumentsEndpoint").ToString
                Dim CancelDocumentEndpoint As String
                CancelDocumentEndpoint = row("CancelDocumentEndpoint").ToString
                Dim RejectDocumentEndpoint As String
                RejectDocumentEndpoint = row("RejectDocumentEndpoint").ToString
                Dim GetRecentDocumentsEndpoint As String
                GetRecentDocumentsEndpoint = row("GetRecentDocumentsEndpoint").ToString
                Dim GetSubmissionEndpoint As String
                GetSubmissionEndpoint = row("GetSubmissionEndpoint").ToString
                Dim GetDocumentEndpoint As String
                GetDocumentEndpoint = row("GetDocumentEndpoint").ToString
                Dim GetDocumentDetailsEndpoint As String
                GetDocumentDetailsEndpoint = row("GetDocumentDetailsEndpoint").ToString
                Dim SearchDocumentsEndpoint As String
                SearchDocumentsEndpoint = row("SearchDocumentsEndpoint").ToString

                ' The credentials object carries every endpoint the row supplies, not only the one
                ' this task's name suggests.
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

                Try
                    ' The manager is set up the same way as in the submit and get-submission
                    ' methods, so all four e-invoice tasks receive identical inputs.
                    Dim Track As New SmartEInvoiceTaskManager(FAcDBConnection)
                    Track.AcCompanyID = AcCompanyID
                    Track.AcEInvoiceProjectMID = AcEInvoiceProjectMID
                    Track.AcEInvoiceStoreID = AcEInvoiceStoreID
                    Track.MySyncTriggerMethod = MySyncTriggerMethod
                    Track.lblProgress = lblProgress
                    Track.pbarMaster = pbarMaster
                    Track.mmProcessLog = mmProcessLog
                    Track.SyncErrorLog = SyncErrorLog
                    Track.SyncBy = "PROCESS MANAGER"

                    ' The credentials are assigned just before the call, after all shared objects
                    ' are in place.
                    Track.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

                    ' A normal return leads to the error log being copied back. A thrown exception
                    ' skips that and goes to the Catch.
                    Track.DoTask_EINVOICE_TIN_VALIDATION_COMPANY()
                    SyncErrorLog = Track.SyncErrorLog
                    Track = Nothing
                Catch ex As Exception
                    Dim sError As String
                    ' This text identifies the company TIN validation task in SyncErrorLog but not
                    ' the failing project.
                    sError = "Failed to process EINVOICE_TIN_VALIDATION_COMPANY"
                    SyncErrorLog.AppendLine(sError)
                    ' After this throw the outer Catch returns False and any rows not yet reached
                    ' stay unprocessed.
                    Throw New Exception(sError)
                End Try
            Next

            ' True means each returned project's company validation finished without throwing.
            Return True
        Catch ex As Exception
            ' Query, Open and date conversion failures end here with False and no log entry.
            Return False
        Finally
            ' The connection is released after the loop ends or the run is abandoned.
            SQLcnx.Close()
        End Try
    End Function


#End Region

#Region "SmartEInvoice_EINVOICE_TIN_VALIDATION_LOCATION"

    ''' <summary>
    ''' Runs DoTask_EINVOICE_TIN_VALIDATION_LOCATION for each active project. It follows the same
    ''' pattern as the company validation method, with a different task name and task call.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_LOCATION() As Boolean
        DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_LOCATION = False
        Dim dt As New DataTable
        Dim SQLcnx As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            SQLcnx.Open()
            Dim sSQL As String
            sSQL = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, SQLcnx)
                sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                sqlDA.SelectCommand.CommandTimeout = 600
                ' The location validation task name is sent, so the rows returned can differ from
                ' those of the company validation method.
                sqlDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_TIN_VALIDATION_LOCATION.ToString)
                sqlDA.Fill(dt)
            End Using

            ' Each row is processed fully, from column reads to task call, before the next row
            ' starts.
            For Each row As DataRow In dt.Rows
                Dim AcEInvoiceProjectMID As String
                AcEInvoiceProjectMID = row("AcEInvoiceProjectMID").ToString
                Dim AcEInvoiceTaskMID As String
                AcEInvoiceTaskMID = row("AcEInvoiceTaskMID").ToString
                Dim AcCompanyID As String
                AcCompanyID = row("AcCompanyID").ToString
                Dim EffectiveDate As Date
                ' A DBNull EffectiveDate throws here. The outer Catch then returns False and later
                ' rows never run.
                EffectiveDate = Convert.ToDateTime(row("EffectiveDate"))

                Dim AcEInvoiceStoreID As String
                AcEInvoiceStoreID = row("AcEInvoiceStoreID").ToString

                Dim ClientID As String
                ClientID = row("ClientID").ToString
                Dim ClientSecret As String
                ' The secret column's text goes straight into ClientSecret_Encrypted without any
                ' change here.
                ClientSecret = row("ClientSecret").ToString
                Dim ClientLoginOption As String
                ClientLoginOption = row("ClientLoginOption").ToString
                Dim EInvoiceVersion As String
                EInvoiceVersion = row("EInvoiceVersion").ToString
                Dim APIBaseUrl As String
                APIBaseUrl = row("APIBaseUrl").ToString
                Dim LoginAsTaxPayerSystemEndpoint As String
                LoginAsTaxPayerSystemEndpoint = row("LoginAsTaxPayerSystemEndpoint").ToString
                Dim LoginAsIntermediarySystemEndpoint As String
                LoginAsIntermediarySystemEndpoint = row("LoginAsIntermediarySystemEndpoint").ToString
                Dim GetAllDocumentTypesEndpoint As String
                GetAllDocumentTypesEndpoint = row("GetAllDocumentTypesEndpoint").ToString
                Dim GetDocumentTypeEndpoint As String
                GetDocumentTypeEndpoint = row("GetDocumentTypeEndpoint").ToString
                Dim GetDocumentTypeVersionEndpoint As String
                GetDocumentTypeVersionEndpoint = row("GetDocumentTypeVersionEndpoint").ToString
                Dim GetNotificationsEndpoint As String
                GetNotificationsEndpoint = row("GetNotificationsEndpoint").ToString
                Dim ValidateTaxpayerTINEndpoint As String
                ValidateTaxpayerTINEndpoint = row("ValidateTaxpayerTINEndpoint").ToString
                Dim SubmitDocumentsEndpoint As String
                SubmitDocumentsEndpoint = row("SubmitDocumentsEndpoint").ToString
                Dim CancelDocumentEndpoint As String
                CancelDocumentEndpoint = row("CancelDocumentEndpoint").ToString
                Dim RejectDocumentEndpoint As String
                RejectDocumentEndpoint = row("RejectDocumentEndpoint").ToString
                Dim GetRecentDocumentsEndpoint As String
                GetRecentDocumentsEndpoint = row("GetRecentDocumentsEndpoint").ToString
                Dim GetSubmissionEndpoint As String
                GetSubmissionEndpoint = row("GetSubmissionEndpoint").ToString
                Dim GetDocumentEndpoint As String
                GetDocumentEndpoint = row("GetDocumentEndpoint").ToString
                Dim GetDocumentDetailsEndpoint As String
                GetDocumentDetailsEndpoint = row("GetDocumentDetailsEndpoint").ToString
                Dim SearchDocumentsEndpoint As String
                SearchDocumentsEndpoint = row("SearchDocumentsEndpoint").ToString

                ' A credentials object built per row lets each project's store use its own API
                ' settings.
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

                Try
                    ' This manager gets this class's progress label, progress bar and log memo, so
                    ' location validation reports through the same controls as the other jobs.
                    Dim Track As New SmartEInvoiceTaskManager(FAcDBConnection)
                    Track.AcCompanyID = AcCompanyID
                    Track.AcEInvoiceProjectMID = AcEInvoiceProjectMID
                    Track.AcEInvoiceStoreID = AcEInvoiceStoreID
                    Track.MySyncTriggerMethod = MySyncTriggerMethod
                    Track.lblProgress = lblProgress
                    Track.pbarMaster = pbarMaster
                    Track.mmProcessLog = mmProcessLog
                    Track.SyncErrorLog = SyncErrorLog
                    Track.SyncBy = "PROCESS MANAGER"

                    ' Credentials are set last, right before the task call that uses this manager.
                    Track.MySmartEInvoice_API_Credentials = MySmartEInvoice_API_Credentials

                    ' Exceptions from the location task are replaced in the Catch below by a fixed
                    ' message.
                    Track.DoTask_EINVOICE_TIN_VALIDATION_LOCATION()
                    SyncErrorLog = Track.SyncErrorLog
                    Track = Nothing
                Catch ex As Exception
                    Dim sError As String
                    ' The fixed text names the location task so it can be told apart from the
                    ' company validation failures.
                    sError = "Failed to process EINVOICE_TIN_VALIDATION_LOCATION"
                    SyncErrorLog.AppendLine(sError)
                    ' Throwing stops the loop, and the outer Catch turns the failure into a False
                    ' return.
                    Throw New Exception(sError)
                End Try
            Next

            ' Returned after every row's location validation has finished, or at once when there
            ' are no rows.
            Return True
        Catch ex As Exception
            ' No log line is added here, so failures outside the task call leave SyncErrorLog
            ' unchanged.
            Return False
        Finally
            ' Closes the query connection after the loop ends or the run is abandoned.
            SQLcnx.Close()
        End Try
    End Function


#End Region


End Class

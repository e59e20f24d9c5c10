Imports DevExpress.RichEdit.Confidentiality
Imports DevExpress.Web.Internal
Imports DevExpress.Xpo.DB
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.BarCode
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.Model
Imports ValbeRo.Bukalapak
Imports ValbeRo.Processes
Imports ValbeRo.Shopee.POCO
Imports ValbeRo.TikTok.POCO.Product_UpdatePriceQuantity_ResponseBody.Data
Imports Microsoft.VisualBasic.ApplicationServices
Imports Newtonsoft.Json
Imports Org.BouncyCastle.Ocsp
Imports SmartAccLibrary
Imports SmartAccLibrary.SmartAccBase
Imports System
Imports System.Collections.Concurrent
Imports System.Data
Imports System.Data.Common
Imports System.Data.Entity.Core.EntityClient
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Drawing.Design
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Reflection.Emit
Imports System.Runtime.Remoting.Messaging
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Web
Imports System.Windows
Imports System.Windows.Forms
Imports System.Xml.Serialization
Partial Public Class SmartSyncManager

#Region "SmartEInvoice"
    ''' <summary>
    ''' Runs the refund note email task once for each row that
    ''' pfGetAcEInvoiceProjectTaskAsForActiveAutoTask returns for this task. Returns True when every
    ''' row completes, and also when there are no rows. Returns False at the first failure, and the
    ''' rows after it are not processed.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE() As Boolean
        ' Starts False, so any exit through the outer Catch returns False. Only the assignment
        ' after the loop turns it True.
        Dim myret As Boolean = False

        ' Filled once by the procedure call below and then only read. The whole result set is in
        ' memory before the first task starts, so rows changed in the database during the loop are
        ' not seen by this run.
        Dim dtSrc As New DataTable
        ' Built before the Try, so an exception from this constructor or from reading
        ' FAcDBConnection goes to the caller instead of becoming a False result. The Finally below
        ' does not run for it.
        Dim cn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' If Open fails, control jumps to the outer Catch and the method returns False. Close
            ' in Finally is still called on the unopened connection, which SqlConnection allows.
            cn.Open()
            Dim myQuery As String

            ' All four methods here call this same procedure and differ only in the
            ' AcEInvoiceTaskMID value. The procedure therefore decides which project and store
            ' rows each task receives.
            myQuery = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            ' The connection is already open, so Fill leaves it open after reading. Only the
            ' adapter is disposed when this block ends, and the loop below runs with the
            ' connection still open.
            Using da As New SqlClient.SqlDataAdapter(myQuery, cn)
                ' With StoredProcedure, the text is run as a procedure name and the parameter
                ' added below is bound to it by name.
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The value is in seconds, so the query may run for up to 10 minutes before
                ' SqlClient stops waiting.
                da.SelectCommand.CommandTimeout = 600
                ' AddWithValue takes its SQL type from the .NET string, so the task name is sent
                ' as Unicode text.
                With da.SelectCommand.Parameters
                    ' The enum member's name is the value sent as AcEInvoiceTaskMID, so renaming
                    ' the member changes what the procedure receives.
                    .AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE.ToString)
                End With
                ' With zero rows the loop body never runs and the method still returns True. The
                ' caller therefore cannot tell "nothing to do" from "all done".
                da.Fill(dtSrc)
            End Using

            ' Rows run one after another on the calling thread, and each row's task must return
            ' before the next row starts. Rows come in the order the procedure returns them.
            For Each row As DataRow In dtSrc.Rows
                ' A null column becomes an empty string through DBNull.ToString, so a missing
                ' setting reaches the credentials and task manager as "" rather than Nothing.
                Dim AcEInvoiceProjectMID As String = row.Item("AcEInvoiceProjectMID").ToString
                ' Read from each row but not handed to the manager. The task that runs is fixed by
                ' the DoTask call further down, not by this value.
                Dim AcEInvoiceTaskMID As String = row.Item("AcEInvoiceTaskMID").ToString
                ' This ID, the project ID and the store ID are the only row values the manager
                ' gets besides the credentials object.
                Dim AcCompanyID As String = row.Item("AcCompanyID").ToString

                ' Convert.ToDateTime throws on a null EffectiveDate. This line is outside the
                ' inner Try, so the outer Catch returns False with nothing added to SyncErrorLog,
                ' and later rows are skipped.
                Dim EffectiveDate As Date = Convert.ToDateTime(row.Item("EffectiveDate"))
                ' If the procedure's result lacks any column named in these lines, row.Item throws
                ' here. Like a null EffectiveDate, that bypasses the inner Catch, so the run ends
                ' False with no log line.
                Dim AcEInvoiceStoreID As String = row.Item("AcEInvoiceStoreID").ToString
                Dim ClientID As String = row.Item("ClientID").ToString
                Dim ClientSecret As String = row.Item("ClientSecret").ToString
                Dim ClientLoginOption As String = row.Item("ClientLoginOption").ToString
                Dim EInvoiceVersion As String = row.Item("EInvoiceVersion").ToString
                ' APIBaseUrl and the endpoint columns are copied with no check, so an empty column
                ' arrives in the credentials as "" and not as a missing value.
                Dim APIBaseUrl As String = row.Item("APIBaseUrl").ToString
                Dim LoginAsTaxPayerSystemEndpoint As String = row.Item("LoginAsTaxPayerSystemEndpoint").ToString
                Dim LoginAsIntermediarySystemEndpoint As String = row.Item("LoginAsIntermediarySystemEndpoint").ToString
                Dim GetAllDocumentTypesEndpoint As String = row.Item("GetAllDocumentTypesEndpoint").ToString
                Dim GetDocumentTypeEndpoint As String = row.Item("GetDocumentTypeEndpoint").ToString
                Dim GetDocumentTypeVersionEndpoint As String = row.Item("GetDocumentTypeVersionEndpoint").ToString
                Dim GetNotificationsEndpoint As String = row.Item("GetNotificationsEndpoint").ToString
                Dim ValidateTaxpayerTINEndpoint As String = row.Item("ValidateTaxpayerTINEndpoint").ToString
                Dim SubmitDocumentsEndpoint As String = row.Item("SubmitDocumentsEndpoint").ToString
                Dim CancelDocumentEndpoint As String = row.Item("CancelDocumentEndpoint").ToString
                Dim RejectDocumentEndpoint As String = row.Item("RejectDocumentEndpoint").ToString
                Dim GetRecentDocumentsEndpoint As String = row.Item("GetRecentDocumentsEndpoint").ToString
                Dim GetSubmissionEndpoint As String = row.Item("GetSubmissionEndpoint").ToString
                Dim GetDocumentEndpoint As String = row.Item("GetDocumentEndpoint").ToString
                Dim GetDocumentDetailsEndpoint As String = row.Item("GetDocumentDetailsEndpoint").ToString
                Dim SearchDocumentsEndpoint As String = row.Item("SearchDocumentsEndpoint").ToString

                ' A fresh credentials object for each row keeps each project's login settings and
                ' endpoints apart.
                Dim _SmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials
                ' Twenty properties are copied one to one from the locals above, which hold the
                ' row's columns under the same names.
                With _SmartEInvoice_API_Credentials
                    .ClientID = ClientID
                    ' The column value is passed on unchanged; nothing in this method decrypts it.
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
                ' The inner Try covers only the manager's setup and task. A failure before this
                ' point, while reading the row, never gets the task-named log message written by
                ' the Catch below.
                Try
                    ' A new manager for each row keeps one row's company, project and store from
                    ' carrying into the next.
                    Dim _SmartEInvoiceTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
                    With _SmartEInvoiceTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcEInvoiceProjectMID = AcEInvoiceProjectMID
                        .AcEInvoiceStoreID = AcEInvoiceStoreID
                        ' The manager reports through the same trigger method, progress label,
                        ' progress bar, log memo and error log as this class.
                        .MySyncTriggerMethod = MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = SyncErrorLog
                        ' This text is fixed for every row and every task in this file, unlike the
                        ' IDs above, which come from the row.
                        .SyncBy = "PROCESS MANAGER"
                        ' This must be assigned before the DoTask call, because the manager
                        ' receives no other copy of the row's login settings and endpoints.
                        .MySmartEInvoice_API_Credentials = _SmartEInvoice_API_Credentials
                        ' Called as a statement, so only an exception marks the row as failed.
                        ' After a normal return the loop goes on to the next row.
                        .DoTask_EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE()
                        ' Takes the manager's error log back in case it was replaced. This line is
                        ' skipped when the task throws.
                        Me.SyncErrorLog = .SyncErrorLog
                    End With
                    ' This line is skipped when the task throws. In either case the manager goes
                    ' out of scope at the end of the iteration.
                    _SmartEInvoiceTaskManager = Nothing
                Catch ex As Exception
                    ' For example, if the task throws with message "Timeout", the text becomes
                    ' "Failed to process EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE: Timeout".
                    Dim myerror As String = "Failed to process EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE: " & ex.Message
                    ' The readback after DoTask did not run, so this builder is still the one
                    ' handed to the manager. Entries the manager wrote to a replacement builder
                    ' are not brought back on this path.
                    SyncErrorLog.AppendLine(myerror)
                    ' The original exception is kept as InnerException, but the outer Catch
                    ' discards this exception, so only the log line above survives. The rows after
                    ' this one are never started.
                    Throw New Exception(myerror, ex)
                End Try

            Next

            ' Reached only when every row's task returned normally.
            myret = True

        Catch ex As Exception
            ' This Catch writes nothing. A failure in Open, in the fill or while reading a row
            ' leaves no trace in SyncErrorLog; only a task failure has the line added by the inner
            ' Catch.
            myret = False
        Finally
            ' The connection stays open for the whole row loop and is closed here on every path.
            cn.Close()
        End Try
        ' The Boolean is the only result the caller gets; the reason for a False is only in
        ' SyncErrorLog, and only when a task failed.
        Return myret
    End Function
    ''' <summary>
    ''' Follows the same flow as the refund note method, for EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT.
    ''' Returns True when every returned row completes, or when there are none. Returns False at the
    ''' first failure, and the rows after it are skipped.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT() As Boolean
        ' As in the refund note method, only the line after the loop sets this to True.
        Dim myret As Boolean = False

        Dim dtSrc As New DataTable
        ' Each call builds its own connection from the shared connection string, and Finally
        ' closes it before the method returns.
        Dim cn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            cn.Open()
            Dim myQuery As String

            myQuery = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            ' Disposing the adapter at End Using does not close the connection, because Fill found
            ' it already open.
            Using da As New SqlClient.SqlDataAdapter(myQuery, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The 600-second limit applies only to this procedure call. The per-row task below
                ' runs outside it.
                da.SelectCommand.CommandTimeout = 600
                With da.SelectCommand.Parameters
                    ' The enum member's name is the task ID sent to the procedure.
                    .AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT.ToString)
                End With
                ' An empty result means no manager is created and the method returns True.
                da.Fill(dtSrc)
            End Using

            ' If a row fails partway through, the tasks for earlier rows have already run and
            ' later rows never start. Nothing in this method undoes the earlier rows.
            For Each row As DataRow In dtSrc.Rows
                Dim AcEInvoiceProjectMID As String = row.Item("AcEInvoiceProjectMID").ToString
                ' Not passed on. The adjustment task is chosen by the DoTask call below, whatever
                ' this column holds.
                Dim AcEInvoiceTaskMID As String = row.Item("AcEInvoiceTaskMID").ToString
                Dim AcCompanyID As String = row.Item("AcCompanyID").ToString

                ' A null EffectiveDate throws outside the inner Try, so the method returns False
                ' with nothing logged.
                Dim EffectiveDate As Date = Convert.ToDateTime(row.Item("EffectiveDate"))
                ' The store ID goes to the manager as read. A null column arrives as "", not as
                ' Nothing.
                Dim AcEInvoiceStoreID As String = row.Item("AcEInvoiceStoreID").ToString
                Dim ClientID As String = row.Item("ClientID").ToString
                Dim ClientSecret As String = row.Item("ClientSecret").ToString
                Dim ClientLoginOption As String = row.Item("ClientLoginOption").ToString
                Dim EInvoiceVersion As String = row.Item("EInvoiceVersion").ToString
                Dim APIBaseUrl As String = row.Item("APIBaseUrl").ToString
                Dim LoginAsTaxPayerSystemEndpoint As String = row.Item("LoginAsTaxPayerSystemEndpoint").ToString
                Dim LoginAsIntermediarySystemEndpoint As String = row.Item("LoginAsIntermediarySystemEndpoint").ToString
                Dim GetAllDocumentTypesEndpoint As String = row.Item("GetAllDocumentTypesEndpoint").ToString
                Dim GetDocumentTypeEndpoint As String = row.Item("GetDocumentTypeEndpoint").ToString
                Dim GetDocumentTypeVersionEndpoint As String = row.Item("GetDocumentTypeVersionEndpoint").ToString
                Dim GetNotificationsEndpoint As String = row.Item("GetNotificationsEndpoint").ToString
                Dim ValidateTaxpayerTINEndpoint As String = row.Item("ValidateTaxpayerTINEndpoint").ToString
                Dim SubmitDocumentsEndpoint As String = row.Item("SubmitDocumentsEndpoint").ToString
                Dim CancelDocumentEndpoint As String = row.Item("CancelDocumentEndpoint").ToString
                Dim RejectDocumentEndpoint As String = row.Item("RejectDocumentEndpoint").ToString
                Dim GetRecentDocumentsEndpoint As String = row.Item("GetRecentDocumentsEndpoint").ToString
                Dim GetSubmissionEndpoint As String = row.Item("GetSubmissionEndpoint").ToString
                Dim GetDocumentEndpoint As String = row.Item("GetDocumentEndpoint").ToString
                Dim GetDocumentDetailsEndpoint As String = row.Item("GetDocumentDetailsEndpoint").ToString
                Dim SearchDocumentsEndpoint As String = row.Item("SearchDocumentsEndpoint").ToString

                Dim _SmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials
                With _SmartEInvoice_API_Credentials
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
                ' Only exceptions from the manager's setup and task reach the Catch below. An
                ' exception from reading the row skips it and goes straight to the outer Catch.
                Try
                    Dim _SmartEInvoiceTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
                    With _SmartEInvoiceTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcEInvoiceProjectMID = AcEInvoiceProjectMID
                        .AcEInvoiceStoreID = AcEInvoiceStoreID
                        .MySyncTriggerMethod = MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = SyncErrorLog
                        ' Same fixed text as in the other methods in this file, for every row.
                        .SyncBy = "PROCESS MANAGER"
                        ' The secret goes into the manager as read from the table.
                        .MySmartEInvoice_API_Credentials = _SmartEInvoice_API_Credentials
                        ' This call and the enum member passed to the procedure must name the same
                        ' task. Otherwise this task would run against rows selected for another
                        ' one.
                        .DoTask_EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT()
                        ' If the manager kept the builder it was given, this assigns the same
                        ' object back. The assignment matters only when the manager replaced it.
                        Me.SyncErrorLog = .SyncErrorLog
                    End With
                    _SmartEInvoiceTaskManager = Nothing
                Catch ex As Exception
                    ' For an inner message "Bad request", the logged line reads "Failed to process
                    ' EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT: Bad request".
                    Dim myerror As String = "Failed to process EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT: " & ex.Message
                    SyncErrorLog.AppendLine(myerror)
                    ' Rethrowing makes the outer Catch return False and stops the loop at this
                    ' row.
                    Throw New Exception(myerror, ex)

                End Try

            Next

            ' Not reached if any row's task threw.
            myret = True

        Catch ex As Exception
            ' All exceptions end here; the cause is available only through SyncErrorLog.
            myret = False
        Finally
            cn.Close()
        End Try
        ' True covers both cases: every row completed, or no row was returned.
        Return myret
    End Function

    ''' <summary>
    ''' Follows the same flow as the refund note method, for EINVOICE_EMAIL_CUSTOMER_RECEIPT.
    ''' Returns True when every returned row completes, or when there are none. Returns False at the
    ''' first failure, and the rows after it are skipped.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_RECEIPT() As Boolean
        ' Same rule as the other methods: False unless the loop finishes.
        Dim myret As Boolean = False

        Dim dtSrc As New DataTable
        Dim cn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' The connection is opened before the procedure runs and stays open through every task
            ' in the loop. Finally closes it on every exit that passed the constructor.
            cn.Open()
            Dim myQuery As String

            myQuery = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(myQuery, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                With da.SelectCommand.Parameters
                    ' The enum member's name is the task ID sent to the procedure.
                    .AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_RECEIPT.ToString)
                End With
                ' The columns come from the result set, so a column the procedure stops returning
                ' fails only when a row reads it.
                da.Fill(dtSrc)
            End Using

            ' Each iteration builds its own credentials and manager, so a failure on one row
            ' cannot leave altered settings for the next. The run stops at that row anyway.
            For Each row As DataRow In dtSrc.Rows
                Dim AcEInvoiceProjectMID As String = row.Item("AcEInvoiceProjectMID").ToString
                ' Read but not used by the manager. The receipt task is set by the DoTask call
                ' below.
                Dim AcEInvoiceTaskMID As String = row.Item("AcEInvoiceTaskMID").ToString
                Dim AcCompanyID As String = row.Item("AcCompanyID").ToString

                ' A null EffectiveDate throws outside the inner Try, so the method returns False
                ' with nothing logged.
                Dim EffectiveDate As Date = Convert.ToDateTime(row.Item("EffectiveDate"))
                Dim AcEInvoiceStoreID As String = row.Item("AcEInvoiceStoreID").ToString
                Dim ClientID As String = row.Item("ClientID").ToString
                Dim ClientSecret As String = row.Item("ClientSecret").ToString
                Dim ClientLoginOption As String = row.Item("ClientLoginOption").ToString
                Dim EInvoiceVersion As String = row.Item("EInvoiceVersion").ToString
                Dim APIBaseUrl As String = row.Item("APIBaseUrl").ToString
                Dim LoginAsTaxPayerSystemEndpoint As String = row.Item("LoginAsTaxPayerSystemEndpoint").ToString
                Dim LoginAsIntermediarySystemEndpoint As String = row.Item("LoginAsIntermediarySystemEndpoint").ToString
                Dim GetAllDocumentTypesEndpoint As String = row.Item("GetAllDocumentTypesEndpoint").ToString
                Dim GetDocumentTypeEndpoint As String = row.Item("GetDocumentTypeEndpoint").ToString
                Dim GetDocumentTypeVersionEndpoint As String = row.Item("GetDocumentTypeVersionEndpoint").ToString
                Dim GetNotificationsEndpoint As String = row.Item("GetNotificationsEndpoint").ToString
                Dim ValidateTaxpayerTINEndpoint As String = row.Item("ValidateTaxpayerTINEndpoint").ToString
                Dim SubmitDocumentsEndpoint As String = row.Item("SubmitDocumentsEndpoint").ToString
                Dim CancelDocumentEndpoint As String = row.Item("CancelDocumentEndpoint").ToString
                Dim RejectDocumentEndpoint As String = row.Item("RejectDocumentEndpoint").ToString
                Dim GetRecentDocumentsEndpoint As String = row.Item("GetRecentDocumentsEndpoint").ToString
                Dim GetSubmissionEndpoint As String = row.Item("GetSubmissionEndpoint").ToString
                Dim GetDocumentEndpoint As String = row.Item("GetDocumentEndpoint").ToString
                Dim GetDocumentDetailsEndpoint As String = row.Item("GetDocumentDetailsEndpoint").ToString
                Dim SearchDocumentsEndpoint As String = row.Item("SearchDocumentsEndpoint").ToString

                Dim _SmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials
                With _SmartEInvoice_API_Credentials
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
                ' Setup and task failures inside this block get the task-named message.
                ' Row-reading failures above it do not.
                Try
                    Dim _SmartEInvoiceTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
                    With _SmartEInvoiceTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcEInvoiceProjectMID = AcEInvoiceProjectMID
                        .AcEInvoiceStoreID = AcEInvoiceStoreID
                        .MySyncTriggerMethod = MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"
                        .MySmartEInvoice_API_Credentials = _SmartEInvoice_API_Credentials
                        ' Called as a statement. A normal return counts as success for this row,
                        ' whatever the task did.
                        .DoTask_EINVOICE_EMAIL_CUSTOMER_RECEIPT()
                        ' Runs only after a normal return, so after a failure this instance keeps
                        ' the builder it handed over.
                        Me.SyncErrorLog = .SyncErrorLog
                    End With
                    _SmartEInvoiceTaskManager = Nothing
                Catch ex As Exception
                    ' For an inner message "Unauthorized", the logged line reads "Failed to
                    ' process EINVOICE_EMAIL_CUSTOMER_RECEIPT: Unauthorized".
                    Dim myerror As String = "Failed to process EINVOICE_EMAIL_CUSTOMER_RECEIPT: " & ex.Message
                    SyncErrorLog.AppendLine(myerror)
                    ' The outer Catch turns this into a False result. The new exception and its
                    ' inner exception go no further.
                    Throw New Exception(myerror, ex)

                End Try

            Next

            myret = True

        Catch ex As Exception
            ' All exceptions end here; the cause is available only through SyncErrorLog.
            myret = False
        Finally
            cn.Close()
        End Try
        ' Callers get only True or False; a failure reason is in SyncErrorLog only when a task
        ' threw.
        Return myret
    End Function
    ''' <summary>
    ''' Follows the same flow as the refund note method, for EINVOICE_EMAIL_CASH_SALES. Returns True
    ''' when every returned row completes, or when there are none. Returns False at the first
    ''' failure, and the rows after it are skipped.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_EMAIL_CASH_SALES() As Boolean
        ' Only the assignment after the loop turns this True.
        Dim myret As Boolean = False

        Dim dtSrc As New DataTable
        Dim cn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' A failed Open skips the procedure call and every task and returns False without a
            ' log entry.
            cn.Open()
            Dim myQuery As String

            myQuery = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(myQuery, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The limit is in seconds, so 600 gives the procedure up to ten minutes. A longer
                ' run throws from Fill, which the outer Catch turns into False with nothing
                ' logged.
                da.SelectCommand.CommandTimeout = 600
                With da.SelectCommand.Parameters
                    ' The enum member's name is the task ID sent to the procedure.
                    .AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CASH_SALES.ToString)
                End With
                ' If no store or project is active for cash sales, the table stays empty and the
                ' method returns True without running any task.
                da.Fill(dtSrc)
            End Using

            ' Rows are processed one at a time in result order, and the first failure ends the
            ' whole run.
            For Each row As DataRow In dtSrc.Rows
                Dim AcEInvoiceProjectMID As String = row.Item("AcEInvoiceProjectMID").ToString
                ' Not handed to the manager. Which task runs is fixed by the DoTask call below.
                Dim AcEInvoiceTaskMID As String = row.Item("AcEInvoiceTaskMID").ToString
                Dim AcCompanyID As String = row.Item("AcCompanyID").ToString

                ' A null EffectiveDate throws outside the inner Try, so the method returns False
                ' with nothing logged.
                Dim EffectiveDate As Date = Convert.ToDateTime(row.Item("EffectiveDate"))
                Dim AcEInvoiceStoreID As String = row.Item("AcEInvoiceStoreID").ToString
                Dim ClientID As String = row.Item("ClientID").ToString
                Dim ClientSecret As String = row.Item("ClientSecret").ToString
                Dim ClientLoginOption As String = row.Item("ClientLoginOption").ToString
                Dim EInvoiceVersion As String = row.Item("EInvoiceVersion").ToString
                Dim APIBaseUrl As String = row.Item("APIBaseUrl").ToString
                Dim LoginAsTaxPayerSystemEndpoint As String = row.Item("LoginAsTaxPayerSystemEndpoint").ToString
                Dim LoginAsIntermediarySystemEndpoint As String = row.Item("LoginAsIntermediarySystemEndpoint").ToString
                Dim GetAllDocumentTypesEndpoint As String = row.Item("GetAllDocumentTypesEndpoint").ToString
                Dim GetDocumentTypeEndpoint As String = row.Item("GetDocumentTypeEndpoint").ToString
                Dim GetDocumentTypeVersionEndpoint As String = row.Item("GetDocumentTypeVersionEndpoint").ToString
                Dim GetNotificationsEndpoint As String = row.Item("GetNotificationsEndpoint").ToString
                Dim ValidateTaxpayerTINEndpoint As String = row.Item("ValidateTaxpayerTINEndpoint").ToString
                Dim SubmitDocumentsEndpoint As String = row.Item("SubmitDocumentsEndpoint").ToString
                Dim CancelDocumentEndpoint As String = row.Item("CancelDocumentEndpoint").ToString
                Dim RejectDocumentEndpoint As String = row.Item("RejectDocumentEndpoint").ToString
                Dim GetRecentDocumentsEndpoint As String = row.Item("GetRecentDocumentsEndpoint").ToString
                Dim GetSubmissionEndpoint As String = row.Item("GetSubmissionEndpoint").ToString
                Dim GetDocumentEndpoint As String = row.Item("GetDocumentEndpoint").ToString
                Dim GetDocumentDetailsEndpoint As String = row.Item("GetDocumentDetailsEndpoint").ToString
                Dim SearchDocumentsEndpoint As String = row.Item("SearchDocumentsEndpoint").ToString

                Dim _SmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials
                With _SmartEInvoice_API_Credentials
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
                Try
                    ' Built from FAcDBConnection and not from the open connection above, so the
                    ' manager does not use the connection this method opened.
                    Dim _SmartEInvoiceTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
                    With _SmartEInvoiceTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcEInvoiceProjectMID = AcEInvoiceProjectMID
                        .AcEInvoiceStoreID = AcEInvoiceStoreID
                        .MySyncTriggerMethod = MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = SyncErrorLog
                        ' The same fixed text as the other tasks, so it does not show which task
                        ' or row made a change.
                        .SyncBy = "PROCESS MANAGER"
                        .MySmartEInvoice_API_Credentials = _SmartEInvoice_API_Credentials
                        ' This call and the enum member sent to the procedure must name the same
                        ' task. A mismatch would run cash sales against rows selected for another
                        ' task.
                        .DoTask_EINVOICE_EMAIL_CASH_SALES()
                        ' Skipped on failure. The Catch below then logs to the builder this
                        ' instance handed over.
                        Me.SyncErrorLog = .SyncErrorLog
                    End With
                    _SmartEInvoiceTaskManager = Nothing
                Catch ex As Exception
                    ' For an inner message "Timeout", the logged line reads "Failed to process
                    ' EINVOICE_EMAIL_CASH_SALES: Timeout".
                    Dim myerror As String = "Failed to process EINVOICE_EMAIL_CASH_SALES: " & ex.Message
                    SyncErrorLog.AppendLine(myerror)
                    ' Rethrowing ends the loop. The outer Catch swallows this exception and the
                    ' method returns False.
                    Throw New Exception(myerror, ex)

                End Try

            Next

            ' Reached only when every row's cash-sales task returned normally, or when there were
            ' no rows.
            myret = True

        Catch ex As Exception
            ' All exceptions end here; the cause is available only through SyncErrorLog.
            myret = False
        Finally
            ' Closes the connection opened before the fill on every path that reached the Try,
            ' including a failed row.
            cn.Close()
        End Try
        ' As with the other three methods, False gives no detail beyond what SyncErrorLog holds.
        Return myret
    End Function
#End Region

End Class

' Runs scheduled integration tasks: one function per task kind, two for ALROVIK stock sync and
' four for e-invoice work. Each function reads the active auto-task rows for its task from a
' stored procedure, then walks them in order. For each row it builds a fresh task manager from the
' row's IDs and hands it this class's shared objects: FAcDBConnection, MySyncTriggerMethod,
' lblProgress, pbarMaster, mmProcessLog and SyncErrorLog. It then runs one task method and takes
' the log back. E-invoice rows also carry a store ID and API settings, which are packed into a
' SmartEInvoice_API_Credentials object. A function returns True only when every row finishes; the
' first failure ends the run, is logged to SyncErrorLog, and gives False.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports SQLAccountingAPIHelper

Partial Public Class SmartSyncManager


    ''' <summary>
    ''' Runs every active ALROVIK stock-balance auto task. Returns True when the lookup and each
    ''' row's task finish without an exception, and also when the lookup returns no rows. Returns
    ''' False at the first failure, with its message appended to SyncErrorLog.
    ''' </summary>
    Public Function DoProcess_ALROVIK_STOCK_BALANCE_INTEGRATION() As Boolean
        Dim xResult As Boolean = False
        Dim dtTask As New DataTable

        ' This connection serves only the task lookup. It stays open through the whole row loop
        ' and is closed in Finally. Each task manager gets FAcDBConnection, not this connection.
        Dim SqlConnection As SqlClient.SqlConnection
        SqlConnection = New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' If Open throws, the outer Catch logs it and the method returns False. Finally still
            ' calls Close, which SqlConnection allows on a connection that never opened.
            SqlConnection.Open()
            ' Both ALROVIK methods call this same procedure, and only the task ID value passed
            ' below decides which rows come back.
            Dim strSQL As String = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using SqlAdapter As New SqlDataAdapter(strSQL, SqlConnection)
                SqlAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The 600-second limit covers only this lookup command, not the task work done
                ' later in the loop.
                SqlAdapter.SelectCommand.CommandTimeout = 600
                ' The value sent is the enum member's name, ALROVIK_STOCK_BALANCE_INTEGRATION.
                ' Renaming that member changes the text sent, and stored rows keyed by the old
                ' text would stop matching.
                SqlAdapter.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_STOCK_BALANCE_INTEGRATION.ToString)
                ' Because the connection is already open, Fill leaves it open after loading. An
                ' empty result skips the loop, so the method returns True having done nothing.
                SqlAdapter.Fill(dtTask)
            End Using

            ' Rows run one at a time in the order the procedure returns them. A slow row delays
            ' every row after it.
            For Each dr As DataRow In dtTask.Rows
                ' ToString turns a DBNull column into an empty string, so a null ID reaches the
                ' manager as "" instead of failing here. A missing column name throws here,
                ' outside the inner Try, and reaches the outer Catch without the "Failed to
                ' upload" prefix.
                Dim xAcALROVIKProjectMID As String = dr("AcALROVIKProjectMID").ToString
                Dim xAcALROVIKTaskMID As String = dr("AcALROVIKTaskMID").ToString
                Dim xAcCompanyID As String = dr("AcCompanyID").ToString


                Try
                    ' A new manager per row keeps one row's company and project settings out of
                    ' the next. Only the objects assigned from this class's own members are the
                    ' same for every row.
                    Dim AcALROVIKTaskManager As New ALROVIKTaskManager(FAcDBConnection)
                    AcALROVIKTaskManager.AcCompanyID = xAcCompanyID
                    AcALROVIKTaskManager.AcALROVIKProjectMID = xAcALROVIKProjectMID
                    ' The trigger method, progress label, progress bar and process log all come
                    ' from this class. Every row's manager therefore reports through the same
                    ' objects.
                    AcALROVIKTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    AcALROVIKTaskManager.lblProgress = lblProgress
                    AcALROVIKTaskManager.pbarMaster = pbarMaster
                    AcALROVIKTaskManager.mmProcessLog = mmProcessLog
                    ' The log is handed in before the task runs and read back after it returns. On
                    ' a successful row, the next row's manager starts from whatever the field
                    ' holds at that point.
                    AcALROVIKTaskManager.SyncErrorLog = SyncErrorLog
                    ' Every task started by the functions here carries this same fixed SyncBy
                    ' text.
                    AcALROVIKTaskManager.SyncBy = "PROCESS MANAGER"
                    ' The manager needs its company, project, shared objects and SyncBy set before
                    ' this call. Only an exception from the call stops the loop, because no result
                    ' is read from it.
                    AcALROVIKTaskManager.DoTask_SYNC_STOCK_BALANCE()

                    ' Taking the log back from the manager lets later rows and the caller see what
                    ' this row added. On the exception path this copy is skipped, and the outer
                    ' Catch appends to the field's log instead.
                    SyncErrorLog = AcALROVIKTaskManager.SyncErrorLog

                    ' This only drops the reference; the next row builds its own manager.
                    AcALROVIKTaskManager = Nothing
                Catch ex As Exception
                    ' Both ALROVIK methods use the same prefix, so the log line alone does not
                    ' tell a balance failure from a movement failure. For example, a task error
                    ' "timeout" is logged as "Failed to upload to ALROVIK: timeout".
                    Dim strMessage As String = "Failed to upload to ALROVIK"
                    ' Rethrowing ends the row loop at the first failed row, and the outer Catch
                    ' turns it into a False result. Rows already processed are not undone, and
                    ' later rows are not attempted on this run. The outer Catch logs this fixed
                    ' line with the message of ex.
                    Throw New Exception(strMessage & ": " & ex.Message, ex)
                End Try


            Next

            ' This line is reached only after every row has run without an exception reaching this
            ' level.
            xResult = True
            ' Exit Try still passes through Finally, so the connection is closed before the value
            ' is returned.
            Exit Try
        Catch ex As Exception
            ' Only the top-level message is written. The inner exception stays attached to ex, but
            ' its type and stack are not logged here.
            SyncErrorLog.AppendLine(ex.Message)
            xResult = False
            Exit Try
        Finally
            ' This runs on both the success and failure paths, so the lookup connection is closed
            ' whatever the row loop did.
            SqlConnection.Close()
        End Try
        ' xResult starts False, so any path that skips the True assignment returns False.
        Return xResult
    End Function

    ''' <summary>
    ''' This method has the same flow as the stock-balance method. The only differences are the task
    ''' ID sent to the lookup and the task method run for each row. Its result and logging rules
    ''' match that method.
    ''' </summary>
    Public Function DoProcess_ALROVIK_STOCK_MOVEMENT_INTEGRATION() As Boolean
        Dim xResult As Boolean = False
        Dim dtTask As New DataTable

        ' The connection is held open through the whole row loop and closed only in Finally below.
        Dim SqlConnection As SqlClient.SqlConnection
        SqlConnection = New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            SqlConnection.Open()
            Dim strSQL As String = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using SqlAdapter As New SqlDataAdapter(strSQL, SqlConnection)
                SqlAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                SqlAdapter.SelectCommand.CommandTimeout = 600
                ' The value sent is the member name ALROVIK_STOCK_MOVEMENT_INTEGRATION, so it must
                ' match the task ID text stored for movement rows.
                SqlAdapter.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_STOCK_MOVEMENT_INTEGRATION.ToString)
                SqlAdapter.Fill(dtTask)
            End Using

            ' With zero rows the loop body never runs and the method returns True.
            For Each dr As DataRow In dtTask.Rows
                Dim xAcALROVIKProjectMID As String = dr("AcALROVIKProjectMID").ToString
                Dim xAcALROVIKTaskMID As String = dr("AcALROVIKTaskMID").ToString
                ' A null company ID arrives as an empty string and is not checked before the
                ' manager gets it.
                Dim xAcCompanyID As String = dr("AcCompanyID").ToString


                Try
                    ' Each row gets a fresh manager, so project settings do not carry between
                    ' rows.
                    Dim AcALROVIKTaskManager As New ALROVIKTaskManager(FAcDBConnection)
                    AcALROVIKTaskManager.AcCompanyID = xAcCompanyID
                    AcALROVIKTaskManager.AcALROVIKProjectMID = xAcALROVIKProjectMID
                    AcALROVIKTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    AcALROVIKTaskManager.lblProgress = lblProgress
                    AcALROVIKTaskManager.pbarMaster = pbarMaster
                    AcALROVIKTaskManager.mmProcessLog = mmProcessLog
                    AcALROVIKTaskManager.SyncErrorLog = SyncErrorLog
                    AcALROVIKTaskManager.SyncBy = "PROCESS MANAGER"
                    ' Only an exception from this call stops the loop. Rows processed before a
                    ' failure keep whatever effects their tasks had.
                    AcALROVIKTaskManager.DoTask_SYNC_STOCK_MOVEMENT()

                    ' This is skipped when the task throws, so the field then keeps the reference
                    ' it held before this row.
                    SyncErrorLog = AcALROVIKTaskManager.SyncErrorLog

                    AcALROVIKTaskManager = Nothing
                Catch ex As Exception
                    ' This prefix is the same as in the balance method, so the task kind is not
                    ' part of the logged line.
                    Dim strMessage As String = "Failed to upload to ALROVIK"
                    ' Ends the loop at this row. The outer Catch logs it, with the message of ex,
                    ' and turns it into False.
                    Throw New Exception(strMessage & ": " & ex.Message, ex)
                End Try


            Next

            xResult = True
            ' Leaving through Finally closes the connection before the return.
            Exit Try
        Catch ex As Exception
            ' Only the message of the wrapped exception goes to the log.
            SyncErrorLog.AppendLine(ex.Message)
            xResult = False
            Exit Try
        Finally
            ' The connection is closed here on every path, including when Open itself failed.
            SqlConnection.Close()
        End Try
        Return xResult
    End Function

    ''' <summary>
    ''' Runs every active e-invoice consolidate-generate task. Each row also supplies a store ID and
    ''' the API settings for its project. This is the only method here that treats a False return
    ''' from the task as a failure: either a False return or an exception ends the run with False.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_CONSOLIDATE_GENERATE() As Boolean
        Dim xResult As Boolean = False
        Dim dtTask As New DataTable

        ' The connection stays open through the row loop and closes in Finally.
        Dim SqlConnection As SqlClient.SqlConnection
        SqlConnection = New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            SqlConnection.Open()
            ' All four e-invoice methods call this procedure, which differs from the ALROVIK one
            ' and takes a parameter named AcEInvoiceTaskMID.
            Dim strSQL As String = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using SqlAdapter As New SqlDataAdapter(strSQL, SqlConnection)
                SqlAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                SqlAdapter.SelectCommand.CommandTimeout = 600
                ' The value sent is the member name EINVOICE_CONSOLIDATE_GENERATE, so the stored
                ' task ID must use exactly that text.
                SqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_CONSOLIDATE_GENERATE.ToString)
                SqlAdapter.Fill(dtTask)
            End Using

            ' Rows run in the order returned, and an empty result gives True without calling any
            ' task.
            For Each dr As DataRow In dtTask.Rows
                Dim xAcEInvoiceProjectMID As String = dr("AcEInvoiceProjectMID").ToString
                Dim xAcEInvoiceTaskMID As String = dr("AcEInvoiceTaskMID").ToString
                Dim xAcCompanyID As String = dr("AcCompanyID").ToString
                ' Convert.ToDateTime throws on a DBNull EffectiveDate. Because this is outside the
                ' inner Try, such a row ends the method with False, and the outer Catch adds the
                ' error to SyncErrorLog. A missing column name in any of these reads does the same.
                Dim xEffectiveDate As Date = Convert.ToDateTime(dr("EffectiveDate"))
                ' The store ID exists only on e-invoice rows and goes to the manager's
                ' AcEInvoiceStoreID. A null value becomes an empty string.
                Dim xAcEInvoiceStoreID As String = dr("AcEInvoiceStoreID").ToString
                '====Credentials
                Dim xClientID As String = dr("ClientID").ToString
                ' Every credential and endpoint column must exist in the result, or its read
                ' throws outside the inner Try and ends the method. A null value becomes an empty
                ' string and is not checked here.
                Dim xClientSecret As String = dr("ClientSecret").ToString
                Dim xClientLoginOption As String = dr("ClientLoginOption").ToString
                Dim xEInvoiceVersion As String = dr("EInvoiceVersion").ToString
                Dim xAPIBaseUrl As String = dr("APIBaseUrl").ToString
                Dim xLoginAsTaxPayerSystemEndpoint As String = dr("LoginAsTaxPayerSystemEndpoint").ToString
                Dim xLoginAsIntermediarySystemEndpoint As String = dr("LoginAsIntermediarySystemEndpoint").ToString
                Dim xGetAllDocumentTypesEndpoint As String = dr("GetAllDocumentTypesEndpoint").ToString
                Dim xGetDocumentTypeEndpoint As String = dr("GetDocumentTypeEndpoint").ToString
                Dim xGetDocumentTypeVersionEndpoint As String = dr("GetDocumentTypeVersionEndpoint").ToString
                Dim xGetNotificationsEndpoint As String = dr("GetNotificationsEndpoint").ToString
                Dim xValidateTaxpayerTINEndpoint As String = dr("ValidateTaxpayerTINEndpoint").ToString
                Dim xSubmitDocumentsEndpoint As String = dr("SubmitDocumentsEndpoint").ToString
                Dim xCancelDocumentEndpoint As String = dr("CancelDocumentEndpoint").ToString
                Dim xRejectDocumentEndpoint As String = dr("RejectDocumentEndpoint").ToString
                Dim xGetRecentDocumentsEndpoint As String = dr("GetRecentDocumentsEndpoint").ToString
                Dim xGetSubmissionEndpoint As String = dr("GetSubmissionEndpoint").ToString
                Dim xGetDocumentEndpoint As String = dr("GetDocumentEndpoint").ToString
                Dim xGetDocumentDetailsEndpoint As String = dr("GetDocumentDetailsEndpoint").ToString
                Dim xSearchDocumentsEndpoint As String = dr("SearchDocumentsEndpoint").ToString

                ' A fresh credentials object per row lets each project use its own client and
                ' endpoints. Its fields are copied from the row as plain text, with no validation
                ' in this method.
                Dim xMySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials

                xMySmartEInvoice_API_Credentials.ClientID = xClientID
                ' The secret column is placed in ClientSecret_Encrypted unchanged; nothing in this
                ' method decrypts it.
                xMySmartEInvoice_API_Credentials.ClientSecret_Encrypted = xClientSecret
                xMySmartEInvoice_API_Credentials.ClientLoginOption = xClientLoginOption
                xMySmartEInvoice_API_Credentials.EInvoiceVersion = xEInvoiceVersion
                ' The base URL and the endpoint fields are stored separately. Nothing here joins
                ' them or checks that they form a usable address.
                xMySmartEInvoice_API_Credentials.APIBaseUrl = xAPIBaseUrl
                xMySmartEInvoice_API_Credentials.LoginAsTaxPayerSystemEndpoint = xLoginAsTaxPayerSystemEndpoint
                xMySmartEInvoice_API_Credentials.LoginAsIntermediarySystemEndpoint = xLoginAsIntermediarySystemEndpoint
                xMySmartEInvoice_API_Credentials.GetAllDocumentTypesEndpoint = xGetAllDocumentTypesEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentTypeEndpoint = xGetDocumentTypeEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentTypeVersionEndpoint = xGetDocumentTypeVersionEndpoint
                xMySmartEInvoice_API_Credentials.GetNotificationsEndpoint = xGetNotificationsEndpoint
                xMySmartEInvoice_API_Credentials.ValidateTaxpayerTINEndpoint = xValidateTaxpayerTINEndpoint
                xMySmartEInvoice_API_Credentials.SubmitDocumentsEndpoint = xSubmitDocumentsEndpoint
                xMySmartEInvoice_API_Credentials.CancelDocumentEndpoint = xCancelDocumentEndpoint
                xMySmartEInvoice_API_Credentials.RejectDocumentEndpoint = xRejectDocumentEndpoint
                xMySmartEInvoice_API_Credentials.GetRecentDocumentsEndpoint = xGetRecentDocumentsEndpoint
                xMySmartEInvoice_API_Credentials.GetSubmissionEndpoint = xGetSubmissionEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentEndpoint = xGetDocumentEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentDetailsEndpoint = xGetDocumentDetailsEndpoint
                xMySmartEInvoice_API_Credentials.SearchDocumentsEndpoint = xSearchDocumentsEndpoint


                Try
                    ' A new manager per row stops one project's store, company and credentials
                    ' from reaching the next row.
                    Dim xSmartEInvoiceTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
                    xSmartEInvoiceTaskManager.AcCompanyID = xAcCompanyID
                    xSmartEInvoiceTaskManager.AcEInvoiceProjectMID = xAcEInvoiceProjectMID
                    xSmartEInvoiceTaskManager.AcEInvoiceStoreID = xAcEInvoiceStoreID
                    xSmartEInvoiceTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    xSmartEInvoiceTaskManager.lblProgress = lblProgress
                    xSmartEInvoiceTaskManager.pbarMaster = pbarMaster
                    xSmartEInvoiceTaskManager.mmProcessLog = mmProcessLog
                    xSmartEInvoiceTaskManager.SyncErrorLog = SyncErrorLog
                    xSmartEInvoiceTaskManager.SyncBy = "PROCESS MANAGER"
                    ' The credentials are assigned before the task call, so the task runs with
                    ' this row's API settings.
                    xSmartEInvoiceTaskManager.MySmartEInvoice_API_Credentials = xMySmartEInvoice_API_Credentials
                    ' A False return is turned into an exception, so it stops the loop the same
                    ' way a thrown error does. The other task calls in this class are plain
                    ' statements, so for them only an exception ends the loop.
                    If xSmartEInvoiceTaskManager.DoTask_EINVOICE_CONSOLIDATE_GENERATE = False Then
                        ' The exception text is the manager log's whole content at this point, not
                        ' only the latest entry.
                        Throw New Exception(xSmartEInvoiceTaskManager.SyncErrorLog.ToString)
                    End If

                    ' This is skipped when the task throws or returns False, so on failure the
                    ' field keeps the reference it held before this row.
                    SyncErrorLog = xSmartEInvoiceTaskManager.SyncErrorLog

                    xSmartEInvoiceTaskManager = Nothing
                Catch ex As Exception
                    ' This message keeps the inner exception text, as the other methods do.
                    ' After a False return from the task, the line holds the manager's log
                    ' contents after the prefix.
                    Dim strMessage As String = $"Failed to process EINVOICE_CONSOLIDATE_GENERATE: {ex.Message}"
                    ' Wrapping ex keeps the task's own exception reachable as InnerException for
                    ' any handler above.
                    Throw New Exception(strMessage, ex)
                End Try


            Next

            ' This line is reached only when every row's task returned True.
            xResult = True
            Exit Try
        Catch ex As Exception
            ' The logged line carries the prefix and the message built in the inner Catch. A
            ' failure in the row reads before the inner Try is logged without any prefix.
            SyncErrorLog.AppendLine(ex.Message)
            xResult = False
            Exit Try
        Finally
            ' The connection is closed here before the result is returned, on both paths.
            SqlConnection.Close()
        End Try
        Return xResult
    End Function

    ''' <summary>
    ''' Runs every active e-invoice document-submit task. It follows the same row handling as the
    ''' consolidate-generate method, except that the task's result is not read. Only an exception
    ''' ends the run with False.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_DOCUMENTS_SUBMIT() As Boolean
        Dim xResult As Boolean = False
        Dim dtTask As New DataTable

        ' The connection is held open across all the rows and closed in Finally.
        Dim SqlConnection As SqlClient.SqlConnection
        SqlConnection = New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            SqlConnection.Open()
            Dim strSQL As String = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using SqlAdapter As New SqlDataAdapter(strSQL, SqlConnection)
                SqlAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                SqlAdapter.SelectCommand.CommandTimeout = 600
                ' The value sent is the member name EINVOICE_DOCUMENTS_SUBMIT.
                SqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_DOCUMENTS_SUBMIT.ToString)
                SqlAdapter.Fill(dtTask)
            End Using

            ' The rows are processed in order, and zero rows yield True.
            For Each dr As DataRow In dtTask.Rows
                Dim xAcEInvoiceProjectMID As String = dr("AcEInvoiceProjectMID").ToString
                Dim xAcEInvoiceTaskMID As String = dr("AcEInvoiceTaskMID").ToString
                Dim xAcCompanyID As String = dr("AcCompanyID").ToString
                ' A DBNull EffectiveDate throws here, outside the inner Try, and ends the method
                ' with False; the outer Catch logs it.
                Dim xEffectiveDate As Date = Convert.ToDateTime(dr("EffectiveDate"))
                ' The store ID is passed to the manager as read; a DBNull value becomes an empty
                ' string.
                Dim xAcEInvoiceStoreID As String = dr("AcEInvoiceStoreID").ToString
                '====Credentials
                Dim xClientID As String = dr("ClientID").ToString
                ' The secret is copied as read into the credentials object below.
                Dim xClientSecret As String = dr("ClientSecret").ToString
                Dim xClientLoginOption As String = dr("ClientLoginOption").ToString
                Dim xEInvoiceVersion As String = dr("EInvoiceVersion").ToString
                Dim xAPIBaseUrl As String = dr("APIBaseUrl").ToString
                Dim xLoginAsTaxPayerSystemEndpoint As String = dr("LoginAsTaxPayerSystemEndpoint").ToString
                Dim xLoginAsIntermediarySystemEndpoint As String = dr("LoginAsIntermediarySystemEndpoint").ToString
                Dim xGetAllDocumentTypesEndpoint As String = dr("GetAllDocumentTypesEndpoint").ToString
                Dim xGetDocumentTypeEndpoint As String = dr("GetDocumentTypeEndpoint").ToString
                Dim xGetDocumentTypeVersionEndpoint As String = dr("GetDocumentTypeVersionEndpoint").ToString
                Dim xGetNotificationsEndpoint As String = dr("GetNotificationsEndpoint").ToString
                Dim xValidateTaxpayerTINEndpoint As String = dr("ValidateTaxpayerTINEndpoint").ToString
                Dim xSubmitDocumentsEndpoint As String = dr("SubmitDocumentsEndpoint").ToString
                Dim xCancelDocumentEndpoint As String = dr("CancelDocumentEndpoint").ToString
                Dim xRejectDocumentEndpoint As String = dr("RejectDocumentEndpoint").ToString
                Dim xGetRecentDocumentsEndpoint As String = dr("GetRecentDocumentsEndpoint").ToString
                Dim xGetSubmissionEndpoint As String = dr("GetSubmissionEndpoint").ToString
                Dim xGetDocumentEndpoint As String = dr("GetDocumentEndpoint").ToString
                Dim xGetDocumentDetailsEndpoint As String = dr("GetDocumentDetailsEndpoint").ToString
                Dim xSearchDocumentsEndpoint As String = dr("SearchDocumentsEndpoint").ToString

                ' Each row gets its own credentials object, built only from that row's columns.
                Dim xMySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials

                xMySmartEInvoice_API_Credentials.ClientID = xClientID
                xMySmartEInvoice_API_Credentials.ClientSecret_Encrypted = xClientSecret
                xMySmartEInvoice_API_Credentials.ClientLoginOption = xClientLoginOption
                xMySmartEInvoice_API_Credentials.EInvoiceVersion = xEInvoiceVersion
                xMySmartEInvoice_API_Credentials.APIBaseUrl = xAPIBaseUrl
                xMySmartEInvoice_API_Credentials.LoginAsTaxPayerSystemEndpoint = xLoginAsTaxPayerSystemEndpoint
                xMySmartEInvoice_API_Credentials.LoginAsIntermediarySystemEndpoint = xLoginAsIntermediarySystemEndpoint
                xMySmartEInvoice_API_Credentials.GetAllDocumentTypesEndpoint = xGetAllDocumentTypesEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentTypeEndpoint = xGetDocumentTypeEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentTypeVersionEndpoint = xGetDocumentTypeVersionEndpoint
                xMySmartEInvoice_API_Credentials.GetNotificationsEndpoint = xGetNotificationsEndpoint
                xMySmartEInvoice_API_Credentials.ValidateTaxpayerTINEndpoint = xValidateTaxpayerTINEndpoint
                xMySmartEInvoice_API_Credentials.SubmitDocumentsEndpoint = xSubmitDocumentsEndpoint
                xMySmartEInvoice_API_Credentials.CancelDocumentEndpoint = xCancelDocumentEndpoint
                xMySmartEInvoice_API_Credentials.RejectDocumentEndpoint = xRejectDocumentEndpoint
                xMySmartEInvoice_API_Credentials.GetRecentDocumentsEndpoint = xGetRecentDocumentsEndpoint
                xMySmartEInvoice_API_Credentials.GetSubmissionEndpoint = xGetSubmissionEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentEndpoint = xGetDocumentEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentDetailsEndpoint = xGetDocumentDetailsEndpoint
                xMySmartEInvoice_API_Credentials.SearchDocumentsEndpoint = xSearchDocumentsEndpoint


                Try
                    ' The new manager receives this row's IDs, the shared objects, and the
                    ' credentials before the task runs.
                    Dim xSmartEInvoiceTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
                    xSmartEInvoiceTaskManager.AcCompanyID = xAcCompanyID
                    xSmartEInvoiceTaskManager.AcEInvoiceProjectMID = xAcEInvoiceProjectMID
                    xSmartEInvoiceTaskManager.AcEInvoiceStoreID = xAcEInvoiceStoreID
                    xSmartEInvoiceTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    xSmartEInvoiceTaskManager.lblProgress = lblProgress
                    xSmartEInvoiceTaskManager.pbarMaster = pbarMaster
                    xSmartEInvoiceTaskManager.mmProcessLog = mmProcessLog
                    xSmartEInvoiceTaskManager.SyncErrorLog = SyncErrorLog
                    xSmartEInvoiceTaskManager.SyncBy = "PROCESS MANAGER"
                    xSmartEInvoiceTaskManager.MySmartEInvoice_API_Credentials = xMySmartEInvoice_API_Credentials
                    ' This call is made as a statement, so a failed submission stops the loop only
                    ' if the task throws.
                    xSmartEInvoiceTaskManager.DoTask_EINVOICE_DOCUMENTS_SUBMIT()

                    ' The log is taken back only when the task completed without throwing.
                    SyncErrorLog = xSmartEInvoiceTaskManager.SyncErrorLog

                    xSmartEInvoiceTaskManager = Nothing
                Catch ex As Exception
                    ' Unlike the ALROVIK prefix, this one names the task, so the log line shows
                    ' which e-invoice step failed.
                    Dim strMessage As String = "Failed to process EINVOICE_DOCUMENTS_SUBMIT"
                    Throw New Exception(strMessage & ": " & ex.Message, ex)
                End Try


            Next

            ' This line is reached only when no row's task threw.
            xResult = True
            Exit Try
        Catch ex As Exception
            ' A failure from any row lands here as one line, and the later rows are not run on
            ' this call.
            SyncErrorLog.AppendLine(ex.Message)
            xResult = False
            Exit Try
        Finally
            ' The connection closes here on both the success and failure paths.
            SqlConnection.Close()
        End Try
        Return xResult
    End Function

    ''' <summary>
    ''' Runs every active e-invoice get-submission task. The row reads, credentials and manager
    ''' setup are the same as for the submit method. Only an exception from the task ends the run
    ''' with False.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_DOCUMENTS_GET_SUBMISSION() As Boolean
        Dim xResult As Boolean = False
        Dim dtTask As New DataTable

        ' The lookup connection stays open through the loop and is closed in Finally.
        Dim SqlConnection As SqlClient.SqlConnection
        SqlConnection = New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            SqlConnection.Open()
            Dim strSQL As String = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using SqlAdapter As New SqlDataAdapter(strSQL, SqlConnection)
                SqlAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                SqlAdapter.SelectCommand.CommandTimeout = 600
                ' The value sent is the member name EINVOICE_DOCUMENTS_GET_SUBMISSION.
                SqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_DOCUMENTS_GET_SUBMISSION.ToString)
                SqlAdapter.Fill(dtTask)
            End Using

            ' The rows run in order; with no rows the method returns True without calling any
            ' task.
            For Each dr As DataRow In dtTask.Rows
                Dim xAcEInvoiceProjectMID As String = dr("AcEInvoiceProjectMID").ToString
                Dim xAcEInvoiceTaskMID As String = dr("AcEInvoiceTaskMID").ToString
                Dim xAcCompanyID As String = dr("AcCompanyID").ToString
                ' A DBNull EffectiveDate throws outside the inner Try, ending the method with
                ' False; the outer Catch logs it.
                Dim xEffectiveDate As Date = Convert.ToDateTime(dr("EffectiveDate"))
                ' The store ID is passed on as text; a DBNull value becomes an empty string.
                Dim xAcEInvoiceStoreID As String = dr("AcEInvoiceStoreID").ToString
                '====Credentials
                Dim xClientID As String = dr("ClientID").ToString
                Dim xClientSecret As String = dr("ClientSecret").ToString
                Dim xClientLoginOption As String = dr("ClientLoginOption").ToString
                Dim xEInvoiceVersion As String = dr("EInvoiceVersion").ToString
                Dim xAPIBaseUrl As String = dr("APIBaseUrl").ToString
                Dim xLoginAsTaxPayerSystemEndpoint As String = dr("LoginAsTaxPayerSystemEndpoint").ToString
                Dim xLoginAsIntermediarySystemEndpoint As String = dr("LoginAsIntermediarySystemEndpoint").ToString
                Dim xGetAllDocumentTypesEndpoint As String = dr("GetAllDocumentTypesEndpoint").ToString
                Dim xGetDocumentTypeEndpoint As String = dr("GetDocumentTypeEndpoint").ToString
                Dim xGetDocumentTypeVersionEndpoint As String = dr("GetDocumentTypeVersionEndpoint").ToString
                Dim xGetNotificationsEndpoint As String = dr("GetNotificationsEndpoint").ToString
                Dim xValidateTaxpayerTINEndpoint As String = dr("ValidateTaxpayerTINEndpoint").ToString
                Dim xSubmitDocumentsEndpoint As String = dr("SubmitDocumentsEndpoint").ToString
                Dim xCancelDocumentEndpoint As String = dr("CancelDocumentEndpoint").ToString
                Dim xRejectDocumentEndpoint As String = dr("RejectDocumentEndpoint").ToString
                Dim xGetRecentDocumentsEndpoint As String = dr("GetRecentDocumentsEndpoint").ToString
                Dim xGetSubmissionEndpoint As String = dr("GetSubmissionEndpoint").ToString
                Dim xGetDocumentEndpoint As String = dr("GetDocumentEndpoint").ToString
                Dim xGetDocumentDetailsEndpoint As String = dr("GetDocumentDetailsEndpoint").ToString
                Dim xSearchDocumentsEndpoint As String = dr("SearchDocumentsEndpoint").ToString

                ' A separate credentials object per row keeps each project's endpoints apart.
                Dim xMySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials

                xMySmartEInvoice_API_Credentials.ClientID = xClientID
                xMySmartEInvoice_API_Credentials.ClientSecret_Encrypted = xClientSecret
                xMySmartEInvoice_API_Credentials.ClientLoginOption = xClientLoginOption
                xMySmartEInvoice_API_Credentials.EInvoiceVersion = xEInvoiceVersion
                xMySmartEInvoice_API_Credentials.APIBaseUrl = xAPIBaseUrl
                xMySmartEInvoice_API_Credentials.LoginAsTaxPayerSystemEndpoint = xLoginAsTaxPayerSystemEndpoint
                xMySmartEInvoice_API_Credentials.LoginAsIntermediarySystemEndpoint = xLoginAsIntermediarySystemEndpoint
                xMySmartEInvoice_API_Credentials.GetAllDocumentTypesEndpoint = xGetAllDocumentTypesEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentTypeEndpoint = xGetDocumentTypeEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentTypeVersionEndpoint = xGetDocumentTypeVersionEndpoint
                xMySmartEInvoice_API_Credentials.GetNotificationsEndpoint = xGetNotificationsEndpoint
                xMySmartEInvoice_API_Credentials.ValidateTaxpayerTINEndpoint = xValidateTaxpayerTINEndpoint
                xMySmartEInvoice_API_Credentials.SubmitDocumentsEndpoint = xSubmitDocumentsEndpoint
                xMySmartEInvoice_API_Credentials.CancelDocumentEndpoint = xCancelDocumentEndpoint
                xMySmartEInvoice_API_Credentials.RejectDocumentEndpoint = xRejectDocumentEndpoint
                xMySmartEInvoice_API_Credentials.GetRecentDocumentsEndpoint = xGetRecentDocumentsEndpoint
                xMySmartEInvoice_API_Credentials.GetSubmissionEndpoint = xGetSubmissionEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentEndpoint = xGetDocumentEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentDetailsEndpoint = xGetDocumentDetailsEndpoint
                xMySmartEInvoice_API_Credentials.SearchDocumentsEndpoint = xSearchDocumentsEndpoint


                Try
                    ' A fresh manager is created for each row; only the objects taken from this
                    ' class are shared between rows.
                    Dim xSmartEInvoiceTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
                    xSmartEInvoiceTaskManager.AcCompanyID = xAcCompanyID
                    xSmartEInvoiceTaskManager.AcEInvoiceProjectMID = xAcEInvoiceProjectMID
                    xSmartEInvoiceTaskManager.AcEInvoiceStoreID = xAcEInvoiceStoreID
                    xSmartEInvoiceTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    xSmartEInvoiceTaskManager.lblProgress = lblProgress
                    xSmartEInvoiceTaskManager.pbarMaster = pbarMaster
                    xSmartEInvoiceTaskManager.mmProcessLog = mmProcessLog
                    xSmartEInvoiceTaskManager.SyncErrorLog = SyncErrorLog
                    xSmartEInvoiceTaskManager.SyncBy = "PROCESS MANAGER"
                    xSmartEInvoiceTaskManager.MySmartEInvoice_API_Credentials = xMySmartEInvoice_API_Credentials
                    ' No result is read from this call, so only an exception counts as failure.
                    xSmartEInvoiceTaskManager.DoTask_EINVOICE_DOCUMENTS_GET_SUBMISSION()

                    ' This is skipped on the exception path, leaving the field as it was before
                    ' this row.
                    SyncErrorLog = xSmartEInvoiceTaskManager.SyncErrorLog

                    xSmartEInvoiceTaskManager = Nothing
                Catch ex As Exception
                    ' The prefix names this task, so the log shows it was the get-submission step
                    ' that failed.
                    Dim strMessage As String = "Failed to process EINVOICE_DOCUMENTS_GET_SUBMISSION"
                    ' Ends the loop at this row; the message of ex goes with it to the log.
                    Throw New Exception(strMessage & ": " & ex.Message, ex)
                End Try


            Next

            ' This line is reached only when every row's task completed without throwing.
            xResult = True
            Exit Try
        Catch ex As Exception
            ' One line is appended for the first failure only, since the loop has already stopped.
            SyncErrorLog.AppendLine(ex.Message)
            xResult = False
            Exit Try
        Finally
            ' The connection is closed here before the return, whatever the outcome.
            SqlConnection.Close()
        End Try
        Return xResult
    End Function

    ''' <summary>
    ''' Runs every active e-invoice company TIN validation task. The row handling is the same as for
    ''' the other e-invoice methods. The task's result is not read, so only an exception ends the
    ''' run with False.
    ''' </summary>
    Public Function DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_COMPANY() As Boolean
        Dim xResult As Boolean = False
        Dim dtTask As New DataTable

        ' The connection serves the lookup only and stays open until Finally.
        Dim SqlConnection As SqlClient.SqlConnection
        SqlConnection = New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            SqlConnection.Open()
            Dim strSQL As String = "pfGetAcEInvoiceProjectTaskAsForActiveAutoTask"
            Using SqlAdapter As New SqlDataAdapter(strSQL, SqlConnection)
                SqlAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                SqlAdapter.SelectCommand.CommandTimeout = 600
                ' The value sent is the member name EINVOICE_TIN_VALIDATION_COMPANY, which must
                ' match the stored task ID text.
                SqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_TIN_VALIDATION_COMPANY.ToString)
                SqlAdapter.Fill(dtTask)
            End Using

            ' Rows run one after another; zero rows give True.
            For Each dr As DataRow In dtTask.Rows
                Dim xAcEInvoiceProjectMID As String = dr("AcEInvoiceProjectMID").ToString
                Dim xAcEInvoiceTaskMID As String = dr("AcEInvoiceTaskMID").ToString
                Dim xAcCompanyID As String = dr("AcCompanyID").ToString
                ' A DBNull EffectiveDate throws outside the inner Try, ending the method with
                ' False; the outer Catch logs it.
                Dim xEffectiveDate As Date = Convert.ToDateTime(dr("EffectiveDate"))
                ' The store ID goes to the manager as read, and a null value becomes an empty
                ' string.
                Dim xAcEInvoiceStoreID As String = dr("AcEInvoiceStoreID").ToString
                '====Credentials
                Dim xClientID As String = dr("ClientID").ToString
                Dim xClientSecret As String = dr("ClientSecret").ToString
                Dim xClientLoginOption As String = dr("ClientLoginOption").ToString
                Dim xEInvoiceVersion As String = dr("EInvoiceVersion").ToString
                Dim xAPIBaseUrl As String = dr("APIBaseUrl").ToString
                Dim xLoginAsTaxPayerSystemEndpoint As String = dr("LoginAsTaxPayerSystemEndpoint").ToString
                Dim xLoginAsIntermediarySystemEndpoint As String = dr("LoginAsIntermediarySystemEndpoint").ToString
                Dim xGetAllDocumentTypesEndpoint As String = dr("GetAllDocumentTypesEndpoint").ToString
                Dim xGetDocumentTypeEndpoint As String = dr("GetDocumentTypeEndpoint").ToString
                Dim xGetDocumentTypeVersionEndpoint As String = dr("GetDocumentTypeVersionEndpoint").ToString
                Dim xGetNotificationsEndpoint As String = dr("GetNotificationsEndpoint").ToString
                Dim xValidateTaxpayerTINEndpoint As String = dr("ValidateTaxpayerTINEndpoint").ToString
                Dim xSubmitDocumentsEndpoint As String = dr("SubmitDocumentsEndpoint").ToString
                Dim xCancelDocumentEndpoint As String = dr("CancelDocumentEndpoint").ToString
                Dim xRejectDocumentEndpoint As String = dr("RejectDocumentEndpoint").ToString
                Dim xGetRecentDocumentsEndpoint As String = dr("GetRecentDocumentsEndpoint").ToString
                Dim xGetSubmissionEndpoint As String = dr("GetSubmissionEndpoint").ToString
                Dim xGetDocumentEndpoint As String = dr("GetDocumentEndpoint").ToString
                Dim xGetDocumentDetailsEndpoint As String = dr("GetDocumentDetailsEndpoint").ToString
                Dim xSearchDocumentsEndpoint As String = dr("SearchDocumentsEndpoint").ToString

                ' This row's API settings are gathered into their own object and passed to the
                ' manager below.
                Dim xMySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials

                xMySmartEInvoice_API_Credentials.ClientID = xClientID
                xMySmartEInvoice_API_Credentials.ClientSecret_Encrypted = xClientSecret
                xMySmartEInvoice_API_Credentials.ClientLoginOption = xClientLoginOption
                xMySmartEInvoice_API_Credentials.EInvoiceVersion = xEInvoiceVersion
                xMySmartEInvoice_API_Credentials.APIBaseUrl = xAPIBaseUrl
                xMySmartEInvoice_API_Credentials.LoginAsTaxPayerSystemEndpoint = xLoginAsTaxPayerSystemEndpoint
                xMySmartEInvoice_API_Credentials.LoginAsIntermediarySystemEndpoint = xLoginAsIntermediarySystemEndpoint
                xMySmartEInvoice_API_Credentials.GetAllDocumentTypesEndpoint = xGetAllDocumentTypesEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentTypeEndpoint = xGetDocumentTypeEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentTypeVersionEndpoint = xGetDocumentTypeVersionEndpoint
                xMySmartEInvoice_API_Credentials.GetNotificationsEndpoint = xGetNotificationsEndpoint
                xMySmartEInvoice_API_Credentials.ValidateTaxpayerTINEndpoint = xValidateTaxpayerTINEndpoint
                xMySmartEInvoice_API_Credentials.SubmitDocumentsEndpoint = xSubmitDocumentsEndpoint
                xMySmartEInvoice_API_Credentials.CancelDocumentEndpoint = xCancelDocumentEndpoint
                xMySmartEInvoice_API_Credentials.RejectDocumentEndpoint = xRejectDocumentEndpoint
                xMySmartEInvoice_API_Credentials.GetRecentDocumentsEndpoint = xGetRecentDocumentsEndpoint
                xMySmartEInvoice_API_Credentials.GetSubmissionEndpoint = xGetSubmissionEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentEndpoint = xGetDocumentEndpoint
                xMySmartEInvoice_API_Credentials.GetDocumentDetailsEndpoint = xGetDocumentDetailsEndpoint
                xMySmartEInvoice_API_Credentials.SearchDocumentsEndpoint = xSearchDocumentsEndpoint


                Try
                    ' Each row gets a new manager, so company and store settings do not leak
                    ' between rows.
                    Dim xSmartEInvoiceTaskManager As New SmartEInvoiceTaskManager(FAcDBConnection)
                    xSmartEInvoiceTaskManager.AcCompanyID = xAcCompanyID
                    xSmartEInvoiceTaskManager.AcEInvoiceProjectMID = xAcEInvoiceProjectMID
                    xSmartEInvoiceTaskManager.AcEInvoiceStoreID = xAcEInvoiceStoreID
                    xSmartEInvoiceTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    xSmartEInvoiceTaskManager.lblProgress = lblProgress
                    xSmartEInvoiceTaskManager.pbarMaster = pbarMaster
                    xSmartEInvoiceTaskManager.mmProcessLog = mmProcessLog
                    xSmartEInvoiceTaskManager.SyncErrorLog = SyncErrorLog
                    xSmartEInvoiceTaskManager.SyncBy = "PROCESS MANAGER"
                    xSmartEInvoiceTaskManager.MySmartEInvoice_API_Credentials = xMySmartEInvoice_API_Credentials
                    ' Only an exception from this call stops the loop and makes the method return
                    ' False.
                    xSmartEInvoiceTaskManager.DoTask_EINVOICE_TIN_VALIDATION_COMPANY()

                    ' On success the field takes the manager's log before the next row begins.
                    SyncErrorLog = xSmartEInvoiceTaskManager.SyncErrorLog

                    xSmartEInvoiceTaskManager = Nothing
                Catch ex As Exception
                    ' The prefix names the TIN validation task, so its failures can be told apart
                    ' in the log.
                    Dim strMessage As String = "Failed to process EINVOICE_TIN_VALIDATION_COMPANY"
                    Throw New Exception(strMessage & ": " & ex.Message, ex)
                End Try


            Next

            ' This line is reached only when every row completed without an exception.
            xResult = True
            Exit Try
        Catch ex As Exception
            ' Only the top-level message is logged; the wrapped inner exception is not written
            ' out.
            SyncErrorLog.AppendLine(ex.Message)
            xResult = False
            Exit Try
        Finally
            ' The connection is closed on both paths before the result is returned.
            SqlConnection.Close()
        End Try
        Return xResult
    End Function

End Class

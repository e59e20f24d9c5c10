' Runs scheduled spreadsheet imports for two sources, BRAVATEC and FENNEVEX, with one method per
' document kind, such as customer invoices or supplier debit notes. All eight methods follow the
' same path. Each one calls the stored procedure pfGetIntegrationProjectTaskAsForActiveAutoTask
' with an IntegrationTaskEnum member name as its only parameter. Then, for each returned row, it
' builds a fresh SmartIntegrationTaskManager, copies that row's company, project, path, service
' and file-format settings into it, and calls the matching DoTask_ method. This manager's trigger
' method, progress controls and SyncErrorLog are handed to every task, so all tasks report into
' the same log and controls. No method here calls another, and each one opens and closes its own
' connection.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports DevExpress.Spreadsheet
Imports SmartAccLibrary
Imports System.Net.Mail
Imports System.Data.SqlTypes

Imports StimulsoftHelper
Imports CsvHelper
Imports CsvHelper.Configuration
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports Newtonsoft.Json
Imports SmartAccLibrary.SmartGlobal

Imports GalsaroAPIRestClient.SalesOrder
Imports GalsaroAPIRestClient.SalesOrderSetDeliveryStatus


Imports BoostApiSDK.Client
Imports BoostApiSDK.Client.Authentication
Imports BoostApiSDK.Api
Imports BoostApiSDK.Model

Imports SmartGrabFoodIntegration.GrabFoodIntegration
Imports SmartGrabFoodIntegration.SmartGrabFoodBase
Imports Atp.Ftp
Imports System.Dynamic
Imports SmartAccLibrary.SmartEInvoiceManager
Imports SmartEInvoiceRestClient.Model_
Imports System.ComponentModel.DataAnnotations
Imports System.Globalization.DateTimeStyles
Imports SmartEInvoiceRestClient


Partial Public Class SmartSyncManager


#Region "Properties"

#End Region


#Region "SmartIntegrationTaskManager Related"


#Region "BRAVATEC"
    ''' <summary>
    ''' Runs every active automatic BRAVATEC customer invoice import task, one per returned row, in
    ''' the order the procedure returns them. Returns True when every row ran without an exception,
    ''' including when there are none, and False at the first failure.
    ''' </summary>
    Public Function DoProcess_BRAVATEC_IMPORT_CUS_INVOICE() As Boolean
        ' Starts False and becomes True only after the whole loop has finished, so an exception at
        ' any point leaves it False.
        Dim nResult As Boolean = False


        'Get All Task linked with the Project
        Dim dtTask As DataTable = New DataTable
        ' The connection is created before the Try so the Finally can reach it. Calling Close on a
        ' SqlConnection that never opened does not throw, so a failed Open still ends in the
        ' Catch.
        Dim ocon As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' The connection is opened here so that Fill below uses it and leaves it open, because
            ' Fill only closes connections it opened itself. The Finally is what closes it.
            ocon.Open()
            Dim sql As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As SqlDataAdapter = New SqlDataAdapter(sql, ocon)
                ' StoredProcedure makes the adapter treat the sql string as a procedure name
                ' rather than as query text.
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 10 * 60 is 600 seconds, so the procedure may run for up to ten minutes before
                ' SqlClient raises a timeout. That timeout lands in the outer Catch, and the
                ' method returns False.
                da.SelectCommand.CommandTimeout = 10 * 60
                ' An enum's ToString gives its member name, here the text
                ' BRAVATEC_IMPORT_CUS_INVOICE. That is the only value sent, so any further
                ' filtering of rows happens inside the procedure.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVATEC_IMPORT_CUS_INVOICE.ToString)
                ' Fill creates the table's columns from the result set and adds one DataRow per
                ' result row. A result with no rows leaves dtTask empty, and the loop below then
                ' does nothing.
                da.Fill(dtTask)
            End Using

            ' Rows run one at a time in table order. Suppose there are three rows and the second
            ' task throws. The first import completes, the second exception is wrapped and
            ' rethrown, and the third row never runs. The method returns False with one line added
            ' to SyncErrorLog.
            For Each r As DataRow In dtTask.Rows
                ' A NULL column becomes an empty string through DBNull.ToString, so unset settings
                ' reach the task as "" rather than Nothing. A column missing from the result set
                ' throws here, outside the inner Try, and the outer Catch logs it.
                Dim strIntegrationProjectMID As String = r("AcIntegrationProjectMID").ToString
                Dim strTaskMID As String = r("AcIntegrationTaskMID").ToString
                Dim strCurrentAcCompanyID As String = r("AcCompanyID").ToString

                ' No trimming or checking is done on these settings. Whatever text the row holds,
                ' including stray spaces, is exactly what the task receives.
                Dim newImportPath As String = r("FileImportDirectory").ToString
                Dim newServiceUrl As String = r("ServiceUrl").ToString
                Dim newServiceUsername As String = r("ServiceUsername").ToString
                Dim newServicePassword As String = r("ServicePassword").ToString
                Dim newTaskMethod As String = r("TaskMethod").ToString
                Dim newTaskType As String = r("TaskType").ToString
                Dim newFileFormatFileName As String = r("FileFormatFileName").ToString
                Dim newFileFormatType As String = r("FileFormatType").ToString
                Dim newCSVDelimiter As String = r("CSVDelimiter").ToString

                Try
                    ' A new manager is built for each row, so one row's settings cannot carry over
                    ' into the next. It is constructed from the same FAcDBConnection whose
                    ' connection string was used for the task query above.
                    Dim fnTask As New SmartIntegrationTaskManager(FAcDBConnection)

                    With fnTask
                        'Mandatory Properties 
                        .AcCompanyID = strCurrentAcCompanyID
                        ' Every property is assigned before DoTask_BRAVATEC_IMPORT_CUS_INVOICE is
                        ' called, so the task starts with this row's values in place.
                        .AcIntegrationProjectMID = strIntegrationProjectMID

                        'Trigger Method
                        .MySyncTriggerMethod = MySyncTriggerMethod

                        'Callers can show progress by lblProgress
                        .lblProgress = lblProgress
                        ' The progress bar and process log are handed to every task in the loop,
                        ' so successive rows report through the same controls as this manager.
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = Me.SyncErrorLog 'Connect both together.

                        'Log info
                        .SyncBy = "PROCESS MANAGER"

                        'Complete Integration
                        .ImportPath = newImportPath
                        .ServiceUrl = newServiceUrl
                        .ServiceUsername = newServiceUsername
                        .ServicePassword = newServicePassword
                        ' TaskMethod and TaskType are passed on as plain text. This method does
                        ' not inspect them; any branching on them happens in the task.
                        .TaskMethod = newTaskMethod
                        .TaskType = newTaskType
                        .FileFormatFileName = newFileFormatFileName
                        .FileFormatType = newFileFormatType
                        .CSVDelimiter = newCSVDelimiter

                        ' This call performs the import for the row. If it throws, the remaining
                        ' lines of the With block are skipped and control goes to the inner Catch.
                        .DoTask_BRAVATEC_IMPORT_CUS_INVOICE()


                        ' Copies the task's log reference back. If the task replaced its
                        ' SyncErrorLog with another object, this manager now holds that object.
                        ' The line runs only when the task returns normally.
                        Me.SyncErrorLog = .SyncErrorLog
                    End With

                    ' Drops the task reference before the next row. On an exception this line is
                    ' skipped, and the variable goes out of scope with the Try block anyway.
                    fnTask = Nothing
                Catch ex As Exception
                    ' The wrapped exception keeps ex as its InnerException, so the original stack
                    ' trace can still be reached even though only the combined message is logged.
                    Dim errMsg As String = "Failed to import from BRAVATEC Customer Invoice Excel files"
                    ' Rethrowing ends the For Each, so rows after the failing one do not run in
                    ' this call, and the outer Catch turns it into a False return. The outer Catch
                    ' appends this fixed text, with the caught exception's own message, to
                    ' SyncErrorLog.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            ' True is set after the loop rather than inside it, so a partial run can never report
            ' success.
            nResult = True

        Catch ex As Exception
            ' Any failure ends here and is appended to SyncErrorLog. That covers an open or fill
            ' error, a column missing from a task row, and a task failure rethrown by the inner
            ' Catch.
            Me.SyncErrorLog.AppendLine(ex.Message)
            ' nResult cannot be True at this point, because True is only assigned after the loop.
            ' The assignment keeps the failure outcome explicit.
            nResult = False
        Finally
            ' Runs on every path, so the connection is closed whether the imports succeeded, a
            ' task failed or Open itself failed.
            ocon.Close()
        End Try

        ' The caller only gets this flag. Any details of a failure are in SyncErrorLog.
        Return nResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_BRAVATEC_IMPORT_CUS_INVOICE, for active BRAVATEC customer credit note
    ''' tasks. The first failing row stops the rest and the method returns False.
    ''' </summary>
    Public Function DoProcess_BRAVATEC_IMPORT_CUS_CREDIT_NOTE() As Boolean
        ' The result stays False unless every credit-note row completes.
        Dim nResult As Boolean = False


        'Get All Task linked with the Project
        Dim dtTask As DataTable = New DataTable
        ' A separate connection for the credit-note query, independent of any connection the other
        ' DoProcess methods used.
        Dim ocon As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ocon.Open()
            Dim sql As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            ' The timeout is the same 600 seconds, and the procedure is the same one the customer
            ' invoice method queries. Only the enum name passed differs.
            Using da As SqlDataAdapter = New SqlDataAdapter(sql, ocon)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 10 * 60
                ' BRAVATEC_IMPORT_CUS_CREDIT_NOTE selects the credit-note task rows. Those rows
                ' are then run through DoTask_BRAVATEC_IMPORT_CUS_CN, which uses the short CN form
                ' in its name.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVATEC_IMPORT_CUS_CREDIT_NOTE.ToString)
                da.Fill(dtTask)
            End Using

            ' Each row's columns are read before the inner Try. A missing column therefore fails
            ' the whole method through the outer Catch, and the logged message then lacks the
            ' credit-note wording added below.
            For Each r As DataRow In dtTask.Rows
                Dim strIntegrationProjectMID As String = r("AcIntegrationProjectMID").ToString
                Dim strTaskMID As String = r("AcIntegrationTaskMID").ToString
                Dim strCurrentAcCompanyID As String = r("AcCompanyID").ToString

                Dim newImportPath As String = r("FileImportDirectory").ToString
                Dim newServiceUrl As String = r("ServiceUrl").ToString
                Dim newServiceUsername As String = r("ServiceUsername").ToString
                Dim newServicePassword As String = r("ServicePassword").ToString
                Dim newTaskMethod As String = r("TaskMethod").ToString
                Dim newTaskType As String = r("TaskType").ToString
                Dim newFileFormatFileName As String = r("FileFormatFileName").ToString
                Dim newFileFormatType As String = r("FileFormatType").ToString
                Dim newCSVDelimiter As String = r("CSVDelimiter").ToString

                Try
                    ' A fresh manager is created for each credit-note row, and nothing from the
                    ' previous row's task object is reused.
                    Dim fnTask As New SmartIntegrationTaskManager(FAcDBConnection)

                    With fnTask
                        'Mandatory Properties 
                        .AcCompanyID = strCurrentAcCompanyID
                        .AcIntegrationProjectMID = strIntegrationProjectMID

                        'Trigger Method
                        .MySyncTriggerMethod = MySyncTriggerMethod

                        'Callers can show progress by lblProgress
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = Me.SyncErrorLog 'Connect both together.

                        'Log info
                        .SyncBy = "PROCESS MANAGER"

                        'Complete Integration
                        .ImportPath = newImportPath
                        .ServiceUrl = newServiceUrl
                        .ServiceUsername = newServiceUsername
                        .ServicePassword = newServicePassword
                        .TaskMethod = newTaskMethod
                        .TaskType = newTaskType
                        .FileFormatFileName = newFileFormatFileName
                        .FileFormatType = newFileFormatType
                        .CSVDelimiter = newCSVDelimiter

                        ' Runs the credit-note import with this row's settings. If it throws, the
                        ' Catch below wraps the error with credit-note wording.
                        .DoTask_BRAVATEC_IMPORT_CUS_CN()


                        ' Picks up the task's log object again, so later rows and the caller see
                        ' the same log.
                        Me.SyncErrorLog = .SyncErrorLog
                    End With

                    fnTask = Nothing
                Catch ex As Exception
                    Dim errMsg As String = "Failed to import from BRAVATEC Customer Credit Note Excel files"
                    ' For example, if the task throws with the message File not found, the logged
                    ' line reads: Failed to import from BRAVATEC Customer Credit Note Excel files:
                    ' File not found.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached only after the last credit-note row returned without throwing.
            nResult = True

        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            nResult = False
        Finally
            ' Closes the connection on success and on failure alike.
            ocon.Close()
        End Try

        Return nResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_BRAVATEC_IMPORT_CUS_INVOICE, for active BRAVATEC customer debit note
    ''' tasks. It returns True on no rows and False at the first failure.
    ''' </summary>
    Public Function DoProcess_BRAVATEC_IMPORT_CUS_DEBIT_NOTE() As Boolean
        ' False until every debit-note row has run.
        Dim nResult As Boolean = False


        'Get All Task linked with the Project
        Dim dtTask As DataTable = New DataTable
        ' Because each DoProcess method opens its own SqlConnection, calling several of them one
        ' after another opens and closes one connection per call.
        Dim ocon As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ocon.Open()
            Dim sql As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As SqlDataAdapter = New SqlDataAdapter(sql, ocon)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' Six hundred seconds, the same limit as the other task queries here.
                da.SelectCommand.CommandTimeout = 10 * 60
                ' The DEBIT_NOTE enum name selects the rows; they are handed to
                ' DoTask_BRAVATEC_IMPORT_CUS_DN below.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVATEC_IMPORT_CUS_DEBIT_NOTE.ToString)
                da.Fill(dtTask)
            End Using

            ' Rows are processed in the order the procedure returned them. A debit-note failure on
            ' any row stops the rows after it.
            For Each r As DataRow In dtTask.Rows
                Dim strIntegrationProjectMID As String = r("AcIntegrationProjectMID").ToString
                Dim strTaskMID As String = r("AcIntegrationTaskMID").ToString
                Dim strCurrentAcCompanyID As String = r("AcCompanyID").ToString

                Dim newImportPath As String = r("FileImportDirectory").ToString
                Dim newServiceUrl As String = r("ServiceUrl").ToString
                Dim newServiceUsername As String = r("ServiceUsername").ToString
                Dim newServicePassword As String = r("ServicePassword").ToString
                Dim newTaskMethod As String = r("TaskMethod").ToString
                Dim newTaskType As String = r("TaskType").ToString
                Dim newFileFormatFileName As String = r("FileFormatFileName").ToString
                Dim newFileFormatType As String = r("FileFormatType").ToString
                Dim newCSVDelimiter As String = r("CSVDelimiter").ToString

                Try
                    ' A new task manager is built for each debit-note row, sharing only the
                    ' database settings, the controls and the log with this manager.
                    Dim fnTask As New SmartIntegrationTaskManager(FAcDBConnection)

                    With fnTask
                        'Mandatory Properties 
                        .AcCompanyID = strCurrentAcCompanyID
                        .AcIntegrationProjectMID = strIntegrationProjectMID

                        'Trigger Method
                        .MySyncTriggerMethod = MySyncTriggerMethod

                        'Callers can show progress by lblProgress
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        ' Only the log is shared by reference in both directions: it is passed in
                        ' here and read back after the call. The other properties flow one way,
                        ' into the task.
                        .SyncErrorLog = Me.SyncErrorLog 'Connect both together.

                        'Log info
                        .SyncBy = "PROCESS MANAGER"

                        'Complete Integration
                        .ImportPath = newImportPath
                        .ServiceUrl = newServiceUrl
                        .ServiceUsername = newServiceUsername
                        .ServicePassword = newServicePassword
                        .TaskMethod = newTaskMethod
                        .TaskType = newTaskType
                        .FileFormatFileName = newFileFormatFileName
                        .FileFormatType = newFileFormatType
                        .CSVDelimiter = newCSVDelimiter

                        ' Performs the debit-note import for this row using the settings assigned
                        ' above.
                        .DoTask_BRAVATEC_IMPORT_CUS_DN()


                        ' Skipped if DoTask_BRAVATEC_IMPORT_CUS_DN throws. In that case
                        ' Me.SyncErrorLog keeps the object it held before this row.
                        Me.SyncErrorLog = .SyncErrorLog
                    End With

                    fnTask = Nothing
                Catch ex As Exception
                    Dim errMsg As String = "Failed to import from BRAVATEC Customer Debit Note Excel files"
                    ' The original exception stays as InnerException, and only the combined
                    ' message reaches SyncErrorLog through the outer Catch.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            ' Also reached when the procedure returned no debit-note rows.
            nResult = True

        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            nResult = False
        Finally
            ' Closes the query connection whether or not the imports succeeded.
            ocon.Close()
        End Try

        Return nResult
    End Function
#End Region

#Region "BRAVATEC Supplier Invoice"
    ''' <summary>
    ''' Same flow as DoProcess_BRAVATEC_IMPORT_CUS_INVOICE, for active BRAVATEC supplier invoice
    ''' tasks. It returns True on no rows and False at the first failure.
    ''' </summary>
    Public Function DoProcess_BRAVATEC_IMPORT_SUP_INVOICE() As Boolean
        ' Initial result for the supplier invoice run, changed to True only at the end of the
        ' loop.
        Dim nResult As Boolean = False


        'Get All Task linked with the Project
        Dim dtTask As DataTable = New DataTable
        Dim ocon As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' An Open failure, such as a wrong connection string, is caught below, so the method
            ' returns False instead of throwing.
            ocon.Open()
            Dim sql As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As SqlDataAdapter = New SqlDataAdapter(sql, ocon)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 10 * 60
                ' The supplier invoice key is the only thing that separates this query from the
                ' customer ones. The procedure and the columns read are the same.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVATEC_IMPORT_SUP_INVOICE.ToString)
                da.Fill(dtTask)
            End Using

            ' Each supplier invoice row is one task configuration, and rows run strictly one after
            ' another.
            For Each r As DataRow In dtTask.Rows
                Dim strIntegrationProjectMID As String = r("AcIntegrationProjectMID").ToString
                Dim strTaskMID As String = r("AcIntegrationTaskMID").ToString
                Dim strCurrentAcCompanyID As String = r("AcCompanyID").ToString

                Dim newImportPath As String = r("FileImportDirectory").ToString
                Dim newServiceUrl As String = r("ServiceUrl").ToString
                Dim newServiceUsername As String = r("ServiceUsername").ToString
                Dim newServicePassword As String = r("ServicePassword").ToString
                Dim newTaskMethod As String = r("TaskMethod").ToString
                Dim newTaskType As String = r("TaskType").ToString
                Dim newFileFormatFileName As String = r("FileFormatFileName").ToString
                Dim newFileFormatType As String = r("FileFormatType").ToString
                Dim newCSVDelimiter As String = r("CSVDelimiter").ToString

                Try
                    ' A fresh manager is created for each supplier invoice row.
                    Dim fnTask As New SmartIntegrationTaskManager(FAcDBConnection)

                    With fnTask
                        'Mandatory Properties 
                        .AcCompanyID = strCurrentAcCompanyID
                        .AcIntegrationProjectMID = strIntegrationProjectMID

                        'Trigger Method
                        .MySyncTriggerMethod = MySyncTriggerMethod

                        'Callers can show progress by lblProgress
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        ' The log is passed in so that supplier invoice messages collect alongside
                        ' those of any earlier rows.
                        .SyncErrorLog = Me.SyncErrorLog 'Connect both together.

                        'Log info
                        .SyncBy = "PROCESS MANAGER"

                        'Complete Integration
                        .ImportPath = newImportPath
                        .ServiceUrl = newServiceUrl
                        .ServiceUsername = newServiceUsername
                        .ServicePassword = newServicePassword
                        .TaskMethod = newTaskMethod
                        .TaskType = newTaskType
                        .FileFormatFileName = newFileFormatFileName
                        .FileFormatType = newFileFormatType
                        .CSVDelimiter = newCSVDelimiter

                        ' Runs the supplier invoice import. Any exception from it goes to the
                        ' Catch below and stops the loop.
                        .DoTask_BRAVATEC_IMPORT_SUP_INVOICE()

                        ' Runs only after a normal return, bringing the task's log reference back
                        ' to this manager.
                        Me.SyncErrorLog = .SyncErrorLog
                    End With

                    fnTask = Nothing
                Catch ex As Exception
                    Dim errMsg As String = "Failed to import from BRAVATEC Supplier Invoice Excel files"
                    ' The message gets supplier invoice wording in front of the task's own text,
                    ' and the InnerException keeps the full original error.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            ' Success means every supplier invoice row was run; an empty result also counts as
            ' success.
            nResult = True

        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            nResult = False
        Finally
            ' The connection is always closed here, including after a task failure.
            ocon.Close()
        End Try

        Return nResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_BRAVATEC_IMPORT_CUS_INVOICE, for active BRAVATEC supplier credit note
    ''' tasks. It returns True on no rows and False at the first failure.
    ''' </summary>
    Public Function DoProcess_BRAVATEC_IMPORT_SUP_CREDIT_NOTE() As Boolean
        ' Supplier credit-note run result, False until the loop completes.
        Dim nResult As Boolean = False


        'Get All Task linked with the Project
        Dim dtTask As DataTable = New DataTable
        Dim ocon As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' The query connection is opened before the adapter so that it stays open through
            ' Fill.
            ocon.Open()
            Dim sql As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As SqlDataAdapter = New SqlDataAdapter(sql, ocon)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 10 * 60
                ' The SUP_CREDIT_NOTE enum name selects the rows; they are handed to
                ' DoTask_BRAVATEC_IMPORT_SUP_CN below.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVATEC_IMPORT_SUP_CREDIT_NOTE.ToString)
                da.Fill(dtTask)
            End Using

            ' Rows run in procedure order, and the first supplier credit-note failure ends the
            ' loop.
            For Each r As DataRow In dtTask.Rows
                Dim strIntegrationProjectMID As String = r("AcIntegrationProjectMID").ToString
                Dim strTaskMID As String = r("AcIntegrationTaskMID").ToString
                Dim strCurrentAcCompanyID As String = r("AcCompanyID").ToString

                Dim newImportPath As String = r("FileImportDirectory").ToString
                Dim newServiceUrl As String = r("ServiceUrl").ToString
                Dim newServiceUsername As String = r("ServiceUsername").ToString
                Dim newServicePassword As String = r("ServicePassword").ToString
                Dim newTaskMethod As String = r("TaskMethod").ToString
                Dim newTaskType As String = r("TaskType").ToString
                Dim newFileFormatFileName As String = r("FileFormatFileName").ToString
                Dim newFileFormatType As String = r("FileFormatType").ToString
                Dim newCSVDelimiter As String = r("CSVDelimiter").ToString

                Try
                    ' A fresh manager is created for each supplier credit-note row.
                    Dim fnTask As New SmartIntegrationTaskManager(FAcDBConnection)

                    With fnTask
                        'Mandatory Properties 
                        .AcCompanyID = strCurrentAcCompanyID
                        .AcIntegrationProjectMID = strIntegrationProjectMID

                        'Trigger Method
                        .MySyncTriggerMethod = MySyncTriggerMethod

                        'Callers can show progress by lblProgress
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = Me.SyncErrorLog 'Connect both together.

                        'Log info
                        .SyncBy = "PROCESS MANAGER"

                        'Complete Integration
                        .ImportPath = newImportPath
                        .ServiceUrl = newServiceUrl
                        .ServiceUsername = newServiceUsername
                        .ServicePassword = newServicePassword
                        .TaskMethod = newTaskMethod
                        .TaskType = newTaskType
                        .FileFormatFileName = newFileFormatFileName
                        .FileFormatType = newFileFormatType
                        .CSVDelimiter = newCSVDelimiter

                        ' Performs the supplier credit-note import for this row.
                        .DoTask_BRAVATEC_IMPORT_SUP_CN()


                        ' Brings the task's log reference back after a successful run.
                        Me.SyncErrorLog = .SyncErrorLog
                    End With

                    fnTask = Nothing
                Catch ex As Exception
                    Dim errMsg As String = "Failed to import from BRAVATEC Supplier Credit Note Excel files"
                    ' Wraps the failure with supplier credit-note wording and rethrows, so the
                    ' outer Catch logs it and the method returns False.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached only when no supplier credit-note row threw.
            nResult = True

        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            nResult = False
        Finally
            ' Closes the connection on every path out of the Try.
            ocon.Close()
        End Try

        Return nResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_BRAVATEC_IMPORT_CUS_INVOICE, for active BRAVATEC supplier debit note
    ''' tasks. It returns True on no rows and False at the first failure.
    ''' </summary>
    Public Function DoProcess_BRAVATEC_IMPORT_SUP_DEBIT_NOTE() As Boolean
        ' Supplier debit-note run result, False until every row completes.
        Dim nResult As Boolean = False


        'Get All Task linked with the Project
        Dim dtTask As DataTable = New DataTable
        Dim ocon As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' Opened before Fill so the adapter reuses this connection rather than opening its
            ' own.
            ocon.Open()
            Dim sql As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As SqlDataAdapter = New SqlDataAdapter(sql, ocon)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 10 * 60
                ' The SUP_DEBIT_NOTE enum name selects the rows; they are handed to
                ' DoTask_BRAVATEC_IMPORT_SUP_DN below.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVATEC_IMPORT_SUP_DEBIT_NOTE.ToString)
                da.Fill(dtTask)
            End Using

            ' Rows run in procedure order, and the first supplier debit-note failure ends the
            ' loop.
            For Each r As DataRow In dtTask.Rows
                Dim strIntegrationProjectMID As String = r("AcIntegrationProjectMID").ToString
                Dim strTaskMID As String = r("AcIntegrationTaskMID").ToString
                Dim strCurrentAcCompanyID As String = r("AcCompanyID").ToString

                Dim newImportPath As String = r("FileImportDirectory").ToString
                Dim newServiceUrl As String = r("ServiceUrl").ToString
                Dim newServiceUsername As String = r("ServiceUsername").ToString
                Dim newServicePassword As String = r("ServicePassword").ToString
                Dim newTaskMethod As String = r("TaskMethod").ToString
                Dim newTaskType As String = r("TaskType").ToString
                Dim newFileFormatFileName As String = r("FileFormatFileName").ToString
                Dim newFileFormatType As String = r("FileFormatType").ToString
                Dim newCSVDelimiter As String = r("CSVDelimiter").ToString

                Try
                    ' A fresh manager is created for each supplier debit-note row.
                    Dim fnTask As New SmartIntegrationTaskManager(FAcDBConnection)

                    With fnTask
                        'Mandatory Properties 
                        .AcCompanyID = strCurrentAcCompanyID
                        .AcIntegrationProjectMID = strIntegrationProjectMID

                        'Trigger Method
                        .MySyncTriggerMethod = MySyncTriggerMethod

                        'Callers can show progress by lblProgress
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = Me.SyncErrorLog 'Connect both together.

                        'Log info
                        .SyncBy = "PROCESS MANAGER"

                        'Complete Integration
                        .ImportPath = newImportPath
                        .ServiceUrl = newServiceUrl
                        .ServiceUsername = newServiceUsername
                        .ServicePassword = newServicePassword
                        .TaskMethod = newTaskMethod
                        .TaskType = newTaskType
                        .FileFormatFileName = newFileFormatFileName
                        .FileFormatType = newFileFormatType
                        .CSVDelimiter = newCSVDelimiter

                        ' Performs the supplier debit-note import using this row's directory,
                        ' service and file-format settings.
                        .DoTask_BRAVATEC_IMPORT_SUP_DN()

                        ' Brings the task's log reference back; this is skipped when the import
                        ' throws.
                        Me.SyncErrorLog = .SyncErrorLog
                    End With

                    fnTask = Nothing
                Catch ex As Exception
                    Dim errMsg As String = "Failed to import from BRAVATEC Supplier Debit Note Excel files"
                    ' Wraps the failure with supplier debit-note wording, then rethrows to the
                    ' outer Catch.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached only when every supplier debit-note row returned normally.
            nResult = True

        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            nResult = False
        Finally
            ' Closes the query connection whether or not the imports succeeded.
            ocon.Close()
        End Try

        ' False here means SyncErrorLog holds the reason, as one appended line.
        Return nResult
    End Function
#End Region


#Region "FENNEVEX"
    ''' <summary>
    ''' Same flow as DoProcess_BRAVATEC_IMPORT_CUS_INVOICE, for active FENNEVEX customer invoice tasks.
    ''' It uses the same stored procedure with the FENNEVEX enum name as key.
    ''' </summary>
    Public Function DoProcess_FENNEVEX_IMPORT_CUS_INVOICE() As Boolean
        ' FENNEVEX customer invoice run result, False until the loop completes.
        Dim nResult As Boolean = False


        'Get All Task linked with the Project
        Dim dtTask As DataTable = New DataTable
        Dim ocon As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' Opened before the adapter so that Fill leaves the connection open; the Finally
            ' closes it.
            ocon.Open()
            Dim sql As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As SqlDataAdapter = New SqlDataAdapter(sql, ocon)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 10 * 60
                ' Only rows for the FENNEVEX_IMPORT_CUS_INVOICE key come back, so BRAVATEC tasks are
                ' never picked up here.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.FENNEVEX_IMPORT_CUS_INVOICE.ToString)
                da.Fill(dtTask)
            End Using

            ' Each FENNEVEX row runs in procedure order, and a failure stops the rows after it.
            For Each r As DataRow In dtTask.Rows
                Dim strIntegrationProjectMID As String = r("AcIntegrationProjectMID").ToString
                Dim strTaskMID As String = r("AcIntegrationTaskMID").ToString
                Dim strCurrentAcCompanyID As String = r("AcCompanyID").ToString

                Dim newImportPath As String = r("FileImportDirectory").ToString
                Dim newServiceUrl As String = r("ServiceUrl").ToString
                Dim newServiceUsername As String = r("ServiceUsername").ToString
                Dim newServicePassword As String = r("ServicePassword").ToString
                Dim newTaskMethod As String = r("TaskMethod").ToString
                Dim newTaskType As String = r("TaskType").ToString
                Dim newFileFormatFileName As String = r("FileFormatFileName").ToString
                Dim newFileFormatType As String = r("FileFormatType").ToString
                Dim newCSVDelimiter As String = r("CSVDelimiter").ToString

                Try
                    ' A fresh manager is created for each FENNEVEX customer invoice row.
                    Dim fnTask As New SmartIntegrationTaskManager(FAcDBConnection)

                    With fnTask
                        'Mandatory Properties 
                        .AcCompanyID = strCurrentAcCompanyID
                        .AcIntegrationProjectMID = strIntegrationProjectMID

                        'Trigger Method
                        .MySyncTriggerMethod = MySyncTriggerMethod

                        'Callers can show progress by lblProgress
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = Me.SyncErrorLog 'Connect both together.

                        'Log info
                        .SyncBy = "PROCESS MANAGER"

                        'Complete Integration
                        .ImportPath = newImportPath
                        .ServiceUrl = newServiceUrl
                        .ServiceUsername = newServiceUsername
                        .ServicePassword = newServicePassword
                        .TaskMethod = newTaskMethod
                        .TaskType = newTaskType
                        .FileFormatFileName = newFileFormatFileName
                        .FileFormatType = newFileFormatType
                        .CSVDelimiter = newCSVDelimiter

                        ' Runs the FENNEVEX customer invoice import, which is a different task
                        ' method from the BRAVATEC one even though the settings passed are the
                        ' same.
                        .DoTask_FENNEVEX_IMPORT_CUS_INVOICE()

                        ' Brings the task's log reference back after a normal return.
                        Me.SyncErrorLog = .SyncErrorLog
                    End With

                    fnTask = Nothing
                Catch ex As Exception
                    Dim errMsg As String = "Failed to import from FENNEVEX Customer Invoice Excel files"
                    ' The wording names FENNEVEX, so a logged line shows which source failed.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached only after every FENNEVEX customer invoice row has returned normally.
            nResult = True

        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            nResult = False
        Finally
            ' Closes the connection after success or failure.
            ocon.Close()
        End Try

        Return nResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_BRAVATEC_IMPORT_CUS_INVOICE, for active FENNEVEX customer credit note
    ''' tasks. It returns True on no rows and False at the first failure.
    ''' </summary>
    Public Function DoProcess_FENNEVEX_IMPORT_CUS_CREDIT_NOTE() As Boolean
        ' FENNEVEX credit-note run result, False until all rows finish.
        Dim nResult As Boolean = False


        'Get All Task linked with the Project
        Dim dtTask As DataTable = New DataTable
        Dim ocon As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' An Open or Fill failure skips the loop entirely and is logged by the outer Catch.
            ocon.Open()
            Dim sql As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As SqlDataAdapter = New SqlDataAdapter(sql, ocon)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 10 * 60
                ' The FENNEVEX_IMPORT_CUS_CREDIT_NOTE enum name selects the rows; they are handed to
                ' DoTask_FENNEVEX_IMPORT_CUS_CN below.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.FENNEVEX_IMPORT_CUS_CREDIT_NOTE.ToString)
                da.Fill(dtTask)
            End Using

            ' Rows run in procedure order, and the first FENNEVEX credit-note failure ends the
            ' loop.
            For Each r As DataRow In dtTask.Rows
                Dim strIntegrationProjectMID As String = r("AcIntegrationProjectMID").ToString
                Dim strTaskMID As String = r("AcIntegrationTaskMID").ToString
                Dim strCurrentAcCompanyID As String = r("AcCompanyID").ToString

                Dim newImportPath As String = r("FileImportDirectory").ToString
                Dim newServiceUrl As String = r("ServiceUrl").ToString
                Dim newServiceUsername As String = r("ServiceUsername").ToString
                Dim newServicePassword As String = r("ServicePassword").ToString
                Dim newTaskMethod As String = r("TaskMethod").ToString
                Dim newTaskType As String = r("TaskType").ToString
                Dim newFileFormatFileName As String = r("FileFormatFileName").ToString
                Dim newFileFormatType As String = r("FileFormatType").ToString
                Dim newCSVDelimiter As String = r("CSVDelimiter").ToString

                Try
                    ' A fresh manager is created for each FENNEVEX credit-note row.
                    Dim fnTask As New SmartIntegrationTaskManager(FAcDBConnection)

                    With fnTask
                        'Mandatory Properties 
                        .AcCompanyID = strCurrentAcCompanyID
                        .AcIntegrationProjectMID = strIntegrationProjectMID

                        'Trigger Method
                        .MySyncTriggerMethod = MySyncTriggerMethod

                        'Callers can show progress by lblProgress
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = Me.SyncErrorLog 'Connect both together.

                        'Log info
                        .SyncBy = "PROCESS MANAGER"

                        'Complete Integration
                        .ImportPath = newImportPath
                        .ServiceUrl = newServiceUrl
                        .ServiceUsername = newServiceUsername
                        .ServicePassword = newServicePassword
                        .TaskMethod = newTaskMethod
                        .TaskType = newTaskType
                        .FileFormatFileName = newFileFormatFileName
                        .FileFormatType = newFileFormatType
                        .CSVDelimiter = newCSVDelimiter

                        ' Runs the FENNEVEX credit-note import for this row.
                        .DoTask_FENNEVEX_IMPORT_CUS_CN()

                        ' Brings the task's log reference back; this runs only when the import
                        ' returns normally.
                        Me.SyncErrorLog = .SyncErrorLog
                    End With

                    fnTask = Nothing
                Catch ex As Exception
                    Dim errMsg As String = "Failed to import from FENNEVEX Customer Credit Note Excel files"
                    ' Wraps the failure with FENNEVEX credit-note wording, keeping the original
                    ' exception as InnerException.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached only when no FENNEVEX credit-note row threw, which includes the case of no
            ' rows.
            nResult = True

        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            nResult = False
        Finally
            ' Closes the query connection on every path.
            ocon.Close()
        End Try

        ' True or False only; the details of a failure are in SyncErrorLog.
        Return nResult
    End Function
#End Region

#End Region

End Class

Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraEditors.TabStrip
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraGrid.Views.Grid

Imports FlexCel.Core
Imports FlexCel.Report
Imports FlexCel.Render

Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports DevExpress.Spreadsheet

Imports ComponentPro.IO
Imports DevExpress.Utils.Internal
Imports System.Net.Http
Imports CsvHelper
Imports SmartAccLibrary
Imports Stimulsoft.Report
Imports MailBee
Imports MailBee.Mime
Imports SmartEInvoiceRestClient
Imports System.Net.Http.Headers
Imports System.ComponentModel.DataAnnotations
Imports LazopSdk
Imports LazopSdk.Util
Imports ComponentPro.Sftp
Imports grapevine.TaxClient
Imports grapevine.Util
Imports DevExpress.XtraSpreadsheet.Export
Imports grapevine
Imports Shopify.Model
Imports BoostApiSDK.Test.Tests
Imports SmartGrapevineLibrary
Imports grapevine.Client
Imports grapevine.Server
Imports grapevine.Shared
Imports System.Xml.Serialization

Imports Newtonsoft.Json.Linq

Partial Public Class SmartSyncManager


#Region "DALLETOR->DALLETOR"

    ''' <summary>
    ''' Runs DALLETOR_IMPORT_CUSTOMER for every row the stored procedure returns for that task key.
    ''' Returns True when all rows finish or none are returned, and False on any failure. Once the
    ''' Try is entered, no exception leaves this method. The other DoProcess_ methods follow the
    ''' same pattern with a different task key and DoTask_ call.
    ''' </summary>
    Public Function DoProcess_DALLETOR_IMPORT_CUSTOMER() As Boolean
        ' oRetval starts False, so a failure in Open or Fill, before the loop is reached, returns
        ' False to the caller.
        Dim oRetval As Boolean = False
        ' A new DataTable is made on each call, so Fill adds only this run's rows and nothing from
        ' an earlier call is processed again.
        Dim dt As New DataTable
        ' The connection is built before the Try. If the SqlConnection constructor rejects the
        ' connection string, that exception goes straight to the caller instead of becoming False.
        ' A failed Open, by contrast, ends in the outer Catch.
        Dim oConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            ' The connection is opened here and stays open through Fill. The Finally block closes
            ' it on every path, and Close on a connection that never opened does nothing.
            oConnection.Open()
            ' All seven DoProcess_ methods in this file call this same procedure. Only the task
            ' key bound below decides which rows come back.
            Dim sSQLCmd As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            ' The connection is already open, so Fill leaves it open. The Using disposes the
            ' adapter only, and the connection stays open through the whole row loop until the
            ' Finally block.
            Using Cmd As New SqlClient.SqlDataAdapter(sSQLCmd, oConnection)
                ' With StoredProcedure, SqlClient calls the text as a procedure name and binds the
                ' parameter to it, rather than sending the text as a plain SQL batch.
                Cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The value is in seconds, so the lookup may run for up to 10 minutes, well above
                ' the 30-second SqlClient default.
                Cmd.SelectCommand.CommandTimeout = 600
                ' The key sent is the enum member's name as text, so renaming the member changes
                ' which database rows match.
                Cmd.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.DALLETOR_IMPORT_CUSTOMER.ToString)
                ' Fill builds the table's columns from the result set. The loop reads them by
                ' name, so the procedure must return every column named below for any row to be
                ' read.
                Cmd.Fill(dt)
            End Using

            ' An empty result skips the loop and the method still returns True.
            For Each row As DataRow In dt.Rows
                ' ToString turns a DBNull column into an empty string rather than failing. A
                ' missing column throws here, outside the inner Try, and ends in the outer Catch
                ' with nothing added to SyncErrorLog.
                Dim sAcIntegrationProjectMID As String = row("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = row("AcIntegrationTaskMID").ToString
                ' Each row carries its own company and project, so one call can run the same
                ' import for several companies, one after another in row order.
                Dim sAcCompanyID As String = row("AcCompanyID").ToString
                Dim sFileImportDirectory As String = row("FileImportDirectory").ToString
                Dim sServiceUrl As String = row("ServiceUrl").ToString
                Dim sServiceUsername As String = row("ServiceUsername").ToString
                ' The credentials pass from the row to the task as plain strings, with no change
                ' or check in this method.
                Dim sServicePassword As String = row("ServicePassword").ToString
                Dim sTaskMethod As String = row("TaskMethod").ToString
                Dim sTaskType As String = row("TaskType").ToString

                ' The format file name, format type and delimiter go to the task exactly as read.
                ' A NULL column reaches the task as an empty string, and this method does not
                ' reject it.
                Dim sFileFormatFileName As String = row("FileFormatFileName").ToString
                Dim sFileFormatType As String = row("FileFormatType").ToString
                Dim sCSVDelimiter As String = row("CSVDelimiter").ToString

                ' The inner Try covers only the task's setup and its run. Its Catch therefore sees
                ' failures from the property setters and from DoTask_, not from reading the row.
                Try
                    ' A new manager per row keeps one company's path, credentials and format
                    ' settings from carrying into the next row.
                    Dim oTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    ' The task takes all its settings from these properties, because DoTask_ is
                    ' called with no arguments. Every value it needs must be set before that call.
                    oTask.AcCompanyID = sAcCompanyID
                    oTask.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    ' The trigger value this class was given is passed on unchanged, so the task
                    ' sees the same value for every row.
                    oTask.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    ' These assign references, so the task works with this instance's own label,
                    ' progress bar and memo controls.
                    oTask.lblProgress = Me.lblProgress
                    oTask.pbarMaster = Me.pbarMaster
                    oTask.mmProcessLog = Me.mmProcessLog
                    ' The task starts with this class's own log object, so lines it appends during
                    ' the run go into the same log the caller reads.
                    oTask.SyncErrorLog = Me.SyncErrorLog
                    ' Every task started from this class gets the same SyncBy value, whatever the
                    ' company or project.
                    oTask.SyncBy = "PROCESS MANAGER"
                    ' The import directory comes only from the row's FileImportDirectory value,
                    ' and this method does not check that the folder exists.
                    oTask.ImportPath = sFileImportDirectory
                    oTask.ServiceUrl = sServiceUrl
                    oTask.ServiceUsername = sServiceUsername
                    oTask.ServicePassword = sServicePassword
                    oTask.TaskMethod = sTaskMethod
                    oTask.TaskType = sTaskType

                    oTask.FileFormatFileName = sFileFormatFileName
                    oTask.FileFormatType = sFileFormatType
                    oTask.CSVDelimiter = sCSVDelimiter

                    ' This call and the task key above are the only customer-specific lines. The
                    ' key and the DoTask_ method must stay paired, or one task's configured rows
                    ' would drive another task's import.
                    oTask.DoTask_DALLETOR_IMPORT_CUSTOMER()

                    ' The log is read back after DoTask_ returns, so if the task replaced the log
                    ' object, this class keeps the replacement.
                    SyncErrorLog = oTask.SyncErrorLog

                    ' This only drops the local reference. Nothing is disposed here.
                    oTask = Nothing

                Catch ex As Exception
                    ' The text is fixed and does not include the row's company or project. The log
                    ' line therefore does not say which row failed, only that one did.
                    Dim sError As String = "Failed to import from DALLETOR Bookstore Location Excel files"
                    ' This text and the task's exception message are logged for the row. The
                    ' rethrow below is caught by the outer Catch, so one failing row stops the
                    ' remaining rows and the method returns False.
                    SyncErrorLog.AppendLine(sError & ": " & ex.Message)
                    ' Example with three rows where the second task throws: row 1 runs and its log
                    ' is read back; row 2 logs its message and rethrows; row 3 never starts. The
                    ' outer Catch then discards the wrapped exception, so only the logged line
                    ' remains.
                    Throw New Exception(sError, ex)
                End Try
            Next

            ' Reached only when every row's task completed without an exception.
            oRetval = True

        Catch ex As Exception
            ' Any failure ends here, including one rethrown from the row loop. SyncErrorLog keeps
            ' whatever was appended before the failure.
            oRetval = False
        Finally
            oConnection.Close()
        End Try
        ' True means every returned row ran, and zero rows also gives True. A caller cannot tell a
        ' key with no configured rows from one whose imports all ran.
        Return oRetval
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_DALLETOR_IMPORT_CUSTOMER, keyed on DALLETOR_IMPORT_SUPPLIER. An empty
    ''' result returns True, and a failing row stops the rest and returns False.
    ''' </summary>
    Public Function DoProcess_DALLETOR_IMPORT_SUPPLIER() As Boolean
        ' As in the customer method, a failure to open the connection or fetch the rows returns
        ' False without any line in SyncErrorLog.
        Dim oRetval As Boolean = False
        Dim dt As New DataTable
        ' Only a connection string that the SqlConnection constructor rejects escapes this method
        ' as an exception, since this line sits outside the Try.
        Dim oConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            oConnection.Open()
            Dim sSQLCmd As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using Cmd As New SqlClient.SqlDataAdapter(sSQLCmd, oConnection)
                Cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                Cmd.SelectCommand.CommandTimeout = 600
                ' This key must stay matched with DoTask_DALLETOR_IMPORT_SUPPLIER below. The rows
                ' returned for it supply the paths and credentials that task uses.
                Cmd.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.DALLETOR_IMPORT_SUPPLIER.ToString)
                Cmd.Fill(dt)
            End Using

            ' Rows run in the order the procedure returns them, and this method adds no sort.
            ' Which companies are skipped after a failure therefore depends on that order.
            For Each row As DataRow In dt.Rows
                Dim sAcIntegrationProjectMID As String = row("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = row("AcIntegrationTaskMID").ToString
                Dim sAcCompanyID As String = row("AcCompanyID").ToString
                Dim sFileImportDirectory As String = row("FileImportDirectory").ToString
                Dim sServiceUrl As String = row("ServiceUrl").ToString
                Dim sServiceUsername As String = row("ServiceUsername").ToString
                Dim sServicePassword As String = row("ServicePassword").ToString
                Dim sTaskMethod As String = row("TaskMethod").ToString
                Dim sTaskType As String = row("TaskType").ToString

                Dim sFileFormatFileName As String = row("FileFormatFileName").ToString
                Dim sFileFormatType As String = row("FileFormatType").ToString
                Dim sCSVDelimiter As String = row("CSVDelimiter").ToString

                Try
                    Dim oTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    oTask.AcCompanyID = sAcCompanyID
                    oTask.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    oTask.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    oTask.lblProgress = Me.lblProgress
                    oTask.pbarMaster = Me.pbarMaster
                    oTask.mmProcessLog = Me.mmProcessLog
                    ' Passing this class's log in and reading it back after the call keeps one log
                    ' across all rows of the run.
                    oTask.SyncErrorLog = Me.SyncErrorLog
                    oTask.SyncBy = "PROCESS MANAGER"
                    oTask.ImportPath = sFileImportDirectory
                    oTask.ServiceUrl = sServiceUrl
                    oTask.ServiceUsername = sServiceUsername
                    oTask.ServicePassword = sServicePassword
                    oTask.TaskMethod = sTaskMethod
                    oTask.TaskType = sTaskType

                    oTask.FileFormatFileName = sFileFormatFileName
                    oTask.FileFormatType = sFileFormatType
                    oTask.CSVDelimiter = sCSVDelimiter

                    ' The supplier import runs with the properties set just above and gets nothing
                    ' else from this method.
                    oTask.DoTask_DALLETOR_IMPORT_SUPPLIER()

                    ' This read-back runs only when DoTask_ returns normally. If it throws, this
                    ' class keeps the log object it passed in, plus the failure line appended in
                    ' the Catch.
                    SyncErrorLog = oTask.SyncErrorLog

                    oTask = Nothing

                Catch ex As Exception
                    Dim sError As String = "Failed to import from DALLETOR Bookstore Location Excel files"
                    ' As in the customer import, a failure here stops the suppliers still left in
                    ' the loop.
                    SyncErrorLog.AppendLine(sError)
                    ' Unlike the customer method, only the fixed text is logged and the new
                    ' exception wraps no inner exception. The task's own error message does not
                    ' reach SyncErrorLog from here.
                    Throw New Exception(sError)
                End Try
            Next

            oRetval = True

        Catch ex As Exception
            ' The outer Catch returns False for every failure reaching it: a failed Open, a failed
            ' Fill, a missing column, or a rethrow from a row.
            oRetval = False
        Finally
            oConnection.Close()
        End Try
        ' A False result does not say how many suppliers ran before the failure. Those rows'
        ' imports are not undone by this method.
        Return oRetval
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_DALLETOR_IMPORT_CUSTOMER, keyed on DALLETOR_IMPORT_STOCK.
    ''' </summary>
    Public Function DoProcess_DALLETOR_IMPORT_STOCK() As Boolean
        ' Same starting value and failure handling as the methods above, with
        ' DALLETOR_IMPORT_STOCK as the key.
        Dim oRetval As Boolean = False
        Dim dt As New DataTable
        Dim oConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            ' The connection is opened only for the lookup, but it stays open while every stock
            ' task in the loop runs, because it is closed only in the Finally block.
            oConnection.Open()
            Dim sSQLCmd As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using Cmd As New SqlClient.SqlDataAdapter(sSQLCmd, oConnection)
                Cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                Cmd.SelectCommand.CommandTimeout = 600
                ' The enum member's name is sent as an NVarChar value, the type AddWithValue
                ' infers from a String argument.
                Cmd.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.DALLETOR_IMPORT_STOCK.ToString)
                Cmd.Fill(dt)
            End Using

            ' With two companies configured for stock, two tasks run one after another on this
            ' thread, each with its own manager instance.
            For Each row As DataRow In dt.Rows
                Dim sAcIntegrationProjectMID As String = row("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = row("AcIntegrationTaskMID").ToString
                Dim sAcCompanyID As String = row("AcCompanyID").ToString
                Dim sFileImportDirectory As String = row("FileImportDirectory").ToString
                Dim sServiceUrl As String = row("ServiceUrl").ToString
                Dim sServiceUsername As String = row("ServiceUsername").ToString
                Dim sServicePassword As String = row("ServicePassword").ToString
                Dim sTaskMethod As String = row("TaskMethod").ToString
                Dim sTaskType As String = row("TaskType").ToString

                Dim sFileFormatFileName As String = row("FileFormatFileName").ToString
                Dim sFileFormatType As String = row("FileFormatType").ToString
                Dim sCSVDelimiter As String = row("CSVDelimiter").ToString

                Try
                    Dim oTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    oTask.AcCompanyID = sAcCompanyID
                    oTask.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    oTask.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    oTask.lblProgress = Me.lblProgress
                    oTask.pbarMaster = Me.pbarMaster
                    oTask.mmProcessLog = Me.mmProcessLog
                    ' The same log object is handed to each row's task in turn, so entries from
                    ' earlier rows are still in it when later rows run.
                    oTask.SyncErrorLog = Me.SyncErrorLog
                    oTask.SyncBy = "PROCESS MANAGER"
                    oTask.ImportPath = sFileImportDirectory
                    oTask.ServiceUrl = sServiceUrl
                    oTask.ServiceUsername = sServiceUsername
                    oTask.ServicePassword = sServicePassword
                    oTask.TaskMethod = sTaskMethod
                    oTask.TaskType = sTaskType

                    oTask.FileFormatFileName = sFileFormatFileName
                    oTask.FileFormatType = sFileFormatType
                    oTask.CSVDelimiter = sCSVDelimiter

                    ' The stock import reads its import path, format and delimiter from the
                    ' properties set above.
                    oTask.DoTask_DALLETOR_IMPORT_STOCK()

                    ' Taking the task's log back lets the next row's task start from the log this
                    ' one ended with.
                    SyncErrorLog = oTask.SyncErrorLog

                    oTask = Nothing

                Catch ex As Exception
                    Dim sError As String = "Failed to import from DALLETOR Bookstore Location Excel files"
                    ' A failure on one company's stock task ends the loop, so later rows are not
                    ' imported in this run.
                    SyncErrorLog.AppendLine(sError)
                    ' Only the fixed text is kept. The exception the stock task raised is not
                    ' attached to the one thrown here.
                    Throw New Exception(sError)
                End Try
            Next

            oRetval = True

        Catch ex As Exception
            ' The rethrow from a row is absorbed here, so callers see only the Boolean and the
            ' log, never the exception.
            oRetval = False
        Finally
            ' Close runs whether the loop finished or stopped early, so no connection from this
            ' method stays open after it returns.
            oConnection.Close()
        End Try
        ' The same return rule applies: True when all rows ran or none came back, False otherwise.
        Return oRetval
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_DALLETOR_IMPORT_CUSTOMER, keyed on DALLETOR_IMPORT_STOCK_HIERARCHY.
    ''' </summary>
    Public Function DoProcess_DALLETOR_IMPORT_STOCK_HIERARCHY() As Boolean
        ' Same flow again, keyed on the stock hierarchy task. A failure before the loop returns
        ' False without a log line.
        Dim oRetval As Boolean = False
        Dim dt As New DataTable
        Dim oConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            oConnection.Open()
            Dim sSQLCmd As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using Cmd As New SqlClient.SqlDataAdapter(sSQLCmd, oConnection)
                Cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                Cmd.SelectCommand.CommandTimeout = 600
                ' If no active task is configured for this key, the procedure returns no rows and
                ' the method returns True without running anything.
                Cmd.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.DALLETOR_IMPORT_STOCK_HIERARCHY.ToString)
                Cmd.Fill(dt)
            End Using

            ' Column reads happen before the inner Try. A row with a missing column stops the
            ' whole method without any DALLETOR failure text in the log.
            For Each row As DataRow In dt.Rows
                Dim sAcIntegrationProjectMID As String = row("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = row("AcIntegrationTaskMID").ToString
                Dim sAcCompanyID As String = row("AcCompanyID").ToString
                Dim sFileImportDirectory As String = row("FileImportDirectory").ToString
                Dim sServiceUrl As String = row("ServiceUrl").ToString
                Dim sServiceUsername As String = row("ServiceUsername").ToString
                Dim sServicePassword As String = row("ServicePassword").ToString
                Dim sTaskMethod As String = row("TaskMethod").ToString
                Dim sTaskType As String = row("TaskType").ToString

                Dim sFileFormatFileName As String = row("FileFormatFileName").ToString
                Dim sFileFormatType As String = row("FileFormatType").ToString
                Dim sCSVDelimiter As String = row("CSVDelimiter").ToString

                Try
                    Dim oTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    oTask.AcCompanyID = sAcCompanyID
                    oTask.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    oTask.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    oTask.lblProgress = Me.lblProgress
                    oTask.pbarMaster = Me.pbarMaster
                    oTask.mmProcessLog = Me.mmProcessLog
                    ' The task gets this class's current log, which may already be an object
                    ' replaced by an earlier row's task.
                    oTask.SyncErrorLog = Me.SyncErrorLog
                    oTask.SyncBy = "PROCESS MANAGER"
                    oTask.ImportPath = sFileImportDirectory
                    oTask.ServiceUrl = sServiceUrl
                    oTask.ServiceUsername = sServiceUsername
                    oTask.ServicePassword = sServicePassword
                    oTask.TaskMethod = sTaskMethod
                    oTask.TaskType = sTaskType

                    oTask.FileFormatFileName = sFileFormatFileName
                    oTask.FileFormatType = sFileFormatType
                    oTask.CSVDelimiter = sCSVDelimiter

                    ' The hierarchy import gets the same property set as the other tasks. Whether
                    ' it uses the service values or only the file values is up to the task.
                    oTask.DoTask_DALLETOR_IMPORT_STOCK_HIERARCHY()

                    SyncErrorLog = oTask.SyncErrorLog

                    oTask = Nothing

                Catch ex As Exception
                    Dim sError As String = "Failed to import from DALLETOR Bookstore Location Excel files"
                    ' The logged text is the same as in the other DALLETOR methods, so the log
                    ' alone does not say which of them failed.
                    SyncErrorLog.AppendLine(sError)
                    ' The thrown exception carries only the fixed text, so the outer Catch has
                    ' nothing row-specific to act on, and it does not try to.
                    Throw New Exception(sError)
                End Try
            Next

            oRetval = True

        Catch ex As Exception
            ' False here also covers rows that failed after earlier rows had finished their
            ' hierarchy imports.
            oRetval = False
        Finally
            oConnection.Close()
        End Try
        Return oRetval
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_DALLETOR_IMPORT_CUSTOMER, keyed on
    ''' DALLETOR_IMPORT_CASH_SALES_IVENDPOS.
    ''' </summary>
    Public Function DoProcess_DALLETOR_IMPORT_CASH_SALES_IVENDPOS() As Boolean
        ' Same flow, keyed on DALLETOR_IMPORT_CASH_SALES_IVENDPOS, with the same False start and
        ' outer Catch.
        Dim oRetval As Boolean = False
        Dim dt As New DataTable
        Dim oConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            oConnection.Open()
            Dim sSQLCmd As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using Cmd As New SqlClient.SqlDataAdapter(sSQLCmd, oConnection)
                Cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                Cmd.SelectCommand.CommandTimeout = 600
                ' This key selects which configured rows run the cash sales import below, so it
                ' must stay matched with that DoTask_ call.
                Cmd.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.DALLETOR_IMPORT_CASH_SALES_IVENDPOS.ToString)
                Cmd.Fill(dt)
            End Using

            ' Each row is one run of the cash sales import, with that row's company, paths and
            ' credentials.
            For Each row As DataRow In dt.Rows
                Dim sAcIntegrationProjectMID As String = row("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = row("AcIntegrationTaskMID").ToString
                Dim sAcCompanyID As String = row("AcCompanyID").ToString
                Dim sFileImportDirectory As String = row("FileImportDirectory").ToString
                Dim sServiceUrl As String = row("ServiceUrl").ToString
                Dim sServiceUsername As String = row("ServiceUsername").ToString
                Dim sServicePassword As String = row("ServicePassword").ToString
                Dim sTaskMethod As String = row("TaskMethod").ToString
                Dim sTaskType As String = row("TaskType").ToString

                Dim sFileFormatFileName As String = row("FileFormatFileName").ToString
                Dim sFileFormatType As String = row("FileFormatType").ToString
                Dim sCSVDelimiter As String = row("CSVDelimiter").ToString

                Try
                    Dim oTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    oTask.AcCompanyID = sAcCompanyID
                    oTask.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    oTask.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    oTask.lblProgress = Me.lblProgress
                    oTask.pbarMaster = Me.pbarMaster
                    oTask.mmProcessLog = Me.mmProcessLog
                    ' The row's task appends to the shared log. Those lines stay in it even if
                    ' this row later fails.
                    oTask.SyncErrorLog = Me.SyncErrorLog
                    oTask.SyncBy = "PROCESS MANAGER"
                    oTask.ImportPath = sFileImportDirectory
                    oTask.ServiceUrl = sServiceUrl
                    oTask.ServiceUsername = sServiceUsername
                    oTask.ServicePassword = sServicePassword
                    oTask.TaskMethod = sTaskMethod
                    oTask.TaskType = sTaskType

                    oTask.FileFormatFileName = sFileFormatFileName
                    oTask.FileFormatType = sFileFormatType
                    oTask.CSVDelimiter = sCSVDelimiter

                    ' Any exception from the cash sales task is caught below and stops the
                    ' remaining rows.
                    oTask.DoTask_DALLETOR_IMPORT_CASH_SALES_IVENDPOS()

                    SyncErrorLog = oTask.SyncErrorLog

                    ' Dropping the reference lets the next loop pass build its own manager without
                    ' any link to this one.
                    oTask = Nothing

                Catch ex As Exception
                    Dim sError As String = "Failed to import from DALLETOR Bookstore Location Excel files"
                    ' A failing row stops the remaining rows, and the method returns False rather
                    ' than throwing.
                    SyncErrorLog.AppendLine(sError)
                    Throw New Exception(sError)
                End Try
            Next

            ' Reached only after the last row's task has returned.
            oRetval = True

        Catch ex As Exception
            oRetval = False
        Finally
            oConnection.Close()
        End Try
        Return oRetval
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_DALLETOR_IMPORT_CUSTOMER, keyed on
    ''' DALLETOR_IMPORT_CASH_SALES_SHOPIFY.
    ''' </summary>
    Public Function DoProcess_DALLETOR_IMPORT_CASH_SALES_SHOPIFY() As Boolean
        ' Same flow, keyed on DALLETOR_IMPORT_CASH_SALES_SHOPIFY.
        Dim oRetval As Boolean = False
        Dim dt As New DataTable
        Dim oConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            oConnection.Open()
            Dim sSQLCmd As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using Cmd As New SqlClient.SqlDataAdapter(sSQLCmd, oConnection)
                Cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                Cmd.SelectCommand.CommandTimeout = 600
                ' The enum's name is sent as text, so the stored rows must carry exactly this
                ' member name for any to match.
                Cmd.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.DALLETOR_IMPORT_CASH_SALES_SHOPIFY.ToString)
                Cmd.Fill(dt)
            End Using

            ' Rows are read one at a time from the filled table, and the database connection is
            ' not used again inside the loop.
            For Each row As DataRow In dt.Rows
                Dim sAcIntegrationProjectMID As String = row("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = row("AcIntegrationTaskMID").ToString
                Dim sAcCompanyID As String = row("AcCompanyID").ToString
                Dim sFileImportDirectory As String = row("FileImportDirectory").ToString
                Dim sServiceUrl As String = row("ServiceUrl").ToString
                Dim sServiceUsername As String = row("ServiceUsername").ToString
                Dim sServicePassword As String = row("ServicePassword").ToString
                Dim sTaskMethod As String = row("TaskMethod").ToString
                Dim sTaskType As String = row("TaskType").ToString

                Dim sFileFormatFileName As String = row("FileFormatFileName").ToString
                Dim sFileFormatType As String = row("FileFormatType").ToString
                Dim sCSVDelimiter As String = row("CSVDelimiter").ToString

                Try
                    Dim oTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    oTask.AcCompanyID = sAcCompanyID
                    oTask.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    oTask.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    oTask.lblProgress = Me.lblProgress
                    oTask.pbarMaster = Me.pbarMaster
                    oTask.mmProcessLog = Me.mmProcessLog
                    oTask.SyncErrorLog = Me.SyncErrorLog
                    ' The SyncBy text is fixed here, so it does not tell this cash sales run apart
                    ' from the other tasks started by this class.
                    oTask.SyncBy = "PROCESS MANAGER"
                    oTask.ImportPath = sFileImportDirectory
                    oTask.ServiceUrl = sServiceUrl
                    oTask.ServiceUsername = sServiceUsername
                    oTask.ServicePassword = sServicePassword
                    oTask.TaskMethod = sTaskMethod
                    oTask.TaskType = sTaskType

                    oTask.FileFormatFileName = sFileFormatFileName
                    oTask.FileFormatType = sFileFormatType
                    oTask.CSVDelimiter = sCSVDelimiter

                    ' The task reads its service address and credentials from the properties set
                    ' above, taken from this row.
                    oTask.DoTask_DALLETOR_IMPORT_CASH_SALES_SHOPIFY()

                    SyncErrorLog = oTask.SyncErrorLog

                    oTask = Nothing

                Catch ex As Exception
                    Dim sError As String = "Failed to import from DALLETOR Bookstore Location Excel files"
                    ' A failing row stops the remaining rows, and the method returns False rather
                    ' than throwing.
                    SyncErrorLog.AppendLine(sError)
                    ' The method never throws this exception to its caller. It only serves to
                    ' leave the loop and reach the outer Catch.
                    Throw New Exception(sError)
                End Try
            Next

            oRetval = True

        Catch ex As Exception
            ' The outer Catch sets only the result. Nothing else is logged here beyond what the
            ' inner Catch already wrote.
            oRetval = False
        Finally
            oConnection.Close()
        End Try
        ' Callers must check this Boolean and read SyncErrorLog, because no exception reports a
        ' failure from here.
        Return oRetval
    End Function

#End Region

#Region "VALTERIA->VALTERIA"

    ''' <summary>
    ''' Same flow as DoProcess_DALLETOR_IMPORT_CUSTOMER, keyed on VALTERIA_IMPORT_CUS_INVOICE,
    ''' with its own failure text.
    ''' </summary>
    Public Function DoProcess_VALTERIA_IMPORT_CUS_INVOICE() As Boolean
        ' Same flow as the DALLETOR methods, keyed on VALTERIA_IMPORT_CUS_INVOICE, so the return
        ' rules and the stop-on-first-failure behaviour are the same.
        Dim oRetval As Boolean = False
        Dim dt As New DataTable
        Dim oConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            oConnection.Open()
            Dim sSQLCmd As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using Cmd As New SqlClient.SqlDataAdapter(sSQLCmd, oConnection)
                Cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                Cmd.SelectCommand.CommandTimeout = 600
                ' Only this key separates this method's rows from the DALLETOR rows. The procedure
                ' and columns read are the same.
                Cmd.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.VALTERIA_IMPORT_CUS_INVOICE.ToString)
                Cmd.Fill(dt)
            End Using

            ' The rows for this key each name a company and project, and each runs the invoice
            ' import on its own.
            For Each row As DataRow In dt.Rows
                Dim sAcIntegrationProjectMID As String = row("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = row("AcIntegrationTaskMID").ToString
                Dim sAcCompanyID As String = row("AcCompanyID").ToString
                Dim sFileImportDirectory As String = row("FileImportDirectory").ToString
                Dim sServiceUrl As String = row("ServiceUrl").ToString
                Dim sServiceUsername As String = row("ServiceUsername").ToString
                Dim sServicePassword As String = row("ServicePassword").ToString
                Dim sTaskMethod As String = row("TaskMethod").ToString
                Dim sTaskType As String = row("TaskType").ToString

                Dim sFileFormatFileName As String = row("FileFormatFileName").ToString
                Dim sFileFormatType As String = row("FileFormatType").ToString
                Dim sCSVDelimiter As String = row("CSVDelimiter").ToString

                Try
                    Dim oTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    oTask.AcCompanyID = sAcCompanyID
                    oTask.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    oTask.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    oTask.lblProgress = Me.lblProgress
                    oTask.pbarMaster = Me.pbarMaster
                    oTask.mmProcessLog = Me.mmProcessLog
                    ' As in the other methods, the invoice task starts with this class's current
                    ' log object.
                    oTask.SyncErrorLog = Me.SyncErrorLog
                    oTask.SyncBy = "PROCESS MANAGER"
                    oTask.ImportPath = sFileImportDirectory
                    oTask.ServiceUrl = sServiceUrl
                    oTask.ServiceUsername = sServiceUsername
                    oTask.ServicePassword = sServicePassword
                    oTask.TaskMethod = sTaskMethod
                    oTask.TaskType = sTaskType

                    oTask.FileFormatFileName = sFileFormatFileName
                    oTask.FileFormatType = sFileFormatType
                    oTask.CSVDelimiter = sCSVDelimiter

                    ' The invoice import is the only task here that is not a DALLETOR one. Its
                    ' settings arrive the same way, through the properties set above.
                    oTask.DoTask_VALTERIA_IMPORT_CUS_INVOICE()

                    ' The log is read back only when the invoice task returns normally.
                    SyncErrorLog = oTask.SyncErrorLog

                    oTask = Nothing

                Catch ex As Exception
                    ' This is the only failure text that differs from the DALLETOR methods, so a
                    ' log entry with it points to this method.
                    Dim sError As String = "Failed to import from Synero University Customer Invoice Excel files"
                    ' As elsewhere, the rethrow is caught by the outer Catch, so later rows are
                    ' skipped and the method returns False.
                    SyncErrorLog.AppendLine(sError)
                    ' Like most methods here, the task's own exception message is not logged. Only
                    ' the fixed invoice text is recorded.
                    Throw New Exception(sError)
                End Try
            Next

            oRetval = True

        Catch ex As Exception
            ' Any failure, including a rethrow from an invoice row, turns into False here.
            oRetval = False
        Finally
            ' The connection is closed on every path out of the Try, as in the other methods.
            oConnection.Close()
        End Try
        ' True again covers both a full run and a run with no configured rows.
        Return oRetval
    End Function


#End Region

End Class

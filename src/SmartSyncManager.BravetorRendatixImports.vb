' Runs scheduled imports for one BRAVETOR task and seven RENDATIX tasks, each in its own DoProcess
' function with the same shape. A function asks the stored procedure
' pfGetIntegrationProjectTaskAsForActiveAutoTask for the rows that match its task key. For each
' row it builds a new SmartIntegrationTaskManager, copies onto it the row's settings and this
' class's MySyncTriggerMethod, lblProgress, pbarMaster, mmProcessLog and SyncErrorLog, and then
' calls the matching DoTask method. SyncErrorLog is handed to each task manager and read back
' after each task, so it passes through the rows in order. The first failure stops the remaining
' rows, is written to SyncErrorLog, and makes the function return False.
Imports ValbeRo.actSmartIntegration
Imports ValbeRo.AppData
Imports ValbeRo.SmartSyncBase

Imports DevExpress.XtraEditors
Imports DevExpress.Spreadsheet
Imports DevExpress.Spreadsheet.Functions
Imports SmartAccLibrary.TransactionEnums
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Class SmartSyncManager


    ''' <summary>
    ''' Returns True only when the lookup runs and no returned row's task throws. An empty result
    ''' also gives True, because the loop then does not run at all. Rows are handled one after
    ''' another, and nothing here rolls back work already done for earlier rows when a later row
    ''' fails.
    ''' </summary>
    Public Function DoProcess_BRAVETOR_IMPORT_SUP_DEBIT_NOTE() As Boolean
        ' Starting at False means any exit that skips the final True assignment reports failure,
        ' including an exception thrown by Open.
        DoProcess_BRAVETOR_IMPORT_SUP_DEBIT_NOTE = False

        Dim lDt As DataTable = New DataTable
        ' This connection serves only the task lookup. It stays open for the whole loop, including
        ' while each task runs, and it is closed only in Finally.
        Dim lSqlConn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            lSqlConn.Open()

            Dim lSelCommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            ' Because the connection is already open, Fill leaves it open rather than opening and
            ' closing it itself. Disposing the adapter at End Using leaves the rows already copied
            ' into lDt in place.
            Using lSqlAdapt As New SqlClient.SqlDataAdapter(lSelCommandText, lSqlConn)
                lSqlAdapt.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                ' The timeout is in seconds, so the lookup may run for up to ten minutes before
                ' Fill throws. That exception lands in the outer Catch and gives False.
                lSqlAdapt.SelectCommand.CommandTimeout = 600


                ' The procedure receives the enum member's name as text, here
                ' "BRAVETOR_IMPORT_SUP_DEBIT_NOTE". Renaming that member changes the value sent.
                lSqlAdapt.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVETOR_IMPORT_SUP_DEBIT_NOTE.ToString)

                ' Fill adds one DataRow for each row the procedure returns. lDt is created new on
                ' each call, so no rows from an earlier run are mixed in.
                lSqlAdapt.Fill(lDt)
            End Using

            ' Rows are taken in the order the procedure returns them. The first row whose task
            ' throws ends the loop, so later rows in lDt are not attempted in this run.
            For Each NextRow As DataRow In lDt.Rows
                ' ToString turns a DBNull column into an empty string, so an unset value reaches
                ' the task manager as "" rather than Nothing. A column missing from the result
                ' throws here, outside the inner Try. That ends the run with False, and the outer
                ' Catch adds its message to SyncErrorLog.
                Dim AcIntegrationProjectMID As String = NextRow("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = NextRow("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = NextRow("AcCompanyID").ToString
                ' This column feeds the task manager's ImportPath property below. The two names
                ' differ, so a search for one will not find the other.
                Dim FileImportDirectory As String = NextRow("FileImportDirectory").ToString
                ' ServiceUrl, ServiceUsername and ServicePassword come from the same row, so each
                ' row can point its task at its own service settings.
                Dim ServiceUrl As String = NextRow("ServiceUrl").ToString
                Dim ServiceUsername As String = NextRow("ServiceUsername").ToString
                Dim ServicePassword As String = NextRow("ServicePassword").ToString
                Dim TaskMethod As String = NextRow("TaskMethod").ToString
                Dim TaskType As String = NextRow("TaskType").ToString
                Dim FileFormatFileName As String = NextRow("FileFormatFileName").ToString
                Dim FileFormatType As String = NextRow("FileFormatType").ToString
                Dim CSVDelimiter As String = NextRow("CSVDelimiter").ToString

                Try
                    ' A new task manager for each row keeps one row's company, project and file
                    ' settings from carrying into the next row. It is built from FAcDBConnection,
                    ' not from the open lSqlConn.
                    Dim lSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    lSmartIntegrationTaskManager.AcCompanyID = AcCompanyID
                    lSmartIntegrationTaskManager.AcIntegrationProjectMID = AcIntegrationProjectMID

                    ' These members come from this class rather than from the row, so every row's
                    ' task reports through the same lblProgress, pbarMaster and mmProcessLog.
                    lSmartIntegrationTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    lSmartIntegrationTaskManager.lblProgress = lblProgress
                    lSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    lSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    ' Passing the current SyncErrorLog lets the task manager start from the log as
                    ' built so far by earlier rows and earlier calls.
                    lSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    ' SyncBy is a fixed label, not a value taken from the row, so every task
                    ' started by these functions gets the same value.
                    lSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"

                    ' From here down, the values come from the current row.
                    ' DoTask_BRAVETOR_IMPORT_SUP_DN takes no arguments, so these properties are
                    ' the only row-specific input it receives from this function.
                    lSmartIntegrationTaskManager.ImportPath = FileImportDirectory
                    lSmartIntegrationTaskManager.ServiceUrl = ServiceUrl
                    lSmartIntegrationTaskManager.ServiceUsername = ServiceUsername
                    lSmartIntegrationTaskManager.ServicePassword = ServicePassword
                    lSmartIntegrationTaskManager.TaskMethod = TaskMethod
                    lSmartIntegrationTaskManager.TaskType = TaskType
                    lSmartIntegrationTaskManager.FileFormatFileName = FileFormatFileName
                    lSmartIntegrationTaskManager.FileFormatType = FileFormatType
                    lSmartIntegrationTaskManager.CSVDelimiter = CSVDelimiter
                    ' The task method uses the short suffix SUP_DN, while the lookup key is
                    ' BRAVETOR_IMPORT_SUP_DEBIT_NOTE. When a task is added or renamed, keep the
                    ' key and the method paired by hand.
                    lSmartIntegrationTaskManager.DoTask_BRAVETOR_IMPORT_SUP_DN()
                    ' Reached only when the task returns normally. If the task throws, nothing is
                    ' read back from the task manager's log, and the fixed message below is added
                    ' with the caught exception's message.
                    SyncErrorLog = lSmartIntegrationTaskManager.SyncErrorLog
                    ' This only clears the local variable. No method is called on the task manager
                    ' here.
                    lSmartIntegrationTaskManager = Nothing


                Catch ex As Exception
                    ' The new exception carries this fixed text and the caught exception's
                    ' message, and the outer Catch writes it to the log.
                    Dim lErrorMessage As String = "Failed to import from BRAVETOR Supplier Debit Note Excel files"
                    ' For an inner message M, the logged text becomes "Failed to import from
                    ' BRAVETOR Supplier Debit Note Excel files: M". The original exception is kept
                    ' as InnerException, but only Message reaches the log.
                    Throw New Exception(lErrorMessage & ": " & ex.Message, ex)
                End Try

            Next


            ' Reached only after every row's task has returned. True says the lookup ran and no
            ' task threw; it says nothing about how much each task imported.
            DoProcess_BRAVETOR_IMPORT_SUP_DEBIT_NOTE = True

        Catch ex As Exception
            ' The exception is not rethrown, so callers see only False. Its message is written to
            ' SyncErrorLog.
            SyncErrorLog.AppendLine(ex.Message)
            DoProcess_BRAVETOR_IMPORT_SUP_DEBIT_NOTE = False
        Finally
            ' Runs on every exit path. SqlConnection.Close does not throw on a connection that
            ' never opened, so a failed Open still reaches the False result.
            lSqlConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same flow as the BRAVETOR function, keyed on RENDATIX_IMPORT_CUSTOMER and running
    ''' DoTask_RENDATIX_IMPORT_CUSTOMER for each row. If two returned rows share this key, for
    ''' example for two companies, the task runs twice in sequence, once with each row's AcCompanyID
    ''' and project.
    ''' </summary>
    Public Function DoProcess_RENDATIX_IMPORT_CUSTOMER() As Boolean
        DoProcess_RENDATIX_IMPORT_CUSTOMER = False

        Dim lDt As DataTable = New DataTable
        ' Opened before the lookup and held open until Finally, across every task run in the loop
        ' below.
        Dim lSqlConn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            lSqlConn.Open()

            Dim lSelCommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using lSqlAdapt As New SqlClient.SqlDataAdapter(lSelCommandText, lSqlConn)
                lSqlAdapt.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                lSqlAdapt.SelectCommand.CommandTimeout = 600


                ' Sends "RENDATIX_IMPORT_CUSTOMER" as the task key.
                lSqlAdapt.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.RENDATIX_IMPORT_CUSTOMER.ToString)

                ' If the procedure returns zero rows, lDt stays empty. The loop is then skipped
                ' and the function returns True without creating a task manager.
                lSqlAdapt.Fill(lDt)
            End Using

            For Each NextRow As DataRow In lDt.Rows
                ' A DBNull AcCompanyID or AcIntegrationProjectMID arrives as an empty string and
                ' is passed on unchanged. Nothing in this function checks it.
                Dim AcIntegrationProjectMID As String = NextRow("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = NextRow("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = NextRow("AcCompanyID").ToString
                Dim FileImportDirectory As String = NextRow("FileImportDirectory").ToString
                Dim ServiceUrl As String = NextRow("ServiceUrl").ToString
                Dim ServiceUsername As String = NextRow("ServiceUsername").ToString
                Dim ServicePassword As String = NextRow("ServicePassword").ToString
                Dim TaskMethod As String = NextRow("TaskMethod").ToString
                Dim TaskType As String = NextRow("TaskType").ToString
                Dim FileFormatFileName As String = NextRow("FileFormatFileName").ToString
                Dim FileFormatType As String = NextRow("FileFormatType").ToString
                Dim CSVDelimiter As String = NextRow("CSVDelimiter").ToString

                Try
                    Dim lSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    lSmartIntegrationTaskManager.AcCompanyID = AcCompanyID
                    lSmartIntegrationTaskManager.AcIntegrationProjectMID = AcIntegrationProjectMID

                    lSmartIntegrationTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    lSmartIntegrationTaskManager.lblProgress = lblProgress
                    lSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    lSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    ' SyncErrorLog goes in before the task and is read back after it, so each
                    ' row's task manager starts from the log as the previous row left it.
                    lSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    lSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"

                    lSmartIntegrationTaskManager.ImportPath = FileImportDirectory
                    lSmartIntegrationTaskManager.ServiceUrl = ServiceUrl
                    lSmartIntegrationTaskManager.ServiceUsername = ServiceUsername
                    lSmartIntegrationTaskManager.ServicePassword = ServicePassword
                    lSmartIntegrationTaskManager.TaskMethod = TaskMethod
                    lSmartIntegrationTaskManager.TaskType = TaskType
                    lSmartIntegrationTaskManager.FileFormatFileName = FileFormatFileName
                    lSmartIntegrationTaskManager.FileFormatType = FileFormatType
                    lSmartIntegrationTaskManager.CSVDelimiter = CSVDelimiter
                    lSmartIntegrationTaskManager.DoTask_RENDATIX_IMPORT_CUSTOMER()
                    ' Writes the task manager's log back to this class's SyncErrorLog member. The
                    ' outer Catch and the next row both use that member.
                    SyncErrorLog = lSmartIntegrationTaskManager.SyncErrorLog
                    lSmartIntegrationTaskManager = Nothing


                Catch ex As Exception
                    ' Example: a task failure with message M is logged as "Failed to import from
                    ' RENDATIX Customer Excel files: M".
                    Dim lErrorMessage As String = "Failed to import from RENDATIX Customer Excel files"
                    Throw New Exception(lErrorMessage & ": " & ex.Message, ex)
                End Try

            Next


            ' Set only when the loop ends without an exception, including the case where there
            ' were no rows.
            DoProcess_RENDATIX_IMPORT_CUSTOMER = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            DoProcess_RENDATIX_IMPORT_CUSTOMER = False
        Finally
            lSqlConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Looks up rows for RENDATIX_IMPORT_CUS_INVOICE and runs DoTask_RENDATIX_IMPORT_CUS_INVOICE
    ''' once per row, stopping at the first failure.
    ''' </summary>
    Public Function DoProcess_RENDATIX_IMPORT_CUS_INVOICE() As Boolean
        DoProcess_RENDATIX_IMPORT_CUS_INVOICE = False

        Dim lDt As DataTable = New DataTable
        Dim lSqlConn As New SqlConnection(FAcDBConnection.DBConnectionString)
        ' Everything from Open through the loop sits in one Try. A connection failure, a lookup
        ' timeout, a missing column or a failed task all end the same way: one line in
        ' SyncErrorLog and a False result.
        Try
            lSqlConn.Open()

            Dim lSelCommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using lSqlAdapt As New SqlClient.SqlDataAdapter(lSelCommandText, lSqlConn)
                lSqlAdapt.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                ' The 600-second limit applies only to this lookup command. It is not applied to
                ' anything the task manager runs later.
                lSqlAdapt.SelectCommand.CommandTimeout = 600


                ' Sends "RENDATIX_IMPORT_CUS_INVOICE" as the task key.
                lSqlAdapt.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.RENDATIX_IMPORT_CUS_INVOICE.ToString)

                lSqlAdapt.Fill(lDt)
            End Using

            For Each NextRow As DataRow In lDt.Rows
                Dim AcIntegrationProjectMID As String = NextRow("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = NextRow("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = NextRow("AcCompanyID").ToString
                ' The task's ImportPath comes from this column, so an unset value reaches the task
                ' as an empty string.
                Dim FileImportDirectory As String = NextRow("FileImportDirectory").ToString
                Dim ServiceUrl As String = NextRow("ServiceUrl").ToString
                Dim ServiceUsername As String = NextRow("ServiceUsername").ToString
                Dim ServicePassword As String = NextRow("ServicePassword").ToString
                Dim TaskMethod As String = NextRow("TaskMethod").ToString
                Dim TaskType As String = NextRow("TaskType").ToString
                Dim FileFormatFileName As String = NextRow("FileFormatFileName").ToString
                Dim FileFormatType As String = NextRow("FileFormatType").ToString
                Dim CSVDelimiter As String = NextRow("CSVDelimiter").ToString

                Try
                    Dim lSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    lSmartIntegrationTaskManager.AcCompanyID = AcCompanyID
                    lSmartIntegrationTaskManager.AcIntegrationProjectMID = AcIntegrationProjectMID

                    lSmartIntegrationTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    lSmartIntegrationTaskManager.lblProgress = lblProgress
                    lSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    lSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    lSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    lSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"

                    lSmartIntegrationTaskManager.ImportPath = FileImportDirectory
                    lSmartIntegrationTaskManager.ServiceUrl = ServiceUrl
                    lSmartIntegrationTaskManager.ServiceUsername = ServiceUsername
                    lSmartIntegrationTaskManager.ServicePassword = ServicePassword
                    lSmartIntegrationTaskManager.TaskMethod = TaskMethod
                    lSmartIntegrationTaskManager.TaskType = TaskType
                    lSmartIntegrationTaskManager.FileFormatFileName = FileFormatFileName
                    lSmartIntegrationTaskManager.FileFormatType = FileFormatType
                    lSmartIntegrationTaskManager.CSVDelimiter = CSVDelimiter
                    ' The invoice task starts only after all of this row's settings have been
                    ' assigned above. The call takes no parameters.
                    lSmartIntegrationTaskManager.DoTask_RENDATIX_IMPORT_CUS_INVOICE()
                    SyncErrorLog = lSmartIntegrationTaskManager.SyncErrorLog
                    lSmartIntegrationTaskManager = Nothing


                Catch ex As Exception
                    Dim lErrorMessage As String = "Failed to import from RENDATIX Customer Invoice Excel files"
                    ' Passing ex as the inner exception keeps its stack trace. The outer Catch
                    ' logs only Message, so only the combined text reaches SyncErrorLog.
                    Throw New Exception(lErrorMessage & ": " & ex.Message, ex)
                End Try

            Next


            DoProcess_RENDATIX_IMPORT_CUS_INVOICE = True

        Catch ex As Exception
            ' For a task failure this logs one combined line: the fixed invoice text, a colon and
            ' a space, and then the task's own message.
            SyncErrorLog.AppendLine(ex.Message)
            DoProcess_RENDATIX_IMPORT_CUS_INVOICE = False
        Finally
            lSqlConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Credit note counterpart of the customer invoice import. The lookup key is
    ''' RENDATIX_IMPORT_CUS_CREDIT_NOTE, but the task method called is
    ''' DoTask_RENDATIX_IMPORT_CUS_CN.
    ''' </summary>
    Public Function DoProcess_RENDATIX_IMPORT_CUS_CREDIT_NOTE() As Boolean
        DoProcess_RENDATIX_IMPORT_CUS_CREDIT_NOTE = False

        Dim lDt As DataTable = New DataTable
        Dim lSqlConn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            lSqlConn.Open()

            Dim lSelCommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using lSqlAdapt As New SqlClient.SqlDataAdapter(lSelCommandText, lSqlConn)
                lSqlAdapt.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                lSqlAdapt.SelectCommand.CommandTimeout = 600


                ' Sends "RENDATIX_IMPORT_CUS_CREDIT_NOTE" as the task key.
                lSqlAdapt.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.RENDATIX_IMPORT_CUS_CREDIT_NOTE.ToString)

                ' Fill runs while lSqlConn is open. The adapter is disposed right after, before
                ' any task starts, and the connection stays open.
                lSqlAdapt.Fill(lDt)
            End Using

            ' With three returned rows where the second task throws, the first row's task
            ' completes, the second row's failure is logged, and the third row never runs. The
            ' function then returns False.
            For Each NextRow As DataRow In lDt.Rows
                Dim AcIntegrationProjectMID As String = NextRow("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = NextRow("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = NextRow("AcCompanyID").ToString
                Dim FileImportDirectory As String = NextRow("FileImportDirectory").ToString
                Dim ServiceUrl As String = NextRow("ServiceUrl").ToString
                Dim ServiceUsername As String = NextRow("ServiceUsername").ToString
                Dim ServicePassword As String = NextRow("ServicePassword").ToString
                Dim TaskMethod As String = NextRow("TaskMethod").ToString
                Dim TaskType As String = NextRow("TaskType").ToString
                Dim FileFormatFileName As String = NextRow("FileFormatFileName").ToString
                Dim FileFormatType As String = NextRow("FileFormatType").ToString
                Dim CSVDelimiter As String = NextRow("CSVDelimiter").ToString

                Try
                    ' Each row gets its own task manager. None is reused between rows or between
                    ' the DoProcess functions.
                    Dim lSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    lSmartIntegrationTaskManager.AcCompanyID = AcCompanyID
                    lSmartIntegrationTaskManager.AcIntegrationProjectMID = AcIntegrationProjectMID

                    lSmartIntegrationTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    lSmartIntegrationTaskManager.lblProgress = lblProgress
                    lSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    lSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    lSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    lSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"

                    lSmartIntegrationTaskManager.ImportPath = FileImportDirectory
                    lSmartIntegrationTaskManager.ServiceUrl = ServiceUrl
                    lSmartIntegrationTaskManager.ServiceUsername = ServiceUsername
                    lSmartIntegrationTaskManager.ServicePassword = ServicePassword
                    lSmartIntegrationTaskManager.TaskMethod = TaskMethod
                    lSmartIntegrationTaskManager.TaskType = TaskType
                    lSmartIntegrationTaskManager.FileFormatFileName = FileFormatFileName
                    lSmartIntegrationTaskManager.FileFormatType = FileFormatType
                    lSmartIntegrationTaskManager.CSVDelimiter = CSVDelimiter
                    ' CUS_CN here pairs with the CUS_CREDIT_NOTE lookup key above. Keep the two in
                    ' step when editing either one.
                    lSmartIntegrationTaskManager.DoTask_RENDATIX_IMPORT_CUS_CN()
                    SyncErrorLog = lSmartIntegrationTaskManager.SyncErrorLog
                    lSmartIntegrationTaskManager = Nothing


                Catch ex As Exception
                    Dim lErrorMessage As String = "Failed to import from RENDATIX Customer Credit Note Excel files"
                    Throw New Exception(lErrorMessage & ": " & ex.Message, ex)
                End Try

            Next


            DoProcess_RENDATIX_IMPORT_CUS_CREDIT_NOTE = True

        Catch ex As Exception
            ' The text logged here already carries the credit note prefix added by the inner
            ' Catch, so the failing task kind can be read from the log line.
            SyncErrorLog.AppendLine(ex.Message)
            DoProcess_RENDATIX_IMPORT_CUS_CREDIT_NOTE = False
        Finally
            lSqlConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Customer debit note import, keyed on RENDATIX_IMPORT_CUS_DEBIT_NOTE and calling
    ''' DoTask_RENDATIX_IMPORT_CUS_DN for each row. Connection handling, lookup and error handling
    ''' match the other functions here.
    ''' </summary>
    Public Function DoProcess_RENDATIX_IMPORT_CUS_DEBIT_NOTE() As Boolean
        DoProcess_RENDATIX_IMPORT_CUS_DEBIT_NOTE = False

        Dim lDt As DataTable = New DataTable
        Dim lSqlConn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            lSqlConn.Open()

            Dim lSelCommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using lSqlAdapt As New SqlClient.SqlDataAdapter(lSelCommandText, lSqlConn)
                lSqlAdapt.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                lSqlAdapt.SelectCommand.CommandTimeout = 600


                ' Sends "RENDATIX_IMPORT_CUS_DEBIT_NOTE" as the task key.
                lSqlAdapt.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.RENDATIX_IMPORT_CUS_DEBIT_NOTE.ToString)

                lSqlAdapt.Fill(lDt)
            End Using

            ' Only rows returned for this key are visited. The stored procedure decides which
            ' project tasks qualify.
            For Each NextRow As DataRow In lDt.Rows
                Dim AcIntegrationProjectMID As String = NextRow("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = NextRow("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = NextRow("AcCompanyID").ToString
                Dim FileImportDirectory As String = NextRow("FileImportDirectory").ToString
                Dim ServiceUrl As String = NextRow("ServiceUrl").ToString
                Dim ServiceUsername As String = NextRow("ServiceUsername").ToString
                Dim ServicePassword As String = NextRow("ServicePassword").ToString
                Dim TaskMethod As String = NextRow("TaskMethod").ToString
                Dim TaskType As String = NextRow("TaskType").ToString
                Dim FileFormatFileName As String = NextRow("FileFormatFileName").ToString
                Dim FileFormatType As String = NextRow("FileFormatType").ToString
                Dim CSVDelimiter As String = NextRow("CSVDelimiter").ToString

                Try
                    Dim lSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    lSmartIntegrationTaskManager.AcCompanyID = AcCompanyID
                    lSmartIntegrationTaskManager.AcIntegrationProjectMID = AcIntegrationProjectMID

                    lSmartIntegrationTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    lSmartIntegrationTaskManager.lblProgress = lblProgress
                    lSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    lSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    ' If this row's task throws, the read-back after the call is skipped, and
                    ' SyncErrorLog keeps whatever object it held before this row.
                    lSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    lSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"

                    lSmartIntegrationTaskManager.ImportPath = FileImportDirectory
                    lSmartIntegrationTaskManager.ServiceUrl = ServiceUrl
                    lSmartIntegrationTaskManager.ServiceUsername = ServiceUsername
                    lSmartIntegrationTaskManager.ServicePassword = ServicePassword
                    lSmartIntegrationTaskManager.TaskMethod = TaskMethod
                    lSmartIntegrationTaskManager.TaskType = TaskType
                    lSmartIntegrationTaskManager.FileFormatFileName = FileFormatFileName
                    lSmartIntegrationTaskManager.FileFormatType = FileFormatType
                    lSmartIntegrationTaskManager.CSVDelimiter = CSVDelimiter
                    ' Suffix CUS_DN pairs with the CUS_DEBIT_NOTE lookup key.
                    lSmartIntegrationTaskManager.DoTask_RENDATIX_IMPORT_CUS_DN()
                    SyncErrorLog = lSmartIntegrationTaskManager.SyncErrorLog
                    lSmartIntegrationTaskManager = Nothing


                Catch ex As Exception
                    ' The message identifies the task kind only. The row's company and project
                    ' values are not added to it.
                    Dim lErrorMessage As String = "Failed to import from RENDATIX Customer Debit Note Excel files"
                    Throw New Exception(lErrorMessage & ": " & ex.Message, ex)
                End Try

            Next


            DoProcess_RENDATIX_IMPORT_CUS_DEBIT_NOTE = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            DoProcess_RENDATIX_IMPORT_CUS_DEBIT_NOTE = False
        Finally
            lSqlConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Supplier import, keyed on RENDATIX_IMPORT_SUPPLIER and calling
    ''' DoTask_RENDATIX_IMPORT_SUPPLIER. Here the method suffix matches the key, unlike the credit
    ''' and debit note functions.
    ''' </summary>
    Public Function DoProcess_RENDATIX_IMPORT_SUPPLIER() As Boolean
        DoProcess_RENDATIX_IMPORT_SUPPLIER = False

        Dim lDt As DataTable = New DataTable
        Dim lSqlConn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' If Open throws, the lookup never runs and the exception goes straight to the outer
            ' Catch, which logs it and returns False.
            lSqlConn.Open()

            Dim lSelCommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using lSqlAdapt As New SqlClient.SqlDataAdapter(lSelCommandText, lSqlConn)
                lSqlAdapt.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                lSqlAdapt.SelectCommand.CommandTimeout = 600


                ' Sends "RENDATIX_IMPORT_SUPPLIER" as the task key.
                lSqlAdapt.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.RENDATIX_IMPORT_SUPPLIER.ToString)

                ' Rows are copied into lDt here, before the loop. Changes the procedure's data
                ' might see later do not affect this run.
                lSqlAdapt.Fill(lDt)
            End Using

            For Each NextRow As DataRow In lDt.Rows
                Dim AcIntegrationProjectMID As String = NextRow("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = NextRow("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = NextRow("AcCompanyID").ToString
                Dim FileImportDirectory As String = NextRow("FileImportDirectory").ToString
                Dim ServiceUrl As String = NextRow("ServiceUrl").ToString
                Dim ServiceUsername As String = NextRow("ServiceUsername").ToString
                Dim ServicePassword As String = NextRow("ServicePassword").ToString
                Dim TaskMethod As String = NextRow("TaskMethod").ToString
                Dim TaskType As String = NextRow("TaskType").ToString
                Dim FileFormatFileName As String = NextRow("FileFormatFileName").ToString
                Dim FileFormatType As String = NextRow("FileFormatType").ToString
                Dim CSVDelimiter As String = NextRow("CSVDelimiter").ToString

                Try
                    Dim lSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    lSmartIntegrationTaskManager.AcCompanyID = AcCompanyID
                    lSmartIntegrationTaskManager.AcIntegrationProjectMID = AcIntegrationProjectMID

                    lSmartIntegrationTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    lSmartIntegrationTaskManager.lblProgress = lblProgress
                    lSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    lSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    ' The same SyncErrorLog is threaded through every row in turn: it is passed in
                    ' here and read back after the task returns.
                    lSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    lSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"

                    lSmartIntegrationTaskManager.ImportPath = FileImportDirectory
                    lSmartIntegrationTaskManager.ServiceUrl = ServiceUrl
                    lSmartIntegrationTaskManager.ServiceUsername = ServiceUsername
                    lSmartIntegrationTaskManager.ServicePassword = ServicePassword
                    lSmartIntegrationTaskManager.TaskMethod = TaskMethod
                    lSmartIntegrationTaskManager.TaskType = TaskType
                    lSmartIntegrationTaskManager.FileFormatFileName = FileFormatFileName
                    lSmartIntegrationTaskManager.FileFormatType = FileFormatType
                    lSmartIntegrationTaskManager.CSVDelimiter = CSVDelimiter
                    ' Runs the supplier import using only the properties set above.
                    lSmartIntegrationTaskManager.DoTask_RENDATIX_IMPORT_SUPPLIER()
                    SyncErrorLog = lSmartIntegrationTaskManager.SyncErrorLog
                    lSmartIntegrationTaskManager = Nothing


                Catch ex As Exception
                    ' Example: a task failure with message M is logged as "Failed to import from
                    ' RENDATIX Supplier Excel files: M".
                    Dim lErrorMessage As String = "Failed to import from RENDATIX Supplier Excel files"
                    Throw New Exception(lErrorMessage & ": " & ex.Message, ex)
                End Try

            Next


            DoProcess_RENDATIX_IMPORT_SUPPLIER = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            DoProcess_RENDATIX_IMPORT_SUPPLIER = False
        Finally
            ' Closes the lookup connection only. Any connection the task manager used through
            ' FAcDBConnection is not touched here.
            lSqlConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Supplier invoice import, keyed on RENDATIX_IMPORT_SUP_INVOICE and calling
    ''' DoTask_RENDATIX_IMPORT_SUP_INVOICE. Its suffix matches the key.
    ''' </summary>
    Public Function DoProcess_RENDATIX_IMPORT_SUP_INVOICE() As Boolean
        DoProcess_RENDATIX_IMPORT_SUP_INVOICE = False

        Dim lDt As DataTable = New DataTable
        Dim lSqlConn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            lSqlConn.Open()

            Dim lSelCommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using lSqlAdapt As New SqlClient.SqlDataAdapter(lSelCommandText, lSqlConn)
                lSqlAdapt.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                lSqlAdapt.SelectCommand.CommandTimeout = 600


                ' Sends "RENDATIX_IMPORT_SUP_INVOICE" as the task key.
                lSqlAdapt.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.RENDATIX_IMPORT_SUP_INVOICE.ToString)

                ' The procedure name, parameter name and timeout are the same in every function
                ' here. Only the enum value sent changes which rows come back.
                lSqlAdapt.Fill(lDt)
            End Using

            For Each NextRow As DataRow In lDt.Rows
                Dim AcIntegrationProjectMID As String = NextRow("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = NextRow("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = NextRow("AcCompanyID").ToString
                Dim FileImportDirectory As String = NextRow("FileImportDirectory").ToString
                Dim ServiceUrl As String = NextRow("ServiceUrl").ToString
                Dim ServiceUsername As String = NextRow("ServiceUsername").ToString
                Dim ServicePassword As String = NextRow("ServicePassword").ToString
                Dim TaskMethod As String = NextRow("TaskMethod").ToString
                Dim TaskType As String = NextRow("TaskType").ToString
                Dim FileFormatFileName As String = NextRow("FileFormatFileName").ToString
                Dim FileFormatType As String = NextRow("FileFormatType").ToString
                Dim CSVDelimiter As String = NextRow("CSVDelimiter").ToString

                ' The inner Try covers only the task manager's setup and run. Reading the row's
                ' columns above happens outside it, so a missing column is logged without the
                ' supplier invoice prefix.
                Try
                    Dim lSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    lSmartIntegrationTaskManager.AcCompanyID = AcCompanyID
                    lSmartIntegrationTaskManager.AcIntegrationProjectMID = AcIntegrationProjectMID

                    lSmartIntegrationTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    lSmartIntegrationTaskManager.lblProgress = lblProgress
                    lSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    lSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    lSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    lSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"

                    lSmartIntegrationTaskManager.ImportPath = FileImportDirectory
                    lSmartIntegrationTaskManager.ServiceUrl = ServiceUrl
                    lSmartIntegrationTaskManager.ServiceUsername = ServiceUsername
                    lSmartIntegrationTaskManager.ServicePassword = ServicePassword
                    lSmartIntegrationTaskManager.TaskMethod = TaskMethod
                    lSmartIntegrationTaskManager.TaskType = TaskType
                    lSmartIntegrationTaskManager.FileFormatFileName = FileFormatFileName
                    lSmartIntegrationTaskManager.FileFormatType = FileFormatType
                    lSmartIntegrationTaskManager.CSVDelimiter = CSVDelimiter
                    ' If this call throws, nothing further in the loop body runs for this row and
                    ' the loop ends.
                    lSmartIntegrationTaskManager.DoTask_RENDATIX_IMPORT_SUP_INVOICE()
                    SyncErrorLog = lSmartIntegrationTaskManager.SyncErrorLog
                    lSmartIntegrationTaskManager = Nothing


                Catch ex As Exception
                    Dim lErrorMessage As String = "Failed to import from RENDATIX Supplier Invoice Excel files"
                    Throw New Exception(lErrorMessage & ": " & ex.Message, ex)
                End Try

            Next


            ' Set only after every returned row's task has returned without throwing.
            DoProcess_RENDATIX_IMPORT_SUP_INVOICE = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            DoProcess_RENDATIX_IMPORT_SUP_INVOICE = False
        Finally
            lSqlConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Supplier credit note import, keyed on RENDATIX_IMPORT_SUP_CREDIT_NOTE and calling
    ''' DoTask_RENDATIX_IMPORT_SUP_CN for each row.
    ''' </summary>
    Public Function DoProcess_RENDATIX_IMPORT_SUP_CREDIT_NOTE() As Boolean
        DoProcess_RENDATIX_IMPORT_SUP_CREDIT_NOTE = False

        Dim lDt As DataTable = New DataTable
        Dim lSqlConn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            lSqlConn.Open()

            Dim lSelCommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using lSqlAdapt As New SqlClient.SqlDataAdapter(lSelCommandText, lSqlConn)
                lSqlAdapt.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                lSqlAdapt.SelectCommand.CommandTimeout = 600


                ' Sends "RENDATIX_IMPORT_SUP_CREDIT_NOTE" as the task key.
                lSqlAdapt.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.RENDATIX_IMPORT_SUP_CREDIT_NOTE.ToString)

                ' An exception from Fill, such as a timeout after 600 seconds, skips the loop and
                ' is logged unwrapped, without the credit note prefix.
                lSqlAdapt.Fill(lDt)
            End Using

            For Each NextRow As DataRow In lDt.Rows
                Dim AcIntegrationProjectMID As String = NextRow("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = NextRow("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = NextRow("AcCompanyID").ToString
                Dim FileImportDirectory As String = NextRow("FileImportDirectory").ToString
                Dim ServiceUrl As String = NextRow("ServiceUrl").ToString
                Dim ServiceUsername As String = NextRow("ServiceUsername").ToString
                Dim ServicePassword As String = NextRow("ServicePassword").ToString
                Dim TaskMethod As String = NextRow("TaskMethod").ToString
                Dim TaskType As String = NextRow("TaskType").ToString
                Dim FileFormatFileName As String = NextRow("FileFormatFileName").ToString
                Dim FileFormatType As String = NextRow("FileFormatType").ToString
                Dim CSVDelimiter As String = NextRow("CSVDelimiter").ToString

                Try
                    ' The task manager is built from FAcDBConnection, the same object that
                    ' supplied the connection string for the lookup.
                    Dim lSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    lSmartIntegrationTaskManager.AcCompanyID = AcCompanyID
                    lSmartIntegrationTaskManager.AcIntegrationProjectMID = AcIntegrationProjectMID

                    lSmartIntegrationTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    lSmartIntegrationTaskManager.lblProgress = lblProgress
                    lSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    lSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    lSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    lSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"

                    lSmartIntegrationTaskManager.ImportPath = FileImportDirectory
                    lSmartIntegrationTaskManager.ServiceUrl = ServiceUrl
                    lSmartIntegrationTaskManager.ServiceUsername = ServiceUsername
                    lSmartIntegrationTaskManager.ServicePassword = ServicePassword
                    lSmartIntegrationTaskManager.TaskMethod = TaskMethod
                    lSmartIntegrationTaskManager.TaskType = TaskType
                    lSmartIntegrationTaskManager.FileFormatFileName = FileFormatFileName
                    lSmartIntegrationTaskManager.FileFormatType = FileFormatType
                    lSmartIntegrationTaskManager.CSVDelimiter = CSVDelimiter
                    ' Suffix SUP_CN pairs with the SUP_CREDIT_NOTE lookup key.
                    lSmartIntegrationTaskManager.DoTask_RENDATIX_IMPORT_SUP_CN()
                    SyncErrorLog = lSmartIntegrationTaskManager.SyncErrorLog
                    lSmartIntegrationTaskManager = Nothing


                Catch ex As Exception
                    ' Example: a task failure with message M is logged as "Failed to import from
                    ' RENDATIX Supplier Credit Note Excel files: M".
                    Dim lErrorMessage As String = "Failed to import from RENDATIX Supplier Credit Note Excel files"
                    Throw New Exception(lErrorMessage & ": " & ex.Message, ex)
                End Try

            Next


            DoProcess_RENDATIX_IMPORT_SUP_CREDIT_NOTE = True

        Catch ex As Exception
            ' The exception is logged and swallowed here, so callers see only the False result.
            SyncErrorLog.AppendLine(ex.Message)
            DoProcess_RENDATIX_IMPORT_SUP_CREDIT_NOTE = False
        Finally
            ' Runs whether the function succeeded or failed, closing the lookup connection that
            ' stayed open through the whole loop.
            lSqlConn.Close()
        End Try

    End Function


End Class

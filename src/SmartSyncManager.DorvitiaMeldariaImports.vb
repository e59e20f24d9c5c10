' Runs scheduled file imports for integration projects, with one function per import task. Each
' DoProcess function asks the stored procedure pfGetIntegrationProjectTaskAsForActiveAutoTask for
' the active projects tied to its task name. For every returned row it builds a new
' SmartIntegrationTaskManager, copies onto it the row's settings plus the class's shared trigger
' method, progress controls and logs, and calls one DoTask method. Rows run one after another in
' the order the procedure returns them, and the first row that throws stops the rest. SyncErrorLog
' carries state through these calls: each worker is given it, the class takes it back after a
' successful row, and it is appended to when anything fails. A function returns True only when the
' lookup and every row finish without an exception.
Imports SmartAccLibrary
Imports DevExpress.XtraEditors
Imports System.Text

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' The same trigger method, progress controls and logs are passed to every worker, so all rows
    ''' report to the same display and log.
    ''' </summary>
    ''' <summary>
    ''' This must be set before a DoProcess call. Failure messages are appended to it, and after
    ''' each successful row it is replaced by the worker's log.
    ''' </summary>

    ''' <summary>
    ''' Imports customer credit notes for every active project whose task is
    ''' DORVITIA_IMPORT_CUS_CREDIT_NOTE. Returns False if loading the projects or any row fails.
    ''' Returns True otherwise, including when no project is active.
    ''' </summary>
    Function DoProcess_DORVITIA_IMPORT_CUS_CREDIT_NOTE() As Boolean
        ' Success becomes True only after the loop ends normally. An exception from Open, from
        ' Fill or from any row therefore leaves it False for the Return at the end.
        Dim Success As Boolean = False
        ' The table is filled in full before the first row is processed, and a DataTable keeps its
        ' rows in memory. Changes a worker makes to the project tables during the loop therefore
        ' do not change which rows this call runs.
        Dim AcIntegrationProjectDataTable As New DataTable
        ' This connection serves only the project lookup. It stays open through the whole row loop
        ' while the workers run, and only the Finally block closes it. The workers are given
        ' FAcDBConnection instead.
        Dim dbConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            dbConn.Open()
            Dim SqlCommand = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(SqlCommand, dbConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The enum member name, for example "DORVITIA_IMPORT_CUS_CREDIT_NOTE", is the key
                ' the stored procedure filters on. Renaming the member changes the value sent.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.DORVITIA_IMPORT_CUS_CREDIT_NOTE.ToString)
                ' Fill adds one DataRow per returned row. An empty result leaves an empty table,
                ' so the loop body never runs, no worker is created and nothing is logged.
                da.Fill(AcIntegrationProjectDataTable)
            End Using

            For Each row As DataRow In AcIntegrationProjectDataTable.Rows
                ' If the result set lacks a column, row.Item throws here, outside the inner Try.
                ' The outer Catch then logs that message without the import prefix, and the method
                ' returns False.
                Dim AcIntegrationProjectMID As String = row.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = row.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = row.Item("AcCompanyID").ToString
                Dim ImportPath As String = row.Item("FileImportDirectory").ToString

                Dim ServiceUrl As String = row.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = row.Item("ServiceUsername").ToString
                Dim ServicePassword As String = row.Item("ServicePassword").ToString
                Dim TaskMethod As String = row.Item("TaskMethod").ToString
                Dim TaskType As String = row.Item("TaskType").ToString

                Dim FileFormatFileName As String = row.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = row.Item("FileFormatType").ToString
                Dim CSVDelimiter As String = row.Item("CSVDelimiter").ToString


                Try
                    ' A fresh worker per row keeps one project's settings from leaking into the
                    ' next, because every property below is set again from the current row.
                    Dim newTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    newTask.AcCompanyID = AcCompanyID
                    newTask.AcIntegrationProjectMID = AcIntegrationProjectMID
                    newTask.MySyncTriggerMethod = MySyncTriggerMethod
                    newTask.lblProgress = lblProgress
                    newTask.pbarMaster = pbarMaster
                    newTask.mmProcessLog = mmProcessLog
                    newTask.SyncErrorLog = SyncErrorLog
                    newTask.SyncBy = "PROCESS MANAGER"
                    newTask.ImportPath = ImportPath
                    newTask.ServiceUrl = ServiceUrl
                    newTask.ServiceUsername = ServiceUsername
                    newTask.ServicePassword = ServicePassword
                    newTask.TaskMethod = TaskMethod
                    newTask.TaskType = TaskType
                    newTask.FileFormatFileName = FileFormatFileName
                    newTask.FileFormatType = FileFormatType
                    newTask.CSVDelimiter = CSVDelimiter

                    newTask.DoTask_DORVITIA_IMPORT_CUS_CN()

                    ' Once a row succeeds, the class holds the worker's SyncErrorLog, so the next
                    ' row's worker and the outer Catch both see whatever that worker left in it.
                    SyncErrorLog = newTask.SyncErrorLog
                    newTask = Nothing
                Catch ex As Exception
                    ' Worked example: if the worker throws with the message Sheet not found, the
                    ' outer Catch logs this text followed by a colon, a space and Sheet not found.
                    Dim errMsg As String = "Failed to import from Dorvitia Customer Credit Note Excel files"
                    ' This throw is caught by the outer Catch of the same method, so the first
                    ' failing row ends the loop. Later rows are not run, the method returns False,
                    ' and the log holds the message above with the worker's exception message.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            Success = True

        Catch ex As Exception
            ' Whatever ended the run, only the exception's Message is appended here. The inner
            ' exception and stack traces are not written, so each failed call adds one entry to
            ' the log.
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            ' Close runs on success, on failure, and when Open itself failed. Closing a
            ' SqlConnection that never opened has no effect, so this line does not raise a second
            ' error.
            dbConn.Close()
        End Try

        Return Success

    End Function

    ''' <summary>
    ''' Imports customer debit notes for every active project whose task is
    ''' DORVITIA_IMPORT_CUS_DEBIT_NOTE. It follows the same steps and failure rules as the credit
    ''' note method above.
    ''' </summary>
    Function DoProcess_DORVITIA_IMPORT_CUS_DEBIT_NOTE() As Boolean
        Dim Success As Boolean = False
        Dim AcIntegrationProjectDataTable As New DataTable
        ' Each DoProcess function opens its own connection from
        ' FAcDBConnection.DBConnectionString. Calling several of them in turn therefore opens and
        ' closes one connection per call.
        Dim dbConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            dbConn.Open()
            Dim SqlCommand = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(SqlCommand, dbConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The procedure is filtered by the name "DORVITIA_IMPORT_CUS_DEBIT_NOTE". Renaming
                ' the enum member changes which projects are found.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.DORVITIA_IMPORT_CUS_DEBIT_NOTE.ToString)
                da.Fill(AcIntegrationProjectDataTable)
            End Using

            ' If the procedure lists a project twice, that project is imported twice, each time
            ' with a new worker, because nothing here removes duplicate rows.
            For Each row As DataRow In AcIntegrationProjectDataTable.Rows
                Dim AcIntegrationProjectMID As String = row.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = row.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = row.Item("AcCompanyID").ToString
                ' The procedure's column is FileImportDirectory, while the worker property is
                ' ImportPath. If the column is renamed in the procedure, this read throws and the
                ' whole run returns False.
                Dim ImportPath As String = row.Item("FileImportDirectory").ToString

                Dim ServiceUrl As String = row.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = row.Item("ServiceUsername").ToString
                Dim ServicePassword As String = row.Item("ServicePassword").ToString
                Dim TaskMethod As String = row.Item("TaskMethod").ToString
                Dim TaskType As String = row.Item("TaskType").ToString

                Dim FileFormatFileName As String = row.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = row.Item("FileFormatType").ToString
                Dim CSVDelimiter As String = row.Item("CSVDelimiter").ToString


                Try
                    Dim newTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    newTask.AcCompanyID = AcCompanyID
                    newTask.AcIntegrationProjectMID = AcIntegrationProjectMID
                    newTask.MySyncTriggerMethod = MySyncTriggerMethod
                    newTask.lblProgress = lblProgress
                    newTask.pbarMaster = pbarMaster
                    newTask.mmProcessLog = mmProcessLog
                    newTask.SyncErrorLog = SyncErrorLog
                    newTask.SyncBy = "PROCESS MANAGER"
                    newTask.ImportPath = ImportPath
                    newTask.ServiceUrl = ServiceUrl
                    newTask.ServiceUsername = ServiceUsername
                    newTask.ServicePassword = ServicePassword
                    newTask.TaskMethod = TaskMethod
                    newTask.TaskType = TaskType
                    newTask.FileFormatFileName = FileFormatFileName
                    newTask.FileFormatType = FileFormatType
                    newTask.CSVDelimiter = CSVDelimiter

                    ' This call, the task name in the filter and the message text are the only
                    ' differences from the credit note function above; every other step is the
                    ' same.
                    newTask.DoTask_DORVITIA_IMPORT_CUS_DN()

                    SyncErrorLog = newTask.SyncErrorLog
                    newTask = Nothing
                Catch ex As Exception
                    Dim errMsg As String = "Failed to import from Dorvitia Customer Debit Note Excel files"
                    ' Worked example: with three projects where the second throws, the first is
                    ' imported, the second's wrapped message is logged, the third never starts,
                    ' and the function returns False.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            Success = True

        Catch ex As Exception
            ' If SyncErrorLog is Nothing, AppendLine raises a NullReferenceException. That
            ' exception leaves the function without a return value, although Finally still closes
            ' the connection.
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            dbConn.Close()
        End Try

        Return Success


    End Function

    ''' <summary>
    ''' Imports customer invoices for every active project whose task is
    ''' MELDARIA_IMPORT_CUS_INVOICE. A failing row stops the remaining rows and makes the method
    ''' return False. No rows gives True.
    ''' </summary>
    Function DoProcess_MELDARIA_IMPORT_CUS_INVOICE() As Boolean
        ' All eight functions repeat this layout line for line. A change to the lookup, the loop
        ' or the error handling in one of them leaves the other seven as they were.
        Dim Success As Boolean = False
        Dim AcIntegrationProjectDataTable As New DataTable
        Dim dbConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            dbConn.Open()
            Dim SqlCommand = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(SqlCommand, dbConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The procedure is filtered by the name "MELDARIA_IMPORT_CUS_INVOICE".
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELDARIA_IMPORT_CUS_INVOICE.ToString)
                ' Fill runs on a connection that is already open, so it leaves that connection
                ' open. It loads the rows the procedure returns for this task name in one result
                ' set.
                da.Fill(AcIntegrationProjectDataTable)
            End Using

            For Each row As DataRow In AcIntegrationProjectDataTable.Rows
                Dim AcIntegrationProjectMID As String = row.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = row.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = row.Item("AcCompanyID").ToString
                Dim ImportPath As String = row.Item("FileImportDirectory").ToString

                Dim ServiceUrl As String = row.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = row.Item("ServiceUsername").ToString
                Dim ServicePassword As String = row.Item("ServicePassword").ToString
                Dim TaskMethod As String = row.Item("TaskMethod").ToString
                Dim TaskType As String = row.Item("TaskType").ToString

                Dim FileFormatFileName As String = row.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = row.Item("FileFormatType").ToString
                Dim CSVDelimiter As String = row.Item("CSVDelimiter").ToString


                Try
                    ' Every worker is built on the same FAcDBConnection object that this class
                    ' holds, while the project values differ from row to row.
                    Dim newTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    newTask.AcCompanyID = AcCompanyID
                    newTask.AcIntegrationProjectMID = AcIntegrationProjectMID
                    newTask.MySyncTriggerMethod = MySyncTriggerMethod
                    newTask.lblProgress = lblProgress
                    newTask.pbarMaster = pbarMaster
                    newTask.mmProcessLog = mmProcessLog
                    ' Each worker is handed the log as it stands after the earlier rows, which
                    ' carries the log forward from one row to the next.
                    newTask.SyncErrorLog = SyncErrorLog
                    newTask.SyncBy = "PROCESS MANAGER"
                    newTask.ImportPath = ImportPath
                    newTask.ServiceUrl = ServiceUrl
                    newTask.ServiceUsername = ServiceUsername
                    newTask.ServicePassword = ServicePassword
                    newTask.TaskMethod = TaskMethod
                    newTask.TaskType = TaskType
                    newTask.FileFormatFileName = FileFormatFileName
                    newTask.FileFormatType = FileFormatType
                    newTask.CSVDelimiter = CSVDelimiter

                    ' The worker takes no arguments, so every property above must be set before
                    ' this call. It returns no value, so the loop learns of a failure only through
                    ' an exception.
                    newTask.DoTask_MELDARIA_IMPORT_CUS_INVOICE()

                    SyncErrorLog = newTask.SyncErrorLog
                    newTask = Nothing
                Catch ex As Exception
                    Dim errMsg As String = "Failed to import from MELDARIA Customer Invoice Excel files"
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            ' Success here depends only on exceptions. Anything a worker merely writes to
            ' SyncErrorLog without throwing does not make this function return False.
            Success = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            dbConn.Close()
        End Try

        Return Success

    End Function

    ''' <summary>
    ''' Imports customer credit notes for every active project whose task is
    ''' MELDARIA_IMPORT_CUS_CREDIT_NOTE. It uses the same steps and failure rules as the other
    ''' DoProcess methods.
    ''' </summary>
    Function DoProcess_MELDARIA_IMPORT_CUS_CREDIT_NOTE() As Boolean
        Dim Success As Boolean = False
        Dim AcIntegrationProjectDataTable As New DataTable
        Dim dbConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' Opening the connection before Fill means Fill leaves it open afterwards. If Open
            ' fails, control goes straight to the outer Catch with an empty table.
            dbConn.Open()
            Dim SqlCommand = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(SqlCommand, dbConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The procedure is filtered by the name "MELDARIA_IMPORT_CUS_CREDIT_NOTE".
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELDARIA_IMPORT_CUS_CREDIT_NOTE.ToString)
                da.Fill(AcIntegrationProjectDataTable)
            End Using

            For Each row As DataRow In AcIntegrationProjectDataTable.Rows
                Dim AcIntegrationProjectMID As String = row.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = row.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = row.Item("AcCompanyID").ToString
                Dim ImportPath As String = row.Item("FileImportDirectory").ToString

                Dim ServiceUrl As String = row.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = row.Item("ServiceUsername").ToString
                Dim ServicePassword As String = row.Item("ServicePassword").ToString
                Dim TaskMethod As String = row.Item("TaskMethod").ToString
                Dim TaskType As String = row.Item("TaskType").ToString

                Dim FileFormatFileName As String = row.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = row.Item("FileFormatType").ToString
                ' CSVDelimiter, FileFormatType and FileFormatFileName are passed on as raw
                ' strings; this function neither parses the delimiter nor checks the format type.
                Dim CSVDelimiter As String = row.Item("CSVDelimiter").ToString


                Try
                    Dim newTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    newTask.AcCompanyID = AcCompanyID
                    newTask.AcIntegrationProjectMID = AcIntegrationProjectMID
                    newTask.MySyncTriggerMethod = MySyncTriggerMethod
                    newTask.lblProgress = lblProgress
                    newTask.pbarMaster = pbarMaster
                    newTask.mmProcessLog = mmProcessLog
                    newTask.SyncErrorLog = SyncErrorLog
                    ' Every worker these functions create gets the same fixed SyncBy text, PROCESS
                    ' MANAGER, whatever the project or task.
                    newTask.SyncBy = "PROCESS MANAGER"
                    newTask.ImportPath = ImportPath
                    newTask.ServiceUrl = ServiceUrl
                    newTask.ServiceUsername = ServiceUsername
                    newTask.ServicePassword = ServicePassword
                    newTask.TaskMethod = TaskMethod
                    newTask.TaskType = TaskType
                    newTask.FileFormatFileName = FileFormatFileName
                    newTask.FileFormatType = FileFormatType
                    newTask.CSVDelimiter = CSVDelimiter

                    newTask.DoTask_MELDARIA_IMPORT_CUS_CN()

                    ' When the worker throws, this reassignment is skipped. The class then keeps
                    ' the log object it handed to the worker, and the outer Catch appends to that
                    ' one.
                    SyncErrorLog = newTask.SyncErrorLog
                    newTask = Nothing
                Catch ex As Exception
                    Dim errMsg As String = "Failed to import from MELDARIA Customer Credit Note Excel files"
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            Success = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            ' No transaction wraps the loop, so projects imported before the failing row stay
            ' imported when the function returns False.
            Success = False
        Finally
            dbConn.Close()
        End Try

        Return Success


    End Function

    ''' <summary>
    ''' Imports customer debit notes for every active project whose task is
    ''' MELDARIA_IMPORT_CUS_DEBIT_NOTE. It uses the same steps and failure rules as the other
    ''' DoProcess methods.
    ''' </summary>
    Function DoProcess_MELDARIA_IMPORT_CUS_DEBIT_NOTE() As Boolean
        Dim Success As Boolean = False
        Dim AcIntegrationProjectDataTable As New DataTable
        Dim dbConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            dbConn.Open()
            Dim SqlCommand = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(SqlCommand, dbConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' CommandTimeout counts seconds, so the lookup may run for up to ten minutes. If
                ' it runs longer, SqlClient throws, the outer Catch logs the error, and the
                ' function returns False with no row processed.
                da.SelectCommand.CommandTimeout = 600
                ' The procedure is filtered by the name "MELDARIA_IMPORT_CUS_DEBIT_NOTE".
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELDARIA_IMPORT_CUS_DEBIT_NOTE.ToString)
                da.Fill(AcIntegrationProjectDataTable)
            End Using

            ' Projects are handled one at a time on the calling thread. A slow import delays every
            ' project after it, and the caller waits until all of them finish.
            For Each row As DataRow In AcIntegrationProjectDataTable.Rows
                Dim AcIntegrationProjectMID As String = row.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = row.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = row.Item("AcCompanyID").ToString
                Dim ImportPath As String = row.Item("FileImportDirectory").ToString

                Dim ServiceUrl As String = row.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = row.Item("ServiceUsername").ToString
                ' The service settings are copied from the row as plain strings. This function
                ' does not check them, and an empty value is passed on unchanged.
                Dim ServicePassword As String = row.Item("ServicePassword").ToString
                Dim TaskMethod As String = row.Item("TaskMethod").ToString
                Dim TaskType As String = row.Item("TaskType").ToString

                Dim FileFormatFileName As String = row.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = row.Item("FileFormatType").ToString
                Dim CSVDelimiter As String = row.Item("CSVDelimiter").ToString


                Try
                    Dim newTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    newTask.AcCompanyID = AcCompanyID
                    newTask.AcIntegrationProjectMID = AcIntegrationProjectMID
                    newTask.MySyncTriggerMethod = MySyncTriggerMethod
                    newTask.lblProgress = lblProgress
                    newTask.pbarMaster = pbarMaster
                    newTask.mmProcessLog = mmProcessLog
                    newTask.SyncErrorLog = SyncErrorLog
                    newTask.SyncBy = "PROCESS MANAGER"
                    newTask.ImportPath = ImportPath
                    newTask.ServiceUrl = ServiceUrl
                    newTask.ServiceUsername = ServiceUsername
                    newTask.ServicePassword = ServicePassword
                    newTask.TaskMethod = TaskMethod
                    newTask.TaskType = TaskType
                    newTask.FileFormatFileName = FileFormatFileName
                    newTask.FileFormatType = FileFormatType
                    newTask.CSVDelimiter = CSVDelimiter

                    ' The worker method called here, the task name and the message text are what
                    ' set this function apart from the credit note function above.
                    newTask.DoTask_MELDARIA_IMPORT_CUS_DN()

                    SyncErrorLog = newTask.SyncErrorLog
                    newTask = Nothing
                Catch ex As Exception
                    Dim errMsg As String = "Failed to import from MELDARIA Customer Debit Note Excel files"
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            Success = True

        Catch ex As Exception
            ' These functions never clear SyncErrorLog. When several run in turn, messages from
            ' earlier calls stay in it ahead of this one.
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            dbConn.Close()
        End Try

        Return Success


    End Function

    ''' <summary>
    ''' Imports supplier invoices for every active project whose task is
    ''' MELDARIA_IMPORT_SUP_INVOICE. It uses the same steps and failure rules as the other DoProcess
    ''' methods.
    ''' </summary>
    Function DoProcess_MELDARIA_IMPORT_SUP_INVOICE() As Boolean
        Dim Success As Boolean = False
        Dim AcIntegrationProjectDataTable As New DataTable
        Dim dbConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            dbConn.Open()
            Dim SqlCommand = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(SqlCommand, dbConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The procedure is filtered by the name "MELDARIA_IMPORT_SUP_INVOICE".
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELDARIA_IMPORT_SUP_INVOICE.ToString)
                ' The filter here is the supplier invoice task name, yet the worker receives the
                ' same set of columns as the customer tasks.
                da.Fill(AcIntegrationProjectDataTable)
            End Using

            For Each row As DataRow In AcIntegrationProjectDataTable.Rows
                ' ToString turns a database NULL into an empty string. A project with no value in
                ' a column therefore gives the worker an empty setting instead of failing here.
                Dim AcIntegrationProjectMID As String = row.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = row.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = row.Item("AcCompanyID").ToString
                Dim ImportPath As String = row.Item("FileImportDirectory").ToString

                Dim ServiceUrl As String = row.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = row.Item("ServiceUsername").ToString
                Dim ServicePassword As String = row.Item("ServicePassword").ToString
                Dim TaskMethod As String = row.Item("TaskMethod").ToString
                Dim TaskType As String = row.Item("TaskType").ToString

                Dim FileFormatFileName As String = row.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = row.Item("FileFormatType").ToString
                Dim CSVDelimiter As String = row.Item("CSVDelimiter").ToString


                Try
                    Dim newTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    newTask.AcCompanyID = AcCompanyID
                    newTask.AcIntegrationProjectMID = AcIntegrationProjectMID
                    newTask.MySyncTriggerMethod = MySyncTriggerMethod
                    newTask.lblProgress = lblProgress
                    newTask.pbarMaster = pbarMaster
                    newTask.mmProcessLog = mmProcessLog
                    newTask.SyncErrorLog = SyncErrorLog
                    newTask.SyncBy = "PROCESS MANAGER"
                    newTask.ImportPath = ImportPath
                    newTask.ServiceUrl = ServiceUrl
                    newTask.ServiceUsername = ServiceUsername
                    newTask.ServicePassword = ServicePassword
                    newTask.TaskMethod = TaskMethod
                    newTask.TaskType = TaskType
                    newTask.FileFormatFileName = FileFormatFileName
                    newTask.FileFormatType = FileFormatType
                    newTask.CSVDelimiter = CSVDelimiter

                    ' This call runs the import for one project and blocks until it returns or
                    ' throws.
                    newTask.DoTask_MELDARIA_IMPORT_SUP_INVOICE()

                    SyncErrorLog = newTask.SyncErrorLog
                    newTask = Nothing
                Catch ex As Exception
                    Dim errMsg As String = "Failed to import from MELDARIA Supplier Invoice Excel files"
                    ' The new exception keeps the original as InnerException, but only the
                    ' combined Message reaches the log.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            Success = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            dbConn.Close()
        End Try

        Return Success


    End Function

    ''' <summary>
    ''' Imports supplier credit notes for every active project whose task is
    ''' MELDARIA_IMPORT_SUP_CREDIT_NOTE. It uses the same steps and failure rules as the other
    ''' DoProcess methods.
    ''' </summary>
    Function DoProcess_MELDARIA_IMPORT_SUP_CREDIT_NOTE() As Boolean
        Dim Success As Boolean = False
        Dim AcIntegrationProjectDataTable As New DataTable
        Dim dbConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            dbConn.Open()
            Dim SqlCommand = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(SqlCommand, dbConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The procedure is filtered by the name "MELDARIA_IMPORT_SUP_CREDIT_NOTE".
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELDARIA_IMPORT_SUP_CREDIT_NOTE.ToString)
                ' Fill appends to the table it is given. The table is new on each call, so rows
                ' from an earlier function never mix into this one.
                da.Fill(AcIntegrationProjectDataTable)
            End Using

            For Each row As DataRow In AcIntegrationProjectDataTable.Rows
                Dim AcIntegrationProjectMID As String = row.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = row.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = row.Item("AcCompanyID").ToString
                Dim ImportPath As String = row.Item("FileImportDirectory").ToString

                Dim ServiceUrl As String = row.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = row.Item("ServiceUsername").ToString
                Dim ServicePassword As String = row.Item("ServicePassword").ToString
                Dim TaskMethod As String = row.Item("TaskMethod").ToString
                Dim TaskType As String = row.Item("TaskType").ToString

                Dim FileFormatFileName As String = row.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = row.Item("FileFormatType").ToString
                Dim CSVDelimiter As String = row.Item("CSVDelimiter").ToString


                Try
                    Dim newTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    newTask.AcCompanyID = AcCompanyID
                    newTask.AcIntegrationProjectMID = AcIntegrationProjectMID
                    newTask.MySyncTriggerMethod = MySyncTriggerMethod
                    newTask.lblProgress = lblProgress
                    newTask.pbarMaster = pbarMaster
                    newTask.mmProcessLog = mmProcessLog
                    newTask.SyncErrorLog = SyncErrorLog
                    newTask.SyncBy = "PROCESS MANAGER"
                    newTask.ImportPath = ImportPath
                    newTask.ServiceUrl = ServiceUrl
                    newTask.ServiceUsername = ServiceUsername
                    newTask.ServicePassword = ServicePassword
                    newTask.TaskMethod = TaskMethod
                    newTask.TaskType = TaskType
                    newTask.FileFormatFileName = FileFormatFileName
                    newTask.FileFormatType = FileFormatType
                    newTask.CSVDelimiter = CSVDelimiter

                    newTask.DoTask_MELDARIA_IMPORT_SUP_CN()

                    SyncErrorLog = newTask.SyncErrorLog
                    ' Setting the local to Nothing drops the reference held here before the loop
                    ' moves on. If the worker throws, this line is skipped and the local simply
                    ' goes out of scope.
                    newTask = Nothing
                Catch ex As Exception
                    Dim errMsg As String = "Failed to import from MELDARIA Supplier Credit Note Excel files"
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            Success = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            dbConn.Close()
        End Try

        Return Success


    End Function

    ''' <summary>
    ''' Imports supplier debit notes for every active project whose task is
    ''' MELDARIA_IMPORT_SUP_DEBIT_NOTE. It uses the same steps and failure rules as the other
    ''' DoProcess methods.
    ''' </summary>
    Function DoProcess_MELDARIA_IMPORT_SUP_DEBIT_NOTE() As Boolean
        Dim Success As Boolean = False
        Dim AcIntegrationProjectDataTable As New DataTable
        Dim dbConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            dbConn.Open()
            Dim SqlCommand = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(SqlCommand, dbConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The procedure is filtered by the name "MELDARIA_IMPORT_SUP_DEBIT_NOTE".
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELDARIA_IMPORT_SUP_DEBIT_NOTE.ToString)
                da.Fill(AcIntegrationProjectDataTable)
            End Using

            For Each row As DataRow In AcIntegrationProjectDataTable.Rows
                Dim AcIntegrationProjectMID As String = row.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = row.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = row.Item("AcCompanyID").ToString
                Dim ImportPath As String = row.Item("FileImportDirectory").ToString

                Dim ServiceUrl As String = row.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = row.Item("ServiceUsername").ToString
                Dim ServicePassword As String = row.Item("ServicePassword").ToString
                Dim TaskMethod As String = row.Item("TaskMethod").ToString
                Dim TaskType As String = row.Item("TaskType").ToString

                Dim FileFormatFileName As String = row.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = row.Item("FileFormatType").ToString
                Dim CSVDelimiter As String = row.Item("CSVDelimiter").ToString


                Try
                    Dim newTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    newTask.AcCompanyID = AcCompanyID
                    newTask.AcIntegrationProjectMID = AcIntegrationProjectMID
                    newTask.MySyncTriggerMethod = MySyncTriggerMethod
                    newTask.lblProgress = lblProgress
                    newTask.pbarMaster = pbarMaster
                    newTask.mmProcessLog = mmProcessLog
                    newTask.SyncErrorLog = SyncErrorLog
                    newTask.SyncBy = "PROCESS MANAGER"
                    newTask.ImportPath = ImportPath
                    newTask.ServiceUrl = ServiceUrl
                    newTask.ServiceUsername = ServiceUsername
                    newTask.ServicePassword = ServicePassword
                    newTask.TaskMethod = TaskMethod
                    newTask.TaskType = TaskType
                    newTask.FileFormatFileName = FileFormatFileName
                    newTask.FileFormatType = FileFormatType
                    newTask.CSVDelimiter = CSVDelimiter

                    ' This call is the one step that differs in substance from the supplier credit
                    ' note function above.
                    newTask.DoTask_MELDARIA_IMPORT_SUP_DN()

                    SyncErrorLog = newTask.SyncErrorLog
                    newTask = Nothing
                Catch ex As Exception
                    Dim errMsg As String = "Failed to import from MELDARIA Supplier Debit Note Excel files"
                    ' The message prefix names the task, so this text tells a failure logged by
                    ' this function apart from failures logged by the other seven.
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            Success = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            dbConn.Close()
        End Try

        ' The returned value reflects only this call. Failures from earlier calls show in
        ' SyncErrorLog but do not affect it.
        Return Success


    End Function
End Class

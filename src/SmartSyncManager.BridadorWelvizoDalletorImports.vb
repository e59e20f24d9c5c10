' Runs scheduled integration imports, one public function per kind of task, eight in all, every
' one built the same way. Each function calls the stored procedure
' pfGetIntegrationProjectTaskAsForActiveAutoTask with the name of an IntegrationTaskEnum member.
' For each row that comes back, it builds a new SmartIntegrationTaskManager, copies in the row's
' settings and this class's progress controls and error log, and calls the matching DoTask_
' method. SyncErrorLog is the state shared across the whole run: it goes to each task and is read
' back afterwards. The first failure stops the remaining rows and is appended to SyncErrorLog, and
' the function returns False instead of throwing.
Imports SmartAccLibrary
Imports ValbeRo.SmartIntegrationTaskBase

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Looks up the active automatic tasks for the Bridador cash-sales import and runs each one
    ''' through DoTask_Bridador_IMPORT_CUS_CASHSALES. True means the lookup worked and no task
    ''' threw. False means the reason was added to SyncErrorLog.
    ''' </summary>
    Public Function DoProcess_Bridador_IMPORT_CUS_CASHSALES() As Boolean
        ' Starts as False, so any early exit from the Try reports failure. Only the assignment
        ' after the loop makes it True.
        Dim myReturn As Boolean = False

        ' Filled once by the stored procedure. Each row is one project and company setup for this
        ' kind of task.
        Dim dtTasks = New DataTable
        ' Opened inside the Try, so an unreachable server is caught by the outer handler. The
        ' Finally closes it on every path.
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            cn.Open()
            ' The same procedure serves every function in this class. Only the
            ' AcIntegrationTaskMID parameter decides which task rows come back.
            Dim myCmd = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using adapterSyncTask As New SqlClient.SqlDataAdapter(myCmd, cn)
                ' Makes the adapter run the name as a procedure call, with the parameter below
                ' bound as its argument.
                adapterSyncTask.SelectCommand.CommandType = CommandType.StoredProcedure
                ' CommandTimeout is in seconds, so 10 * 60 = 600 lets the lookup run up to ten
                ' minutes. A timeout after that lands in the outer handler.
                adapterSyncTask.SelectCommand.CommandTimeout = 10 * 60

                With adapterSyncTask.SelectCommand.Parameters
                    ' The procedure receives the enum member's name, here
                    ' BRIDADOR_IMPORT_CUS_CASH_SALES. Renaming that member changes which rows are
                    ' found.
                    .AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.BRIDADOR_IMPORT_CUS_CASH_SALES.ToString)
                End With
                ' The connection is already open, so Fill leaves it open after reading. The
                ' Finally below is what closes it.
                adapterSyncTask.Fill(dtTasks)
            End Using


            ' Rows run one at a time, in the order the procedure returns them. Each task finishes
            ' before the next row's manager is built.
            For Each rowTask As DataRow In dtTasks.Rows
                ' ToString turns a database NULL into an empty string. A missing value therefore
                ' reaches the task as "" instead of failing here.
                Dim AcIntegrationProjectMID As String = rowTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = rowTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = rowTask("AcCompanyID").ToString

                Dim ImportPath As String = rowTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = rowTask("ServiceUrl").ToString
                Dim ServiceUsername As String = rowTask("ServiceUsername").ToString
                Dim ServicePassword As String = rowTask("ServicePassword").ToString
                Dim TaskMethod As String = rowTask("TaskMethod").ToString
                Dim TaskType As String = rowTask("TaskType").ToString

                ' now is working vs excel file, but reserve possibility to working vs csv file
                Dim FileFormatFileName As String = rowTask("FileFormatFileName").ToString
                Dim FileFormatType As String = rowTask("FileFormatType").ToString
                Dim CSVDelimiter As String = rowTask("CSVDelimiter").ToString


                Try


                    ' A new manager for each row, built on this class's FAcDBConnection rather
                    ' than on cn, which serves only the lookup. Row settings such as ImportPath
                    ' never carry from one row into the next.
                    Dim myProcessTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    myProcessTask.AcCompanyID = AcCompanyID
                    myProcessTask.AcIntegrationProjectMID = AcIntegrationProjectMID

                    ' These five members belong to this class. Handing them over lets the task
                    ' report progress and errors through the same trigger method, label, progress
                    ' bar, process log and error log the caller watches.
                    myProcessTask.MySyncTriggerMethod = MySyncTriggerMethod
                    myProcessTask.lblProgress = lblProgress
                    myProcessTask.pbarMaster = pbarMaster
                    myProcessTask.mmProcessLog = mmProcessLog
                    myProcessTask.SyncErrorLog = SyncErrorLog
                    ' Every task started from these functions gets this same fixed SyncBy text.
                    myProcessTask.SyncBy = "PROCESS MANAGER"

                    ' Row settings are copied one to one. The column FileImportDirectory becomes
                    ' ImportPath, the only field whose name changes.
                    myProcessTask.ImportPath = ImportPath
                    myProcessTask.ServiceUrl = ServiceUrl
                    myProcessTask.ServiceUsername = ServiceUsername
                    myProcessTask.ServicePassword = ServicePassword
                    myProcessTask.TaskMethod = TaskMethod
                    myProcessTask.TaskType = TaskType
                    myProcessTask.FileFormatFileName = FileFormatFileName
                    myProcessTask.FileFormatType = FileFormatType
                    myProcessTask.CSVDelimiter = CSVDelimiter

                    ' Apart from the enum value and the failure text, this call is the only thing
                    ' that differs between the functions here. It runs synchronously, and the loop
                    ' waits for it.
                    myProcessTask.DoTask_Bridador_IMPORT_CUS_CASHSALES()
                    ' Reads the log back from the task. Whatever log object the task holds after
                    ' running becomes this class's SyncErrorLog, for the next row and for the
                    ' outer handler.
                    SyncErrorLog = myProcessTask.SyncErrorLog
                    ' Drops this row's reference. The next row builds its own manager.
                    myProcessTask = Nothing

                Catch ex As Exception
                    Dim Msg As String = "Failed to import Bridador Cash Sales from Excel files"
                    ' The outer handler writes this message, with the caught exception's message,
                    ' to SyncErrorLog. It is the only record of which import failed.
                    ' Rethrowing ends the For Each, so rows after a failing one are not run in
                    ' this call. The outer handler catches the rethrown exception, so it never
                    ' leaves the method.
                    Throw New Exception(Msg & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached only when the lookup succeeded and every row's task returned without
            ' throwing.
            myReturn = True

        Catch ex As Exception
            ' Every failure ends here, is written to SyncErrorLog and becomes False, including a
            ' failed Open, a failed Fill, a column missing from the result or a task that threw.
            ' The caller never sees an exception.
            SyncErrorLog.AppendLine(ex.Message)
            myReturn = False
        Finally
            ' Runs on success and failure alike. Closing a connection that never opened, as when
            ' Open threw, does nothing.
            cn.Close()
        End Try
        Return myReturn
    End Function
    ''' <summary>
    ''' Same flow as DoProcess_Bridador_IMPORT_CUS_CASHSALES for a different task kind. It returns
    ''' True for zero rows or all rows done, and False after the first failure, with later rows
    ''' skipped.
    ''' </summary>
    Public Function DoProcess_WELVIZO_IMPORT_CUS_CASHSALES() As Boolean
        ' Same rule as the other functions: False until the loop completes, so a failure at any
        ' earlier step keeps it False.
        Dim myReturn As Boolean = False

        Dim dtTasks = New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' Opening first means a connection failure is caught below and logged before any task
            ' row is read.
            cn.Open()
            Dim myCmd = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using adapterSyncTask As New SqlClient.SqlDataAdapter(myCmd, cn)
                adapterSyncTask.SelectCommand.CommandType = CommandType.StoredProcedure
                adapterSyncTask.SelectCommand.CommandTimeout = 10 * 60

                With adapterSyncTask.SelectCommand.Parameters
                    ' Sends the member name WELVIZO_IMPORT_CUS_CASH_SALES. Only rows the procedure
                    ' returns for that name are run.
                    .AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.WELVIZO_IMPORT_CUS_CASH_SALES.ToString)
                End With
                adapterSyncTask.Fill(dtTasks)
            End Using


            For Each rowTask As DataRow In dtTasks.Rows
                Dim AcIntegrationProjectMID As String = rowTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = rowTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = rowTask("AcCompanyID").ToString

                Dim ImportPath As String = rowTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = rowTask("ServiceUrl").ToString
                Dim ServiceUsername As String = rowTask("ServiceUsername").ToString
                Dim ServicePassword As String = rowTask("ServicePassword").ToString
                Dim TaskMethod As String = rowTask("TaskMethod").ToString
                Dim TaskType As String = rowTask("TaskType").ToString

                ' now is working vs excel file, but reserve possibility to working vs csv file
                Dim FileFormatFileName As String = rowTask("FileFormatFileName").ToString
                Dim FileFormatType As String = rowTask("FileFormatType").ToString
                ' Passed on as raw text. This code does not parse the delimiter; the task receives
                ' it unchanged.
                Dim CSVDelimiter As String = rowTask("CSVDelimiter").ToString


                Try


                    ' Bound to FAcDBConnection, so the task does its own database work apart from
                    ' the lookup connection cn.
                    Dim myProcessTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    myProcessTask.AcCompanyID = AcCompanyID
                    myProcessTask.AcIntegrationProjectMID = AcIntegrationProjectMID

                    myProcessTask.MySyncTriggerMethod = MySyncTriggerMethod
                    myProcessTask.lblProgress = lblProgress
                    myProcessTask.pbarMaster = pbarMaster
                    myProcessTask.mmProcessLog = mmProcessLog
                    ' The task starts with this class's current log. Lines written through it by
                    ' earlier rows in this call are already there.
                    myProcessTask.SyncErrorLog = SyncErrorLog
                    myProcessTask.SyncBy = "PROCESS MANAGER"

                    myProcessTask.ImportPath = ImportPath
                    myProcessTask.ServiceUrl = ServiceUrl
                    myProcessTask.ServiceUsername = ServiceUsername
                    myProcessTask.ServicePassword = ServicePassword
                    myProcessTask.TaskMethod = TaskMethod
                    myProcessTask.TaskType = TaskType
                    myProcessTask.FileFormatFileName = FileFormatFileName
                    myProcessTask.FileFormatType = FileFormatType
                    myProcessTask.CSVDelimiter = CSVDelimiter

                    ' Runs the WELVIZO cash-sales import for this row's company and project.
                    myProcessTask.DoTask_WELVIZO_IMPORT_CUS_CASHSALES()
                    ' Skipped when DoTask throws, because the catch below takes over. In that case
                    ' this class keeps the log it handed in.
                    SyncErrorLog = myProcessTask.SyncErrorLog
                    myProcessTask = Nothing

                Catch ex As Exception
                    Dim Msg As String = "Failed to import WELVIZO Cash Sales from CSV files"
                    ' The outer handler logs this text with the caught exception's message.
                    Throw New Exception(Msg & ": " & ex.Message, ex)
                End Try
            Next

            myReturn = True

        Catch ex As Exception
            ' Holds the wrapped text from the inner catch when a task failed. It holds the raw
            ' SqlClient or DataRow message when the lookup or a column read failed.
            SyncErrorLog.AppendLine(ex.Message)

            myReturn = False
        Finally
            ' Closes the lookup connection whether the loop finished or stopped at a failed row.
            cn.Close()
        End Try
        Return myReturn
    End Function
    ''' <summary>
    ''' Same lookup-and-run flow for the WELVIZO customer invoice task, calling
    ''' DoTask_WELVIZO_IMPORT_CUS_INVOICE for each returned row. True only when no step threw.
    ''' </summary>
    Public Function DoProcess_WELVIZO_IMPORT_CUS_INVOICE() As Boolean
        Dim myReturn As Boolean = False

        Dim dtTasks = New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            cn.Open()
            Dim myCmd = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using adapterSyncTask As New SqlClient.SqlDataAdapter(myCmd, cn)
                adapterSyncTask.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600 seconds, ten minutes, for the lookup alone. The import work in each task is
                ' not bound by this timeout.
                adapterSyncTask.SelectCommand.CommandTimeout = 10 * 60

                With adapterSyncTask.SelectCommand.Parameters
                    ' Sends WELVIZO_IMPORT_CUS_INVOICE, the enum member name, as the task filter.
                    .AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.WELVIZO_IMPORT_CUS_INVOICE.ToString)
                End With
                adapterSyncTask.Fill(dtTasks)
            End Using


            ' Suppose the procedure returns rows for two companies and the first task throws. The
            ' second company's task is never started, and the method returns False.
            For Each rowTask As DataRow In dtTasks.Rows
                Dim AcIntegrationProjectMID As String = rowTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = rowTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = rowTask("AcCompanyID").ToString

                Dim ImportPath As String = rowTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = rowTask("ServiceUrl").ToString
                Dim ServiceUsername As String = rowTask("ServiceUsername").ToString
                Dim ServicePassword As String = rowTask("ServicePassword").ToString
                Dim TaskMethod As String = rowTask("TaskMethod").ToString
                Dim TaskType As String = rowTask("TaskType").ToString

                ' now is working vs excel file, but reserve possibility to working vs csv file
                Dim FileFormatFileName As String = rowTask("FileFormatFileName").ToString
                Dim FileFormatType As String = rowTask("FileFormatType").ToString
                Dim CSVDelimiter As String = rowTask("CSVDelimiter").ToString


                Try


                    ' A fresh manager for this row. Settings from a previous row cannot carry
                    ' over.
                    Dim myProcessTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    myProcessTask.AcCompanyID = AcCompanyID
                    myProcessTask.AcIntegrationProjectMID = AcIntegrationProjectMID

                    myProcessTask.MySyncTriggerMethod = MySyncTriggerMethod
                    myProcessTask.lblProgress = lblProgress
                    myProcessTask.pbarMaster = pbarMaster
                    myProcessTask.mmProcessLog = mmProcessLog
                    ' Sharing the log lets the task's own entries and this class's failure line
                    ' end up in one place.
                    myProcessTask.SyncErrorLog = SyncErrorLog
                    myProcessTask.SyncBy = "PROCESS MANAGER"

                    myProcessTask.ImportPath = ImportPath
                    myProcessTask.ServiceUrl = ServiceUrl
                    myProcessTask.ServiceUsername = ServiceUsername
                    myProcessTask.ServicePassword = ServicePassword
                    myProcessTask.TaskMethod = TaskMethod
                    myProcessTask.TaskType = TaskType
                    myProcessTask.FileFormatFileName = FileFormatFileName
                    myProcessTask.FileFormatType = FileFormatType
                    myProcessTask.CSVDelimiter = CSVDelimiter

                    ' Runs the WELVIZO customer invoice import for this row.
                    myProcessTask.DoTask_WELVIZO_IMPORT_CUS_INVOICE()
                    SyncErrorLog = myProcessTask.SyncErrorLog
                    myProcessTask = Nothing

                Catch ex As Exception
                    Dim Msg As String = "Failed to import WELVIZO Customer Invoice from csv files"
                    ' The outer handler logs this text with the caught exception's message.
                    Throw New Exception(Msg & ": " & ex.Message, ex)
                End Try
            Next

            myReturn = True

        Catch ex As Exception
            ' A task that throws with the message "file not found" makes this append "Failed to
            ' import WELVIZO Customer Invoice from csv files: file not found".
            SyncErrorLog.AppendLine(ex.Message)

            myReturn = False
        Finally
            ' Runs after the append above. A failed run still releases the connection before
            ' returning False.
            cn.Close()
        End Try
        Return myReturn
    End Function
    ''' <summary>
    ''' Same flow for the WELVIZO customer credit note task. Each row is handed to
    ''' DoTask_WELVIZO_IMPORT_CUS_CREDIT_NOTE.
    ''' </summary>
    Public Function DoProcess_WELVIZO_IMPORT_CUS_CREDIT_NOTE() As Boolean
        Dim myReturn As Boolean = False

        Dim dtTasks = New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            cn.Open()
            Dim myCmd = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using adapterSyncTask As New SqlClient.SqlDataAdapter(myCmd, cn)
                adapterSyncTask.SelectCommand.CommandType = CommandType.StoredProcedure
                adapterSyncTask.SelectCommand.CommandTimeout = 10 * 60

                With adapterSyncTask.SelectCommand.Parameters
                    ' WELVIZO_IMPORT_CUS_CREDIT_NOTE is the name the procedure receives.
                    .AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.WELVIZO_IMPORT_CUS_CREDIT_NOTE.ToString)
                End With
                adapterSyncTask.Fill(dtTasks)
            End Using


            ' With zero rows the loop is skipped and the method goes straight to True.
            For Each rowTask As DataRow In dtTasks.Rows
                Dim AcIntegrationProjectMID As String = rowTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = rowTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = rowTask("AcCompanyID").ToString

                Dim ImportPath As String = rowTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = rowTask("ServiceUrl").ToString
                Dim ServiceUsername As String = rowTask("ServiceUsername").ToString
                Dim ServicePassword As String = rowTask("ServicePassword").ToString
                Dim TaskMethod As String = rowTask("TaskMethod").ToString
                Dim TaskType As String = rowTask("TaskType").ToString

                ' now is working vs excel file, but reserve possibility to working vs csv file
                Dim FileFormatFileName As String = rowTask("FileFormatFileName").ToString
                Dim FileFormatType As String = rowTask("FileFormatType").ToString
                Dim CSVDelimiter As String = rowTask("CSVDelimiter").ToString


                Try


                    ' Each credit-note row gets its own manager with the row's path, service
                    ' settings and file format.
                    Dim myProcessTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    myProcessTask.AcCompanyID = AcCompanyID
                    myProcessTask.AcIntegrationProjectMID = AcIntegrationProjectMID

                    myProcessTask.MySyncTriggerMethod = MySyncTriggerMethod
                    myProcessTask.lblProgress = lblProgress
                    myProcessTask.pbarMaster = pbarMaster
                    myProcessTask.mmProcessLog = mmProcessLog
                    myProcessTask.SyncErrorLog = SyncErrorLog
                    myProcessTask.SyncBy = "PROCESS MANAGER"

                    myProcessTask.ImportPath = ImportPath
                    myProcessTask.ServiceUrl = ServiceUrl
                    myProcessTask.ServiceUsername = ServiceUsername
                    myProcessTask.ServicePassword = ServicePassword
                    myProcessTask.TaskMethod = TaskMethod
                    myProcessTask.TaskType = TaskType
                    myProcessTask.FileFormatFileName = FileFormatFileName
                    myProcessTask.FileFormatType = FileFormatType
                    myProcessTask.CSVDelimiter = CSVDelimiter

                    ' Synchronous. The next row is read only after this returns.
                    myProcessTask.DoTask_WELVIZO_IMPORT_CUS_CREDIT_NOTE()
                    ' Reads the task's log back so the next row and the outer handler use it.
                    SyncErrorLog = myProcessTask.SyncErrorLog
                    myProcessTask = Nothing

                Catch ex As Exception
                    Dim Msg As String = "Failed to import WELVIZO Customer Credit Note from csv files"
                    ' The outer handler logs this text with the caught exception's message.
                    Throw New Exception(Msg & ": " & ex.Message, ex)
                End Try
            Next

            ' Set only after every returned row ran without an exception.
            myReturn = True

        Catch ex As Exception
            ' One line per failed call, since the loop stops at the first failure.
            SyncErrorLog.AppendLine(ex.Message)

            myReturn = False
        Finally
            ' Releases the lookup connection on both the True and the False path.
            cn.Close()
        End Try
        Return myReturn
    End Function
    ''' <summary>
    ''' Same flow for the Dalletor location task, handing each returned row to
    ''' DoTask_DALLETOR_IMPORT_LOCATION.
    ''' </summary>
    Public Function DoProcess_DALLETOR_IMPORT_LOCATION() As Boolean
        Dim myReturn As Boolean = False

        Dim dtTasks = New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            cn.Open()
            Dim myCmd = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using adapterSyncTask As New SqlClient.SqlDataAdapter(myCmd, cn)
                adapterSyncTask.SelectCommand.CommandType = CommandType.StoredProcedure
                adapterSyncTask.SelectCommand.CommandTimeout = 10 * 60

                With adapterSyncTask.SelectCommand.Parameters
                    .AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.DALLETOR_IMPORT_LOCATION.ToString)
                End With
                ' Fills the table while the connection is already open. A timeout or SQL error
                ' here goes straight to the outer handler, and no task runs.
                adapterSyncTask.Fill(dtTasks)
            End Using


            ' Rows are read from the filled table, not from the database, so the lookup query is
            ' finished before the first task starts.
            For Each rowTask As DataRow In dtTasks.Rows
                Dim AcIntegrationProjectMID As String = rowTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = rowTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = rowTask("AcCompanyID").ToString

                Dim ImportPath As String = rowTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = rowTask("ServiceUrl").ToString
                Dim ServiceUsername As String = rowTask("ServiceUsername").ToString
                Dim ServicePassword As String = rowTask("ServicePassword").ToString
                Dim TaskMethod As String = rowTask("TaskMethod").ToString
                Dim TaskType As String = rowTask("TaskType").ToString

                ' now is working vs excel file, but reserve possibility to working vs csv file
                Dim FileFormatFileName As String = rowTask("FileFormatFileName").ToString
                Dim FileFormatType As String = rowTask("FileFormatType").ToString
                Dim CSVDelimiter As String = rowTask("CSVDelimiter").ToString


                Try


                    ' The manager is created inside the inner Try, so a failure in its constructor
                    ' is wrapped with the failure text below, like a failure in DoTask.
                    Dim myProcessTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    myProcessTask.AcCompanyID = AcCompanyID
                    myProcessTask.AcIntegrationProjectMID = AcIntegrationProjectMID

                    ' Progress shown during this row comes from the task through these shared
                    ' controls.
                    myProcessTask.MySyncTriggerMethod = MySyncTriggerMethod
                    myProcessTask.lblProgress = lblProgress
                    myProcessTask.pbarMaster = pbarMaster
                    myProcessTask.mmProcessLog = mmProcessLog
                    myProcessTask.SyncErrorLog = SyncErrorLog
                    myProcessTask.SyncBy = "PROCESS MANAGER"

                    myProcessTask.ImportPath = ImportPath
                    myProcessTask.ServiceUrl = ServiceUrl
                    myProcessTask.ServiceUsername = ServiceUsername
                    myProcessTask.ServicePassword = ServicePassword
                    myProcessTask.TaskMethod = TaskMethod
                    myProcessTask.TaskType = TaskType
                    myProcessTask.FileFormatFileName = FileFormatFileName
                    myProcessTask.FileFormatType = FileFormatType
                    myProcessTask.CSVDelimiter = CSVDelimiter

                    ' Runs the Dalletor location import for this row's company and project.
                    myProcessTask.DoTask_DALLETOR_IMPORT_LOCATION()
                    SyncErrorLog = myProcessTask.SyncErrorLog
                    myProcessTask = Nothing

                Catch ex As Exception
                    Dim Msg As String = "Failed to import from DALLETOR Bookstore Location Excel files"
                    ' The outer handler logs this text with the caught exception's message.
                    Throw New Exception(Msg & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached only if every location row completed.
            myReturn = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)

            myReturn = False
        Finally
            ' Runs even when the lookup itself failed.
            cn.Close()
        End Try
        Return myReturn
    End Function
    ''' <summary>
    ''' Same flow for the Dalletor customer task, handing each returned row to
    ''' DoTask_DALLETOR_IMPORT_CUSTOMER.
    ''' </summary>
    Public Function DoProcess_DALLETOR_IMPORT_CUSTOMER() As Boolean
        Dim myReturn As Boolean = False

        Dim dtTasks = New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            cn.Open()
            Dim myCmd = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using adapterSyncTask As New SqlClient.SqlDataAdapter(myCmd, cn)
                adapterSyncTask.SelectCommand.CommandType = CommandType.StoredProcedure
                adapterSyncTask.SelectCommand.CommandTimeout = 10 * 60

                With adapterSyncTask.SelectCommand.Parameters
                    ' DALLETOR_IMPORT_CUSTOMER selects the customer task rows.
                    .AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.DALLETOR_IMPORT_CUSTOMER.ToString)
                End With
                adapterSyncTask.Fill(dtTasks)
            End Using


            ' Each row is one active setup for this task kind. Its settings go to the task
            ' unchanged.
            For Each rowTask As DataRow In dtTasks.Rows
                Dim AcIntegrationProjectMID As String = rowTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = rowTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = rowTask("AcCompanyID").ToString

                Dim ImportPath As String = rowTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = rowTask("ServiceUrl").ToString
                Dim ServiceUsername As String = rowTask("ServiceUsername").ToString
                Dim ServicePassword As String = rowTask("ServicePassword").ToString
                Dim TaskMethod As String = rowTask("TaskMethod").ToString
                Dim TaskType As String = rowTask("TaskType").ToString

                ' now is working vs excel file, but reserve possibility to working vs csv file
                Dim FileFormatFileName As String = rowTask("FileFormatFileName").ToString
                Dim FileFormatType As String = rowTask("FileFormatType").ToString
                Dim CSVDelimiter As String = rowTask("CSVDelimiter").ToString


                Try


                    ' A fresh manager for each customer row, bound to this class's
                    ' FAcDBConnection.
                    Dim myProcessTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    myProcessTask.AcCompanyID = AcCompanyID
                    myProcessTask.AcIntegrationProjectMID = AcIntegrationProjectMID

                    myProcessTask.MySyncTriggerMethod = MySyncTriggerMethod
                    myProcessTask.lblProgress = lblProgress
                    myProcessTask.pbarMaster = pbarMaster
                    myProcessTask.mmProcessLog = mmProcessLog
                    myProcessTask.SyncErrorLog = SyncErrorLog
                    myProcessTask.SyncBy = "PROCESS MANAGER"

                    myProcessTask.ImportPath = ImportPath
                    myProcessTask.ServiceUrl = ServiceUrl
                    myProcessTask.ServiceUsername = ServiceUsername
                    myProcessTask.ServicePassword = ServicePassword
                    myProcessTask.TaskMethod = TaskMethod
                    myProcessTask.TaskType = TaskType
                    myProcessTask.FileFormatFileName = FileFormatFileName
                    myProcessTask.FileFormatType = FileFormatType
                    myProcessTask.CSVDelimiter = CSVDelimiter

                    ' Runs the Dalletor customer import for this row.
                    myProcessTask.DoTask_DALLETOR_IMPORT_CUSTOMER()
                    SyncErrorLog = myProcessTask.SyncErrorLog
                    myProcessTask = Nothing

                Catch ex As Exception
                    Dim Msg As String = "Failed to import from DALLETOR Bookstore Location Excel files"
                    ' This text, with the caught exception's message, is what SyncErrorLog keeps for
                    ' a failure of this import.
                    Throw New Exception(Msg & ": " & ex.Message, ex)
                End Try
            Next

            ' True only when every customer row's task returned normally.
            myReturn = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)

            myReturn = False
        Finally
            ' The connection is closed before the return value is handed back.
            cn.Close()
        End Try
        Return myReturn
    End Function
    ''' <summary>
    ''' Same flow for the Dalletor supplier task, handing each returned row to
    ''' DoTask_DALLETOR_IMPORT_SUPPLIER.
    ''' </summary>
    Public Function DoProcess_DALLETOR_IMPORT_SUPPLIER() As Boolean
        Dim myReturn As Boolean = False

        Dim dtTasks = New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            cn.Open()
            Dim myCmd = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using adapterSyncTask As New SqlClient.SqlDataAdapter(myCmd, cn)
                adapterSyncTask.SelectCommand.CommandType = CommandType.StoredProcedure
                adapterSyncTask.SelectCommand.CommandTimeout = 10 * 60

                With adapterSyncTask.SelectCommand.Parameters
                    ' DALLETOR_IMPORT_SUPPLIER selects the supplier task rows.
                    .AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.DALLETOR_IMPORT_SUPPLIER.ToString)
                End With
                adapterSyncTask.Fill(dtTasks)
            End Using


            ' Stops at the first row whose task throws. Rows after it wait for the next call.
            For Each rowTask As DataRow In dtTasks.Rows
                Dim AcIntegrationProjectMID As String = rowTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = rowTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = rowTask("AcCompanyID").ToString

                Dim ImportPath As String = rowTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = rowTask("ServiceUrl").ToString
                Dim ServiceUsername As String = rowTask("ServiceUsername").ToString
                Dim ServicePassword As String = rowTask("ServicePassword").ToString
                Dim TaskMethod As String = rowTask("TaskMethod").ToString
                Dim TaskType As String = rowTask("TaskType").ToString

                ' now is working vs excel file, but reserve possibility to working vs csv file
                Dim FileFormatFileName As String = rowTask("FileFormatFileName").ToString
                Dim FileFormatType As String = rowTask("FileFormatType").ToString
                Dim CSVDelimiter As String = rowTask("CSVDelimiter").ToString


                Try


                    ' A new manager for each supplier row. Only the shared controls and the log
                    ' are common to all rows.
                    Dim myProcessTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    myProcessTask.AcCompanyID = AcCompanyID
                    myProcessTask.AcIntegrationProjectMID = AcIntegrationProjectMID

                    myProcessTask.MySyncTriggerMethod = MySyncTriggerMethod
                    myProcessTask.lblProgress = lblProgress
                    myProcessTask.pbarMaster = pbarMaster
                    myProcessTask.mmProcessLog = mmProcessLog
                    myProcessTask.SyncErrorLog = SyncErrorLog
                    myProcessTask.SyncBy = "PROCESS MANAGER"

                    myProcessTask.ImportPath = ImportPath
                    myProcessTask.ServiceUrl = ServiceUrl
                    myProcessTask.ServiceUsername = ServiceUsername
                    myProcessTask.ServicePassword = ServicePassword
                    myProcessTask.TaskMethod = TaskMethod
                    myProcessTask.TaskType = TaskType
                    myProcessTask.FileFormatFileName = FileFormatFileName
                    myProcessTask.FileFormatType = FileFormatType
                    myProcessTask.CSVDelimiter = CSVDelimiter

                    ' Runs the Dalletor supplier import for this row.
                    myProcessTask.DoTask_DALLETOR_IMPORT_SUPPLIER()
                    SyncErrorLog = myProcessTask.SyncErrorLog
                    myProcessTask = Nothing

                Catch ex As Exception
                    Dim Msg As String = "Failed to import from DALLETOR Bookstore Location Excel files"
                    ' This text, with the caught exception's message, is what SyncErrorLog keeps for
                    ' a failure of this import.
                    Throw New Exception(Msg & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached after the last supplier row, or at once when there were none.
            myReturn = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)

            myReturn = False
        Finally
            ' Closes the lookup connection on every path.
            cn.Close()
        End Try
        Return myReturn
    End Function
    ''' <summary>
    ''' Same flow for the Dalletor stock task, handing each returned row to
    ''' DoTask_DALLETOR_IMPORT_STOCK.
    ''' </summary>
    Public Function DoProcess_DALLETOR_IMPORT_STOCK() As Boolean
        Dim myReturn As Boolean = False

        Dim dtTasks = New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            cn.Open()
            Dim myCmd = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using adapterSyncTask As New SqlClient.SqlDataAdapter(myCmd, cn)
                adapterSyncTask.SelectCommand.CommandType = CommandType.StoredProcedure
                adapterSyncTask.SelectCommand.CommandTimeout = 10 * 60

                With adapterSyncTask.SelectCommand.Parameters
                    ' DALLETOR_IMPORT_STOCK selects the stock task rows.
                    .AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.DALLETOR_IMPORT_STOCK.ToString)
                End With
                adapterSyncTask.Fill(dtTasks)
            End Using


            ' Same rules as the other functions: rows in returned order, and the first failure
            ' ends the loop.
            For Each rowTask As DataRow In dtTasks.Rows
                Dim AcIntegrationProjectMID As String = rowTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = rowTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = rowTask("AcCompanyID").ToString

                Dim ImportPath As String = rowTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = rowTask("ServiceUrl").ToString
                Dim ServiceUsername As String = rowTask("ServiceUsername").ToString
                Dim ServicePassword As String = rowTask("ServicePassword").ToString
                Dim TaskMethod As String = rowTask("TaskMethod").ToString
                Dim TaskType As String = rowTask("TaskType").ToString

                ' now is working vs excel file, but reserve possibility to working vs csv file
                Dim FileFormatFileName As String = rowTask("FileFormatFileName").ToString
                Dim FileFormatType As String = rowTask("FileFormatType").ToString
                Dim CSVDelimiter As String = rowTask("CSVDelimiter").ToString


                Try


                    ' A new manager for each stock row, carrying the row's path, service and
                    ' file-format settings.
                    Dim myProcessTask As New SmartIntegrationTaskManager(FAcDBConnection)
                    myProcessTask.AcCompanyID = AcCompanyID
                    myProcessTask.AcIntegrationProjectMID = AcIntegrationProjectMID

                    myProcessTask.MySyncTriggerMethod = MySyncTriggerMethod
                    myProcessTask.lblProgress = lblProgress
                    myProcessTask.pbarMaster = pbarMaster
                    myProcessTask.mmProcessLog = mmProcessLog
                    myProcessTask.SyncErrorLog = SyncErrorLog
                    myProcessTask.SyncBy = "PROCESS MANAGER"

                    myProcessTask.ImportPath = ImportPath
                    myProcessTask.ServiceUrl = ServiceUrl
                    myProcessTask.ServiceUsername = ServiceUsername
                    myProcessTask.ServicePassword = ServicePassword
                    myProcessTask.TaskMethod = TaskMethod
                    myProcessTask.TaskType = TaskType
                    myProcessTask.FileFormatFileName = FileFormatFileName
                    myProcessTask.FileFormatType = FileFormatType
                    myProcessTask.CSVDelimiter = CSVDelimiter

                    ' Runs the Dalletor stock import for this row.
                    myProcessTask.DoTask_DALLETOR_IMPORT_STOCK()
                    SyncErrorLog = myProcessTask.SyncErrorLog
                    myProcessTask = Nothing

                Catch ex As Exception
                    Dim Msg As String = "Failed to import from DALLETOR Bookstore Location Excel files"
                    ' This text, with the caught exception's message, is what SyncErrorLog keeps for
                    ' a failure of this import.
                    Throw New Exception(Msg & ": " & ex.Message, ex)
                End Try
            Next

            ' True only when the lookup and every stock task completed without an exception.
            myReturn = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)

            myReturn = False
        Finally
            ' Runs on both paths, so no lookup connection is left open after this function.
            cn.Close()
        End Try
        ' False here always has a matching line in SyncErrorLog from the handler above.
        Return myReturn
    End Function


End Class

Partial Public Class SmartSyncManager

#Region "FORMAT SYLANOR"

    ''' <summary>
    ''' Runs the SYLANOR supplier debit note import once for each row that
    ''' pfGetIntegrationProjectTaskAsForActiveAutoTask returns for this task. Returns True only when
    ''' every project finishes. The first failure stops the loop and the method returns False.
    ''' </summary>
    Function DoProcess_SYLANOR_IMPORT_SUP_DEBIT_NOTE() As Boolean
        ' Starts as False, so any path that ends in the outer Catch returns False. Only the
        ' statement after the loop sets it to True.
        Dim vSuccessAll As Boolean = False
        ' This table starts with no columns. Fill below creates them from the procedure's result
        ' set, so the names read in the loop must match the columns the procedure returns.
        Dim IntegrationProjectDt As DataTable = New DataTable
        ' Each call builds its own connection. It is used only for the project lookup and is never
        ' handed to a task manager, which gets FAcDBConnection instead.
        Dim NewSQLConn As SqlClient.SqlConnection
        ' This runs outside the Try. If FAcDBConnection is Nothing, the exception reaches the
        ' caller rather than becoming a False result.
        NewSQLConn = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        ' The project lookup and every project run sit inside this Try. Either kind of failure
        ' ends in the same Catch, writes one line to SyncErrorLog and returns False.
        Try
            ' Open is inside the Try. An unreachable server or a bad connection string is
            ' therefore logged to SyncErrorLog and returned as False, and is not thrown to the
            ' caller.
            NewSQLConn.Open()

            ' Every DoProcess method in this class calls this same procedure. Only the task key
            ' passed as AcIntegrationTaskMID differs, and that key alone decides which project
            ' rows come back.
            Dim CommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            ' The connection is already open, so Fill runs on it without opening or closing it.
            ' The Finally block closes it.
            Using da As New SqlClient.SqlDataAdapter(CommandText, NewSQLConn)
                ' With StoredProcedure, CommandText is read as the procedure name, and the
                ' parameter below is bound by name rather than written into SQL text.
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600 seconds, that is ten minutes, in place of the 30-second default.
                da.SelectCommand.CommandTimeout = 600
                ' The key is the enum member's name as text, here "SYLANOR_IMPORT_SUP_DEBIT_NOTE".
                ' Renaming the member changes the value the procedure filters on.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.SYLANOR_IMPORT_SUP_DEBIT_NOTE.ToString)
                ' The table is new on every call, so after Fill it holds only the projects
                ' returned by this one query.
                da.Fill(IntegrationProjectDt)
            End Using

            ' Projects run one after another in the order the procedure returns them, and no
            ' transaction spans them here. With three rows and a failure on the second, the first
            ' keeps whatever its import did and the third never starts.
            For Each dr As DataRow In IntegrationProjectDt.Rows
                ' A NULL column becomes an empty string through ToString. A column missing from
                ' the result throws here, outside the inner handler, and ends the run with False.
                Dim pAcIntegrationProjectMID = dr("AcIntegrationProjectMID").ToString
                Dim pAcIntegrationTaskMID = dr("AcIntegrationTaskMID").ToString
                Dim pAcCompanyID = dr("AcCompanyID").ToString
                ' The FileImportDirectory column feeds the manager's ImportPath property below.
                ' The names differ, so searching for one will not find the other.
                Dim pFileImportDirectory = dr("FileImportDirectory").ToString
                Dim pServiceUrl = dr("ServiceUrl").ToString
                Dim pServiceUsername = dr("ServiceUsername").ToString
                Dim pServicePassword = dr("ServicePassword").ToString
                Dim pTaskMethod = dr("TaskMethod").ToString
                Dim pTaskType = dr("TaskType").ToString
                Dim pFileFormatFileName = dr("FileFormatFileName").ToString
                Dim pFileFormatType = dr("FileFormatType").ToString
                Dim pCSVDelimiter = dr("CSVDelimiter").ToString

                ' This handler covers construction, every property assignment and the task call. A
                ' failure in any of them gets the same SYLANOR prefix before it is rethrown.
                Try
                    ' A fresh manager per project, so company, path and service settings from one
                    ' row do not carry over to the next.
                    Dim vSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    ' Every setting is assigned before DoTask_SYLANOR_IMPORT_SUP_DN is called. An
                    ' assignment moved after that call could not affect this project's run.
                    vSmartIntegrationTaskManager.AcCompanyID = pAcCompanyID
                    vSmartIntegrationTaskManager.AcIntegrationProjectMID = pAcIntegrationProjectMID
                    ' CType between two enum types keeps the underlying number. Matching members
                    ' of the two trigger-method enums must keep the same values.
                    vSmartIntegrationTaskManager.MySyncTriggerMethod = CType(MySyncTriggerMethod, SmartIntegrationTaskBase.SyncTriggerMethodEnum)
                    ' Controls and log are handed over by reference, so progress and errors from
                    ' every project land in the same place.
                    vSmartIntegrationTaskManager.lblProgress = lblProgress
                    vSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    vSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    vSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    ' Every project run here records the same SyncBy value, whatever
                    ' MySyncTriggerMethod holds.
                    vSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    vSmartIntegrationTaskManager.ImportPath = pFileImportDirectory
                    vSmartIntegrationTaskManager.ServiceUrl = pServiceUrl
                    vSmartIntegrationTaskManager.ServiceUsername = pServiceUsername
                    vSmartIntegrationTaskManager.ServicePassword = pServicePassword
                    ' TaskMethod and TaskType are copied from the row unchecked. The same DoTask
                    ' method runs whatever values a row holds.
                    vSmartIntegrationTaskManager.TaskMethod = pTaskMethod
                    vSmartIntegrationTaskManager.TaskType = pTaskType
                    vSmartIntegrationTaskManager.FileFormatFileName = pFileFormatFileName
                    vSmartIntegrationTaskManager.FileFormatType = pFileFormatType
                    vSmartIntegrationTaskManager.CSVDelimiter = pCSVDelimiter
                    ' Only an exception from this call counts as a failure. Problems the task
                    ' merely records in SyncErrorLog still let vSuccessAll become True.
                    vSmartIntegrationTaskManager.DoTask_SYLANOR_IMPORT_SUP_DN()
                    ' Reads the log back from the manager. If the manager swapped in another
                    ' StringBuilder, the next project and the caller see that one.
                    SyncErrorLog = vSmartIntegrationTaskManager.SyncErrorLog
                    ' Clears the local reference. The next row builds a new manager of its own.
                    vSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    ' The text names the format and the document type, so a log line shows which
                    ' of this class's imports stopped the run.
                    Dim vMessage As String = "Failed to import from SYLANOR Supplier Debit Note Excel files"
                    ' The new exception carries the fixed message and the message of ex. The
                    ' outer handler appends it to SyncErrorLog and turns it into False.
                    Throw New Exception(vMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached only when the query and every project finished without an exception. An
            ' empty result, meaning no active project for this task, also counts as success.
            vSuccessAll = True
        Catch ex As Exception
            ' Only the message is logged, not the stack trace or the inner exception. For a
            ' project failure the line reads "Failed to import from SYLANOR Supplier Debit Note
            ' Excel files: " followed by the task's own message.
            SyncErrorLog.AppendLine(ex.Message)
            vSuccessAll = False
        Finally
            ' This also runs when Open failed. Closing a connection that never opened does
            ' nothing.
            NewSQLConn.Close()
        End Try
        ' The caller sees only True or False. Details of a failure exist only as the line appended
        ' to SyncErrorLog.
        Return vSuccessAll
    End Function

#End Region

#Region "FORMAT BRAVETOR"

    ''' <summary>
    ''' Same flow as DoProcess_SYLANOR_IMPORT_SUP_DEBIT_NOTE, keyed by BRAVETOR_IMPORT_CUSTOMER and
    ''' running DoTask_BRAVETOR_IMPORT_CUSTOMER for each project.
    ''' </summary>
    Function DoProcess_BRAVETOR_IMPORT_CUSTOMER() As Boolean
        ' Same rule as the SYLANOR method: the flag becomes True only once the loop completes.
        Dim vSuccessAll As Boolean = False
        Dim IntegrationProjectDt As DataTable = New DataTable
        Dim NewSQLConn As SqlClient.SqlConnection
        ' The lookup reads from the database that FAcDBConnection.DBConnectionString names.
        ' FAcDBConnection is also the object every customer-import manager below is built with.
        NewSQLConn = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' If Open fails, control goes to the Catch at the end. No customer project is
            ' attempted and the method returns False.
            NewSQLConn.Open()

            ' The procedure name is shared with the other DoProcess methods. The key set below is
            ' what selects the customer import projects.
            Dim CommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(CommandText, NewSQLConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The ten-minute limit covers only this project lookup. The customer imports run
                ' afterwards on the manager, with no limit set here.
                da.SelectCommand.CommandTimeout = 600
                ' The procedure receives the text "BRAVETOR_IMPORT_CUSTOMER"; renaming the enum
                ' member changes that key.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVETOR_IMPORT_CUSTOMER.ToString)
                ' The adapter is disposed when the Using block ends. The rows already copied into
                ' IntegrationProjectDt stay available to the loop.
                da.Fill(IntegrationProjectDt)
            End Using

            ' There is one manager and one import run per returned row. Two rows for the same
            ' company run twice, once per project id, and nothing here removes duplicates.
            For Each dr As DataRow In IntegrationProjectDt.Rows
                Dim pAcIntegrationProjectMID = dr("AcIntegrationProjectMID").ToString
                Dim pAcIntegrationTaskMID = dr("AcIntegrationTaskMID").ToString
                Dim pAcCompanyID = dr("AcCompanyID").ToString
                ' The directory is taken per row, so each project's manager gets the folder named
                ' in its own row.
                Dim pFileImportDirectory = dr("FileImportDirectory").ToString
                Dim pServiceUrl = dr("ServiceUrl").ToString
                Dim pServiceUsername = dr("ServiceUsername").ToString
                Dim pServicePassword = dr("ServicePassword").ToString
                Dim pTaskMethod = dr("TaskMethod").ToString
                Dim pTaskType = dr("TaskType").ToString
                Dim pFileFormatFileName = dr("FileFormatFileName").ToString
                Dim pFileFormatType = dr("FileFormatType").ToString
                Dim pCSVDelimiter = dr("CSVDelimiter").ToString

                Try
                    ' The manager receives FAcDBConnection, not NewSQLConn. The open lookup
                    ' connection plays no part in the import.
                    Dim vSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    vSmartIntegrationTaskManager.AcCompanyID = pAcCompanyID
                    vSmartIntegrationTaskManager.AcIntegrationProjectMID = pAcIntegrationProjectMID
                    vSmartIntegrationTaskManager.MySyncTriggerMethod = CType(MySyncTriggerMethod, SmartIntegrationTaskBase.SyncTriggerMethodEnum)
                    vSmartIntegrationTaskManager.lblProgress = lblProgress
                    vSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    vSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    ' The log is handed in before the task and read back after it. Both steps are
                    ' needed for the class to see a log object the task replaced.
                    vSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    vSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    vSmartIntegrationTaskManager.ImportPath = pFileImportDirectory
                    vSmartIntegrationTaskManager.ServiceUrl = pServiceUrl
                    vSmartIntegrationTaskManager.ServiceUsername = pServiceUsername
                    vSmartIntegrationTaskManager.ServicePassword = pServicePassword
                    vSmartIntegrationTaskManager.TaskMethod = pTaskMethod
                    vSmartIntegrationTaskManager.TaskType = pTaskType
                    vSmartIntegrationTaskManager.FileFormatFileName = pFileFormatFileName
                    vSmartIntegrationTaskManager.FileFormatType = pFileFormatType
                    vSmartIntegrationTaskManager.CSVDelimiter = pCSVDelimiter
                    ' A customer import that returns without throwing counts as done here,
                    ' whatever it has written to the log.
                    vSmartIntegrationTaskManager.DoTask_BRAVETOR_IMPORT_CUSTOMER()
                    ' This read-back is skipped when the task throws, because control jumps to the
                    ' Catch. The outer handler then appends to the log object the class already
                    ' holds.
                    SyncErrorLog = vSmartIntegrationTaskManager.SyncErrorLog
                    vSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    ' This becomes the prefix of the logged line: "Failed to import from BRAVETOR
                    ' Customer Excel files: " followed by the task's message.
                    Dim vMessage As String = "Failed to import from BRAVETOR Customer Excel files"
                    ' Caught by the outer handler: the remaining projects are skipped and the
                    ' method returns False.
                    Throw New Exception(vMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' Set only after the last row, so True means every returned customer project ran
            ' without an exception.
            vSuccessAll = True
        Catch ex As Exception
            ' This is the only place the method writes to SyncErrorLog itself. A lookup failure is
            ' logged with the bare SqlClient message, and a project failure with the customer
            ' prefix.
            SyncErrorLog.AppendLine(ex.Message)
            vSuccessAll = False
        Finally
            ' The Finally runs after the loop, so the lookup connection stays open while every
            ' customer import runs and is closed on both outcomes.
            NewSQLConn.Close()
        End Try
        Return vSuccessAll
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_SYLANOR_IMPORT_SUP_DEBIT_NOTE, keyed by BRAVETOR_IMPORT_CUS_INVOICE and
    ''' running DoTask_BRAVETOR_IMPORT_CUS_INVOICE for each project.
    ''' </summary>
    Function DoProcess_BRAVETOR_IMPORT_CUS_INVOICE() As Boolean
        Dim vSuccessAll As Boolean = False
        Dim IntegrationProjectDt As DataTable = New DataTable
        Dim NewSQLConn As SqlClient.SqlConnection
        NewSQLConn = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' Fill leaves an already open connection open, so this connection stays open through
            ' all the invoice imports until the Finally.
            NewSQLConn.Open()

            Dim CommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(CommandText, NewSQLConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' A lookup that runs past 600 seconds raises a SqlException. The outer Catch logs
                ' it, and the method returns False without starting any invoice import.
                da.SelectCommand.CommandTimeout = 600
                ' The key BRAVETOR_IMPORT_CUS_INVOICE is sent as its name text. AddWithValue gives
                ' the parameter the type of a .NET String.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVETOR_IMPORT_CUS_INVOICE.ToString)
                da.Fill(IntegrationProjectDt)
            End Using

            ' The rows come from the in-memory table, so the project list is fixed before the
            ' first invoice import starts. Projects activated in the meantime wait for a later
            ' call.
            For Each dr As DataRow In IntegrationProjectDt.Rows
                Dim pAcIntegrationProjectMID = dr("AcIntegrationProjectMID").ToString
                Dim pAcIntegrationTaskMID = dr("AcIntegrationTaskMID").ToString
                Dim pAcCompanyID = dr("AcCompanyID").ToString
                Dim pFileImportDirectory = dr("FileImportDirectory").ToString
                Dim pServiceUrl = dr("ServiceUrl").ToString
                Dim pServiceUsername = dr("ServiceUsername").ToString
                Dim pServicePassword = dr("ServicePassword").ToString
                Dim pTaskMethod = dr("TaskMethod").ToString
                Dim pTaskType = dr("TaskType").ToString
                Dim pFileFormatFileName = dr("FileFormatFileName").ToString
                Dim pFileFormatType = dr("FileFormatType").ToString
                Dim pCSVDelimiter = dr("CSVDelimiter").ToString

                Try
                    ' The manager is constructed inside the inner Try, so a failing constructor is
                    ' also reported with the invoice prefix.
                    Dim vSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    vSmartIntegrationTaskManager.AcCompanyID = pAcCompanyID
                    vSmartIntegrationTaskManager.AcIntegrationProjectMID = pAcIntegrationProjectMID
                    vSmartIntegrationTaskManager.MySyncTriggerMethod = CType(MySyncTriggerMethod, SmartIntegrationTaskBase.SyncTriggerMethodEnum)
                    vSmartIntegrationTaskManager.lblProgress = lblProgress
                    vSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    vSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    vSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    vSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    vSmartIntegrationTaskManager.ImportPath = pFileImportDirectory
                    vSmartIntegrationTaskManager.ServiceUrl = pServiceUrl
                    vSmartIntegrationTaskManager.ServiceUsername = pServiceUsername
                    vSmartIntegrationTaskManager.ServicePassword = pServicePassword
                    vSmartIntegrationTaskManager.TaskMethod = pTaskMethod
                    vSmartIntegrationTaskManager.TaskType = pTaskType
                    vSmartIntegrationTaskManager.FileFormatFileName = pFileFormatFileName
                    vSmartIntegrationTaskManager.FileFormatType = pFileFormatType
                    vSmartIntegrationTaskManager.CSVDelimiter = pCSVDelimiter
                    ' The loop waits for this call to return before it reads the next row. One
                    ' slow project delays all the projects after it.
                    vSmartIntegrationTaskManager.DoTask_BRAVETOR_IMPORT_CUS_INVOICE()
                    SyncErrorLog = vSmartIntegrationTaskManager.SyncErrorLog
                    vSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    ' A failure here produces a log line such as "Failed to import from BRAVETOR
                    ' Customer Invoice Excel files: " followed by the task's message. The original
                    ' exception stays attached as the inner exception of the rethrown one.
                    Dim vMessage As String = "Failed to import from BRAVETOR Customer Invoice Excel files"
                    ' Caught by the outer handler: the remaining projects are skipped and the
                    ' method returns False.
                    Throw New Exception(vMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' An invoice project that logged errors without throwing does not stop this line from
            ' running.
            vSuccessAll = True
        Catch ex As Exception
            ' The wrapped message already holds the inner message, so the log shows both texts on
            ' a single line.
            SyncErrorLog.AppendLine(ex.Message)
            vSuccessAll = False
        Finally
            ' Closes the lookup connection after the last invoice import, or after the first
            ' failure.
            NewSQLConn.Close()
        End Try
        Return vSuccessAll
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_SYLANOR_IMPORT_SUP_DEBIT_NOTE, keyed by BRAVETOR_IMPORT_CUS_CREDIT_NOTE
    ''' and running DoTask_BRAVETOR_IMPORT_CUS_CN for each project.
    ''' </summary>
    Function DoProcess_BRAVETOR_IMPORT_CUS_CREDIT_NOTE() As Boolean
        Dim vSuccessAll As Boolean = False
        Dim IntegrationProjectDt As DataTable = New DataTable
        Dim NewSQLConn As SqlClient.SqlConnection
        NewSQLConn = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' Opened before the lookup and held open until the Finally, across every credit note
            ' import.
            NewSQLConn.Open()

            Dim CommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(CommandText, NewSQLConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' Only rows the procedure returns for BRAVETOR_IMPORT_CUS_CREDIT_NOTE are
                ' processed. A project registered under a different key is not touched by this
                ' method.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVETOR_IMPORT_CUS_CREDIT_NOTE.ToString)
                da.Fill(IntegrationProjectDt)
            End Using

            ' Example: with rows A, B and C, where B throws, A has run, C is never started, one
            ' line is logged and the result is False.
            For Each dr As DataRow In IntegrationProjectDt.Rows
                Dim pAcIntegrationProjectMID = dr("AcIntegrationProjectMID").ToString
                Dim pAcIntegrationTaskMID = dr("AcIntegrationTaskMID").ToString
                Dim pAcCompanyID = dr("AcCompanyID").ToString
                Dim pFileImportDirectory = dr("FileImportDirectory").ToString
                Dim pServiceUrl = dr("ServiceUrl").ToString
                Dim pServiceUsername = dr("ServiceUsername").ToString
                Dim pServicePassword = dr("ServicePassword").ToString
                Dim pTaskMethod = dr("TaskMethod").ToString
                Dim pTaskType = dr("TaskType").ToString
                Dim pFileFormatFileName = dr("FileFormatFileName").ToString
                Dim pFileFormatType = dr("FileFormatType").ToString
                Dim pCSVDelimiter = dr("CSVDelimiter").ToString

                Try
                    ' A fresh manager is built for each credit note project, all from the same
                    ' FAcDBConnection.
                    Dim vSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    vSmartIntegrationTaskManager.AcCompanyID = pAcCompanyID
                    vSmartIntegrationTaskManager.AcIntegrationProjectMID = pAcIntegrationProjectMID
                    ' The trigger method comes from this class's own MySyncTriggerMethod, so every
                    ' project in one run gets the same value.
                    vSmartIntegrationTaskManager.MySyncTriggerMethod = CType(MySyncTriggerMethod, SmartIntegrationTaskBase.SyncTriggerMethodEnum)
                    vSmartIntegrationTaskManager.lblProgress = lblProgress
                    vSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    vSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    vSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    vSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    vSmartIntegrationTaskManager.ImportPath = pFileImportDirectory
                    vSmartIntegrationTaskManager.ServiceUrl = pServiceUrl
                    vSmartIntegrationTaskManager.ServiceUsername = pServiceUsername
                    vSmartIntegrationTaskManager.ServicePassword = pServicePassword
                    vSmartIntegrationTaskManager.TaskMethod = pTaskMethod
                    vSmartIntegrationTaskManager.TaskType = pTaskType
                    vSmartIntegrationTaskManager.FileFormatFileName = pFileFormatFileName
                    vSmartIntegrationTaskManager.FileFormatType = pFileFormatType
                    vSmartIntegrationTaskManager.CSVDelimiter = pCSVDelimiter
                    ' The enum key is CREDIT_NOTE while the task method is CUS_CN. The two names
                    ' are paired by hand in this method alone.
                    vSmartIntegrationTaskManager.DoTask_BRAVETOR_IMPORT_CUS_CN()
                    SyncErrorLog = vSmartIntegrationTaskManager.SyncErrorLog
                    vSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    ' The prefix names customer credit notes, which tells this failure apart from
                    ' the supplier credit note import further down.
                    Dim vMessage As String = "Failed to import from BRAVETOR Customer Credit Note Excel files"
                    ' Caught by the outer handler: the remaining projects are skipped and the
                    ' method returns False.
                    Throw New Exception(vMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached only if no row threw. The credit note run then reports True to the caller.
            vSuccessAll = True
        Catch ex As Exception
            ' A single line per failed call. Projects after the failing one add nothing, because
            ' the loop has already ended.
            SyncErrorLog.AppendLine(ex.Message)
            vSuccessAll = False
        Finally
            ' Reached whether the loop completed or was cut short by a project failure.
            NewSQLConn.Close()
        End Try
        Return vSuccessAll
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_SYLANOR_IMPORT_SUP_DEBIT_NOTE, keyed by BRAVETOR_IMPORT_CUS_DEBIT_NOTE
    ''' and running DoTask_BRAVETOR_IMPORT_CUS_DN for each project.
    ''' </summary>
    Function DoProcess_BRAVETOR_IMPORT_CUS_DEBIT_NOTE() As Boolean
        Dim vSuccessAll As Boolean = False
        Dim IntegrationProjectDt As DataTable = New DataTable
        Dim NewSQLConn As SqlClient.SqlConnection
        ' The connection string is read once per call, so a changed FAcDBConnection takes effect
        ' on the next DoProcess call.
        NewSQLConn = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' Failing here means the debit note loop never runs and SyncErrorLog gets the
            ' connection error's message.
            NewSQLConn.Open()

            Dim CommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(CommandText, NewSQLConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The procedure receives BRAVETOR_IMPORT_CUS_DEBIT_NOTE as text, which selects the
                ' customer debit note projects.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVETOR_IMPORT_CUS_DEBIT_NOTE.ToString)
                da.Fill(IntegrationProjectDt)
            End Using

            ' Each row is one customer debit note project. They run in the order returned and stop
            ' at the first exception.
            For Each dr As DataRow In IntegrationProjectDt.Rows
                Dim pAcIntegrationProjectMID = dr("AcIntegrationProjectMID").ToString
                Dim pAcIntegrationTaskMID = dr("AcIntegrationTaskMID").ToString
                Dim pAcCompanyID = dr("AcCompanyID").ToString
                Dim pFileImportDirectory = dr("FileImportDirectory").ToString
                Dim pServiceUrl = dr("ServiceUrl").ToString
                Dim pServiceUsername = dr("ServiceUsername").ToString
                Dim pServicePassword = dr("ServicePassword").ToString
                Dim pTaskMethod = dr("TaskMethod").ToString
                Dim pTaskType = dr("TaskType").ToString
                Dim pFileFormatFileName = dr("FileFormatFileName").ToString
                Dim pFileFormatType = dr("FileFormatType").ToString
                Dim pCSVDelimiter = dr("CSVDelimiter").ToString

                Try
                    ' The manager is built within the inner Try, so even a constructor failure
                    ' carries the debit note prefix into the log.
                    Dim vSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    vSmartIntegrationTaskManager.AcCompanyID = pAcCompanyID
                    vSmartIntegrationTaskManager.AcIntegrationProjectMID = pAcIntegrationProjectMID
                    vSmartIntegrationTaskManager.MySyncTriggerMethod = CType(MySyncTriggerMethod, SmartIntegrationTaskBase.SyncTriggerMethodEnum)
                    vSmartIntegrationTaskManager.lblProgress = lblProgress
                    vSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    vSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    ' The log object goes in before the task runs. Anything the task appends
                    ' becomes visible through the read-back on the line after the call.
                    vSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    vSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    vSmartIntegrationTaskManager.ImportPath = pFileImportDirectory
                    vSmartIntegrationTaskManager.ServiceUrl = pServiceUrl
                    vSmartIntegrationTaskManager.ServiceUsername = pServiceUsername
                    vSmartIntegrationTaskManager.ServicePassword = pServicePassword
                    vSmartIntegrationTaskManager.TaskMethod = pTaskMethod
                    vSmartIntegrationTaskManager.TaskType = pTaskType
                    vSmartIntegrationTaskManager.FileFormatFileName = pFileFormatFileName
                    vSmartIntegrationTaskManager.FileFormatType = pFileFormatType
                    vSmartIntegrationTaskManager.CSVDelimiter = pCSVDelimiter
                    ' The enum key says DEBIT_NOTE while the task method says CUS_DN. Both names
                    ' are fixed in this method.
                    vSmartIntegrationTaskManager.DoTask_BRAVETOR_IMPORT_CUS_DN()
                    SyncErrorLog = vSmartIntegrationTaskManager.SyncErrorLog
                    vSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    ' Logged as "Failed to import from BRAVETOR Customer Debit Note Excel files: "
                    ' followed by the task's message.
                    Dim vMessage As String = "Failed to import from BRAVETOR Customer Debit Note Excel files"
                    ' Caught by the outer handler: the remaining projects are skipped and the
                    ' method returns False.
                    Throw New Exception(vMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' True here means every customer debit note project returned from its task call
            ' without throwing.
            vSuccessAll = True
        Catch ex As Exception
            ' No project id is added to this line. A maintainer reading the log sees the format
            ' and the document type, but not which row failed.
            SyncErrorLog.AppendLine(ex.Message)
            vSuccessAll = False
        Finally
            ' Runs once per call, after the last debit note project or the first failure.
            NewSQLConn.Close()
        End Try
        Return vSuccessAll
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_SYLANOR_IMPORT_SUP_DEBIT_NOTE, keyed by BRAVETOR_IMPORT_SUPPLIER and
    ''' running DoTask_BRAVETOR_IMPORT_SUPPLIER for each project.
    ''' </summary>
    Function DoProcess_BRAVETOR_IMPORT_SUPPLIER() As Boolean
        Dim vSuccessAll As Boolean = False
        Dim IntegrationProjectDt As DataTable = New DataTable
        Dim NewSQLConn As SqlClient.SqlConnection
        ' Built outside the Try. Only Open and the calls after it are covered by the handler
        ' below.
        NewSQLConn = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' The lookup connection opens here and is not closed until the Finally, after all
            ' supplier imports.
            NewSQLConn.Open()

            Dim CommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(CommandText, NewSQLConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The key BRAVETOR_IMPORT_SUPPLIER selects the supplier projects. It is the enum
                ' member's name, passed as text.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVETOR_IMPORT_SUPPLIER.ToString)
                da.Fill(IntegrationProjectDt)
            End Using

            ' One supplier import per row, in result order. The loop stops at the first project
            ' that throws.
            For Each dr As DataRow In IntegrationProjectDt.Rows
                Dim pAcIntegrationProjectMID = dr("AcIntegrationProjectMID").ToString
                Dim pAcIntegrationTaskMID = dr("AcIntegrationTaskMID").ToString
                Dim pAcCompanyID = dr("AcCompanyID").ToString
                Dim pFileImportDirectory = dr("FileImportDirectory").ToString
                Dim pServiceUrl = dr("ServiceUrl").ToString
                Dim pServiceUsername = dr("ServiceUsername").ToString
                Dim pServicePassword = dr("ServicePassword").ToString
                Dim pTaskMethod = dr("TaskMethod").ToString
                Dim pTaskType = dr("TaskType").ToString
                Dim pFileFormatFileName = dr("FileFormatFileName").ToString
                Dim pFileFormatType = dr("FileFormatType").ToString
                Dim pCSVDelimiter = dr("CSVDelimiter").ToString

                Try
                    ' Each supplier project gets its own manager built from FAcDBConnection.
                    Dim vSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    vSmartIntegrationTaskManager.AcCompanyID = pAcCompanyID
                    vSmartIntegrationTaskManager.AcIntegrationProjectMID = pAcIntegrationProjectMID
                    vSmartIntegrationTaskManager.MySyncTriggerMethod = CType(MySyncTriggerMethod, SmartIntegrationTaskBase.SyncTriggerMethodEnum)
                    vSmartIntegrationTaskManager.lblProgress = lblProgress
                    vSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    vSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    vSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    vSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    ' The supplier folder comes from the row's FileImportDirectory and is set
                    ' before the task call.
                    vSmartIntegrationTaskManager.ImportPath = pFileImportDirectory
                    vSmartIntegrationTaskManager.ServiceUrl = pServiceUrl
                    vSmartIntegrationTaskManager.ServiceUsername = pServiceUsername
                    vSmartIntegrationTaskManager.ServicePassword = pServicePassword
                    vSmartIntegrationTaskManager.TaskMethod = pTaskMethod
                    vSmartIntegrationTaskManager.TaskType = pTaskType
                    vSmartIntegrationTaskManager.FileFormatFileName = pFileFormatFileName
                    vSmartIntegrationTaskManager.FileFormatType = pFileFormatType
                    vSmartIntegrationTaskManager.CSVDelimiter = pCSVDelimiter
                    ' A supplier import that returns normally counts as successful here, whatever
                    ' it has logged.
                    vSmartIntegrationTaskManager.DoTask_BRAVETOR_IMPORT_SUPPLIER()
                    SyncErrorLog = vSmartIntegrationTaskManager.SyncErrorLog
                    vSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    ' Logged as "Failed to import from BRAVETOR Supplier Excel files: " followed
                    ' by the task's message.
                    Dim vMessage As String = "Failed to import from BRAVETOR Supplier Excel files"
                    ' Caught by the outer handler: the remaining projects are skipped and the
                    ' method returns False.
                    Throw New Exception(vMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' Set only after the last supplier row has run without throwing.
            vSuccessAll = True
        Catch ex As Exception
            ' A lookup failure is logged without a prefix, and a supplier project failure with the
            ' prefix built above.
            SyncErrorLog.AppendLine(ex.Message)
            vSuccessAll = False
        Finally
            NewSQLConn.Close()
        End Try
        Return vSuccessAll
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_SYLANOR_IMPORT_SUP_DEBIT_NOTE, keyed by BRAVETOR_IMPORT_SUP_INVOICE and
    ''' running DoTask_BRAVETOR_IMPORT_SUP_INVOICE for each project.
    ''' </summary>
    Function DoProcess_BRAVETOR_IMPORT_SUP_INVOICE() As Boolean
        Dim vSuccessAll As Boolean = False
        Dim IntegrationProjectDt As DataTable = New DataTable
        Dim NewSQLConn As SqlClient.SqlConnection
        ' The connection for this call's supplier invoice lookup. It is not shared with the other
        ' DoProcess methods.
        NewSQLConn = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' Opened inside the Try, so a failure here comes back as False with the message in
            ' SyncErrorLog.
            NewSQLConn.Open()

            Dim CommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(CommandText, NewSQLConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The key BRAVETOR_IMPORT_SUP_INVOICE limits the rows to supplier invoice
                ' projects.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVETOR_IMPORT_SUP_INVOICE.ToString)
                da.Fill(IntegrationProjectDt)
            End Using

            ' The rows are already in memory, so no further database read happens for the project
            ' list during the loop.
            For Each dr As DataRow In IntegrationProjectDt.Rows
                Dim pAcIntegrationProjectMID = dr("AcIntegrationProjectMID").ToString
                Dim pAcIntegrationTaskMID = dr("AcIntegrationTaskMID").ToString
                Dim pAcCompanyID = dr("AcCompanyID").ToString
                Dim pFileImportDirectory = dr("FileImportDirectory").ToString
                Dim pServiceUrl = dr("ServiceUrl").ToString
                Dim pServiceUsername = dr("ServiceUsername").ToString
                Dim pServicePassword = dr("ServicePassword").ToString
                Dim pTaskMethod = dr("TaskMethod").ToString
                Dim pTaskType = dr("TaskType").ToString
                Dim pFileFormatFileName = dr("FileFormatFileName").ToString
                Dim pFileFormatType = dr("FileFormatType").ToString
                Dim pCSVDelimiter = dr("CSVDelimiter").ToString

                Try
                    ' The manager is constructed inside the inner Try, so a constructor failure is
                    ' also wrapped with the supplier invoice prefix.
                    Dim vSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    vSmartIntegrationTaskManager.AcCompanyID = pAcCompanyID
                    vSmartIntegrationTaskManager.AcIntegrationProjectMID = pAcIntegrationProjectMID
                    vSmartIntegrationTaskManager.MySyncTriggerMethod = CType(MySyncTriggerMethod, SmartIntegrationTaskBase.SyncTriggerMethodEnum)
                    vSmartIntegrationTaskManager.lblProgress = lblProgress
                    vSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    vSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    vSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    vSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    vSmartIntegrationTaskManager.ImportPath = pFileImportDirectory
                    vSmartIntegrationTaskManager.ServiceUrl = pServiceUrl
                    vSmartIntegrationTaskManager.ServiceUsername = pServiceUsername
                    vSmartIntegrationTaskManager.ServicePassword = pServicePassword
                    vSmartIntegrationTaskManager.TaskMethod = pTaskMethod
                    vSmartIntegrationTaskManager.TaskType = pTaskType
                    vSmartIntegrationTaskManager.FileFormatFileName = pFileFormatFileName
                    vSmartIntegrationTaskManager.FileFormatType = pFileFormatType
                    vSmartIntegrationTaskManager.CSVDelimiter = pCSVDelimiter
                    ' The loop waits for this supplier invoice import to return before it moves to
                    ' the next row.
                    vSmartIntegrationTaskManager.DoTask_BRAVETOR_IMPORT_SUP_INVOICE()
                    SyncErrorLog = vSmartIntegrationTaskManager.SyncErrorLog
                    vSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    ' Logged as "Failed to import from BRAVETOR Supplier Invoice Excel files: "
                    ' followed by the task's message.
                    Dim vMessage As String = "Failed to import from BRAVETOR Supplier Invoice Excel files"
                    ' Caught by the outer handler: the remaining projects are skipped and the
                    ' method returns False.
                    Throw New Exception(vMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' True only when every supplier invoice project ran without an exception.
            vSuccessAll = True
        Catch ex As Exception
            ' One log line describes the failure, whether it came from the lookup or from one of
            ' the projects.
            SyncErrorLog.AppendLine(ex.Message)
            vSuccessAll = False
        Finally
            NewSQLConn.Close()
        End Try
        Return vSuccessAll
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_SYLANOR_IMPORT_SUP_DEBIT_NOTE, keyed by BRAVETOR_IMPORT_SUP_CREDIT_NOTE
    ''' and running DoTask_BRAVETOR_IMPORT_SUP_CN for each project.
    ''' </summary>
    Function DoProcess_BRAVETOR_IMPORT_SUP_CREDIT_NOTE() As Boolean
        Dim vSuccessAll As Boolean = False
        Dim IntegrationProjectDt As DataTable = New DataTable
        Dim NewSQLConn As SqlClient.SqlConnection
        ' A fresh connection for the supplier credit note lookup. It is closed in the Finally
        ' below.
        NewSQLConn = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' A failed Open sends control to the Catch. No supplier credit note project runs and
            ' the result is False.
            NewSQLConn.Open()

            Dim CommandText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlClient.SqlDataAdapter(CommandText, NewSQLConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The key BRAVETOR_IMPORT_SUP_CREDIT_NOTE selects supplier credit note projects.
                ' The customer credit note import uses a different key.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVETOR_IMPORT_SUP_CREDIT_NOTE.ToString)
                da.Fill(IntegrationProjectDt)
            End Using

            ' Supplier credit note projects run in result order, and the first one that throws
            ' ends the loop.
            For Each dr As DataRow In IntegrationProjectDt.Rows
                Dim pAcIntegrationProjectMID = dr("AcIntegrationProjectMID").ToString
                Dim pAcIntegrationTaskMID = dr("AcIntegrationTaskMID").ToString
                Dim pAcCompanyID = dr("AcCompanyID").ToString
                Dim pFileImportDirectory = dr("FileImportDirectory").ToString
                Dim pServiceUrl = dr("ServiceUrl").ToString
                Dim pServiceUsername = dr("ServiceUsername").ToString
                Dim pServicePassword = dr("ServicePassword").ToString
                Dim pTaskMethod = dr("TaskMethod").ToString
                Dim pTaskType = dr("TaskType").ToString
                Dim pFileFormatFileName = dr("FileFormatFileName").ToString
                Dim pFileFormatType = dr("FileFormatType").ToString
                Dim pCSVDelimiter = dr("CSVDelimiter").ToString

                Try
                    ' A new manager for each supplier credit note project, set up from that
                    ' project's row.
                    Dim vSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    vSmartIntegrationTaskManager.AcCompanyID = pAcCompanyID
                    vSmartIntegrationTaskManager.AcIntegrationProjectMID = pAcIntegrationProjectMID
                    vSmartIntegrationTaskManager.MySyncTriggerMethod = CType(MySyncTriggerMethod, SmartIntegrationTaskBase.SyncTriggerMethodEnum)
                    vSmartIntegrationTaskManager.lblProgress = lblProgress
                    vSmartIntegrationTaskManager.pbarMaster = pbarMaster
                    vSmartIntegrationTaskManager.mmProcessLog = mmProcessLog
                    vSmartIntegrationTaskManager.SyncErrorLog = SyncErrorLog
                    vSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    vSmartIntegrationTaskManager.ImportPath = pFileImportDirectory
                    vSmartIntegrationTaskManager.ServiceUrl = pServiceUrl
                    vSmartIntegrationTaskManager.ServiceUsername = pServiceUsername
                    vSmartIntegrationTaskManager.ServicePassword = pServicePassword
                    vSmartIntegrationTaskManager.TaskMethod = pTaskMethod
                    vSmartIntegrationTaskManager.TaskType = pTaskType
                    vSmartIntegrationTaskManager.FileFormatFileName = pFileFormatFileName
                    vSmartIntegrationTaskManager.FileFormatType = pFileFormatType
                    vSmartIntegrationTaskManager.CSVDelimiter = pCSVDelimiter
                    ' The enum key says SUP_CREDIT_NOTE while the task method says SUP_CN. The
                    ' pairing exists only in this method.
                    vSmartIntegrationTaskManager.DoTask_BRAVETOR_IMPORT_SUP_CN()
                    SyncErrorLog = vSmartIntegrationTaskManager.SyncErrorLog
                    vSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    ' Logged as "Failed to import from BRAVETOR Supplier Credit Note Excel files:
                    ' " followed by the task's message.
                    Dim vMessage As String = "Failed to import from BRAVETOR Supplier Credit Note Excel files"
                    ' Caught by the outer handler: the remaining projects are skipped and the
                    ' method returns False.
                    Throw New Exception(vMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached only when every project finished. An empty project list also returns True.
            vSuccessAll = True
        Catch ex As Exception
            ' Only the message text is appended. The inner exception and stack trace are dropped
            ' at this point.
            SyncErrorLog.AppendLine(ex.Message)
            vSuccessAll = False
        Finally
            ' This also runs when Open failed. Closing a connection that never opened does
            ' nothing.
            NewSQLConn.Close()
        End Try
        ' The result carries no count of projects run. A True with an empty project list looks the
        ' same as a True after many projects.
        Return vSuccessAll
    End Function

#End Region

End Class

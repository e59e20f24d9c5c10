' Runs scheduled spreadsheet imports for several integration tasks, one public function per task,
' each returning True or False. Each function calls the stored procedure
' pfGetIntegrationProjectTaskAsForActiveAutoTask with its task key and loops over the rows that
' come back. For each row it builds a new SmartIntegrationTaskManager from that row's directory,
' service and file-format settings, together with the class's connection, trigger method, UI
' controls and error log, and then calls the matching DoTask method. The class-level SyncErrorLog
' is shared state: it goes into every manager, is read back after each successful task, and
' receives the message of any failure. Rows run in result order, and the first failing row stops
' the rest, so a caller must read SyncErrorLog to learn why False came back.
Imports System.Web
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' The progress bar, label and memo are handed to each task manager as they are. This class
    ''' never updates them itself.
    ''' </summary>
    ''' <summary>
    ''' Must be set before a DoProcess call. A failure is appended to it, so a Nothing value makes
    ''' the Catch itself throw.
    ''' </summary>


    ''' <summary>
    ''' Imports RENDATIX supplier debit note Excel files for every active task row. Returns False on
    ''' the first failure or when the task lookup fails.
    ''' </summary>
    Public Function DoProcess_RENDATIX_IMPORT_SUP_DEBIT_NOTE() As Boolean
        ' Starts as False, so any exception path returns False. Only a loop that finishes every
        ' row reaches the assignment that sets it True.
        Dim OK As Boolean = False

        ' Created fresh on each call, so rows from an earlier run never mix with this one. One row
        ' here becomes one SmartIntegrationTaskManager run below.
        Dim dt As New DataTable
        ' This connection is used only to read the task list. Each task manager is given
        ' FAcDBConnection itself, not this SqlConnection.
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' Opened inside the Try, so a bad connection string or an unreachable server lands in
            ' the outer Catch, is logged to SyncErrorLog, and returns False before any row runs.
            cn.Open()
            Dim strSelect As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(strSelect, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600 seconds, so the task lookup may wait up to ten minutes before the command
                ' times out and the method returns False.
                da.SelectCommand.CommandTimeout = 600
                ' The parameter value is the enum member's name as text, here the string
                ' RENDATIX_IMPORT_SUP_DEBIT_NOTE. The rows that come back are whatever the
                ' procedure returns for that key.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.RENDATIX_IMPORT_SUP_DEBIT_NOTE.ToString())
                ' Because the connection is already open, Fill leaves it open after reading. It
                ' stays open through the whole row loop and is closed only in the Finally.
                da.Fill(dt)
            End Using

            ' Rows run one after another in the order the procedure returns them. With zero rows
            ' the loop does nothing and the method still returns True, so True does not mean that
            ' any file was imported.
            For Each dr As DataRow In dt.Rows
                ' A DBNull column reads as an empty string. A column missing from the result
                ' throws before the inner Try, so it reaches the outer Catch, which adds its
                ' message to SyncErrorLog.
                Dim AcIntegrationProjectMID As String = dr.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = dr.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = dr.Item("AcCompanyID").ToString
                ' The column is FileImportDirectory, but the manager property it feeds is
                ' ImportPath. A rename on either side must keep this mapping.
                Dim ImportPath As String = dr.Item("FileImportDirectory").ToString
                Dim ServiceUrl As String = dr.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = dr.Item("ServiceUsername").ToString
                Dim ServicePassword As String = dr.Item("ServicePassword").ToString
                Dim TaskMethod As String = dr.Item("TaskMethod").ToString
                Dim TaskType As String = dr.Item("TaskType").ToString
                Dim FileFormatFileName As String = dr.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = dr.Item("FileFormatType").ToString
                ' No default is applied here. A DBNull delimiter reaches the manager as an empty
                ' string, exactly as stored.
                Dim CSVDelimiter As String = dr.Item("CSVDelimiter").ToString

                Try
                    ' A new manager per row keeps one row's company, project, path and format
                    ' settings from carrying into the next row's run.
                    Dim ItMgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    ItMgr.AcCompanyID = AcCompanyID
                    ItMgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    ItMgr.MySyncTriggerMethod = MySyncTriggerMethod
                    ItMgr.lblProgress = lblProgress
                    ItMgr.pbarMaster = pbarMaster
                    ItMgr.mmProcessLog = mmProcessLog
                    ' Hands the shared error log to the manager before the task runs, so the
                    ' task's own messages join those from earlier rows in the same call.
                    ItMgr.SyncErrorLog = SyncErrorLog
                    ' The same fixed marker is set for every row run from here, whatever value
                    ' MySyncTriggerMethod holds.
                    ItMgr.SyncBy = "PROCESS MANAGER"
                    ItMgr.ImportPath = ImportPath
                    ItMgr.ServiceUrl = ServiceUrl
                    ItMgr.ServiceUsername = ServiceUsername
                    ItMgr.ServicePassword = ServicePassword
                    ItMgr.TaskMethod = TaskMethod
                    ItMgr.TaskType = TaskType
                    ItMgr.FileFormatFileName = FileFormatFileName
                    ItMgr.FileFormatType = FileFormatType
                    ItMgr.CSVDelimiter = CSVDelimiter

                    ' All the properties above must be set before this call, because the task
                    ' reads its settings from the manager. Any exception it throws goes to the
                    ' Catch below.
                    ItMgr.DoTask_RENDATIX_IMPORT_SUP_DN()
                    ' Reads the log back after a successful task, so if the task replaced its
                    ' SyncErrorLog, the next row and the outer Catch use the task's object. When
                    ' the task throws, this read-back is skipped.
                    SyncErrorLog = ItMgr.SyncErrorLog
                    ItMgr = Nothing
                Catch ex As Exception
                    ' Worked example: if the task throws with the message "Path not found", the
                    ' outer Catch appends "Failed to import from RENDATIX Supplier Debit Note
                    ' Excel files: Path not found" to SyncErrorLog.
                    Dim strError As String = "Failed to import from RENDATIX Supplier Debit Note Excel files"
                    ' The new exception leaves the loop for the outer Catch, which logs this fixed
                    ' message with the caught exception's message. Rows after the first failing
                    ' one are not run, and the method returns False.
                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next
            ' Reached only when every row's task returned without an exception, or when there were
            ' no rows.
            OK = True
        Catch ex As Exception
            ' Catches the wrapped row failure as well as connection, procedure and column errors.
            ' Only the top-level Message is appended, so the inner exception's type and stack
            ' trace do not reach the log here.
            SyncErrorLog.AppendLine(ex.Message)
            OK = False
        Finally
            ' Runs on both success and failure, so the lookup connection is closed even when a row
            ' throws partway through the loop.
            cn.Close()
        End Try

        ' Callers get only True or False. The text of a failure is in SyncErrorLog.
        Return OK
    End Function


    ''' <summary>
    ''' Same flow as the RENDATIX supplier debit note import, for EVVALOR customer debit notes.
    ''' </summary>
    Public Function DoProcess_EVVALOR_IMPORT_CUS_DEBIT_NOTE() As Boolean
        ' False unless the row loop below completes. An exception from the lookup or from any
        ' EVVALOR row leaves it False.
        Dim OK As Boolean = False

        Dim dt As New DataTable
        ' Each call opens its own connection for the lookup, so nothing is cached between runs,
        ' and task rows edited in the database take effect on the next call.
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' A failure here skips the lookup and every row, and it is logged without the EVVALOR
            ' prefix, because that prefix is added only for task failures.
            cn.Open()
            Dim strSelect As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(strSelect, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The task key is the enum member's name, so renaming
                ' EVVALOR_IMPORT_CUS_DEBIT_NOTE changes which rows come back.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.EVVALOR_IMPORT_CUS_DEBIT_NOTE.ToString())
                da.Fill(dt)
            End Using

            ' Worked example: with three EVVALOR rows where the second throws, the first row's
            ' import has already run, the third never runs, and the method returns False.
            For Each dr As DataRow In dt.Rows
                Dim AcIntegrationProjectMID As String = dr.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = dr.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = dr.Item("AcCompanyID").ToString
                Dim ImportPath As String = dr.Item("FileImportDirectory").ToString
                Dim ServiceUrl As String = dr.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = dr.Item("ServiceUsername").ToString
                Dim ServicePassword As String = dr.Item("ServicePassword").ToString
                Dim TaskMethod As String = dr.Item("TaskMethod").ToString
                Dim TaskType As String = dr.Item("TaskType").ToString
                Dim FileFormatFileName As String = dr.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = dr.Item("FileFormatType").ToString
                ' The row values are read before the inner Try. A missing or misnamed column is
                ' therefore logged with the DataTable's own message and no "Failed to process
                ' EVVALOR" prefix.
                Dim CSVDelimiter As String = dr.Item("CSVDelimiter").ToString

                Try
                    ' The manager is built on FAcDBConnection, not on cn, so closing cn in the
                    ' Finally does not touch the connection the task uses.
                    Dim ItMgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    ItMgr.AcCompanyID = AcCompanyID
                    ItMgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    ItMgr.MySyncTriggerMethod = MySyncTriggerMethod
                    ItMgr.lblProgress = lblProgress
                    ItMgr.pbarMaster = pbarMaster
                    ItMgr.mmProcessLog = mmProcessLog
                    ItMgr.SyncErrorLog = SyncErrorLog
                    ItMgr.SyncBy = "PROCESS MANAGER"
                    ItMgr.ImportPath = ImportPath
                    ItMgr.ServiceUrl = ServiceUrl
                    ItMgr.ServiceUsername = ServiceUsername
                    ItMgr.ServicePassword = ServicePassword
                    ItMgr.TaskMethod = TaskMethod
                    ItMgr.TaskType = TaskType
                    ItMgr.FileFormatFileName = FileFormatFileName
                    ItMgr.FileFormatType = FileFormatType
                    ItMgr.CSVDelimiter = CSVDelimiter

                    ' The method name ends in DN while the enum member ends in DEBIT_NOTE. This
                    ' function is the only place shown that pairs the two, so keep them in step
                    ' when adding or renaming tasks.
                    ItMgr.DoTask_EVVALOR_IMPORT_CUS_DN()
                    ' Carries the task's log forward. On a failed task this step is skipped, and
                    ' the outer Catch appends to the log object the class held before the task.
                    SyncErrorLog = ItMgr.SyncErrorLog
                    ItMgr = Nothing
                Catch ex As Exception
                    ' This message says "process" where the other functions say "import from". Log
                    ' searches keyed on the wording must allow for both.
                    Dim strError As String = "Failed to process EVVALOR Customer Debit Note Excel files"
                    ' Stops the remaining EVVALOR rows and makes the method return False.
                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next
            OK = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            OK = False
        Finally
            ' Closes only the lookup connection. Connections the task manager opened on
            ' FAcDBConnection are outside this Finally.
            cn.Close()
        End Try

        ' A True result may also mean there were no active EVVALOR rows to run.
        Return OK
    End Function


    ''' <summary>
    ''' Same flow as the RENDATIX supplier debit note import, for MELMERIO customers.
    ''' </summary>
    Public Function DoProcess_MELMERIO_IMPORT_CUSTOMER() As Boolean
        ' Set to True only after every MELMERIO customer row has run without throwing.
        Dim OK As Boolean = False

        Dim dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' Opens before the adapter is created, so the adapter reuses the open connection
            ' instead of opening and closing its own.
            cn.Open()
            Dim strSelect As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(strSelect, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The task key is the enum member's name, so renaming MELMERIO_IMPORT_CUSTOMER
                ' changes which rows come back.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELMERIO_IMPORT_CUSTOMER.ToString())
                ' If the procedure raises an error or times out, Fill throws, no rows run, and the
                ' error is logged in the outer Catch.
                da.Fill(dt)
            End Using

            ' Several rows, for example one per company, each get their own manager run in turn. A
            ' failure in one stops the customer import for all later rows.
            For Each dr As DataRow In dt.Rows
                Dim AcIntegrationProjectMID As String = dr.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = dr.Item("AcIntegrationTaskMID").ToString
                ' Passed on as text. An empty AcCompanyID from a DBNull column is not rejected
                ' here and goes to the manager as is.
                Dim AcCompanyID As String = dr.Item("AcCompanyID").ToString
                Dim ImportPath As String = dr.Item("FileImportDirectory").ToString
                Dim ServiceUrl As String = dr.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = dr.Item("ServiceUsername").ToString
                Dim ServicePassword As String = dr.Item("ServicePassword").ToString
                Dim TaskMethod As String = dr.Item("TaskMethod").ToString
                Dim TaskType As String = dr.Item("TaskType").ToString
                Dim FileFormatFileName As String = dr.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = dr.Item("FileFormatType").ToString
                Dim CSVDelimiter As String = dr.Item("CSVDelimiter").ToString

                Try
                    ' Constructing the manager is inside the inner Try, so a constructor failure
                    ' is also reported with the MELMERIO customer prefix.
                    Dim ItMgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    ItMgr.AcCompanyID = AcCompanyID
                    ItMgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    ItMgr.MySyncTriggerMethod = MySyncTriggerMethod
                    ItMgr.lblProgress = lblProgress
                    ItMgr.pbarMaster = pbarMaster
                    ItMgr.mmProcessLog = mmProcessLog
                    ' The error log is assigned before the task call. Setting it after DoTask
                    ' would miss the messages the task writes during its run.
                    ItMgr.SyncErrorLog = SyncErrorLog
                    ItMgr.SyncBy = "PROCESS MANAGER"
                    ItMgr.ImportPath = ImportPath
                    ItMgr.ServiceUrl = ServiceUrl
                    ItMgr.ServiceUsername = ServiceUsername
                    ItMgr.ServicePassword = ServicePassword
                    ItMgr.TaskMethod = TaskMethod
                    ItMgr.TaskType = TaskType
                    ItMgr.FileFormatFileName = FileFormatFileName
                    ItMgr.FileFormatType = FileFormatType
                    ItMgr.CSVDelimiter = CSVDelimiter

                    ' Runs the customer import with the settings assigned above. It returns
                    ' nothing, so success is signalled only by not throwing.
                    ItMgr.DoTask_MELMERIO_IMPORT_CUSTOMER()
                    SyncErrorLog = ItMgr.SyncErrorLog
                    ItMgr = Nothing
                Catch ex As Exception
                    ' Worked example: an inner message "Access denied" becomes the log line
                    ' "Failed to import from MELMERIO Customer Excel files: Access denied".
                    Dim strError As String = "Failed to import from MELMERIO Customer Excel files"
                    ' Stops the remaining MELMERIO customer rows and makes the method return
                    ' False.
                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next
            OK = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            OK = False
        Finally
            ' Closing here rather than after the loop means an exception from any row still
            ' releases the lookup connection.
            cn.Close()
        End Try

        Return OK
    End Function
    ''' <summary>
    ''' Same flow as the RENDATIX supplier debit note import, for MELMERIO customer invoices.
    ''' </summary>
    Public Function DoProcess_MELMERIO_IMPORT_CUS_INVOICE() As Boolean
        Dim OK As Boolean = False

        ' A new table per call, so a second call in the same session reruns only the rows the
        ' procedure returns then.
        Dim dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            cn.Open()
            Dim strSelect As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(strSelect, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' Ten minutes, in seconds. A slow lookup fails the whole invoice run rather than
                ' some of its rows.
                da.SelectCommand.CommandTimeout = 600
                ' The task key is the enum member's name, so renaming MELMERIO_IMPORT_CUS_INVOICE
                ' changes which rows come back.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELMERIO_IMPORT_CUS_INVOICE.ToString())
                da.Fill(dt)
            End Using

            ' Zero invoice rows leave OK to become True with nothing imported. Callers that need
            ' proof of work must look elsewhere than the return value.
            For Each dr As DataRow In dt.Rows
                Dim AcIntegrationProjectMID As String = dr.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = dr.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = dr.Item("AcCompanyID").ToString
                Dim ImportPath As String = dr.Item("FileImportDirectory").ToString
                Dim ServiceUrl As String = dr.Item("ServiceUrl").ToString
                ' Service credentials are read from the task row as text and handed to the manager
                ' unchanged, with no trimming or validation here.
                Dim ServiceUsername As String = dr.Item("ServiceUsername").ToString
                Dim ServicePassword As String = dr.Item("ServicePassword").ToString
                Dim TaskMethod As String = dr.Item("TaskMethod").ToString
                Dim TaskType As String = dr.Item("TaskType").ToString
                Dim FileFormatFileName As String = dr.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = dr.Item("FileFormatType").ToString
                Dim CSVDelimiter As String = dr.Item("CSVDelimiter").ToString

                Try
                    Dim ItMgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    ItMgr.AcCompanyID = AcCompanyID
                    ItMgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    ' The trigger method comes from this class's own state and is the same for
                    ' every row in this call.
                    ItMgr.MySyncTriggerMethod = MySyncTriggerMethod
                    ItMgr.lblProgress = lblProgress
                    ItMgr.pbarMaster = pbarMaster
                    ItMgr.mmProcessLog = mmProcessLog
                    ItMgr.SyncErrorLog = SyncErrorLog
                    ItMgr.SyncBy = "PROCESS MANAGER"
                    ItMgr.ImportPath = ImportPath
                    ItMgr.ServiceUrl = ServiceUrl
                    ItMgr.ServiceUsername = ServiceUsername
                    ItMgr.ServicePassword = ServicePassword
                    ItMgr.TaskMethod = TaskMethod
                    ItMgr.TaskType = TaskType
                    ItMgr.FileFormatFileName = FileFormatFileName
                    ItMgr.FileFormatType = FileFormatType
                    ItMgr.CSVDelimiter = CSVDelimiter

                    ' The task reads all of its inputs from the manager's properties, so any
                    ' property left unset above reaches the task with the manager's default.
                    ItMgr.DoTask_MELMERIO_IMPORT_CUS_INVOICE()
                    ' Only reached when the invoice task did not throw, so the log is read back
                    ' only after a successful run.
                    SyncErrorLog = ItMgr.SyncErrorLog
                    ItMgr = Nothing
                Catch ex As Exception
                    ' The wrapped exception keeps the original as InnerException, but the outer
                    ' Catch logs only this combined message.
                    Dim strError As String = "Failed to import from MELMERIO Customer Invoice Excel files"
                    ' Stops the remaining MELMERIO invoice rows and makes the method return False.
                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next
            OK = True
        Catch ex As Exception
            ' Appends one line per failed call. Because the loop stops at the first failure, each
            ' call adds at most one such line here.
            SyncErrorLog.AppendLine(ex.Message)
            OK = False
        Finally
            cn.Close()
        End Try

        Return OK
    End Function
    ''' <summary>
    ''' Same flow as the RENDATIX supplier debit note import, for MELMERIO customer cash sales.
    ''' </summary>
    Public Function DoProcess_MELMERIO_IMPORT_CUS_CASH_SALES() As Boolean
        Dim OK As Boolean = False

        ' Task rows for the cash sales import are collected here before any row runs. The
        ' procedure is not queried again for each row.
        Dim dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            cn.Open()
            Dim strSelect As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            ' The Using disposes the adapter at End Using, but the open connection stays in use
            ' until the Finally below.
            Using da As New SqlDataAdapter(strSelect, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The task key is the enum member's name, so renaming
                ' MELMERIO_IMPORT_CUS_CASH_SALES changes which rows come back.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELMERIO_IMPORT_CUS_CASH_SALES.ToString())
                da.Fill(dt)
            End Using

            ' Cash sales rows run in procedure order. If that order matters to the imports, it is
            ' the procedure that fixes it.
            For Each dr As DataRow In dt.Rows
                Dim AcIntegrationProjectMID As String = dr.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = dr.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = dr.Item("AcCompanyID").ToString
                Dim ImportPath As String = dr.Item("FileImportDirectory").ToString
                Dim ServiceUrl As String = dr.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = dr.Item("ServiceUsername").ToString
                Dim ServicePassword As String = dr.Item("ServicePassword").ToString
                Dim TaskMethod As String = dr.Item("TaskMethod").ToString
                Dim TaskType As String = dr.Item("TaskType").ToString
                ' FileFormatFileName, FileFormatType and CSVDelimiter together describe the
                ' expected file layout. They are copied to the manager without checks.
                Dim FileFormatFileName As String = dr.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = dr.Item("FileFormatType").ToString
                Dim CSVDelimiter As String = dr.Item("CSVDelimiter").ToString

                Try
                    Dim ItMgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    ItMgr.AcCompanyID = AcCompanyID
                    ItMgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    ItMgr.MySyncTriggerMethod = MySyncTriggerMethod
                    ItMgr.lblProgress = lblProgress
                    ItMgr.pbarMaster = pbarMaster
                    ItMgr.mmProcessLog = mmProcessLog
                    ItMgr.SyncErrorLog = SyncErrorLog
                    ' Every row run from this function is stamped with the same SyncBy text,
                    ' whatever row or company it belongs to.
                    ItMgr.SyncBy = "PROCESS MANAGER"
                    ItMgr.ImportPath = ImportPath
                    ItMgr.ServiceUrl = ServiceUrl
                    ItMgr.ServiceUsername = ServiceUsername
                    ItMgr.ServicePassword = ServicePassword
                    ItMgr.TaskMethod = TaskMethod
                    ItMgr.TaskType = TaskType
                    ItMgr.FileFormatFileName = FileFormatFileName
                    ItMgr.FileFormatType = FileFormatType
                    ItMgr.CSVDelimiter = CSVDelimiter

                    ' The cash sales task pairs with the enum member of the same name. Changing
                    ' one without the other breaks this pairing.
                    ItMgr.DoTask_MELMERIO_IMPORT_CUS_CASH_SALES()
                    SyncErrorLog = ItMgr.SyncErrorLog
                    ' Releases the local reference after a successful run. On failure, control
                    ' jumps past this line to the Catch.
                    ItMgr = Nothing
                Catch ex As Exception
                    ' The fixed text names the cash sales import, so the log line shows which
                    ' function failed even when the inner message is generic.
                    Dim strError As String = "Failed to import from MELMERIO Customer Cash Sales Excel files"
                    ' Stops the remaining MELMERIO cash sales rows and makes the method return
                    ' False.
                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next
            OK = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            OK = False
        Finally
            ' Runs whether or not the cash sales loop completed.
            cn.Close()
        End Try

        ' False covers both a failed lookup and a failed row. The log text tells them apart by the
        ' presence of the "Failed to import" prefix.
        Return OK
    End Function
    ''' <summary>
    ''' Same flow as the RENDATIX supplier debit note import, for MELMERIO customer credit notes.
    ''' </summary>
    Public Function DoProcess_MELMERIO_IMPORT_CUS_CREDIT_NOTE() As Boolean
        Dim OK As Boolean = False

        Dim dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' If this Open fails, no credit note row runs and the only logged text is the
            ' connection exception's message.
            cn.Open()
            Dim strSelect As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(strSelect, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The task key is the enum member's name, so renaming
                ' MELMERIO_IMPORT_CUS_CREDIT_NOTE changes which rows come back.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELMERIO_IMPORT_CUS_CREDIT_NOTE.ToString())
                ' Fill adds one DataRow per result row. An empty result gives an empty table, not
                ' an exception.
                da.Fill(dt)
            End Using

            ' Worked example: two credit note rows that both succeed each call the task once,
            ' SyncErrorLog is read back twice, and the method returns True.
            For Each dr As DataRow In dt.Rows
                Dim AcIntegrationProjectMID As String = dr.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = dr.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = dr.Item("AcCompanyID").ToString
                Dim ImportPath As String = dr.Item("FileImportDirectory").ToString
                Dim ServiceUrl As String = dr.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = dr.Item("ServiceUsername").ToString
                Dim ServicePassword As String = dr.Item("ServicePassword").ToString
                Dim TaskMethod As String = dr.Item("TaskMethod").ToString
                Dim TaskType As String = dr.Item("TaskType").ToString
                Dim FileFormatFileName As String = dr.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = dr.Item("FileFormatType").ToString
                Dim CSVDelimiter As String = dr.Item("CSVDelimiter").ToString

                Try
                    ' Each credit note row gets its own manager, built on FAcDBConnection.
                    Dim ItMgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    ItMgr.AcCompanyID = AcCompanyID
                    ItMgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    ItMgr.MySyncTriggerMethod = MySyncTriggerMethod
                    ItMgr.lblProgress = lblProgress
                    ItMgr.pbarMaster = pbarMaster
                    ItMgr.mmProcessLog = mmProcessLog
                    ' The shared log goes in first, so credit note messages add to whatever
                    ' earlier imports in this session already wrote.
                    ItMgr.SyncErrorLog = SyncErrorLog
                    ItMgr.SyncBy = "PROCESS MANAGER"
                    ItMgr.ImportPath = ImportPath
                    ItMgr.ServiceUrl = ServiceUrl
                    ItMgr.ServiceUsername = ServiceUsername
                    ItMgr.ServicePassword = ServicePassword
                    ItMgr.TaskMethod = TaskMethod
                    ItMgr.TaskType = TaskType
                    ItMgr.FileFormatFileName = FileFormatFileName
                    ItMgr.FileFormatType = FileFormatType
                    ItMgr.CSVDelimiter = CSVDelimiter

                    ' The method name ends in CN while the enum member ends in CREDIT_NOTE. The
                    ' two are paired only by this function.
                    ItMgr.DoTask_MELMERIO_IMPORT_CUS_CN()
                    SyncErrorLog = ItMgr.SyncErrorLog
                    ItMgr = Nothing
                Catch ex As Exception
                    ' The message names the credit note import, so log readers can tell it from
                    ' the other MELMERIO failures.
                    Dim strError As String = "Failed to import from MELMERIO Customer Credit Note Excel files"
                    ' Stops the remaining MELMERIO credit note rows and makes the method return
                    ' False.
                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next
            ' True here means every credit note row ran to completion, or none came back.
            OK = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            OK = False
        Finally
            cn.Close()
        End Try

        Return OK
    End Function
    ''' <summary>
    ''' Same flow as the RENDATIX supplier debit note import, for MELMERIO customer debit notes.
    ''' </summary>
    Public Function DoProcess_MELMERIO_IMPORT_CUS_DEBIT_NOTE() As Boolean
        Dim OK As Boolean = False

        ' Holds the MELMERIO customer debit note task rows. This table is separate from the
        ' EVVALOR debit note rows, which come from a different task key.
        Dim dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            cn.Open()
            Dim strSelect As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(strSelect, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The task key is the enum member's name, so renaming
                ' MELMERIO_IMPORT_CUS_DEBIT_NOTE changes which rows come back.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELMERIO_IMPORT_CUS_DEBIT_NOTE.ToString())
                da.Fill(dt)
            End Using

            ' As in the other functions, the first failing debit note row stops the loop and later
            ' rows are not run in this call.
            For Each dr As DataRow In dt.Rows
                Dim AcIntegrationProjectMID As String = dr.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = dr.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = dr.Item("AcCompanyID").ToString
                Dim ImportPath As String = dr.Item("FileImportDirectory").ToString
                Dim ServiceUrl As String = dr.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = dr.Item("ServiceUsername").ToString
                Dim ServicePassword As String = dr.Item("ServicePassword").ToString
                Dim TaskMethod As String = dr.Item("TaskMethod").ToString
                Dim TaskType As String = dr.Item("TaskType").ToString
                Dim FileFormatFileName As String = dr.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = dr.Item("FileFormatType").ToString
                ' The delimiter is the last setting read. Every column is read before the manager
                ' exists, so a missing column fails before any object is built for this row.
                Dim CSVDelimiter As String = dr.Item("CSVDelimiter").ToString

                Try
                    Dim ItMgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    ItMgr.AcCompanyID = AcCompanyID
                    ItMgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    ' Passed through unchanged from this class to the manager for each row.
                    ItMgr.MySyncTriggerMethod = MySyncTriggerMethod
                    ItMgr.lblProgress = lblProgress
                    ItMgr.pbarMaster = pbarMaster
                    ItMgr.mmProcessLog = mmProcessLog
                    ItMgr.SyncErrorLog = SyncErrorLog
                    ItMgr.SyncBy = "PROCESS MANAGER"
                    ItMgr.ImportPath = ImportPath
                    ItMgr.ServiceUrl = ServiceUrl
                    ItMgr.ServiceUsername = ServiceUsername
                    ItMgr.ServicePassword = ServicePassword
                    ItMgr.TaskMethod = TaskMethod
                    ItMgr.TaskType = TaskType
                    ItMgr.FileFormatFileName = FileFormatFileName
                    ItMgr.FileFormatType = FileFormatType
                    ItMgr.CSVDelimiter = CSVDelimiter

                    ' The method name ends in DN while the enum member ends in DEBIT_NOTE. Keep
                    ' the two in step when renaming.
                    ItMgr.DoTask_MELMERIO_IMPORT_CUS_DN()
                    ' Makes the task's log the class's log for later rows and for the caller.
                    SyncErrorLog = ItMgr.SyncErrorLog
                    ItMgr = Nothing
                Catch ex As Exception
                    ' Worked example: an inner message "Sheet missing" becomes the log line
                    ' "Failed to import from MELMERIO Customer Debit Note Excel files: Sheet
                    ' missing".
                    Dim strError As String = "Failed to import from MELMERIO Customer Debit Note Excel files"
                    ' Stops the remaining MELMERIO customer debit note rows and makes the method
                    ' return False.
                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next
            OK = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            OK = False
        Finally
            ' Closes the lookup connection for this debit note run, whether it succeeded or
            ' failed.
            cn.Close()
        End Try

        Return OK
    End Function
    ''' <summary>
    ''' Same flow as the RENDATIX supplier debit note import, for MELMERIO suppliers.
    ''' </summary>
    Public Function DoProcess_MELMERIO_IMPORT_SUPPLIER() As Boolean
        Dim OK As Boolean = False

        ' A fresh table, so supplier rows from an earlier call are never re-run.
        Dim dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            cn.Open()
            Dim strSelect As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(strSelect, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout applies only to the lookup. How long each supplier import may take
                ' is up to the task manager.
                da.SelectCommand.CommandTimeout = 600
                ' The task key is the enum member's name, so renaming MELMERIO_IMPORT_SUPPLIER
                ' changes which rows come back.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.MELMERIO_IMPORT_SUPPLIER.ToString())
                da.Fill(dt)
            End Using

            ' Supplier rows run in order. If one throws, the rest wait for the next call of this
            ' function.
            For Each dr As DataRow In dt.Rows
                Dim AcIntegrationProjectMID As String = dr.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = dr.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = dr.Item("AcCompanyID").ToString
                Dim ImportPath As String = dr.Item("FileImportDirectory").ToString
                Dim ServiceUrl As String = dr.Item("ServiceUrl").ToString
                Dim ServiceUsername As String = dr.Item("ServiceUsername").ToString
                Dim ServicePassword As String = dr.Item("ServicePassword").ToString
                Dim TaskMethod As String = dr.Item("TaskMethod").ToString
                Dim TaskType As String = dr.Item("TaskType").ToString
                Dim FileFormatFileName As String = dr.Item("FileFormatFileName").ToString
                Dim FileFormatType As String = dr.Item("FileFormatType").ToString
                ' All values come from the current row. No setting is shared between rows except
                ' those taken from this class.
                Dim CSVDelimiter As String = dr.Item("CSVDelimiter").ToString

                Try
                    Dim ItMgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    ItMgr.AcCompanyID = AcCompanyID
                    ItMgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    ItMgr.MySyncTriggerMethod = MySyncTriggerMethod
                    ItMgr.lblProgress = lblProgress
                    ItMgr.pbarMaster = pbarMaster
                    ItMgr.mmProcessLog = mmProcessLog
                    ItMgr.SyncErrorLog = SyncErrorLog
                    ' The fixed text records that the run came from this process manager and not
                    ' from another caller.
                    ItMgr.SyncBy = "PROCESS MANAGER"
                    ItMgr.ImportPath = ImportPath
                    ItMgr.ServiceUrl = ServiceUrl
                    ItMgr.ServiceUsername = ServiceUsername
                    ItMgr.ServicePassword = ServicePassword
                    ItMgr.TaskMethod = TaskMethod
                    ItMgr.TaskType = TaskType
                    ItMgr.FileFormatFileName = FileFormatFileName
                    ItMgr.FileFormatType = FileFormatType
                    ItMgr.CSVDelimiter = CSVDelimiter

                    ' Runs the supplier import. Its exceptions reach the Catch below and are not
                    ' handled in this loop.
                    ItMgr.DoTask_MELMERIO_IMPORT_SUPPLIER()
                    SyncErrorLog = ItMgr.SyncErrorLog
                    ItMgr = Nothing
                Catch ex As Exception
                    ' This prefix is what a reader of SyncErrorLog sees first for a supplier
                    ' failure. The inner message follows after a colon.
                    Dim strError As String = "Failed to import from MELMERIO Supplier Excel files"
                    ' Stops the remaining MELMERIO supplier rows and makes the method return
                    ' False.
                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next
            OK = True
        Catch ex As Exception
            ' Appends to the current SyncErrorLog object, which is the task's object if an earlier
            ' supplier row replaced it.
            SyncErrorLog.AppendLine(ex.Message)
            OK = False
        Finally
            cn.Close()
        End Try

        ' The caller gets True only if every supplier row ran without throwing. Otherwise it gets
        ' False, with the reason in SyncErrorLog.
        Return OK
    End Function

End Class

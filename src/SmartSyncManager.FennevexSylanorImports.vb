' Runs the scheduled imports for the FENNEVEX and SYLANOR integrations, with eight public
' functions, one for each kind of import task. Each function passes its task kind to the stored
' procedure pfGetIntegrationProjectTaskAsForActiveAutoTask and gets back one row per configured
' task. For each row it builds a SmartIntegrationTaskManager, loads it with that row's company,
' project, import directory, service and file-format settings, and calls the matching DoTask
' method. Every manager receives this class's progress label, progress bar, process log and
' SyncErrorLog, and SyncErrorLog is read back after each task, so all rows of a run write to one
' log. A failing row is wrapped with a task-specific message and rethrown to the function's outer
' handler, which logs it, returns False and skips the remaining rows. The lookup connection is
' closed whether the run succeeds or fails.
Imports System.Data.SqlClient
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.Utils
Imports DevExpress.RichEdit.Export.Rtf.WordProcessingML.Encoders
Imports DevExpress.XtraEditors
Imports SmartAccLibrary.SmartAccConst
Partial Public Class SmartSyncManager

#Region "All Import Task"


#Region "PRISAVEL To GalsaRo"
    ''' <summary>
    ''' Runs every active auto task configured for FENNEVEX customer debit note import, with one task
    ''' manager per returned row. Returns True when all rows finish, including when the procedure
    ''' returns no rows at all. Returns False when the connection, the lookup or any row fails.
    ''' </summary>
    Public Function DoProcess_FENNEVEX_IMPORT_CUS_DEBIT_NOTE() As Boolean
        ' Starts as False and becomes True only after the row loop ends. An exception from the
        ' connection, the lookup or any row therefore leaves it False when Return runs after
        ' Finally.
        Dim MySuccess As Boolean = False

        ' Filled once before the loop. A DataTable is disconnected, so task rows that are added or
        ' deactivated during the run are not seen until the next call.
        Dim mtblIntegrationProjectTaskRef As New DataTable
        ' This connection serves only the task lookup. Each manager is built from FAcDBConnection
        ' instead, so its database work does not use cn.
        Dim cn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' If Open throws, control goes straight to the outer Catch, which logs the message and
            ' returns False. The Close in Finally then runs on a connection that never opened, and
            ' SqlConnection treats that as a no-op.
            cn.Open()

            Dim cmdText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            ' cn is already open, so Fill leaves it open after reading. Disposing the adapter at
            ' End Using does not close cn, so cn stays open through the whole row loop until
            ' Finally.
            Using da As New SqlDataAdapter(cmdText, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' This timeout limits only the lookup query. The import work done later by
                ' DoTask_FENNEVEX_IMPORT_CUS_DN gets no time limit from here.
                da.SelectCommand.CommandTimeout = 600 '600 seconds
                ' The parameter carries the enum member name as text, for example
                ' "FENNEVEX_IMPORT_CUS_DEBIT_NOTE". Renaming that enum member changes which task
                ' rows the stored procedure is asked for.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID",
                                                         SmartIntegrationTaskBase.IntegrationTaskEnum.FENNEVEX_IMPORT_CUS_DEBIT_NOTE.ToString)
                ' Fill adds one DataRow for each result row. With zero rows the loop body never
                ' runs, and the function still reaches MySuccess = True.
                da.Fill(mtblIntegrationProjectTaskRef)
            End Using


            ' Rows are handled one at a time, in the order the procedure returns them. Each import
            ' finishes before the next row's manager is created.
            For Each mRow As DataRow In mtblIntegrationProjectTaskRef.Rows
                ' The column reads sit outside the inner Try. If the result lacks a named column,
                ' Item throws an ArgumentException here, and the outer Catch logs its message
                ' without the FENNEVEX prefix. A NULL cell becomes an empty string through
                ' ToString, so these locals are never Nothing.
                Dim AcIntegrationProjectMID As String = mRow.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = mRow.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = mRow.Item("AcCompanyID").ToString
                ' The result column is FileImportDirectory, but the manager property is
                ' ImportPath. A rename on either side must keep this mapping.
                Dim atImportPath As String = mRow.Item("FileImportDirectory").ToString

                ' The service and file-format settings are passed on exactly as stored, with no
                ' trimming or checking here, so any validation of them happens inside the manager.
                Dim atServiceUrl As String = mRow.Item("ServiceUrl").ToString
                Dim atServiceUsername As String = mRow.Item("ServiceUsername").ToString
                Dim atServicePassword As String = mRow.Item("ServicePassword").ToString
                Dim atTaskMethod As String = mRow.Item("TaskMethod").ToString
                Dim atTaskType As String = mRow.Item("TaskType").ToString
                Dim atFileFormatFileName As String = mRow.Item("FileFormatFileName").ToString
                Dim atFileFormatType As String = mRow.Item("FileFormatType").ToString
                Dim atCSVDelimiter As String = mRow.Item("CSVDelimiter").ToString

                Try
                    ' A fresh manager for each row keeps one row's company, project and file
                    ' settings from carrying over into the next row's import.
                    Dim mgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    mgr.AcCompanyID = AcCompanyID
                    mgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    ' The trigger method and the three UI references are the same objects for
                    ' every row. Progress from each row's task therefore appears in the same
                    ' label, bar and log memo.
                    mgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    mgr.lblProgress = Me.lblProgress
                    mgr.pbarMaster = Me.pbarMaster
                    mgr.mmProcessLog = Me.mmProcessLog
                    ' The class's log is handed in before the task runs and read back right after
                    ' the call. Messages from successive rows therefore build up in one log.
                    mgr.SyncErrorLog = Me.SyncErrorLog
                    ' Every row imported through this path gets the same fixed SyncBy text,
                    ' whatever its company or project.
                    mgr.SyncBy = "PROCESS MANAGER"
                    mgr.ImportPath = atImportPath
                    mgr.ServiceUrl = atServiceUrl
                    mgr.ServiceUsername = atServiceUsername
                    mgr.ServicePassword = atServicePassword
                    mgr.TaskMethod = atTaskMethod
                    mgr.TaskType = atTaskType
                    mgr.FileFormatFileName = atFileFormatFileName
                    mgr.FileFormatType = atFileFormatType
                    mgr.CSVDelimiter = atCSVDelimiter
                    ' If this call throws, the read-back of SyncErrorLog below is skipped, and
                    ' Me.SyncErrorLog still refers to the instance passed in above.
                    mgr.DoTask_FENNEVEX_IMPORT_CUS_DN()
                    ' After a successful task, whatever log instance the manager holds becomes
                    ' this class's log, ready for the next row or for the caller.
                    Me.SyncErrorLog = mgr.SyncErrorLog

                    mgr = Nothing
                Catch ex As Exception

                    ' The outer Catch appends this fixed message, with the message of ex, to
                    ' SyncErrorLog.
                    Dim strMsg As String = "Failed to import from FENNEVEX Customer Debit Note Excel files"
                    ' Rethrowing leaves the For Each, so rows after this one are not attempted. ex
                    ' is kept as the InnerException, but only the Message text reaches the log.
                    Throw New Exception(strMsg & ": " & ex.Message, ex)

                End Try

            Next
            ' Reached only when every row's task returned without throwing, or when the lookup
            ' returned no rows.
            MySuccess = True



        Catch ex As Exception
            ' Only the Message text is logged; the stack trace and InnerException are dropped. For
            ' example, if the task throws "Sheet missing", the logged line reads "Failed to import
            ' from FENNEVEX Customer Debit Note Excel files: Sheet missing".
            SyncErrorLog.AppendLine(ex.Message)
            MySuccess = False
        Finally
            ' Runs on success and on failure. Work already done by earlier rows is not undone
            ' here, so a False result can follow imports that partly completed.
            cn.Close()
        End Try

        ' Callers see only True or False. The reason for a False result is in SyncErrorLog.
        Return MySuccess
    End Function
#End Region

#Region "SYLANOR To GalsaRo"




#Region "Sylanor Cust Portal"
    ''' <summary>
    ''' Same flow as the FENNEVEX debit note import, for rows configured under
    ''' SYLANOR_IMPORT_CUSTOMER. Each row is handled by DoTask_SYLANOR_IMPORT_CUSTOMER. Returns True
    ''' when all rows finish or none are returned, and False on any failure.
    ''' </summary>
    Public Function DoProcess_SYLANOR_IMPORT_CUSTOMER() As Boolean
        ' Follows the same lifecycle as the FENNEVEX function. It stays False until the loop ends,
        ' and Return reads it after Finally closes cn.
        Dim MySuccess As Boolean = False

        Dim mtblIntegrationProjectTaskRef As New DataTable
        Dim cn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' If the connection cannot open, no customer rows are read, the error goes to
            ' SyncErrorLog, and the function returns False.
            cn.Open()

            Dim cmdText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(cmdText, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600 '600 seconds
                ' Must stay paired with the DoTask_SYLANOR_IMPORT_CUSTOMER call in the loop.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID",
                                                         SmartIntegrationTaskBase.IntegrationTaskEnum.SYLANOR_IMPORT_CUSTOMER.ToString)
                ' If the procedure returns no rows for SYLANOR_IMPORT_CUSTOMER, the function
                ' returns True with nothing imported. True alone does not show that any customer
                ' was processed.
                da.Fill(mtblIntegrationProjectTaskRef)
            End Using


            ' The loop stops at the first row whose task throws. Customer rows handled before that
            ' row keep whatever their tasks already did.
            For Each mRow As DataRow In mtblIntegrationProjectTaskRef.Rows
                Dim AcIntegrationProjectMID As String = mRow.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = mRow.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = mRow.Item("AcCompanyID").ToString
                ' The FileImportDirectory value becomes the manager's ImportPath. This is the
                ' folder setting the customer task receives for this row.
                Dim atImportPath As String = mRow.Item("FileImportDirectory").ToString

                Dim atServiceUrl As String = mRow.Item("ServiceUrl").ToString
                Dim atServiceUsername As String = mRow.Item("ServiceUsername").ToString
                Dim atServicePassword As String = mRow.Item("ServicePassword").ToString
                Dim atTaskMethod As String = mRow.Item("TaskMethod").ToString
                Dim atTaskType As String = mRow.Item("TaskType").ToString
                Dim atFileFormatFileName As String = mRow.Item("FileFormatFileName").ToString
                Dim atFileFormatType As String = mRow.Item("FileFormatType").ToString
                Dim atCSVDelimiter As String = mRow.Item("CSVDelimiter").ToString

                Try
                    ' Each row gets its own manager, so two rows with different AcCompanyID values
                    ' are imported with separate settings.
                    Dim mgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    mgr.AcCompanyID = AcCompanyID
                    mgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    mgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    mgr.lblProgress = Me.lblProgress
                    mgr.pbarMaster = Me.pbarMaster
                    mgr.mmProcessLog = Me.mmProcessLog
                    ' The same log object is shared across rows here, as in the FENNEVEX function,
                    ' and is read back after DoTask_SYLANOR_IMPORT_CUSTOMER returns.
                    mgr.SyncErrorLog = Me.SyncErrorLog
                    mgr.SyncBy = "PROCESS MANAGER"
                    mgr.ImportPath = atImportPath
                    mgr.ServiceUrl = atServiceUrl
                    mgr.ServiceUsername = atServiceUsername
                    mgr.ServicePassword = atServicePassword
                    mgr.TaskMethod = atTaskMethod
                    mgr.TaskType = atTaskType
                    mgr.FileFormatFileName = atFileFormatFileName
                    mgr.FileFormatType = atFileFormatType
                    mgr.CSVDelimiter = atCSVDelimiter
                    mgr.DoTask_SYLANOR_IMPORT_CUSTOMER()
                    Me.SyncErrorLog = mgr.SyncErrorLog

                    mgr = Nothing
                Catch ex As Exception
                    ' The prefix names customers, so a logged line can be told apart from the
                    ' other SYLANOR imports that use the same lookup procedure.
                    Dim strMsg As String = "Failed to import from SYLANOR Customer Excel files"
                    Throw New Exception(strMsg & ": " & ex.Message, ex)

                End Try

            Next
            MySuccess = True
        Catch ex As Exception
            ' A failed lookup or a missing result column is logged with no customer prefix,
            ' because those errors arise outside the inner Try.
            SyncErrorLog.AppendLine(ex.Message)
            MySuccess = False
        Finally
            ' Closes the lookup connection even when a row's import threw partway through the
            ' loop.
            cn.Close()
        End Try

        Return MySuccess
    End Function
#End Region

#Region "Sales Invoice"
    ''' <summary>
    ''' Same flow for rows configured under SYLANOR_IMPORT_CUS_INVOICE, imported by
    ''' DoTask_SYLANOR_IMPORT_CUS_INVOICE. A failing row ends the run with False, and the rows after
    ''' it are skipped.
    ''' </summary>
    Public Function DoProcess_SYLANOR_IMPORT_CUS_INVOICE() As Boolean
        ' Stays False if any invoice row fails. True means every returned row finished, or that no
        ' rows came back.
        Dim MySuccess As Boolean = False

        Dim mtblIntegrationProjectTaskRef As New DataTable
        ' The connection is opened for the invoice task lookup and held open until Finally, while
        ' the rows are imported.
        Dim cn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            cn.Open()

            Dim cmdText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(cmdText, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600 '600 seconds
                ' Must stay paired with the DoTask_SYLANOR_IMPORT_CUS_INVOICE call in the loop.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID",
                                                         SmartIntegrationTaskBase.IntegrationTaskEnum.SYLANOR_IMPORT_CUS_INVOICE.ToString)
                ' Each returned row is one configured invoice task. Several rows can share a
                ' company, and each is still imported separately.
                da.Fill(mtblIntegrationProjectTaskRef)
            End Using


            ' Invoice rows are processed in result order. For example, with three rows where the
            ' second fails, the first is imported, the third is never attempted, and the function
            ' returns False.
            For Each mRow As DataRow In mtblIntegrationProjectTaskRef.Rows
                Dim AcIntegrationProjectMID As String = mRow.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = mRow.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = mRow.Item("AcCompanyID").ToString
                ' Every row's settings are read before the manager is built, so a bad column name
                ' fails before any manager exists for that row.
                Dim atImportPath As String = mRow.Item("FileImportDirectory").ToString

                Dim atServiceUrl As String = mRow.Item("ServiceUrl").ToString
                Dim atServiceUsername As String = mRow.Item("ServiceUsername").ToString
                Dim atServicePassword As String = mRow.Item("ServicePassword").ToString
                Dim atTaskMethod As String = mRow.Item("TaskMethod").ToString
                Dim atTaskType As String = mRow.Item("TaskType").ToString
                Dim atFileFormatFileName As String = mRow.Item("FileFormatFileName").ToString
                Dim atFileFormatType As String = mRow.Item("FileFormatType").ToString
                Dim atCSVDelimiter As String = mRow.Item("CSVDelimiter").ToString

                Try
                    ' The manager is created inside the inner Try, so a failure in its constructor
                    ' is also wrapped with the invoice message.
                    Dim mgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    mgr.AcCompanyID = AcCompanyID
                    mgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    mgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    mgr.lblProgress = Me.lblProgress
                    mgr.pbarMaster = Me.pbarMaster
                    mgr.mmProcessLog = Me.mmProcessLog
                    ' The log goes in before the call and comes back out after it, so invoice
                    ' messages join those from earlier rows in the same run.
                    mgr.SyncErrorLog = Me.SyncErrorLog
                    mgr.SyncBy = "PROCESS MANAGER"
                    mgr.ImportPath = atImportPath
                    mgr.ServiceUrl = atServiceUrl
                    mgr.ServiceUsername = atServiceUsername
                    mgr.ServicePassword = atServicePassword
                    mgr.TaskMethod = atTaskMethod
                    mgr.TaskType = atTaskType
                    mgr.FileFormatFileName = atFileFormatFileName
                    mgr.FileFormatType = atFileFormatType
                    mgr.CSVDelimiter = atCSVDelimiter
                    ' This is the only call that imports invoices. Everything above it only copies
                    ' the row's configuration into the manager.
                    mgr.DoTask_SYLANOR_IMPORT_CUS_INVOICE()
                    ' This line is skipped when the import throws, so the class keeps the log
                    ' reference it passed in.
                    Me.SyncErrorLog = mgr.SyncErrorLog

                    mgr = Nothing
                Catch ex As Exception
                    ' Names customer invoices, so log readers can tell this failure from a
                    ' supplier invoice failure, which uses its own text.
                    Dim strMsg As String = "Failed to import from SYLANOR Customer Invoice Excel files"
                    Throw New Exception(strMsg & ": " & ex.Message, ex)

                End Try

            Next
            ' Reached only after the last invoice row returned without throwing.
            MySuccess = True
        Catch ex As Exception
            ' The logged line combines the invoice prefix with the task's own message, or holds
            ' the raw message alone for lookup and connection errors.
            SyncErrorLog.AppendLine(ex.Message)
            MySuccess = False
        Finally
            ' Runs after both the success path and the Catch, before the result is returned.
            cn.Close()
        End Try

        ' False here may follow a partial run in which earlier invoice rows were already imported.
        Return MySuccess
    End Function
#End Region

#Region "Customer Credit Note"
    ''' <summary>
    ''' Same flow for rows configured under SYLANOR_IMPORT_CUS_CREDIT_NOTE. A failing row ends the
    ''' run with False, and the rows after it are skipped.
    ''' </summary>
    Public Function DoProcess_SYLANOR_IMPORT_CUS_CREDIT_NOTE() As Boolean
        ' Same success rule: True only if the loop completes without an exception.
        Dim MySuccess As Boolean = False

        Dim mtblIntegrationProjectTaskRef As New DataTable
        Dim cn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' A connection failure means no credit note rows are fetched, and the failure is
            ' reported through SyncErrorLog.
            cn.Open()

            Dim cmdText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(cmdText, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600 '600 seconds
                ' The enum member is SYLANOR_IMPORT_CUS_CREDIT_NOTE, while the task method called
                ' in the loop is DoTask_SYLANOR_IMPORT_CUS_CN. Keep the two paired when either is
                ' renamed.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID",
                                                         SmartIntegrationTaskBase.IntegrationTaskEnum.SYLANOR_IMPORT_CUS_CREDIT_NOTE.ToString)
                ' The lookup fills the table before any credit note import starts, so the
                ' procedure's result is fixed for the whole loop.
                da.Fill(mtblIntegrationProjectTaskRef)
            End Using


            ' Each credit note row is imported fully before the next row is read. A failure ends
            ' the loop at that row.
            For Each mRow As DataRow In mtblIntegrationProjectTaskRef.Rows
                Dim AcIntegrationProjectMID As String = mRow.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = mRow.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = mRow.Item("AcCompanyID").ToString
                ' Each credit note task reads from the directory configured on its own row, so
                ' different rows can point at different folders.
                Dim atImportPath As String = mRow.Item("FileImportDirectory").ToString

                Dim atServiceUrl As String = mRow.Item("ServiceUrl").ToString
                Dim atServiceUsername As String = mRow.Item("ServiceUsername").ToString
                Dim atServicePassword As String = mRow.Item("ServicePassword").ToString
                Dim atTaskMethod As String = mRow.Item("TaskMethod").ToString
                Dim atTaskType As String = mRow.Item("TaskType").ToString
                Dim atFileFormatFileName As String = mRow.Item("FileFormatFileName").ToString
                Dim atFileFormatType As String = mRow.Item("FileFormatType").ToString
                Dim atCSVDelimiter As String = mRow.Item("CSVDelimiter").ToString

                Try
                    ' A new manager for each credit note row keeps per-row settings separate.
                    Dim mgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    mgr.AcCompanyID = AcCompanyID
                    mgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    mgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    mgr.lblProgress = Me.lblProgress
                    mgr.pbarMaster = Me.pbarMaster
                    mgr.mmProcessLog = Me.mmProcessLog
                    ' Hands the shared log to the credit note task, to be read back after
                    ' DoTask_SYLANOR_IMPORT_CUS_CN returns normally.
                    mgr.SyncErrorLog = Me.SyncErrorLog
                    mgr.SyncBy = "PROCESS MANAGER"
                    mgr.ImportPath = atImportPath
                    mgr.ServiceUrl = atServiceUrl
                    mgr.ServiceUsername = atServiceUsername
                    mgr.ServicePassword = atServicePassword
                    mgr.TaskMethod = atTaskMethod
                    mgr.TaskType = atTaskType
                    mgr.FileFormatFileName = atFileFormatFileName
                    mgr.FileFormatType = atFileFormatType
                    mgr.CSVDelimiter = atCSVDelimiter
                    ' Performs the credit note import for this row. Any exception from it leaves
                    ' the loop through the Catch below.
                    mgr.DoTask_SYLANOR_IMPORT_CUS_CN()
                    Me.SyncErrorLog = mgr.SyncErrorLog

                    mgr = Nothing
                Catch ex As Exception

                    ' Names customer credit notes in the logged line, ahead of the task's own
                    ' message.
                    Dim strMsg As String = "Failed to import from SYLANOR Customer Credit Note Excel files"
                    Throw New Exception(strMsg & ": " & ex.Message, ex)

                End Try

            Next
            ' Only set once every credit note row has returned normally.
            MySuccess = True
        Catch ex As Exception
            ' Appends one line for the first failure only, because the loop stops there.
            SyncErrorLog.AppendLine(ex.Message)
            MySuccess = False
        Finally
            ' Releases the lookup connection on every path through the Try.
            cn.Close()
        End Try

        Return MySuccess
    End Function

#End Region

#Region "Customer Debit Note"
    ''' <summary>
    ''' Same flow for rows configured under SYLANOR_IMPORT_CUS_DEBIT_NOTE. A failing row ends the run
    ''' with False, and the rows after it are skipped.
    ''' </summary>
    Public Function DoProcess_SYLANOR_IMPORT_CUS_DEBIT_NOTE() As Boolean
        ' Stays False unless every returned debit note row is imported without an exception.
        Dim MySuccess As Boolean = False

        Dim mtblIntegrationProjectTaskRef As New DataTable
        Dim cn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' Opening here gives the lookup an open connection. Fill then leaves it open rather
            ' than opening and closing it itself.
            cn.Open()

            Dim cmdText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(cmdText, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600 '600 seconds
                ' The enum member is SYLANOR_IMPORT_CUS_DEBIT_NOTE, while the task method called in
                ' the loop is DoTask_SYLANOR_IMPORT_CUS_DN. Keep the two paired when either is
                ' renamed.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID",
                                                         SmartIntegrationTaskBase.IntegrationTaskEnum.SYLANOR_IMPORT_CUS_DEBIT_NOTE.ToString)
                ' With no active debit note rows, the function returns True without calling the
                ' task method.
                da.Fill(mtblIntegrationProjectTaskRef)
            End Using


            ' Debit note rows run in sequence. The first failure stops the run and skips the rows
            ' that follow.
            For Each mRow As DataRow In mtblIntegrationProjectTaskRef.Rows
                Dim AcIntegrationProjectMID As String = mRow.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = mRow.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = mRow.Item("AcCompanyID").ToString
                ' Passed on unchanged as ImportPath; this function does not check the directory.
                Dim atImportPath As String = mRow.Item("FileImportDirectory").ToString

                Dim atServiceUrl As String = mRow.Item("ServiceUrl").ToString
                Dim atServiceUsername As String = mRow.Item("ServiceUsername").ToString
                Dim atServicePassword As String = mRow.Item("ServicePassword").ToString
                Dim atTaskMethod As String = mRow.Item("TaskMethod").ToString
                Dim atTaskType As String = mRow.Item("TaskType").ToString
                Dim atFileFormatFileName As String = mRow.Item("FileFormatFileName").ToString
                Dim atFileFormatType As String = mRow.Item("FileFormatType").ToString
                Dim atCSVDelimiter As String = mRow.Item("CSVDelimiter").ToString

                Try
                    ' Each debit note row gets its own manager, built on the shared
                    ' FAcDBConnection.
                    Dim mgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    mgr.AcCompanyID = AcCompanyID
                    mgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    mgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    mgr.lblProgress = Me.lblProgress
                    mgr.pbarMaster = Me.pbarMaster
                    mgr.mmProcessLog = Me.mmProcessLog
                    ' The same SyncErrorLog object travels into each debit note task in turn.
                    mgr.SyncErrorLog = Me.SyncErrorLog
                    mgr.SyncBy = "PROCESS MANAGER"
                    mgr.ImportPath = atImportPath
                    mgr.ServiceUrl = atServiceUrl
                    mgr.ServiceUsername = atServiceUsername
                    mgr.ServicePassword = atServicePassword
                    mgr.TaskMethod = atTaskMethod
                    mgr.TaskType = atTaskType
                    mgr.FileFormatFileName = atFileFormatFileName
                    mgr.FileFormatType = atFileFormatType
                    mgr.CSVDelimiter = atCSVDelimiter
                    ' The only debit note import call. Its failure is wrapped below with the
                    ' SYLANOR debit note text.
                    mgr.DoTask_SYLANOR_IMPORT_CUS_DN()
                    Me.SyncErrorLog = mgr.SyncErrorLog

                    mgr = Nothing
                Catch ex As Exception

                    ' This text differs from the FENNEVEX debit note message, so the log shows
                    ' which integration failed.
                    Dim strMsg As String = "Failed to import from SYLANOR Customer Debit Note Excel files"
                    Throw New Exception(strMsg & ": " & ex.Message, ex)

                End Try

            Next
            ' Reached after the last debit note row, or at once when there were none.
            MySuccess = True
        Catch ex As Exception
            ' Logs the wrapped debit note message, or the raw message for connection and lookup
            ' failures.
            SyncErrorLog.AppendLine(ex.Message)
            MySuccess = False
        Finally
            ' Closes the connection used for the debit note lookup.
            cn.Close()
        End Try

        Return MySuccess
    End Function

#End Region

#Region "Sylanor Supplier Portal"
    ''' <summary>
    ''' Same flow for rows configured under SYLANOR_IMPORT_SUPPLIER, imported by
    ''' DoTask_SYLANOR_IMPORT_SUPPLIER. A failing row ends the run with False, and the rows after it
    ''' are skipped.
    ''' </summary>
    Public Function DoProcess_SYLANOR_IMPORT_SUPPLIER() As Boolean
        ' Stays False until every supplier row has been imported without an exception.
        Dim MySuccess As Boolean = False

        Dim mtblIntegrationProjectTaskRef As New DataTable
        Dim cn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' Supplier rows cannot be fetched without this connection. An Open failure returns
            ' False with the reason logged.
            cn.Open()

            Dim cmdText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(cmdText, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600 '600 seconds
                ' Must stay paired with the DoTask_SYLANOR_IMPORT_SUPPLIER call in the loop.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID",
                                                         SmartIntegrationTaskBase.IntegrationTaskEnum.SYLANOR_IMPORT_SUPPLIER.ToString)
                ' Fills the supplier task rows once. The task kind sent is the
                ' SYLANOR_IMPORT_SUPPLIER enum name.
                da.Fill(mtblIntegrationProjectTaskRef)
            End Using


            ' Supplier rows are handled strictly in order. A failing row stops the loop.
            For Each mRow As DataRow In mtblIntegrationProjectTaskRef.Rows
                Dim AcIntegrationProjectMID As String = mRow.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = mRow.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = mRow.Item("AcCompanyID").ToString
                ' The supplier task's import folder comes from this row's FileImportDirectory
                ' column.
                Dim atImportPath As String = mRow.Item("FileImportDirectory").ToString

                Dim atServiceUrl As String = mRow.Item("ServiceUrl").ToString
                Dim atServiceUsername As String = mRow.Item("ServiceUsername").ToString
                Dim atServicePassword As String = mRow.Item("ServicePassword").ToString
                Dim atTaskMethod As String = mRow.Item("TaskMethod").ToString
                Dim atTaskType As String = mRow.Item("TaskType").ToString
                Dim atFileFormatFileName As String = mRow.Item("FileFormatFileName").ToString
                Dim atFileFormatType As String = mRow.Item("FileFormatType").ToString
                Dim atCSVDelimiter As String = mRow.Item("CSVDelimiter").ToString

                Try
                    ' Each supplier row gets a fresh manager, so one row's settings cannot carry
                    ' into the next.
                    Dim mgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    mgr.AcCompanyID = AcCompanyID
                    mgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    mgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    mgr.lblProgress = Me.lblProgress
                    mgr.pbarMaster = Me.pbarMaster
                    mgr.mmProcessLog = Me.mmProcessLog
                    ' Shares the class log with the supplier task and reads it back after a normal
                    ' return.
                    mgr.SyncErrorLog = Me.SyncErrorLog
                    mgr.SyncBy = "PROCESS MANAGER"
                    mgr.ImportPath = atImportPath
                    mgr.ServiceUrl = atServiceUrl
                    mgr.ServiceUsername = atServiceUsername
                    mgr.ServicePassword = atServicePassword
                    mgr.TaskMethod = atTaskMethod
                    mgr.TaskType = atTaskType
                    mgr.FileFormatFileName = atFileFormatFileName
                    mgr.FileFormatType = atFileFormatType
                    mgr.CSVDelimiter = atCSVDelimiter
                    ' Imports suppliers for this row. An exception here leaves the loop and skips
                    ' the remaining supplier rows.
                    mgr.DoTask_SYLANOR_IMPORT_SUPPLIER()
                    Me.SyncErrorLog = mgr.SyncErrorLog

                    mgr = Nothing
                Catch ex As Exception

                    ' The supplier-specific prefix separates this failure from the customer
                    ' import's message in the log.
                    Dim strMsg As String = "Failed to import from SYLANOR Supplier Excel files"
                    Throw New Exception(strMsg & ": " & ex.Message, ex)

                End Try

            Next
            ' Every supplier row finished, or none was returned.
            MySuccess = True
        Catch ex As Exception
            ' Adds the failure text to the shared log that the caller reads after a False result.
            SyncErrorLog.AppendLine(ex.Message)
            MySuccess = False
        Finally
            ' The lookup connection is closed after the supplier run, however it ended.
            cn.Close()
        End Try

        Return MySuccess
    End Function


#Region "Supplier Invoice"
    ''' <summary>
    ''' Same flow for rows configured under SYLANOR_IMPORT_SUP_INVOICE, imported by
    ''' DoTask_SYLANOR_IMPORT_SUP_INVOICE. A failing row ends the run with False, and the rows after
    ''' it are skipped.
    ''' </summary>
    Public Function DoProcess_SYLANOR_IMPORT_SUP_INVOICE() As Boolean
        ' Same rule as the other imports: False unless the supplier invoice loop completes.
        Dim MySuccess As Boolean = False

        Dim mtblIntegrationProjectTaskRef As New DataTable
        Dim cn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' The connection is opened before the lookup and stays open for the whole supplier
            ' invoice loop.
            cn.Open()

            Dim cmdText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(cmdText, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600 '600 seconds
                ' Must stay paired with the DoTask_SYLANOR_IMPORT_SUP_INVOICE call in the loop.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID",
                                                         SmartIntegrationTaskBase.IntegrationTaskEnum.SYLANOR_IMPORT_SUP_INVOICE.ToString)
                ' The returned rows decide how many times DoTask_SYLANOR_IMPORT_SUP_INVOICE is
                ' called: once for each row.
                da.Fill(mtblIntegrationProjectTaskRef)
            End Using


            ' Rows run one after another. A failing supplier invoice row ends the run.
            For Each mRow As DataRow In mtblIntegrationProjectTaskRef.Rows
                Dim AcIntegrationProjectMID As String = mRow.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = mRow.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = mRow.Item("AcCompanyID").ToString
                ' Each row supplies its own folder for supplier invoice files.
                Dim atImportPath As String = mRow.Item("FileImportDirectory").ToString

                Dim atServiceUrl As String = mRow.Item("ServiceUrl").ToString
                Dim atServiceUsername As String = mRow.Item("ServiceUsername").ToString
                Dim atServicePassword As String = mRow.Item("ServicePassword").ToString
                Dim atTaskMethod As String = mRow.Item("TaskMethod").ToString
                Dim atTaskType As String = mRow.Item("TaskType").ToString
                Dim atFileFormatFileName As String = mRow.Item("FileFormatFileName").ToString
                Dim atFileFormatType As String = mRow.Item("FileFormatType").ToString
                Dim atCSVDelimiter As String = mRow.Item("CSVDelimiter").ToString

                Try
                    ' A new manager for each row isolates each supplier invoice task's settings.
                    Dim mgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    mgr.AcCompanyID = AcCompanyID
                    mgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    mgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    mgr.lblProgress = Me.lblProgress
                    mgr.pbarMaster = Me.pbarMaster
                    mgr.mmProcessLog = Me.mmProcessLog
                    ' The log passes in and out around each supplier invoice task, so all rows
                    ' share one log.
                    mgr.SyncErrorLog = Me.SyncErrorLog
                    mgr.SyncBy = "PROCESS MANAGER"
                    mgr.ImportPath = atImportPath
                    mgr.ServiceUrl = atServiceUrl
                    mgr.ServiceUsername = atServiceUsername
                    mgr.ServicePassword = atServicePassword
                    mgr.TaskMethod = atTaskMethod
                    mgr.TaskType = atTaskType
                    mgr.FileFormatFileName = atFileFormatFileName
                    mgr.FileFormatType = atFileFormatType
                    mgr.CSVDelimiter = atCSVDelimiter
                    ' The supplier invoice import for this row. It is the only call here that does
                    ' import work.
                    mgr.DoTask_SYLANOR_IMPORT_SUP_INVOICE()
                    Me.SyncErrorLog = mgr.SyncErrorLog

                    mgr = Nothing
                Catch ex As Exception

                    ' Names supplier invoices in the log line, ahead of the task's own message.
                    Dim strMsg As String = "Failed to import from SYLANOR Supplier Invoice Excel files"
                    Throw New Exception(strMsg & ": " & ex.Message, ex)

                End Try

            Next
            ' Set only after every supplier invoice row has completed.
            MySuccess = True
        Catch ex As Exception
            ' Records the failure text for the caller, which sees only a False result.
            SyncErrorLog.AppendLine(ex.Message)
            MySuccess = False
        Finally
            ' Closes the lookup connection on both the success and failure paths.
            cn.Close()
        End Try

        Return MySuccess
    End Function

#End Region

#Region "Supplier Credit Note"
    ''' <summary>
    ''' Same flow for rows configured under SYLANOR_IMPORT_SUP_CREDIT_NOTE. A failing row ends the
    ''' run with False, and the rows after it are skipped.
    ''' </summary>
    Public Function DoProcess_SYLANOR_IMPORT_SUP_CREDIT_NOTE() As Boolean
        ' Stays False if any supplier credit note row fails or the lookup fails.
        Dim MySuccess As Boolean = False

        Dim mtblIntegrationProjectTaskRef As New DataTable
        Dim cn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' A failure to open here ends the run before any supplier credit note row is read.
            cn.Open()

            Dim cmdText As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(cmdText, cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600 '600 seconds
                ' The enum member is SYLANOR_IMPORT_SUP_CREDIT_NOTE, while the task method called
                ' in the loop is DoTask_SYLANOR_IMPORT_SUP_CN. Keep the two paired when either is
                ' renamed.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID",
                                                         SmartIntegrationTaskBase.IntegrationTaskEnum.SYLANOR_IMPORT_SUP_CREDIT_NOTE.ToString)
                ' The procedure is asked only for rows of the supplier credit note task kind.
                da.Fill(mtblIntegrationProjectTaskRef)
            End Using


            ' Supplier credit note rows are imported in result order, stopping at the first
            ' exception.
            For Each mRow As DataRow In mtblIntegrationProjectTaskRef.Rows
                Dim AcIntegrationProjectMID As String = mRow.Item("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = mRow.Item("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = mRow.Item("AcCompanyID").ToString
                ' The import folder for this supplier credit note row comes from its own
                ' FileImportDirectory value.
                Dim atImportPath As String = mRow.Item("FileImportDirectory").ToString

                Dim atServiceUrl As String = mRow.Item("ServiceUrl").ToString
                Dim atServiceUsername As String = mRow.Item("ServiceUsername").ToString
                Dim atServicePassword As String = mRow.Item("ServicePassword").ToString
                Dim atTaskMethod As String = mRow.Item("TaskMethod").ToString
                Dim atTaskType As String = mRow.Item("TaskType").ToString
                Dim atFileFormatFileName As String = mRow.Item("FileFormatFileName").ToString
                Dim atFileFormatType As String = mRow.Item("FileFormatType").ToString
                Dim atCSVDelimiter As String = mRow.Item("CSVDelimiter").ToString

                Try
                    ' Each supplier credit note row gets its own manager, sharing only
                    ' FAcDBConnection and the UI and log references.
                    Dim mgr As New SmartIntegrationTaskManager(FAcDBConnection)
                    mgr.AcCompanyID = AcCompanyID
                    mgr.AcIntegrationProjectMID = AcIntegrationProjectMID
                    mgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    mgr.lblProgress = Me.lblProgress
                    mgr.pbarMaster = Me.pbarMaster
                    mgr.mmProcessLog = Me.mmProcessLog
                    ' Hands in the shared log, which is read back after
                    ' DoTask_SYLANOR_IMPORT_SUP_CN returns without throwing.
                    mgr.SyncErrorLog = Me.SyncErrorLog
                    mgr.SyncBy = "PROCESS MANAGER"
                    mgr.ImportPath = atImportPath
                    mgr.ServiceUrl = atServiceUrl
                    mgr.ServiceUsername = atServiceUsername
                    mgr.ServicePassword = atServicePassword
                    mgr.TaskMethod = atTaskMethod
                    mgr.TaskType = atTaskType
                    mgr.FileFormatFileName = atFileFormatFileName
                    mgr.FileFormatType = atFileFormatType
                    mgr.CSVDelimiter = atCSVDelimiter
                    ' Imports supplier credit notes for this row. An exception skips the read-back
                    ' and the remaining rows.
                    mgr.DoTask_SYLANOR_IMPORT_SUP_CN()
                    Me.SyncErrorLog = mgr.SyncErrorLog

                    mgr = Nothing
                Catch ex As Exception

                    ' This supplier credit note prefix is the last of the eight task-specific
                    ' failure messages in this class.
                    Dim strMsg As String = "Failed to import from SYLANOR Supplier Credit Note Excel files"
                    Throw New Exception(strMsg & ": " & ex.Message, ex)

                End Try

            Next
            ' Reached only after every supplier credit note row returned normally.
            MySuccess = True
        Catch ex As Exception
            ' Appends the single failure line for this run, since the loop does not continue after
            ' an error.
            SyncErrorLog.AppendLine(ex.Message)
            MySuccess = False
        Finally
            ' Releases the lookup connection before the result is returned.
            cn.Close()
        End Try

        Return MySuccess
    End Function
#End Region

#End Region

#End Region

#End Region

End Class

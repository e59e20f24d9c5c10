' Runs scheduled integration tasks from setup rows stored in the database, with one public
' function per task key. Each function asks the stored procedure
' pfGetIntegrationProjectTaskAsForActiveAutoTask for the rows under its enum name. For each row it
' builds a new SmartIntegrationTaskManager, copies onto it the row's settings plus this object's
' progress controls and error log, and calls the matching DoTask method. The error log object is
' handed to every task manager and read back after each task, so entries from all rows and
' functions build up in one place. A failing row stops the loop and makes its function return
' False; True means every returned row finished, including when no row came back.
Imports ValbeRo.SmartSubscriptionProcessManager
Imports ValbeRo.SmartIntegrationTaskBase
Imports ValbeRo.SmartSyncBase

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Runs LANRONEX_IMPORT_STOCK once for each active setup row returned for that task key, with one
    ''' fresh SmartIntegrationTaskManager per row, and stops at the first row that throws.
    ''' </summary>
    Public Function DoProcess_LANRONEX_IMPORT_STOCK() As Boolean
        ' oResult starts False and becomes True only after the whole loop ends without an
        ' exception, so every early exit through the outer Catch leaves it False.
        Dim oResult As Boolean = False
        Dim dt As New DataTable
        ' conn is used only for the setup lookup, yet it is opened here and closed only in
        ' Finally, so it stays open while every row's task runs. The task managers are given
        ' FAcDBConnection, not this connection.
        Dim conn As New Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' If Open throws, the outer Catch returns False before any row is read, and the Close
            ' in Finally has nothing to close.
            conn.Open()

            Dim sSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlClient.SqlDataAdapter(sSQL, conn)
                ' StoredProcedure makes the adapter treat sSQL as a procedure name rather than as
                ' query text.
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                ' CommandTimeout is in seconds, so the lookup may run for up to ten minutes before
                ' the adapter throws; that exception lands in the outer Catch and the function
                ' returns False.
                oCmd.SelectCommand.CommandTimeout = 600
                With oCmd.SelectCommand.Parameters
                    ' The key is the enum member's name from ToString, here
                    ' "LANRONEX_IMPORT_STOCK", so renaming that member changes which stored rows
                    ' match.
                    .AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.LANRONEX_IMPORT_STOCK.ToString)
                End With
                ' Fill leaves the already open connection open and loads every matching row before
                ' any task starts, so rows added while the tasks run are not seen in this call.
                oCmd.Fill(dt)
            End Using

            ' Rows run in the order the procedure returns them. With no rows the body never runs,
            ' no manager is created, and the function returns True.
            For Each daRow As DataRow In dt.Rows
                ' These reads sit outside the inner Try. If a column is missing, DataRow.Item
                ' throws straight to the outer Catch, nothing is appended to SyncErrorLog, and the
                ' function returns False. A NULL column arrives as DBNull, whose ToString gives an
                ' empty string.
                Dim sAcIntegrationProjectMID As String = daRow.Item("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = daRow.Item("AcIntegrationTaskMID").ToString
                Dim sAcCompanyID As String = daRow.Item("AcCompanyID").ToString
                Dim sFileImportDirectory As String = daRow.Item("FileImportDirectory").ToString
                Dim sServiceUrl As String = daRow.Item("ServiceUrl").ToString
                Dim sServiceUsername As String = daRow.Item("ServiceUsername").ToString
                Dim sServicePassword As String = daRow.Item("ServicePassword").ToString

                Try
                    ' A new manager for each row keeps one row's company, project, path and
                    ' service settings from carrying over into the next row's task.
                    Dim oSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oSmartIntegrationTaskManager.AcCompanyID = sAcCompanyID
                    oSmartIntegrationTaskManager.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    ' The trigger method and the progress label, progress bar and process log come
                    ' from this object, so the task reports through the same display as the
                    ' caller.
                    oSmartIntegrationTaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    oSmartIntegrationTaskManager.lblProgress = Me.lblProgress
                    oSmartIntegrationTaskManager.pbarMaster = Me.pbarMaster
                    oSmartIntegrationTaskManager.mmProcessLog = Me.mmProcessLog
                    ' Each row's manager receives the same error log in turn, so entries written
                    ' by one row's task stay visible to the next row and to the caller.
                    oSmartIntegrationTaskManager.SyncErrorLog = Me.SyncErrorLog
                    ' SyncBy is the same fixed text in every function here, which marks runs
                    ' started through these DoProcess methods.
                    oSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    ' ImportPath takes the row's FileImportDirectory as stored; a NULL column
                    ' reaches the task as an empty string, and no default is applied here.
                    oSmartIntegrationTaskManager.ImportPath = sFileImportDirectory
                    oSmartIntegrationTaskManager.ServiceUrl = sServiceUrl
                    oSmartIntegrationTaskManager.ServiceUsername = sServiceUsername
                    oSmartIntegrationTaskManager.ServicePassword = sServicePassword

                    ' The task runs synchronously, so the loop moves on only when it returns or
                    ' throws.
                    oSmartIntegrationTaskManager.DoTask_LANRONEX_IMPORT_STOCK()

                    ' Reading the log back means that if the task swapped in a different log
                    ' object, that object becomes this manager's log for later rows and for the
                    ' caller.
                    Me.SyncErrorLog = oSmartIntegrationTaskManager.SyncErrorLog

                    ' This only drops the local reference. The line is skipped when the task
                    ' throws, but the variable goes out of scope at the end of the iteration
                    ' either way.
                    oSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    ' The details of ex are not written here; only this fixed message is appended,
                    ' so the log shows which function failed but not why.
                    Dim sMsg As String = "Failed to import from Gross Synergy"
                    Me.SyncErrorLog.AppendLine(sMsg)
                    ' The new exception carries control to the outer Catch and ends the loop. Rows
                    ' already run are not repeated or undone here, and later rows do not run. For
                    ' example, with three rows where the second throws, the first row's task has
                    ' finished, the log gets one line, the third row is never started, and the
                    ' function returns False.
                    Throw New Exception(sMsg)
                End Try
            Next

            ' This is reached only after every returned row's task has come back without throwing.
            oResult = True
        Catch ex As Exception
            ' The exception is swallowed. Callers see only False and must read SyncErrorLog, which
            ' holds the fixed message after a task failure but nothing after a lookup, open or
            ' column-read failure.
            oResult = False
        Finally
            ' This runs on both paths, so the lookup connection is released whether the loop
            ' finished or stopped early.
            conn.Close()
        End Try
        ' The value is True only if the loop finished and False on any failure.
        Return oResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_LANRONEX_IMPORT_STOCK, but it uses the LANRONEX_IMPORT_STOCK_FULL key and
    ''' task.
    ''' </summary>
    Public Function DoProcess_LANRONEX_IMPORT_STOCK_FULL() As Boolean
        Dim oResult As Boolean = False
        Dim dt As New DataTable
        Dim conn As New Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            Dim sSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlClient.SqlDataAdapter(sSQL, conn)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                With oCmd.SelectCommand.Parameters
                    ' Only the enum member differs from the stock import's lookup. The procedure,
                    ' timeout and expected columns are the same, so a full-import row needs the
                    ' same seven columns.
                    .AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.LANRONEX_IMPORT_STOCK_FULL.ToString)
                End With
                oCmd.Fill(dt)
            End Using

            For Each daRow As DataRow In dt.Rows
                Dim sAcIntegrationProjectMID As String = daRow.Item("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = daRow.Item("AcIntegrationTaskMID").ToString
                Dim sAcCompanyID As String = daRow.Item("AcCompanyID").ToString
                Dim sFileImportDirectory As String = daRow.Item("FileImportDirectory").ToString
                Dim sServiceUrl As String = daRow.Item("ServiceUrl").ToString
                Dim sServiceUsername As String = daRow.Item("ServiceUsername").ToString
                Dim sServicePassword As String = daRow.Item("ServicePassword").ToString

                Try
                    Dim oSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oSmartIntegrationTaskManager.AcCompanyID = sAcCompanyID
                    oSmartIntegrationTaskManager.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    oSmartIntegrationTaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    oSmartIntegrationTaskManager.lblProgress = Me.lblProgress
                    oSmartIntegrationTaskManager.pbarMaster = Me.pbarMaster
                    oSmartIntegrationTaskManager.mmProcessLog = Me.mmProcessLog
                    ' As in the stock import, this shared log is handed on and read back after the
                    ' task, so full-import entries join those of earlier rows.
                    oSmartIntegrationTaskManager.SyncErrorLog = Me.SyncErrorLog
                    oSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    oSmartIntegrationTaskManager.ImportPath = sFileImportDirectory
                    oSmartIntegrationTaskManager.ServiceUrl = sServiceUrl
                    oSmartIntegrationTaskManager.ServiceUsername = sServiceUsername
                    oSmartIntegrationTaskManager.ServicePassword = sServicePassword

                    ' This call is the only difference in the loop body from
                    ' DoProcess_LANRONEX_IMPORT_STOCK, and every property above is set the same
                    ' way before it.
                    oSmartIntegrationTaskManager.DoTask_LANRONEX_IMPORT_STOCK_FULL()

                    Me.SyncErrorLog = oSmartIntegrationTaskManager.SyncErrorLog

                    oSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    Dim sMsg As String = "Failed to import from Gross Synergy"
                    Me.SyncErrorLog.AppendLine(sMsg)
                    ' As in DoProcess_LANRONEX_IMPORT_STOCK, this rethrow skips the remaining rows
                    ' and the method returns False.
                    Throw New Exception(sMsg)
                End Try
            Next

            oResult = True
        Catch ex As Exception
            oResult = False
        Finally
            conn.Close()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_LANRONEX_IMPORT_STOCK, but it uses the
    ''' LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE key and task.
    ''' </summary>
    Public Function DoProcess_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE() As Boolean
        Dim oResult As Boolean = False
        Dim dt As New DataTable
        Dim conn As New Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            Dim sSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlClient.SqlDataAdapter(sSQL, conn)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                With oCmd.SelectCommand.Parameters
                    ' The stock-take key is looked up the same way; the stored rows must use this
                    ' exact enum name to be returned.
                    .AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.ToString)
                End With
                oCmd.Fill(dt)
            End Using

            For Each daRow As DataRow In dt.Rows
                Dim sAcIntegrationProjectMID As String = daRow.Item("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = daRow.Item("AcIntegrationTaskMID").ToString
                Dim sAcCompanyID As String = daRow.Item("AcCompanyID").ToString
                Dim sFileImportDirectory As String = daRow.Item("FileImportDirectory").ToString
                Dim sServiceUrl As String = daRow.Item("ServiceUrl").ToString
                Dim sServiceUsername As String = daRow.Item("ServiceUsername").ToString
                Dim sServicePassword As String = daRow.Item("ServicePassword").ToString

                Try
                    Dim oSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oSmartIntegrationTaskManager.AcCompanyID = sAcCompanyID
                    oSmartIntegrationTaskManager.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    oSmartIntegrationTaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    oSmartIntegrationTaskManager.lblProgress = Me.lblProgress
                    oSmartIntegrationTaskManager.pbarMaster = Me.pbarMaster
                    oSmartIntegrationTaskManager.mmProcessLog = Me.mmProcessLog
                    oSmartIntegrationTaskManager.SyncErrorLog = Me.SyncErrorLog
                    oSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    oSmartIntegrationTaskManager.ImportPath = sFileImportDirectory
                    oSmartIntegrationTaskManager.ServiceUrl = sServiceUrl
                    oSmartIntegrationTaskManager.ServiceUsername = sServiceUsername
                    oSmartIntegrationTaskManager.ServicePassword = sServicePassword

                    ' The stock-take task runs once per returned row, each time with a fresh
                    ' manager carrying that row's directory and service settings.
                    oSmartIntegrationTaskManager.DoTask_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE()

                    Me.SyncErrorLog = oSmartIntegrationTaskManager.SyncErrorLog

                    oSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    Dim sMsg As String = "Failed to import from Gross Synergy"
                    Me.SyncErrorLog.AppendLine(sMsg)
                    ' As in DoProcess_LANRONEX_IMPORT_STOCK, this rethrow skips the remaining rows
                    ' and the method returns False.
                    Throw New Exception(sMsg)
                End Try
            Next

            oResult = True
        Catch ex As Exception
            oResult = False
        Finally
            conn.Close()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Same flow as the import methods, but it runs DoTask_LANRONEX_EXPORT_POS_CASH_SALES for each
    ''' row. ImportPath is still filled from FileImportDirectory.
    ''' </summary>
    Public Function DoProcess_LANRONEX_EXPORT_POS_CASH_SALES() As Boolean
        Dim oResult As Boolean = False
        Dim dt As New DataTable
        Dim conn As New Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            Dim sSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlClient.SqlDataAdapter(sSQL, conn)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                With oCmd.SelectCommand.Parameters
                    ' The lookup key is the enum name LANRONEX_EXPORT_POS_SALES, not the CASH_SALES
                    ' name this method and its task use. Setup rows for this export must be stored
                    ' under that enum name or none are returned.
                    .AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.LANRONEX_EXPORT_POS_SALES.ToString)
                End With
                ' As in the import methods, all rows load before the first export task runs, and
                ' the connection stays open until Finally.
                oCmd.Fill(dt)
            End Using

            For Each daRow As DataRow In dt.Rows
                Dim sAcIntegrationProjectMID As String = daRow.Item("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = daRow.Item("AcIntegrationTaskMID").ToString
                Dim sAcCompanyID As String = daRow.Item("AcCompanyID").ToString
                Dim sFileImportDirectory As String = daRow.Item("FileImportDirectory").ToString
                Dim sServiceUrl As String = daRow.Item("ServiceUrl").ToString
                Dim sServiceUsername As String = daRow.Item("ServiceUsername").ToString
                Dim sServicePassword As String = daRow.Item("ServicePassword").ToString

                Try
                    Dim oSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oSmartIntegrationTaskManager.AcCompanyID = sAcCompanyID
                    oSmartIntegrationTaskManager.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    oSmartIntegrationTaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    oSmartIntegrationTaskManager.lblProgress = Me.lblProgress
                    oSmartIntegrationTaskManager.pbarMaster = Me.pbarMaster
                    oSmartIntegrationTaskManager.mmProcessLog = Me.mmProcessLog
                    oSmartIntegrationTaskManager.SyncErrorLog = Me.SyncErrorLog
                    oSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    ' The export task receives FileImportDirectory through ImportPath, so that
                    ' column serves export rows as well.
                    oSmartIntegrationTaskManager.ImportPath = sFileImportDirectory
                    oSmartIntegrationTaskManager.ServiceUrl = sServiceUrl
                    oSmartIntegrationTaskManager.ServiceUsername = sServiceUsername
                    oSmartIntegrationTaskManager.ServicePassword = sServicePassword

                    ' Each export task runs to completion before the next row's manager is built,
                    ' so rows never export in parallel.
                    oSmartIntegrationTaskManager.DoTask_LANRONEX_EXPORT_POS_CASH_SALES()

                    Me.SyncErrorLog = oSmartIntegrationTaskManager.SyncErrorLog

                    oSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    ' This message differs from the import methods' message, so the log tells an
                    ' export failure apart from an import failure.
                    Dim sMsg As String = "Failed to export to Gross Synergy"
                    Me.SyncErrorLog.AppendLine(sMsg)
                    ' As in the other functions, this stops the remaining rows and the function
                    ' returns False.
                    Throw New Exception(sMsg)
                End Try
            Next

            oResult = True
        Catch ex As Exception
            oResult = False
        Finally
            conn.Close()
        End Try
        Return oResult
    End Function
    ''' <summary>
    ''' Same flow as DoProcess_LANRONEX_EXPORT_POS_CASH_SALES, but it runs the confirm task for each
    ''' row.
    ''' </summary>
    Public Function DoProcess_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM() As Boolean
        Dim oResult As Boolean = False
        Dim dt As New DataTable
        Dim conn As New Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            Dim sSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlClient.SqlDataAdapter(sSQL, conn)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                With oCmd.SelectCommand.Parameters
                    ' The key here is LANRONEX_EXPORT_POS_SALES_CONFIRM, which also drops the CASH
                    ' part of the method name. Stored setup rows must use this enum name.
                    .AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.LANRONEX_EXPORT_POS_SALES_CONFIRM.ToString)
                End With
                ' The confirm rows are loaded separately from the export rows, so a key can have
                ' export rows but no confirm rows; in that case this function returns True without
                ' running any task.
                oCmd.Fill(dt)
            End Using

            For Each daRow As DataRow In dt.Rows
                Dim sAcIntegrationProjectMID As String = daRow.Item("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = daRow.Item("AcIntegrationTaskMID").ToString
                Dim sAcCompanyID As String = daRow.Item("AcCompanyID").ToString
                Dim sFileImportDirectory As String = daRow.Item("FileImportDirectory").ToString
                Dim sServiceUrl As String = daRow.Item("ServiceUrl").ToString
                Dim sServiceUsername As String = daRow.Item("ServiceUsername").ToString
                Dim sServicePassword As String = daRow.Item("ServicePassword").ToString

                Try
                    Dim oSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oSmartIntegrationTaskManager.AcCompanyID = sAcCompanyID
                    oSmartIntegrationTaskManager.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    oSmartIntegrationTaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    oSmartIntegrationTaskManager.lblProgress = Me.lblProgress
                    oSmartIntegrationTaskManager.pbarMaster = Me.pbarMaster
                    oSmartIntegrationTaskManager.mmProcessLog = Me.mmProcessLog
                    oSmartIntegrationTaskManager.SyncErrorLog = Me.SyncErrorLog
                    oSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    oSmartIntegrationTaskManager.ImportPath = sFileImportDirectory
                    oSmartIntegrationTaskManager.ServiceUrl = sServiceUrl
                    oSmartIntegrationTaskManager.ServiceUsername = sServiceUsername
                    oSmartIntegrationTaskManager.ServicePassword = sServicePassword

                    ' The confirm task runs once per row under the CONFIRM key. This function does
                    ' not call the export itself, so the caller decides whether an export runs
                    ' first.
                    oSmartIntegrationTaskManager.DoTask_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM()

                    Me.SyncErrorLog = oSmartIntegrationTaskManager.SyncErrorLog

                    oSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    Dim sMsg As String = "Failed to export to Gross Synergy"
                    Me.SyncErrorLog.AppendLine(sMsg)
                    ' A failed confirm writes the same export message as a failed export, so the
                    ' log line alone does not show which of the two stopped.
                    Throw New Exception(sMsg)
                End Try
            Next

            oResult = True
        Catch ex As Exception
            oResult = False
        Finally
            conn.Close()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Runs DoTask_CA_IMPORT_CUS_INVOICE once for each active setup row under the
    ''' CA_IMPORT_CUS_INVOICE key, using the same lookup, loop and stop-on-first-failure rule as
    ''' DoProcess_LANRONEX_IMPORT_STOCK. It also reads five file-format columns from each row and
    ''' sets them on the task manager before the call.
    ''' </summary>
    Public Function DoProcess_CA_IMPORT_CUS_INVOICE() As Boolean
        Dim oResult As Boolean = False
        Dim dt As New DataTable
        Dim conn As New Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            Dim sSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlClient.SqlDataAdapter(sSQL, conn)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                With oCmd.SelectCommand.Parameters
                    ' Rows for this key must also carry the TaskMethod, TaskType,
                    ' FileFormatFileName, FileFormatType and CSVDelimiter columns, which the loop
                    ' below reads.
                    .AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.CA_IMPORT_CUS_INVOICE.ToString)
                End With
                oCmd.Fill(dt)
            End Using

            For Each daRow As DataRow In dt.Rows
                Dim sAcIntegrationProjectMID As String = daRow.Item("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = daRow.Item("AcIntegrationTaskMID").ToString
                Dim sAcCompanyID As String = daRow.Item("AcCompanyID").ToString
                Dim sFileImportDirectory As String = daRow.Item("FileImportDirectory").ToString
                Dim sServiceUrl As String = daRow.Item("ServiceUrl").ToString
                Dim sServiceUsername As String = daRow.Item("ServiceUsername").ToString
                Dim sServicePassword As String = daRow.Item("ServicePassword").ToString

                ' The five extra reads are also outside the inner Try: a result without one of
                ' these columns throws to the outer Catch and returns False with no log entry.
                Dim sTaskMethod As String = daRow.Item("TaskMethod").ToString
                Dim sTaskType As String = daRow.Item("TaskType").ToString
                Dim sFileFormatFileName As String = daRow.Item("FileFormatFileName").ToString
                Dim sFileFormatType As String = daRow.Item("FileFormatType").ToString
                ' CSVDelimiter is kept as a string exactly as stored; a NULL column gives an empty
                ' string here.
                Dim sCSVDelimiter As String = daRow.Item("CSVDelimiter").ToString

                Try
                    Dim oSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oSmartIntegrationTaskManager.AcCompanyID = sAcCompanyID
                    oSmartIntegrationTaskManager.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    oSmartIntegrationTaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    oSmartIntegrationTaskManager.lblProgress = Me.lblProgress
                    oSmartIntegrationTaskManager.pbarMaster = Me.pbarMaster
                    oSmartIntegrationTaskManager.mmProcessLog = Me.mmProcessLog
                    oSmartIntegrationTaskManager.SyncErrorLog = Me.SyncErrorLog
                    oSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    oSmartIntegrationTaskManager.ImportPath = sFileImportDirectory
                    oSmartIntegrationTaskManager.ServiceUrl = sServiceUrl
                    oSmartIntegrationTaskManager.ServiceUsername = sServiceUsername
                    oSmartIntegrationTaskManager.ServicePassword = sServicePassword
                    ' The five file-format values are set before the DoTask call, so they are in
                    ' place for this row's task; values from an earlier row never reach it,
                    ' because each row gets a new manager.
                    oSmartIntegrationTaskManager.TaskMethod = sTaskMethod
                    oSmartIntegrationTaskManager.TaskType = sTaskType
                    oSmartIntegrationTaskManager.FileFormatFileName = sFileFormatFileName
                    oSmartIntegrationTaskManager.FileFormatType = sFileFormatType
                    oSmartIntegrationTaskManager.CSVDelimiter = sCSVDelimiter

                    oSmartIntegrationTaskManager.DoTask_CA_IMPORT_CUS_INVOICE()

                    Me.SyncErrorLog = oSmartIntegrationTaskManager.SyncErrorLog

                    oSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    ' Each file-import function has its own fixed text, so the log line shows
                    ' which task key failed.
                    Dim sMsg As String = "Failed to import from TortaVex Customer Invoice Excel files"
                    Me.SyncErrorLog.AppendLine(sMsg)
                    ' Throwing ends the loop, so one bad row keeps the later invoice rows from
                    ' running until the next call.
                    Throw New Exception(sMsg)
                End Try
            Next

            oResult = True
        Catch ex As Exception
            oResult = False
        Finally
            conn.Close()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_CA_IMPORT_CUS_INVOICE, including the five file-format columns, but it
    ''' uses the CA_IMPORT_CUS_REFUND_NOTE key and task.
    ''' </summary>
    Public Function DoProcess_CA_IMPORT_CUS_REFUND_NOTE() As Boolean
        Dim oResult As Boolean = False
        Dim dt As New DataTable
        Dim conn As New Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            Dim sSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlClient.SqlDataAdapter(sSQL, conn)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                With oCmd.SelectCommand.Parameters
                    ' Refund-note rows are found by their own enum name, separate from the invoice
                    ' rows, so each key has its own rows and settings.
                    .AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.CA_IMPORT_CUS_REFUND_NOTE.ToString)
                End With
                oCmd.Fill(dt)
            End Using

            For Each daRow As DataRow In dt.Rows
                Dim sAcIntegrationProjectMID As String = daRow.Item("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = daRow.Item("AcIntegrationTaskMID").ToString
                Dim sAcCompanyID As String = daRow.Item("AcCompanyID").ToString
                Dim sFileImportDirectory As String = daRow.Item("FileImportDirectory").ToString
                Dim sServiceUrl As String = daRow.Item("ServiceUrl").ToString
                Dim sServiceUsername As String = daRow.Item("ServiceUsername").ToString
                Dim sServicePassword As String = daRow.Item("ServicePassword").ToString

                Dim sTaskMethod As String = daRow.Item("TaskMethod").ToString
                Dim sTaskType As String = daRow.Item("TaskType").ToString
                Dim sFileFormatFileName As String = daRow.Item("FileFormatFileName").ToString
                Dim sFileFormatType As String = daRow.Item("FileFormatType").ToString
                Dim sCSVDelimiter As String = daRow.Item("CSVDelimiter").ToString

                Try
                    Dim oSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oSmartIntegrationTaskManager.AcCompanyID = sAcCompanyID
                    oSmartIntegrationTaskManager.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    oSmartIntegrationTaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    oSmartIntegrationTaskManager.lblProgress = Me.lblProgress
                    oSmartIntegrationTaskManager.pbarMaster = Me.pbarMaster
                    oSmartIntegrationTaskManager.mmProcessLog = Me.mmProcessLog
                    oSmartIntegrationTaskManager.SyncErrorLog = Me.SyncErrorLog
                    oSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    oSmartIntegrationTaskManager.ImportPath = sFileImportDirectory
                    oSmartIntegrationTaskManager.ServiceUrl = sServiceUrl
                    oSmartIntegrationTaskManager.ServiceUsername = sServiceUsername
                    oSmartIntegrationTaskManager.ServicePassword = sServicePassword
                    oSmartIntegrationTaskManager.TaskMethod = sTaskMethod
                    oSmartIntegrationTaskManager.TaskType = sTaskType
                    oSmartIntegrationTaskManager.FileFormatFileName = sFileFormatFileName
                    oSmartIntegrationTaskManager.FileFormatType = sFileFormatType
                    oSmartIntegrationTaskManager.CSVDelimiter = sCSVDelimiter

                    ' The refund-note task gets the same set of properties as the invoice task,
                    ' taken from its own row.
                    oSmartIntegrationTaskManager.DoTask_CA_IMPORT_CUS_REFUND_NOTE()

                    Me.SyncErrorLog = oSmartIntegrationTaskManager.SyncErrorLog

                    oSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    ' This refund-note message lets the log tell this failure apart from an
                    ' invoice failure.
                    Dim sMsg As String = "Failed to import from TortaVex Customer Refund Note Excel files"
                    Me.SyncErrorLog.AppendLine(sMsg)
                    Throw New Exception(sMsg)
                End Try
            Next

            oResult = True
        Catch ex As Exception
            oResult = False
        Finally
            conn.Close()
        End Try
        Return oResult
    End Function


    ''' <summary>
    ''' Same flow as DoProcess_CA_IMPORT_CUS_INVOICE, but it uses the DALLETOR_IMPORT_LOCATION key
    ''' and task.
    ''' </summary>
    Public Function DoProcess_DALLETOR_IMPORT_LOCATION() As Boolean
        Dim oResult As Boolean = False
        Dim dt As New DataTable
        Dim conn As New Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            Dim sSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlClient.SqlDataAdapter(sSQL, conn)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                With oCmd.SelectCommand.Parameters
                    .AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.DALLETOR_IMPORT_LOCATION.ToString)
                End With
                oCmd.Fill(dt)
            End Using

            For Each daRow As DataRow In dt.Rows
                Dim sAcIntegrationProjectMID As String = daRow.Item("AcIntegrationProjectMID").ToString
                Dim sAcIntegrationTaskMID As String = daRow.Item("AcIntegrationTaskMID").ToString
                Dim sAcCompanyID As String = daRow.Item("AcCompanyID").ToString
                Dim sFileImportDirectory As String = daRow.Item("FileImportDirectory").ToString
                Dim sServiceUrl As String = daRow.Item("ServiceUrl").ToString
                Dim sServiceUsername As String = daRow.Item("ServiceUsername").ToString
                Dim sServicePassword As String = daRow.Item("ServicePassword").ToString

                Dim sTaskMethod As String = daRow.Item("TaskMethod").ToString
                Dim sTaskType As String = daRow.Item("TaskType").ToString
                Dim sFileFormatFileName As String = daRow.Item("FileFormatFileName").ToString
                Dim sFileFormatType As String = daRow.Item("FileFormatType").ToString
                Dim sCSVDelimiter As String = daRow.Item("CSVDelimiter").ToString

                Try
                    Dim oSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oSmartIntegrationTaskManager.AcCompanyID = sAcCompanyID
                    oSmartIntegrationTaskManager.AcIntegrationProjectMID = sAcIntegrationProjectMID
                    oSmartIntegrationTaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    oSmartIntegrationTaskManager.lblProgress = Me.lblProgress
                    oSmartIntegrationTaskManager.pbarMaster = Me.pbarMaster
                    oSmartIntegrationTaskManager.mmProcessLog = Me.mmProcessLog
                    oSmartIntegrationTaskManager.SyncErrorLog = Me.SyncErrorLog
                    oSmartIntegrationTaskManager.SyncBy = "PROCESS MANAGER"
                    oSmartIntegrationTaskManager.ImportPath = sFileImportDirectory
                    oSmartIntegrationTaskManager.ServiceUrl = sServiceUrl
                    oSmartIntegrationTaskManager.ServiceUsername = sServiceUsername
                    oSmartIntegrationTaskManager.ServicePassword = sServicePassword
                    oSmartIntegrationTaskManager.TaskMethod = sTaskMethod
                    oSmartIntegrationTaskManager.TaskType = sTaskType
                    oSmartIntegrationTaskManager.FileFormatFileName = sFileFormatFileName
                    oSmartIntegrationTaskManager.FileFormatType = sFileFormatType
                    oSmartIntegrationTaskManager.CSVDelimiter = sCSVDelimiter

                    ' The location task receives the file-format settings from its own row, just
                    ' as the invoice and refund-note tasks do.
                    oSmartIntegrationTaskManager.DoTask_DALLETOR_IMPORT_LOCATION()

                    Me.SyncErrorLog = oSmartIntegrationTaskManager.SyncErrorLog

                    oSmartIntegrationTaskManager = Nothing
                Catch ex As Exception
                    ' This failure message is specific to the location import, so the log shows
                    ' which function stopped.
                    Dim sMsg As String = "Failed to import from DALLETOR Bookstore Location Excel files"
                    Me.SyncErrorLog.AppendLine(sMsg)
                    Throw New Exception(sMsg)
                End Try
            Next

            ' As in every function here, True means each returned row's task came back without
            ' throwing, and an empty result also counts.
            oResult = True
        Catch ex As Exception
            oResult = False
        Finally
            conn.Close()
        End Try
        ' The result follows the same rule as the other DoProcess functions, so a caller can treat
        ' all of them alike.
        Return oResult
    End Function

End Class

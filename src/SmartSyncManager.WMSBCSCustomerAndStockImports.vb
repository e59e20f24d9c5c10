' Runs scheduled WMS BCS transfers. Each public function asks the stored procedure
' pfGetWMSBCSProjectTaskAsForActiveAutoTask for the project rows configured for one task code,
' then runs a fresh WMSBCSTaskManager through that task once per row. Each manager receives the
' row's company and project IDs and its export and import directories. It also gets the caller's
' trigger method, progress label, progress bar and error log, with SyncBy fixed to "PROCESS
' MANAGER", and the import functions add the WMS company code and its flag. Rows run in the order
' the procedure returns them, and the first failing row stops the run. Any failure is appended to
' SyncErrorLog and reported as False, and the lookup connection is closed on every exit path.
Imports System.Data.SqlClient

Partial Public Class SmartSyncManager


    ''' <summary>
    ''' This log is shared across all task runs: the caller supplies it, each task manager receives
    ''' it, and failures are appended to it. It must not be Nothing when a run fails.
    ''' </summary>

#Region "WMS BCS"

    ''' <summary>
    ''' Returns True only when the lookup and every row's DoTask_EXP_CUSTOMER_INVOICE call finish
    ''' without throwing; anything a task manager writes to the log without throwing still leaves
    ''' True. It is the only function here that reads neither IsImportFileByWMSCompanyCode nor
    ''' WMSCompanyCode, so its result set needs only the project, task, company and directory
    ''' columns.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_CUSTOMER_INVOICE() As Boolean
        Dim f_DoProcess As Boolean = False
        Dim FDataTable As New DataTable
        ' This connection serves only the row lookup; each task manager below is built from
        ' FAcDBConnection and is not handed this open connection.
        Dim FSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' Opening first keeps the connection open across Fill, which then leaves it open; the
            ' Finally closes it, including when Open itself failed.
            FSQLConnection.Open()

            Dim tSQlString As String
            tSQlString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using FSQLDataAdapter As New SqlDataAdapter(tSQlString, FSQLConnection)
                FSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout is in seconds, so the lookup may run up to ten minutes; expiry
                ' raises a SqlException that the outer Catch logs before any row runs.
                FSQLDataAdapter.SelectCommand.CommandTimeout = 600
                ' The value is the enum member's name as text, here WMSBCS_EXP_CUSTOMER_INVOICE,
                ' so renaming the enum member changes which rows the procedure is asked for.
                FSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_CUSTOMER_INVOICE.ToString)
                FSQLDataAdapter.Fill(FDataTable)
            End Using

            ' If the procedure returns no rows the loop body never runs and the method still
            ' returns True, so a task code with no active configuration is not reported.
            For Each RowItem As DataRow In FDataTable.Rows
                ' ToString turns a database NULL into an empty string, so a missing directory or
                ' company ID reaches the task manager as "" rather than Nothing. A column absent
                ' from the result throws here, outside the per-row Try, and the outer Catch appends
                ' it to SyncErrorLog.
                Dim AcWMSBCSProjectMID As String = RowItem("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = RowItem("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = RowItem("AcCompanyID").ToString
                Dim ExportPath As String = RowItem("FileExportDirectory").ToString
                Dim ImportPath As String = RowItem("FileImportDirectory").ToString

                Try
                    ' A new manager per row keeps one project's company, paths and settings from
                    ' carrying into the next row.
                    Dim f_TaskManager As New WMSBCSTaskManager(FAcDBConnection)
                    f_TaskManager.AcCompanyID = AcCompanyID
                    f_TaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    ' The trigger method and the progress label and bar are the caller's own
                    ' objects, shared by every row's task rather than created per row.
                    f_TaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    f_TaskManager.lblProgress = Me.lblProgress
                    f_TaskManager.pbarMaster = Me.pbarMaster

                    ' Do Process
                    '-----------------

                    f_TaskManager.SyncErrorLog = Me.SyncErrorLog
                    ' Every function in this file sets this same fixed SyncBy text, whatever the
                    ' row.
                    f_TaskManager.SyncBy = "PROCESS MANAGER"
                    f_TaskManager.ExportPath = ExportPath
                    f_TaskManager.ImportPath = ImportPath
                    ' Runs synchronously; an exception from it skips the log copy-back below and
                    ' lands in the Catch, which ends the loop.
                    f_TaskManager.DoTask_EXP_CUSTOMER_INVOICE()

                    ' Takes back whatever log object the manager holds: if it only appended to the
                    ' one it was given, Me.SyncErrorLog is unchanged, and if it swapped in
                    ' another, that one becomes the shared log.
                    Me.SyncErrorLog = f_TaskManager.SyncErrorLog

                    ' Clearing the variable only drops this reference; the next row builds its own
                    ' manager.
                    f_TaskManager = Nothing
                Catch ex As Exception
                    ' The new exception carries a generic message and the original exception's
                    ' message. Throwing leaves the For Each, so rows after the failing one are not
                    ' processed in this call. The outer Catch then logs the failure and turns it
                    ' into a False return.
                    Dim f_Msg As String = "Failed to export to WMS."
                    ' Example: an inner message "Access denied" becomes "Failed to export to WMS.:
                    ' Access denied"; the original stays available as InnerException, though the
                    ' outer Catch logs only the message.
                    Throw New Exception(f_Msg & ": " & ex.Message, ex)
                End Try

            Next

            ' Reached only when every row's task returned normally.
            f_DoProcess = True
        Catch ex As Exception
            ' Every failure ends here, its message is appended to SyncErrorLog and it is reported
            ' as False. This covers a failed Open, a lookup that exceeds its timeout, a column
            ' missing from the result, and a rethrown row error. Work already done by earlier rows
            ' is not undone by this method.
            Me.SyncErrorLog.AppendLine(ex.Message)
            f_DoProcess = False
        Finally
            FSQLConnection.Close()
        End Try

        Return f_DoProcess
    End Function

    ''' <summary>
    ''' Follows the export flow for the task code WMSBCS_IMP_CUSTOMER_CREDIT_NOTE, but each row also
    ''' hands IsImportFileByWMSCompanyCode and WMSCompanyCode to the task manager before
    ''' DoTask_IMP_CUSTOMER_CREDIT_NOTE runs.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_CUSTOMER_CREDIT_NOTE() As Boolean
        Dim f_DoProcess As Boolean = False
        Dim FDataTable As New DataTable
        ' Used only for the lookup; it is not passed to any task manager.
        Dim FSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            FSQLConnection.Open()

            Dim tSQlString As String
            tSQlString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using FSQLDataAdapter As New SqlDataAdapter(tSQlString, FSQLConnection)
                FSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                FSQLDataAdapter.SelectCommand.CommandTimeout = 600
                ' Sending the enum name as text restricts the result to rows configured for the
                ' credit note task code.
                FSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_CUSTOMER_CREDIT_NOTE.ToString)
                FSQLDataAdapter.Fill(FDataTable)
            End Using

            ' Rows run strictly one after another in result order; nothing here sorts or
            ' deduplicates them, so a project returned twice is processed twice.
            For Each RowItem As DataRow In FDataTable.Rows
                Dim AcWMSBCSProjectMID As String = RowItem("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = RowItem("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = RowItem("AcCompanyID").ToString
                Dim ExportPath As String = RowItem("FileExportDirectory").ToString
                Dim ImportPath As String = RowItem("FileImportDirectory").ToString
                ' This and the next column must be present for this task code: a missing one
                ' throws here, outside the per-row Try, so the log gets the bare message without
                ' the "Failed to import from WMS" prefix. The flag stays a string: a bit value
                ' reads as "True" or "False" and NULL as an empty string.
                Dim IsImportFileByWMSCompanyCode As String = RowItem("IsImportFileByWMSCompanyCode").ToString
                Dim WMSCompanyCode As String = RowItem("WMSCompanyCode").ToString

                Try
                    ' Built fresh for each row from FAcDBConnection, so no state from an earlier
                    ' row's import carries over through the manager.
                    Dim f_TaskManager As New WMSBCSTaskManager(FAcDBConnection)
                    f_TaskManager.AcCompanyID = AcCompanyID
                    f_TaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    f_TaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    f_TaskManager.lblProgress = Me.lblProgress
                    f_TaskManager.pbarMaster = Me.pbarMaster

                    ' Do Process
                    '-----------------

                    f_TaskManager.SyncErrorLog = Me.SyncErrorLog
                    f_TaskManager.SyncBy = "PROCESS MANAGER"
                    f_TaskManager.ExportPath = ExportPath
                    f_TaskManager.ImportPath = ImportPath
                    ' The flag and code are set before the task call, so the task sees all of a
                    ' row's settings when it starts.
                    f_TaskManager.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
                    f_TaskManager.WMSCompanyCode = WMSCompanyCode
                    ' A throw from the import abandons this row and every row after it.
                    f_TaskManager.DoTask_IMP_CUSTOMER_CREDIT_NOTE()

                    ' Copied back only after a task that returned normally; on a throw this step
                    ' is skipped.
                    Me.SyncErrorLog = f_TaskManager.SyncErrorLog

                    f_TaskManager = Nothing
                Catch ex As Exception
                    Dim f_Msg As String = "Failed to import from WMS"
                    ' Example: an inner message "File not found" is logged as "Failed to import
                    ' from WMS: File not found".
                    Throw New Exception(f_Msg & ": " & ex.Message, ex)
                End Try
            Next

            f_DoProcess = True
        Catch ex As Exception
            ' Whatever failed, only the message text is logged; the stack trace and inner
            ' exception are not written.
            Me.SyncErrorLog.AppendLine(ex.Message)
            f_DoProcess = False
        Finally
            ' Runs on both the success and failure paths, so no call leaves this lookup connection
            ' open.
            FSQLConnection.Close()
        End Try

        Return f_DoProcess
    End Function

    ''' <summary>
    ''' Runs DoTask_IMP_CUSTOMER_DO_INTERCO once per row returned for
    ''' WMSBCS_IMP_CUSTOMER_DO_INTERCO, passing the same per-row settings as the credit note import.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_CUSTOMER_DO_INTERCO() As Boolean
        Dim f_DoProcess As Boolean = False
        Dim FDataTable As New DataTable
        Dim FSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' An Open failure goes straight to the outer Catch: the message is logged, False is
            ' returned and no task manager is created.
            FSQLConnection.Open()

            Dim tSQlString As String
            tSQlString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using FSQLDataAdapter As New SqlDataAdapter(tSQlString, FSQLConnection)
                FSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                FSQLDataAdapter.SelectCommand.CommandTimeout = 600
                FSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_CUSTOMER_DO_INTERCO.ToString)
                FSQLDataAdapter.Fill(FDataTable)
            End Using

            ' Example with three rows: if the second row's import throws, the first row's import
            ' has already run and stays done, the third is never attempted, and the method returns
            ' False.
            For Each RowItem As DataRow In FDataTable.Rows
                Dim AcWMSBCSProjectMID As String = RowItem("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = RowItem("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = RowItem("AcCompanyID").ToString
                Dim ExportPath As String = RowItem("FileExportDirectory").ToString
                Dim ImportPath As String = RowItem("FileImportDirectory").ToString
                Dim IsImportFileByWMSCompanyCode As String = RowItem("IsImportFileByWMSCompanyCode").ToString
                ' A NULL company code reaches the task manager as an empty string, never Nothing.
                Dim WMSCompanyCode As String = RowItem("WMSCompanyCode").ToString

                Try
                    ' The manager gets FAcDBConnection, not the open lookup connection, which goes
                    ' unused until the Finally closes it.
                    Dim f_TaskManager As New WMSBCSTaskManager(FAcDBConnection)
                    f_TaskManager.AcCompanyID = AcCompanyID
                    f_TaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    f_TaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    f_TaskManager.lblProgress = Me.lblProgress
                    f_TaskManager.pbarMaster = Me.pbarMaster

                    ' Do Process
                    '-----------------

                    f_TaskManager.SyncErrorLog = Me.SyncErrorLog
                    f_TaskManager.SyncBy = "PROCESS MANAGER"
                    f_TaskManager.ExportPath = ExportPath
                    f_TaskManager.ImportPath = ImportPath
                    f_TaskManager.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
                    f_TaskManager.WMSCompanyCode = WMSCompanyCode
                    ' A failure here is rethrown with the import prefix and stops this task code
                    ' only; the other DoProcess functions are independent calls.
                    f_TaskManager.DoTask_IMP_CUSTOMER_DO_INTERCO()

                    ' If the manager replaced its log object during the task, this is how the
                    ' replacement reaches the caller.
                    Me.SyncErrorLog = f_TaskManager.SyncErrorLog

                    f_TaskManager = Nothing
                Catch ex As Exception
                    Dim f_Msg As String = "Failed to import from WMS"
                    Throw New Exception(f_Msg & ": " & ex.Message, ex)
                End Try
            Next

            ' True means no exception escaped; it says nothing about whether the log gained
            ' entries.
            f_DoProcess = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            f_DoProcess = False
        Finally
            FSQLConnection.Close()
        End Try

        Return f_DoProcess
    End Function

    ''' <summary>
    ''' Same lookup-and-loop flow for WMSBCS_IMP_CUSTOMER_DO_INV, calling DoTask_IMP_CUSTOMER_DO_INV
    ''' for each returned row.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_CUSTOMER_DO_INV() As Boolean
        Dim f_DoProcess As Boolean = False
        Dim FDataTable As New DataTable
        Dim FSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            FSQLConnection.Open()

            Dim tSQlString As String
            tSQlString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using FSQLDataAdapter As New SqlDataAdapter(tSQlString, FSQLConnection)
                ' The stored procedure command type makes the string a procedure name rather than
                ' SQL text; the single parameter is the task code.
                FSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                FSQLDataAdapter.SelectCommand.CommandTimeout = 600
                FSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_CUSTOMER_DO_INV.ToString)
                ' Fill reads the whole result into FDataTable before any task runs, so the set of
                ' rows for this call is fixed even if a task changes the underlying data.
                FSQLDataAdapter.Fill(FDataTable)
            End Using

            For Each RowItem As DataRow In FDataTable.Rows
                Dim AcWMSBCSProjectMID As String = RowItem("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = RowItem("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = RowItem("AcCompanyID").ToString
                Dim ExportPath As String = RowItem("FileExportDirectory").ToString
                Dim ImportPath As String = RowItem("FileImportDirectory").ToString
                ' Read before the per-row Try, so a result without this column ends the method
                ' with False before the row's manager is created.
                Dim IsImportFileByWMSCompanyCode As String = RowItem("IsImportFileByWMSCompanyCode").ToString
                Dim WMSCompanyCode As String = RowItem("WMSCompanyCode").ToString

                Try
                    ' Each iteration builds and then drops its own manager; only the log reference
                    ' survives to the next row.
                    Dim f_TaskManager As New WMSBCSTaskManager(FAcDBConnection)
                    f_TaskManager.AcCompanyID = AcCompanyID
                    f_TaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    f_TaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    f_TaskManager.lblProgress = Me.lblProgress
                    f_TaskManager.pbarMaster = Me.pbarMaster

                    ' Do Process
                    '-----------------

                    f_TaskManager.SyncErrorLog = Me.SyncErrorLog
                    f_TaskManager.SyncBy = "PROCESS MANAGER"
                    f_TaskManager.ExportPath = ExportPath
                    f_TaskManager.ImportPath = ImportPath
                    f_TaskManager.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
                    f_TaskManager.WMSCompanyCode = WMSCompanyCode
                    f_TaskManager.DoTask_IMP_CUSTOMER_DO_INV()

                    Me.SyncErrorLog = f_TaskManager.SyncErrorLog

                    f_TaskManager = Nothing
                Catch ex As Exception
                    Dim f_Msg As String = "Failed to import from WMS"
                    ' The rethrow ends the loop, and because the wrapped message reaches the outer
                    ' Catch, the logged text starts with "Failed to import from WMS: ".
                    Throw New Exception(f_Msg & ": " & ex.Message, ex)
                End Try
            Next

            f_DoProcess = True
        Catch ex As Exception
            ' At most one line is appended per call, since the loop stops at the first failure.
            Me.SyncErrorLog.AppendLine(ex.Message)
            f_DoProcess = False
        Finally
            FSQLConnection.Close()
        End Try

        Return f_DoProcess
    End Function

    ''' <summary>
    ''' Runs DoTask_IMP_STOCK_ADJUSTMENT for each row configured under WMSBCS_IMP_STOCK_ADJUSTMENT,
    ''' with the same settings and failure handling as the other imports.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_ADJUSTMENT() As Boolean
        Dim f_DoProcess As Boolean = False
        Dim FDataTable As New DataTable
        ' Uses the connection string that FAcDBConnection exposes, but is a separate object used
        ' only for the lookup.
        Dim FSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            FSQLConnection.Open()

            Dim tSQlString As String
            tSQlString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using FSQLDataAdapter As New SqlDataAdapter(tSQlString, FSQLConnection)
                FSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' This limit applies to the lookup command only, not to the task calls inside the
                ' loop.
                FSQLDataAdapter.SelectCommand.CommandTimeout = 600
                FSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_STOCK_ADJUSTMENT.ToString)
                FSQLDataAdapter.Fill(FDataTable)
            End Using

            ' Zero rows means no adjustment task runs and the method returns True.
            For Each RowItem As DataRow In FDataTable.Rows
                Dim AcWMSBCSProjectMID As String = RowItem("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = RowItem("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = RowItem("AcCompanyID").ToString
                Dim ExportPath As String = RowItem("FileExportDirectory").ToString
                Dim ImportPath As String = RowItem("FileImportDirectory").ToString
                Dim IsImportFileByWMSCompanyCode As String = RowItem("IsImportFileByWMSCompanyCode").ToString
                Dim WMSCompanyCode As String = RowItem("WMSCompanyCode").ToString

                Try
                    Dim f_TaskManager As New WMSBCSTaskManager(FAcDBConnection)
                    f_TaskManager.AcCompanyID = AcCompanyID
                    f_TaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    f_TaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    f_TaskManager.lblProgress = Me.lblProgress
                    f_TaskManager.pbarMaster = Me.pbarMaster

                    ' Do Process
                    '-----------------

                    f_TaskManager.SyncErrorLog = Me.SyncErrorLog
                    f_TaskManager.SyncBy = "PROCESS MANAGER"
                    f_TaskManager.ExportPath = ExportPath
                    f_TaskManager.ImportPath = ImportPath
                    f_TaskManager.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
                    f_TaskManager.WMSCompanyCode = WMSCompanyCode
                    ' When this throws, adjustment rows already processed in this call are not
                    ' rolled back by this method.
                    f_TaskManager.DoTask_IMP_STOCK_ADJUSTMENT()

                    ' Skipped on a throw, so in that case a log object the manager replaced
                    ' mid-task does not reach the caller.
                    Me.SyncErrorLog = f_TaskManager.SyncErrorLog

                    f_TaskManager = Nothing
                Catch ex As Exception
                    Dim f_Msg As String = "Failed to import from WMS"
                    Throw New Exception(f_Msg & ": " & ex.Message, ex)
                End Try
            Next

            f_DoProcess = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            f_DoProcess = False
        Finally
            FSQLConnection.Close()
        End Try

        Return f_DoProcess
    End Function

    ''' <summary>
    ''' Same flow for WMSBCS_IMP_STOCK_TAKE, calling DoTask_IMP_STOCK_TAKE once per returned row.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_TAKE() As Boolean
        Dim f_DoProcess As Boolean = False
        Dim FDataTable As New DataTable
        Dim FSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            FSQLConnection.Open()

            Dim tSQlString As String
            tSQlString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using FSQLDataAdapter As New SqlDataAdapter(tSQlString, FSQLConnection)
                FSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                FSQLDataAdapter.SelectCommand.CommandTimeout = 600
                ' Only the task code differs from the neighbouring imports; the procedure name,
                ' timeout and row handling are the same.
                FSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TAKE.ToString)
                FSQLDataAdapter.Fill(FDataTable)
            End Using

            For Each RowItem As DataRow In FDataTable.Rows
                Dim AcWMSBCSProjectMID As String = RowItem("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = RowItem("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = RowItem("AcCompanyID").ToString
                Dim ExportPath As String = RowItem("FileExportDirectory").ToString
                Dim ImportPath As String = RowItem("FileImportDirectory").ToString
                ' Both values are passed on as read, with no trimming or parsing here.
                Dim IsImportFileByWMSCompanyCode As String = RowItem("IsImportFileByWMSCompanyCode").ToString
                Dim WMSCompanyCode As String = RowItem("WMSCompanyCode").ToString

                Try
                    Dim f_TaskManager As New WMSBCSTaskManager(FAcDBConnection)
                    f_TaskManager.AcCompanyID = AcCompanyID
                    f_TaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    f_TaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    f_TaskManager.lblProgress = Me.lblProgress
                    f_TaskManager.pbarMaster = Me.pbarMaster

                    ' Do Process
                    '-----------------

                    f_TaskManager.SyncErrorLog = Me.SyncErrorLog
                    f_TaskManager.SyncBy = "PROCESS MANAGER"
                    f_TaskManager.ExportPath = ExportPath
                    f_TaskManager.ImportPath = ImportPath
                    f_TaskManager.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
                    f_TaskManager.WMSCompanyCode = WMSCompanyCode
                    ' The task receives the row's directories as given; a NULL directory column
                    ' arrives as an empty string.
                    f_TaskManager.DoTask_IMP_STOCK_TAKE()

                    Me.SyncErrorLog = f_TaskManager.SyncErrorLog

                    f_TaskManager = Nothing
                Catch ex As Exception
                    Dim f_Msg As String = "Failed to import from WMS"
                    Throw New Exception(f_Msg & ": " & ex.Message, ex)
                End Try
            Next

            ' Set only after the loop has completed for every row.
            f_DoProcess = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            f_DoProcess = False
        Finally
            FSQLConnection.Close()
        End Try

        Return f_DoProcess
    End Function

    ''' <summary>
    ''' Runs DoTask_IMP_STOCK_TRANSFER_IBTC for each row returned under
    ''' WMSBCS_IMP_STOCK_TRANSFER_IBTC.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_TRANSFER_IBTC() As Boolean
        Dim f_DoProcess As Boolean = False
        Dim FDataTable As New DataTable
        Dim FSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            FSQLConnection.Open()

            Dim tSQlString As String
            tSQlString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using FSQLDataAdapter As New SqlDataAdapter(tSQlString, FSQLConnection)
                FSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                FSQLDataAdapter.SelectCommand.CommandTimeout = 600
                FSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSFER_IBTC.ToString)
                FSQLDataAdapter.Fill(FDataTable)
            End Using

            ' Rows for several projects or companies can come back for this one task code; each
            ' gets its own manager with that row's company and project IDs.
            For Each RowItem As DataRow In FDataTable.Rows
                Dim AcWMSBCSProjectMID As String = RowItem("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = RowItem("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = RowItem("AcCompanyID").ToString
                Dim ExportPath As String = RowItem("FileExportDirectory").ToString
                Dim ImportPath As String = RowItem("FileImportDirectory").ToString
                Dim IsImportFileByWMSCompanyCode As String = RowItem("IsImportFileByWMSCompanyCode").ToString
                Dim WMSCompanyCode As String = RowItem("WMSCompanyCode").ToString

                Try
                    Dim f_TaskManager As New WMSBCSTaskManager(FAcDBConnection)
                    f_TaskManager.AcCompanyID = AcCompanyID
                    f_TaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    f_TaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    f_TaskManager.lblProgress = Me.lblProgress
                    f_TaskManager.pbarMaster = Me.pbarMaster

                    ' Do Process
                    '-----------------

                    f_TaskManager.SyncErrorLog = Me.SyncErrorLog
                    f_TaskManager.SyncBy = "PROCESS MANAGER"
                    f_TaskManager.ExportPath = ExportPath
                    f_TaskManager.ImportPath = ImportPath
                    f_TaskManager.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
                    f_TaskManager.WMSCompanyCode = WMSCompanyCode
                    ' A throw here stops the IBTC run at this row; earlier rows' transfers are
                    ' left as they are.
                    f_TaskManager.DoTask_IMP_STOCK_TRANSFER_IBTC()

                    Me.SyncErrorLog = f_TaskManager.SyncErrorLog

                    f_TaskManager = Nothing
                Catch ex As Exception
                    Dim f_Msg As String = "Failed to import from WMS"
                    Throw New Exception(f_Msg & ": " & ex.Message, ex)
                End Try
            Next

            f_DoProcess = True
        Catch ex As Exception
            ' The lookup, a missing column and a failed row all end here alike, told apart only by
            ' their message text.
            Me.SyncErrorLog.AppendLine(ex.Message)
            f_DoProcess = False
        Finally
            FSQLConnection.Close()
        End Try

        Return f_DoProcess
    End Function

    ''' <summary>
    ''' Uses the same flow as the credit note import, running DoTask_IMP_STOCK_TRANSFER_ZALVENIX for
    ''' each row returned for WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX() As Boolean
        ' Stays False unless the loop finishes for every row.
        Dim f_DoProcess As Boolean = False
        Dim FDataTable As New DataTable
        Dim FSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            FSQLConnection.Open()

            Dim tSQlString As String
            tSQlString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using FSQLDataAdapter As New SqlDataAdapter(tSQlString, FSQLConnection)
                FSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                FSQLDataAdapter.SelectCommand.CommandTimeout = 600
                ' Requests the rows for WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX; a result lacking
                ' IsImportFileByWMSCompanyCode or WMSCompanyCode makes the whole call return False
                ' before any row runs.
                FSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX.ToString)
                FSQLDataAdapter.Fill(FDataTable)
            End Using

            For Each RowItem As DataRow In FDataTable.Rows
                Dim AcWMSBCSProjectMID As String = RowItem("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = RowItem("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = RowItem("AcCompanyID").ToString
                Dim ExportPath As String = RowItem("FileExportDirectory").ToString
                Dim ImportPath As String = RowItem("FileImportDirectory").ToString
                Dim IsImportFileByWMSCompanyCode As String = RowItem("IsImportFileByWMSCompanyCode").ToString
                Dim WMSCompanyCode As String = RowItem("WMSCompanyCode").ToString

                Try
                    ' The manager is created inside the Try, so a constructor failure is wrapped
                    ' with the import prefix like a task failure.
                    Dim f_TaskManager As New WMSBCSTaskManager(FAcDBConnection)
                    f_TaskManager.AcCompanyID = AcCompanyID
                    f_TaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    f_TaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    f_TaskManager.lblProgress = Me.lblProgress
                    f_TaskManager.pbarMaster = Me.pbarMaster

                    ' Do Process
                    '-----------------

                    f_TaskManager.SyncErrorLog = Me.SyncErrorLog
                    f_TaskManager.SyncBy = "PROCESS MANAGER"
                    f_TaskManager.ExportPath = ExportPath
                    f_TaskManager.ImportPath = ImportPath
                    f_TaskManager.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
                    f_TaskManager.WMSCompanyCode = WMSCompanyCode
                    ' Receives the row's import and export directories, and its WMS company flag
                    ' and code, set just above.
                    f_TaskManager.DoTask_IMP_STOCK_TRANSFER_ZALVENIX()

                    Me.SyncErrorLog = f_TaskManager.SyncErrorLog

                    f_TaskManager = Nothing
                Catch ex As Exception
                    Dim f_Msg As String = "Failed to import from WMS"
                    Throw New Exception(f_Msg & ": " & ex.Message, ex)
                End Try
            Next

            f_DoProcess = True
        Catch ex As Exception
            ' The log must already exist: this call appends to it and never creates it.
            Me.SyncErrorLog.AppendLine(ex.Message)
            f_DoProcess = False
        Finally
            FSQLConnection.Close()
        End Try

        Return f_DoProcess
    End Function

    ''' <summary>
    ''' Runs DoTask_IMP_STOCK_TRANSFER_WLT for each row returned under
    ''' WMSBCS_IMP_STOCK_TRANSFER_WLT, handing each row's directories and WMS company settings to a
    ''' fresh task manager.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_TRANSFER_WLT() As Boolean
        Dim f_DoProcess As Boolean = False
        Dim FDataTable As New DataTable
        Dim FSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' If the database is unreachable, nothing further runs and the failure is logged as
            ' the connection error's message.
            FSQLConnection.Open()

            Dim tSQlString As String
            tSQlString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using FSQLDataAdapter As New SqlDataAdapter(tSQlString, FSQLConnection)
                FSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                FSQLDataAdapter.SelectCommand.CommandTimeout = 600
                ' The enum member's name, WMSBCS_IMP_STOCK_TRANSFER_WLT, is the text the procedure
                ' filters on.
                FSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSFER_WLT.ToString)
                FSQLDataAdapter.Fill(FDataTable)
            End Using

            ' Each row is one project's configuration for this task code, processed in result
            ' order.
            For Each RowItem As DataRow In FDataTable.Rows
                Dim AcWMSBCSProjectMID As String = RowItem("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = RowItem("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = RowItem("AcCompanyID").ToString
                Dim ExportPath As String = RowItem("FileExportDirectory").ToString
                Dim ImportPath As String = RowItem("FileImportDirectory").ToString
                Dim IsImportFileByWMSCompanyCode As String = RowItem("IsImportFileByWMSCompanyCode").ToString
                Dim WMSCompanyCode As String = RowItem("WMSCompanyCode").ToString

                Try
                    Dim f_TaskManager As New WMSBCSTaskManager(FAcDBConnection)
                    f_TaskManager.AcCompanyID = AcCompanyID
                    f_TaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    f_TaskManager.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    f_TaskManager.lblProgress = Me.lblProgress
                    f_TaskManager.pbarMaster = Me.pbarMaster

                    ' Do Process
                    '-----------------

                    f_TaskManager.SyncErrorLog = Me.SyncErrorLog
                    f_TaskManager.SyncBy = "PROCESS MANAGER"
                    f_TaskManager.ExportPath = ExportPath
                    f_TaskManager.ImportPath = ImportPath
                    f_TaskManager.IsImportFileByWMSCompanyCode = IsImportFileByWMSCompanyCode
                    f_TaskManager.WMSCompanyCode = WMSCompanyCode
                    ' Progress for this row goes through the label and bar assigned above, the
                    ' same controls every earlier row used.
                    f_TaskManager.DoTask_IMP_STOCK_TRANSFER_WLT()

                    Me.SyncErrorLog = f_TaskManager.SyncErrorLog

                    f_TaskManager = Nothing
                Catch ex As Exception
                    Dim f_Msg As String = "Failed to import from WMS"
                    ' Keeps the original exception as InnerException while prefixing its message
                    ' for the log.
                    Throw New Exception(f_Msg & ": " & ex.Message, ex)
                End Try
            Next

            f_DoProcess = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            f_DoProcess = False
        Finally
            ' Closes on every exit path; each function in this file opens its own new connection
            ' rather than reusing another's.
            FSQLConnection.Close()
        End Try

        ' False whenever this call logged a failure, True otherwise.
        Return f_DoProcess
    End Function

#End Region

End Class

' Runs the scheduled WMSBCS exchange jobs for the process manager. There are nine public functions
' here: two export jobs and seven import jobs. Each function calls the stored procedure
' pfGetWMSBCSProjectTaskAsForActiveAutoTask with its own task name to get the project rows. For
' each row it creates a new WMSBCSTaskManager and copies onto it the row's company, project and
' directory settings. It also copies the class's trigger method, progress controls and
' SyncErrorLog, then runs the matching DoTask method. The log is read back after each task. The
' first failing row stops the loop and the function returns False; otherwise it returns True.
Imports SQLAccountingTaskBase
Imports SmartAccLibrary
Imports EventTaskBase
Imports DevExpress.XtraEditors
Imports WMSBCSTaskBase

Partial Public Class SmartSyncManager
#Region "Class Members"
#End Region

#Region "WMSBCS"

    ''' <summary>
    ''' Exports customer credit notes for each project row the lookup returns. It returns True when
    ''' the lookup succeeds and every row's task finishes, including when no rows come back. It
    ''' returns False on the first exception, whether that comes from opening the connection, the
    ''' lookup, reading a column or the task itself.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_CUSTOMER_CREDIT_NOTE() As Boolean
        ' Stays False unless control reaches the end of the Try block, so every exception path
        ' leaves False as the result.
        Dim aResult As Boolean = False
        'Create Table for Result
        Dim aWMSBCSProjectTaskTable As New DataTable
        Dim SQLString As String

        ' Created before the Try so the Finally can always reach it. This connection serves only
        ' the lookup; each task manager is built from FAcDBConnection instead.
        Dim aSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            'Open SQL Connection
            aSQLConnection.Open()

            ' Every function in this region calls the same procedure; only the task parameter
            ' passed below differs.
            SQLString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            'Create Command
            Using aSQLDataAdapter As New SqlClient.SqlDataAdapter(SQLString, aSQLConnection)
                ' Marks SQLString as a procedure name rather than query text.
                aSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout is in seconds, so the lookup may run up to ten minutes. If it takes
                ' longer, a SqlException ends the method with False.
                aSQLDataAdapter.SelectCommand.CommandTimeout = 600
                ' Enum ToString yields the member name, so the procedure receives the text
                ' "WMSBCS_EXP_CUSTOMER_CREDIT_NOTE" as AcWMSBCSTaskMID.
                aSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskEnum.WMSBCS_EXP_CUSTOMER_CREDIT_NOTE.ToString)
                ' Fill uses the connection opened above and leaves it open. The Finally at the end
                ' closes it.
                aSQLDataAdapter.Fill(aWMSBCSProjectTaskTable)
            End Using

            ' Rows run one at a time, in the order the procedure returns them. With zero rows the
            ' loop body never runs and the method still reports True.
            For Each aDataRow As DataRow In aWMSBCSProjectTaskTable.Rows
                ' ToString turns a DBNull column into an empty string, so a null value reaches the
                ' manager as "" rather than Nothing. A missing column throws here, outside the
                ' inner Try. No log line is written in that case, but the outer Catch still
                ' returns False.
                Dim aAcWMSBCSProjectMID As String = aDataRow.Item("AcWMSBCSProjectMID").ToString
                Dim aAcWMSBCSTaskMID As String = aDataRow.Item("AcWMSBCSTaskMID").ToString
                Dim aAcCompanyID As String = aDataRow.Item("AcCompanyID").ToString
                Dim aExportPath As String = aDataRow.Item("FileExportDirectory").ToString
                Dim aImportPath As String = aDataRow.Item("FileImportDirectory").ToString

                ' This inner Try covers only building and running the manager. Its log message
                ' therefore records task failures, not lookup or column errors.
                Try
                    Dim aWMSBCSTaskManager As WMSBCSTaskManager
                    ' A new manager per row stops one row's company, project and paths from
                    ' carrying over into the next.
                    aWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    aWMSBCSTaskManager.AcCompanyID = aAcCompanyID
                    aWMSBCSTaskManager.AcWMSBCSProjectMID = aAcWMSBCSProjectMID
                    aWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    ' The label and progress bar given to the manager are the same objects this
                    ' class holds. Any progress the task reports therefore appears on the class's
                    ' own controls.
                    aWMSBCSTaskManager.lblProgress = lblProgress
                    aWMSBCSTaskManager.pbarMaster = pbarMaster
                    ' The manager starts with the class's current log, so entries from earlier
                    ' rows and earlier functions stay in front of this task's entries.
                    aWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    ' A fixed label for runs started here; every function in the region passes the
                    ' same text.
                    aWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    ' Both directories are passed even though this is an export; the values come
                    ' straight from the row's FileExportDirectory and FileImportDirectory columns.
                    aWMSBCSTaskManager.ExportPath = aExportPath
                    aWMSBCSTaskManager.ImportPath = aImportPath
                    ' Runs only after every property above has been set for this row. An exception
                    ' from the task jumps to the Catch below, and the log copy on the next line is
                    ' skipped.
                    aWMSBCSTaskManager.DoTask_EXP_CUSTOMER_CREDIT_NOTE()
                    ' Takes the log back from the manager. Whatever log object the manager holds
                    ' after the task becomes the class's log for the next row and for callers.
                    SyncErrorLog = aWMSBCSTaskManager.SyncErrorLog
                    aWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim aErrorMessage As String
                    aErrorMessage = "Failed to export to WMS."
                    ' The message is written before rethrowing, because the outer Catch discards
                    ' the exception and the log is the only record of which stage failed.
                    SyncErrorLog.AppendLine(aErrorMessage)
                    ' The rethrow leaves the loop and lands in the outer Catch. For example, with
                    ' three rows where the second fails: the first row's export has run, the
                    ' second adds this one line, the third is never attempted, and the method
                    ' returns False.
                    Throw New Exception(aErrorMessage)
                End Try
            Next

            ' Reached only when every row, or no row at all, finished without an exception.
            aResult = True
        Catch ex As Exception
            ' The exception is not stored. Callers learn of a failure only through this False and
            ' any line already in SyncErrorLog.
            aResult = False
        Finally
            'Close SQL Connection
            aSQLConnection.Close()
        End Try

        ' True or False only; the rows processed before a failure are not reported back.
        Return aResult
    End Function
    ''' <summary>
    ''' Exports customer invoices using the same flow as the credit note export above. Only the task
    ''' name sent to the procedure and the DoTask call differ.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_CUSTOMER_INVOICE() As Boolean
        Dim aResult As Boolean = False
        'Create Table for Result
        Dim aWMSBCSProjectTaskTable As New DataTable
        Dim SQLString As String

        Dim aSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        ' Opening the connection is inside the Try, so an unreachable database gives False rather
        ' than an exception to the caller.
        Try
            'Open SQL Connection
            aSQLConnection.Open()

            SQLString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            'Create Command
            Using aSQLDataAdapter As New SqlClient.SqlDataAdapter(SQLString, aSQLConnection)
                aSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                aSQLDataAdapter.SelectCommand.CommandTimeout = 600
                ' The procedure receives "WMSBCS_EXP_CUSTOMER_INVOICE", which selects a different
                ' set of project rows from the credit note export.
                aSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskEnum.WMSBCS_EXP_CUSTOMER_INVOICE.ToString)
                aSQLDataAdapter.Fill(aWMSBCSProjectTaskTable)
            End Using

            ' An empty table means nothing to export, and the result is still True.
            For Each aDataRow As DataRow In aWMSBCSProjectTaskTable.Rows
                Dim aAcWMSBCSProjectMID As String = aDataRow.Item("AcWMSBCSProjectMID").ToString
                Dim aAcWMSBCSTaskMID As String = aDataRow.Item("AcWMSBCSTaskMID").ToString
                Dim aAcCompanyID As String = aDataRow.Item("AcCompanyID").ToString
                Dim aExportPath As String = aDataRow.Item("FileExportDirectory").ToString
                ' Export rows read only these five columns. The WMS company code columns used by
                ' the imports are not read here.
                Dim aImportPath As String = aDataRow.Item("FileImportDirectory").ToString

                Try
                    Dim aWMSBCSTaskManager As WMSBCSTaskManager
                    aWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    aWMSBCSTaskManager.AcCompanyID = aAcCompanyID
                    aWMSBCSTaskManager.AcWMSBCSProjectMID = aAcWMSBCSProjectMID
                    aWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    aWMSBCSTaskManager.lblProgress = lblProgress
                    aWMSBCSTaskManager.pbarMaster = pbarMaster
                    aWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    aWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    aWMSBCSTaskManager.ExportPath = aExportPath
                    aWMSBCSTaskManager.ImportPath = aImportPath
                    ' The only line that differs inside the loop from the credit note export.
                    aWMSBCSTaskManager.DoTask_EXP_CUSTOMER_INVOICE()
                    ' Skipped when the task throws; the Catch then writes to the class's log as it
                    ' stood before this row.
                    SyncErrorLog = aWMSBCSTaskManager.SyncErrorLog
                    aWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim aErrorMessage As String
                    aErrorMessage = "Failed to export to WMS."
                    ' This is the same text as the credit note export, so the log line alone does
                    ' not show which export failed.
                    SyncErrorLog.AppendLine(aErrorMessage)
                    ' Ends the loop early; later rows keep their invoices unexported until the
                    ' next run.
                    Throw New Exception(aErrorMessage)
                End Try
            Next

            aResult = True
        Catch ex As Exception
            aResult = False
        Finally
            'Close SQL Connection
            aSQLConnection.Close()
        End Try

        Return aResult
    End Function
    ''' <summary>
    ''' Imports customer credit notes. Unlike the exports, each row also carries
    ''' IsImportFileByWMSCompanyCode and WMSCompanyCode, which are handed to the manager before the
    ''' task runs.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_CUSTOMER_CREDIT_NOTE() As Boolean
        Dim aResult As Boolean = False
        'Create Table for Result
        Dim aWMSBCSProjectTaskTable As New DataTable
        Dim SQLString As String

        Dim aSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            'Open SQL Connection
            aSQLConnection.Open()

            SQLString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            'Create Command
            Using aSQLDataAdapter As New SqlClient.SqlDataAdapter(SQLString, aSQLConnection)
                aSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                aSQLDataAdapter.SelectCommand.CommandTimeout = 600
                ' Uses the same procedure as the exports; the import task name decides which
                ' projects come back.
                aSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskEnum.WMSBCS_IMP_CUSTOMER_CREDIT_NOTE.ToString)
                aSQLDataAdapter.Fill(aWMSBCSProjectTaskTable)
            End Using

            ' Each row is one project configured for this import. The rows are handled strictly in
            ' sequence on the calling thread.
            For Each aDataRow As DataRow In aWMSBCSProjectTaskTable.Rows
                Dim aAcWMSBCSProjectMID As String = aDataRow.Item("AcWMSBCSProjectMID").ToString
                Dim aAcWMSBCSTaskMID As String = aDataRow.Item("AcWMSBCSTaskMID").ToString
                Dim aAcCompanyID As String = aDataRow.Item("AcCompanyID").ToString
                Dim aExportPath As String = aDataRow.Item("FileExportDirectory").ToString
                Dim aImportPath As String = aDataRow.Item("FileImportDirectory").ToString
                ' Kept as text, not converted to Boolean. A null column becomes "" and the manager
                ' receives that string unchanged.
                Dim aIsImportFileByWMSCompanyCode As String = aDataRow.Item("IsImportFileByWMSCompanyCode").ToString
                ' Read from the same row as the flag, so each project can name its own company
                ' code.
                Dim aWMSCompanyCode As String = aDataRow.Item("WMSCompanyCode").ToString

                Try
                    Dim aWMSBCSTaskManager As WMSBCSTaskManager
                    aWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    aWMSBCSTaskManager.AcCompanyID = aAcCompanyID
                    aWMSBCSTaskManager.AcWMSBCSProjectMID = aAcWMSBCSProjectMID
                    aWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    aWMSBCSTaskManager.lblProgress = lblProgress
                    aWMSBCSTaskManager.pbarMaster = pbarMaster
                    aWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    aWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    aWMSBCSTaskManager.ExportPath = aExportPath
                    aWMSBCSTaskManager.ImportPath = aImportPath
                    ' Both extra settings are assigned before the DoTask call below, so the import
                    ' sees this row's values.
                    aWMSBCSTaskManager.IsImportFileByWMSCompanyCode = aIsImportFileByWMSCompanyCode
                    aWMSBCSTaskManager.WMSCompanyCode = aWMSCompanyCode
                    ' Runs the credit note import for this row. If it throws, no later row is
                    ' processed.
                    aWMSBCSTaskManager.DoTask_IMP_CUSTOMER_CREDIT_NOTE()
                    SyncErrorLog = aWMSBCSTaskManager.SyncErrorLog
                    aWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim aErrorMessage As String
                    ' The import message has no trailing period and differs from the export text,
                    ' so log lines show which direction failed.
                    aErrorMessage = "Failed to import from WMS"
                    SyncErrorLog.AppendLine(aErrorMessage)
                    ' The new exception carries only the fixed text; the outer Catch turns it into
                    ' a False result.
                    Throw New Exception(aErrorMessage)
                End Try
            Next

            ' With no configured projects the import is skipped and True is still returned.
            aResult = True
        Catch ex As Exception
            aResult = False
        Finally
            'Close SQL Connection
            aSQLConnection.Close()
        End Try

        Return aResult
    End Function
    ''' <summary>
    ''' Imports DO INTERCO documents for customers. It reads the same seven columns and sets the
    ''' same manager properties as the credit note import.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_CUSTOMER_DO_INTERCO() As Boolean
        Dim aResult As Boolean = False
        'Create Table for Result
        Dim aWMSBCSProjectTaskTable As New DataTable
        Dim SQLString As String

        Dim aSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            'Open SQL Connection
            aSQLConnection.Open()

            SQLString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            'Create Command
            Using aSQLDataAdapter As New SqlClient.SqlDataAdapter(SQLString, aSQLConnection)
                aSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                aSQLDataAdapter.SelectCommand.CommandTimeout = 600
                ' The procedure receives "WMSBCS_IMP_CUSTOMER_DO_INTERCO".
                aSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskEnum.WMSBCS_IMP_CUSTOMER_DO_INTERCO.ToString)
                aSQLDataAdapter.Fill(aWMSBCSProjectTaskTable)
            End Using

            ' Zero rows means the loop does nothing and the method returns True.
            For Each aDataRow As DataRow In aWMSBCSProjectTaskTable.Rows
                Dim aAcWMSBCSProjectMID As String = aDataRow.Item("AcWMSBCSProjectMID").ToString
                Dim aAcWMSBCSTaskMID As String = aDataRow.Item("AcWMSBCSTaskMID").ToString
                Dim aAcCompanyID As String = aDataRow.Item("AcCompanyID").ToString
                Dim aExportPath As String = aDataRow.Item("FileExportDirectory").ToString
                Dim aImportPath As String = aDataRow.Item("FileImportDirectory").ToString
                ' Passed through as text; a DBNull value arrives as "".
                Dim aIsImportFileByWMSCompanyCode As String = aDataRow.Item("IsImportFileByWMSCompanyCode").ToString
                Dim aWMSCompanyCode As String = aDataRow.Item("WMSCompanyCode").ToString

                Try
                    Dim aWMSBCSTaskManager As WMSBCSTaskManager
                    aWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    aWMSBCSTaskManager.AcCompanyID = aAcCompanyID
                    aWMSBCSTaskManager.AcWMSBCSProjectMID = aAcWMSBCSProjectMID
                    aWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    aWMSBCSTaskManager.lblProgress = lblProgress
                    aWMSBCSTaskManager.pbarMaster = pbarMaster
                    aWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    aWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    aWMSBCSTaskManager.ExportPath = aExportPath
                    aWMSBCSTaskManager.ImportPath = aImportPath
                    ' As in the other imports, these two values are set only on import managers.
                    aWMSBCSTaskManager.IsImportFileByWMSCompanyCode = aIsImportFileByWMSCompanyCode
                    aWMSBCSTaskManager.WMSCompanyCode = aWMSCompanyCode
                    ' The only task-specific call in this loop body.
                    aWMSBCSTaskManager.DoTask_IMP_CUSTOMER_DO_INTERCO()
                    ' Brings back the manager's log so the next row starts from it.
                    SyncErrorLog = aWMSBCSTaskManager.SyncErrorLog
                    aWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim aErrorMessage As String
                    aErrorMessage = "Failed to import from WMS"
                    SyncErrorLog.AppendLine(aErrorMessage)
                    ' Stops at the first failing project; projects listed after it wait for a
                    ' later run.
                    Throw New Exception(aErrorMessage)
                End Try
            Next

            aResult = True
        Catch ex As Exception
            ' Connection, lookup, column and task errors all end here as False.
            aResult = False
        Finally
            'Close SQL Connection
            aSQLConnection.Close()
        End Try

        Return aResult
    End Function
    ''' <summary>
    ''' Imports DO INV documents for customers using the same per-row steps as the DO INTERCO import
    ''' above.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_CUSTOMER_DO_INV() As Boolean
        Dim aResult As Boolean = False
        'Create Table for Result
        Dim aWMSBCSProjectTaskTable As New DataTable
        Dim SQLString As String

        Dim aSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            'Open SQL Connection
            aSQLConnection.Open()

            SQLString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            'Create Command
            Using aSQLDataAdapter As New SqlClient.SqlDataAdapter(SQLString, aSQLConnection)
                aSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                aSQLDataAdapter.SelectCommand.CommandTimeout = 600
                ' The procedure receives "WMSBCS_IMP_CUSTOMER_DO_INV".
                aSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskEnum.WMSBCS_IMP_CUSTOMER_DO_INV.ToString)
                aSQLDataAdapter.Fill(aWMSBCSProjectTaskTable)
            End Using

            ' Rows are processed in the procedure's order, and an empty result leaves the result
            ' True.
            For Each aDataRow As DataRow In aWMSBCSProjectTaskTable.Rows
                Dim aAcWMSBCSProjectMID As String = aDataRow.Item("AcWMSBCSProjectMID").ToString
                Dim aAcWMSBCSTaskMID As String = aDataRow.Item("AcWMSBCSTaskMID").ToString
                Dim aAcCompanyID As String = aDataRow.Item("AcCompanyID").ToString
                Dim aExportPath As String = aDataRow.Item("FileExportDirectory").ToString
                Dim aImportPath As String = aDataRow.Item("FileImportDirectory").ToString
                Dim aIsImportFileByWMSCompanyCode As String = aDataRow.Item("IsImportFileByWMSCompanyCode").ToString
                ' A null code becomes "" because of ToString.
                Dim aWMSCompanyCode As String = aDataRow.Item("WMSCompanyCode").ToString

                Try
                    Dim aWMSBCSTaskManager As WMSBCSTaskManager
                    aWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    aWMSBCSTaskManager.AcCompanyID = aAcCompanyID
                    aWMSBCSTaskManager.AcWMSBCSProjectMID = aAcWMSBCSProjectMID
                    aWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    aWMSBCSTaskManager.lblProgress = lblProgress
                    aWMSBCSTaskManager.pbarMaster = pbarMaster
                    aWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    aWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    aWMSBCSTaskManager.ExportPath = aExportPath
                    aWMSBCSTaskManager.ImportPath = aImportPath
                    aWMSBCSTaskManager.IsImportFileByWMSCompanyCode = aIsImportFileByWMSCompanyCode
                    aWMSBCSTaskManager.WMSCompanyCode = aWMSCompanyCode
                    ' Every property has been set at this point. A failure inside jumps to the
                    ' Catch and skips the log copy-back.
                    aWMSBCSTaskManager.DoTask_IMP_CUSTOMER_DO_INV()
                    SyncErrorLog = aWMSBCSTaskManager.SyncErrorLog
                    aWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim aErrorMessage As String
                    aErrorMessage = "Failed to import from WMS"
                    ' Appended to the class's current log so callers can see the failure after the
                    ' method returns False.
                    SyncErrorLog.AppendLine(aErrorMessage)
                    Throw New Exception(aErrorMessage)
                End Try
            Next

            aResult = True
        Catch ex As Exception
            ' The exception passed in is dropped; only the Boolean leaves the method.
            aResult = False
        Finally
            'Close SQL Connection
            aSQLConnection.Close()
        End Try

        Return aResult
    End Function
    ''' <summary>
    ''' Imports stock adjustments, one manager per configured project row. The flow is the same as
    ''' the customer imports above.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_ADJUSTMENT() As Boolean
        Dim aResult As Boolean = False
        'Create Table for Result
        Dim aWMSBCSProjectTaskTable As New DataTable
        Dim SQLString As String

        Dim aSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            'Open SQL Connection
            aSQLConnection.Open()

            SQLString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            'Create Command
            Using aSQLDataAdapter As New SqlClient.SqlDataAdapter(SQLString, aSQLConnection)
                aSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                aSQLDataAdapter.SelectCommand.CommandTimeout = 600
                ' The procedure receives "WMSBCS_IMP_STOCK_ADJUSTMENT".
                aSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskEnum.WMSBCS_IMP_STOCK_ADJUSTMENT.ToString)
                aSQLDataAdapter.Fill(aWMSBCSProjectTaskTable)
            End Using

            ' Every project returned for this task is attempted in turn until one throws.
            For Each aDataRow As DataRow In aWMSBCSProjectTaskTable.Rows
                Dim aAcWMSBCSProjectMID As String = aDataRow.Item("AcWMSBCSProjectMID").ToString
                Dim aAcWMSBCSTaskMID As String = aDataRow.Item("AcWMSBCSTaskMID").ToString
                Dim aAcCompanyID As String = aDataRow.Item("AcCompanyID").ToString
                Dim aExportPath As String = aDataRow.Item("FileExportDirectory").ToString
                Dim aImportPath As String = aDataRow.Item("FileImportDirectory").ToString
                ' The same import-only settings as the customer imports are read for stock tasks
                ' too.
                Dim aIsImportFileByWMSCompanyCode As String = aDataRow.Item("IsImportFileByWMSCompanyCode").ToString
                Dim aWMSCompanyCode As String = aDataRow.Item("WMSCompanyCode").ToString

                Try
                    Dim aWMSBCSTaskManager As WMSBCSTaskManager
                    aWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    aWMSBCSTaskManager.AcCompanyID = aAcCompanyID
                    aWMSBCSTaskManager.AcWMSBCSProjectMID = aAcWMSBCSProjectMID
                    aWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    aWMSBCSTaskManager.lblProgress = lblProgress
                    aWMSBCSTaskManager.pbarMaster = pbarMaster
                    aWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    aWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    aWMSBCSTaskManager.ExportPath = aExportPath
                    aWMSBCSTaskManager.ImportPath = aImportPath
                    aWMSBCSTaskManager.IsImportFileByWMSCompanyCode = aIsImportFileByWMSCompanyCode
                    aWMSBCSTaskManager.WMSCompanyCode = aWMSCompanyCode
                    ' Runs the adjustment import with this row's company, project, paths and
                    ' company code settings.
                    aWMSBCSTaskManager.DoTask_IMP_STOCK_ADJUSTMENT()
                    SyncErrorLog = aWMSBCSTaskManager.SyncErrorLog
                    aWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim aErrorMessage As String
                    aErrorMessage = "Failed to import from WMS"
                    SyncErrorLog.AppendLine(aErrorMessage)
                    ' Leaves the loop; adjustments for later projects are not imported in this
                    ' call.
                    Throw New Exception(aErrorMessage)
                End Try
            Next

            ' Reached only after all rows succeed.
            aResult = True
        Catch ex As Exception
            aResult = False
        Finally
            'Close SQL Connection
            aSQLConnection.Close()
        End Try

        Return aResult
    End Function
    ''' <summary>
    ''' Imports stock take results for each configured project row, following the same steps as the
    ''' stock adjustment import.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_TAKE() As Boolean
        Dim aResult As Boolean = False
        'Create Table for Result
        Dim aWMSBCSProjectTaskTable As New DataTable
        Dim SQLString As String

        Dim aSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            'Open SQL Connection
            aSQLConnection.Open()

            SQLString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            'Create Command
            Using aSQLDataAdapter As New SqlClient.SqlDataAdapter(SQLString, aSQLConnection)
                aSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                aSQLDataAdapter.SelectCommand.CommandTimeout = 600
                ' The procedure receives "WMSBCS_IMP_STOCK_TAKE".
                aSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TAKE.ToString)
                aSQLDataAdapter.Fill(aWMSBCSProjectTaskTable)
            End Using

            ' No rows means no stock take import, and the method still returns True.
            For Each aDataRow As DataRow In aWMSBCSProjectTaskTable.Rows
                Dim aAcWMSBCSProjectMID As String = aDataRow.Item("AcWMSBCSProjectMID").ToString
                Dim aAcWMSBCSTaskMID As String = aDataRow.Item("AcWMSBCSTaskMID").ToString
                Dim aAcCompanyID As String = aDataRow.Item("AcCompanyID").ToString
                Dim aExportPath As String = aDataRow.Item("FileExportDirectory").ToString
                Dim aImportPath As String = aDataRow.Item("FileImportDirectory").ToString
                Dim aIsImportFileByWMSCompanyCode As String = aDataRow.Item("IsImportFileByWMSCompanyCode").ToString
                Dim aWMSCompanyCode As String = aDataRow.Item("WMSCompanyCode").ToString

                Try
                    Dim aWMSBCSTaskManager As WMSBCSTaskManager
                    aWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    aWMSBCSTaskManager.AcCompanyID = aAcCompanyID
                    aWMSBCSTaskManager.AcWMSBCSProjectMID = aAcWMSBCSProjectMID
                    aWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    aWMSBCSTaskManager.lblProgress = lblProgress
                    aWMSBCSTaskManager.pbarMaster = pbarMaster
                    aWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    aWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    aWMSBCSTaskManager.ExportPath = aExportPath
                    aWMSBCSTaskManager.ImportPath = aImportPath
                    aWMSBCSTaskManager.IsImportFileByWMSCompanyCode = aIsImportFileByWMSCompanyCode
                    ' Set before the task runs, together with the flag on the previous line.
                    aWMSBCSTaskManager.WMSCompanyCode = aWMSCompanyCode
                    ' The task-specific call for this function.
                    aWMSBCSTaskManager.DoTask_IMP_STOCK_TAKE()
                    ' Keeps the class's log in step with the manager for the next row.
                    SyncErrorLog = aWMSBCSTaskManager.SyncErrorLog
                    aWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim aErrorMessage As String
                    aErrorMessage = "Failed to import from WMS"
                    SyncErrorLog.AppendLine(aErrorMessage)
                    ' Ends processing at this row and makes the method return False.
                    Throw New Exception(aErrorMessage)
                End Try
            Next

            aResult = True
        Catch ex As Exception
            ' Opening, lookup and task failures are all reported the same way, as False.
            aResult = False
        Finally
            'Close SQL Connection
            aSQLConnection.Close()
        End Try

        Return aResult
    End Function
    ''' <summary>
    ''' Imports IBTC stock transfers for each configured project row, following the same steps as
    ''' the other stock imports.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_TRANSFER_IBTC() As Boolean
        Dim aResult As Boolean = False
        'Create Table for Result
        Dim aWMSBCSProjectTaskTable As New DataTable
        Dim SQLString As String

        Dim aSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            'Open SQL Connection
            aSQLConnection.Open()

            SQLString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            'Create Command
            Using aSQLDataAdapter As New SqlClient.SqlDataAdapter(SQLString, aSQLConnection)
                aSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                aSQLDataAdapter.SelectCommand.CommandTimeout = 600
                ' The procedure receives "WMSBCS_IMP_STOCK_TRANSFER_IBTC".
                aSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSFER_IBTC.ToString)
                aSQLDataAdapter.Fill(aWMSBCSProjectTaskTable)
            End Using

            ' Rows run in sequence; with an empty table the method returns True without creating a
            ' manager.
            For Each aDataRow As DataRow In aWMSBCSProjectTaskTable.Rows
                Dim aAcWMSBCSProjectMID As String = aDataRow.Item("AcWMSBCSProjectMID").ToString
                Dim aAcWMSBCSTaskMID As String = aDataRow.Item("AcWMSBCSTaskMID").ToString
                Dim aAcCompanyID As String = aDataRow.Item("AcCompanyID").ToString
                Dim aExportPath As String = aDataRow.Item("FileExportDirectory").ToString
                Dim aImportPath As String = aDataRow.Item("FileImportDirectory").ToString
                ' Text taken unchanged from the row; DBNull becomes "".
                Dim aIsImportFileByWMSCompanyCode As String = aDataRow.Item("IsImportFileByWMSCompanyCode").ToString
                Dim aWMSCompanyCode As String = aDataRow.Item("WMSCompanyCode").ToString

                Try
                    Dim aWMSBCSTaskManager As WMSBCSTaskManager
                    aWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    aWMSBCSTaskManager.AcCompanyID = aAcCompanyID
                    aWMSBCSTaskManager.AcWMSBCSProjectMID = aAcWMSBCSProjectMID
                    aWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    aWMSBCSTaskManager.lblProgress = lblProgress
                    aWMSBCSTaskManager.pbarMaster = pbarMaster
                    aWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    aWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    aWMSBCSTaskManager.ExportPath = aExportPath
                    aWMSBCSTaskManager.ImportPath = aImportPath
                    aWMSBCSTaskManager.IsImportFileByWMSCompanyCode = aIsImportFileByWMSCompanyCode
                    aWMSBCSTaskManager.WMSCompanyCode = aWMSCompanyCode
                    ' Runs the IBTC transfer import for this row with all properties already
                    ' assigned.
                    aWMSBCSTaskManager.DoTask_IMP_STOCK_TRANSFER_IBTC()
                    SyncErrorLog = aWMSBCSTaskManager.SyncErrorLog
                    aWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim aErrorMessage As String
                    aErrorMessage = "Failed to import from WMS"
                    SyncErrorLog.AppendLine(aErrorMessage)
                    ' Stops the remaining IBTC rows; the outer Catch sets the result to False.
                    Throw New Exception(aErrorMessage)
                End Try
            Next

            aResult = True
        Catch ex As Exception
            ' The log line written above is the only lasting trace of the failure.
            aResult = False
        Finally
            'Close SQL Connection
            aSQLConnection.Close()
        End Try

        Return aResult
    End Function
    ''' <summary>
    ''' Same flow as DoProcess_WMSBCS_IMP_CUSTOMER_CREDIT_NOTE, running
    ''' DoTask_IMP_STOCK_TRANSFER_ZALVENIX for each project row.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX() As Boolean
        ' Starts False. Only a run where the lookup and every row's task complete without an
        ' exception sets it to True.
        Dim aResult As Boolean = False
        'Create Table for Result
        Dim aWMSBCSProjectTaskTable As New DataTable
        Dim SQLString As String

        Dim aSQLConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            'Open SQL Connection
            aSQLConnection.Open()

            SQLString = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            'Create Command
            Using aSQLDataAdapter As New SqlClient.SqlDataAdapter(SQLString, aSQLConnection)
                aSQLDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                aSQLDataAdapter.SelectCommand.CommandTimeout = 600
                ' The procedure receives "WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX".
                aSQLDataAdapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX.ToString)
                aSQLDataAdapter.Fill(aWMSBCSProjectTaskTable)
            End Using

            ' Each row is one project configured for this transfer import. An empty table gives
            ' True.
            For Each aDataRow As DataRow In aWMSBCSProjectTaskTable.Rows
                Dim aAcWMSBCSProjectMID As String = aDataRow.Item("AcWMSBCSProjectMID").ToString
                Dim aAcWMSBCSTaskMID As String = aDataRow.Item("AcWMSBCSTaskMID").ToString
                Dim aAcCompanyID As String = aDataRow.Item("AcCompanyID").ToString
                Dim aExportPath As String = aDataRow.Item("FileExportDirectory").ToString
                Dim aImportPath As String = aDataRow.Item("FileImportDirectory").ToString
                Dim aIsImportFileByWMSCompanyCode As String = aDataRow.Item("IsImportFileByWMSCompanyCode").ToString
                ' A DBNull company code becomes "" before it reaches the manager.
                Dim aWMSCompanyCode As String = aDataRow.Item("WMSCompanyCode").ToString

                Try
                    Dim aWMSBCSTaskManager As WMSBCSTaskManager
                    aWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    aWMSBCSTaskManager.AcCompanyID = aAcCompanyID
                    aWMSBCSTaskManager.AcWMSBCSProjectMID = aAcWMSBCSProjectMID
                    aWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    aWMSBCSTaskManager.lblProgress = lblProgress
                    aWMSBCSTaskManager.pbarMaster = pbarMaster
                    aWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    aWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    aWMSBCSTaskManager.ExportPath = aExportPath
                    aWMSBCSTaskManager.ImportPath = aImportPath
                    aWMSBCSTaskManager.IsImportFileByWMSCompanyCode = aIsImportFileByWMSCompanyCode
                    aWMSBCSTaskManager.WMSCompanyCode = aWMSCompanyCode
                    ' Every property, including both import-only settings, is set before this
                    ' call.
                    aWMSBCSTaskManager.DoTask_IMP_STOCK_TRANSFER_ZALVENIX()
                    ' Returns the manager's log to the class, so the next row and the caller see
                    ' this task's entries.
                    SyncErrorLog = aWMSBCSTaskManager.SyncErrorLog
                    aWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim aErrorMessage As String
                    aErrorMessage = "Failed to import from WMS"
                    SyncErrorLog.AppendLine(aErrorMessage)
                    ' A failure here stops the rows after it and makes the method return False.
                    Throw New Exception(aErrorMessage)
                End Try
            Next

            aResult = True
        Catch ex As Exception
            aResult = False
        Finally
            'Close SQL Connection
            aSQLConnection.Close()
        End Try

        ' True means every row returned by the procedure was processed without an exception.
        Return aResult
    End Function

#End Region

End Class

' Runs WMS import tasks in batches. Each public function handles one task kind: it asks the
' pfGetWMSBCSProjectTaskAsForActiveAutoTask stored procedure for every project row set up for that
' task, then drives a fresh WMSBCSTaskManager for each row. Each manager gets the row's company,
' project, folders and WMS company code, plus this class's trigger method, progress label,
' progress bar and error log. Its SyncErrorLog is read back after the task. The first project that
' throws ends the pass, and the function returns False instead of passing the error on. It returns
' True only when every returned row completed, and the lookup connection is closed in Finally on
' every path.
Imports System.Data.SqlClient
Imports DevExpress.XtraSpreadsheet.Commands

Partial Public Class SmartSyncManager


    ''' <summary>
    ''' Imports every project the procedure returns for the WMSBCS_IMP_STOCK_TRANSFER_WLT key.
    ''' Unlike the other functions here, its failure line keeps the project ID and the full
    ''' exception text. It also uses blnProjectLogged so that a project failure that is already
    ''' logged is not logged again as a lookup failure.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_TRANSFER_WLT() As Boolean
        Dim blnRet As Boolean = False
        Dim dtWMSBCSTask As New DataTable
        ' Set just before a project failure is rethrown. The outer Catch reads it to tell an
        ' already-logged project failure from a failed Open or Fill.
        Dim blnProjectLogged As Boolean = False

        ' This connection serves only the task lookup; each manager is built from FAcDBConnection
        ' instead. It stays open while all projects run, until Finally closes it.
        Dim cnn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            cnn.Open()
            Dim strSQL As String
            strSQL = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' CommandTimeout is in seconds, so the lookup may run up to ten minutes before
                ' SqlClient throws, and that exception lands in the outer Catch.
                da.SelectCommand.CommandTimeout = 600
                ' The enum member's name is the filter value. One row comes back for each
                ' configured project. With zero rows the loop never runs and the function returns
                ' True.
                da.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSFER_WLT.ToString)
                da.Fill(dtWMSBCSTask)
            End Using

            ' Rows run one after another in the order the procedure returns them. A project that
            ' already ran is not undone when a later one throws.
            For Each drWMSBCSTask As DataRow In dtWMSBCSTask.Rows
                Dim strAcWMSBCSProjectMID As String = drWMSBCSTask("AcWMSBCSProjectMID").ToString
                Dim strAcWMSBCSTaskMID As String = drWMSBCSTask("AcWMSBCSTaskMID").ToString
                Dim strAcCompanyID As String = drWMSBCSTask("AcCompanyID").ToString
                Dim strExportPath As String = drWMSBCSTask("FileExportDirectory").ToString
                Dim strImportPath As String = drWMSBCSTask("FileImportDirectory").ToString
                ' Kept as the column's ToString text and handed to the manager unchanged. No
                ' conversion to Boolean happens here.
                Dim strIsImpFileByWMSCpyCode As String = drWMSBCSTask("IsImportFileByWMSCompanyCode").ToString
                Dim strWMSCompanyCode As String = drWMSBCSTask("WMSCompanyCode").ToString
                Try
                    ' A new manager for each row means no path, code or company setting carries
                    ' over from the previous project.
                    Dim myWMS As New WMSBCSTaskManager(FAcDBConnection)
                    myWMS.AcCompanyID = strAcCompanyID
                    myWMS.AcWMSBCSProjectMID = strAcWMSBCSProjectMID
                    ' The trigger method, label and progress bar this class holds are passed on,
                    ' so the task reports through the same objects.
                    myWMS.MySyncTriggerMethod = MySyncTriggerMethod
                    myWMS.lblProgress = lblProgress
                    myWMS.pbarMaster = pbarMaster
                    ' The log goes in before the task runs and is read back after it, so both
                    ' sides work with one log through the call.
                    myWMS.SyncErrorLog = SyncErrorLog
                    myWMS.SyncBy = "PROCESS MANAGER"
                    myWMS.ExportPath = strExportPath
                    myWMS.ImportPath = strImportPath
                    myWMS.IsImportFileByWMSCompanyCode = strIsImpFileByWMSCpyCode
                    myWMS.WMSCompanyCode = strWMSCompanyCode
                    ' Every property above must be assigned before this call, because it is the
                    ' only call that uses them.
                    myWMS.DoTask_IMP_STOCK_TRANSFER_WLT()
                    ' Reading the log back leaves this class holding whichever log object the
                    ' manager ends with, so later rows and callers see its entries. This step is
                    ' skipped when the task throws.
                    SyncErrorLog = myWMS.SyncErrorLog
                    myWMS = Nothing
                Catch ex As Exception
                    ' The logged text names the project that failed and the error it raised.
                    Dim eMsg As String = "Failed to import from WMS for project " & strAcWMSBCSProjectMID & ": " & ex.ToString
                    ' The read-back above was skipped, so this line goes into the log object this
                    ' class already held.
                    SyncErrorLog.AppendLine(eMsg)
                    blnProjectLogged = True
                    ' Passing ex as the inner exception keeps the original chain. The throw only
                    ' leaves the loop: the outer Catch takes it, so no later rows run.
                    Throw New Exception(eMsg, ex)
                End Try
            Next

            ' Reached only when the lookup and every row's task finished without throwing.
            blnRet = True

        Catch ex As Exception
            ' Both lookup errors and rethrown project failures end here and are not passed on. A
            ' failed lookup is written to SyncErrorLog before False is returned.
            If Not blnProjectLogged Then SyncErrorLog.AppendLine("Failed to read WMS tasks: " & ex.ToString)
            ' Whatever the cause, the caller sees only False and must check SyncErrorLog for
            ' details.
            blnRet = False
        Finally
            ' Runs after success, a lookup failure or a project failure alike, so the connection
            ' is never left open by this method.
            cnn.Close()
        End Try

        Return blnRet

    End Function

    ''' <summary>
    ''' Same lookup-and-loop flow for the WMSBCS_IMP_STOCK_TRANSIT_IBTC key, ending in
    ''' DoTask_IMP_STOCK_TRANSIT_IBTC for each row. A project failure logs only a fixed message. A
    ''' failed lookup or connection adds nothing to the log, and both cases return False.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_TRANSIT_IBTC() As Boolean
        Dim blnRet As Boolean = False
        Dim dtWMSBCSTask As New DataTable

        ' Only the lookup uses this connection; it stays open across the whole loop and is closed
        ' in Finally.
        Dim cnn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            cnn.Open()
            Dim strSQL As String
            strSQL = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The enum name is the only filter, so the procedure decides which projects and
                ' companies take part.
                da.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSIT_IBTC.ToString)
                da.Fill(dtWMSBCSTask)
            End Using

            ' Projects run in returned order; the first one that throws stops the loop.
            For Each drWMSBCSTask As DataRow In dtWMSBCSTask.Rows
                Dim strAcWMSBCSProjectMID As String = drWMSBCSTask("AcWMSBCSProjectMID").ToString
                Dim strAcWMSBCSTaskMID As String = drWMSBCSTask("AcWMSBCSTaskMID").ToString
                Dim strAcCompanyID As String = drWMSBCSTask("AcCompanyID").ToString
                Dim strExportPath As String = drWMSBCSTask("FileExportDirectory").ToString
                Dim strImportPath As String = drWMSBCSTask("FileImportDirectory").ToString
                Dim strIsImpFileByWMSCpyCode As String = drWMSBCSTask("IsImportFileByWMSCompanyCode").ToString
                Dim strWMSCompanyCode As String = drWMSBCSTask("WMSCompanyCode").ToString
                Try
                    Dim myWMS As New WMSBCSTaskManager(FAcDBConnection)
                    myWMS.AcCompanyID = strAcCompanyID
                    myWMS.AcWMSBCSProjectMID = strAcWMSBCSProjectMID
                    myWMS.MySyncTriggerMethod = MySyncTriggerMethod
                    myWMS.lblProgress = lblProgress
                    myWMS.pbarMaster = pbarMaster
                    ' The log is shared with the manager for the call and picked up again
                    ' afterwards.
                    myWMS.SyncErrorLog = SyncErrorLog
                    myWMS.SyncBy = "PROCESS MANAGER"
                    myWMS.ExportPath = strExportPath
                    myWMS.ImportPath = strImportPath
                    myWMS.IsImportFileByWMSCompanyCode = strIsImpFileByWMSCpyCode
                    myWMS.WMSCompanyCode = strWMSCompanyCode
                    myWMS.DoTask_IMP_STOCK_TRANSIT_IBTC()
                    ' Skipped on failure, so the catch below writes to this class's current log.
                    SyncErrorLog = myWMS.SyncErrorLog
                    myWMS = Nothing
                Catch ex As Exception
                    ' The message names no project and keeps nothing of ex, so the log shows only
                    ' that some project in this pass failed.
                    Dim eMsg As String = "Failed to import from WMS"
                    SyncErrorLog.AppendLine(eMsg)
                    ' This exception has no inner exception. The outer Catch absorbs it and
                    ' returns False, and the remaining rows are not processed.
                    Throw New Exception(eMsg)
                End Try
            Next

            blnRet = True

        Catch ex As Exception
            ' Nothing is logged here, so a failed Open or Fill returns False with no entry added
            ' to SyncErrorLog.
            blnRet = False
        Finally
            cnn.Close()
        End Try

        Return blnRet

    End Function


    ''' <summary>
    ''' Runs the WMSBCS_IMP_STOCK_TRANSIT_PR task for every project the procedure returns, calling
    ''' DoTask_IMP_STOCK_TRANSIT_PR on a fresh manager for each one. A failure is handled the same
    ''' way as in the IBTC function.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_TRANSIT_PR() As Boolean
        Dim blnRet As Boolean = False
        Dim dtWMSBCSTask As New DataTable

        Dim cnn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            cnn.Open()
            Dim strSQL As String
            strSQL = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' Row selection depends only on this enum name; with no rows the loop is skipped
                ' and True comes back.
                da.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSIT_PR.ToString)
                da.Fill(dtWMSBCSTask)
            End Using

            For Each drWMSBCSTask As DataRow In dtWMSBCSTask.Rows
                Dim strAcWMSBCSProjectMID As String = drWMSBCSTask("AcWMSBCSProjectMID").ToString
                Dim strAcWMSBCSTaskMID As String = drWMSBCSTask("AcWMSBCSTaskMID").ToString
                Dim strAcCompanyID As String = drWMSBCSTask("AcCompanyID").ToString
                Dim strExportPath As String = drWMSBCSTask("FileExportDirectory").ToString
                Dim strImportPath As String = drWMSBCSTask("FileImportDirectory").ToString
                Dim strIsImpFileByWMSCpyCode As String = drWMSBCSTask("IsImportFileByWMSCompanyCode").ToString
                Dim strWMSCompanyCode As String = drWMSBCSTask("WMSCompanyCode").ToString
                Try
                    Dim myWMS As New WMSBCSTaskManager(FAcDBConnection)
                    myWMS.AcCompanyID = strAcCompanyID
                    myWMS.AcWMSBCSProjectMID = strAcWMSBCSProjectMID
                    myWMS.MySyncTriggerMethod = MySyncTriggerMethod
                    myWMS.lblProgress = lblProgress
                    myWMS.pbarMaster = pbarMaster
                    ' The log handed over here is read back after the task, so entries the manager
                    ' adds stay visible.
                    myWMS.SyncErrorLog = SyncErrorLog
                    myWMS.SyncBy = "PROCESS MANAGER"
                    myWMS.ExportPath = strExportPath
                    myWMS.ImportPath = strImportPath
                    myWMS.IsImportFileByWMSCompanyCode = strIsImpFileByWMSCpyCode
                    myWMS.WMSCompanyCode = strWMSCompanyCode
                    ' All settings above must be in place first; a throw here sends control to the
                    ' catch below.
                    myWMS.DoTask_IMP_STOCK_TRANSIT_PR()
                    SyncErrorLog = myWMS.SyncErrorLog
                    myWMS = Nothing
                Catch ex As Exception
                    Dim eMsg As String = "Failed to import from WMS"
                    SyncErrorLog.AppendLine(eMsg)
                    ' Leaving the loop this way ends the pass; the outer Catch turns it into a
                    ' False result.
                    Throw New Exception(eMsg)
                End Try
            Next

            blnRet = True

        Catch ex As Exception
            ' A lookup failure also ends here, with no log entry.
            blnRet = False
        Finally
            cnn.Close()
        End Try

        Return blnRet

    End Function


    ''' <summary>
    ''' Same flow as DoProcess_WMSBCS_IMP_STOCK_TRANSFER_WLT, for the stock-in-transit ZALVENIX task.
    ''' The first project that throws ends the pass and makes the result False.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_TRANSIT_ZALVENIX() As Boolean
        ' False until the loop ends normally, so any exception leaves it False.
        Dim blnRet As Boolean = False
        Dim dtWMSBCSTask As New DataTable

        Dim cnn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            cnn.Open()
            Dim strSQL As String
            strSQL = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' Sends "WMSBCS_IMP_STOCK_TRANSIT_ZALVENIX" as the task key.
                da.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSIT_ZALVENIX.ToString)
                da.Fill(dtWMSBCSTask)
            End Using

            ' A failure on one project leaves earlier projects' work in place and skips the rest.
            For Each drWMSBCSTask As DataRow In dtWMSBCSTask.Rows
                Dim strAcWMSBCSProjectMID As String = drWMSBCSTask("AcWMSBCSProjectMID").ToString
                Dim strAcWMSBCSTaskMID As String = drWMSBCSTask("AcWMSBCSTaskMID").ToString
                Dim strAcCompanyID As String = drWMSBCSTask("AcCompanyID").ToString
                Dim strExportPath As String = drWMSBCSTask("FileExportDirectory").ToString
                Dim strImportPath As String = drWMSBCSTask("FileImportDirectory").ToString
                Dim strIsImpFileByWMSCpyCode As String = drWMSBCSTask("IsImportFileByWMSCompanyCode").ToString
                Dim strWMSCompanyCode As String = drWMSBCSTask("WMSCompanyCode").ToString
                Try
                    Dim myWMS As New WMSBCSTaskManager(FAcDBConnection)
                    myWMS.AcCompanyID = strAcCompanyID
                    myWMS.AcWMSBCSProjectMID = strAcWMSBCSProjectMID
                    myWMS.MySyncTriggerMethod = MySyncTriggerMethod
                    myWMS.lblProgress = lblProgress
                    myWMS.pbarMaster = pbarMaster
                    myWMS.SyncErrorLog = SyncErrorLog
                    myWMS.SyncBy = "PROCESS MANAGER"
                    myWMS.ExportPath = strExportPath
                    myWMS.ImportPath = strImportPath
                    myWMS.IsImportFileByWMSCompanyCode = strIsImpFileByWMSCpyCode
                    myWMS.WMSCompanyCode = strWMSCompanyCode
                    myWMS.DoTask_IMP_STOCK_TRANSIT_ZALVENIX()
                    ' Skipped when the task throws, so a failure does not change which log object
                    ' this class holds.
                    SyncErrorLog = myWMS.SyncErrorLog
                    myWMS = Nothing
                Catch ex As Exception
                    Dim eMsg As String = "Failed to import from WMS"
                    SyncErrorLog.AppendLine(eMsg)
                    ' Only the fixed text goes into the log and into this exception; the project
                    ' ID and the cause are not recorded.
                    Throw New Exception(eMsg)
                End Try
            Next

            blnRet = True

        Catch ex As Exception
            ' Also covers Open and Fill failures, which add no log line.
            blnRet = False
        Finally
            cnn.Close()
        End Try

        Return blnRet

    End Function

    ''' <summary>
    ''' Same flow for the WMSBCS_IMP_SUPPLIER_GRN key, calling DoTask_IMP_SUPPLIER_GRN for each
    ''' project row. The result is False on the first failure, and True when every row finishes or
    ''' no rows come back.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_SUPPLIER_GRN() As Boolean
        Dim blnRet As Boolean = False
        Dim dtWMSBCSTask As New DataTable

        Dim cnn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            cnn.Open()
            Dim strSQL As String
            strSQL = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The task key is the enum member's name, as in the other functions.
                da.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_SUPPLIER_GRN.ToString)
                da.Fill(dtWMSBCSTask)
            End Using

            For Each drWMSBCSTask As DataRow In dtWMSBCSTask.Rows
                Dim strAcWMSBCSProjectMID As String = drWMSBCSTask("AcWMSBCSProjectMID").ToString
                Dim strAcWMSBCSTaskMID As String = drWMSBCSTask("AcWMSBCSTaskMID").ToString
                Dim strAcCompanyID As String = drWMSBCSTask("AcCompanyID").ToString
                Dim strExportPath As String = drWMSBCSTask("FileExportDirectory").ToString
                Dim strImportPath As String = drWMSBCSTask("FileImportDirectory").ToString
                Dim strIsImpFileByWMSCpyCode As String = drWMSBCSTask("IsImportFileByWMSCompanyCode").ToString
                Dim strWMSCompanyCode As String = drWMSBCSTask("WMSCompanyCode").ToString
                Try
                    Dim myWMS As New WMSBCSTaskManager(FAcDBConnection)
                    myWMS.AcCompanyID = strAcCompanyID
                    myWMS.AcWMSBCSProjectMID = strAcWMSBCSProjectMID
                    myWMS.MySyncTriggerMethod = MySyncTriggerMethod
                    myWMS.lblProgress = lblProgress
                    myWMS.pbarMaster = pbarMaster
                    ' Shared by the manager during the task and read back below.
                    myWMS.SyncErrorLog = SyncErrorLog
                    myWMS.SyncBy = "PROCESS MANAGER"
                    myWMS.ExportPath = strExportPath
                    myWMS.ImportPath = strImportPath
                    myWMS.IsImportFileByWMSCompanyCode = strIsImpFileByWMSCpyCode
                    myWMS.WMSCompanyCode = strWMSCompanyCode
                    myWMS.DoTask_IMP_SUPPLIER_GRN()
                    SyncErrorLog = myWMS.SyncErrorLog
                    myWMS = Nothing
                Catch ex As Exception
                    Dim eMsg As String = "Failed to import from WMS"
                    SyncErrorLog.AppendLine(eMsg)
                    ' The outer Catch absorbs this, so callers never receive it.
                    Throw New Exception(eMsg)
                End Try
            Next

            blnRet = True

        Catch ex As Exception
            blnRet = False
        Finally
            cnn.Close()
        End Try

        Return blnRet

    End Function

    ''' <summary>
    ''' Same flow for the WMSBCS_IMP_SUPPLIER_GRTN_RTS key, calling DoTask_IMP_SUPPLIER_GRTN_RTS for
    ''' each row. The first project failure is logged with the fixed text, and False is returned.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_SUPPLIER_GRTN_RTS() As Boolean
        Dim blnRet As Boolean = False
        Dim dtWMSBCSTask As New DataTable

        Dim cnn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            cnn.Open()
            Dim strSQL As String
            strSQL = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                da.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_SUPPLIER_GRTN_RTS.ToString)
                da.Fill(dtWMSBCSTask)
            End Using

            ' Rows are handled in order, and one failing row stops the rest.
            For Each drWMSBCSTask As DataRow In dtWMSBCSTask.Rows
                Dim strAcWMSBCSProjectMID As String = drWMSBCSTask("AcWMSBCSProjectMID").ToString
                Dim strAcWMSBCSTaskMID As String = drWMSBCSTask("AcWMSBCSTaskMID").ToString
                Dim strAcCompanyID As String = drWMSBCSTask("AcCompanyID").ToString
                Dim strExportPath As String = drWMSBCSTask("FileExportDirectory").ToString
                Dim strImportPath As String = drWMSBCSTask("FileImportDirectory").ToString
                Dim strIsImpFileByWMSCpyCode As String = drWMSBCSTask("IsImportFileByWMSCompanyCode").ToString
                Dim strWMSCompanyCode As String = drWMSBCSTask("WMSCompanyCode").ToString
                Try
                    Dim myWMS As New WMSBCSTaskManager(FAcDBConnection)
                    myWMS.AcCompanyID = strAcCompanyID
                    myWMS.AcWMSBCSProjectMID = strAcWMSBCSProjectMID
                    myWMS.MySyncTriggerMethod = MySyncTriggerMethod
                    myWMS.lblProgress = lblProgress
                    myWMS.pbarMaster = pbarMaster
                    myWMS.SyncErrorLog = SyncErrorLog
                    myWMS.SyncBy = "PROCESS MANAGER"
                    myWMS.ExportPath = strExportPath
                    myWMS.ImportPath = strImportPath
                    myWMS.IsImportFileByWMSCompanyCode = strIsImpFileByWMSCpyCode
                    myWMS.WMSCompanyCode = strWMSCompanyCode
                    ' Each row's own company, project, folders and WMS code are set on the manager
                    ' just before this call.
                    myWMS.DoTask_IMP_SUPPLIER_GRTN_RTS()
                    SyncErrorLog = myWMS.SyncErrorLog
                    myWMS = Nothing
                Catch ex As Exception
                    Dim eMsg As String = "Failed to import from WMS"
                    SyncErrorLog.AppendLine(eMsg)
                    Throw New Exception(eMsg)
                End Try
            Next

            blnRet = True

        Catch ex As Exception
            ' The same outcome covers connection, lookup and project failures.
            blnRet = False
        Finally
            cnn.Close()
        End Try

        Return blnRet

    End Function

    ''' <summary>
    ''' Same flow for the WMSBCS_IMP_SUPPLIER_PR_ORP key, ending in DoTask_IMP_SUPPLIER_PR_ORP for
    ''' each project row.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_SUPPLIER_PR_ORP() As Boolean
        Dim blnRet As Boolean = False
        Dim dtWMSBCSTask As New DataTable

        Dim cnn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            cnn.Open()
            Dim strSQL As String
            strSQL = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                da.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_SUPPLIER_PR_ORP.ToString)
                da.Fill(dtWMSBCSTask)
            End Using

            ' With zero rows nothing runs, and the function still returns True.
            For Each drWMSBCSTask As DataRow In dtWMSBCSTask.Rows
                Dim strAcWMSBCSProjectMID As String = drWMSBCSTask("AcWMSBCSProjectMID").ToString
                Dim strAcWMSBCSTaskMID As String = drWMSBCSTask("AcWMSBCSTaskMID").ToString
                Dim strAcCompanyID As String = drWMSBCSTask("AcCompanyID").ToString
                Dim strExportPath As String = drWMSBCSTask("FileExportDirectory").ToString
                Dim strImportPath As String = drWMSBCSTask("FileImportDirectory").ToString
                Dim strIsImpFileByWMSCpyCode As String = drWMSBCSTask("IsImportFileByWMSCompanyCode").ToString
                Dim strWMSCompanyCode As String = drWMSBCSTask("WMSCompanyCode").ToString
                Try
                    Dim myWMS As New WMSBCSTaskManager(FAcDBConnection)
                    myWMS.AcCompanyID = strAcCompanyID
                    myWMS.AcWMSBCSProjectMID = strAcWMSBCSProjectMID
                    myWMS.MySyncTriggerMethod = MySyncTriggerMethod
                    myWMS.lblProgress = lblProgress
                    myWMS.pbarMaster = pbarMaster
                    myWMS.SyncErrorLog = SyncErrorLog
                    myWMS.SyncBy = "PROCESS MANAGER"
                    myWMS.ExportPath = strExportPath
                    myWMS.ImportPath = strImportPath
                    myWMS.IsImportFileByWMSCompanyCode = strIsImpFileByWMSCpyCode
                    myWMS.WMSCompanyCode = strWMSCompanyCode
                    myWMS.DoTask_IMP_SUPPLIER_PR_ORP()
                    ' After a successful task, this class keeps the manager's log object for the
                    ' next row.
                    SyncErrorLog = myWMS.SyncErrorLog
                    myWMS = Nothing
                Catch ex As Exception
                    Dim eMsg As String = "Failed to import from WMS"
                    SyncErrorLog.AppendLine(eMsg)
                    ' This throw is what stops the remaining projects in this pass.
                    Throw New Exception(eMsg)
                End Try
            Next

            blnRet = True

        Catch ex As Exception
            blnRet = False
        Finally
            cnn.Close()
        End Try

        Return blnRet

    End Function

    ''' <summary>
    ''' Same flow for the WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO key, calling
    ''' DoTask_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO for each project. The first failure ends the pass
    ''' with False.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO() As Boolean
        Dim blnRet As Boolean = False
        Dim dtWMSBCSTask As New DataTable

        Dim cnn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            cnn.Open()
            Dim strSQL As String
            strSQL = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' Sends "WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO" as the task key.
                da.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO.ToString)
                da.Fill(dtWMSBCSTask)
            End Using

            ' Each row gets its own manager, and rows run in order until one throws.
            For Each drWMSBCSTask As DataRow In dtWMSBCSTask.Rows
                Dim strAcWMSBCSProjectMID As String = drWMSBCSTask("AcWMSBCSProjectMID").ToString
                Dim strAcWMSBCSTaskMID As String = drWMSBCSTask("AcWMSBCSTaskMID").ToString
                Dim strAcCompanyID As String = drWMSBCSTask("AcCompanyID").ToString
                Dim strExportPath As String = drWMSBCSTask("FileExportDirectory").ToString
                Dim strImportPath As String = drWMSBCSTask("FileImportDirectory").ToString
                Dim strIsImpFileByWMSCpyCode As String = drWMSBCSTask("IsImportFileByWMSCompanyCode").ToString
                Dim strWMSCompanyCode As String = drWMSBCSTask("WMSCompanyCode").ToString
                Try
                    Dim myWMS As New WMSBCSTaskManager(FAcDBConnection)
                    myWMS.AcCompanyID = strAcCompanyID
                    myWMS.AcWMSBCSProjectMID = strAcWMSBCSProjectMID
                    myWMS.MySyncTriggerMethod = MySyncTriggerMethod
                    myWMS.lblProgress = lblProgress
                    myWMS.pbarMaster = pbarMaster
                    myWMS.SyncErrorLog = SyncErrorLog
                    myWMS.SyncBy = "PROCESS MANAGER"
                    myWMS.ExportPath = strExportPath
                    myWMS.ImportPath = strImportPath
                    myWMS.IsImportFileByWMSCompanyCode = strIsImpFileByWMSCpyCode
                    myWMS.WMSCompanyCode = strWMSCompanyCode
                    myWMS.DoTask_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO()
                    SyncErrorLog = myWMS.SyncErrorLog
                    myWMS = Nothing
                Catch ex As Exception
                    Dim eMsg As String = "Failed to import from WMS"
                    SyncErrorLog.AppendLine(eMsg)
                    ' The outer Catch takes this, leaves the result False, and Finally closes the
                    ' lookup connection.
                    Throw New Exception(eMsg)
                End Try
            Next

            blnRet = True

        Catch ex As Exception
            blnRet = False
        Finally
            cnn.Close()
        End Try

        Return blnRet

    End Function

    ''' <summary>
    ''' Same flow for the WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO key, calling
    ''' DoTask_IMP_CUSTOMER_INV_ZALVENIX_INTERCO for each project row.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO() As Boolean
        Dim blnRet As Boolean = False
        Dim dtWMSBCSTask As New DataTable

        Dim cnn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            cnn.Open()
            Dim strSQL As String
            strSQL = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' Sends "WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO" as the task key.
                da.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO.ToString)
                da.Fill(dtWMSBCSTask)
            End Using

            ' Rows run in returned order; one throw stops the pass and skips the rest.
            For Each drWMSBCSTask As DataRow In dtWMSBCSTask.Rows
                Dim strAcWMSBCSProjectMID As String = drWMSBCSTask("AcWMSBCSProjectMID").ToString
                Dim strAcWMSBCSTaskMID As String = drWMSBCSTask("AcWMSBCSTaskMID").ToString
                Dim strAcCompanyID As String = drWMSBCSTask("AcCompanyID").ToString
                Dim strExportPath As String = drWMSBCSTask("FileExportDirectory").ToString
                Dim strImportPath As String = drWMSBCSTask("FileImportDirectory").ToString
                Dim strIsImpFileByWMSCpyCode As String = drWMSBCSTask("IsImportFileByWMSCompanyCode").ToString
                Dim strWMSCompanyCode As String = drWMSBCSTask("WMSCompanyCode").ToString
                Try
                    Dim myWMS As New WMSBCSTaskManager(FAcDBConnection)
                    myWMS.AcCompanyID = strAcCompanyID
                    myWMS.AcWMSBCSProjectMID = strAcWMSBCSProjectMID
                    myWMS.MySyncTriggerMethod = MySyncTriggerMethod
                    myWMS.lblProgress = lblProgress
                    myWMS.pbarMaster = pbarMaster
                    myWMS.SyncErrorLog = SyncErrorLog
                    myWMS.SyncBy = "PROCESS MANAGER"
                    myWMS.ExportPath = strExportPath
                    myWMS.ImportPath = strImportPath
                    myWMS.IsImportFileByWMSCompanyCode = strIsImpFileByWMSCpyCode
                    myWMS.WMSCompanyCode = strWMSCompanyCode
                    ' Uses the properties set just above for this row; the next row gets a new
                    ' manager.
                    myWMS.DoTask_IMP_CUSTOMER_INV_ZALVENIX_INTERCO()
                    SyncErrorLog = myWMS.SyncErrorLog
                    myWMS = Nothing
                Catch ex As Exception
                    Dim eMsg As String = "Failed to import from WMS"
                    SyncErrorLog.AppendLine(eMsg)
                    ' Carries only the fixed text, and the outer Catch below turns it into a False
                    ' result.
                    Throw New Exception(eMsg)
                End Try
            Next

            blnRet = True

        Catch ex As Exception
            ' A failed Open or Fill also ends here, with no log entry.
            blnRet = False
        Finally
            cnn.Close()
        End Try

        Return blnRet

    End Function


End Class

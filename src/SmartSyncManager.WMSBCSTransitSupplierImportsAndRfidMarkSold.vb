' Runs scheduled import jobs that pull warehouse data in for each project configured for a given
' task, plus one job that posts mark-sold updates for RFID projects. Every job method follows the
' same path: call a stored procedure with the task's enum name to get the project rows, build a
' new task manager for each row, copy that row's settings and this class's progress controls,
' trigger method and error log into it, then run one task method. SyncErrorLog is the state shared
' across all of them. Each per-row manager is given it, and any exception is appended to it before
' the job returns False. Rows run in the order the procedure returns them, and the first failing
' row stops the rest.
Imports ValbeRo.SmartSyncBase
Imports ValbeRo.SmartSyncGrabFoodManager

Partial Public Class SmartSyncManager

#Region "Private Class Members Declaration"

#End Region

#Region "WMSBCS"
    ''' <summary>
    ''' Returns True when the procedure ran and every returned project row finished its stock
    ''' transit IBTC task. That includes zero rows, because the loop then does nothing. Returns
    ''' False after any failure, with the reason appended to SyncErrorLog. Exceptions from the query
    ''' and from the rows are caught here rather than passed to the caller.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_TRANSIT_IBTC() As Boolean
        ' Starts False and is set True only after the loop ends normally, so every exception path
        ' leaves it False.
        Dim Result As Boolean = False

        Dim Dt As New DataTable
        ' Built outside the Try from the shared connection's string. Creating it does not open it,
        ' so a failed open happens at cn.Open inside the Try and is caught there.
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            ' Opened before Fill. Because the connection is already open, SqlDataAdapter.Fill
            ' leaves it open instead of closing it, which is why the Finally has to close it.
            cn.Open()

            ' All WMSBCS jobs here call the same procedure. Only the task ID parameter decides
            ' which project rows come back.
            Dim query As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(query, cn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The value is in seconds, so 600 gives the procedure ten minutes. A timeout makes
                ' Fill throw, and the outer Catch logs the provider's message without any prefix.
                adapter.SelectCommand.CommandTimeout = 600
                ' Enum ToString yields the member name, here "WMSBCS_IMP_STOCK_TRANSIT_IBTC", and
                ' that text is the value the procedure filters on.
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSIT_IBTC.ToString)
                ' One row per configured project. If no rows come back, the job skips straight to
                ' Result = True.
                adapter.Fill(Dt)
            End Using


            ' cn stays open for the whole loop and is closed only in the Finally. The task
            ' managers receive FAcDBConnection, not cn.
            For Each DR As DataRow In Dt.Rows

                ' ToString turns a DBNull column into an empty string, so a null path or company
                ' code reaches the manager as "". A missing column throws here, outside the inner
                ' Try, so the outer Catch logs it and the job returns False.
                Dim myAcWMSBCSProjectMID As String = DR.Item("AcWMSBCSProjectMID").ToString
                Dim myAcWMSBCSTaskMID As String = DR.Item("AcWMSBCSTaskMID").ToString
                Dim myAcCompanyID As String = DR.Item("AcCompanyID").ToString
                Dim myExportPath As String = DR.Item("FileExportDirectory").ToString
                Dim myImportPath As String = DR.Item("FileImportDirectory").ToString
                ' Kept as text and not parsed here. The manager gets whatever the column's
                ' ToString produces, for example "True" if the column holds a Boolean true.
                Dim myIsImportFileByWMSCompanyCode As String = DR.Item("IsImportFileByWMSCompanyCode").ToString
                Dim myWMSCompanyCode As String = DR.Item("WMSCompanyCode").ToString

                ' Perform sync logic here, using the parameters above

                Try

                    ' A new manager for each row, so paths, company code and project ID from one
                    ' row cannot carry over into the next. It is given the FAcDBConnection object,
                    ' not the open cn.
                    Dim WMSBCSTaskMngr As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskMngr.AcCompanyID = myAcCompanyID
                    WMSBCSTaskMngr.AcWMSBCSProjectMID = myAcWMSBCSProjectMID
                    WMSBCSTaskMngr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    ' The same label and progress bar go to every row's manager, so each project's
                    ' progress shows on the same controls in turn.
                    WMSBCSTaskMngr.lblProgress = Me.lblProgress
                    WMSBCSTaskMngr.pbarMaster = Me.pbarMaster
                    ' Handed over before the task runs and read back after it, so the task works
                    ' against the log this class holds.
                    WMSBCSTaskMngr.SyncErrorLog = Me.SyncErrorLog
                    ' A fixed label for automated runs, used by every job in this class.
                    WMSBCSTaskMngr.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskMngr.ExportPath = myExportPath
                    WMSBCSTaskMngr.ImportPath = myImportPath
                    WMSBCSTaskMngr.IsImportFileByWMSCompanyCode = myIsImportFileByWMSCompanyCode
                    WMSBCSTaskMngr.WMSCompanyCode = myWMSCompanyCode

                    ' Apart from the enum value in the query parameter, this call is the only
                    ' thing that differs between the WMSBCS jobs.
                    WMSBCSTaskMngr.DoTask_IMP_STOCK_TRANSIT_IBTC()

                    ' Takes the manager's log back, so if the task replaced its SyncErrorLog,
                    ' later rows and the outer Catch append to the newer one. If the task throws,
                    ' this line is skipped.
                    Me.SyncErrorLog = WMSBCSTaskMngr.SyncErrorLog

                    WMSBCSTaskMngr = Nothing

                Catch ex As Exception
                    ' Worked example: if the task throws with message "Access denied", the outer
                    ' Catch appends "Failed to import from WMS: Access denied". The original
                    ' exception stays reachable as InnerException.
                    Dim msg As String = "Failed to import from WMS"
                    ' Rethrowing passes control to the outer Catch, so the first failing project
                    ' row ends the loop. Later rows are not run and the job returns False. The
                    ' outer Catch logs this fixed message with ex.Message.
                    Throw New Exception(msg & ": " & ex.Message, ex)
                End Try

            Next

            'Return the result as true here
            Result = True
        Catch ex As Exception
            ' Only the message text is logged, not the stack trace. Row failures carry the "Failed
            ' to import from WMS" prefix. Failures in open, procedure or Fill log the provider's
            ' own message.
            Me.SyncErrorLog.AppendLine(ex.Message)
            'Return the result as False here
            Result = False
        Finally
            ' Runs on both success and failure. Close on a connection that never opened does
            ' nothing, so an open failure is not followed by a second error here.
            cn.Close()
        End Try

        ' The single exit point. The method reports its outcome only through this value and
        ' SyncErrorLog.
        Return Result
    End Function

    ''' <summary>
    ''' Runs the stock transit PR task for each project the procedure returns for it. The connection
    ''' handling, the per-row manager setup, the stop on the first failing row and the True/False
    ''' rules are the same as in the IBTC job.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_TRANSIT_PR() As Boolean
        Dim Result As Boolean = False

        Dim Dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            cn.Open()

            Dim query As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(query, cn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' The PR enum name is sent, so only projects set up for this task are returned.
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSIT_PR.ToString)
                adapter.Fill(Dt)
            End Using


            For Each DR As DataRow In Dt.Rows

                ' A DBNull project ID becomes an empty string here and is still passed on, so this
                ' method does not filter out such a row.
                Dim myAcWMSBCSProjectMID As String = DR.Item("AcWMSBCSProjectMID").ToString
                Dim myAcWMSBCSTaskMID As String = DR.Item("AcWMSBCSTaskMID").ToString
                Dim myAcCompanyID As String = DR.Item("AcCompanyID").ToString
                Dim myExportPath As String = DR.Item("FileExportDirectory").ToString
                Dim myImportPath As String = DR.Item("FileImportDirectory").ToString
                Dim myIsImportFileByWMSCompanyCode As String = DR.Item("IsImportFileByWMSCompanyCode").ToString
                Dim myWMSCompanyCode As String = DR.Item("WMSCompanyCode").ToString

                ' Perform sync logic here, using the parameters above

                Try

                    Dim WMSBCSTaskMngr As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskMngr.AcCompanyID = myAcCompanyID
                    WMSBCSTaskMngr.AcWMSBCSProjectMID = myAcWMSBCSProjectMID
                    WMSBCSTaskMngr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    WMSBCSTaskMngr.lblProgress = Me.lblProgress
                    WMSBCSTaskMngr.pbarMaster = Me.pbarMaster
                    WMSBCSTaskMngr.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskMngr.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskMngr.ExportPath = myExportPath
                    WMSBCSTaskMngr.ImportPath = myImportPath
                    WMSBCSTaskMngr.IsImportFileByWMSCompanyCode = myIsImportFileByWMSCompanyCode
                    WMSBCSTaskMngr.WMSCompanyCode = myWMSCompanyCode

                    ' Runs the PR import for this one project, using the paths and company code
                    ' set just above.
                    WMSBCSTaskMngr.DoTask_IMP_STOCK_TRANSIT_PR()

                    ' Keeps whatever log object the manager ends with, so the next row's manager
                    ' is given that one.
                    Me.SyncErrorLog = WMSBCSTaskMngr.SyncErrorLog

                    WMSBCSTaskMngr = Nothing

                Catch ex As Exception
                    Dim msg As String = "Failed to import from WMS"
                    ' Wrapping keeps the original as InnerException, but the outer Catch logs only
                    ' the combined message text.
                    Throw New Exception(msg & ": " & ex.Message, ex)
                End Try

            Next

            'Return the result as true here
            Result = True
        Catch ex As Exception
            ' A failure here, or in any other job in this class, appends to the same SyncErrorLog,
            ' so a caller that runs several jobs gets all their messages in one log.
            Me.SyncErrorLog.AppendLine(ex.Message)
            'Return the result as False here
            Result = False
        Finally
            ' The connection is closed but never disposed in this method.
            cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same flow and result rules as DoProcess_WMSBCS_IMP_STOCK_TRANSIT_IBTC, but for the stock
    ''' transit ZALVENIX task.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_STOCK_TRANSIT_ZALVENIX() As Boolean
        Dim Result As Boolean = False

        Dim Dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            cn.Open()

            Dim query As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(query, cn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' The ZALVENIX stock transit enum name selects this job's project rows.
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSIT_ZALVENIX.ToString)
                adapter.Fill(Dt)
            End Using


            For Each DR As DataRow In Dt.Rows

                Dim myAcWMSBCSProjectMID As String = DR.Item("AcWMSBCSProjectMID").ToString
                Dim myAcWMSBCSTaskMID As String = DR.Item("AcWMSBCSTaskMID").ToString
                Dim myAcCompanyID As String = DR.Item("AcCompanyID").ToString
                Dim myExportPath As String = DR.Item("FileExportDirectory").ToString
                Dim myImportPath As String = DR.Item("FileImportDirectory").ToString
                Dim myIsImportFileByWMSCompanyCode As String = DR.Item("IsImportFileByWMSCompanyCode").ToString
                Dim myWMSCompanyCode As String = DR.Item("WMSCompanyCode").ToString

                ' Perform sync logic here, using the parameters above

                Try

                    Dim WMSBCSTaskMngr As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskMngr.AcCompanyID = myAcCompanyID
                    WMSBCSTaskMngr.AcWMSBCSProjectMID = myAcWMSBCSProjectMID
                    WMSBCSTaskMngr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    WMSBCSTaskMngr.lblProgress = Me.lblProgress
                    WMSBCSTaskMngr.pbarMaster = Me.pbarMaster
                    WMSBCSTaskMngr.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskMngr.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskMngr.ExportPath = myExportPath
                    WMSBCSTaskMngr.ImportPath = myImportPath
                    WMSBCSTaskMngr.IsImportFileByWMSCompanyCode = myIsImportFileByWMSCompanyCode
                    WMSBCSTaskMngr.WMSCompanyCode = myWMSCompanyCode

                    ' The project rows reach this call one at a time. Each one finishes before the
                    ' next row's manager is built.
                    WMSBCSTaskMngr.DoTask_IMP_STOCK_TRANSIT_ZALVENIX()

                    Me.SyncErrorLog = WMSBCSTaskMngr.SyncErrorLog

                    WMSBCSTaskMngr = Nothing

                Catch ex As Exception
                    Dim msg As String = "Failed to import from WMS"
                    ' Here the message also begins "Failed to import from WMS", so the log text
                    ' alone does not tell which WMSBCS job failed.
                    Throw New Exception(msg & ": " & ex.Message, ex)
                End Try

            Next

            'Return the result as true here
            Result = True
        Catch ex As Exception
            ' Reached either from a rethrown row failure or from a query failure. Either way the
            ' rest of the rows are not run.
            Me.SyncErrorLog.AppendLine(ex.Message)
            'Return the result as False here
            Result = False
        Finally
            cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Runs the supplier GRN import for each project returned for that task. It follows the same
    ''' path as the IBTC job: query, one manager per row, stop at the first failing row, False after
    ''' a logged failure, and True otherwise, including when no rows are returned.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_SUPPLIER_GRN() As Boolean
        Dim Result As Boolean = False

        Dim Dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            cn.Open()

            Dim query As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(query, cn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' Sends the supplier GRN enum name as AcWMSBCSTaskMID.
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_SUPPLIER_GRN.ToString)
                adapter.Fill(Dt)
            End Using


            For Each DR As DataRow In Dt.Rows

                Dim myAcWMSBCSProjectMID As String = DR.Item("AcWMSBCSProjectMID").ToString
                Dim myAcWMSBCSTaskMID As String = DR.Item("AcWMSBCSTaskMID").ToString
                Dim myAcCompanyID As String = DR.Item("AcCompanyID").ToString
                ' The export path is passed even though this job is an import. The manager
                ' receives both directories from the row either way.
                Dim myExportPath As String = DR.Item("FileExportDirectory").ToString
                Dim myImportPath As String = DR.Item("FileImportDirectory").ToString
                Dim myIsImportFileByWMSCompanyCode As String = DR.Item("IsImportFileByWMSCompanyCode").ToString
                Dim myWMSCompanyCode As String = DR.Item("WMSCompanyCode").ToString

                ' Perform sync logic here, using the parameters above

                Try

                    Dim WMSBCSTaskMngr As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskMngr.AcCompanyID = myAcCompanyID
                    WMSBCSTaskMngr.AcWMSBCSProjectMID = myAcWMSBCSProjectMID
                    WMSBCSTaskMngr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    WMSBCSTaskMngr.lblProgress = Me.lblProgress
                    WMSBCSTaskMngr.pbarMaster = Me.pbarMaster
                    WMSBCSTaskMngr.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskMngr.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskMngr.ExportPath = myExportPath
                    WMSBCSTaskMngr.ImportPath = myImportPath
                    WMSBCSTaskMngr.IsImportFileByWMSCompanyCode = myIsImportFileByWMSCompanyCode
                    WMSBCSTaskMngr.WMSCompanyCode = myWMSCompanyCode

                    ' The only job-specific step in this loop body.
                    WMSBCSTaskMngr.DoTask_IMP_SUPPLIER_GRN()

                    Me.SyncErrorLog = WMSBCSTaskMngr.SyncErrorLog

                    WMSBCSTaskMngr = Nothing

                Catch ex As Exception
                    Dim msg As String = "Failed to import from WMS"
                    ' Rethrowing ends the For Each at this row. Projects listed after it wait for
                    ' the next run of this job.
                    Throw New Exception(msg & ": " & ex.Message, ex)
                End Try

            Next

            'Return the result as true here
            Result = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            'Return the result as False here
            Result = False
        Finally
            cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Runs the supplier GRTN RTS import for each project returned for that task. Flow, logging and
    ''' return value match the other WMSBCS jobs in this region.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_SUPPLIER_GRTN_RTS() As Boolean
        Dim Result As Boolean = False

        Dim Dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            cn.Open()

            Dim query As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(query, cn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' Sends the GRTN RTS enum name, so rows set up for other tasks are not returned.
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_SUPPLIER_GRTN_RTS.ToString)
                adapter.Fill(Dt)
            End Using


            For Each DR As DataRow In Dt.Rows

                Dim myAcWMSBCSProjectMID As String = DR.Item("AcWMSBCSProjectMID").ToString
                Dim myAcWMSBCSTaskMID As String = DR.Item("AcWMSBCSTaskMID").ToString
                Dim myAcCompanyID As String = DR.Item("AcCompanyID").ToString
                Dim myExportPath As String = DR.Item("FileExportDirectory").ToString
                Dim myImportPath As String = DR.Item("FileImportDirectory").ToString
                Dim myIsImportFileByWMSCompanyCode As String = DR.Item("IsImportFileByWMSCompanyCode").ToString
                Dim myWMSCompanyCode As String = DR.Item("WMSCompanyCode").ToString

                ' Perform sync logic here, using the parameters above

                Try

                    Dim WMSBCSTaskMngr As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskMngr.AcCompanyID = myAcCompanyID
                    WMSBCSTaskMngr.AcWMSBCSProjectMID = myAcWMSBCSProjectMID
                    WMSBCSTaskMngr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    WMSBCSTaskMngr.lblProgress = Me.lblProgress
                    WMSBCSTaskMngr.pbarMaster = Me.pbarMaster
                    WMSBCSTaskMngr.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskMngr.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskMngr.ExportPath = myExportPath
                    WMSBCSTaskMngr.ImportPath = myImportPath
                    WMSBCSTaskMngr.IsImportFileByWMSCompanyCode = myIsImportFileByWMSCompanyCode
                    WMSBCSTaskMngr.WMSCompanyCode = myWMSCompanyCode

                    ' Runs the GRTN RTS import for the current project row.
                    WMSBCSTaskMngr.DoTask_IMP_SUPPLIER_GRTN_RTS()

                    Me.SyncErrorLog = WMSBCSTaskMngr.SyncErrorLog

                    WMSBCSTaskMngr = Nothing

                Catch ex As Exception
                    Dim msg As String = "Failed to import from WMS"
                    ' Adds the same fixed prefix as the other WMSBCS jobs before the outer Catch
                    ' logs it.
                    Throw New Exception(msg & ": " & ex.Message, ex)
                End Try

            Next

            'Return the result as true here
            Result = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            'Return the result as False here
            Result = False
        Finally
            cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Runs the supplier PR ORP import for each project returned for that task. It shares the
    ''' structure and failure rules of the other WMSBCS jobs.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_SUPPLIER_PR_ORP() As Boolean
        Dim Result As Boolean = False

        Dim Dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            cn.Open()

            Dim query As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(query, cn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' Sends the PR ORP enum name as the task ID.
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_SUPPLIER_PR_ORP.ToString)
                adapter.Fill(Dt)
            End Using


            For Each DR As DataRow In Dt.Rows

                Dim myAcWMSBCSProjectMID As String = DR.Item("AcWMSBCSProjectMID").ToString
                Dim myAcWMSBCSTaskMID As String = DR.Item("AcWMSBCSTaskMID").ToString
                Dim myAcCompanyID As String = DR.Item("AcCompanyID").ToString
                Dim myExportPath As String = DR.Item("FileExportDirectory").ToString
                Dim myImportPath As String = DR.Item("FileImportDirectory").ToString
                Dim myIsImportFileByWMSCompanyCode As String = DR.Item("IsImportFileByWMSCompanyCode").ToString
                Dim myWMSCompanyCode As String = DR.Item("WMSCompanyCode").ToString

                ' Perform sync logic here, using the parameters above

                Try

                    Dim WMSBCSTaskMngr As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskMngr.AcCompanyID = myAcCompanyID
                    WMSBCSTaskMngr.AcWMSBCSProjectMID = myAcWMSBCSProjectMID
                    WMSBCSTaskMngr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    WMSBCSTaskMngr.lblProgress = Me.lblProgress
                    WMSBCSTaskMngr.pbarMaster = Me.pbarMaster
                    WMSBCSTaskMngr.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskMngr.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskMngr.ExportPath = myExportPath
                    WMSBCSTaskMngr.ImportPath = myImportPath
                    WMSBCSTaskMngr.IsImportFileByWMSCompanyCode = myIsImportFileByWMSCompanyCode
                    WMSBCSTaskMngr.WMSCompanyCode = myWMSCompanyCode

                    ' Runs the PR ORP import for this project.
                    WMSBCSTaskMngr.DoTask_IMP_SUPPLIER_PR_ORP()

                    Me.SyncErrorLog = WMSBCSTaskMngr.SyncErrorLog

                    WMSBCSTaskMngr = Nothing

                Catch ex As Exception
                    Dim msg As String = "Failed to import from WMS"
                    Throw New Exception(msg & ": " & ex.Message, ex)
                End Try

            Next

            'Return the result as true here
            Result = True
        Catch ex As Exception
            ' Logs the wrapped or query error, and the job then returns False.
            Me.SyncErrorLog.AppendLine(ex.Message)
            'Return the result as False here
            Result = False
        Finally
            cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same flow and result rules as DoProcess_WMSBCS_IMP_STOCK_TRANSIT_IBTC, but for the
    ''' intercompany supplier GRN ZALVENIX task.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO() As Boolean
        Dim Result As Boolean = False

        Dim Dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            cn.Open()

            Dim query As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(query, cn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' Sends the intercompany supplier GRN ZALVENIX enum name.
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO.ToString)
                adapter.Fill(Dt)
            End Using


            For Each DR As DataRow In Dt.Rows

                Dim myAcWMSBCSProjectMID As String = DR.Item("AcWMSBCSProjectMID").ToString
                Dim myAcWMSBCSTaskMID As String = DR.Item("AcWMSBCSTaskMID").ToString
                Dim myAcCompanyID As String = DR.Item("AcCompanyID").ToString
                Dim myExportPath As String = DR.Item("FileExportDirectory").ToString
                Dim myImportPath As String = DR.Item("FileImportDirectory").ToString
                Dim myIsImportFileByWMSCompanyCode As String = DR.Item("IsImportFileByWMSCompanyCode").ToString
                Dim myWMSCompanyCode As String = DR.Item("WMSCompanyCode").ToString

                ' Perform sync logic here, using the parameters above

                Try

                    Dim WMSBCSTaskMngr As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskMngr.AcCompanyID = myAcCompanyID
                    WMSBCSTaskMngr.AcWMSBCSProjectMID = myAcWMSBCSProjectMID
                    WMSBCSTaskMngr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    WMSBCSTaskMngr.lblProgress = Me.lblProgress
                    WMSBCSTaskMngr.pbarMaster = Me.pbarMaster
                    WMSBCSTaskMngr.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskMngr.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskMngr.ExportPath = myExportPath
                    WMSBCSTaskMngr.ImportPath = myImportPath
                    WMSBCSTaskMngr.IsImportFileByWMSCompanyCode = myIsImportFileByWMSCompanyCode
                    WMSBCSTaskMngr.WMSCompanyCode = myWMSCompanyCode

                    ' Runs the intercompany GRN import for this project row.
                    WMSBCSTaskMngr.DoTask_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO()

                    Me.SyncErrorLog = WMSBCSTaskMngr.SyncErrorLog

                    WMSBCSTaskMngr = Nothing

                Catch ex As Exception
                    Dim msg As String = "Failed to import from WMS"
                    ' Wrapped with the same WMS prefix, so the caller sees a False result plus one
                    ' log line.
                    Throw New Exception(msg & ": " & ex.Message, ex)
                End Try

            Next

            'Return the result as true here
            Result = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            'Return the result as False here
            Result = False
        Finally
            cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same flow and result rules as DoProcess_WMSBCS_IMP_STOCK_TRANSIT_IBTC, but for the
    ''' intercompany customer invoice ZALVENIX task.
    ''' </summary>
    Public Function DoProcess_WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO() As Boolean
        Dim Result As Boolean = False

        Dim Dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            cn.Open()

            Dim query As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(query, cn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' Sends the intercompany customer invoice ZALVENIX enum name.
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO.ToString)
                adapter.Fill(Dt)
            End Using


            For Each DR As DataRow In Dt.Rows

                Dim myAcWMSBCSProjectMID As String = DR.Item("AcWMSBCSProjectMID").ToString
                Dim myAcWMSBCSTaskMID As String = DR.Item("AcWMSBCSTaskMID").ToString
                Dim myAcCompanyID As String = DR.Item("AcCompanyID").ToString
                Dim myExportPath As String = DR.Item("FileExportDirectory").ToString
                Dim myImportPath As String = DR.Item("FileImportDirectory").ToString
                Dim myIsImportFileByWMSCompanyCode As String = DR.Item("IsImportFileByWMSCompanyCode").ToString
                Dim myWMSCompanyCode As String = DR.Item("WMSCompanyCode").ToString

                ' Perform sync logic here, using the parameters above

                Try

                    Dim WMSBCSTaskMngr As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskMngr.AcCompanyID = myAcCompanyID
                    WMSBCSTaskMngr.AcWMSBCSProjectMID = myAcWMSBCSProjectMID
                    WMSBCSTaskMngr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    WMSBCSTaskMngr.lblProgress = Me.lblProgress
                    WMSBCSTaskMngr.pbarMaster = Me.pbarMaster
                    WMSBCSTaskMngr.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskMngr.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskMngr.ExportPath = myExportPath
                    WMSBCSTaskMngr.ImportPath = myImportPath
                    WMSBCSTaskMngr.IsImportFileByWMSCompanyCode = myIsImportFileByWMSCompanyCode
                    WMSBCSTaskMngr.WMSCompanyCode = myWMSCompanyCode

                    ' Runs the intercompany invoice import for this project row.
                    WMSBCSTaskMngr.DoTask_IMP_CUSTOMER_INV_ZALVENIX_INTERCO()

                    Me.SyncErrorLog = WMSBCSTaskMngr.SyncErrorLog

                    WMSBCSTaskMngr = Nothing

                Catch ex As Exception
                    Dim msg As String = "Failed to import from WMS"
                    ' The first failing project ends this job. Earlier rows have already run their
                    ' imports.
                    Throw New Exception(msg & ": " & ex.Message, ex)
                End Try

            Next

            'Return the result as true here
            Result = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            'Return the result as False here
            Result = False
        Finally
            cn.Close()
        End Try

        Return Result
    End Function

#End Region

    ''' <summary>
    ''' Posts mark-sold updates for each RFID project returned for that task. It follows the WMSBCS
    ''' pattern with three differences: it calls a different procedure with a different parameter
    ''' name, it passes no file paths or company code, and it hands the error log to the manager's
    ''' constructor. True and False mean the same as in the WMSBCS jobs.
    ''' </summary>
    Public Function DoProcess_RFID_ANTZ_POST_MARK_SOLD() As Boolean
        Dim Result As Boolean = False

        Dim Dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try

            cn.Open()

            ' An RFID-specific procedure. Its parameter is named AcRFIDAntzTaskMID, not
            ' AcWMSBCSTaskMID.
            Dim query As String = "pfGetRFIDAntzProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(query, cn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' Enum ToString sends the member name exactly as written, in its mixed case
                ' "RFID_Antz_POST_MARK_SOLD".
                adapter.SelectCommand.Parameters.AddWithValue("AcRFIDAntzTaskMID", RFIDAntzTaskBase.RFIDAntzTaskEnum.RFID_Antz_POST_MARK_SOLD.ToString)
                adapter.Fill(Dt)
            End Using


            For Each DR As DataRow In Dt.Rows

                ' Only these three columns are read. A missing column throws outside the inner
                ' Try, and the outer Catch logs it and the job returns False.
                Dim myAcRFIDAntzProjectMID As String = DR.Item("AcRFIDAntzProjectMID").ToString
                Dim myAcRFIDAntzTaskMID As String = DR.Item("AcRFIDAntzTaskMID").ToString
                Dim myAcCompanyID As String = DR.Item("AcCompanyID").ToString

                Try
                    ' The connection and the error log go in through the constructor before any
                    ' properties are set. Only the company, project, trigger method, progress
                    ' controls and SyncBy are set afterwards.
                    Dim RFIDAntzTaskMngr As RFIDAntzTaskManager = New RFIDAntzTaskManager(Me.FAcDBConnection, Me.SyncErrorLog)
                    RFIDAntzTaskMngr.AcCompanyID = myAcCompanyID
                    RFIDAntzTaskMngr.AcRFIDAntzProjectMID = myAcRFIDAntzProjectMID
                    RFIDAntzTaskMngr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                    RFIDAntzTaskMngr.lblProgress = Me.lblProgress
                    RFIDAntzTaskMngr.pbarMaster = Me.pbarMaster
                    RFIDAntzTaskMngr.SyncBy = "PROCESS MANAGER"
                    ' Runs the mark-sold post for the current project.
                    RFIDAntzTaskMngr.DoTask_POST_MARK_SOLD()
                    ' Appends the text of the manager's log to this class's log. The WMSBCS jobs
                    ' instead take the manager's log object back. This line is skipped when the
                    ' post throws.
                    Me.SyncErrorLog.AppendLine(RFIDAntzTaskMngr.SyncErrorLog.ToString)
                Catch ex As Exception
                    ' Example: if the post throws "Timeout", the outer Catch logs "Failed to post
                    ' mark sold API: Timeout", and the remaining projects are not posted.
                    Dim errMsg As String = "Failed to post mark sold API"
                    Throw New Exception(errMsg & ": " & ex.Message, ex)
                End Try
            Next

            'Return the result as true here
            Result = True
        Catch ex As Exception
            ' Logs the wrapped row failure, or the unprefixed failure from the procedure or
            ' connection.
            Me.SyncErrorLog.AppendLine(ex.Message)
            'Return the result as False here
            Result = False
        Finally
            ' Closes the connection whether or not the loop finished.
            cn.Close()
        End Try

        Return Result
    End Function

End Class

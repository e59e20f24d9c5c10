' Runs the automatic WMSBCS export tasks, with one public function per export kind, and each
' function returns True only when every matching project finishes without an exception. Each
' function calls the pfGetWMSBCSProjectTaskAsForActiveAutoTask stored procedure to get the project
' rows for its task kind. For each row it builds a fresh WMSBCSTaskManager, gives it the row's
' company, project and folders plus this class's progress controls, trigger method and
' SyncErrorLog, and calls the matching DoTask_ method. SyncErrorLog is the shared state: it is
' passed in before each task, taken back afterwards, and every failure is appended to it. The
' first failing project ends the loop for that export kind.
Partial Public Class SmartSyncManager

#Region "WMSBCS"

    ''' <summary>
    ''' Exports stock for every project the procedure lists for WMSBCS_EXP_STOCK. It returns True
    ''' when the lookup succeeds and every row's task completes, and also when no rows come back. It
    ''' returns False after logging the first error. The SqlConnection constructor runs before the
    ''' Try, so if it fails, for example on a malformed connection string, the exception reaches the
    ''' caller instead of being logged.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_STOCK() As Boolean
        ' Stays False unless the loop runs to its end, so any early exit through the Catch reports
        ' failure.
        Dim Result As Boolean = False
        Dim MyDataTable As New DataTable

        ' This connection is used only for the stored procedure lookup, because each manager below
        ' receives FAcDBConnection rather than this object. It stays open through all the row
        ' tasks until the Finally closes it.
        Dim myConnection_Ac As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            myConnection_Ac.Open()

            ' Every function in this file calls this same procedure. Only the AcWMSBCSTaskMID
            ' value decides which projects come back.
            Dim strSQL As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using SQLDA As New SqlClient.SqlDataAdapter(strSQL, myConnection_Ac)
                SQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The lookup gets 600 seconds, that is ten minutes, before the command times out.
                ' A timeout raises a SqlException, which the outer Catch logs, and the function
                ' then returns False.
                SQLDA.SelectCommand.CommandTimeout = 600
                ' Enum ToString gives the member's name, so the procedure receives the text
                ' WMSBCS_EXP_STOCK and not the enum's numeric value. AddWithValue infers the
                ' parameter type from the .NET String.
                SQLDA.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", (WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_STOCK).ToString)
                ' Fill runs on the connection opened above and leaves it open. With zero rows the
                ' loop does nothing and the function still returns True.
                SQLDA.Fill(MyDataTable)
            End Using

            ' Projects are exported one after another, in the order the procedure returns them.
            For Each r As DataRow In MyDataTable.Rows
                ' These column reads sit outside the inner Try. A missing column therefore throws
                ' straight to the outer Catch, and its message is logged without the "Failed to
                ' export to WMS." prefix. A NULL value becomes an empty string through
                ' DBNull.ToString instead of throwing.
                Dim AcWMSBCSProjectMID As String = r("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = r("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                Dim ExportPath As String = r("FileExportDirectory").ToString
                Dim ImportPath As String = r("FileImportDirectory").ToString

                Try
                    ' Creating a new manager for each row keeps one project's company, project and
                    ' folder settings from carrying over into the next project.
                    Dim WMSBCSTaskManage As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskManage.AcCompanyID = AcCompanyID
                    WMSBCSTaskManage.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    WMSBCSTaskManage.MySyncTriggerMethod = MySyncTriggerMethod
                    ' The manager gets the same label and progress bar this class holds, so the
                    ' task reports its progress on the shared controls.
                    WMSBCSTaskManage.lblProgress = Me.lblProgress
                    WMSBCSTaskManage.pbarMaster = Me.pbarMaster
                    ' Hands over the shared log so the task adds to the entries already collected
                    ' from earlier rows and earlier functions.
                    WMSBCSTaskManage.SyncErrorLog = Me.SyncErrorLog
                    ' Every function in this file passes this same fixed SyncBy value to its task.
                    WMSBCSTaskManage.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskManage.ExportPath = ExportPath
                    WMSBCSTaskManage.ImportPath = ImportPath
                    ' The export itself happens inside this call. Any exception it raises is
                    ' wrapped by the Catch below.
                    WMSBCSTaskManage.DoTask_EXP_STOCK()
                    ' Takes back whatever log object the manager holds after the task, so its
                    ' entries stay visible here even if it replaced the object. This line is
                    ' skipped when the task throws; the outer Catch then appends to the log set
                    ' before the call.
                    Me.SyncErrorLog = WMSBCSTaskManage.SyncErrorLog
                    ' Releases this row's manager before the next iteration creates its own.
                    WMSBCSTaskManage = Nothing
                Catch ex As Exception
                    ' The rethrow ends the For Each at this row, so later projects for this export
                    ' kind are skipped on this run. For example, a task error "Disk full" reaches
                    ' the log as "Failed to export to WMS.: Disk full". The original exception is
                    ' kept as InnerException, but only Message is written to the log.
                    Dim ErrMsg As String = "Failed to export to WMS."
                    Throw New Exception(ErrMsg & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached only when every row has finished without throwing.
            Result = True

        Catch ex As Exception
            ' Failures in Open, the lookup or Fill land here and add their message to
            ' SyncErrorLog. Per-project failures add the "Failed to export to WMS." line.
            Me.SyncErrorLog.AppendLine(ex.Message)
            ' Callers see only this False. The details are in SyncErrorLog.
            Result = False
        Finally
            ' Runs on success and on failure alike. Closing a SqlConnection that never opened does
            ' not throw, so a failed Open still ends cleanly here.
            myConnection_Ac.Close()
        End Try

        ' True means either every listed project exported or no project was listed. The return
        ' value does not tell these two cases apart.
        Return Result
    End Function


    ''' <summary>
    ''' Same flow as DoProcess_WMSBCS_EXP_STOCK, but the procedure is asked for
    ''' WMSBCS_EXP_STOCK_FULL projects and each row calls DoTask_EXP_STOCK_FULL. The two functions
    ''' keep no state between them apart from SyncErrorLog, so running one does not change which
    ''' projects the other picks.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_STOCK_FULL() As Boolean
        Dim Result As Boolean = False
        Dim MyDataTable As New DataTable

        ' This connection is opened only for the lookup and is held until the Finally. Each task
        ' works through FAcDBConnection.
        Dim myConnection_Ac As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            myConnection_Ac.Open()

            Dim strSQL As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using SQLDA As New SqlClient.SqlDataAdapter(strSQL, myConnection_Ac)
                SQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SQLDA.SelectCommand.CommandTimeout = 600
                ' The name text WMSBCS_EXP_STOCK_FULL selects which projects come back. If the
                ' enum member is renamed, the value sent to the procedure changes with it.
                SQLDA.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", (WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_STOCK_FULL).ToString)
                SQLDA.Fill(MyDataTable)
            End Using

            For Each r As DataRow In MyDataTable.Rows
                Dim AcWMSBCSProjectMID As String = r("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = r("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                Dim ExportPath As String = r("FileExportDirectory").ToString
                ' Import and export folders are both passed on for each task, whichever of them
                ' the DoTask_ method uses.
                Dim ImportPath As String = r("FileImportDirectory").ToString

                Try
                    Dim WMSBCSTaskManage As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskManage.AcCompanyID = AcCompanyID
                    WMSBCSTaskManage.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    WMSBCSTaskManage.MySyncTriggerMethod = MySyncTriggerMethod
                    WMSBCSTaskManage.lblProgress = Me.lblProgress
                    WMSBCSTaskManage.pbarMaster = Me.pbarMaster
                    ' Passing the log in before the call and taking it back afterwards keeps every
                    ' row's entries in one object for the caller.
                    WMSBCSTaskManage.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskManage.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskManage.ExportPath = ExportPath
                    WMSBCSTaskManage.ImportPath = ImportPath
                    ' Each project's full stock export runs here. Project rows are handled
                    ' strictly one at a time.
                    WMSBCSTaskManage.DoTask_EXP_STOCK_FULL()
                    Me.SyncErrorLog = WMSBCSTaskManage.SyncErrorLog
                    WMSBCSTaskManage = Nothing
                Catch ex As Exception
                    Dim ErrMsg As String = "Failed to export to WMS."
                    ' Wrapping and rethrowing stops the remaining projects for this kind and sends
                    ' the prefixed message to the outer Catch.
                    Throw New Exception(ErrMsg & ": " & ex.Message, ex)
                End Try
            Next

            Result = True

        Catch ex As Exception
            ' Appends one line per failed run. Earlier entries from the task itself stay in the
            ' log ahead of it.
            Me.SyncErrorLog.AppendLine(ex.Message)
            Result = False
        Finally
            myConnection_Ac.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Exports purchase orders for the WMSBCS_EXP_PURCHASE_ORDER projects, using the same lookup,
    ''' per-row manager and error handling as the stock export.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_PURCHASE_ORDER() As Boolean
        Dim Result As Boolean = False
        Dim MyDataTable As New DataTable

        Dim myConnection_Ac As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            myConnection_Ac.Open()

            Dim strSQL As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using SQLDA As New SqlClient.SqlDataAdapter(strSQL, myConnection_Ac)
                SQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SQLDA.SelectCommand.CommandTimeout = 600
                ' The parameter name AcWMSBCSTaskMID must match the procedure's parameter, and the
                ' value is the enum member's name.
                SQLDA.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", (WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_PURCHASE_ORDER).ToString)
                SQLDA.Fill(MyDataTable)
            End Using

            For Each r As DataRow In MyDataTable.Rows
                Dim AcWMSBCSProjectMID As String = r("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = r("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                Dim ExportPath As String = r("FileExportDirectory").ToString
                Dim ImportPath As String = r("FileImportDirectory").ToString

                Try
                    ' A fresh manager is configured for this project before
                    ' DoTask_EXP_PURCHASE_ORDER runs.
                    Dim WMSBCSTaskManage As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskManage.AcCompanyID = AcCompanyID
                    WMSBCSTaskManage.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    WMSBCSTaskManage.MySyncTriggerMethod = MySyncTriggerMethod
                    WMSBCSTaskManage.lblProgress = Me.lblProgress
                    WMSBCSTaskManage.pbarMaster = Me.pbarMaster
                    WMSBCSTaskManage.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskManage.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskManage.ExportPath = ExportPath
                    WMSBCSTaskManage.ImportPath = ImportPath
                    ' If this throws for one project, purchase orders for the projects listed
                    ' after it are not exported on this run.
                    WMSBCSTaskManage.DoTask_EXP_PURCHASE_ORDER()
                    Me.SyncErrorLog = WMSBCSTaskManage.SyncErrorLog
                    WMSBCSTaskManage = Nothing
                Catch ex As Exception
                    Dim ErrMsg As String = "Failed to export to WMS."
                    Throw New Exception(ErrMsg & ": " & ex.Message, ex)
                End Try
            Next

            Result = True

        Catch ex As Exception
            ' Lookup failures and wrapped task failures both end here with a single appended line.
            Me.SyncErrorLog.AppendLine(ex.Message)
            Result = False
        Finally
            myConnection_Ac.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Sends purchase order voids for each WMSBCS_EXP_PURCHASE_ORDER_VOID project. It differs from
    ''' the purchase order export only in the enum value and the DoTask_ call.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_PURCHASE_ORDER_VOID() As Boolean
        Dim Result As Boolean = False
        Dim MyDataTable As New DataTable

        Dim myConnection_Ac As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            myConnection_Ac.Open()

            Dim strSQL As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using SQLDA As New SqlClient.SqlDataAdapter(strSQL, myConnection_Ac)
                SQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SQLDA.SelectCommand.CommandTimeout = 600
                ' Only projects registered under the void task name are returned, so a project set
                ' up just for purchase orders is not included here.
                SQLDA.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", (WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_PURCHASE_ORDER_VOID).ToString)
                SQLDA.Fill(MyDataTable)
            End Using

            For Each r As DataRow In MyDataTable.Rows
                Dim AcWMSBCSProjectMID As String = r("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = r("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                Dim ExportPath As String = r("FileExportDirectory").ToString
                Dim ImportPath As String = r("FileImportDirectory").ToString

                Try
                    Dim WMSBCSTaskManage As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskManage.AcCompanyID = AcCompanyID
                    WMSBCSTaskManage.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    WMSBCSTaskManage.MySyncTriggerMethod = MySyncTriggerMethod
                    WMSBCSTaskManage.lblProgress = Me.lblProgress
                    WMSBCSTaskManage.pbarMaster = Me.pbarMaster
                    WMSBCSTaskManage.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskManage.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskManage.ExportPath = ExportPath
                    WMSBCSTaskManage.ImportPath = ImportPath
                    ' Runs the void export for one project, using that project's export and import
                    ' folders.
                    WMSBCSTaskManage.DoTask_EXP_PURCHASE_ORDER_VOID()
                    Me.SyncErrorLog = WMSBCSTaskManage.SyncErrorLog
                    WMSBCSTaskManage = Nothing
                Catch ex As Exception
                    Dim ErrMsg As String = "Failed to export to WMS."
                    ' The message uses the same "Failed to export to WMS." text as every other
                    ' function, so the log line does not name which export kind failed.
                    Throw New Exception(ErrMsg & ": " & ex.Message, ex)
                End Try
            Next

            Result = True

        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            Result = False
        Finally
            ' Always closes the lookup connection, even when a task threw part way through the
            ' loop.
            myConnection_Ac.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Exports stock in transit for each WMSBCS_EXP_STOCK_TRANSIT project, following the same
    ''' lookup, loop and error path as the other exports.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_STOCK_TRANSIT() As Boolean
        Dim Result As Boolean = False
        Dim MyDataTable As New DataTable

        Dim myConnection_Ac As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            myConnection_Ac.Open()

            Dim strSQL As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using SQLDA As New SqlClient.SqlDataAdapter(strSQL, myConnection_Ac)
                SQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SQLDA.SelectCommand.CommandTimeout = 600
                ' The text WMSBCS_EXP_STOCK_TRANSIT chooses the rows. An empty result returns True
                ' without any export.
                SQLDA.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", (WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_STOCK_TRANSIT).ToString)
                SQLDA.Fill(MyDataTable)
            End Using

            For Each r As DataRow In MyDataTable.Rows
                Dim AcWMSBCSProjectMID As String = r("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = r("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                Dim ExportPath As String = r("FileExportDirectory").ToString
                Dim ImportPath As String = r("FileImportDirectory").ToString

                Try
                    Dim WMSBCSTaskManage As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskManage.AcCompanyID = AcCompanyID
                    WMSBCSTaskManage.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    WMSBCSTaskManage.MySyncTriggerMethod = MySyncTriggerMethod
                    WMSBCSTaskManage.lblProgress = Me.lblProgress
                    WMSBCSTaskManage.pbarMaster = Me.pbarMaster
                    WMSBCSTaskManage.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskManage.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskManage.ExportPath = ExportPath
                    WMSBCSTaskManage.ImportPath = ImportPath
                    ' DoTask_EXP_STOCK_TRANSIT receives the settings assigned above, so those
                    ' assignments must stay before this call.
                    WMSBCSTaskManage.DoTask_EXP_STOCK_TRANSIT()
                    Me.SyncErrorLog = WMSBCSTaskManage.SyncErrorLog
                    WMSBCSTaskManage = Nothing
                Catch ex As Exception
                    Dim ErrMsg As String = "Failed to export to WMS."
                    Throw New Exception(ErrMsg & ": " & ex.Message, ex)
                End Try
            Next

            Result = True

        Catch ex As Exception
            ' A failure in Open, the lookup or any row all give the same False, with the reason
            ' added here.
            Me.SyncErrorLog.AppendLine(ex.Message)
            Result = False
        Finally
            myConnection_Ac.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Exports purchase requisitions for each WMSBCS_EXP_PURCHASE_REQUISITION project and reports
    ''' overall success as a Boolean.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_PURCHASE_REQUISITION() As Boolean
        Dim Result As Boolean = False
        Dim MyDataTable As New DataTable

        Dim myConnection_Ac As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            myConnection_Ac.Open()

            Dim strSQL As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using SQLDA As New SqlClient.SqlDataAdapter(strSQL, myConnection_Ac)
                SQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SQLDA.SelectCommand.CommandTimeout = 600
                ' This selects the projects configured for the requisition export task.
                SQLDA.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", (WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_PURCHASE_REQUISITION).ToString)
                SQLDA.Fill(MyDataTable)
            End Using

            For Each r As DataRow In MyDataTable.Rows
                Dim AcWMSBCSProjectMID As String = r("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = r("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                Dim ExportPath As String = r("FileExportDirectory").ToString
                Dim ImportPath As String = r("FileImportDirectory").ToString

                Try
                    ' Each requisition project gets its own manager, built on the shared
                    ' FAcDBConnection.
                    Dim WMSBCSTaskManage As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskManage.AcCompanyID = AcCompanyID
                    WMSBCSTaskManage.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    WMSBCSTaskManage.MySyncTriggerMethod = MySyncTriggerMethod
                    WMSBCSTaskManage.lblProgress = Me.lblProgress
                    WMSBCSTaskManage.pbarMaster = Me.pbarMaster
                    WMSBCSTaskManage.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskManage.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskManage.ExportPath = ExportPath
                    WMSBCSTaskManage.ImportPath = ImportPath
                    ' This call does the requisition export for the current project. Any failure
                    ' stops the loop at this row.
                    WMSBCSTaskManage.DoTask_EXP_PURCHASE_REQUISITION()
                    Me.SyncErrorLog = WMSBCSTaskManage.SyncErrorLog
                    WMSBCSTaskManage = Nothing
                Catch ex As Exception
                    Dim ErrMsg As String = "Failed to export to WMS."
                    Throw New Exception(ErrMsg & ": " & ex.Message, ex)
                End Try
            Next

            Result = True

        Catch ex As Exception
            ' The caller learns of the failure only through False and this appended message.
            Me.SyncErrorLog.AppendLine(ex.Message)
            Result = False
        Finally
            myConnection_Ac.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Exports purchase requisition voids for each WMSBCS_EXP_PURCHASE_REQUISITION_VOID project,
    ''' using the same lookup, loop and error handling.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_PURCHASE_REQUISITION_VOID() As Boolean
        Dim Result As Boolean = False
        Dim MyDataTable As New DataTable

        Dim myConnection_Ac As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            myConnection_Ac.Open()

            Dim strSQL As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using SQLDA As New SqlClient.SqlDataAdapter(strSQL, myConnection_Ac)
                SQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SQLDA.SelectCommand.CommandTimeout = 600
                ' The void task name returns its own set of projects, separate from the plain
                ' requisition export.
                SQLDA.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", (WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_PURCHASE_REQUISITION_VOID).ToString)
                SQLDA.Fill(MyDataTable)
            End Using

            For Each r As DataRow In MyDataTable.Rows
                Dim AcWMSBCSProjectMID As String = r("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = r("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                Dim ExportPath As String = r("FileExportDirectory").ToString
                Dim ImportPath As String = r("FileImportDirectory").ToString

                Try
                    Dim WMSBCSTaskManage As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskManage.AcCompanyID = AcCompanyID
                    WMSBCSTaskManage.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    WMSBCSTaskManage.MySyncTriggerMethod = MySyncTriggerMethod
                    WMSBCSTaskManage.lblProgress = Me.lblProgress
                    WMSBCSTaskManage.pbarMaster = Me.pbarMaster
                    WMSBCSTaskManage.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskManage.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskManage.ExportPath = ExportPath
                    WMSBCSTaskManage.ImportPath = ImportPath
                    ' If this void export fails, the remaining void projects wait for the next run
                    ' of this function.
                    WMSBCSTaskManage.DoTask_EXP_PURCHASE_REQUISITION_VOID()
                    Me.SyncErrorLog = WMSBCSTaskManage.SyncErrorLog
                    WMSBCSTaskManage = Nothing
                Catch ex As Exception
                    Dim ErrMsg As String = "Failed to export to WMS."
                    Throw New Exception(ErrMsg & ": " & ex.Message, ex)
                End Try
            Next

            Result = True

        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            Result = False
        Finally
            ' The connection opened for the lookup is closed here whether the loop finished or
            ' stopped early.
            myConnection_Ac.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Exports sales orders for each WMSBCS_EXP_SALES_ORDER project and returns False on the first
    ''' lookup or task failure.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_SALES_ORDER() As Boolean
        Dim Result As Boolean = False
        Dim MyDataTable As New DataTable

        Dim myConnection_Ac As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            myConnection_Ac.Open()

            Dim strSQL As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using SQLDA As New SqlClient.SqlDataAdapter(strSQL, myConnection_Ac)
                SQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SQLDA.SelectCommand.CommandTimeout = 600
                ' The projects for the sales order task are chosen by the enum member's name.
                SQLDA.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", (WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_SALES_ORDER).ToString)
                SQLDA.Fill(MyDataTable)
            End Using

            For Each r As DataRow In MyDataTable.Rows
                Dim AcWMSBCSProjectMID As String = r("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = r("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                Dim ExportPath As String = r("FileExportDirectory").ToString
                Dim ImportPath As String = r("FileImportDirectory").ToString

                Try
                    Dim WMSBCSTaskManage As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskManage.AcCompanyID = AcCompanyID
                    WMSBCSTaskManage.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    WMSBCSTaskManage.MySyncTriggerMethod = MySyncTriggerMethod
                    WMSBCSTaskManage.lblProgress = Me.lblProgress
                    WMSBCSTaskManage.pbarMaster = Me.pbarMaster
                    WMSBCSTaskManage.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskManage.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskManage.ExportPath = ExportPath
                    WMSBCSTaskManage.ImportPath = ImportPath
                    ' The sales order export runs here with the project's folders and the shared
                    ' progress controls.
                    WMSBCSTaskManage.DoTask_EXP_SALES_ORDER()
                    Me.SyncErrorLog = WMSBCSTaskManage.SyncErrorLog
                    WMSBCSTaskManage = Nothing
                Catch ex As Exception
                    Dim ErrMsg As String = "Failed to export to WMS."
                    Throw New Exception(ErrMsg & ": " & ex.Message, ex)
                End Try
            Next

            Result = True

        Catch ex As Exception
            ' The error line goes into whichever log object was last taken back from a manager
            ' that succeeded.
            Me.SyncErrorLog.AppendLine(ex.Message)
            Result = False
        Finally
            myConnection_Ac.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Exports sales order voids for each WMSBCS_EXP_SALES_ORDER_VOID project, mirroring the sales
    ''' order export.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_SALES_ORDER_VOID() As Boolean
        Dim Result As Boolean = False
        Dim MyDataTable As New DataTable

        Dim myConnection_Ac As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            myConnection_Ac.Open()

            Dim strSQL As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using SQLDA As New SqlClient.SqlDataAdapter(strSQL, myConnection_Ac)
                SQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SQLDA.SelectCommand.CommandTimeout = 600
                ' Uses the void task name, so only projects set up for sales order voids are
                ' returned.
                SQLDA.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", (WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_SALES_ORDER_VOID).ToString)
                SQLDA.Fill(MyDataTable)
            End Using

            For Each r As DataRow In MyDataTable.Rows
                Dim AcWMSBCSProjectMID As String = r("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = r("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                Dim ExportPath As String = r("FileExportDirectory").ToString
                Dim ImportPath As String = r("FileImportDirectory").ToString

                Try
                    Dim WMSBCSTaskManage As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskManage.AcCompanyID = AcCompanyID
                    WMSBCSTaskManage.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    WMSBCSTaskManage.MySyncTriggerMethod = MySyncTriggerMethod
                    WMSBCSTaskManage.lblProgress = Me.lblProgress
                    WMSBCSTaskManage.pbarMaster = Me.pbarMaster
                    WMSBCSTaskManage.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskManage.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskManage.ExportPath = ExportPath
                    WMSBCSTaskManage.ImportPath = ImportPath
                    ' Runs the void export for this project. An exception here skips the projects
                    ' after it.
                    WMSBCSTaskManage.DoTask_EXP_SALES_ORDER_VOID()
                    Me.SyncErrorLog = WMSBCSTaskManage.SyncErrorLog
                    WMSBCSTaskManage = Nothing
                Catch ex As Exception
                    Dim ErrMsg As String = "Failed to export to WMS."
                    Throw New Exception(ErrMsg & ": " & ex.Message, ex)
                End Try
            Next

            Result = True

        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            Result = False
        Finally
            ' Closes the lookup connection on every path that went through the Try.
            myConnection_Ac.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Exports customer credit notes for each WMSBCS_EXP_CUSTOMER_CREDIT_NOTE project and returns
    ''' True only when all of them succeed, or when none are listed.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_CUSTOMER_CREDIT_NOTE() As Boolean
        Dim Result As Boolean = False
        Dim MyDataTable As New DataTable

        Dim myConnection_Ac As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            myConnection_Ac.Open()

            Dim strSQL As String = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using SQLDA As New SqlClient.SqlDataAdapter(strSQL, myConnection_Ac)
                SQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SQLDA.SelectCommand.CommandTimeout = 600
                ' The credit note task name selects the projects, and the procedure and timeout
                ' are the same as in every other function.
                SQLDA.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", (WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_CUSTOMER_CREDIT_NOTE).ToString)
                SQLDA.Fill(MyDataTable)
            End Using

            For Each r As DataRow In MyDataTable.Rows
                Dim AcWMSBCSProjectMID As String = r("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = r("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                Dim ExportPath As String = r("FileExportDirectory").ToString
                Dim ImportPath As String = r("FileImportDirectory").ToString

                Try
                    Dim WMSBCSTaskManage As New WMSBCSTaskManager(FAcDBConnection)
                    WMSBCSTaskManage.AcCompanyID = AcCompanyID
                    WMSBCSTaskManage.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    WMSBCSTaskManage.MySyncTriggerMethod = MySyncTriggerMethod
                    WMSBCSTaskManage.lblProgress = Me.lblProgress
                    WMSBCSTaskManage.pbarMaster = Me.pbarMaster
                    WMSBCSTaskManage.SyncErrorLog = Me.SyncErrorLog
                    WMSBCSTaskManage.SyncBy = "PROCESS MANAGER"
                    WMSBCSTaskManage.ExportPath = ExportPath
                    WMSBCSTaskManage.ImportPath = ImportPath
                    ' Runs the credit note export for one project. A failure is wrapped and stops
                    ' the loop.
                    WMSBCSTaskManage.DoTask_EXP_CUSTOMER_CREDIT_NOTE()
                    Me.SyncErrorLog = WMSBCSTaskManage.SyncErrorLog
                    WMSBCSTaskManage = Nothing
                Catch ex As Exception
                    Dim ErrMsg As String = "Failed to export to WMS."
                    Throw New Exception(ErrMsg & ": " & ex.Message, ex)
                End Try
            Next

            Result = True

        Catch ex As Exception
            ' Records the failure so the caller can read why False came back.
            Me.SyncErrorLog.AppendLine(ex.Message)
            Result = False
        Finally
            myConnection_Ac.Close()
        End Try

        ' The Boolean sums up the whole run. The messages for each project are in SyncErrorLog.
        Return Result
    End Function

#End Region

End Class

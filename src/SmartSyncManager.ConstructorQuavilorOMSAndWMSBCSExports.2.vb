' Runs the scheduled WMSBCS export tasks, with one public function per task code and the same
' steps in each. A function asks the stored procedure pfGetWMSBCSProjectTaskAsForActiveAutoTask
' for the rows listed under its task code. For each row it builds a fresh WMSBCSTaskManager, gives
' it the row's company, project and directories along with the class's trigger method, progress
' objects and SyncErrorLog, and calls the matching DoTask_EXP_ method. SyncErrorLog is the one
' piece of state that comes back: it is handed to each manager and read back after each task that
' succeeds, so messages pile up across rows and across calls. Rows run in the order the procedure
' returns them, and the first failure stops the rest. Errors raised inside the outer Try come back
' to the caller as False.
Imports System.Data.SqlClient

Partial Public Class SmartSyncManager

#Region "Main Procedures"

    ''' <summary>
    ''' Returns True only when the procedure call succeeds and every returned row's location export
    ''' finishes without throwing. An empty result set also gives True, because the loop body never
    ''' runs.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_LOCATION() As Boolean
        ' The function name serves as the result variable, and it stays False until the whole loop
        ' has finished.
        DoProcess_WMSBCS_EXP_LOCATION = False

        Dim FTempDataSet As New DataTable
        ' The connection is created outside the Try, so a connection string that the SqlConnection
        ' constructor rejects reaches the caller as an exception, not as False. It is used only to
        ' read the task rows; each task manager is given FAcDBConnection, not this connection.
        Dim AdoConnection1 As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' The connection is opened explicitly, so Fill leaves it open afterwards. It then
            ' stays open through every task run in the loop and is closed only in Finally.
            AdoConnection1.Open()

            ' All nine functions call this same procedure; only the task code parameter differs.
            Dim procedureName = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlDataAdapter(procedureName, AdoConnection1)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout is in seconds, so the query may run for up to ten minutes before a
                ' SqlException, which the outer Catch turns into False.
                adapter.SelectCommand.CommandTimeout = 600
                ' Enum ToString yields the member name, so the procedure receives the text
                ' WMSBCS_EXP_LOCATION. Renaming the enum member would change which rows are
                ' returned.
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_LOCATION.ToString)
                ' Fill adds the procedure's columns and rows to the empty table. Each row supplies
                ' the project, company and directories for one task run.
                adapter.Fill(FTempDataSet)
            End Using

            ' Rows run one after another. When a row fails, the exports of earlier rows are
            ' already done and later rows are never attempted.
            For Each FRow As DataRow In FTempDataSet.Rows
                ' ToString on a DBNull value gives an empty string, so a null field reaches the
                ' manager as empty text. A missing column name throws before the inner Try,
                ' though, so it skips the log line and goes straight to the outer Catch.
                Dim AcWMSBCSProjectMID = FRow("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID = FRow("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID = FRow("AcCompanyID").ToString
                Dim FileExportDirectory = FRow("FileExportDirectory").ToString
                Dim FileImportDirectory = FRow("FileImportDirectory").ToString

                Try
                    ' A new manager per row keeps one row's company, project and paths from
                    ' carrying over into the next run.
                    Dim FWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    FWMSBCSTaskManager.AcCompanyID = AcCompanyID
                    FWMSBCSTaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    ' The trigger method, progress objects and error log are the class's own
                    ' references, so the manager reports through the same objects the caller
                    ' holds.
                    FWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    FWMSBCSTaskManager.lblProgress = lblProgress
                    FWMSBCSTaskManager.pbarMaster = pbarMaster
                    FWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    ' Every task started from these functions carries this fixed SyncBy value.
                    FWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    FWMSBCSTaskManager.ExportPath = FileExportDirectory
                    FWMSBCSTaskManager.ImportPath = FileImportDirectory
                    ' Every property above must be set before this call, which does the row's
                    ' work; any exception from it goes to the inner Catch.
                    FWMSBCSTaskManager.DoTask_EXP_LOCATION()
                    ' The reference is read back in case the manager replaced its log object. This
                    ' runs only on success, so after a failure the class keeps the log object it
                    ' passed in.
                    SyncErrorLog = FWMSBCSTaskManager.SyncErrorLog
                    FWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    ' The cause's text follows the fixed prefix, so the log shows "Failed to
                    ' export to WMS. " followed by whatever the task's exception said.
                    Dim ErrMessage As String = "Failed to export to WMS. " & ex.Message
                    ' The failure line is written to the class's log here because the outer Catch
                    ' discards the exception itself.
                    SyncErrorLog.AppendLine(ErrMessage)
                    ' The new exception carries this text, with the original as its inner
                    ' exception, and leaves the For Each, so rows after the failing one are not
                    ' run. The outer Catch turns it into a False return.
                    Throw New Exception(ErrMessage, ex)
                End Try

            Next

            ' This is reached only when every row's task returned normally.
            DoProcess_WMSBCS_EXP_LOCATION = True
        Catch ex As Exception
            ' Failures from Open, Fill or a rethrown task error all end here, and the exception is
            ' dropped. Only task failures have written a log line, so an Open or Fill failure
            ' leaves no text behind.
            DoProcess_WMSBCS_EXP_LOCATION = False
        Finally
            ' Runs on success and failure alike, releasing the connection that was held open
            ' through the loop.
            AdoConnection1.Close()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as the location export, but asks for rows under the task code text
    ''' WMSBCS_EXP_STOCK and runs DoTask_EXP_STOCK on each.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_STOCK() As Boolean
        DoProcess_WMSBCS_EXP_STOCK = False

        Dim FTempDataSet As New DataTable
        Dim AdoConnection1 As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            AdoConnection1.Open()

            Dim procedureName = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlDataAdapter(procedureName, AdoConnection1)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_STOCK.ToString)
                adapter.Fill(FTempDataSet)
            End Using

            For Each FRow As DataRow In FTempDataSet.Rows
                Dim AcWMSBCSProjectMID = FRow("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID = FRow("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID = FRow("AcCompanyID").ToString
                Dim FileExportDirectory = FRow("FileExportDirectory").ToString
                Dim FileImportDirectory = FRow("FileImportDirectory").ToString

                Try
                    Dim FWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    FWMSBCSTaskManager.AcCompanyID = AcCompanyID
                    FWMSBCSTaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    FWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    FWMSBCSTaskManager.lblProgress = lblProgress
                    FWMSBCSTaskManager.pbarMaster = pbarMaster
                    FWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    FWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    FWMSBCSTaskManager.ExportPath = FileExportDirectory
                    FWMSBCSTaskManager.ImportPath = FileImportDirectory
                    FWMSBCSTaskManager.DoTask_EXP_STOCK()
                    ' As in every function here, the log reference is copied back only after the
                    ' task returns normally.
                    SyncErrorLog = FWMSBCSTaskManager.SyncErrorLog
                    FWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    ' Here the logged and thrown text is only the fixed message. The task
                    ' exception's message is neither appended nor kept as an inner exception, so
                    ' once the outer Catch drops the new exception, the cause is lost.
                    Dim ErrMessage As String = "Failed to export to WMS."
                    SyncErrorLog.AppendLine(ErrMessage)
                    Throw New Exception(ErrMessage)
                End Try

            Next

            ' Success requires every stock row to finish; an empty row set counts as success too.
            DoProcess_WMSBCS_EXP_STOCK = True
        Catch ex As Exception
            DoProcess_WMSBCS_EXP_STOCK = False
        Finally
            AdoConnection1.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses its own task code, WMSBCS_EXP_STOCK_FULL, so rows listed only under WMSBCS_EXP_STOCK
    ''' are not picked up here, and the reverse holds as well.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_STOCK_FULL() As Boolean
        DoProcess_WMSBCS_EXP_STOCK_FULL = False

        Dim FTempDataSet As New DataTable
        Dim AdoConnection1 As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            AdoConnection1.Open()

            Dim procedureName = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlDataAdapter(procedureName, AdoConnection1)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_STOCK_FULL.ToString)
                adapter.Fill(FTempDataSet)
            End Using

            For Each FRow As DataRow In FTempDataSet.Rows
                Dim AcWMSBCSProjectMID = FRow("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID = FRow("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID = FRow("AcCompanyID").ToString
                Dim FileExportDirectory = FRow("FileExportDirectory").ToString
                Dim FileImportDirectory = FRow("FileImportDirectory").ToString

                Try
                    Dim FWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    FWMSBCSTaskManager.AcCompanyID = AcCompanyID
                    FWMSBCSTaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    FWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    FWMSBCSTaskManager.lblProgress = lblProgress
                    FWMSBCSTaskManager.pbarMaster = pbarMaster
                    FWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    FWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    FWMSBCSTaskManager.ExportPath = FileExportDirectory
                    FWMSBCSTaskManager.ImportPath = FileImportDirectory
                    FWMSBCSTaskManager.DoTask_EXP_STOCK_FULL()
                    SyncErrorLog = FWMSBCSTaskManager.SyncErrorLog
                    FWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    ' Every function from here on writes this same text, so a log line alone does
                    ' not show which export task or which row failed.
                    Dim ErrMessage As String = "Failed to export to WMS."
                    SyncErrorLog.AppendLine(ErrMessage)
                    Throw New Exception(ErrMessage)
                End Try

            Next

            DoProcess_WMSBCS_EXP_STOCK_FULL = True
        Catch ex As Exception
            DoProcess_WMSBCS_EXP_STOCK_FULL = False
        Finally
            AdoConnection1.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs DoTask_EXP_PURCHASE_ORDER for each row listed under the WMSBCS_EXP_PURCHASE_ORDER code,
    ''' stopping at the first failure.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_PURCHASE_ORDER() As Boolean
        DoProcess_WMSBCS_EXP_PURCHASE_ORDER = False

        Dim FTempDataSet As New DataTable
        Dim AdoConnection1 As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            AdoConnection1.Open()

            Dim procedureName = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            ' Disposing the adapter at End Using does not close the connection, which stays open
            ' for the loop below.
            Using adapter As New SqlDataAdapter(procedureName, AdoConnection1)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_PURCHASE_ORDER.ToString)
                adapter.Fill(FTempDataSet)
            End Using

            For Each FRow As DataRow In FTempDataSet.Rows
                Dim AcWMSBCSProjectMID = FRow("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID = FRow("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID = FRow("AcCompanyID").ToString
                Dim FileExportDirectory = FRow("FileExportDirectory").ToString
                Dim FileImportDirectory = FRow("FileImportDirectory").ToString

                Try
                    ' Each manager is built on FAcDBConnection, independent of the connection
                    ' opened above.
                    Dim FWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    FWMSBCSTaskManager.AcCompanyID = AcCompanyID
                    FWMSBCSTaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    FWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    FWMSBCSTaskManager.lblProgress = lblProgress
                    FWMSBCSTaskManager.pbarMaster = pbarMaster
                    FWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    FWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    FWMSBCSTaskManager.ExportPath = FileExportDirectory
                    FWMSBCSTaskManager.ImportPath = FileImportDirectory
                    FWMSBCSTaskManager.DoTask_EXP_PURCHASE_ORDER()
                    SyncErrorLog = FWMSBCSTaskManager.SyncErrorLog
                    FWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim ErrMessage As String = "Failed to export to WMS."
                    SyncErrorLog.AppendLine(ErrMessage)
                    Throw New Exception(ErrMessage)
                End Try

            Next

            DoProcess_WMSBCS_EXP_PURCHASE_ORDER = True
        Catch ex As Exception
            DoProcess_WMSBCS_EXP_PURCHASE_ORDER = False
        Finally
            AdoConnection1.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs DoTask_EXP_PURCHASE_ORDER_VOID for each row under its own code. It shares no state with
    ''' the purchase order export except the log and the class's progress and trigger objects.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_PURCHASE_ORDER_VOID() As Boolean
        DoProcess_WMSBCS_EXP_PURCHASE_ORDER_VOID = False

        Dim FTempDataSet As New DataTable
        Dim AdoConnection1 As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            AdoConnection1.Open()

            Dim procedureName = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlDataAdapter(procedureName, AdoConnection1)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_PURCHASE_ORDER_VOID.ToString)
                adapter.Fill(FTempDataSet)
            End Using

            For Each FRow As DataRow In FTempDataSet.Rows
                Dim AcWMSBCSProjectMID = FRow("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID = FRow("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID = FRow("AcCompanyID").ToString
                Dim FileExportDirectory = FRow("FileExportDirectory").ToString
                Dim FileImportDirectory = FRow("FileImportDirectory").ToString

                Try
                    Dim FWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    FWMSBCSTaskManager.AcCompanyID = AcCompanyID
                    FWMSBCSTaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    FWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    FWMSBCSTaskManager.lblProgress = lblProgress
                    FWMSBCSTaskManager.pbarMaster = pbarMaster
                    FWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    FWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    FWMSBCSTaskManager.ExportPath = FileExportDirectory
                    FWMSBCSTaskManager.ImportPath = FileImportDirectory
                    ' Runs the void export for this row's company and project, writing under the
                    ' export path taken from the row.
                    FWMSBCSTaskManager.DoTask_EXP_PURCHASE_ORDER_VOID()
                    SyncErrorLog = FWMSBCSTaskManager.SyncErrorLog
                    FWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim ErrMessage As String = "Failed to export to WMS."
                    SyncErrorLog.AppendLine(ErrMessage)
                    Throw New Exception(ErrMessage)
                End Try

            Next

            DoProcess_WMSBCS_EXP_PURCHASE_ORDER_VOID = True
        Catch ex As Exception
            DoProcess_WMSBCS_EXP_PURCHASE_ORDER_VOID = False
        Finally
            AdoConnection1.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs DoTask_EXP_STOCK_TRANSIT for each row listed under the WMSBCS_EXP_STOCK_TRANSIT code.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_STOCK_TRANSIT() As Boolean
        DoProcess_WMSBCS_EXP_STOCK_TRANSIT = False

        Dim FTempDataSet As New DataTable
        Dim AdoConnection1 As New SqlConnection(FAcDBConnection.DBConnectionString)

        ' Open and Fill failures land in the outer Catch before any row runs, so the function
        ' returns False with nothing exported.
        Try
            AdoConnection1.Open()

            Dim procedureName = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlDataAdapter(procedureName, AdoConnection1)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_STOCK_TRANSIT.ToString)
                adapter.Fill(FTempDataSet)
            End Using

            For Each FRow As DataRow In FTempDataSet.Rows
                Dim AcWMSBCSProjectMID = FRow("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID = FRow("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID = FRow("AcCompanyID").ToString
                Dim FileExportDirectory = FRow("FileExportDirectory").ToString
                Dim FileImportDirectory = FRow("FileImportDirectory").ToString

                Try
                    Dim FWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    FWMSBCSTaskManager.AcCompanyID = AcCompanyID
                    FWMSBCSTaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    FWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    FWMSBCSTaskManager.lblProgress = lblProgress
                    FWMSBCSTaskManager.pbarMaster = pbarMaster
                    FWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    FWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    FWMSBCSTaskManager.ExportPath = FileExportDirectory
                    FWMSBCSTaskManager.ImportPath = FileImportDirectory
                    FWMSBCSTaskManager.DoTask_EXP_STOCK_TRANSIT()
                    SyncErrorLog = FWMSBCSTaskManager.SyncErrorLog
                    FWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim ErrMessage As String = "Failed to export to WMS."
                    SyncErrorLog.AppendLine(ErrMessage)
                    Throw New Exception(ErrMessage)
                End Try

            Next

            DoProcess_WMSBCS_EXP_STOCK_TRANSIT = True
        Catch ex As Exception
            DoProcess_WMSBCS_EXP_STOCK_TRANSIT = False
        Finally
            AdoConnection1.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs DoTask_EXP_PURCHASE_REQUISITION for each row listed under the
    ''' WMSBCS_EXP_PURCHASE_REQUISITION code.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_PURCHASE_REQUISITION() As Boolean
        DoProcess_WMSBCS_EXP_PURCHASE_REQUISITION = False

        Dim FTempDataSet As New DataTable
        Dim AdoConnection1 As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            AdoConnection1.Open()

            Dim procedureName = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlDataAdapter(procedureName, AdoConnection1)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_PURCHASE_REQUISITION.ToString)
                adapter.Fill(FTempDataSet)
            End Using

            ' When the procedure returns the same project twice, the loop runs the export twice;
            ' nothing here skips duplicate rows.
            For Each FRow As DataRow In FTempDataSet.Rows
                Dim AcWMSBCSProjectMID = FRow("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID = FRow("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID = FRow("AcCompanyID").ToString
                Dim FileExportDirectory = FRow("FileExportDirectory").ToString
                Dim FileImportDirectory = FRow("FileImportDirectory").ToString

                Try
                    Dim FWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    FWMSBCSTaskManager.AcCompanyID = AcCompanyID
                    FWMSBCSTaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    FWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    FWMSBCSTaskManager.lblProgress = lblProgress
                    FWMSBCSTaskManager.pbarMaster = pbarMaster
                    FWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    FWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    FWMSBCSTaskManager.ExportPath = FileExportDirectory
                    FWMSBCSTaskManager.ImportPath = FileImportDirectory
                    FWMSBCSTaskManager.DoTask_EXP_PURCHASE_REQUISITION()
                    SyncErrorLog = FWMSBCSTaskManager.SyncErrorLog
                    FWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim ErrMessage As String = "Failed to export to WMS."
                    SyncErrorLog.AppendLine(ErrMessage)
                    Throw New Exception(ErrMessage)
                End Try

            Next

            DoProcess_WMSBCS_EXP_PURCHASE_REQUISITION = True
        Catch ex As Exception
            DoProcess_WMSBCS_EXP_PURCHASE_REQUISITION = False
        Finally
            AdoConnection1.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs DoTask_EXP_PURCHASE_REQUISITION_VOID for each row listed under its own code, with the
    ''' same stop-on-first-failure rule.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_PURCHASE_REQUISITION_VOID() As Boolean
        DoProcess_WMSBCS_EXP_PURCHASE_REQUISITION_VOID = False

        Dim FTempDataSet As New DataTable
        Dim AdoConnection1 As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            AdoConnection1.Open()

            Dim procedureName = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlDataAdapter(procedureName, AdoConnection1)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_PURCHASE_REQUISITION_VOID.ToString)
                adapter.Fill(FTempDataSet)
            End Using

            For Each FRow As DataRow In FTempDataSet.Rows
                Dim AcWMSBCSProjectMID = FRow("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID = FRow("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID = FRow("AcCompanyID").ToString
                Dim FileExportDirectory = FRow("FileExportDirectory").ToString
                Dim FileImportDirectory = FRow("FileImportDirectory").ToString

                Try
                    Dim FWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    FWMSBCSTaskManager.AcCompanyID = AcCompanyID
                    FWMSBCSTaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    FWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    FWMSBCSTaskManager.lblProgress = lblProgress
                    FWMSBCSTaskManager.pbarMaster = pbarMaster
                    FWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    FWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    FWMSBCSTaskManager.ExportPath = FileExportDirectory
                    FWMSBCSTaskManager.ImportPath = FileImportDirectory
                    FWMSBCSTaskManager.DoTask_EXP_PURCHASE_REQUISITION_VOID()
                    ' The log is copied back before the reference is dropped, so entries the
                    ' manager added are kept for the next row and the caller.
                    SyncErrorLog = FWMSBCSTaskManager.SyncErrorLog
                    FWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim ErrMessage As String = "Failed to export to WMS."
                    SyncErrorLog.AppendLine(ErrMessage)
                    Throw New Exception(ErrMessage)
                End Try

            Next

            DoProcess_WMSBCS_EXP_PURCHASE_REQUISITION_VOID = True
        Catch ex As Exception
            DoProcess_WMSBCS_EXP_PURCHASE_REQUISITION_VOID = False
        Finally
            AdoConnection1.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs DoTask_EXP_SALES_ORDER for each row listed under the WMSBCS_EXP_SALES_ORDER code.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_SALES_ORDER() As Boolean
        DoProcess_WMSBCS_EXP_SALES_ORDER = False

        Dim FTempDataSet As New DataTable
        Dim AdoConnection1 As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            AdoConnection1.Open()

            Dim procedureName = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlDataAdapter(procedureName, AdoConnection1)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_SALES_ORDER.ToString)
                adapter.Fill(FTempDataSet)
            End Using

            For Each FRow As DataRow In FTempDataSet.Rows
                Dim AcWMSBCSProjectMID = FRow("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID = FRow("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID = FRow("AcCompanyID").ToString
                Dim FileExportDirectory = FRow("FileExportDirectory").ToString
                Dim FileImportDirectory = FRow("FileImportDirectory").ToString

                Try
                    Dim FWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    FWMSBCSTaskManager.AcCompanyID = AcCompanyID
                    FWMSBCSTaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    FWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    FWMSBCSTaskManager.lblProgress = lblProgress
                    FWMSBCSTaskManager.pbarMaster = pbarMaster
                    FWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    FWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    FWMSBCSTaskManager.ExportPath = FileExportDirectory
                    FWMSBCSTaskManager.ImportPath = FileImportDirectory
                    ' Only the task method called here differs from the other functions; the
                    ' property setup before it is the same in all nine.
                    FWMSBCSTaskManager.DoTask_EXP_SALES_ORDER()
                    SyncErrorLog = FWMSBCSTaskManager.SyncErrorLog
                    FWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim ErrMessage As String = "Failed to export to WMS."
                    SyncErrorLog.AppendLine(ErrMessage)
                    Throw New Exception(ErrMessage)
                End Try

            Next

            DoProcess_WMSBCS_EXP_SALES_ORDER = True
        Catch ex As Exception
            DoProcess_WMSBCS_EXP_SALES_ORDER = False
        Finally
            AdoConnection1.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs DoTask_EXP_SALES_ORDER_VOID for each row listed under its own code. Like the others, it
    ''' returns False as soon as one row fails.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_SALES_ORDER_VOID() As Boolean
        DoProcess_WMSBCS_EXP_SALES_ORDER_VOID = False

        Dim FTempDataSet As New DataTable
        Dim AdoConnection1 As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            AdoConnection1.Open()

            Dim procedureName = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlDataAdapter(procedureName, AdoConnection1)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                adapter.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_SALES_ORDER_VOID.ToString)
                adapter.Fill(FTempDataSet)
            End Using

            For Each FRow As DataRow In FTempDataSet.Rows
                Dim AcWMSBCSProjectMID = FRow("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID = FRow("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID = FRow("AcCompanyID").ToString
                Dim FileExportDirectory = FRow("FileExportDirectory").ToString
                Dim FileImportDirectory = FRow("FileImportDirectory").ToString

                Try
                    Dim FWMSBCSTaskManager = New WMSBCSTaskManager(FAcDBConnection)
                    FWMSBCSTaskManager.AcCompanyID = AcCompanyID
                    FWMSBCSTaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    FWMSBCSTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    FWMSBCSTaskManager.lblProgress = lblProgress
                    FWMSBCSTaskManager.pbarMaster = pbarMaster
                    FWMSBCSTaskManager.SyncErrorLog = SyncErrorLog
                    FWMSBCSTaskManager.SyncBy = "PROCESS MANAGER"
                    FWMSBCSTaskManager.ExportPath = FileExportDirectory
                    FWMSBCSTaskManager.ImportPath = FileImportDirectory
                    FWMSBCSTaskManager.DoTask_EXP_SALES_ORDER_VOID()
                    SyncErrorLog = FWMSBCSTaskManager.SyncErrorLog
                    FWMSBCSTaskManager = Nothing
                Catch ex As Exception
                    Dim ErrMessage As String = "Failed to export to WMS."
                    SyncErrorLog.AppendLine(ErrMessage)
                    Throw New Exception(ErrMessage)
                End Try

            Next

            DoProcess_WMSBCS_EXP_SALES_ORDER_VOID = True
        Catch ex As Exception
            ' The caller gets only this flag; the details of a task failure are in SyncErrorLog.
            DoProcess_WMSBCS_EXP_SALES_ORDER_VOID = False
        Finally
            ' Closing here also covers the case where Open failed, because Close on a connection
            ' that was never opened has no effect.
            AdoConnection1.Close()
        End Try
    End Function
#End Region

End Class

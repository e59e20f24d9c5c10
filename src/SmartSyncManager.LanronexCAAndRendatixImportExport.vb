' Runs each scheduled integration task of this set once per active configuration row. Every
' DoProcess method calls the stored procedure pfGetIntegrationProjectTaskAsForActiveAutoTask with
' one IntegrationTaskEnum member name, then walks the returned rows in order. For each row it
' builds a new SmartIntegrationTaskManager, copies in the row's company, project, path and service
' settings plus this manager's progress controls and SyncErrorLog, runs the matching DoTask method
' and takes SyncErrorLog back. The first row that throws ends the loop, its wrapped message is
' appended to SyncErrorLog, and the method returns False; the settings connection is closed in
' Finally on every path.
Imports ValbeRo.SmartIntegrationTaskBase
Imports SmartIntegrationLibrary.SmartSynchronizationLibrary
Imports System.Data.SqlClient
Imports EasyLazop.TopApi.Util
Imports SmartIntegrationTaskManager
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Runs the LANRONEX_IMPORT_STOCK task once for every active auto-task row the stored procedure
    ''' returns. It returns True only if the settings query and every row's task finish without
    ''' throwing; with zero rows it returns True and does nothing.
    ''' </summary>
    Public Function DoProcess_LANRONEX_IMPORT_STOCK() As Boolean

        ' Stays False unless the loop over every row completes; the outer Catch also sets it False
        ' explicitly.
        Dim bResult As Boolean = False

        Dim dateStart As Date
        Dim dateEnd As Date

        ' Used only to read the task settings; each per-row task manager receives FAcDBConnection
        ' itself, not this connection.
        Dim cSQLConn As New SqlConnection(FAcDBConnection.DBConnectionString)

        Dim dtActiveIntegrationProjectTask As New DataTable
        Dim strAcIntegrationProjectMID As String
        Dim strAcIntegrationTaskMID As String
        Dim strAcCompanyID As String

        Dim strImportPath As String

        Dim strServiceUrl As String
        Dim strServiceUsername As String
        Dim strServicePassword As String

        Try
            cSQLConn.Open()

            Dim strSql As String
            ' A procedure name rather than SQL text; the CommandType set below makes the adapter
            ' call it as a stored procedure.
            strSql = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using cSQLDA As New SqlDataAdapter(strSql, cSQLConn)
                cSQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout is 600 seconds, so the settings query may run up to ten minutes
                ' before a timeout exception reaches the outer Catch.
                cSQLDA.SelectCommand.CommandTimeout = 600
                ' The enum member's name is the filter value.
                ' IntegrationTaskEnum.LANRONEX_IMPORT_STOCK.ToString yields the text
                ' "LANRONEX_IMPORT_STOCK", so renaming the member changes which rows match.
                cSQLDA.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.LANRONEX_IMPORT_STOCK.ToString)

                ' The connection is already open, so Fill reads the rows and leaves it open; the
                ' Finally block is what closes it.
                cSQLDA.Fill(dtActiveIntegrationProjectTask)
            End Using

            ' Rows run one after another in the order the procedure returns them. A failure in one
            ' row means the rows after it are not run in this call.
            For Each drProjectTask As DataRow In dtActiveIntegrationProjectTask.Rows
                ' A DBNull column reads as an empty string here. A column missing from the result
                ' set throws, and because these reads sit outside the inner Try, the outer Catch
                ' logs it and the method returns False.
                strAcIntegrationProjectMID = drProjectTask.Item("AcIntegrationProjectMID").ToString
                strAcIntegrationTaskMID = drProjectTask.Item("AcIntegrationTaskMID").ToString
                strAcCompanyID = drProjectTask.Item("AcCompanyID").ToString
                ' The column is named FileImportDirectory, but its value is handed to the manager
                ' as ImportPath.
                strImportPath = drProjectTask.Item("FileImportDirectory").ToString

                strServiceUrl = drProjectTask.Item("ServiceUrl").ToString
                strServiceUsername = drProjectTask.Item("ServiceUsername").ToString
                strServicePassword = drProjectTask.Item("ServicePassword").ToString

                Try
                    ' A new manager per row keeps one row's company, project and credentials from
                    ' carrying over into the next row's run.
                    Dim cSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    With cSmartIntegrationTaskManager
                        .AcCompanyID = strAcCompanyID
                        .AcIntegrationProjectMID = strAcIntegrationProjectMID
                        ' The trigger method and the progress label, bar and log memo are shared
                        ' with the task, so its progress shows on this manager's controls.
                        .MySyncTriggerMethod = MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        ' The same SyncErrorLog is passed into each row's task, so entries from
                        ' every row collect in one log.
                        .SyncErrorLog = SyncErrorLog
                        ' Runs started from here are marked with the fixed text "PROCESS MANAGER".
                        .SyncBy = "PROCESS MANAGER"
                        .ImportPath = strImportPath
                        .ServiceUrl = strServiceUrl
                        .ServiceUsername = strServiceUsername
                        .ServicePassword = strServicePassword
                        ' The task runs synchronously; the loop moves on only after it returns or
                        ' throws.
                        .DoTask_LANRONEX_IMPORT_STOCK()

                        ' Copying the log back keeps any log object the task swapped in, and the
                        ' next row's manager is then handed that same object.
                        SyncErrorLog = .SyncErrorLog
                    End With
                Catch ex As Exception
                    ' A fixed line, followed by the caught exception's message, is written to
                    ' SyncErrorLog by the outer Catch.
                    Dim strErrorMessage As String
                    strErrorMessage = "Failed to import from Gross Synergy"
                    ' The original exception stays as InnerException, and this Throw leaves the
                    ' For Each. For example, an inner message "Timeout expired" becomes the
                    ' prefix, a colon, a space and "Timeout expired" on one line.
                    Throw New Exception(strErrorMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached only after the last row's task returned normally, or at once when no rows
            ' matched.
            bResult = True
        Catch ex As Exception
            ' Only Message is appended, with no stack trace; for a task failure that message
            ' already holds the task's own message after the prefix.
            SyncErrorLog.AppendLine(ex.Message)
            bResult = False
        Finally
            ' Runs after success and after a caught failure. If Open itself failed, closing the
            ' unopened connection does nothing further.
            cSQLConn.Close()
        End Try

        ' True means every matched row ran without throwing; it does not tell how many rows there
        ' were.
        Return bResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_LANRONEX_IMPORT_STOCK, but it selects LANRONEX_IMPORT_STOCK_FULL rows and
    ''' calls the full stock import for each one. A failure logs the same fixed text as the plain
    ''' stock import, so the log alone does not show which of the two failed.
    ''' </summary>
    Public Function DoProcess_LANRONEX_IMPORT_STOCK_FULL() As Boolean

        Dim bResult As Boolean = False

        Dim dateStart As Date
        Dim dateEnd As Date

        ' Opened once for the settings query and kept open until Finally, across every row's full
        ' import.
        Dim cSQLConn As New SqlConnection(FAcDBConnection.DBConnectionString)

        Dim dtActiveIntegrationProjectTask As New DataTable
        Dim strAcIntegrationProjectMID As String
        Dim strAcIntegrationTaskMID As String
        Dim strAcCompanyID As String

        Dim strImportPath As String

        Dim strServiceUrl As String
        Dim strServiceUsername As String
        Dim strServicePassword As String

        Try
            cSQLConn.Open()

            Dim strSql As String
            strSql = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using cSQLDA As New SqlDataAdapter(strSql, cSQLConn)
                cSQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                cSQLDA.SelectCommand.CommandTimeout = 600
                ' The filter value is the text "LANRONEX_IMPORT_STOCK_FULL", so only rows stored
                ' under that exact task ID are run here.
                cSQLDA.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.LANRONEX_IMPORT_STOCK_FULL.ToString)

                cSQLDA.Fill(dtActiveIntegrationProjectTask)
            End Using

            For Each drProjectTask As DataRow In dtActiveIntegrationProjectTask.Rows
                ' The settings are read the same way as in the plain stock import, so a DBNull
                ' column arrives as an empty string.
                strAcIntegrationProjectMID = drProjectTask.Item("AcIntegrationProjectMID").ToString
                strAcIntegrationTaskMID = drProjectTask.Item("AcIntegrationTaskMID").ToString
                strAcCompanyID = drProjectTask.Item("AcCompanyID").ToString
                strImportPath = drProjectTask.Item("FileImportDirectory").ToString

                strServiceUrl = drProjectTask.Item("ServiceUrl").ToString
                strServiceUsername = drProjectTask.Item("ServiceUsername").ToString
                strServicePassword = drProjectTask.Item("ServicePassword").ToString

                Try
                    Dim cSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    With cSmartIntegrationTaskManager
                        .AcCompanyID = strAcCompanyID
                        .AcIntegrationProjectMID = strAcIntegrationProjectMID
                        .MySyncTriggerMethod = MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"
                        .ImportPath = strImportPath
                        .ServiceUrl = strServiceUrl
                        .ServiceUsername = strServiceUsername
                        .ServicePassword = strServicePassword
                        ' This call is the only step that differs from the plain stock import;
                        ' every setting above is assigned identically.
                        .DoTask_LANRONEX_IMPORT_STOCK_FULL()

                        ' Reading the log back before the next iteration keeps one chain of log
                        ' references across all rows.
                        SyncErrorLog = .SyncErrorLog
                    End With
                Catch ex As Exception
                    Dim strErrorMessage As String
                    strErrorMessage = "Failed to import from Gross Synergy"
                    ' The wrapped exception ends this loop as well, so any remaining FULL rows are
                    ' left for the next call.
                    Throw New Exception(strErrorMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' Set only when no row threw.
            bResult = True
        Catch ex As Exception
            ' The wrapped task message, or a settings query or column error, lands here as one
            ' appended line.
            SyncErrorLog.AppendLine(ex.Message)
            bResult = False
        Finally
            cSQLConn.Close()
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_LANRONEX_IMPORT_STOCK, for LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE rows.
    ''' Its failure text is the same as the other two import methods'.
    ''' </summary>
    Public Function DoProcess_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE() As Boolean

        Dim bResult As Boolean = False

        Dim dateStart As Date
        Dim dateEnd As Date

        ' The connection is opened once for the settings query and closed only in Finally.
        Dim cSQLConn As New SqlConnection(FAcDBConnection.DBConnectionString)

        Dim dtActiveIntegrationProjectTask As New DataTable
        Dim strAcIntegrationProjectMID As String
        Dim strAcIntegrationTaskMID As String
        Dim strAcCompanyID As String

        Dim strImportPath As String

        Dim strServiceUrl As String
        Dim strServiceUsername As String
        Dim strServicePassword As String

        Try
            cSQLConn.Open()

            Dim strSql As String
            strSql = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using cSQLDA As New SqlDataAdapter(strSql, cSQLConn)
                cSQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                cSQLDA.SelectCommand.CommandTimeout = 600
                ' The filter value is the text "LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE"; a stored
                ' task ID that differs in any character matches no rows, and the method returns
                ' True having done nothing.
                cSQLDA.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE.ToString)

                cSQLDA.Fill(dtActiveIntegrationProjectTask)
            End Using

            For Each drProjectTask As DataRow In dtActiveIntegrationProjectTask.Rows
                strAcIntegrationProjectMID = drProjectTask.Item("AcIntegrationProjectMID").ToString
                strAcIntegrationTaskMID = drProjectTask.Item("AcIntegrationTaskMID").ToString
                strAcCompanyID = drProjectTask.Item("AcCompanyID").ToString
                ' The stock-take task gets its folder from FileImportDirectory like the other
                ' LANRONEX methods.
                strImportPath = drProjectTask.Item("FileImportDirectory").ToString

                strServiceUrl = drProjectTask.Item("ServiceUrl").ToString
                strServiceUsername = drProjectTask.Item("ServiceUsername").ToString
                strServicePassword = drProjectTask.Item("ServicePassword").ToString

                Try
                    Dim cSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    With cSmartIntegrationTaskManager
                        .AcCompanyID = strAcCompanyID
                        .AcIntegrationProjectMID = strAcIntegrationProjectMID
                        .MySyncTriggerMethod = MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"
                        .ImportPath = strImportPath
                        .ServiceUrl = strServiceUrl
                        .ServiceUsername = strServiceUsername
                        .ServicePassword = strServicePassword
                        ' Each row's stock-take runs to completion before the next row's settings
                        ' are read.
                        .DoTask_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE()

                        SyncErrorLog = .SyncErrorLog
                    End With
                Catch ex As Exception
                    Dim strErrorMessage As String
                    strErrorMessage = "Failed to import from Gross Synergy"
                    ' The original exception is kept as InnerException, so its stack trace is
                    ' still reachable by code that inspects it, although only the message is
                    ' logged.
                    Throw New Exception(strErrorMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached when every row finished or no rows matched.
            bResult = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            ' The run reports failure through this False and the appended log line only; nothing
            ' is rethrown to the caller.
            bResult = False
        Finally
            cSQLConn.Close()
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_LANRONEX_IMPORT_STOCK, but it runs the cash-sales export for each row
    ''' and logs export failure text.
    ''' </summary>
    Public Function DoProcess_LANRONEX_EXPORT_POS_CASH_SALES() As Boolean

        Dim bResult As Boolean = False

        Dim dateStart As Date
        Dim dateEnd As Date

        Dim cSQLConn As New SqlConnection(FAcDBConnection.DBConnectionString)

        Dim dtActiveIntegrationProjectTask As New DataTable
        Dim strAcIntegrationProjectMID As String
        Dim strAcIntegrationTaskMID As String
        Dim strAcCompanyID As String

        ' The export flow still reads FileImportDirectory and passes it as ImportPath, the same as
        ' the imports.
        Dim strImportPath As String

        Dim strServiceUrl As String
        Dim strServiceUsername As String
        Dim strServicePassword As String

        Try
            cSQLConn.Open()

            Dim strSql As String
            strSql = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using cSQLDA As New SqlDataAdapter(strSql, cSQLConn)
                cSQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                cSQLDA.SelectCommand.CommandTimeout = 600
                ' Settings rows are selected by the LANRONEX_EXPORT_POS_SALES member name, not by a
                ' name matching this method. The stored task ID must equal that member's text.
                cSQLDA.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.LANRONEX_EXPORT_POS_SALES.ToString)

                cSQLDA.Fill(dtActiveIntegrationProjectTask)
            End Using

            For Each drProjectTask As DataRow In dtActiveIntegrationProjectTask.Rows
                strAcIntegrationProjectMID = drProjectTask.Item("AcIntegrationProjectMID").ToString
                strAcIntegrationTaskMID = drProjectTask.Item("AcIntegrationTaskMID").ToString
                strAcCompanyID = drProjectTask.Item("AcCompanyID").ToString
                ' A DBNull directory becomes an empty string here and is passed on as is.
                strImportPath = drProjectTask.Item("FileImportDirectory").ToString

                strServiceUrl = drProjectTask.Item("ServiceUrl").ToString
                strServiceUsername = drProjectTask.Item("ServiceUsername").ToString
                strServicePassword = drProjectTask.Item("ServicePassword").ToString

                Try
                    Dim cSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    With cSmartIntegrationTaskManager
                        .AcCompanyID = strAcCompanyID
                        .AcIntegrationProjectMID = strAcIntegrationProjectMID
                        .MySyncTriggerMethod = MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"
                        .ImportPath = strImportPath
                        .ServiceUrl = strServiceUrl
                        .ServiceUsername = strServiceUsername
                        .ServicePassword = strServicePassword
                        ' The cash-sales export for this row runs synchronously with the shared
                        ' controls and log.
                        .DoTask_LANRONEX_EXPORT_POS_CASH_SALES()

                        SyncErrorLog = .SyncErrorLog
                    End With
                Catch ex As Exception
                    Dim strErrorMessage As String
                    ' The export prefix separates these failures in the log from the failures of
                    ' the three LANRONEX import methods.
                    strErrorMessage = "Failed to export to Gross Synergy"
                    Throw New Exception(strErrorMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' Set only after every matched row's export returned normally.
            bResult = True
        Catch ex As Exception
            ' A failure before or during any row's export is logged here as one line.
            SyncErrorLog.AppendLine(ex.Message)
            bResult = False
        Finally
            cSQLConn.Close()
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_LANRONEX_IMPORT_STOCK, running the cash-sales export confirmation for
    ''' each row. Its failure text is the same as DoProcess_LANRONEX_EXPORT_POS_CASH_SALES, so the log
    ''' alone does not show which step failed.
    ''' </summary>
    Public Function DoProcess_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM() As Boolean

        Dim bResult As Boolean = False

        Dim dateStart As Date
        Dim dateEnd As Date

        ' Held open from the settings query until Finally, across every row's confirmation run.
        Dim cSQLConn As New SqlConnection(FAcDBConnection.DBConnectionString)

        Dim dtActiveIntegrationProjectTask As New DataTable
        Dim strAcIntegrationProjectMID As String
        Dim strAcIntegrationTaskMID As String
        Dim strAcCompanyID As String

        Dim strImportPath As String

        Dim strServiceUrl As String
        Dim strServiceUsername As String
        Dim strServicePassword As String

        Try
            cSQLConn.Open()

            Dim strSql As String
            strSql = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using cSQLDA As New SqlDataAdapter(strSql, cSQLConn)
                cSQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                cSQLDA.SelectCommand.CommandTimeout = 600
                ' Rows are selected by the LANRONEX_EXPORT_POS_SALES_CONFIRM member name.
                cSQLDA.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.LANRONEX_EXPORT_POS_SALES_CONFIRM.ToString)

                ' Fill leaves the already-open connection open; rows matching no task ID give an
                ' empty table and a True result.
                cSQLDA.Fill(dtActiveIntegrationProjectTask)
            End Using

            For Each drProjectTask As DataRow In dtActiveIntegrationProjectTask.Rows
                strAcIntegrationProjectMID = drProjectTask.Item("AcIntegrationProjectMID").ToString
                strAcIntegrationTaskMID = drProjectTask.Item("AcIntegrationTaskMID").ToString
                strAcCompanyID = drProjectTask.Item("AcCompanyID").ToString
                ' The directory column is read and passed on even for the confirmation step.
                strImportPath = drProjectTask.Item("FileImportDirectory").ToString

                strServiceUrl = drProjectTask.Item("ServiceUrl").ToString
                strServiceUsername = drProjectTask.Item("ServiceUsername").ToString
                strServicePassword = drProjectTask.Item("ServicePassword").ToString

                Try
                    Dim cSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    With cSmartIntegrationTaskManager
                        .AcCompanyID = strAcCompanyID
                        .AcIntegrationProjectMID = strAcIntegrationProjectMID
                        .MySyncTriggerMethod = MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"
                        .ImportPath = strImportPath
                        .ServiceUrl = strServiceUrl
                        .ServiceUsername = strServiceUsername
                        .ServicePassword = strServicePassword
                        ' Each row's confirmation call finishes before the next row is read.
                        .DoTask_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM()

                        SyncErrorLog = .SyncErrorLog
                    End With
                Catch ex As Exception
                    Dim strErrorMessage As String
                    strErrorMessage = "Failed to export to Gross Synergy"
                    ' The original exception is kept as InnerException, and this Throw skips the
                    ' remaining rows.
                    Throw New Exception(strErrorMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' Set only after every matched row's confirmation returned normally.
            bResult = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            bResult = False
        Finally
            cSQLConn.Close()
        End Try

        Return bResult
    End Function

#Region "CUSTOMER INVOICE IMPORT EDI (EDI/EXCEL)"

    ''' <summary>
    ''' Same flow as DoProcess_LANRONEX_IMPORT_STOCK, for CA_IMPORT_CUS_INVOICE rows. It also reads
    ''' each row's task method, task type and file format settings, because this import works from
    ''' files in FileImportDirectory.
    ''' </summary>
    Public Function DoProcess_CA_IMPORT_CUS_INVOICE() As Boolean

        Dim bResult As Boolean = False

        Dim dateStart As Date
        Dim dateEnd As Date

        Dim cSQLConn As New SqlConnection(FAcDBConnection.DBConnectionString)

        ' Filled with one row per active CA_IMPORT_CUS_INVOICE configuration; an empty table makes
        ' the loop a no-op.
        Dim dtActiveIntegrationProjectTask As New DataTable
        Dim strAcIntegrationProjectMID As String
        Dim strAcIntegrationTaskMID As String
        Dim strAcCompanyID As String

        Dim strImportPath As String

        Dim strServiceUrl As String
        Dim strServiceUsername As String
        Dim strServicePassword As String
        Dim strTaskMethod As String
        Dim strTaskType As String

        Dim strFileFormatFileName As String
        Dim strFileFormatType As String
        Dim strCSVDelimiter As String

        Try
            cSQLConn.Open()

            Dim strSql As String
            strSql = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using cSQLDA As New SqlDataAdapter(strSql, cSQLConn)
                cSQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                cSQLDA.SelectCommand.CommandTimeout = 600
                ' The filter value is the text "CA_IMPORT_CUS_INVOICE", the enum member's name.
                cSQLDA.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.CA_IMPORT_CUS_INVOICE.ToString)

                cSQLDA.Fill(dtActiveIntegrationProjectTask)
            End Using

            For Each drProjectTask As DataRow In dtActiveIntegrationProjectTask.Rows
                strAcIntegrationProjectMID = drProjectTask.Item("AcIntegrationProjectMID").ToString
                strAcIntegrationTaskMID = drProjectTask.Item("AcIntegrationTaskMID").ToString
                strAcCompanyID = drProjectTask.Item("AcCompanyID").ToString
                strImportPath = drProjectTask.Item("FileImportDirectory").ToString
                strServiceUrl = drProjectTask.Item("ServiceUrl").ToString
                strServiceUsername = drProjectTask.Item("ServiceUsername").ToString
                strServicePassword = drProjectTask.Item("ServicePassword").ToString
                ' These five extra columns must exist in the result set as well. A missing one
                ' throws before the inner Try, so the outer Catch logs it without the invoice
                ' prefix.
                strTaskMethod = drProjectTask.Item("TaskMethod").ToString
                strTaskType = drProjectTask.Item("TaskType").ToString
                strFileFormatFileName = drProjectTask.Item("FileFormatFileName").ToString()
                strFileFormatType = drProjectTask.Item("FileFormatType").ToString()
                ' An empty or DBNull CSVDelimiter column reaches the manager as an empty string.
                strCSVDelimiter = drProjectTask.Item("CSVDelimiter").ToString()

                Try
                    Dim cSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    With cSmartIntegrationTaskManager
                        .AcCompanyID = strAcCompanyID
                        .AcIntegrationProjectMID = strAcIntegrationProjectMID
                        .MySyncTriggerMethod = MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"
                        .ImportPath = strImportPath
                        .ServiceUrl = strServiceUrl
                        .ServiceUsername = strServiceUsername
                        .ServicePassword = strServicePassword

                        ' Task method and type are assigned along with the base settings, all
                        ' before the DoTask call at the end of this block.
                        .TaskMethod = strTaskMethod
                        .TaskType = strTaskType


                        ' The file format name, type and CSV delimiter are passed on exactly as
                        ' read from the row.
                        .FileFormatFileName = strFileFormatFileName
                        .FileFormatType = strFileFormatType
                        .CSVDelimiter = strCSVDelimiter

                        ' Runs this row's invoice import with every setting above already in
                        ' place.
                        .DoTask_CA_IMPORT_CUS_INVOICE()

                        SyncErrorLog = .SyncErrorLog
                    End With
                Catch ex As Exception
                    Dim strErrorMessage As String
                    strErrorMessage = "Failed to import from Northwind Aviation Customer Invoice Excel files"
                    ' Each import has its own prefix, so the log shows whether an invoice run or a
                    ' refund note run failed.
                    Throw New Exception(strErrorMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached only after every matched row's invoice import returned normally.
            bResult = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            bResult = False
        Finally
            cSQLConn.Close()
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_CA_IMPORT_CUS_INVOICE, but it selects CA_IMPORT_CUS_REFUND_NOTE rows
    ''' and runs the refund note import with the same extra task and file format settings. It
    ''' returns True only if the settings query and every row's task finish without throwing, and
    ''' True with no work when no rows match.
    ''' </summary>
    Public Function DoProcess_CA_IMPORT_CUS_REFUND_NOTE() As Boolean

        Dim bResult As Boolean = False

        Dim dateStart As Date
        Dim dateEnd As Date

        ' Opened once for the settings query and closed in Finally even when a row's import
        ' throws.
        Dim cSQLConn As New SqlConnection(FAcDBConnection.DBConnectionString)

        Dim dtActiveIntegrationProjectTask As New DataTable
        Dim strAcIntegrationProjectMID As String
        Dim strAcIntegrationTaskMID As String
        Dim strAcCompanyID As String

        Dim strImportPath As String

        Dim strServiceUrl As String
        Dim strServiceUsername As String
        Dim strServicePassword As String
        Dim strTaskMethod As String
        Dim strTaskType As String

        Dim strFileFormatFileName As String
        Dim strFileFormatType As String
        Dim strCSVDelimiter As String

        Try
            cSQLConn.Open()

            Dim strSql As String
            strSql = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using cSQLDA As New SqlDataAdapter(strSql, cSQLConn)
                cSQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                cSQLDA.SelectCommand.CommandTimeout = 600
                ' The filter value is the text "CA_IMPORT_CUS_REFUND_NOTE"; only rows stored under
                ' that task ID are processed.
                cSQLDA.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.CA_IMPORT_CUS_REFUND_NOTE.ToString)

                cSQLDA.Fill(dtActiveIntegrationProjectTask)
            End Using

            For Each drProjectTask As DataRow In dtActiveIntegrationProjectTask.Rows
                strAcIntegrationProjectMID = drProjectTask.Item("AcIntegrationProjectMID").ToString
                strAcIntegrationTaskMID = drProjectTask.Item("AcIntegrationTaskMID").ToString
                strAcCompanyID = drProjectTask.Item("AcCompanyID").ToString
                strImportPath = drProjectTask.Item("FileImportDirectory").ToString
                strServiceUrl = drProjectTask.Item("ServiceUrl").ToString
                strServiceUsername = drProjectTask.Item("ServiceUsername").ToString
                strServicePassword = drProjectTask.Item("ServicePassword").ToString
                ' The extra task and file format columns are required here too; a missing one
                ' aborts the whole run through the outer Catch.
                strTaskMethod = drProjectTask.Item("TaskMethod").ToString
                strTaskType = drProjectTask.Item("TaskType").ToString
                strFileFormatFileName = drProjectTask.Item("FileFormatFileName").ToString()
                strFileFormatType = drProjectTask.Item("FileFormatType").ToString()
                strCSVDelimiter = drProjectTask.Item("CSVDelimiter").ToString()

                Try
                    Dim cSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    With cSmartIntegrationTaskManager
                        .AcCompanyID = strAcCompanyID
                        .AcIntegrationProjectMID = strAcIntegrationProjectMID
                        .MySyncTriggerMethod = MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"
                        .ImportPath = strImportPath
                        .ServiceUrl = strServiceUrl
                        .ServiceUsername = strServiceUsername
                        .ServicePassword = strServicePassword

                        ' Task method, task type and file format settings are set on the fresh
                        ' manager before the refund note import starts.
                        .TaskMethod = strTaskMethod
                        .TaskType = strTaskType


                        .FileFormatFileName = strFileFormatFileName
                        .FileFormatType = strFileFormatType
                        .CSVDelimiter = strCSVDelimiter

                        ' The refund note import for this row runs synchronously; the log object
                        ' is read back right after it.
                        .DoTask_CA_IMPORT_CUS_REFUND_NOTE()

                        SyncErrorLog = .SyncErrorLog
                    End With
                Catch ex As Exception
                    Dim strErrorMessage As String
                    strErrorMessage = "Failed to import from Northwind Aviation Customer Refund Note Excel files"
                    ' The original exception is kept as InnerException, and this Throw leaves the
                    ' loop, so later rows wait for the next call.
                    Throw New Exception(strErrorMessage & ": " & ex.Message, ex)
                End Try
            Next

            bResult = True
        Catch ex As Exception
            ' Only the wrapped message is appended; the stack trace is not logged.
            SyncErrorLog.AppendLine(ex.Message)
            bResult = False
        Finally
            cSQLConn.Close()
        End Try

        ' False here means at least one step threw; earlier rows may already have completed their
        ' imports.
        Return bResult
    End Function
#End Region

#Region "RENDATIX Sales"
    ''' <summary>
    ''' Same flow as DoProcess_CA_IMPORT_CUS_INVOICE, selecting RENDATIX_IMPORT_CUS_CASH_SALES rows
    ''' and running the cash-sales file import for each.
    ''' </summary>
    Public Function DoProcess_RENDATIX_IMPORT_CUS_CASHSALES() As Boolean

        Dim bResult As Boolean = False

        Dim dateStart As Date
        Dim dateEnd As Date

        ' The connection is used for the settings query only and stays open until Finally.
        Dim cSQLConn As New SqlConnection(FAcDBConnection.DBConnectionString)

        Dim dtActiveIntegrationProjectTask As New DataTable
        Dim strAcIntegrationProjectMID As String
        Dim strAcIntegrationTaskMID As String
        Dim strAcCompanyID As String

        Dim strImportPath As String

        Dim strServiceUrl As String
        Dim strServiceUsername As String
        Dim strServicePassword As String
        Dim strTaskMethod As String
        Dim strTaskType As String

        Dim strFileFormatFileName As String
        Dim strFileFormatType As String
        Dim strCSVDelimiter As String

        Try
            cSQLConn.Open()

            Dim strSql As String
            strSql = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using cSQLDA As New SqlDataAdapter(strSql, cSQLConn)
                cSQLDA.SelectCommand.CommandType = CommandType.StoredProcedure
                cSQLDA.SelectCommand.CommandTimeout = 600
                ' The filter uses the member name RENDATIX_IMPORT_CUS_CASH_SALES, which has an
                ' underscore before SALES, while the method and the DoTask call are spelled
                ' CASHSALES.
                cSQLDA.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", IntegrationTaskEnum.RENDATIX_IMPORT_CUS_CASH_SALES.ToString)

                cSQLDA.Fill(dtActiveIntegrationProjectTask)
            End Using

            For Each drProjectTask As DataRow In dtActiveIntegrationProjectTask.Rows
                strAcIntegrationProjectMID = drProjectTask.Item("AcIntegrationProjectMID").ToString
                strAcIntegrationTaskMID = drProjectTask.Item("AcIntegrationTaskMID").ToString
                strAcCompanyID = drProjectTask.Item("AcCompanyID").ToString
                strImportPath = drProjectTask.Item("FileImportDirectory").ToString
                strServiceUrl = drProjectTask.Item("ServiceUrl").ToString
                strServiceUsername = drProjectTask.Item("ServiceUsername").ToString
                strServicePassword = drProjectTask.Item("ServicePassword").ToString
                ' Like the CA imports, this reads the task method, task type and file format
                ' columns; any missing column aborts the run through the outer Catch.
                strTaskMethod = drProjectTask.Item("TaskMethod").ToString
                strTaskType = drProjectTask.Item("TaskType").ToString
                strFileFormatFileName = drProjectTask.Item("FileFormatFileName").ToString()
                strFileFormatType = drProjectTask.Item("FileFormatType").ToString()
                strCSVDelimiter = drProjectTask.Item("CSVDelimiter").ToString()

                Try
                    Dim cSmartIntegrationTaskManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    With cSmartIntegrationTaskManager
                        .AcCompanyID = strAcCompanyID
                        .AcIntegrationProjectMID = strAcIntegrationProjectMID
                        .MySyncTriggerMethod = MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"
                        .ImportPath = strImportPath
                        .ServiceUrl = strServiceUrl
                        .ServiceUsername = strServiceUsername
                        .ServicePassword = strServicePassword

                        ' These are assigned before DoTask_RENDATIX_IMPORT_CUS_CASHSALES is
                        ' called, following the same order as the CA imports.
                        .TaskMethod = strTaskMethod
                        .TaskType = strTaskType


                        .FileFormatFileName = strFileFormatFileName
                        .FileFormatType = strFileFormatType
                        .CSVDelimiter = strCSVDelimiter

                        ' Runs this row's cash sales import synchronously, reporting progress on
                        ' the shared controls.
                        .DoTask_RENDATIX_IMPORT_CUS_CASHSALES()

                        SyncErrorLog = .SyncErrorLog
                    End With
                Catch ex As Exception
                    Dim strErrorMessage As String
                    ' The prefix names the cash sales import, so its failures are told apart in
                    ' the log from the CA and LANRONEX failures.
                    strErrorMessage = "Failed to import RENDATIX Cash Sales from Excel files"
                    Throw New Exception(strErrorMessage & ": " & ex.Message, ex)
                End Try
            Next

            ' Reached only after every matched row's cash sales import returned normally.
            bResult = True
        Catch ex As Exception
            ' A settings query failure and a wrapped row failure both end up as one appended line.
            SyncErrorLog.AppendLine(ex.Message)
            bResult = False
        Finally
            cSQLConn.Close()
        End Try

        ' True also covers the case where no active rows matched.
        Return bResult
    End Function
#End Region
End Class

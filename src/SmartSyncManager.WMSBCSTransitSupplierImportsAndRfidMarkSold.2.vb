' Runs scheduled integration tasks, one public function per task kind, for each project row the
' database reports as active for that task. Every function calls a stored procedure with the
' task's enum name, and for each returned row builds a fresh task manager. It copies the company
' ID, project ID, trigger method, progress controls and a fixed "PROCESS MANAGER" label onto the
' manager, then calls one or more DoTask methods. Error text gathers in the shared SyncErrorLog,
' either appended from an RFIDAntzTaskManager's own log or handed to an ALROVIKTaskManager and
' read back. A throw on any row ends the loop and the function returns False; only a finished loop
' returns True.
Imports CsvHelper
Imports CsvHelper.Configuration
Imports DevExpress.XtraEditors
Imports SmartAccLibrary
Imports DevExpress.XtraSpreadsheet.Model
Imports System.Net.Http
Imports System.Web
Imports Newtonsoft.Json
Imports Atp.Ftp
Imports Atp.FileSystem
Imports DevExpress.XtraEditors.Filtering
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraSpreadsheet.Services.Implementation
Imports Newtonsoft.Json.Linq
Imports DevExpress.Utils.Extensions
Imports DevExpress.Pdf.Native
Imports Stimulsoft.Report.Dictionary
Imports DevExpress.XtraRichEdit.Model
Imports System.Net.Mail
Imports DevExpress.Data
Imports Stimulsoft.Base
Imports System.Data.Common

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Handles the RFID_Antz_POST_MARK_SOLD task for every active project row and calls
    ''' DoTask_POST_MARK_SOLD on each. An empty result skips the loop and still returns True.
    ''' Failure to open the connection, run the procedure or finish any row returns False.
    ''' </summary>
    Public Function DoProcess_RFID_ANTZ_POST_MARK_SOLD() As Boolean
        Dim success As Boolean = False

        Dim dt As New DataTable
        ' The connection is opened before Fill, so SqlDataAdapter leaves it open instead of
        ' opening and closing it itself. It stays open through the whole loop until the Finally
        ' block closes it, though the task managers get FAcDBConnection rather than this object.
        Dim conn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            ' The four RFID functions share this procedure name and differ only in the task value
            ' passed below.
            Dim strSQL As String = "pfGetRFIDAntzProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(strSQL, conn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The query may run for up to 600 seconds, ten minutes, before the command times
                ' out and the outer Catch returns False.
                adapter.SelectCommand.CommandTimeout = 600
                ' ToString on an enum member yields its name, so the procedure matches tasks by
                ' that exact text. Renaming the enum member changes which rows come back.
                adapter.SelectCommand.Parameters.AddWithValue("AcRFIDAntzTaskMID", RFIDAntzTaskBase.RFIDAntzTaskEnum.RFID_Antz_POST_MARK_SOLD.ToString)
                adapter.Fill(dt)
            End Using

            ' Rows run in the order the procedure returns them. Order matters because one failing
            ' row stops every row after it.
            For Each row As DataRow In dt.Rows

                ' Indexing a column the result set lacks throws outside the inner Try. The outer
                ' Catch then returns False without writing anything to SyncErrorLog.
                Dim AcRFIDAntzProjectMID As String = row("AcRFIDAntzProjectMID").ToString
                Dim AcRFIDAntzTaskMID As String = row("AcRFIDAntzTaskMID").ToString
                Dim AcCompanyID As String = row("AcCompanyID").ToString

                Try

                    ' A new manager per row keeps one project's property values from carrying into
                    ' the next. The shared SyncErrorLog goes in through the constructor.
                    Dim RFIDAntzTaskManager As New RFIDAntzTaskManager(FAcDBConnection, SyncErrorLog)
                    With RFIDAntzTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcRFIDAntzProjectMID = AcRFIDAntzProjectMID
                        ' Converts this class's MySyncTriggerMethod to the enum type the manager's
                        ' property expects.
                        .MySyncTriggerMethod = CType(MySyncTriggerMethod, SQLAccountingTaskBase.SyncTriggerMethodEnum)
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        ' Every run started from these functions carries the same SyncBy text,
                        ' whatever triggered it.
                        .SyncBy = "PROCESS MANAGER"
                        .DoTask_POST_MARK_SOLD()

                        ' The manager's log text is appended here only when DoTask returns
                        ' normally. On a throw, only the Catch's line is written.
                        SyncErrorLog.AppendLine(.SyncErrorLog.ToString)
                    End With
                Catch ex As Exception
                    ' The original exception's message is logged after this fixed text and kept
                    ' as the inner exception. Rethrowing leaves the loop at once. Companies after
                    ' this one are skipped, those before keep what they already posted, and the
                    ' outer Catch turns it into False.
                    Dim ErrorDesc As String = "Failed to post mark sold API"
                    SyncErrorLog.AppendLine(ErrorDesc & ": " & ex.Message)
                    Throw New Exception(ErrorDesc, ex)
                End Try

            Next
            ' Reached only after every row has finished, including when the procedure returned no
            ' rows.
            success = True
        Catch ex As Exception
            ' The exception object is dropped here. The only record of a failure is whatever was
            ' appended to SyncErrorLog before the rethrow, and an error from Open or Fill leaves
            ' no log entry at all.
            success = False
        Finally

            ' Runs on both the success and failure paths. If Open had failed, closing the
            ' still-closed connection does nothing.
            conn.Close()
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Same flow as the mark-sold function, but for the RFID_Antz_POST_SALES_RETURN task, calling
    ''' DoTask_POST_SALES_RETURN on each project.
    ''' </summary>
    Public Function DoProcess_RFID_ANTZ_POST_SALES_RETURN() As Boolean
        Dim success As Boolean = False

        Dim dt As New DataTable
        Dim conn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            Dim strSQL As String = "pfGetRFIDAntzProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(strSQL, conn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' Only this value separates the rows fetched here from those of the other RFID
                ' functions.
                adapter.SelectCommand.Parameters.AddWithValue("AcRFIDAntzTaskMID", RFIDAntzTaskBase.RFIDAntzTaskEnum.RFID_Antz_POST_SALES_RETURN.ToString)
                adapter.Fill(dt)
            End Using

            For Each row As DataRow In dt.Rows

                Dim AcRFIDAntzProjectMID As String = row("AcRFIDAntzProjectMID").ToString
                Dim AcRFIDAntzTaskMID As String = row("AcRFIDAntzTaskMID").ToString
                Dim AcCompanyID As String = row("AcCompanyID").ToString

                Try

                    Dim RFIDAntzTaskManager As New RFIDAntzTaskManager(FAcDBConnection, SyncErrorLog)
                    With RFIDAntzTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcRFIDAntzProjectMID = AcRFIDAntzProjectMID
                        .MySyncTriggerMethod = CType(MySyncTriggerMethod, SQLAccountingTaskBase.SyncTriggerMethodEnum)
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .SyncBy = "PROCESS MANAGER"
                        ' The manager does the posting itself. This function only supplies the
                        ' row's IDs and the shared UI controls.
                        .DoTask_POST_SALES_RETURN()

                        SyncErrorLog.AppendLine(.SyncErrorLog.ToString)
                    End With
                Catch ex As Exception
                    ' Only this fixed text is logged and rethrown. The caught exception's message
                    ' and stack are not carried forward, unlike in the mark-sold function.
                    Dim ErrorDesc As String = "Failed to post sales return API"
                    SyncErrorLog.AppendLine(ErrorDesc)
                    Throw New Exception(ErrorDesc)
                End Try

            Next
            ' As above, success means every row finished, or there were none.
            success = True
        Catch ex As Exception
            success = False
        Finally

            conn.Close()
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Runs four e-commerce order steps per project in a fixed order: create, update, delete, then
    ''' void. Each step must return before the next starts, and a throw in any step skips the rest
    ''' for that project and all later projects.
    ''' </summary>
    Public Function DoProcess_RFID_ANTZ_POST_ECOM_ORDER() As Boolean
        Dim success As Boolean = False

        Dim dt As New DataTable
        Dim conn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            Dim strSQL As String = "pfGetRFIDAntzProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(strSQL, conn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' Rows are picked by the RFID_Antz_POST_ECOM_ORDER name, while four separate
                ' DoTask calls follow for each row.
                adapter.SelectCommand.Parameters.AddWithValue("AcRFIDAntzTaskMID", RFIDAntzTaskBase.RFIDAntzTaskEnum.RFID_Antz_POST_ECOM_ORDER.ToString)
                adapter.Fill(dt)
            End Using

            For Each row As DataRow In dt.Rows

                Dim AcRFIDAntzProjectMID As String = row("AcRFIDAntzProjectMID").ToString
                Dim AcRFIDAntzTaskMID As String = row("AcRFIDAntzTaskMID").ToString
                Dim AcCompanyID As String = row("AcCompanyID").ToString

                Try

                    Dim RFIDAntzTaskManager As New RFIDAntzTaskManager(FAcDBConnection, SyncErrorLog)
                    With RFIDAntzTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcRFIDAntzProjectMID = AcRFIDAntzProjectMID
                        .MySyncTriggerMethod = CType(MySyncTriggerMethod, SQLAccountingTaskBase.SyncTriggerMethodEnum)
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .SyncBy = "PROCESS MANAGER"

                        ' Setting Maximum to 100 makes the positions 25, 50, 75 and 100 read as
                        ' quarters. The bar is reset for every project row, so with several rows
                        ' it climbs to 100 and restarts at 25.
                        With pbarMaster
                            .Properties.Maximum = 100
                            .Position = 25
                        End With
                        With lblProgress
                            .Text = "Create E-Commerce Order Start"
                            ' DoEvents processes pending window messages so the label repaints
                            ' before the long blocking call below. Other queued UI events can also
                            ' run at this point.
                            Application.DoEvents()
                        End With
                        .DoTask_CREATE_ECOM_ORDER()


                        With pbarMaster
                            .Position = 50
                        End With
                        With lblProgress
                            .Text = "Update E-Commerce Order Start"
                            Application.DoEvents()
                        End With
                        ' Update runs after create, so orders created in the step above are
                        ' already present when it starts.
                        .DoTask_UPDATE_ECOM_ORDER()


                        With pbarMaster
                            .Position = 75
                        End With
                        With lblProgress
                            .Text = "Delete E-Commerce Order Start"
                            Application.DoEvents()
                        End With
                        .DoTask_DELETE_ECOM_ORDER()

                        ' The void step does not move the bar, so it stays at 75 through both the
                        ' delete and void steps.
                        With lblProgress
                            .Text = "Void E-Commerce Order Start"
                            Application.DoEvents()
                        End With
                        .DoTask_VOID_ECOM_ORDER()

                        With pbarMaster
                            .Position = 100
                        End With
                        With lblProgress
                            ' Shown after each project, so with more rows the label briefly reads
                            ' as completed before the next row resets it.
                            .Text = "Process Completed"
                            Application.DoEvents()
                        End With

                        ' Appended once after all four steps. If any step throws, none of the
                        ' manager's log for this project reaches this class's log.
                        SyncErrorLog.AppendLine(.SyncErrorLog.ToString)
                    End With
                Catch ex As Exception
                    ' Which of the four steps failed is not recorded. Only this fixed line is
                    ' added before the rethrow.
                    Dim ErrorDesc As String = "Failed to post sales return API"
                    SyncErrorLog.AppendLine(ErrorDesc)
                    Throw New Exception(ErrorDesc)
                End Try

            Next
            ' True only when every project ran all four steps without a throw.
            success = True
        Catch ex As Exception
            success = False
        Finally

            conn.Close()
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Runs three distribution order steps per project in a fixed order: create, update, delete.
    ''' Progress marks 25, 50 and 75 before each step and 100 at the end.
    ''' </summary>
    Public Function DoProcess_RFID_ANTZ_POST_DIST_ORDER() As Boolean
        Dim success As Boolean = False

        Dim dt As New DataTable
        Dim conn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            Dim strSQL As String = "pfGetRFIDAntzProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(strSQL, conn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' Rows are selected by the RFID_Antz_POST_DIST_ORDER name, then three DoTask calls
                ' run for each.
                adapter.SelectCommand.Parameters.AddWithValue("AcRFIDAntzTaskMID", RFIDAntzTaskBase.RFIDAntzTaskEnum.RFID_Antz_POST_DIST_ORDER.ToString)
                adapter.Fill(dt)
            End Using

            For Each row As DataRow In dt.Rows

                Dim AcRFIDAntzProjectMID As String = row("AcRFIDAntzProjectMID").ToString
                Dim AcRFIDAntzTaskMID As String = row("AcRFIDAntzTaskMID").ToString
                Dim AcCompanyID As String = row("AcCompanyID").ToString

                Try

                    Dim RFIDAntzTaskManager As New RFIDAntzTaskManager(FAcDBConnection, SyncErrorLog)
                    With RFIDAntzTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcRFIDAntzProjectMID = AcRFIDAntzProjectMID
                        .MySyncTriggerMethod = CType(MySyncTriggerMethod, SQLAccountingTaskBase.SyncTriggerMethodEnum)
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .SyncBy = "PROCESS MANAGER"

                        With pbarMaster
                            ' The bar is reset to 100 and 25 for every project row, the same as in
                            ' the e-commerce function.
                            .Properties.Maximum = 100
                            .Position = 25
                        End With
                        With lblProgress
                            .Text = "Create Distribution Order Start"
                            Application.DoEvents()
                        End With
                        .DoTask_CREATE_DIST_ORDER()


                        With pbarMaster
                            .Position = 50
                        End With
                        With lblProgress
                            .Text = "Update Distribution Order Start"
                            Application.DoEvents()
                        End With
                        ' Update follows create within the same manager instance, so both use the
                        ' same company and project settings.
                        .DoTask_UPDATE_DIST_ORDER()


                        With pbarMaster
                            .Position = 75
                        End With
                        With lblProgress
                            .Text = "Delete Distribution Order Start"
                            Application.DoEvents()
                        End With
                        ' Delete is the last step. After it returns the bar jumps from 75 straight
                        ' to 100.
                        .DoTask_DELETE_DIST_ORDER()

                        With pbarMaster
                            .Position = 100
                        End With
                        With lblProgress
                            .Text = "Process Completed"
                            Application.DoEvents()
                        End With

                        ' Appended only if all three steps return normally.
                        SyncErrorLog.AppendLine(.SyncErrorLog.ToString)
                    End With
                Catch ex As Exception
                    ' The same fixed text is logged whichever of the three steps threw.
                    Dim ErrorDesc As String = "Failed to post sales return API"
                    SyncErrorLog.AppendLine(ErrorDesc)
                    Throw New Exception(ErrorDesc)
                End Try

            Next
            ' Reached only when every project ran all three steps.
            success = True
        Catch ex As Exception
            success = False
        Finally

            conn.Close()
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Handles ALROVIK_UPLOAD_POS_SALES through a different procedure and column set. Its managers
    ''' take only the connection holder in the constructor and receive the process log and error log
    ''' through properties instead.
    ''' </summary>
    Public Function DoProcess_ALROVIK_UPLOAD_POS_SALES() As Boolean
        Dim success As Boolean = False

        Dim dt As New DataTable
        Dim conn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            ' The four ALROVIK-prefixed functions and the two stock ones after them share this
            ' procedure name and differ only in the task value passed.
            Dim strSQL As String = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(strSQL, conn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                adapter.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_UPLOAD_POS_SALES.ToString)
                adapter.Fill(dt)
            End Using

            For Each row As DataRow In dt.Rows

                ' Column names here use the ALROVIK prefix. The procedure's result set must supply
                ' AcALROVIKProjectMID, AcALROVIKTaskMID and AcCompanyID, or the row index throws
                ' and the run returns False.
                Dim AcALROVIKProjectMID As String = row("AcALROVIKProjectMID").ToString
                Dim AcALROVIKTaskMID As String = row("AcALROVIKTaskMID").ToString
                Dim AcCompanyID As String = row("AcCompanyID").ToString

                Try
                    Dim ALROVIKTaskManager As New ALROVIKTaskManager(FAcDBConnection)
                    With ALROVIKTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcALROVIKProjectMID = AcALROVIKProjectMID
                        .MySyncTriggerMethod = CType(MySyncTriggerMethod, SQLAccountingTaskBase.SyncTriggerMethodEnum)
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        ' mmProcessLog is passed through so the manager can write to the same
                        ' process log control this class holds.
                        .mmProcessLog = mmProcessLog
                        ' Hands this class's current log to the manager before the task runs.
                        .SyncErrorLog = SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"
                        .DoTask_UPLOAD_POS_SALES()
                        ' Reading the property back, rather than appending its text as the RFID
                        ' functions do, chains one log through every row. Whatever object the
                        ' manager holds at the end becomes this class's log for the next row.
                        SyncErrorLog = .SyncErrorLog
                    End With
                    ' Only drops the local reference. No Dispose call is made on the manager.
                    ALROVIKTaskManager = Nothing
                Catch ex As Exception
                    Dim ErrorDesc As String = "Failed to upload to ALROVIK"
                    ' On a throw, the read-back above is skipped, so this line goes to the log
                    ' object this class handed over.
                    SyncErrorLog.AppendLine(ErrorDesc)
                    Throw New Exception(ErrorDesc)
                End Try
            Next
            ' True only after every row's upload returned normally.
            success = True
        Catch ex As Exception
            success = False
        Finally
            conn.Close()
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Handles the ALROVIK_IMPORT_STOCK task, but the work per row is done by
    ''' DoTask_DOWNLOAD_STOCK. The wiring and error flow are otherwise the same as the POS sales
    ''' upload.
    ''' </summary>
    Public Function DoProcess_ALROVIK_IMPORT_STOCK() As Boolean
        Dim success As Boolean = False

        Dim dt As New DataTable
        Dim conn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            Dim strSQL As String = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(strSQL, conn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' The enum name passed here is ALROVIK_IMPORT_STOCK, which differs from the DoTask
                ' method called below.
                adapter.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_IMPORT_STOCK.ToString)
                adapter.Fill(dt)
            End Using

            For Each row As DataRow In dt.Rows

                Dim AcALROVIKProjectMID As String = row("AcALROVIKProjectMID").ToString
                Dim AcALROVIKTaskMID As String = row("AcALROVIKTaskMID").ToString
                Dim AcCompanyID As String = row("AcCompanyID").ToString

                Try
                    Dim ALROVIKTaskManager As New ALROVIKTaskManager(FAcDBConnection)
                    With ALROVIKTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcALROVIKProjectMID = AcALROVIKProjectMID
                        .MySyncTriggerMethod = CType(MySyncTriggerMethod, SQLAccountingTaskBase.SyncTriggerMethodEnum)
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        ' The log is handed over before the task and read back after it, as in the
                        ' upload function.
                        .SyncErrorLog = SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"
                        .DoTask_DOWNLOAD_STOCK()
                        SyncErrorLog = .SyncErrorLog
                    End With
                    ALROVIKTaskManager = Nothing
                Catch ex As Exception
                    Dim ErrorDesc As String = "Failed to download from ALROVIK"
                    SyncErrorLog.AppendLine(ErrorDesc)
                    ' Rethrowing leaves the loop, so projects after this one are not processed.
                    ' The outer Catch turns this into False.
                    Throw New Exception(ErrorDesc)
                End Try
            Next
            ' An empty row set also reaches here and returns True without calling the manager.
            success = True
        Catch ex As Exception
            success = False
        Finally
            conn.Close()
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Handles ALROVIK_STOCK_MASTER_INTEGRATION by calling DoTask_SYNC_STOCK_MASTER for each active
    ''' project. Log handover and failure handling follow the other ALROVIK functions.
    ''' </summary>
    Public Function DoProcess_ALROVIK_STOCK_MASTER_INTEGRATION() As Boolean
        Dim success As Boolean = False

        Dim dt As New DataTable
        Dim conn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            Dim strSQL As String = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(strSQL, conn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' Only this enum value separates these rows from the other ALROVIK tasks read
                ' through the same procedure.
                adapter.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_STOCK_MASTER_INTEGRATION.ToString)
                adapter.Fill(dt)
            End Using

            For Each row As DataRow In dt.Rows

                Dim AcALROVIKProjectMID As String = row("AcALROVIKProjectMID").ToString
                Dim AcALROVIKTaskMID As String = row("AcALROVIKTaskMID").ToString
                Dim AcCompanyID As String = row("AcCompanyID").ToString


                Try
                    Dim ALROVIKTaskManager As New ALROVIKTaskManager(FAcDBConnection)
                    With ALROVIKTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcALROVIKProjectMID = AcALROVIKProjectMID
                        .MySyncTriggerMethod = CType(MySyncTriggerMethod, SQLAccountingTaskBase.SyncTriggerMethodEnum)
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"
                        ' The log read back below comes from this call, so anything the sync
                        ' appended carries into the next row's manager.
                        .DoTask_SYNC_STOCK_MASTER()
                        SyncErrorLog = .SyncErrorLog
                    End With
                    ALROVIKTaskManager = Nothing
                Catch ex As Exception
                    Dim ErrorDesc As String = "Failed to sync with ALROVIK"
                    SyncErrorLog.AppendLine(ErrorDesc)
                    ' Only the fixed text is kept. The inner exception's message is not logged.
                    Throw New Exception(ErrorDesc)
                End Try
            Next
            ' True means every project's master sync returned without a throw.
            success = True
        Catch ex As Exception
            success = False
        Finally
            conn.Close()
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Handles ALROVIK_STOCK_COST_INTEGRATION by calling DoTask_SYNC_STOCK_COST for each active
    ''' project, with the same log chaining as the other ALROVIK functions.
    ''' </summary>
    Public Function DoProcess_ALROVIK_STOCK_COST_INTEGRATION() As Boolean
        Dim success As Boolean = False

        Dim dt As New DataTable
        Dim conn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            Dim strSQL As String = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(strSQL, conn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' The rows returned are those the procedure lists as active for the stock cost
                ' task name.
                adapter.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_STOCK_COST_INTEGRATION.ToString)
                adapter.Fill(dt)
            End Using

            For Each row As DataRow In dt.Rows

                Dim AcALROVIKProjectMID As String = row("AcALROVIKProjectMID").ToString
                Dim AcALROVIKTaskMID As String = row("AcALROVIKTaskMID").ToString
                Dim AcCompanyID As String = row("AcCompanyID").ToString
                Try
                    Dim ALROVIKTaskManager As New ALROVIKTaskManager(FAcDBConnection)
                    With ALROVIKTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcALROVIKProjectMID = AcALROVIKProjectMID
                        .MySyncTriggerMethod = CType(MySyncTriggerMethod, SQLAccountingTaskBase.SyncTriggerMethodEnum)
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"
                        ' Runs with the company and project IDs set just above, so they must be
                        ' assigned before this call.
                        .DoTask_SYNC_STOCK_COST()
                        SyncErrorLog = .SyncErrorLog
                    End With
                    ALROVIKTaskManager = Nothing
                Catch ex As Exception
                    ' The same fixed text as the POS sales upload, so the log line alone does not
                    ' show which of the two failed.
                    Dim ErrorDesc As String = "Failed to upload to ALROVIK"
                    SyncErrorLog.AppendLine(ErrorDesc)
                    Throw New Exception(ErrorDesc)
                End Try
            Next
            ' Set only when the loop finishes without a rethrow.
            success = True
        Catch ex As Exception
            success = False
        Finally
            conn.Close()
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Handles ALROVIK_STOCK_PRICE_INTEGRATION by calling DoTask_SYNC_STOCK_PRICE for each active
    ''' project. Wiring, log handover and the stop-on-first-failure rule match the stock cost
    ''' function.
    ''' </summary>
    Public Function DoProcess_ALROVIK_STOCK_PRICE_INTEGRATION() As Boolean
        Dim success As Boolean = False

        Dim dt As New DataTable
        Dim conn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()

            Dim strSQL As String = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using adapter As New SqlClient.SqlDataAdapter(strSQL, conn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                ' Only this enum value separates the price task's rows from the cost and master
                ' rows.
                adapter.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_STOCK_PRICE_INTEGRATION.ToString)
                adapter.Fill(dt)
            End Using

            For Each row As DataRow In dt.Rows

                Dim AcALROVIKProjectMID As String = row("AcALROVIKProjectMID").ToString
                Dim AcALROVIKTaskMID As String = row("AcALROVIKTaskMID").ToString
                Dim AcCompanyID As String = row("AcCompanyID").ToString

                Try
                    Dim ALROVIKTaskManager As New ALROVIKTaskManager(FAcDBConnection)
                    With ALROVIKTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcALROVIKProjectMID = AcALROVIKProjectMID
                        .MySyncTriggerMethod = CType(MySyncTriggerMethod, SQLAccountingTaskBase.SyncTriggerMethodEnum)
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster
                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"
                        ' The manager uses the mmProcessLog and SyncErrorLog assigned above, so
                        ' both must be set before this call.
                        .DoTask_SYNC_STOCK_PRICE()
                        SyncErrorLog = .SyncErrorLog
                    End With
                    ALROVIKTaskManager = Nothing
                Catch ex As Exception
                    Dim ErrorDesc As String = "Failed to upload to ALROVIK"
                    SyncErrorLog.AppendLine(ErrorDesc)
                    ' The rethrow is caught by the outer Catch, which returns False after the
                    ' connection is closed.
                    Throw New Exception(ErrorDesc)
                End Try
            Next
            success = True
        Catch ex As Exception
            success = False
        Finally
            ' Closing here also covers a failure before the loop began, such as a procedure
            ' timeout.
            conn.Close()
        End Try

        Return success
    End Function


End Class

' Runs scheduled integration tasks for two external services, RFID Antz and ALROVIK, with one
' public function per task. Each function asks a stored procedure for the project and company rows
' that have its task active as an auto task, keyed by the task enum's name. For each row it builds
' a fresh task manager, hands it the database settings, trigger method and progress controls, and
' runs one or more DoTask calls. The error log held by SmartSyncManager is the shared state: RFID
' managers get it through their constructor and have their log text appended back afterwards,
' while ALROVIK managers get it as a property and it is read back after the task. A failure in any
' row is rewrapped, ends the loop, is written to the log and makes the function return False, and
' the lookup connection is closed on every path.
Imports SmartSyncBase
Imports SmartAccLibrary
Imports System.Data.SqlClient
Imports System.Data
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraEditors


Partial Public Class SmartSyncManager

#Region "RFID_ANTZ "
    ''' <summary>
    ''' Posts sales returns for every project and company that has the RFID_Antz_POST_SALES_RETURN
    ''' auto task active. Returns True when the lookup succeeds and every row's task finishes,
    ''' including when the lookup returns no rows; otherwise it logs the first error and returns
    ''' False.
    ''' </summary>
    Public Function DoProcess_RFID_ANTZ_POST_SALES_RETURN() As Boolean
        ' Default result. It stays False unless the loop below completes, so every exception path
        ' reports failure.
        DoProcess_RFID_ANTZ_POST_SALES_RETURN = False

        ' The stored procedure must return AcRFIDAntzProjectMID, AcRFIDAntzTaskMID and AcCompanyID
        ' columns. If a name differs, the row reads below throw and the run returns False.
        Dim fcActiveRFIDAntzTaskAsDetailData As New DataTable

        ' This connection serves only the lookup query; the task managers are given
        ' FAcDBConnection rather than this object. Finally closes it whether the lookup fails, a
        ' task fails or Open itself fails.
        Dim ObjConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ObjConnection.Open()
            ' get list of las
            Dim strSQL As String = "pfGetRFIDAntzProjectTaskAsForActiveAutoTask"
            Using objAdap As SqlDataAdapter = New SqlDataAdapter(strSQL, ObjConnection)

                objAdap.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The value is in seconds, so the lookup gets up to ten minutes before SqlClient
                ' raises a timeout, which lands in the outer Catch.
                objAdap.SelectCommand.CommandTimeout = 600
                ' The key is the enum member's name as text, so this sends the string
                ' RFID_Antz_POST_SALES_RETURN. Renaming the enum member changes the key the
                ' procedure has to match.
                objAdap.SelectCommand.Parameters.AddWithValue("AcRFIDAntzTaskMID", RFIDAntzTaskBase.RFIDAntzTaskEnum.RFID_Antz_POST_SALES_RETURN.ToString)
                objAdap.Fill(fcActiveRFIDAntzTaskAsDetailData)

            End Using

            ' Rows are processed one at a time, in the order the procedure returns them. With an
            ' empty table the loop is skipped and the function still returns True.
            For Each dr As DataRow In fcActiveRFIDAntzTaskAsDetailData.Rows
                Dim AcRFIDAntzProjectMID As String = dr("AcRFIDAntzProjectMID").ToString
                Dim AcRFIDAntzTaskMID As String = dr("AcRFIDAntzTaskMID").ToString
                Dim AcCompanyID As String = dr("AcCompanyID").ToString
                Try
                    ' A new manager is created for each row, so company and project settings from
                    ' one row cannot carry over to the next. It receives this manager's error log
                    ' at construction.
                    Dim objRFIDAntzTaskManager As New RFIDAntzTaskManager(FAcDBConnection, SyncErrorLog)
                    With objRFIDAntzTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcRFIDAntzProjectMID = AcRFIDAntzProjectMID

                        ' The trigger method and the progress label and bar are the same objects
                        ' this manager holds, so the task reports to the same screen.
                        .MySyncTriggerMethod = Me.MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster

                        .SyncBy = "PROCESS MANAGER"

                        ' Does the actual post for this company. If it throws, the log append
                        ' below is skipped and the wrapped exception ends the whole run.
                        .DoTask_POST_SALES_RETURN()

                        ' Adds the text of the manager's log to this log once the task has
                        ' returned normally.
                        Me.SyncErrorLog.AppendLine(objRFIDAntzTaskManager.SyncErrorLog.ToString)

                    End With
                Catch ex As Exception
                    Dim strErr As String = "Failed to post sales return API"

                    ' The new exception carries the fixed text and ex's own message. The outer
                    ' Catch logs it and turns it into a False return, so one failing company stops
                    ' every company after it in this run.
                    Throw New Exception(strErr & ": " & ex.Message, ex)

                End Try
            Next

            ' Reached only when every row's task returned without throwing.
            DoProcess_RFID_ANTZ_POST_SALES_RETURN = True
        Catch ex As Exception
            ' Only the message text is kept, for example the fixed wrapper text, a colon, then the
            ' inner message. The exception objects and stack traces are not written to the log.
            Me.SyncErrorLog.AppendLine(ex.Message)
            DoProcess_RFID_ANTZ_POST_SALES_RETURN = False

        Finally
            ' Runs on every path, so this function does not leave the lookup connection open.
            ObjConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the e-commerce order steps (create, update, delete, void) for each project and company
    ''' with RFID_Antz_POST_ECOM_ORDER active. It uses the same lookup, log merge and
    ''' stop-on-first-failure rules as the sales-return run.
    ''' </summary>
    Public Function DoProcess_RFID_ANTZ_POST_ECOM_ORDER() As Boolean
        DoProcess_RFID_ANTZ_POST_ECOM_ORDER = False

        Dim fcActiveRFIDAntzTaskAsDetailData As New DataTable

        Dim ObjConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ObjConnection.Open()
            ' get list of las
            Dim strSQL As String = "pfGetRFIDAntzProjectTaskAsForActiveAutoTask"
            Using objAdap As SqlDataAdapter = New SqlDataAdapter(strSQL, ObjConnection)

                objAdap.SelectCommand.CommandType = CommandType.StoredProcedure
                objAdap.SelectCommand.CommandTimeout = 600
                ' One task key drives all four order steps below. There is no separate lookup per
                ' step.
                objAdap.SelectCommand.Parameters.AddWithValue("AcRFIDAntzTaskMID", RFIDAntzTaskBase.RFIDAntzTaskEnum.RFID_Antz_POST_ECOM_ORDER.ToString)
                objAdap.Fill(fcActiveRFIDAntzTaskAsDetailData)

            End Using

            For Each dr As DataRow In fcActiveRFIDAntzTaskAsDetailData.Rows
                Dim AcRFIDAntzProjectMID As String = dr("AcRFIDAntzProjectMID").ToString
                Dim AcRFIDAntzTaskMID As String = dr("AcRFIDAntzTaskMID").ToString
                Dim AcCompanyID As String = dr("AcCompanyID").ToString
                Try
                    ' Each company gets its own manager, so the four steps for one company share
                    ' that manager's settings and log.
                    Dim objRFIDAntzTaskManager As New RFIDAntzTaskManager(FAcDBConnection, SyncErrorLog)
                    With objRFIDAntzTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcRFIDAntzProjectMID = AcRFIDAntzProjectMID

                        .MySyncTriggerMethod = Me.MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster

                        .SyncBy = "PROCESS MANAGER"

                        ' The bar is put back on a 0 to 100 scale for each company. With two
                        ' companies it climbs 25, 50, 75, 100, then drops back to 25 for the
                        ' second.
                        With pbarMaster
                            .Properties.Maximum = 100
                            .Position = 25
                        End With
                        lblProgress.Text = "Create E-Commerce Order Start"
                        ' DoEvents lets queued window messages run, so the new label text and bar
                        ' position are painted before the blocking call. Any other queued UI
                        ' events can also run at this point.
                        Application.DoEvents()
                        ' The steps run in a fixed order: create, update, delete, void. If one
                        ' throws, the later steps for this company and all later companies are
                        ' skipped.
                        .DoTask_CREATE_ECOM_ORDER()

                        With pbarMaster
                            .Position = 50
                        End With
                        lblProgress.Text = "Update E-Commerce Order Start"
                        Application.DoEvents()
                        .DoTask_UPDATE_ECOM_ORDER()

                        pbarMaster.Position = 75
                        lblProgress.Text = "Delete E-Commerce Order Start"
                        Application.DoEvents()
                        .DoTask_DELETE_ECOM_ORDER()

                        ' The void step keeps the bar at 75, the same position as delete, so the
                        ' bar does not move between these two steps.
                        lblProgress.Text = "Void E-Commerce Order Start"
                        Application.DoEvents()
                        .DoTask_VOID_ECOM_ORDER()

                        ' Reaching 100 and "Process Completed" marks one company's finish, not the
                        ' end of the whole run.
                        pbarMaster.Position = 100
                        lblProgress.Text = "Process Completed"
                        Application.DoEvents()
                        ' Appended only after all four steps have succeeded for this company.
                        Me.SyncErrorLog.AppendLine(objRFIDAntzTaskManager.SyncErrorLog.ToString)

                    End With
                Catch ex As Exception
                    Dim strErr As String = "Failed to post sales return API"

                    Throw New Exception(strErr & ": " & ex.Message, ex)

                End Try
            Next

            ' True only after every company's four steps have returned normally.
            DoProcess_RFID_ANTZ_POST_ECOM_ORDER = True
        Catch ex As Exception
            ' The wrapped message from the inner Catch arrives here and is appended as text, then
            ' the run reports False.
            Me.SyncErrorLog.AppendLine(ex.Message)
            DoProcess_RFID_ANTZ_POST_ECOM_ORDER = False

        Finally
            ObjConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the distribution order steps (create, update, delete) for each project and company with
    ''' RFID_Antz_POST_DIST_ORDER active. Its lookup, log merge and failure rules match the
    ''' e-commerce run.
    ''' </summary>
    Public Function DoProcess_RFID_ANTZ_POST_DIST_ORDER() As Boolean
        DoProcess_RFID_ANTZ_POST_DIST_ORDER = False

        Dim fcActiveRFIDAntzTaskAsDetailData As New DataTable

        Dim ObjConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ObjConnection.Open()
            ' get list of las
            Dim strSQL As String = "pfGetRFIDAntzProjectTaskAsForActiveAutoTask"
            Using objAdap As SqlDataAdapter = New SqlDataAdapter(strSQL, ObjConnection)

                objAdap.SelectCommand.CommandType = CommandType.StoredProcedure
                objAdap.SelectCommand.CommandTimeout = 600
                ' The enum name RFID_Antz_POST_DIST_ORDER is the lookup key for all three
                ' distribution steps.
                objAdap.SelectCommand.Parameters.AddWithValue("AcRFIDAntzTaskMID", RFIDAntzTaskBase.RFIDAntzTaskEnum.RFID_Antz_POST_DIST_ORDER.ToString)
                objAdap.Fill(fcActiveRFIDAntzTaskAsDetailData)

            End Using

            For Each dr As DataRow In fcActiveRFIDAntzTaskAsDetailData.Rows
                Dim AcRFIDAntzProjectMID As String = dr("AcRFIDAntzProjectMID").ToString
                Dim AcRFIDAntzTaskMID As String = dr("AcRFIDAntzTaskMID").ToString
                Dim AcCompanyID As String = dr("AcCompanyID").ToString
                Try
                    Dim objRFIDAntzTaskManager As New RFIDAntzTaskManager(FAcDBConnection, SyncErrorLog)
                    With objRFIDAntzTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcRFIDAntzProjectMID = AcRFIDAntzProjectMID

                        .MySyncTriggerMethod = Me.MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster

                        .SyncBy = "PROCESS MANAGER"

                        ' There are three steps with no void, so the positions go 25, 50, 75 and
                        ' then straight to 100 at the end.
                        With pbarMaster
                            .Properties.Maximum = 100
                            .Position = 25
                        End With
                        lblProgress.Text = "Create Distribution Order Start"
                        Application.DoEvents()
                        ' If create throws, update and delete are not attempted for this company
                        ' or for any later row.
                        .DoTask_CREATE_DIST_ORDER()

                        With pbarMaster
                            .Position = 50
                        End With
                        lblProgress.Text = "Update Distribution Order Start"
                        Application.DoEvents()
                        .DoTask_UPDATE_DIST_ORDER()

                        pbarMaster.Position = 75
                        lblProgress.Text = "Delete Distribution Order Start"
                        Application.DoEvents()
                        .DoTask_DELETE_DIST_ORDER()

                        ' As in the e-commerce run, 100 marks one company's finish and the next
                        ' company resets the bar to 25.
                        pbarMaster.Position = 100
                        lblProgress.Text = "Process Completed"
                        Application.DoEvents()
                        ' Runs only after all three steps have succeeded for this company.
                        Me.SyncErrorLog.AppendLine(objRFIDAntzTaskManager.SyncErrorLog.ToString)

                    End With
                Catch ex As Exception
                    Dim strErr As String = "Failed to post sales return API"

                    Throw New Exception(strErr & ": " & ex.Message, ex)

                End Try
            Next

            ' Reached only when every distribution row finished without an exception.
            DoProcess_RFID_ANTZ_POST_DIST_ORDER = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            DoProcess_RFID_ANTZ_POST_DIST_ORDER = False

        Finally
            ObjConnection.Close()
        End Try
    End Function

#End Region

#Region "ALROVIK "

    ''' <summary>
    ''' Uploads point-of-sale sales for each company with this ALROVIK auto task active. Unlike the
    ''' RFID runs, the log is passed to the manager as a property rather than through the
    ''' constructor.
    ''' </summary>
    Public Function DoProcess_ALROVIK_UPLOAD_POS_SALES() As Boolean
        ' Stays False unless every row below completes.
        DoProcess_ALROVIK_UPLOAD_POS_SALES = False

        Dim fcActiveALROVIKTaskAsDetailData As New DataTable

        Dim ObjConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ObjConnection.Open()
            ' get list of las
            Dim strSQL As String = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using objAdap As SqlDataAdapter = New SqlDataAdapter(strSQL, ObjConnection)

                objAdap.SelectCommand.CommandType = CommandType.StoredProcedure
                objAdap.SelectCommand.CommandTimeout = 600
                ' The enum member name ALROVIK_UPLOAD_POS_SALES is sent as the task key. The
                ' procedure and column names here are the ALROVIK ones, not the RFID ones.
                objAdap.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_UPLOAD_POS_SALES.ToString)
                objAdap.Fill(fcActiveALROVIKTaskAsDetailData)

            End Using

            For Each dr As DataRow In fcActiveALROVIKTaskAsDetailData.Rows
                Dim AcALROVIKProjectMID As String = dr("AcALROVIKProjectMID").ToString
                Dim AcALROVIKTaskMID As String = dr("AcALROVIKTaskMID").ToString
                Dim AcCompanyID As String = dr("AcCompanyID").ToString
                Try
                    ' Only the connection settings go in through the constructor. The log, process
                    ' memo and progress controls are assigned as properties below.
                    Dim objALROVIKTaskManager As New ALROVIKTaskManager(FAcDBConnection)
                    With objALROVIKTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcALROVIKProjectMID = AcALROVIKProjectMID

                        .MySyncTriggerMethod = Me.MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster

                        ' The process-log control and the error log are set before the task runs,
                        ' so the task writes into the manager's current logs from its first step.
                        .mmProcessLog = mmProcessLog
                        ' The manager starts from this manager's log. After the task,
                        ' Me.SyncErrorLog is set to whatever the manager then holds.
                        .SyncErrorLog = Me.SyncErrorLog

                        .SyncBy = "PROCESS MANAGER"

                        .DoTask_UPLOAD_POS_SALES()
                        ' This read-back only runs when the task returns normally. If DoTask
                        ' throws, it is skipped and the outer Catch appends to the log held before
                        ' the call.
                        Me.SyncErrorLog = .SyncErrorLog

                    End With
                    ' Clears only the local variable, on the success path. The next row creates a
                    ' new manager anyway.
                    objALROVIKTaskManager = Nothing
                Catch ex As Exception
                    Dim strErr As String = "Failed to upload to ALROVIK"

                    Throw New Exception(strErr & ": " & ex.Message, ex)

                End Try
            Next

            DoProcess_ALROVIK_UPLOAD_POS_SALES = True
        Catch ex As Exception
            ' Appends to whichever log Me.SyncErrorLog refers to at this moment. After earlier
            ' successful rows, that is the log the last successful manager handed back.
            Me.SyncErrorLog.AppendLine(ex.Message)
            DoProcess_ALROVIK_UPLOAD_POS_SALES = False

        Finally
            ObjConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uploads point redemptions for each company with this ALROVIK task active. It follows the same
    ''' log hand-off and stop-on-first-failure rules as the sales upload.
    ''' </summary>
    Public Function DoProcess_ALROVIK_UPLOAD_POINT_REDEMPTION() As Boolean
        ' Stays False unless every company's redemption upload returns normally.
        DoProcess_ALROVIK_UPLOAD_POINT_REDEMPTION = False

        Dim fcActiveALROVIKTaskAsDetailData As New DataTable

        Dim ObjConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ObjConnection.Open()
            ' get list of las
            Dim strSQL As String = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using objAdap As SqlDataAdapter = New SqlDataAdapter(strSQL, ObjConnection)

                objAdap.SelectCommand.CommandType = CommandType.StoredProcedure
                objAdap.SelectCommand.CommandTimeout = 600
                ' ALROVIK_UPLOAD_POINT_REDEMPTION is the key, so only companies with that auto
                ' task active come back from the lookup.
                objAdap.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_UPLOAD_POINT_REDEMPTION.ToString)
                objAdap.Fill(fcActiveALROVIKTaskAsDetailData)

            End Using

            For Each dr As DataRow In fcActiveALROVIKTaskAsDetailData.Rows
                Dim AcALROVIKProjectMID As String = dr("AcALROVIKProjectMID").ToString
                Dim AcALROVIKTaskMID As String = dr("AcALROVIKTaskMID").ToString
                Dim AcCompanyID As String = dr("AcCompanyID").ToString
                Try
                    Dim objALROVIKTaskManager As New ALROVIKTaskManager(FAcDBConnection)
                    With objALROVIKTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcALROVIKProjectMID = AcALROVIKProjectMID

                        .MySyncTriggerMethod = Me.MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster

                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = Me.SyncErrorLog

                        .SyncBy = "PROCESS MANAGER"

                        ' Uploads the redemptions for this one company. An exception skips the
                        ' read-back below and stops the loop.
                        .DoTask_UPLOAD_POINT_REDEMPTION()
                        ' Takes back the manager's log so later rows and the outer Catch write to
                        ' the same log the task ended with.
                        Me.SyncErrorLog = .SyncErrorLog

                    End With
                    objALROVIKTaskManager = Nothing
                Catch ex As Exception
                    Dim strErr As String = "Failed to upload to ALROVIK"

                    Throw New Exception(strErr & ": " & ex.Message, ex)

                End Try
            Next

            ' All rows returned normally, or there were none.
            DoProcess_ALROVIK_UPLOAD_POINT_REDEMPTION = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            DoProcess_ALROVIK_UPLOAD_POINT_REDEMPTION = False

        Finally
            ObjConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Requests a sales reconciliation for each project and company with
    ''' ALROVIK_REQUEST_SALES_RECON active. It uses the same ALROVIK log hand-off and
    ''' stop-on-first-failure rules as the upload runs.
    ''' </summary>
    Public Function DoProcess_ALROVIK_REQUEST_SALES_RECON() As Boolean
        DoProcess_ALROVIK_REQUEST_SALES_RECON = False

        Dim fcActiveALROVIKTaskAsDetailData As New DataTable

        Dim ObjConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ObjConnection.Open()
            ' get list of las
            Dim strSQL As String = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using objAdap As SqlDataAdapter = New SqlDataAdapter(strSQL, ObjConnection)

                objAdap.SelectCommand.CommandType = CommandType.StoredProcedure
                objAdap.SelectCommand.CommandTimeout = 600
                ' The enum member name is the key; ALROVIK_REQUEST_SALES_RECON must match what the
                ' procedure stores for the auto task.
                objAdap.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_REQUEST_SALES_RECON.ToString)
                objAdap.Fill(fcActiveALROVIKTaskAsDetailData)

            End Using

            For Each dr As DataRow In fcActiveALROVIKTaskAsDetailData.Rows
                Dim AcALROVIKProjectMID As String = dr("AcALROVIKProjectMID").ToString()
                Dim AcALROVIKTaskMID As String = dr("AcALROVIKTaskMID").ToString()
                Dim AcCompanyID As String = dr("AcCompanyID").ToString()
                Try
                    Dim objALROVIKTaskManager As New ALROVIKTaskManager(FAcDBConnection)
                    With objALROVIKTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcALROVIKProjectMID = AcALROVIKProjectMID

                        .MySyncTriggerMethod = Me.MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster

                        .mmProcessLog = mmProcessLog
                        ' The log is handed in before the call so the reconciliation request can
                        ' add to it.
                        .SyncErrorLog = Me.SyncErrorLog

                        .SyncBy = "PROCESS MANAGER"

                        ' Runs the reconciliation request for this company only.
                        .DoTask_REQUEST_SALES_RECON()
                        ' Runs only after the request returns. On an exception, Me.SyncErrorLog
                        ' keeps the reference it held before this row.
                        Me.SyncErrorLog = .SyncErrorLog

                    End With
                    objALROVIKTaskManager = Nothing
                Catch ex As Exception
                    ' The exception reaching the outer Catch carries this fixed text followed by
                    ' the task's own message.
                    Dim strErr As String = "Failed to upload to ALROVIK"

                    Throw New Exception(strErr & ": " & ex.Message, ex)

                End Try
            Next

            DoProcess_ALROVIK_REQUEST_SALES_RECON = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            DoProcess_ALROVIK_REQUEST_SALES_RECON = False

        Finally
            ObjConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fetches stock data for each company with this task active. The lookup key ALROVIK_IMPORT_STOCK
    ''' is paired here with DoTask_DOWNLOAD_STOCK, so both must change together.
    ''' </summary>
    Public Function DoProcess_ALROVIK_IMPORT_STOCK() As Boolean
        ' Stays False unless every company's stock download finishes.
        DoProcess_ALROVIK_IMPORT_STOCK = False

        Dim fcActiveALROVIKTaskAsDetailData As New DataTable

        Dim ObjConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ObjConnection.Open()
            ' get list of las
            Dim strSQL As String = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using objAdap As SqlDataAdapter = New SqlDataAdapter(strSQL, ObjConnection)

                objAdap.SelectCommand.CommandType = CommandType.StoredProcedure
                objAdap.SelectCommand.CommandTimeout = 600
                ' The key sent is the text ALROVIK_IMPORT_STOCK.
                objAdap.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_IMPORT_STOCK.ToString)
                objAdap.Fill(fcActiveALROVIKTaskAsDetailData)

            End Using

            For Each dr As DataRow In fcActiveALROVIKTaskAsDetailData.Rows
                Dim AcALROVIKProjectMID As String = dr("AcALROVIKProjectMID").ToString
                Dim AcALROVIKTaskMID As String = dr("AcALROVIKTaskMID").ToString
                Dim AcCompanyID As String = dr("AcCompanyID").ToString
                Try
                    Dim objALROVIKTaskManager As New ALROVIKTaskManager(FAcDBConnection)
                    With objALROVIKTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcALROVIKProjectMID = AcALROVIKProjectMID

                        .MySyncTriggerMethod = Me.MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster

                        .mmProcessLog = mmProcessLog
                        ' The same log is passed in and read back after the task, as in the other
                        ' ALROVIK runs.
                        .SyncErrorLog = Me.SyncErrorLog

                        .SyncBy = "PROCESS MANAGER"

                        .DoTask_DOWNLOAD_STOCK()
                        ' Reached only if the download returned normally.
                        Me.SyncErrorLog = .SyncErrorLog

                    End With
                    objALROVIKTaskManager = Nothing
                Catch ex As Exception
                    ' This fixed text reaches the log with the underlying error.
                    Dim strErr As String = "Failed to download from ALROVIK"

                    Throw New Exception(strErr & ": " & ex.Message, ex)

                End Try
            Next

            ' True means every active company's stock download returned without throwing.
            DoProcess_ALROVIK_IMPORT_STOCK = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            DoProcess_ALROVIK_IMPORT_STOCK = False

        Finally
            ObjConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Syncs the stock master for each project and company with ALROVIK_STOCK_MASTER_INTEGRATION
    ''' active. It follows the same log hand-off and stop-on-first-failure rules as the other
    ''' ALROVIK runs.
    ''' </summary>
    Public Function DoProcess_ALROVIK_STOCK_MASTER_INTEGRATION() As Boolean
        DoProcess_ALROVIK_STOCK_MASTER_INTEGRATION = False

        Dim fcActiveALROVIKTaskAsDetailData As New DataTable

        Dim ObjConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ObjConnection.Open()
            ' get list of las
            Dim strSQL As String = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using objAdap As SqlDataAdapter = New SqlDataAdapter(strSQL, ObjConnection)

                objAdap.SelectCommand.CommandType = CommandType.StoredProcedure
                objAdap.SelectCommand.CommandTimeout = 600
                ' ALROVIK_STOCK_MASTER_INTEGRATION is sent as text and selects which companies
                ' this run visits.
                objAdap.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_STOCK_MASTER_INTEGRATION.ToString)
                objAdap.Fill(fcActiveALROVIKTaskAsDetailData)

            End Using

            For Each dr As DataRow In fcActiveALROVIKTaskAsDetailData.Rows
                Dim AcALROVIKProjectMID As String = dr("AcALROVIKProjectMID").ToString
                Dim AcALROVIKTaskMID As String = dr("AcALROVIKTaskMID").ToString
                Dim AcCompanyID As String = dr("AcCompanyID").ToString
                Try
                    Dim objALROVIKTaskManager As New ALROVIKTaskManager(FAcDBConnection)
                    With objALROVIKTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcALROVIKProjectMID = AcALROVIKProjectMID

                        .MySyncTriggerMethod = Me.MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster

                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = Me.SyncErrorLog

                        .SyncBy = "PROCESS MANAGER"

                        ' Syncs the stock master for this company. An exception skips the log
                        ' read-back and ends the loop.
                        .DoTask_SYNC_STOCK_MASTER()
                        ' Keeps Me.SyncErrorLog pointing at the log the manager ended with, so the
                        ' next row's manager starts from it.
                        Me.SyncErrorLog = .SyncErrorLog

                    End With
                    objALROVIKTaskManager = Nothing
                Catch ex As Exception
                    ' This wrapper text is what appears in the log, followed by the underlying
                    ' message, when this run fails.
                    Dim strErr As String = "Failed to sync with ALROVIK"

                    Throw New Exception(strErr & ": " & ex.Message, ex)

                End Try
            Next

            ' Set only after the loop has visited every row without an exception.
            DoProcess_ALROVIK_STOCK_MASTER_INTEGRATION = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            DoProcess_ALROVIK_STOCK_MASTER_INTEGRATION = False

        Finally
            ObjConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Syncs stock cost for each company with this task active, with the same log hand-off as the
    ''' other ALROVIK runs.
    ''' </summary>
    Public Function DoProcess_ALROVIK_STOCK_COST_INTEGRATION() As Boolean
        ' Stays False unless every company's cost sync returns normally.
        DoProcess_ALROVIK_STOCK_COST_INTEGRATION = False

        Dim fcActiveALROVIKTaskAsDetailData As New DataTable

        Dim ObjConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ObjConnection.Open()
            ' get list of las
            Dim strSQL As String = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using objAdap As SqlDataAdapter = New SqlDataAdapter(strSQL, ObjConnection)

                objAdap.SelectCommand.CommandType = CommandType.StoredProcedure
                objAdap.SelectCommand.CommandTimeout = 600
                ' The key sent is the text ALROVIK_STOCK_COST_INTEGRATION.
                objAdap.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_STOCK_COST_INTEGRATION.ToString)
                objAdap.Fill(fcActiveALROVIKTaskAsDetailData)

            End Using

            For Each dr As DataRow In fcActiveALROVIKTaskAsDetailData.Rows
                Dim AcALROVIKProjectMID As String = dr("AcALROVIKProjectMID").ToString
                Dim AcALROVIKTaskMID As String = dr("AcALROVIKTaskMID").ToString
                Dim AcCompanyID As String = dr("AcCompanyID").ToString
                Try
                    Dim objALROVIKTaskManager As New ALROVIKTaskManager(FAcDBConnection)
                    With objALROVIKTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcALROVIKProjectMID = AcALROVIKProjectMID

                        .MySyncTriggerMethod = Me.MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster

                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = Me.SyncErrorLog

                        .SyncBy = "PROCESS MANAGER"

                        ' Syncs cost for this company only. The next row gets a fresh manager with
                        ' its own company and project.
                        .DoTask_SYNC_STOCK_COST()
                        ' Reads the log back only on success. After a failure, the outer Catch
                        ' writes to the log as it stood before this row.
                        Me.SyncErrorLog = .SyncErrorLog

                    End With
                    objALROVIKTaskManager = Nothing
                Catch ex As Exception
                    Dim strErr As String = "Failed to upload to ALROVIK"

                    Throw New Exception(strErr & ": " & ex.Message, ex)

                End Try
            Next

            ' All companies returned normally, or the lookup returned none.
            DoProcess_ALROVIK_STOCK_COST_INTEGRATION = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            DoProcess_ALROVIK_STOCK_COST_INTEGRATION = False

        Finally
            ObjConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Syncs stock prices for each project and company with ALROVIK_STOCK_PRICE_INTEGRATION active.
    ''' It uses the same lookup, log hand-off and stop-on-first-failure rules as the cost sync.
    ''' </summary>
    Public Function DoProcess_ALROVIK_STOCK_PRICE_INTEGRATION() As Boolean
        DoProcess_ALROVIK_STOCK_PRICE_INTEGRATION = False

        Dim fcActiveALROVIKTaskAsDetailData As New DataTable

        Dim ObjConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ObjConnection.Open()
            ' get list of las
            Dim strSQL As String = "pfGetALROVIKProjectTaskAsForActiveAutoTask"
            Using objAdap As SqlDataAdapter = New SqlDataAdapter(strSQL, ObjConnection)

                objAdap.SelectCommand.CommandType = CommandType.StoredProcedure
                objAdap.SelectCommand.CommandTimeout = 600
                ' ALROVIK_STOCK_PRICE_INTEGRATION, as text, selects the rows this run processes.
                objAdap.SelectCommand.Parameters.AddWithValue("AcALROVIKTaskMID", ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_STOCK_PRICE_INTEGRATION.ToString)
                objAdap.Fill(fcActiveALROVIKTaskAsDetailData)

            End Using

            For Each dr As DataRow In fcActiveALROVIKTaskAsDetailData.Rows
                Dim AcALROVIKProjectMID As String = dr("AcALROVIKProjectMID").ToString
                Dim AcALROVIKTaskMID As String = dr("AcALROVIKTaskMID").ToString
                Dim AcCompanyID As String = dr("AcCompanyID").ToString
                Try
                    Dim objALROVIKTaskManager As New ALROVIKTaskManager(FAcDBConnection)
                    With objALROVIKTaskManager
                        .AcCompanyID = AcCompanyID
                        .AcALROVIKProjectMID = AcALROVIKProjectMID

                        .MySyncTriggerMethod = Me.MySyncTriggerMethod
                        .lblProgress = lblProgress
                        .pbarMaster = pbarMaster

                        .mmProcessLog = mmProcessLog
                        .SyncErrorLog = Me.SyncErrorLog

                        .SyncBy = "PROCESS MANAGER"

                        ' Syncs prices for this company. If it throws, later companies in this run
                        ' are not processed.
                        .DoTask_SYNC_STOCK_PRICE()
                        ' Only after a normal return is the manager's log taken back into this
                        ' manager.
                        Me.SyncErrorLog = .SyncErrorLog

                    End With
                    objALROVIKTaskManager = Nothing
                Catch ex As Exception
                    Dim strErr As String = "Failed to upload to ALROVIK"

                    Throw New Exception(strErr & ": " & ex.Message, ex)

                End Try
            Next

            ' Reached only when every price sync in the loop returned normally.
            DoProcess_ALROVIK_STOCK_PRICE_INTEGRATION = True
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
            DoProcess_ALROVIK_STOCK_PRICE_INTEGRATION = False

        Finally
            ' Closes the lookup connection on success and on failure alike.
            ObjConnection.Close()
        End Try

    End Function

#End Region

End Class

' Runs a set of scheduled jobs, one public function per task identifier, all built the same way.
' Each function calls the stored procedure pfGetAcSQLAccProjectTaskAsForActiveAutoTask to get the
' project rows set up for its task. For each row it opens an accounting connection with that row's
' settings, gives the connection and this manager's shared state to a new
' SQLAccountingTaskManager, runs the matching DoTask_ method, and then releases the connection.
' The four properties are the shared state: SyncErrorLog is passed in and copied back after each
' task, and the trigger method and the two DevExpress controls are passed on unchanged. A function
' returns True only when the lookup and every row finish without an exception; the first failure
' stops the loop and gives False.
Imports System.Text
Imports System.Web
Imports DevExpress.Utils.Serializing
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraSpreadsheet.Model
Imports FlexCel.Core


Partial Public Class SmartSyncManager


#Region "Class Variables"

#End Region

#Region "Property Get/Set"

    ''' <summary>
    ''' Shared message log. Each task manager gets this same StringBuilder reference before its task
    ''' runs, so anything the task appends lands here at once. After the task, the task manager's
    ''' value is copied back, so a replacement builder also carries over to the next row. It must be
    ''' assigned before a connection failure can happen, because the failure branch calls AppendLine
    ''' on it directly. If the log is Nothing, that call raises a NullReferenceException, which the
    ''' outer Catch still turns into False.
    ''' </summary>
    Public Property SyncErrorLog As Global.System.Text.StringBuilder

    ''' <summary>
    ''' Copied onto every SQLAccountingTaskManager before its task starts; nothing in these
    ''' functions reads it.
    ''' </summary>
    Public Property MySyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum

    ''' <summary>
    ''' DevExpress progress bar passed as-is to each task manager; these functions never change its
    ''' value themselves.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl

    ''' <summary>
    ''' DevExpress label passed as-is to each task manager, the same way as pbarMaster.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl

#End Region


    ''' <summary>
    ''' Runs the task identified by SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01 for every project row the
    ''' lookup returns. It returns True when all rows finish, including the case of zero rows. It
    ''' returns False as soon as the lookup, a connection check or a task throws.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01() As Boolean

        ' Starts as False and becomes True only after the loop ends; every exception path goes
        ' through the Catch, which sets it False again.
        Dim ResultFlag As Boolean = False

        Dim dt As New DataTable

        ' Used only to fill dt, but it stays open for the whole row loop, because only the outer
        ' Finally closes it.
        Dim AcSQLConnection = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            ' Opened here so that Fill leaves it open. If Open fails, for example because the
            ' server cannot be reached, the Catch returns False before any accounting connection
            ' is tried.
            AcSQLConnection.Open()


            ' The only parameter of this stored procedure picks which task's project rows come
            ' back.
            Dim sSQL = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, AcSQLConnection)
                With sqlDA
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    ' CommandTimeout is counted in seconds, so 600 means ten minutes for the
                    ' lookup alone. Each task call below has no limit set here.
                    .SelectCommand.CommandTimeout = 600 'Timeout after 10 minutes
                    With .SelectCommand.Parameters
                        ' Enum ToString gives the member name, so the value sent is the text
                        ' SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01. The other functions in this
                        ' class differ only in this name and in the DoTask_ method they call.
                        .AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01.ToString)
                    End With
                    ' Fill adds one DataRow for each record returned. With zero records the loop
                    ' body never runs and the function returns True without doing any work.
                    .Fill(dt)
                End With
            End Using

            ' Rows are handled one at a time, in the order the procedure returns them. Each row
            ' gets its own accounting manager and its own task manager, so no accounting
            ' connection is shared between rows.
            For Each dr As DataRow In dt.Rows

                ' ToString turns a DBNull field into an empty string, so null settings reach the
                ' constructor as empty text. A missing column raises an ArgumentException instead,
                ' which ends the whole run with False.
                Dim mAcCompanyID = dr("AcCompanyID").ToString
                Dim mAcSQLAccProjectMID = dr("AcSQLAccProjectMID").ToString
                Dim mSQLAccDCFFullName = dr("SQLAccDCFFullName").ToString
                Dim mSQLAccDBName = dr("SQLAccDBName").ToString
                Dim mSQLAccUserName = dr("SQLAccUserName").ToString
                Dim mSQLAccUserPassword = dr("SQLAccUserPassword").ToString

                ' Takes the row's four connection settings in this order: DCF full name, database
                ' name, user name, password.
                Dim MySQLAccountingManager As New SQLAccountingManager(mSQLAccDCFFullName, mSQLAccDBName, mSQLAccUserName, mSQLAccUserPassword)

                ' The Finally below releases this row's accounting connection on every path: after
                ' a normal task, after a task that throws, and after initialization returns False.
                Try
                    ' MyComServer is read further down only after this call has returned True.
                    If MySQLAccountingManager.DoInitializeConnection(True) Then

                        ' Built with the same FAcDBConnection whose DBConnectionString opened the
                        ' lookup connection.
                        Dim TaskMgr As New SQLAccountingTaskManager(FAcDBConnection)

                        'transfer parameter
                        TaskMgr.AcCompanyID = mAcCompanyID
                        ' Identifies which company and project this task run belongs to, taken
                        ' from the current row.
                        TaskMgr.AcSQLAccProjectMID = mAcSQLAccProjectMID
                        TaskMgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                        TaskMgr.lblProgress = Me.lblProgress
                        TaskMgr.pbarMaster = Me.pbarMaster
                        ' Passes the shared builder by reference, so text the task appends goes
                        ' straight into this manager's log.
                        TaskMgr.SyncErrorLog = Me.SyncErrorLog
                        ' The same fixed SyncBy text is written on every task started from this
                        ' class.
                        TaskMgr.SyncBy = "PROCESS MANAGER"

                        'from SQL Accounting manager
                        TaskMgr.MyComServer = MySQLAccountingManager.MyComServer
                        ' Both the server object and the manager that owns it are handed over.
                        ' That manager's connection is still released by this function's Finally,
                        ' not by the task manager.
                        TaskMgr.MySQLAccountingManager = MySQLAccountingManager

                        'trigger the task
                        TaskMgr.DoTask_UPLOAD_STOCK_TRANSFER_CUSTOM_01()

                        'return back the value to main sync manager
                        Me.SyncErrorLog = TaskMgr.SyncErrorLog
                        ' Only clears the local variable before the next row; no Dispose call is
                        ' made.
                        TaskMgr = Nothing

                    Else

                        ' The failure is both logged and thrown, so that the outer Catch returns
                        ' False. Example: with three rows where the second fails to connect, the
                        ' first row's task runs, this message is appended once, the Finally
                        ' releases the second manager, the third row is never read, and the
                        ' function returns False.
                        Dim err = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(err)
                        Throw New Exception(err)

                    End If
                Finally
                    'release connection
                    MySQLAccountingManager.DoReleaseConnection()
                End Try

            Next

            ' Reached only when every row has finished without an exception.
            ResultFlag = True

        Catch ex As Exception

            ' Every exception from the lookup, a connection check or a task ends up here. This
            ' function itself writes to SyncErrorLog only in the connection-failure case, so
            ' otherwise the caller learns only that the result is False.
            ResultFlag = False

        Finally

            ' Runs on every path. Closing a connection that never opened does nothing, so a failed
            ' Open does not cause a second exception here.
            AcSQLConnection.Close()

        End Try

        Return ResultFlag

    End Function

    ''' <summary>
    ''' Same steps as the stock transfer function, but for the SQLACC_DOWNLOAD_AGENT task, which
    ''' calls DoTask_DOWNLOAD_AGENT once for each project row.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_AGENT() As Boolean

        Dim ResultFlag As Boolean = False

        Dim dt As New DataTable

        Dim AcSQLConnection = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            ' Opened before Fill so that the lookup connection stays open until the outer Finally,
            ' after all rows have been handled.
            AcSQLConnection.Open()


            Dim sSQL = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, AcSQLConnection)
                With sqlDA
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    .SelectCommand.CommandTimeout = 600 'Timeout after 10 minutes
                    With .SelectCommand.Parameters
                        ' Sends the text SQLACC_DOWNLOAD_AGENT, so only rows set up for that task
                        ' are returned.
                        .AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_AGENT.ToString)
                    End With
                    .Fill(dt)
                End With
            End Using

            ' Each row must succeed before the next one is started; one failure skips all the rows
            ' after it.
            For Each dr As DataRow In dt.Rows

                Dim mAcCompanyID = dr("AcCompanyID").ToString
                Dim mAcSQLAccProjectMID = dr("AcSQLAccProjectMID").ToString
                Dim mSQLAccDCFFullName = dr("SQLAccDCFFullName").ToString
                Dim mSQLAccDBName = dr("SQLAccDBName").ToString
                Dim mSQLAccUserName = dr("SQLAccUserName").ToString
                Dim mSQLAccUserPassword = dr("SQLAccUserPassword").ToString

                Dim MySQLAccountingManager As New SQLAccountingManager(mSQLAccDCFFullName, mSQLAccDBName, mSQLAccUserName, mSQLAccUserPassword)

                Try
                    ' Returning False here leads to the Else branch, which logs, throws and ends
                    ' the loop.
                    If MySQLAccountingManager.DoInitializeConnection(True) Then

                        Dim TaskMgr As New SQLAccountingTaskManager(FAcDBConnection)

                        'transfer parameter
                        TaskMgr.AcCompanyID = mAcCompanyID
                        TaskMgr.AcSQLAccProjectMID = mAcSQLAccProjectMID
                        TaskMgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                        TaskMgr.lblProgress = Me.lblProgress
                        TaskMgr.pbarMaster = Me.pbarMaster
                        ' The task shares the same log builder, and its final value is copied back
                        ' after the task returns.
                        TaskMgr.SyncErrorLog = Me.SyncErrorLog
                        TaskMgr.SyncBy = "PROCESS MANAGER"

                        'from SQL Accounting manager
                        TaskMgr.MyComServer = MySQLAccountingManager.MyComServer
                        TaskMgr.MySQLAccountingManager = MySQLAccountingManager

                        'trigger the task
                        TaskMgr.DoTask_DOWNLOAD_AGENT()

                        'return back the value to main sync manager
                        Me.SyncErrorLog = TaskMgr.SyncErrorLog
                        TaskMgr = Nothing

                    Else

                        ' This text is appended once for each failed row, but the throw means at
                        ' most one row per call can reach this point.
                        Dim err = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(err)
                        Throw New Exception(err)

                    End If
                Finally
                    'release connection
                    MySQLAccountingManager.DoReleaseConnection()
                End Try

            Next

            ' True means the rows returned by the lookup were all handled, which includes the case
            ' of no rows.
            ResultFlag = True

        Catch ex As Exception

            ResultFlag = False

        Finally

            AcSQLConnection.Close()

        End Try

        Return ResultFlag

    End Function

    ''' <summary>
    ''' Runs the SQLACC_DOWNLOAD_AREA task for each project row, following the same lookup, connect,
    ''' task and release order as the other functions.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_AREA() As Boolean

        Dim ResultFlag As Boolean = False

        Dim dt As New DataTable

        Dim AcSQLConnection = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            AcSQLConnection.Open()


            Dim sSQL = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, AcSQLConnection)
                With sqlDA
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    .SelectCommand.CommandTimeout = 600 'Timeout after 10 minutes
                    With .SelectCommand.Parameters
                        ' The task identifier sent to the procedure is the enum member name
                        ' SQLACC_DOWNLOAD_AREA.
                        .AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_AREA.ToString)
                    End With
                    .Fill(dt)
                End With
            End Using

            For Each dr As DataRow In dt.Rows

                Dim mAcCompanyID = dr("AcCompanyID").ToString
                Dim mAcSQLAccProjectMID = dr("AcSQLAccProjectMID").ToString
                Dim mSQLAccDCFFullName = dr("SQLAccDCFFullName").ToString
                Dim mSQLAccDBName = dr("SQLAccDBName").ToString
                Dim mSQLAccUserName = dr("SQLAccUserName").ToString
                Dim mSQLAccUserPassword = dr("SQLAccUserPassword").ToString

                Dim MySQLAccountingManager As New SQLAccountingManager(mSQLAccDCFFullName, mSQLAccDBName, mSQLAccUserName, mSQLAccUserPassword)

                Try
                    ' The accounting manager for this row is created before this call, so the
                    ' Finally can release it even when initialization fails.
                    If MySQLAccountingManager.DoInitializeConnection(True) Then

                        Dim TaskMgr As New SQLAccountingTaskManager(FAcDBConnection)

                        'transfer parameter
                        TaskMgr.AcCompanyID = mAcCompanyID
                        ' The project ID is passed as text exactly as the row returned it,
                        ' including an empty string for a null value.
                        TaskMgr.AcSQLAccProjectMID = mAcSQLAccProjectMID
                        TaskMgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                        TaskMgr.lblProgress = Me.lblProgress
                        TaskMgr.pbarMaster = Me.pbarMaster
                        TaskMgr.SyncErrorLog = Me.SyncErrorLog
                        TaskMgr.SyncBy = "PROCESS MANAGER"

                        'from SQL Accounting manager
                        TaskMgr.MyComServer = MySQLAccountingManager.MyComServer
                        TaskMgr.MySQLAccountingManager = MySQLAccountingManager

                        'trigger the task
                        TaskMgr.DoTask_DOWNLOAD_AREA()

                        'return back the value to main sync manager
                        Me.SyncErrorLog = TaskMgr.SyncErrorLog
                        TaskMgr = Nothing

                    Else

                        Dim err = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(err)
                        ' Throwing here stops the loop; the Finally just below still runs before
                        ' control reaches the outer Catch.
                        Throw New Exception(err)

                    End If
                Finally
                    'release connection
                    MySQLAccountingManager.DoReleaseConnection()
                End Try

            Next

            ' If an exception occurs, this line is skipped and the Catch sets the result to False.
            ResultFlag = True

        Catch ex As Exception

            ResultFlag = False

        Finally

            AcSQLConnection.Close()

        End Try

        Return ResultFlag

    End Function

    ''' <summary>
    ''' Runs the SQLACC_DOWNLOAD_CURRENCY task for each project row and returns True only if all of
    ''' them finish without an exception.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_CURRENCY() As Boolean

        Dim ResultFlag As Boolean = False

        Dim dt As New DataTable

        Dim AcSQLConnection = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            ' A failure here, before any row is read, also gives False and appends nothing to
            ' SyncErrorLog.
            AcSQLConnection.Open()


            Dim sSQL = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, AcSQLConnection)
                With sqlDA
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    .SelectCommand.CommandTimeout = 600 'Timeout after 10 minutes
                    With .SelectCommand.Parameters
                        ' The enum name SQLACC_DOWNLOAD_CURRENCY is the value sent to the stored
                        ' procedure.
                        .AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_CURRENCY.ToString)
                    End With
                    .Fill(dt)
                End With
            End Using

            For Each dr As DataRow In dt.Rows

                Dim mAcCompanyID = dr("AcCompanyID").ToString
                Dim mAcSQLAccProjectMID = dr("AcSQLAccProjectMID").ToString
                Dim mSQLAccDCFFullName = dr("SQLAccDCFFullName").ToString
                Dim mSQLAccDBName = dr("SQLAccDBName").ToString
                Dim mSQLAccUserName = dr("SQLAccUserName").ToString
                Dim mSQLAccUserPassword = dr("SQLAccUserPassword").ToString

                Dim MySQLAccountingManager As New SQLAccountingManager(mSQLAccDCFFullName, mSQLAccDBName, mSQLAccUserName, mSQLAccUserPassword)

                Try
                    ' Each row's connection is opened fresh; settings from one row never carry
                    ' over to the next.
                    If MySQLAccountingManager.DoInitializeConnection(True) Then

                        Dim TaskMgr As New SQLAccountingTaskManager(FAcDBConnection)

                        'transfer parameter
                        TaskMgr.AcCompanyID = mAcCompanyID
                        TaskMgr.AcSQLAccProjectMID = mAcSQLAccProjectMID
                        TaskMgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                        TaskMgr.lblProgress = Me.lblProgress
                        TaskMgr.pbarMaster = Me.pbarMaster
                        ' Any text the task appends goes into the shared builder as it runs.
                        TaskMgr.SyncErrorLog = Me.SyncErrorLog
                        TaskMgr.SyncBy = "PROCESS MANAGER"

                        'from SQL Accounting manager
                        TaskMgr.MyComServer = MySQLAccountingManager.MyComServer
                        TaskMgr.MySQLAccountingManager = MySQLAccountingManager

                        'trigger the task
                        TaskMgr.DoTask_DOWNLOAD_CURRENCY()

                        'return back the value to main sync manager
                        Me.SyncErrorLog = TaskMgr.SyncErrorLog
                        TaskMgr = Nothing

                    Else

                        Dim err = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(err)
                        ' The thrown exception carries the same text that was just appended to the
                        ' log.
                        Throw New Exception(err)

                    End If
                Finally
                    'release connection
                    MySQLAccountingManager.DoReleaseConnection()
                End Try

            Next

            ResultFlag = True

        Catch ex As Exception

            ResultFlag = False

        Finally

            AcSQLConnection.Close()

        End Try

        Return ResultFlag

    End Function

    ''' <summary>
    ''' Runs the SQLACC_DOWNLOAD_TERM task for each project row, with the same row handling and True
    ''' or False result as the other functions.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_TERM() As Boolean

        Dim ResultFlag As Boolean = False

        Dim dt As New DataTable

        Dim AcSQLConnection = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            AcSQLConnection.Open()


            Dim sSQL = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, AcSQLConnection)
                With sqlDA
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    .SelectCommand.CommandTimeout = 600 'Timeout after 10 minutes
                    With .SelectCommand.Parameters
                        ' Sends the text SQLACC_DOWNLOAD_TERM, so the row set matches this task
                        ' only.
                        .AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_TERM.ToString)
                    End With
                    .Fill(dt)
                End With
            End Using

            For Each dr As DataRow In dt.Rows

                Dim mAcCompanyID = dr("AcCompanyID").ToString
                Dim mAcSQLAccProjectMID = dr("AcSQLAccProjectMID").ToString
                Dim mSQLAccDCFFullName = dr("SQLAccDCFFullName").ToString
                Dim mSQLAccDBName = dr("SQLAccDBName").ToString
                Dim mSQLAccUserName = dr("SQLAccUserName").ToString
                Dim mSQLAccUserPassword = dr("SQLAccUserPassword").ToString

                Dim MySQLAccountingManager As New SQLAccountingManager(mSQLAccDCFFullName, mSQLAccDBName, mSQLAccUserName, mSQLAccUserPassword)

                Try
                    ' Only after a True result here are the task manager and its properties set
                    ' up.
                    If MySQLAccountingManager.DoInitializeConnection(True) Then

                        Dim TaskMgr As New SQLAccountingTaskManager(FAcDBConnection)

                        'transfer parameter
                        TaskMgr.AcCompanyID = mAcCompanyID
                        TaskMgr.AcSQLAccProjectMID = mAcSQLAccProjectMID
                        TaskMgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                        TaskMgr.lblProgress = Me.lblProgress
                        TaskMgr.pbarMaster = Me.pbarMaster
                        ' The log is shared both ways: the task appends into the same builder, and
                        ' the value is copied back after the task.
                        TaskMgr.SyncErrorLog = Me.SyncErrorLog
                        TaskMgr.SyncBy = "PROCESS MANAGER"

                        'from SQL Accounting manager
                        TaskMgr.MyComServer = MySQLAccountingManager.MyComServer
                        TaskMgr.MySQLAccountingManager = MySQLAccountingManager

                        'trigger the task
                        TaskMgr.DoTask_DOWNLOAD_TERM()

                        'return back the value to main sync manager
                        Me.SyncErrorLog = TaskMgr.SyncErrorLog
                        TaskMgr = Nothing

                    Else

                        Dim err = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(err)
                        ' Turns a failed connection into an exception, so the rest of the row loop
                        ' is skipped and the result is False.
                        Throw New Exception(err)

                    End If
                Finally
                    'release connection
                    MySQLAccountingManager.DoReleaseConnection()
                End Try

            Next

            ResultFlag = True

        Catch ex As Exception

            ResultFlag = False

        Finally

            AcSQLConnection.Close()

        End Try

        Return ResultFlag

    End Function

    ''' <summary>
    ''' Runs the SQLACC_DOWNLOAD_TARIFF task for each project row in the same way as the other
    ''' functions in this class.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_TARIFF() As Boolean

        Dim ResultFlag As Boolean = False

        Dim dt As New DataTable

        Dim AcSQLConnection = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            AcSQLConnection.Open()


            Dim sSQL = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, AcSQLConnection)
                With sqlDA
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    .SelectCommand.CommandTimeout = 600 'Timeout after 10 minutes
                    With .SelectCommand.Parameters
                        ' The enum member name SQLACC_DOWNLOAD_TARIFF is sent as the parameter
                        ' value.
                        .AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_TARIFF.ToString)
                    End With
                    .Fill(dt)
                End With
            End Using

            For Each dr As DataRow In dt.Rows

                Dim mAcCompanyID = dr("AcCompanyID").ToString
                Dim mAcSQLAccProjectMID = dr("AcSQLAccProjectMID").ToString
                Dim mSQLAccDCFFullName = dr("SQLAccDCFFullName").ToString
                Dim mSQLAccDBName = dr("SQLAccDBName").ToString
                Dim mSQLAccUserName = dr("SQLAccUserName").ToString
                Dim mSQLAccUserPassword = dr("SQLAccUserPassword").ToString

                Dim MySQLAccountingManager As New SQLAccountingManager(mSQLAccDCFFullName, mSQLAccDBName, mSQLAccUserName, mSQLAccUserPassword)

                Try
                    ' A row with empty connection settings reaches this call with empty strings,
                    ' and what happens then depends on DoInitializeConnection.
                    If MySQLAccountingManager.DoInitializeConnection(True) Then

                        Dim TaskMgr As New SQLAccountingTaskManager(FAcDBConnection)

                        'transfer parameter
                        TaskMgr.AcCompanyID = mAcCompanyID
                        TaskMgr.AcSQLAccProjectMID = mAcSQLAccProjectMID
                        TaskMgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                        TaskMgr.lblProgress = Me.lblProgress
                        TaskMgr.pbarMaster = Me.pbarMaster
                        ' The same StringBuilder is shared by every task manager created in this
                        ' call.
                        TaskMgr.SyncErrorLog = Me.SyncErrorLog
                        TaskMgr.SyncBy = "PROCESS MANAGER"

                        'from SQL Accounting manager
                        TaskMgr.MyComServer = MySQLAccountingManager.MyComServer
                        TaskMgr.MySQLAccountingManager = MySQLAccountingManager

                        'trigger the task
                        TaskMgr.DoTask_DOWNLOAD_TARIFF()

                        'return back the value to main sync manager
                        Me.SyncErrorLog = TaskMgr.SyncErrorLog
                        TaskMgr = Nothing

                    Else

                        Dim err = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(err)
                        Throw New Exception(err)

                    End If
                Finally
                    'release connection
                    MySQLAccountingManager.DoReleaseConnection()
                End Try

            Next

            ' Reached only after the loop has finished every row without an exception.
            ResultFlag = True

        Catch ex As Exception

            ResultFlag = False

        Finally

            AcSQLConnection.Close()

        End Try

        Return ResultFlag

    End Function

    ''' <summary>
    ''' Runs the SQLACC_DOWNLOAD_STOCK_GROUP task for each project row and returns False at the
    ''' first row that throws.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP() As Boolean

        Dim ResultFlag As Boolean = False

        Dim dt As New DataTable

        Dim AcSQLConnection = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            AcSQLConnection.Open()


            Dim sSQL = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, AcSQLConnection)
                With sqlDA
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    .SelectCommand.CommandTimeout = 600 'Timeout after 10 minutes
                    With .SelectCommand.Parameters
                        ' Sends the text SQLACC_DOWNLOAD_STOCK_GROUP, which is a different
                        ' identifier from the _AS_GLPOST task handled by the next function.
                        .AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_GROUP.ToString)
                    End With
                    .Fill(dt)
                End With
            End Using

            For Each dr As DataRow In dt.Rows

                Dim mAcCompanyID = dr("AcCompanyID").ToString
                Dim mAcSQLAccProjectMID = dr("AcSQLAccProjectMID").ToString
                Dim mSQLAccDCFFullName = dr("SQLAccDCFFullName").ToString
                Dim mSQLAccDBName = dr("SQLAccDBName").ToString
                Dim mSQLAccUserName = dr("SQLAccUserName").ToString
                Dim mSQLAccUserPassword = dr("SQLAccUserPassword").ToString

                Dim MySQLAccountingManager As New SQLAccountingManager(mSQLAccDCFFullName, mSQLAccDBName, mSQLAccUserName, mSQLAccUserPassword)

                Try
                    ' The connection is released in the Finally whatever this call returns.
                    If MySQLAccountingManager.DoInitializeConnection(True) Then

                        Dim TaskMgr As New SQLAccountingTaskManager(FAcDBConnection)

                        'transfer parameter
                        TaskMgr.AcCompanyID = mAcCompanyID
                        TaskMgr.AcSQLAccProjectMID = mAcSQLAccProjectMID
                        TaskMgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                        TaskMgr.lblProgress = Me.lblProgress
                        TaskMgr.pbarMaster = Me.pbarMaster
                        ' Log entries written by the task stay in this manager's log after the
                        ' copy-back.
                        TaskMgr.SyncErrorLog = Me.SyncErrorLog
                        TaskMgr.SyncBy = "PROCESS MANAGER"

                        'from SQL Accounting manager
                        TaskMgr.MyComServer = MySQLAccountingManager.MyComServer
                        TaskMgr.MySQLAccountingManager = MySQLAccountingManager

                        'trigger the task
                        TaskMgr.DoTask_DOWNLOAD_STOCK_GROUP()

                        'return back the value to main sync manager
                        Me.SyncErrorLog = TaskMgr.SyncErrorLog
                        TaskMgr = Nothing

                    Else

                        Dim err = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(err)
                        ' Ends the row loop. The lookup connection then closes in the outer
                        ' Finally.
                        Throw New Exception(err)

                    End If
                Finally
                    'release connection
                    MySQLAccountingManager.DoReleaseConnection()
                End Try

            Next

            ResultFlag = True

        Catch ex As Exception

            ResultFlag = False

        Finally

            AcSQLConnection.Close()

        End Try

        Return ResultFlag

    End Function

    ''' <summary>
    ''' Runs the SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST task for each project row, using the same
    ''' steps as the plain stock group function but calling a different task method.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST() As Boolean

        Dim ResultFlag As Boolean = False

        Dim dt As New DataTable

        Dim AcSQLConnection = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            AcSQLConnection.Open()


            Dim sSQL = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, AcSQLConnection)
                With sqlDA
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    .SelectCommand.CommandTimeout = 600 'Timeout after 10 minutes
                    With .SelectCommand.Parameters
                        ' The enum member ends in _AS_GLPOST, while the task method called below
                        ' is spelled DoTask_DOWNLOAD_STOCK_GROUP_As_GLPost. Visual Basic ignores
                        ' case in identifiers, so the two still match.
                        .AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST.ToString)
                    End With
                    .Fill(dt)
                End With
            End Using

            For Each dr As DataRow In dt.Rows

                Dim mAcCompanyID = dr("AcCompanyID").ToString
                Dim mAcSQLAccProjectMID = dr("AcSQLAccProjectMID").ToString
                Dim mSQLAccDCFFullName = dr("SQLAccDCFFullName").ToString
                Dim mSQLAccDBName = dr("SQLAccDBName").ToString
                Dim mSQLAccUserName = dr("SQLAccUserName").ToString
                Dim mSQLAccUserPassword = dr("SQLAccUserPassword").ToString

                Dim MySQLAccountingManager As New SQLAccountingManager(mSQLAccDCFFullName, mSQLAccDBName, mSQLAccUserName, mSQLAccUserPassword)

                Try
                    ' MyComServer is read only after a successful initialization.
                    If MySQLAccountingManager.DoInitializeConnection(True) Then

                        Dim TaskMgr As New SQLAccountingTaskManager(FAcDBConnection)

                        'transfer parameter
                        TaskMgr.AcCompanyID = mAcCompanyID
                        TaskMgr.AcSQLAccProjectMID = mAcSQLAccProjectMID
                        TaskMgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                        TaskMgr.lblProgress = Me.lblProgress
                        TaskMgr.pbarMaster = Me.pbarMaster
                        ' Passes the shared log by reference, so the task's text lands in this
                        ' manager's log.
                        TaskMgr.SyncErrorLog = Me.SyncErrorLog
                        TaskMgr.SyncBy = "PROCESS MANAGER"

                        'from SQL Accounting manager
                        TaskMgr.MyComServer = MySQLAccountingManager.MyComServer
                        TaskMgr.MySQLAccountingManager = MySQLAccountingManager

                        'trigger the task
                        TaskMgr.DoTask_DOWNLOAD_STOCK_GROUP_As_GLPost()

                        'return back the value to main sync manager
                        Me.SyncErrorLog = TaskMgr.SyncErrorLog
                        TaskMgr = Nothing

                    Else

                        Dim err = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(err)
                        ' A failure on any row stops the remaining rows for this task only; each
                        ' other function runs its own lookup and loop separately.
                        Throw New Exception(err)

                    End If
                Finally
                    'release connection
                    MySQLAccountingManager.DoReleaseConnection()
                End Try

            Next

            ResultFlag = True

        Catch ex As Exception

            ResultFlag = False

        Finally

            AcSQLConnection.Close()

        End Try

        Return ResultFlag

    End Function

    ''' <summary>
    ''' Runs the SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE task for each project row. It uses the
    ''' same lookup as the stock transfer upload function above, but with its own task identifier
    ''' and task method.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE() As Boolean

        Dim ResultFlag As Boolean = False

        Dim dt As New DataTable

        Dim AcSQLConnection = New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            AcSQLConnection.Open()


            Dim sSQL = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using sqlDA As New SqlClient.SqlDataAdapter(sSQL, AcSQLConnection)
                With sqlDA
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    .SelectCommand.CommandTimeout = 600 'Timeout after 10 minutes
                    With .SelectCommand.Parameters
                        ' Sends the text SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE, so only
                        ' projects set up for this task are returned.
                        .AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE.ToString)
                    End With
                    .Fill(dt)
                End With
            End Using

            For Each dr As DataRow In dt.Rows

                Dim mAcCompanyID = dr("AcCompanyID").ToString
                Dim mAcSQLAccProjectMID = dr("AcSQLAccProjectMID").ToString
                Dim mSQLAccDCFFullName = dr("SQLAccDCFFullName").ToString
                Dim mSQLAccDBName = dr("SQLAccDBName").ToString
                Dim mSQLAccUserName = dr("SQLAccUserName").ToString
                Dim mSQLAccUserPassword = dr("SQLAccUserPassword").ToString

                Dim MySQLAccountingManager As New SQLAccountingManager(mSQLAccDCFFullName, mSQLAccDBName, mSQLAccUserName, mSQLAccUserPassword)

                Try
                    ' Each row's accounting connection is opened and released on its own, before
                    ' the next row is read.
                    If MySQLAccountingManager.DoInitializeConnection(True) Then

                        Dim TaskMgr As New SQLAccountingTaskManager(FAcDBConnection)

                        'transfer parameter
                        TaskMgr.AcCompanyID = mAcCompanyID
                        TaskMgr.AcSQLAccProjectMID = mAcSQLAccProjectMID
                        TaskMgr.MySyncTriggerMethod = Me.MySyncTriggerMethod
                        TaskMgr.lblProgress = Me.lblProgress
                        TaskMgr.pbarMaster = Me.pbarMaster
                        ' The task gets the same log reference, and its final value is copied back
                        ' after the task returns.
                        TaskMgr.SyncErrorLog = Me.SyncErrorLog
                        TaskMgr.SyncBy = "PROCESS MANAGER"

                        'from SQL Accounting manager
                        TaskMgr.MyComServer = MySQLAccountingManager.MyComServer
                        TaskMgr.MySQLAccountingManager = MySQLAccountingManager

                        'trigger the task
                        TaskMgr.DoTask_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE()

                        'return back the value to main sync manager
                        Me.SyncErrorLog = TaskMgr.SyncErrorLog
                        TaskMgr = Nothing

                    Else

                        Dim err = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(err)
                        ' Logged and then thrown so that the loop stops and the function returns
                        ' False.
                        Throw New Exception(err)

                    End If
                Finally
                    'release connection
                    MySQLAccountingManager.DoReleaseConnection()
                End Try

            Next

            ' True here means every returned row ran its task without an exception.
            ResultFlag = True

        Catch ex As Exception

            ResultFlag = False

        Finally

            ' Closes the lookup connection only after every row's accounting connection has
            ' already been released.
            AcSQLConnection.Close()

        End Try

        Return ResultFlag

    End Function

End Class

' Runs the scheduled accounting sync jobs, with one public function per task type and the same
' flow in each. A function asks the application database, through the stored procedure
' pfGetAcSQLAccProjectTaskAsForActiveAutoTask, for the rows of its task ID. For each row it opens
' an SQLAccountingManager with that row's settings, hands it to a new SQLAccountingTaskManager
' together with this class's trigger method, progress controls and SyncErrorLog, and runs one
' DoTask_ method. SyncErrorLog is the shared state: it goes into each task manager, is read back
' after the task, and exception messages are appended to it. A function returns True only when
' every row finished without an exception.
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient

Partial Public Class SmartSyncManager

#Region "Basic Process"

#End Region

    ''' <summary>
    ''' Runs DoTask_UPLOAD_COMPANY_CATEGORY for every row returned for the
    ''' SQLACC_UPLOAD_COMPANY_CATEGORY task ID. It returns True when all rows complete, and also
    ''' when the procedure returns no rows. It returns False as soon as any exception occurs, and
    ''' later rows are then not attempted. The eight functions below repeat this body, differing
    ''' only in the enum member passed as AcSQLAccTaskID and the DoTask_ method called, so a change
    ''' to the shared flow must be repeated in each of them.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY() As Boolean
        Dim bReturn As Boolean = False
        ' Receives the procedure's result rows; when there are none the loop body never runs and
        ' the function still reaches the True result.
        Dim oDataSet As New DataTable
        ' The lookup connection is not wrapped in Using; the outer Finally closes it instead,
        ' whether the query, a per-row connection or a task fails.
        Dim oSQLConnection As New System.Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' Opened before Fill; SqlDataAdapter.Fill leaves an already open connection open, so
            ' it stays open through the loop until the outer Finally.
            oSQLConnection.Open()

            Dim sCmdText As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlDataAdapter(sCmdText, oSQLConnection)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout is in seconds, so the procedure gets up to ten minutes; past that a
                ' SqlException goes to the outer Catch before any row is processed.
                oCmd.SelectCommand.CommandTimeout = 600
                ' An enum member's ToString yields its name, here SQLACC_UPLOAD_COMPANY_CATEGORY,
                ' so the task IDs the procedure receives are tied to the enum member names;
                ' renaming a member changes which rows come back.
                oCmd.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_COMPANY_CATEGORY.ToString)
                oCmd.Fill(oDataSet)
            End Using

            For Each drw As DataRow In oDataSet.Rows
                ' Columns are read by name; a column missing from the result makes the DataRow
                ' indexer throw, which ends the loop through the outer Catch with a False result.
                Dim sAcCompanyID As String = drw("AcCompanyID").ToString
                Dim sAcSQLAccProjectMID As String = drw("AcSQLAccProjectMID").ToString
                Dim sSQLAccDCFFullName As String = drw("SQLAccDCFFullName").ToString
                Dim sSQLAccDBName As String = drw("SQLAccDBName").ToString
                Dim sSQLAccUserName As String = drw("SQLAccUserName").ToString
                Dim sSQLAccUserPassword As String = drw("SQLAccUserPassword").ToString

                ' A new SQLAccountingManager is built for every row, so each row is processed
                ' against its own data file, database and credentials rather than a connection
                ' reused from an earlier row. If this constructor throws, it does so before the
                ' inner Try, so no DoReleaseConnection call is made for it.
                Dim oSQLAccountingManager As New SQLAccountingManager(sSQLAccDCFFullName, sSQLAccDBName, sSQLAccUserName, sSQLAccUserPassword)
                ' This inner Try has no Catch. Its only job is to make sure DoReleaseConnection
                ' runs for this row, while any exception still travels on to the outer Catch.
                Try
                    ' DoInitializeConnection sits inside the Try, so even if it throws rather than
                    ' returning False, the connection is still released below. The task manager is
                    ' created only when it returns True.
                    If oSQLAccountingManager.DoInitializeConnection(True) Then
                        ' A fresh task manager per row, built on the same FAcDBConnection whose
                        ' connection string served the lookup query.
                        Dim oSQLAccountingTimeManager As New SQLAccountingTaskManager(FAcDBConnection)
                        oSQLAccountingTimeManager.AcCompanyID = sAcCompanyID
                        oSQLAccountingTimeManager.AcSQLAccProjectMID = sAcSQLAccProjectMID
                        ' The trigger method and the progress label and bar are handed on
                        ' unchanged, so every row's task reports to the same controls this class
                        ' holds.
                        oSQLAccountingTimeManager.MySyncTriggerMethod = MySyncTriggerMethod
                        oSQLAccountingTimeManager.lblProgress = lblProgress
                        oSQLAccountingTimeManager.pbarMaster = pbarMaster
                        ' The log is handed to the task manager before the task runs and taken
                        ' back after it, so each row works on the log left by the row before.
                        oSQLAccountingTimeManager.SyncErrorLog = SyncErrorLog
                        ' Every task started from these functions is stamped with the fixed SyncBy
                        ' text PROCESS MANAGER.
                        oSQLAccountingTimeManager.SyncBy = "PROCESS MANAGER"
                        ' MyComServer is read only after DoInitializeConnection has succeeded. The
                        ' manager itself is passed too, so the task works through the connection
                        ' opened for this row.
                        oSQLAccountingTimeManager.MyComServer = oSQLAccountingManager.MyComServer
                        oSQLAccountingTimeManager.MySQLAccountingManager = oSQLAccountingManager

                        ' If this throws, the log read-back and the reference reset are skipped.
                        ' The inner Finally still releases the connection, and then the outer
                        ' Catch ends the run.
                        oSQLAccountingTimeManager.DoTask_UPLOAD_COMPANY_CATEGORY()
                        ' This class continues with whatever log the task manager ended with, and
                        ' the next row passes that log on again.
                        SyncErrorLog = oSQLAccountingTimeManager.SyncErrorLog

                        ' Only drops the local reference; the task manager is not disposed here.
                        oSQLAccountingTimeManager = Nothing
                    Else
                        ' The throw below leaves the loop, so companies after a failed connection
                        ' are not processed in this run. The outer Catch logs the message.
                        Dim sProcessError As String = "Failed to connect to SQL Accounting."
                        Throw New Exception(sProcessError)
                    End If
                Finally
                    ' Runs on the success path, on the failed-connection path and when the task
                    ' throws. For example, with three rows where the second fails to connect, row
                    ' one runs and is released, and row two is released here before its exception
                    ' reaches the outer Catch. Row three is never read, and the function returns
                    ' False.
                    oSQLAccountingManager.DoReleaseConnection()
                End Try
            Next
            ' Reached only when the loop ends without an exception, whether it handled several
            ' rows or none.
            bReturn = True
        Catch ex As Exception
            ' The exception message is recorded in SyncErrorLog so the cause of the failed run is
            ' kept.
            SyncErrorLog.AppendLine(ex.Message)
            bReturn = False
        Finally
            ' Closes the lookup connection on both outcomes. Close on a SqlConnection that never
            ' opened does not throw, so a failed Open still falls through to the Catch result.
            oSQLConnection.Close()
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Same flow as the function above, for the SQLACC_DOWNLOAD_COMPANY_CATEGORY task ID, calling
    ''' DoTask_DOWNLOAD_COMPANY_CATEGORY for each row. It has the same per-row release, log hand-off
    ''' and stop-at-first-exception result.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_COMPANY_CATEGORY() As Boolean
        Dim bReturn As Boolean = False
        Dim oDataSet As New DataTable
        Dim oSQLConnection As New System.Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            oSQLConnection.Open()

            Dim sCmdText As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlDataAdapter(sCmdText, oSQLConnection)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                ' The parameter carries the name SQLACC_DOWNLOAD_COMPANY_CATEGORY, so only rows
                ' the procedure returns for that ID are processed; rows for the upload task ID are
                ' left to the function above.
                oCmd.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_COMPANY_CATEGORY.ToString)
                oCmd.Fill(oDataSet)
            End Using

            For Each drw As DataRow In oDataSet.Rows
                Dim sAcCompanyID As String = drw("AcCompanyID").ToString
                Dim sAcSQLAccProjectMID As String = drw("AcSQLAccProjectMID").ToString
                Dim sSQLAccDCFFullName As String = drw("SQLAccDCFFullName").ToString
                Dim sSQLAccDBName As String = drw("SQLAccDBName").ToString
                Dim sSQLAccUserName As String = drw("SQLAccUserName").ToString
                Dim sSQLAccUserPassword As String = drw("SQLAccUserPassword").ToString

                Dim oSQLAccountingManager As New SQLAccountingManager(sSQLAccDCFFullName, sSQLAccDBName, sSQLAccUserName, sSQLAccUserPassword)
                Try
                    ' When this returns False, the Else branch throws, and the inner Finally still
                    ' calls DoReleaseConnection on the manager whose connection did not open.
                    If oSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim oSQLAccountingTimeManager As New SQLAccountingTaskManager(FAcDBConnection)
                        oSQLAccountingTimeManager.AcCompanyID = sAcCompanyID
                        oSQLAccountingTimeManager.AcSQLAccProjectMID = sAcSQLAccProjectMID
                        oSQLAccountingTimeManager.MySyncTriggerMethod = MySyncTriggerMethod
                        oSQLAccountingTimeManager.lblProgress = lblProgress
                        oSQLAccountingTimeManager.pbarMaster = pbarMaster
                        oSQLAccountingTimeManager.SyncErrorLog = SyncErrorLog
                        oSQLAccountingTimeManager.SyncBy = "PROCESS MANAGER"
                        oSQLAccountingTimeManager.MyComServer = oSQLAccountingManager.MyComServer
                        oSQLAccountingTimeManager.MySQLAccountingManager = oSQLAccountingManager

                        ' Rows run one at a time in the order the procedure returned them, each
                        ' finishing and being released before the next row's manager is built.
                        oSQLAccountingTimeManager.DoTask_DOWNLOAD_COMPANY_CATEGORY()
                        ' Without an exception the loop goes on to the next row, whatever the task
                        ' wrote to the log; only exceptions stop the run.
                        SyncErrorLog = oSQLAccountingTimeManager.SyncErrorLog

                        oSQLAccountingTimeManager = Nothing
                    Else
                        Dim sProcessError As String = "Failed to connect to SQL Accounting."
                        ' The outer Catch logs the message.
                        Throw New Exception(sProcessError)
                    End If
                Finally
                    oSQLAccountingManager.DoReleaseConnection()
                End Try
            Next
            bReturn = True
        Catch ex As Exception
            ' Only the message text is appended; the exception type and stack trace are not kept
            ' in the log.
            SyncErrorLog.AppendLine(ex.Message)
            bReturn = False
        Finally
            ' Runs after the Catch, so the lookup connection is closed even when appending to the
            ' log is the last thing the function did.
            oSQLConnection.Close()
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Runs DoTask_DOWNLOAD_CUSTOMER for each row returned for the SQLACC_DOWNLOAD_CUSTOMER task
    ''' ID. Connection handling, the log hand-off and the True or False result follow the same rules
    ''' as the functions above.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_CUSTOMER() As Boolean
        Dim bReturn As Boolean = False
        Dim oDataSet As New DataTable
        Dim oSQLConnection As New System.Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' Each call opens its own lookup connection. Nothing is carried between calls except
            ' the fields handed to the task managers, above all SyncErrorLog, which keeps growing
            ' across calls.
            oSQLConnection.Open()

            Dim sCmdText As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlDataAdapter(sCmdText, oSQLConnection)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                ' AddWithValue with a string sends the enum name as a text parameter, with no
                ' explicit size or type given here.
                oCmd.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_CUSTOMER.ToString)
                oCmd.Fill(oDataSet)
            End Using

            For Each drw As DataRow In oDataSet.Rows
                Dim sAcCompanyID As String = drw("AcCompanyID").ToString
                Dim sAcSQLAccProjectMID As String = drw("AcSQLAccProjectMID").ToString
                Dim sSQLAccDCFFullName As String = drw("SQLAccDCFFullName").ToString
                Dim sSQLAccDBName As String = drw("SQLAccDBName").ToString
                Dim sSQLAccUserName As String = drw("SQLAccUserName").ToString
                Dim sSQLAccUserPassword As String = drw("SQLAccUserPassword").ToString

                ' The constructor only receives the four settings; the connection itself is opened
                ' by DoInitializeConnection in the Try below.
                Dim oSQLAccountingManager As New SQLAccountingManager(sSQLAccDCFFullName, sSQLAccDBName, sSQLAccUserName, sSQLAccUserPassword)
                Try
                    If oSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim oSQLAccountingTimeManager As New SQLAccountingTaskManager(FAcDBConnection)
                        oSQLAccountingTimeManager.AcCompanyID = sAcCompanyID
                        oSQLAccountingTimeManager.AcSQLAccProjectMID = sAcSQLAccProjectMID
                        oSQLAccountingTimeManager.MySyncTriggerMethod = MySyncTriggerMethod
                        oSQLAccountingTimeManager.lblProgress = lblProgress
                        oSQLAccountingTimeManager.pbarMaster = pbarMaster
                        oSQLAccountingTimeManager.SyncErrorLog = SyncErrorLog
                        oSQLAccountingTimeManager.SyncBy = "PROCESS MANAGER"
                        oSQLAccountingTimeManager.MyComServer = oSQLAccountingManager.MyComServer
                        oSQLAccountingTimeManager.MySQLAccountingManager = oSQLAccountingManager

                        ' A slow task is not limited by the ten-minute timeout above, which
                        ' applies only to the lookup procedure.
                        oSQLAccountingTimeManager.DoTask_DOWNLOAD_CUSTOMER()
                        SyncErrorLog = oSQLAccountingTimeManager.SyncErrorLog

                        oSQLAccountingTimeManager = Nothing
                    Else
                        Dim sProcessError As String = "Failed to connect to SQL Accounting."
                        Throw New Exception(sProcessError)
                    End If
                Finally
                    ' Runs before the outer Catch sees an exception, so the accounting connection
                    ' is released before the message is appended to the log.
                    oSQLAccountingManager.DoReleaseConnection()
                End Try
            Next
            ' One failed row makes the whole call return False, even if every earlier row
            ' completed.
            bReturn = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            bReturn = False
        Finally
            oSQLConnection.Close()
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Runs DoTask_DOWNLOAD_CUSTOMER_CUSTOM_01 under its own task ID. Rows returned for the plain
    ''' SQLACC_DOWNLOAD_CUSTOMER ID are not picked up here, and this function's rows are not picked
    ''' up by the one above.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01() As Boolean
        Dim bReturn As Boolean = False
        Dim oDataSet As New DataTable
        Dim oSQLConnection As New System.Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            oSQLConnection.Open()

            Dim sCmdText As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlDataAdapter(sCmdText, oSQLConnection)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                ' The enum member name, including the _CUSTOM_01 suffix, is the exact text sent as
                ' AcSQLAccTaskID.
                oCmd.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01.ToString)
                oCmd.Fill(oDataSet)
            End Using

            For Each drw As DataRow In oDataSet.Rows
                Dim sAcCompanyID As String = drw("AcCompanyID").ToString
                Dim sAcSQLAccProjectMID As String = drw("AcSQLAccProjectMID").ToString
                Dim sSQLAccDCFFullName As String = drw("SQLAccDCFFullName").ToString
                Dim sSQLAccDBName As String = drw("SQLAccDBName").ToString
                Dim sSQLAccUserName As String = drw("SQLAccUserName").ToString
                Dim sSQLAccUserPassword As String = drw("SQLAccUserPassword").ToString

                Dim oSQLAccountingManager As New SQLAccountingManager(sSQLAccDCFFullName, sSQLAccDBName, sSQLAccUserName, sSQLAccUserPassword)
                Try
                    ' Same guard as above: no task manager is built and no task runs for a row
                    ' whose connection did not initialize.
                    If oSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim oSQLAccountingTimeManager As New SQLAccountingTaskManager(FAcDBConnection)
                        oSQLAccountingTimeManager.AcCompanyID = sAcCompanyID
                        oSQLAccountingTimeManager.AcSQLAccProjectMID = sAcSQLAccProjectMID
                        oSQLAccountingTimeManager.MySyncTriggerMethod = MySyncTriggerMethod
                        oSQLAccountingTimeManager.lblProgress = lblProgress
                        oSQLAccountingTimeManager.pbarMaster = pbarMaster
                        oSQLAccountingTimeManager.SyncErrorLog = SyncErrorLog
                        oSQLAccountingTimeManager.SyncBy = "PROCESS MANAGER"
                        oSQLAccountingTimeManager.MyComServer = oSQLAccountingManager.MyComServer
                        oSQLAccountingTimeManager.MySQLAccountingManager = oSQLAccountingManager

                        ' The task receives its company, project and connection only through the
                        ' properties set just above, so all of them must be set before this call.
                        oSQLAccountingTimeManager.DoTask_DOWNLOAD_CUSTOMER_CUSTOM_01()
                        SyncErrorLog = oSQLAccountingTimeManager.SyncErrorLog

                        oSQLAccountingTimeManager = Nothing
                    Else
                        Dim sProcessError As String = "Failed to connect to SQL Accounting."
                        Throw New Exception(sProcessError)
                    End If
                Finally
                    ' After this call the manager's connection is released, so the MyComServer and
                    ' MySQLAccountingManager references given to the task manager are not used
                    ' past this point.
                    oSQLAccountingManager.DoReleaseConnection()
                End Try
            Next
            bReturn = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            bReturn = False
        Finally
            oSQLConnection.Close()
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Runs DoTask_UPLOAD_CUSTOMER for each row returned for the SQLACC_UPLOAD_CUSTOMER task ID,
    ''' following the shared per-row flow and result rules.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_CUSTOMER() As Boolean
        Dim bReturn As Boolean = False
        Dim oDataSet As New DataTable
        Dim oSQLConnection As New System.Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' If Open throws, the Catch logs the message and the Finally's Close is harmless on
            ' the unopened connection, so the function returns False without touching any row.
            oSQLConnection.Open()

            Dim sCmdText As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlDataAdapter(sCmdText, oSQLConnection)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                oCmd.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_CUSTOMER.ToString)
                oCmd.Fill(oDataSet)
            End Using

            For Each drw As DataRow In oDataSet.Rows
                Dim sAcCompanyID As String = drw("AcCompanyID").ToString
                Dim sAcSQLAccProjectMID As String = drw("AcSQLAccProjectMID").ToString
                Dim sSQLAccDCFFullName As String = drw("SQLAccDCFFullName").ToString
                Dim sSQLAccDBName As String = drw("SQLAccDBName").ToString
                Dim sSQLAccUserName As String = drw("SQLAccUserName").ToString
                Dim sSQLAccUserPassword As String = drw("SQLAccUserPassword").ToString

                Dim oSQLAccountingManager As New SQLAccountingManager(sSQLAccDCFFullName, sSQLAccDBName, sSQLAccUserName, sSQLAccUserPassword)
                Try
                    ' The True argument is passed to DoInitializeConnection unchanged in every
                    ' function here.
                    If oSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim oSQLAccountingTimeManager As New SQLAccountingTaskManager(FAcDBConnection)
                        oSQLAccountingTimeManager.AcCompanyID = sAcCompanyID
                        oSQLAccountingTimeManager.AcSQLAccProjectMID = sAcSQLAccProjectMID
                        oSQLAccountingTimeManager.MySyncTriggerMethod = MySyncTriggerMethod
                        oSQLAccountingTimeManager.lblProgress = lblProgress
                        oSQLAccountingTimeManager.pbarMaster = pbarMaster
                        oSQLAccountingTimeManager.SyncErrorLog = SyncErrorLog
                        oSQLAccountingTimeManager.SyncBy = "PROCESS MANAGER"
                        oSQLAccountingTimeManager.MyComServer = oSQLAccountingManager.MyComServer
                        oSQLAccountingTimeManager.MySQLAccountingManager = oSQLAccountingManager

                        ' Runs with the company and project IDs read from this row's AcCompanyID
                        ' and AcSQLAccProjectMID columns.
                        oSQLAccountingTimeManager.DoTask_UPLOAD_CUSTOMER()
                        SyncErrorLog = oSQLAccountingTimeManager.SyncErrorLog

                        oSQLAccountingTimeManager = Nothing
                    Else
                        Dim sProcessError As String = "Failed to connect to SQL Accounting."
                        Throw New Exception(sProcessError)
                    End If
                Finally
                    oSQLAccountingManager.DoReleaseConnection()
                End Try
            Next
            bReturn = True
        Catch ex As Exception
            ' When several functions run one after another, their failure messages all go into the
            ' same SyncErrorLog, one line per failed call.
            SyncErrorLog.AppendLine(ex.Message)
            bReturn = False
        Finally
            oSQLConnection.Close()
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Runs DoTask_UPLOAD_CASH_SALES for each row returned for the SQLACC_UPLOAD_CASH_SALES task
    ''' ID, using the same connection, log and result handling as the functions above.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_CASH_SALES() As Boolean
        Dim bReturn As Boolean = False
        Dim oDataSet As New DataTable
        Dim oSQLConnection As New System.Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            oSQLConnection.Open()

            Dim sCmdText As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlDataAdapter(sCmdText, oSQLConnection)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                ' A task ID that no row carries yields an empty result, and the function returns
                ' True without opening any accounting connection.
                oCmd.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_CASH_SALES.ToString)
                oCmd.Fill(oDataSet)
            End Using

            For Each drw As DataRow In oDataSet.Rows
                Dim sAcCompanyID As String = drw("AcCompanyID").ToString
                Dim sAcSQLAccProjectMID As String = drw("AcSQLAccProjectMID").ToString
                Dim sSQLAccDCFFullName As String = drw("SQLAccDCFFullName").ToString
                Dim sSQLAccDBName As String = drw("SQLAccDBName").ToString
                Dim sSQLAccUserName As String = drw("SQLAccUserName").ToString
                Dim sSQLAccUserPassword As String = drw("SQLAccUserPassword").ToString

                Dim oSQLAccountingManager As New SQLAccountingManager(sSQLAccDCFFullName, sSQLAccDBName, sSQLAccUserName, sSQLAccUserPassword)
                Try
                    ' A connection failure here ends the whole call: later rows wait for the next
                    ' call of this function.
                    If oSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim oSQLAccountingTimeManager As New SQLAccountingTaskManager(FAcDBConnection)
                        oSQLAccountingTimeManager.AcCompanyID = sAcCompanyID
                        oSQLAccountingTimeManager.AcSQLAccProjectMID = sAcSQLAccProjectMID
                        oSQLAccountingTimeManager.MySyncTriggerMethod = MySyncTriggerMethod
                        oSQLAccountingTimeManager.lblProgress = lblProgress
                        oSQLAccountingTimeManager.pbarMaster = pbarMaster
                        oSQLAccountingTimeManager.SyncErrorLog = SyncErrorLog
                        oSQLAccountingTimeManager.SyncBy = "PROCESS MANAGER"
                        oSQLAccountingTimeManager.MyComServer = oSQLAccountingManager.MyComServer
                        oSQLAccountingTimeManager.MySQLAccountingManager = oSQLAccountingManager

                        ' Any progress this task shows goes to the same lblProgress and pbarMaster
                        ' used by every other row and function.
                        oSQLAccountingTimeManager.DoTask_UPLOAD_CASH_SALES()
                        SyncErrorLog = oSQLAccountingTimeManager.SyncErrorLog

                        oSQLAccountingTimeManager = Nothing
                    Else
                        Dim sProcessError As String = "Failed to connect to SQL Accounting."
                        Throw New Exception(sProcessError)
                    End If
                Finally
                    ' Called for every manager constructed in this loop, whether or not its
                    ' connection was ever opened.
                    oSQLAccountingManager.DoReleaseConnection()
                End Try
            Next
            bReturn = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            bReturn = False
        Finally
            oSQLConnection.Close()
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Runs DoTask_UPLOAD_CASH_SALES_CUSTOM_01 for rows returned for its own task ID, separate from
    ''' the SQLACC_UPLOAD_CASH_SALES function above, with the same flow and result rules.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_CASH_SALES_CUSTOM_01() As Boolean
        Dim bReturn As Boolean = False
        Dim oDataSet As New DataTable
        Dim oSQLConnection As New System.Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            oSQLConnection.Open()

            Dim sCmdText As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlDataAdapter(sCmdText, oSQLConnection)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                ' Selects rows by the name SQLACC_UPLOAD_CASH_SALES_CUSTOM_01; rows for the plain
                ' cash sales ID go to the function above.
                oCmd.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_CASH_SALES_CUSTOM_01.ToString)
                oCmd.Fill(oDataSet)
            End Using

            For Each drw As DataRow In oDataSet.Rows
                Dim sAcCompanyID As String = drw("AcCompanyID").ToString
                Dim sAcSQLAccProjectMID As String = drw("AcSQLAccProjectMID").ToString
                Dim sSQLAccDCFFullName As String = drw("SQLAccDCFFullName").ToString
                Dim sSQLAccDBName As String = drw("SQLAccDBName").ToString
                Dim sSQLAccUserName As String = drw("SQLAccUserName").ToString
                Dim sSQLAccUserPassword As String = drw("SQLAccUserPassword").ToString

                Dim oSQLAccountingManager As New SQLAccountingManager(sSQLAccDCFFullName, sSQLAccDBName, sSQLAccUserName, sSQLAccUserPassword)
                Try
                    If oSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim oSQLAccountingTimeManager As New SQLAccountingTaskManager(FAcDBConnection)
                        oSQLAccountingTimeManager.AcCompanyID = sAcCompanyID
                        oSQLAccountingTimeManager.AcSQLAccProjectMID = sAcSQLAccProjectMID
                        oSQLAccountingTimeManager.MySyncTriggerMethod = MySyncTriggerMethod
                        oSQLAccountingTimeManager.lblProgress = lblProgress
                        oSQLAccountingTimeManager.pbarMaster = pbarMaster
                        oSQLAccountingTimeManager.SyncErrorLog = SyncErrorLog
                        oSQLAccountingTimeManager.SyncBy = "PROCESS MANAGER"
                        oSQLAccountingTimeManager.MyComServer = oSQLAccountingManager.MyComServer
                        oSQLAccountingTimeManager.MySQLAccountingManager = oSQLAccountingManager

                        ' Only this call and the task ID above set this function apart from
                        ' DoProcess_SQLACC_UPLOAD_CASH_SALES.
                        oSQLAccountingTimeManager.DoTask_UPLOAD_CASH_SALES_CUSTOM_01()
                        SyncErrorLog = oSQLAccountingTimeManager.SyncErrorLog

                        oSQLAccountingTimeManager = Nothing
                    Else
                        Dim sProcessError As String = "Failed to connect to SQL Accounting."
                        Throw New Exception(sProcessError)
                    End If
                Finally
                    oSQLAccountingManager.DoReleaseConnection()
                End Try
            Next
            ' True here means no exception occurred in any row; it does not reflect what the tasks
            ' wrote to SyncErrorLog.
            bReturn = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            bReturn = False
        Finally
            oSQLConnection.Close()
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Runs DoTask_UPLOAD_CUSTOMER_INVOICE for each row returned for the
    ''' SQLACC_UPLOAD_CUSTOMER_INVOICE task ID, with the same per-row connection, log hand-off and
    ''' stop-at-first-exception result.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_CUSTOMER_INVOICE() As Boolean
        Dim bReturn As Boolean = False
        Dim oDataSet As New DataTable
        Dim oSQLConnection As New System.Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            oSQLConnection.Open()

            Dim sCmdText As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlDataAdapter(sCmdText, oSQLConnection)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                oCmd.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_CUSTOMER_INVOICE.ToString)
                oCmd.Fill(oDataSet)
            End Using

            ' Each row is expected to carry all six columns read below; the procedure's result
            ' shape is shared by every function here.
            For Each drw As DataRow In oDataSet.Rows
                Dim sAcCompanyID As String = drw("AcCompanyID").ToString
                Dim sAcSQLAccProjectMID As String = drw("AcSQLAccProjectMID").ToString
                Dim sSQLAccDCFFullName As String = drw("SQLAccDCFFullName").ToString
                Dim sSQLAccDBName As String = drw("SQLAccDBName").ToString
                Dim sSQLAccUserName As String = drw("SQLAccUserName").ToString
                Dim sSQLAccUserPassword As String = drw("SQLAccUserPassword").ToString

                Dim oSQLAccountingManager As New SQLAccountingManager(sSQLAccDCFFullName, sSQLAccDBName, sSQLAccUserName, sSQLAccUserPassword)
                Try
                    If oSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim oSQLAccountingTimeManager As New SQLAccountingTaskManager(FAcDBConnection)
                        oSQLAccountingTimeManager.AcCompanyID = sAcCompanyID
                        oSQLAccountingTimeManager.AcSQLAccProjectMID = sAcSQLAccProjectMID
                        oSQLAccountingTimeManager.MySyncTriggerMethod = MySyncTriggerMethod
                        oSQLAccountingTimeManager.lblProgress = lblProgress
                        oSQLAccountingTimeManager.pbarMaster = pbarMaster
                        oSQLAccountingTimeManager.SyncErrorLog = SyncErrorLog
                        oSQLAccountingTimeManager.SyncBy = "PROCESS MANAGER"
                        oSQLAccountingTimeManager.MyComServer = oSQLAccountingManager.MyComServer
                        oSQLAccountingTimeManager.MySQLAccountingManager = oSQLAccountingManager

                        ' The task's outcome comes back only through SyncErrorLog and any
                        ' exception; no return value is checked.
                        oSQLAccountingTimeManager.DoTask_UPLOAD_CUSTOMER_INVOICE()
                        SyncErrorLog = oSQLAccountingTimeManager.SyncErrorLog

                        oSQLAccountingTimeManager = Nothing
                    Else
                        Dim sProcessError As String = "Failed to connect to SQL Accounting."
                        Throw New Exception(sProcessError)
                    End If
                Finally
                    ' Keeping the release in Finally means an invoice task that throws still frees
                    ' its accounting connection before the next call.
                    oSQLAccountingManager.DoReleaseConnection()
                End Try
            Next
            bReturn = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            bReturn = False
        Finally
            oSQLConnection.Close()
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Runs DoTask_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01 for rows returned for its own task ID,
    ''' separate from the plain customer invoice function, with the same flow and result rules as
    ''' every function above.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01() As Boolean
        Dim bReturn As Boolean = False
        Dim oDataSet As New DataTable
        Dim oSQLConnection As New System.Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            oSQLConnection.Open()

            Dim sCmdText As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using oCmd As New SqlDataAdapter(sCmdText, oSQLConnection)
                oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                oCmd.SelectCommand.CommandTimeout = 600
                ' The name SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01 is sent as the task ID, so
                ' rows for the plain invoice ID are not selected here.
                oCmd.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01.ToString)
                oCmd.Fill(oDataSet)
            End Using

            For Each drw As DataRow In oDataSet.Rows
                Dim sAcCompanyID As String = drw("AcCompanyID").ToString
                Dim sAcSQLAccProjectMID As String = drw("AcSQLAccProjectMID").ToString
                Dim sSQLAccDCFFullName As String = drw("SQLAccDCFFullName").ToString
                Dim sSQLAccDBName As String = drw("SQLAccDBName").ToString
                Dim sSQLAccUserName As String = drw("SQLAccUserName").ToString
                Dim sSQLAccUserPassword As String = drw("SQLAccUserPassword").ToString

                Dim oSQLAccountingManager As New SQLAccountingManager(sSQLAccDCFFullName, sSQLAccDBName, sSQLAccUserName, sSQLAccUserPassword)
                Try
                    If oSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim oSQLAccountingTimeManager As New SQLAccountingTaskManager(FAcDBConnection)
                        oSQLAccountingTimeManager.AcCompanyID = sAcCompanyID
                        oSQLAccountingTimeManager.AcSQLAccProjectMID = sAcSQLAccProjectMID
                        oSQLAccountingTimeManager.MySyncTriggerMethod = MySyncTriggerMethod
                        oSQLAccountingTimeManager.lblProgress = lblProgress
                        oSQLAccountingTimeManager.pbarMaster = pbarMaster
                        oSQLAccountingTimeManager.SyncErrorLog = SyncErrorLog
                        oSQLAccountingTimeManager.SyncBy = "PROCESS MANAGER"
                        oSQLAccountingTimeManager.MyComServer = oSQLAccountingManager.MyComServer
                        oSQLAccountingTimeManager.MySQLAccountingManager = oSQLAccountingManager

                        oSQLAccountingTimeManager.DoTask_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01()
                        ' Read back only when the task returns normally; if it throws, the outer
                        ' Catch appends to the SyncErrorLog this class holds at that moment.
                        SyncErrorLog = oSQLAccountingTimeManager.SyncErrorLog

                        oSQLAccountingTimeManager = Nothing
                    Else
                        Dim sProcessError As String = "Failed to connect to SQL Accounting."
                        Throw New Exception(sProcessError)
                    End If
                Finally
                    oSQLAccountingManager.DoReleaseConnection()
                End Try
            Next
            ' Set only after the loop; an exception in any row leaves the False set in the Catch
            ' as the result.
            bReturn = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            bReturn = False
        Finally
            ' Closes the lookup connection on every path, including when the procedure itself
            ' failed.
            oSQLConnection.Close()
        End Try
        ' True means every returned row completed without an exception; False means the run
        ' stopped at the first exception, with its message appended to SyncErrorLog.
        Return bReturn
    End Function


End Class

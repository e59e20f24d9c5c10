' Runs scheduled SQL Accounting jobs for each project row that the stored procedure
' pfGetAcSQLAccProjectTaskAsForActiveAutoTask returns for one task ID. The jobs are a stock
' transfer upload, its CUSTOM_01 variant, and downloads of agents, areas, currencies, terms,
' tariffs, stock groups and stock groups as GLPOST. Each method fills a table from the procedure,
' then for every row opens a SQL Accounting connection from that row's data file, database and
' login. It hands that connection and this class's company, trigger, progress and error-log state
' to a new SQLAccountingTaskManager, runs one task and releases the connection. All methods share
' SyncErrorLog, which is passed into each task manager and read back afterwards; they differ only
' in the enum value sent and the task method called.
Imports SmartAccLibrary

Partial Public Class SmartSyncManager


    ''' <summary>
    ''' Returns True only when the lookup and every row's task finish without an exception. With no
    ''' matching rows the loop is skipped and the result is still True. Rows run in the order the
    ''' procedure returns them, and the first failure stops the rest. For example, with three rows
    ''' where the second cannot connect, the first task has run, the second connection is released,
    ''' the third row is never read, and False is returned.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_STOCK_TRANSFER() As Boolean
        Dim Success As Boolean = False
        Dim TDT As New DataTable
        ' This connection serves only the task lookup. Because it is opened before Fill, the
        ' adapter leaves it open, so it stays open through the whole loop until the outer Finally
        ' closes it.
        Dim MyConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            MyConn.Open()

            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"

            Using da As New SqlClient.SqlDataAdapter(sSql, MyConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600 seconds gives the lookup procedure up to ten minutes. A timeout surfaces as
                ' an exception in the outer Catch, and no row is processed.
                da.SelectCommand.CommandTimeout = 600

                ' The task is sent as the enum member's name in text form, here
                ' SQLACC_UPLOAD_STOCK_TRANSFER. Renaming that enum member therefore changes the
                ' value the procedure receives and which rows match.
                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_STOCK_TRANSFER.ToString)
                da.Fill(TDT)
            End Using

            For Each mDataRow As DataRow In TDT.Rows
                ' Each column is read by name, so a result set lacking any of these six columns
                ' throws on the first row and ends the run. ToString does not throw on a database
                ' null.
                Dim MyAcCompanyID As String = mDataRow("AcCompanyID").ToString
                Dim MyAcSQLAccProjectMID As String = mDataRow("AcSQLAccProjectMID").ToString

                Dim SQLAccDCFFullName = mDataRow("SQLAccDCFFullName").ToString
                Dim SQLAccDBName = mDataRow("SQLAccDBName").ToString
                Dim SQLAccUserName = mDataRow("SQLAccUserName").ToString
                Dim SQLAccUserPassword = mDataRow("SQLAccUserPassword").ToString

                ' A separate SQL Accounting manager is built per row from that row's values, so
                ' projects pointing at different SQL Accounting databases each get their own
                ' connection.
                Dim mSQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)

                ' This inner Try has no Catch. Its Finally releases the SQL Accounting connection
                ' whether the task succeeds, the task throws, or the connection attempt fails, and
                ' the exception then carries on to the outer Catch.
                Try

                    If mSQLAccountingManager.DoInitializeConnection(True) Then
                        ' A new task manager per row keeps one project's company and project IDs
                        ' from carrying into the next row. It is given the same FAcDBConnection
                        ' this class holds.
                        Dim MySCFirmSyncManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySCFirmSyncManager.AcCompanyID = MyAcCompanyID
                        MySCFirmSyncManager.AcSQLAccProjectMID = MyAcSQLAccProjectMID
                        ' Trigger method and the progress members are passed through unchanged, so
                        ' the task manager reports through the same objects this class was given.
                        MySCFirmSyncManager.MySyncTriggerMethod = MySyncTriggerMethod


                        MySCFirmSyncManager.lblProgress = lblProgress
                        MySCFirmSyncManager.pbarMaster = pbarMaster

                        ' The log is handed in before the task runs and read back afterwards.
                        ' Lines the task adds, or a log object it swaps in, are then what the
                        ' outer Catch appends to and what callers see.
                        MySCFirmSyncManager.SyncErrorLog = SyncErrorLog
                        MySCFirmSyncManager.SyncBy = "PROCESS MANAGER"

                        ' MyComServer and the manager are both read only after
                        ' DoInitializeConnection returned True, so the task works on the
                        ' connection just opened for this row.
                        MySCFirmSyncManager.MyComServer = mSQLAccountingManager.MyComServer
                        MySCFirmSyncManager.MySQLAccountingManager = mSQLAccountingManager

                        MySCFirmSyncManager.DoTask_UPLOAD_STOCK_TRANSFER()

                        SyncErrorLog = MySCFirmSyncManager.SyncErrorLog
                        MySCFirmSyncManager = Nothing
                    Else
                        Dim strError As String = "Failed to connect to SQL Accounting."

                        ' A failed connection is raised as an exception rather than skipped, so
                        ' one unreachable project stops every row after it in this run.
                        Throw New Exception(strError)
                    End If
                Finally
                    mSQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            ' Reached only after every row finished, so any exception anywhere above skips it.
            Success = True
        Catch ex As Exception
            ' Any exception ends the run, is written to SyncErrorLog and is reported as False.
            ' That covers opening the database, the stored procedure, a connection failure and the
            ' task itself.
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            ' Runs on success and failure alike and closes only the lookup connection; the per-row
            ' SQL Accounting connections are released inside the loop.
            MyConn.Close()
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Follows the same flow as the stock transfer upload, but selects rows by
    ''' SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01 and runs DoTask_UPLOAD_STOCK_TRANSFER_CUSTOM_01 per
    ''' row. It returns False on the first exception and True otherwise, including when no rows
    ''' match.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01() As Boolean
        Dim Success As Boolean = False
        Dim TDT As New DataTable
        Dim MyConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            MyConn.Open()

            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"

            Using da As New SqlClient.SqlDataAdapter(sSql, MyConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600

                ' The enum name sent here must match the task ID stored for the projects, or the
                ' table comes back empty and the method returns True having done nothing.
                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01.ToString)
                da.Fill(TDT)
            End Using

            For Each mDataRow As DataRow In TDT.Rows
                Dim MyAcCompanyID As String = mDataRow("AcCompanyID").ToString
                Dim MyAcSQLAccProjectMID As String = mDataRow("AcSQLAccProjectMID").ToString

                Dim SQLAccDCFFullName = mDataRow("SQLAccDCFFullName").ToString
                Dim SQLAccDBName = mDataRow("SQLAccDBName").ToString
                Dim SQLAccUserName = mDataRow("SQLAccUserName").ToString
                Dim SQLAccUserPassword = mDataRow("SQLAccUserPassword").ToString

                Dim mSQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)

                Try

                    ' The argument True is passed exactly as in every other method, so all tasks
                    ' connect the same way.
                    If mSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim MySCFirmSyncManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySCFirmSyncManager.AcCompanyID = MyAcCompanyID
                        MySCFirmSyncManager.AcSQLAccProjectMID = MyAcSQLAccProjectMID
                        MySCFirmSyncManager.MySyncTriggerMethod = MySyncTriggerMethod


                        MySCFirmSyncManager.lblProgress = lblProgress
                        MySCFirmSyncManager.pbarMaster = pbarMaster

                        MySCFirmSyncManager.SyncErrorLog = SyncErrorLog
                        MySCFirmSyncManager.SyncBy = "PROCESS MANAGER"

                        MySCFirmSyncManager.MyComServer = mSQLAccountingManager.MyComServer
                        MySCFirmSyncManager.MySQLAccountingManager = mSQLAccountingManager

                        ' Only this call differs from the plain upload. Everything the task
                        ' manager needs is assigned above it, so new setup must be added before
                        ' this line.
                        MySCFirmSyncManager.DoTask_UPLOAD_STOCK_TRANSFER_CUSTOM_01()

                        SyncErrorLog = MySCFirmSyncManager.SyncErrorLog
                        MySCFirmSyncManager = Nothing
                    Else
                        Dim strError As String = "Failed to connect to SQL Accounting."

                        Throw New Exception(strError)
                    End If
                Finally
                    ' Runs even when DoInitializeConnection returned False, so release is
                    ' attempted on a connection that never opened.
                    mSQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            Success = True
        Catch ex As Exception
            ' The message goes into whichever log object the last completed task handed back,
            ' since SyncErrorLog is reassigned after each row.
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            MyConn.Close()
        End Try

        Return Success
    End Function


    ''' <summary>
    ''' Selects projects registered for SQLACC_DOWNLOAD_AGENT and runs DoTask_DOWNLOAD_AGENT on
    ''' each, one SQL Accounting connection at a time. Success, error logging and early stop match
    ''' the other methods.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_AGENT() As Boolean
        Dim Success As Boolean = False
        Dim TDT As New DataTable
        Dim MyConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            MyConn.Open()

            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"

            Using da As New SqlClient.SqlDataAdapter(sSql, MyConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600

                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_AGENT.ToString)
                da.Fill(TDT)
            End Using

            ' Each iteration opens and releases its own SQL Accounting connection, so at most one
            ' is open at a time, while the lookup connection stays open throughout.
            For Each mDataRow As DataRow In TDT.Rows
                Dim MyAcCompanyID As String = mDataRow("AcCompanyID").ToString
                Dim MyAcSQLAccProjectMID As String = mDataRow("AcSQLAccProjectMID").ToString

                Dim SQLAccDCFFullName = mDataRow("SQLAccDCFFullName").ToString
                Dim SQLAccDBName = mDataRow("SQLAccDBName").ToString
                Dim SQLAccUserName = mDataRow("SQLAccUserName").ToString
                Dim SQLAccUserPassword = mDataRow("SQLAccUserPassword").ToString

                Dim mSQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)

                Try

                    If mSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim MySCFirmSyncManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySCFirmSyncManager.AcCompanyID = MyAcCompanyID
                        MySCFirmSyncManager.AcSQLAccProjectMID = MyAcSQLAccProjectMID
                        MySCFirmSyncManager.MySyncTriggerMethod = MySyncTriggerMethod


                        MySCFirmSyncManager.lblProgress = lblProgress
                        MySCFirmSyncManager.pbarMaster = pbarMaster

                        MySCFirmSyncManager.SyncErrorLog = SyncErrorLog
                        MySCFirmSyncManager.SyncBy = "PROCESS MANAGER"

                        MySCFirmSyncManager.MyComServer = mSQLAccountingManager.MyComServer
                        MySCFirmSyncManager.MySQLAccountingManager = mSQLAccountingManager

                        ' The task runs synchronously, so the loop waits for one project's agents
                        ' to finish before moving to the next row.
                        MySCFirmSyncManager.DoTask_DOWNLOAD_AGENT()

                        ' Reading the log back happens only on success; if the task throws, this
                        ' line and the Nothing assignment are skipped and the outer Catch appends
                        ' to this class's current log.
                        SyncErrorLog = MySCFirmSyncManager.SyncErrorLog
                        MySCFirmSyncManager = Nothing
                    Else
                        Dim strError As String = "Failed to connect to SQL Accounting."

                        Throw New Exception(strError)
                    End If
                Finally
                    mSQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            Success = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            MyConn.Close()
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Selects projects for SQLACC_DOWNLOAD_AREA and runs DoTask_DOWNLOAD_AREA on each. If the
    ''' procedure call itself fails, the exception message is logged and no row is processed.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_AREA() As Boolean
        Dim Success As Boolean = False
        Dim TDT As New DataTable
        Dim MyConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            MyConn.Open()

            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"

            Using da As New SqlClient.SqlDataAdapter(sSql, MyConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600

                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_AREA.ToString)
                da.Fill(TDT)
            End Using

            For Each mDataRow As DataRow In TDT.Rows
                Dim MyAcCompanyID As String = mDataRow("AcCompanyID").ToString
                Dim MyAcSQLAccProjectMID As String = mDataRow("AcSQLAccProjectMID").ToString

                Dim SQLAccDCFFullName = mDataRow("SQLAccDCFFullName").ToString
                Dim SQLAccDBName = mDataRow("SQLAccDBName").ToString
                Dim SQLAccUserName = mDataRow("SQLAccUserName").ToString
                Dim SQLAccUserPassword = mDataRow("SQLAccUserPassword").ToString

                Dim mSQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)

                Try

                    ' A False return here throws the shared "Failed to connect to SQL Accounting."
                    ' message, so the log does not say which company or project failed.
                    If mSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim MySCFirmSyncManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySCFirmSyncManager.AcCompanyID = MyAcCompanyID
                        MySCFirmSyncManager.AcSQLAccProjectMID = MyAcSQLAccProjectMID
                        MySCFirmSyncManager.MySyncTriggerMethod = MySyncTriggerMethod


                        MySCFirmSyncManager.lblProgress = lblProgress
                        MySCFirmSyncManager.pbarMaster = pbarMaster

                        MySCFirmSyncManager.SyncErrorLog = SyncErrorLog
                        MySCFirmSyncManager.SyncBy = "PROCESS MANAGER"

                        MySCFirmSyncManager.MyComServer = mSQLAccountingManager.MyComServer
                        MySCFirmSyncManager.MySQLAccountingManager = mSQLAccountingManager

                        ' All inputs for the area download come from the properties set above; the
                        ' method takes no arguments.
                        MySCFirmSyncManager.DoTask_DOWNLOAD_AREA()

                        SyncErrorLog = MySCFirmSyncManager.SyncErrorLog
                        MySCFirmSyncManager = Nothing
                    Else
                        Dim strError As String = "Failed to connect to SQL Accounting."

                        Throw New Exception(strError)
                    End If
                Finally
                    mSQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            Success = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            MyConn.Close()
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Selects projects for SQLACC_DOWNLOAD_CURRENCY and runs DoTask_DOWNLOAD_CURRENCY on each. It
    ''' returns True only if every matching row completed.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_CURRENCY() As Boolean
        Dim Success As Boolean = False
        Dim TDT As New DataTable
        Dim MyConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            MyConn.Open()

            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"

            Using da As New SqlClient.SqlDataAdapter(sSql, MyConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600

                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_CURRENCY.ToString)
                da.Fill(TDT)
            End Using

            For Each mDataRow As DataRow In TDT.Rows
                Dim MyAcCompanyID As String = mDataRow("AcCompanyID").ToString
                Dim MyAcSQLAccProjectMID As String = mDataRow("AcSQLAccProjectMID").ToString

                Dim SQLAccDCFFullName = mDataRow("SQLAccDCFFullName").ToString
                Dim SQLAccDBName = mDataRow("SQLAccDBName").ToString
                Dim SQLAccUserName = mDataRow("SQLAccUserName").ToString
                ' Login values are taken per row from the procedure result, so each project can
                ' use its own SQL Accounting user.
                Dim SQLAccUserPassword = mDataRow("SQLAccUserPassword").ToString

                Dim mSQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)

                Try

                    If mSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim MySCFirmSyncManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySCFirmSyncManager.AcCompanyID = MyAcCompanyID
                        MySCFirmSyncManager.AcSQLAccProjectMID = MyAcSQLAccProjectMID
                        MySCFirmSyncManager.MySyncTriggerMethod = MySyncTriggerMethod


                        MySCFirmSyncManager.lblProgress = lblProgress
                        MySCFirmSyncManager.pbarMaster = pbarMaster

                        MySCFirmSyncManager.SyncErrorLog = SyncErrorLog
                        MySCFirmSyncManager.SyncBy = "PROCESS MANAGER"

                        MySCFirmSyncManager.MyComServer = mSQLAccountingManager.MyComServer
                        MySCFirmSyncManager.MySQLAccountingManager = mSQLAccountingManager

                        ' A failure here ends the loop, so any currency downloads for later
                        ' projects wait until the next run.
                        MySCFirmSyncManager.DoTask_DOWNLOAD_CURRENCY()

                        SyncErrorLog = MySCFirmSyncManager.SyncErrorLog
                        MySCFirmSyncManager = Nothing
                    Else
                        Dim strError As String = "Failed to connect to SQL Accounting."

                        Throw New Exception(strError)
                    End If
                Finally
                    mSQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            Success = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            MyConn.Close()
        End Try

        Return Success
    End Function
    ''' <summary>
    ''' Selects projects for SQLACC_DOWNLOAD_TERM and runs DoTask_DOWNLOAD_TERM on each. Lookup,
    ''' per-row connection, error log and result rules are the same as the other methods.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_TERM() As Boolean
        Dim Success As Boolean = False
        Dim TDT As New DataTable
        Dim MyConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            MyConn.Open()

            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"

            Using da As New SqlClient.SqlDataAdapter(sSql, MyConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600

                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_TERM.ToString)
                da.Fill(TDT)
            End Using

            ' The table is fully loaded before this loop starts, so rows changed in the database
            ' during the run do not affect which projects are processed.
            For Each mDataRow As DataRow In TDT.Rows
                Dim MyAcCompanyID As String = mDataRow("AcCompanyID").ToString
                Dim MyAcSQLAccProjectMID As String = mDataRow("AcSQLAccProjectMID").ToString

                Dim SQLAccDCFFullName = mDataRow("SQLAccDCFFullName").ToString
                Dim SQLAccDBName = mDataRow("SQLAccDBName").ToString
                Dim SQLAccUserName = mDataRow("SQLAccUserName").ToString
                Dim SQLAccUserPassword = mDataRow("SQLAccUserPassword").ToString

                Dim mSQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)

                Try

                    If mSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim MySCFirmSyncManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySCFirmSyncManager.AcCompanyID = MyAcCompanyID
                        MySCFirmSyncManager.AcSQLAccProjectMID = MyAcSQLAccProjectMID
                        MySCFirmSyncManager.MySyncTriggerMethod = MySyncTriggerMethod


                        MySCFirmSyncManager.lblProgress = lblProgress
                        MySCFirmSyncManager.pbarMaster = pbarMaster

                        MySCFirmSyncManager.SyncErrorLog = SyncErrorLog
                        MySCFirmSyncManager.SyncBy = "PROCESS MANAGER"

                        MySCFirmSyncManager.MyComServer = mSQLAccountingManager.MyComServer
                        MySCFirmSyncManager.MySQLAccountingManager = mSQLAccountingManager

                        ' SyncBy is fixed to PROCESS MANAGER above for every task here, whichever
                        ' value MySyncTriggerMethod carries.
                        MySCFirmSyncManager.DoTask_DOWNLOAD_TERM()

                        SyncErrorLog = MySCFirmSyncManager.SyncErrorLog
                        MySCFirmSyncManager = Nothing
                    Else
                        Dim strError As String = "Failed to connect to SQL Accounting."

                        Throw New Exception(strError)
                    End If
                Finally
                    mSQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            Success = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            MyConn.Close()
        End Try

        Return Success
    End Function
    ''' <summary>
    ''' Selects projects for SQLACC_DOWNLOAD_TARIFF and runs DoTask_DOWNLOAD_TARIFF on each,
    ''' returning False on the first exception.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_TARIFF() As Boolean
        Dim Success As Boolean = False
        Dim TDT As New DataTable
        Dim MyConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            MyConn.Open()

            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"

            Using da As New SqlClient.SqlDataAdapter(sSql, MyConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600

                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_TARIFF.ToString)
                da.Fill(TDT)
            End Using

            For Each mDataRow As DataRow In TDT.Rows
                Dim MyAcCompanyID As String = mDataRow("AcCompanyID").ToString
                Dim MyAcSQLAccProjectMID As String = mDataRow("AcSQLAccProjectMID").ToString

                Dim SQLAccDCFFullName = mDataRow("SQLAccDCFFullName").ToString
                Dim SQLAccDBName = mDataRow("SQLAccDBName").ToString
                Dim SQLAccUserName = mDataRow("SQLAccUserName").ToString
                Dim SQLAccUserPassword = mDataRow("SQLAccUserPassword").ToString

                Dim mSQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)

                Try

                    ' The SQL Accounting connection must succeed before a task manager is even
                    ' created, so a failed login leaves no task manager behind for that row.
                    If mSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim MySCFirmSyncManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySCFirmSyncManager.AcCompanyID = MyAcCompanyID
                        MySCFirmSyncManager.AcSQLAccProjectMID = MyAcSQLAccProjectMID
                        MySCFirmSyncManager.MySyncTriggerMethod = MySyncTriggerMethod


                        MySCFirmSyncManager.lblProgress = lblProgress
                        MySCFirmSyncManager.pbarMaster = pbarMaster

                        MySCFirmSyncManager.SyncErrorLog = SyncErrorLog
                        MySCFirmSyncManager.SyncBy = "PROCESS MANAGER"

                        MySCFirmSyncManager.MyComServer = mSQLAccountingManager.MyComServer
                        MySCFirmSyncManager.MySQLAccountingManager = mSQLAccountingManager

                        ' Any exception from the tariff task passes through the inner Finally,
                        ' which releases this row's connection before the outer Catch logs the
                        ' message.
                        MySCFirmSyncManager.DoTask_DOWNLOAD_TARIFF()

                        SyncErrorLog = MySCFirmSyncManager.SyncErrorLog
                        MySCFirmSyncManager = Nothing
                    Else
                        Dim strError As String = "Failed to connect to SQL Accounting."

                        Throw New Exception(strError)
                    End If
                Finally
                    mSQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            Success = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            MyConn.Close()
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Selects projects for SQLACC_DOWNLOAD_STOCK_GROUP and runs DoTask_DOWNLOAD_STOCK_GROUP on
    ''' each. It shares the error log and early stop rules with the other methods.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP() As Boolean
        Dim Success As Boolean = False
        Dim TDT As New DataTable
        Dim MyConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            MyConn.Open()

            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"

            Using da As New SqlClient.SqlDataAdapter(sSql, MyConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600

                ' This enum value and the one in the GLPOST method below are separate IDs, so a
                ' project can be registered for either stock group task or both.
                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_GROUP.ToString)
                da.Fill(TDT)
            End Using

            For Each mDataRow As DataRow In TDT.Rows
                Dim MyAcCompanyID As String = mDataRow("AcCompanyID").ToString
                Dim MyAcSQLAccProjectMID As String = mDataRow("AcSQLAccProjectMID").ToString

                Dim SQLAccDCFFullName = mDataRow("SQLAccDCFFullName").ToString
                Dim SQLAccDBName = mDataRow("SQLAccDBName").ToString
                Dim SQLAccUserName = mDataRow("SQLAccUserName").ToString
                Dim SQLAccUserPassword = mDataRow("SQLAccUserPassword").ToString

                Dim mSQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)

                Try

                    If mSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim MySCFirmSyncManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySCFirmSyncManager.AcCompanyID = MyAcCompanyID
                        MySCFirmSyncManager.AcSQLAccProjectMID = MyAcSQLAccProjectMID
                        MySCFirmSyncManager.MySyncTriggerMethod = MySyncTriggerMethod


                        MySCFirmSyncManager.lblProgress = lblProgress
                        MySCFirmSyncManager.pbarMaster = pbarMaster

                        MySCFirmSyncManager.SyncErrorLog = SyncErrorLog
                        MySCFirmSyncManager.SyncBy = "PROCESS MANAGER"

                        MySCFirmSyncManager.MyComServer = mSQLAccountingManager.MyComServer
                        MySCFirmSyncManager.MySQLAccountingManager = mSQLAccountingManager

                        ' The plain stock group task. The GLPOST method below sends a different
                        ' enum value and calls DoTask_DOWNLOAD_STOCK_GROUP_As_GLPost instead.
                        MySCFirmSyncManager.DoTask_DOWNLOAD_STOCK_GROUP()

                        SyncErrorLog = MySCFirmSyncManager.SyncErrorLog
                        MySCFirmSyncManager = Nothing
                    Else
                        Dim strError As String = "Failed to connect to SQL Accounting."

                        Throw New Exception(strError)
                    End If
                Finally
                    mSQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            Success = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            MyConn.Close()
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Selects projects for SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST and runs
    ''' DoTask_DOWNLOAD_STOCK_GROUP_As_GLPost on each. It is otherwise identical to the plain stock
    ''' group method, including a True result when no rows match.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST() As Boolean
        Dim Success As Boolean = False
        Dim TDT As New DataTable
        Dim MyConn As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            MyConn.Open()

            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"

            Using da As New SqlClient.SqlDataAdapter(sSql, MyConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600

                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST.ToString)
                da.Fill(TDT)
            End Using

            For Each mDataRow As DataRow In TDT.Rows
                Dim MyAcCompanyID As String = mDataRow("AcCompanyID").ToString
                Dim MyAcSQLAccProjectMID As String = mDataRow("AcSQLAccProjectMID").ToString

                Dim SQLAccDCFFullName = mDataRow("SQLAccDCFFullName").ToString
                Dim SQLAccDBName = mDataRow("SQLAccDBName").ToString
                Dim SQLAccUserName = mDataRow("SQLAccUserName").ToString
                Dim SQLAccUserPassword = mDataRow("SQLAccUserPassword").ToString

                Dim mSQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)

                Try

                    If mSQLAccountingManager.DoInitializeConnection(True) Then
                        Dim MySCFirmSyncManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySCFirmSyncManager.AcCompanyID = MyAcCompanyID
                        MySCFirmSyncManager.AcSQLAccProjectMID = MyAcSQLAccProjectMID
                        MySCFirmSyncManager.MySyncTriggerMethod = MySyncTriggerMethod


                        MySCFirmSyncManager.lblProgress = lblProgress
                        MySCFirmSyncManager.pbarMaster = pbarMaster

                        MySCFirmSyncManager.SyncErrorLog = SyncErrorLog
                        MySCFirmSyncManager.SyncBy = "PROCESS MANAGER"

                        MySCFirmSyncManager.MyComServer = mSQLAccountingManager.MyComServer
                        MySCFirmSyncManager.MySQLAccountingManager = mSQLAccountingManager

                        ' The task method's name differs in case from the enum member, As_GLPost
                        ' versus AS_GLPOST. Visual Basic matches names without regard to case, but
                        ' the enum text sent to the procedure keeps the enum's own spelling.
                        MySCFirmSyncManager.DoTask_DOWNLOAD_STOCK_GROUP_As_GLPost()

                        SyncErrorLog = MySCFirmSyncManager.SyncErrorLog
                        MySCFirmSyncManager = Nothing
                    Else
                        Dim strError As String = "Failed to connect to SQL Accounting."

                        Throw New Exception(strError)
                    End If
                Finally
                    mSQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            Success = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Success = False
        Finally
            ' As in every method, closing here comes after all per-row releases, so the lookup
            ' connection is the last one closed.
            MyConn.Close()
        End Try

        Return Success
    End Function


End Class

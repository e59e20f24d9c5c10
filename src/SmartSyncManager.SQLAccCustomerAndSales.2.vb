' Runs scheduled SQL Accounting sync jobs, with one public method per task kind, and each method
' returns True only when every company row registered for its task was processed without an
' exception. Each method calls the stored procedure pfGetAcSQLAccProjectTaskAsForActiveAutoTask
' with its own task identifier to get the rows for that task. For each row it opens a session
' through SQLAccountingManager, passes that session and this object's shared context to a new
' SQLAccountingTaskManager, and calls one DoTask_ method. SyncErrorLog is the shared state: it
' goes into each task manager and is read back afterwards, so messages from all rows build up in
' one log. For each row the order is connect, run the task, then release the session in a Finally;
' the local database connection stays open for the whole loop and is closed last.
Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Downloads company categories for each row returned under SQLACC_DOWNLOAD_COMPANY_CATEGORY.
    ''' The other methods in this class repeat this flow and change only the task identifier and the
    ''' DoTask_ call.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_COMPANY_CATEGORY() As Boolean
        ' Starts as False, so any exit through the Catch reports failure; it becomes True only
        ' after the loop has handled every row.
        Dim blnRet As Boolean = False
        Dim dt As New DataTable
        ' The connection string comes from FAcDBConnection, and that same object is later passed
        ' whole to each SQLAccountingTaskManager; this local connection only serves the task
        ' lookup query.
        Dim DBConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' Opened before Fill, so the adapter uses the open connection and leaves it open; it
            ' is closed only in the outer Finally, after all rows are done.
            DBConnection.Open()

            ' Every method here calls the same procedure with a different AcSQLAccTaskID, so the
            ' data in the local database decides which companies each task runs for.
            Dim strSQL As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using DBAdapter As New SqlClient.SqlDataAdapter(strSQL, DBConnection)
                DBAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' CommandTimeout is in seconds, so the lookup can run for up to 600 s (10 minutes)
                ' before it fails and the method returns False.
                DBAdapter.SelectCommand.CommandTimeout = 600
                ' ToString on an enum member gives its name, so the procedure receives the text
                ' SQLACC_DOWNLOAD_COMPANY_CATEGORY, not a number; renaming the member changes the
                ' value sent and no longer matches rows stored under the old name.
                DBAdapter.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_COMPANY_CATEGORY.ToString)
                ' Fill loads the whole result into memory before the loop starts, so the loop
                ' works from this snapshot even if the tables change while tasks run.
                DBAdapter.Fill(dt)
            End Using

            ' Rows are handled one at a time in result order; an empty result skips the loop and
            ' the method still returns True.
            For Each r As DataRow In dt.Rows
                ' A DBNull value becomes an empty string through ToString rather than raising, but
                ' a column missing from the result raises and ends the method with False.
                Dim AcCompanyID As String = r.Item("AcCompanyID").ToString
                Dim AcSQLAccProjectMID As String = r.Item("AcSQLAccProjectMID").ToString
                Dim SQLAccDCFFullName As String = r.Item("SQLAccDCFFullName").ToString
                Dim SQLAccDBName As String = r.Item("SQLAccDBName").ToString
                Dim SQLAccUserName As String = r.Item("SQLAccUserName").ToString
                ' These four values set up one SQL Accounting session per row and are not reused,
                ' so two rows that point at the same database still open two separate sessions,
                ' one after the other.
                Dim SQLAccUserPassword As String = r.Item("SQLAccUserPassword").ToString
                Dim MySQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)
                ' This Try has no Catch, so DoReleaseConnection runs whatever happens below while
                ' any exception still reaches the outer Catch.
                Try
                    ' The task runs only when initialization reports success; the argument True is
                    ' passed as given.
                    If MySQLAccountingManager.DoInitializeConnection(True) = True Then
                        ' A new task manager for each row, so the per-company properties set below
                        ' cannot carry over from one company to the next.
                        With New SQLAccountingTaskManager(FAcDBConnection)
                            .AcCompanyID = AcCompanyID
                            .AcSQLAccProjectMID = AcSQLAccProjectMID
                            ' The trigger method, lblProgress and pbarMaster are this object's own
                            ' references passed on unchanged, so the task works through the same
                            ' objects the caller holds.
                            .MySyncTriggerMethod = Me.MySyncTriggerMethod
                            .lblProgress = Me.lblProgress
                            .pbarMaster = Me.pbarMaster
                            ' The log goes in by reference and is read back after the task. If the
                            ' task manager replaces its SyncErrorLog object, that read-back keeps
                            ' this object pointing at the newest log, so all rows end up in one
                            ' log.
                            .SyncErrorLog = Me.SyncErrorLog
                            ' A fixed label that marks runs started from this class.
                            .SyncBy = "PROCESS MANAGER"
                            ' Read after the connection succeeded and passed along with the
                            ' manager itself, so the task works on the session opened for this
                            ' row.
                            .MyComServer = MySQLAccountingManager.MyComServer
                            .MySQLAccountingManager = MySQLAccountingManager
                            ' If this call throws, the log read-back below is skipped and the
                            ' exception leaves the loop.
                            .DoTask_DOWNLOAD_COMPANY_CATEGORY()
                            Me.SyncErrorLog = .SyncErrorLog
                        End With
                    Else
                        ' Written to the shared log first, because the outer Catch that receives
                        ' the throw below drops the exception and its message.
                        Dim strMessage As String = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(strMessage)
                        ' The throw ends this row and every later row; the session is released in
                        ' the Finally and the method returns False. Example: with three rows where
                        ' the second cannot connect, the first row's task has already run, the
                        ' third is never tried, and the result is False.
                        Throw New Exception(strMessage)
                    End If
                Finally
                    ' Runs after a success, after a task exception and after a failed connection,
                    ' so each SQLAccountingManager is released before the next row creates
                    ' another.
                    MySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            ' Reached only when every row finished without an exception.
            blnRet = True
        Catch ex As Exception
            ' Failures from the lookup, a column read, a connection or a task all end here. The
            ' exception itself is dropped, so callers get False plus whatever SyncErrorLog already
            ' holds.
            blnRet = False
        Finally
            ' Runs on every exit; if Open failed, the connection is not open and Close does
            ' nothing.
            DBConnection.Close()
        End Try

        Return blnRet
    End Function

    ''' <summary>
    ''' Downloads customers for each row registered under SQLACC_DOWNLOAD_CUSTOMER, using the same
    ''' lookup, connect, run and release order as the company category method.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_CUSTOMER() As Boolean
        Dim blnRet As Boolean = False
        Dim dt As New DataTable
        Dim DBConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            DBConnection.Open()

            Dim strSQL As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using DBAdapter As New SqlClient.SqlDataAdapter(strSQL, DBConnection)
                DBAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                DBAdapter.SelectCommand.CommandTimeout = 600
                ' This identifier and the DoTask_ call below are the only differences from the
                ' other methods; rows registered for other tasks are not returned.
                DBAdapter.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_CUSTOMER.ToString)
                DBAdapter.Fill(dt)
            End Using

            For Each r As DataRow In dt.Rows
                Dim AcCompanyID As String = r.Item("AcCompanyID").ToString
                Dim AcSQLAccProjectMID As String = r.Item("AcSQLAccProjectMID").ToString
                Dim SQLAccDCFFullName As String = r.Item("SQLAccDCFFullName").ToString
                Dim SQLAccDBName As String = r.Item("SQLAccDBName").ToString
                Dim SQLAccUserName As String = r.Item("SQLAccUserName").ToString
                Dim SQLAccUserPassword As String = r.Item("SQLAccUserPassword").ToString
                Dim MySQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)
                Try
                    If MySQLAccountingManager.DoInitializeConnection(True) = True Then
                        With New SQLAccountingTaskManager(FAcDBConnection)
                            .AcCompanyID = AcCompanyID
                            .AcSQLAccProjectMID = AcSQLAccProjectMID
                            .MySyncTriggerMethod = Me.MySyncTriggerMethod
                            .lblProgress = Me.lblProgress
                            .pbarMaster = Me.pbarMaster
                            .SyncErrorLog = Me.SyncErrorLog
                            .SyncBy = "PROCESS MANAGER"
                            .MyComServer = MySQLAccountingManager.MyComServer
                            .MySQLAccountingManager = MySQLAccountingManager
                            ' Customer download for the current company; the next line copies the
                            ' log back only if this call returns normally.
                            .DoTask_DOWNLOAD_CUSTOMER()
                            Me.SyncErrorLog = .SyncErrorLog
                        End With
                    Else
                        Dim strMessage As String = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(strMessage)
                        Throw New Exception(strMessage)
                    End If
                Finally
                    MySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            blnRet = True
        Catch ex As Exception
            ' Nothing here undoes tasks already finished for earlier rows, so a False result can
            ' follow a partly completed run.
            blnRet = False
        Finally
            DBConnection.Close()
        End Try

        Return blnRet
    End Function

    ''' <summary>
    ''' Runs the CUSTOM_01 variant of the customer download. A company gets this variant only if its
    ''' row is registered under SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01, since only that identifier is
    ''' sent to the lookup.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01() As Boolean
        Dim blnRet As Boolean = False
        Dim dt As New DataTable
        Dim DBConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            DBConnection.Open()

            Dim strSQL As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using DBAdapter As New SqlClient.SqlDataAdapter(strSQL, DBConnection)
                DBAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                DBAdapter.SelectCommand.CommandTimeout = 600
                ' The procedure receives the text SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01, the enum
                ' member's name.
                DBAdapter.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01.ToString)
                DBAdapter.Fill(dt)
            End Using

            For Each r As DataRow In dt.Rows
                Dim AcCompanyID As String = r.Item("AcCompanyID").ToString
                Dim AcSQLAccProjectMID As String = r.Item("AcSQLAccProjectMID").ToString
                Dim SQLAccDCFFullName As String = r.Item("SQLAccDCFFullName").ToString
                Dim SQLAccDBName As String = r.Item("SQLAccDBName").ToString
                Dim SQLAccUserName As String = r.Item("SQLAccUserName").ToString
                Dim SQLAccUserPassword As String = r.Item("SQLAccUserPassword").ToString
                Dim MySQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)
                Try
                    If MySQLAccountingManager.DoInitializeConnection(True) = True Then
                        With New SQLAccountingTaskManager(FAcDBConnection)
                            .AcCompanyID = AcCompanyID
                            .AcSQLAccProjectMID = AcSQLAccProjectMID
                            .MySyncTriggerMethod = Me.MySyncTriggerMethod
                            .lblProgress = Me.lblProgress
                            .pbarMaster = Me.pbarMaster
                            .SyncErrorLog = Me.SyncErrorLog
                            .SyncBy = "PROCESS MANAGER"
                            .MyComServer = MySQLAccountingManager.MyComServer
                            .MySQLAccountingManager = MySQLAccountingManager
                            ' The only step that differs from the standard customer download;
                            ' connection handling and log handling around it are the same.
                            .DoTask_DOWNLOAD_CUSTOMER_CUSTOM_01()
                            Me.SyncErrorLog = .SyncErrorLog
                        End With
                    Else
                        Dim strMessage As String = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(strMessage)
                        Throw New Exception(strMessage)
                    End If
                Finally
                    MySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            blnRet = True
        Catch ex As Exception
            blnRet = False
        Finally
            DBConnection.Close()
        End Try

        Return blnRet
    End Function

    ''' <summary>
    ''' Uploads customers for each row registered under SQLACC_UPLOAD_CUSTOMER, opening and
    ''' releasing one SQL Accounting session per row.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_CUSTOMER() As Boolean
        Dim blnRet As Boolean = False
        Dim dt As New DataTable
        Dim DBConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            DBConnection.Open()

            Dim strSQL As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using DBAdapter As New SqlClient.SqlDataAdapter(strSQL, DBConnection)
                DBAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                DBAdapter.SelectCommand.CommandTimeout = 600
                ' Selects the company rows set up for customer upload.
                DBAdapter.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_CUSTOMER.ToString)
                DBAdapter.Fill(dt)
            End Using

            For Each r As DataRow In dt.Rows
                Dim AcCompanyID As String = r.Item("AcCompanyID").ToString
                Dim AcSQLAccProjectMID As String = r.Item("AcSQLAccProjectMID").ToString
                Dim SQLAccDCFFullName As String = r.Item("SQLAccDCFFullName").ToString
                Dim SQLAccDBName As String = r.Item("SQLAccDBName").ToString
                Dim SQLAccUserName As String = r.Item("SQLAccUserName").ToString
                Dim SQLAccUserPassword As String = r.Item("SQLAccUserPassword").ToString
                Dim MySQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)
                Try
                    ' If this returns False, the shared failure message is logged and the
                    ' remaining rows are skipped, as in the other methods.
                    If MySQLAccountingManager.DoInitializeConnection(True) = True Then
                        With New SQLAccountingTaskManager(FAcDBConnection)
                            .AcCompanyID = AcCompanyID
                            .AcSQLAccProjectMID = AcSQLAccProjectMID
                            .MySyncTriggerMethod = Me.MySyncTriggerMethod
                            .lblProgress = Me.lblProgress
                            .pbarMaster = Me.pbarMaster
                            .SyncErrorLog = Me.SyncErrorLog
                            .SyncBy = "PROCESS MANAGER"
                            .MyComServer = MySQLAccountingManager.MyComServer
                            .MySQLAccountingManager = MySQLAccountingManager
                            ' Customer upload for the current company, using the session opened
                            ' for this row.
                            .DoTask_UPLOAD_CUSTOMER()
                            Me.SyncErrorLog = .SyncErrorLog
                        End With
                    Else
                        Dim strMessage As String = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(strMessage)
                        Throw New Exception(strMessage)
                    End If
                Finally
                    MySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            blnRet = True
        Catch ex As Exception
            blnRet = False
        Finally
            DBConnection.Close()
        End Try

        Return blnRet
    End Function

    ''' <summary>
    ''' Uploads cash sales for each row registered under SQLACC_UPLOAD_CASH_SALES.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_CASH_SALES() As Boolean
        Dim blnRet As Boolean = False
        Dim dt As New DataTable
        Dim DBConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            DBConnection.Open()

            Dim strSQL As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using DBAdapter As New SqlClient.SqlDataAdapter(strSQL, DBConnection)
                DBAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                DBAdapter.SelectCommand.CommandTimeout = 600
                ' Selects the company rows set up for cash sales upload.
                DBAdapter.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_CASH_SALES.ToString)
                DBAdapter.Fill(dt)
            End Using

            For Each r As DataRow In dt.Rows
                Dim AcCompanyID As String = r.Item("AcCompanyID").ToString
                Dim AcSQLAccProjectMID As String = r.Item("AcSQLAccProjectMID").ToString
                Dim SQLAccDCFFullName As String = r.Item("SQLAccDCFFullName").ToString
                Dim SQLAccDBName As String = r.Item("SQLAccDBName").ToString
                Dim SQLAccUserName As String = r.Item("SQLAccUserName").ToString
                Dim SQLAccUserPassword As String = r.Item("SQLAccUserPassword").ToString
                Dim MySQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)
                Try
                    If MySQLAccountingManager.DoInitializeConnection(True) = True Then
                        With New SQLAccountingTaskManager(FAcDBConnection)
                            .AcCompanyID = AcCompanyID
                            .AcSQLAccProjectMID = AcSQLAccProjectMID
                            .MySyncTriggerMethod = Me.MySyncTriggerMethod
                            .lblProgress = Me.lblProgress
                            .pbarMaster = Me.pbarMaster
                            .SyncErrorLog = Me.SyncErrorLog
                            .SyncBy = "PROCESS MANAGER"
                            .MyComServer = MySQLAccountingManager.MyComServer
                            .MySQLAccountingManager = MySQLAccountingManager
                            ' Cash sales upload for the current company; an exception here still
                            ' releases the session before the method returns False.
                            .DoTask_UPLOAD_CASH_SALES()
                            Me.SyncErrorLog = .SyncErrorLog
                        End With
                    Else
                        Dim strMessage As String = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(strMessage)
                        Throw New Exception(strMessage)
                    End If
                Finally
                    MySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            blnRet = True
        Catch ex As Exception
            blnRet = False
        Finally
            DBConnection.Close()
        End Try

        Return blnRet
    End Function

    ''' <summary>
    ''' Runs the CUSTOM_01 variant of the cash sales upload for rows registered under
    ''' SQLACC_UPLOAD_CASH_SALES_CUSTOM_01.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_CASH_SALES_CUSTOM_01() As Boolean
        Dim blnRet As Boolean = False
        Dim dt As New DataTable
        Dim DBConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            DBConnection.Open()

            Dim strSQL As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using DBAdapter As New SqlClient.SqlDataAdapter(strSQL, DBConnection)
                DBAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                DBAdapter.SelectCommand.CommandTimeout = 600
                ' A company gets this variant only if its row is stored under this identifier.
                DBAdapter.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_CASH_SALES_CUSTOM_01.ToString)
                DBAdapter.Fill(dt)
            End Using

            For Each r As DataRow In dt.Rows
                Dim AcCompanyID As String = r.Item("AcCompanyID").ToString
                Dim AcSQLAccProjectMID As String = r.Item("AcSQLAccProjectMID").ToString
                Dim SQLAccDCFFullName As String = r.Item("SQLAccDCFFullName").ToString
                Dim SQLAccDBName As String = r.Item("SQLAccDBName").ToString
                Dim SQLAccUserName As String = r.Item("SQLAccUserName").ToString
                Dim SQLAccUserPassword As String = r.Item("SQLAccUserPassword").ToString
                Dim MySQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)
                Try
                    If MySQLAccountingManager.DoInitializeConnection(True) = True Then
                        With New SQLAccountingTaskManager(FAcDBConnection)
                            .AcCompanyID = AcCompanyID
                            .AcSQLAccProjectMID = AcSQLAccProjectMID
                            .MySyncTriggerMethod = Me.MySyncTriggerMethod
                            .lblProgress = Me.lblProgress
                            .pbarMaster = Me.pbarMaster
                            .SyncErrorLog = Me.SyncErrorLog
                            .SyncBy = "PROCESS MANAGER"
                            .MyComServer = MySQLAccountingManager.MyComServer
                            .MySQLAccountingManager = MySQLAccountingManager
                            ' The variant's task call; everything around it matches the standard
                            ' cash sales method.
                            .DoTask_UPLOAD_CASH_SALES_CUSTOM_01()
                            Me.SyncErrorLog = .SyncErrorLog
                        End With
                    Else
                        Dim strMessage As String = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(strMessage)
                        Throw New Exception(strMessage)
                    End If
                Finally
                    MySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            blnRet = True
        Catch ex As Exception
            blnRet = False
        Finally
            DBConnection.Close()
        End Try

        Return blnRet
    End Function

    ''' <summary>
    ''' Uploads customer invoices for each row registered under SQLACC_UPLOAD_CUSTOMER_INVOICE.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_CUSTOMER_INVOICE() As Boolean
        Dim blnRet As Boolean = False
        Dim dt As New DataTable
        Dim DBConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            DBConnection.Open()

            Dim strSQL As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using DBAdapter As New SqlClient.SqlDataAdapter(strSQL, DBConnection)
                DBAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                DBAdapter.SelectCommand.CommandTimeout = 600
                ' Selects the company rows set up for invoice upload.
                DBAdapter.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_CUSTOMER_INVOICE.ToString)
                DBAdapter.Fill(dt)
            End Using

            For Each r As DataRow In dt.Rows
                Dim AcCompanyID As String = r.Item("AcCompanyID").ToString
                Dim AcSQLAccProjectMID As String = r.Item("AcSQLAccProjectMID").ToString
                Dim SQLAccDCFFullName As String = r.Item("SQLAccDCFFullName").ToString
                Dim SQLAccDBName As String = r.Item("SQLAccDBName").ToString
                Dim SQLAccUserName As String = r.Item("SQLAccUserName").ToString
                Dim SQLAccUserPassword As String = r.Item("SQLAccUserPassword").ToString
                Dim MySQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)
                Try
                    If MySQLAccountingManager.DoInitializeConnection(True) = True Then
                        With New SQLAccountingTaskManager(FAcDBConnection)
                            .AcCompanyID = AcCompanyID
                            .AcSQLAccProjectMID = AcSQLAccProjectMID
                            .MySyncTriggerMethod = Me.MySyncTriggerMethod
                            .lblProgress = Me.lblProgress
                            .pbarMaster = Me.pbarMaster
                            .SyncErrorLog = Me.SyncErrorLog
                            .SyncBy = "PROCESS MANAGER"
                            .MyComServer = MySQLAccountingManager.MyComServer
                            .MySQLAccountingManager = MySQLAccountingManager
                            ' Invoice upload for the current company, working with the same shared
                            ' log and progress objects as the caller.
                            .DoTask_UPLOAD_CUSTOMER_INVOICE()
                            Me.SyncErrorLog = .SyncErrorLog
                        End With
                    Else
                        Dim strMessage As String = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(strMessage)
                        Throw New Exception(strMessage)
                    End If
                Finally
                    MySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            blnRet = True
        Catch ex As Exception
            blnRet = False
        Finally
            DBConnection.Close()
        End Try

        Return blnRet
    End Function

    ''' <summary>
    ''' Runs the CUSTOM_01 variant of the invoice upload for rows registered under
    ''' SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01() As Boolean
        Dim blnRet As Boolean = False
        Dim dt As New DataTable
        Dim DBConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            DBConnection.Open()

            Dim strSQL As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using DBAdapter As New SqlClient.SqlDataAdapter(strSQL, DBConnection)
                DBAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                DBAdapter.SelectCommand.CommandTimeout = 600
                ' Only rows stored under this identifier are processed by this variant.
                DBAdapter.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01.ToString)
                DBAdapter.Fill(dt)
            End Using

            For Each r As DataRow In dt.Rows
                Dim AcCompanyID As String = r.Item("AcCompanyID").ToString
                Dim AcSQLAccProjectMID As String = r.Item("AcSQLAccProjectMID").ToString
                Dim SQLAccDCFFullName As String = r.Item("SQLAccDCFFullName").ToString
                Dim SQLAccDBName As String = r.Item("SQLAccDBName").ToString
                Dim SQLAccUserName As String = r.Item("SQLAccUserName").ToString
                Dim SQLAccUserPassword As String = r.Item("SQLAccUserPassword").ToString
                Dim MySQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)
                Try
                    If MySQLAccountingManager.DoInitializeConnection(True) = True Then
                        With New SQLAccountingTaskManager(FAcDBConnection)
                            .AcCompanyID = AcCompanyID
                            .AcSQLAccProjectMID = AcSQLAccProjectMID
                            .MySyncTriggerMethod = Me.MySyncTriggerMethod
                            .lblProgress = Me.lblProgress
                            .pbarMaster = Me.pbarMaster
                            .SyncErrorLog = Me.SyncErrorLog
                            .SyncBy = "PROCESS MANAGER"
                            .MyComServer = MySQLAccountingManager.MyComServer
                            .MySQLAccountingManager = MySQLAccountingManager
                            ' The variant's task call; session setup and release around it are the
                            ' same as in the other methods.
                            .DoTask_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01()
                            Me.SyncErrorLog = .SyncErrorLog
                        End With
                    Else
                        Dim strMessage As String = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(strMessage)
                        Throw New Exception(strMessage)
                    End If
                Finally
                    MySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            blnRet = True
        Catch ex As Exception
            blnRet = False
        Finally
            DBConnection.Close()
        End Try

        Return blnRet
    End Function

    ''' <summary>
    ''' Uploads stock transfers for each row registered under SQLACC_UPLOAD_STOCK_TRANSFER.
    ''' </summary>
    Public Function DoProcess_SQLACC_UPLOAD_STOCK_TRANSFER() As Boolean
        Dim blnRet As Boolean = False
        Dim dt As New DataTable
        Dim DBConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            DBConnection.Open()

            Dim strSQL As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using DBAdapter As New SqlClient.SqlDataAdapter(strSQL, DBConnection)
                DBAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                DBAdapter.SelectCommand.CommandTimeout = 600
                ' Selects the company rows set up for stock transfer upload.
                DBAdapter.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_STOCK_TRANSFER.ToString)
                DBAdapter.Fill(dt)
            End Using

            For Each r As DataRow In dt.Rows
                Dim AcCompanyID As String = r.Item("AcCompanyID").ToString
                Dim AcSQLAccProjectMID As String = r.Item("AcSQLAccProjectMID").ToString
                Dim SQLAccDCFFullName As String = r.Item("SQLAccDCFFullName").ToString
                Dim SQLAccDBName As String = r.Item("SQLAccDBName").ToString
                Dim SQLAccUserName As String = r.Item("SQLAccUserName").ToString
                Dim SQLAccUserPassword As String = r.Item("SQLAccUserPassword").ToString
                Dim MySQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)
                Try
                    If MySQLAccountingManager.DoInitializeConnection(True) = True Then
                        With New SQLAccountingTaskManager(FAcDBConnection)
                            .AcCompanyID = AcCompanyID
                            .AcSQLAccProjectMID = AcSQLAccProjectMID
                            .MySyncTriggerMethod = Me.MySyncTriggerMethod
                            .lblProgress = Me.lblProgress
                            .pbarMaster = Me.pbarMaster
                            .SyncErrorLog = Me.SyncErrorLog
                            .SyncBy = "PROCESS MANAGER"
                            .MyComServer = MySQLAccountingManager.MyComServer
                            .MySQLAccountingManager = MySQLAccountingManager
                            ' Stock transfer upload for the current company; the log is copied
                            ' back only if it returns normally.
                            .DoTask_UPLOAD_STOCK_TRANSFER()
                            Me.SyncErrorLog = .SyncErrorLog
                        End With
                    Else
                        Dim strMessage As String = "Failed to connect to SQL Accounting."
                        Me.SyncErrorLog.AppendLine(strMessage)
                        Throw New Exception(strMessage)
                    End If
                Finally
                    MySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            ' True here means every returned row connected and its stock transfer task finished
            ' without an exception.
            blnRet = True
        Catch ex As Exception
            blnRet = False
        Finally
            ' Closes the lookup connection after all rows are done, or after the first failure.
            DBConnection.Close()
        End Try

        Return blnRet
    End Function

End Class

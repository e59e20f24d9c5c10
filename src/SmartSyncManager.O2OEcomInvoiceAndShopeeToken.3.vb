' Generates customer invoices from unmatched online-store orders and runs six SQL Accounting
' upload tasks, all as members of the SmartSyncManager class. The invoice routine reads active
' store rows and skips any store whose lock flag is set. For each other store it sets the lock,
' picks an invoice prefix from the store settings, fetches orders in a date window through one
' stored procedure, calls a second stored procedure once per order, and then clears the lock. Each
' upload routine reads its task rows, opens a SQL Accounting session per row, and hands that
' session, the shared progress controls and the shared SyncErrorLog to a SQLAccountingTaskManager
' that runs one task. The upload routines report failure by returning False after writing to
' SyncErrorLog, while the invoice routine lets exceptions reach its caller.
Imports DevExpress.Spreadsheet
Imports SmartAccLibrary
Imports System.Data.SqlClient
Imports SmartEInvoiceRestClient
Imports Newtonsoft.Json
Imports CsvHelper
Imports System.Runtime.CompilerServices
Imports Stimulsoft.Report
Imports MailBee
Imports MailBee.Mime
Imports MailBee.SmtpMail
Imports System.Text
Imports Stimulsoft.Base
Imports Stimulsoft.Report.Export
Imports Com.Lazada.Request
Imports Com.Lazada.Util
Imports com.my.boost.api
Imports com.my.boost.api.net
Imports com.my.boost.models
Imports com.my.boost.util
Imports DevExpress.Spreadsheet.Export
Imports DevExpress.XtraSpreadsheet
Imports System.Xml.Serialization
Imports System.ComponentModel.DataAnnotations
Imports ComponentPro.Net
Imports ComponentPro.IO
Imports com.shopee.open.sdk
Imports com.shopee.open.sdk.model
Imports System.Security.Cryptography.X509Certificates
Imports com.redmart.open.sdk
Imports com.redmart.open.sdk.model
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports GalsaRoLibrary
Imports CPSDK_DOTNET45.Utils
Imports CPSDK_DOTNET45
Imports com.qpost.open.sdk
Imports com.qpost.open.sdk.model
Imports com.grab.open.sdk
Imports com.grab.open.sdk.model

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Creates customer invoices for each active store with IsGenerateCusInvoice = 'Y'.
    ''' paramConnection must already be open, because ExecuteNonQuery on a closed connection throws.
    ''' There is no Catch block, so any database error ends the store loop and reaches the caller.
    ''' </summary>
    Function DoProcess_Generate_O2OEcom_CusInvoice(paramConnection As SqlConnection) As String
        ' These three values are declared once for the whole method and overwritten per store or
        ' per order. The prefix is reset at the start of each unlocked store, so one store's
        ' prefix does not carry into the next.
        Dim bll_CustomerID As String = String.Empty
        Dim bll_O2OEcom_Order_ID As String = String.Empty
        Dim bll_O2OEcom_InvoicePrefix As String = String.Empty

        ' Only active stores that have a store ID and IsGenerateCusInvoice = 'Y' are loaded. The
        ' rest of the method works on this in-memory snapshot, so it does not see store settings
        ' changed during the run.
        Dim dt_AcO2OEcomStore As New DataTable
        Using da As New SqlDataAdapter("SELECT * FROM AcO2OEcomStore WHERE IsActive = 'Y' AND AcO2OEcomStoreID IS NOT NULL AND (IsGenerateCusInvoice = 'Y')", paramConnection)
            da.Fill(dt_AcO2OEcomStore)
            ' Application.DoEvents lets the Windows Forms message loop run between database steps,
            ' so the window and progress controls keep responding during a long run.
            Application.DoEvents()
        End Using

        ' The index advances in both branches of the lock check below, so each loaded store is
        ' visited once. An exception from the unlocked branch leaves the loop before the
        ' increment.
        Dim i_AcO2OEcomStore As Integer = 0

        Dim srLog As New System.Text.StringBuilder

        While i_AcO2OEcomStore < dt_AcO2OEcomStore.Rows.Count
            With dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore)
                ' Wraps the current row in a SmartO2OEcomStore. Its AcO2OEcomStoreID goes to the
                ' lock calls and the stored procedures, while AcCompanyID is read straight from
                ' the row each time.
                Dim bbl_AcO2OEcomStore As New SmartO2OEcomStore(dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore))

                Dim dtCheck As New DataTable
                Using da As New SqlClient.SqlDataAdapter("SELECT ISNULL(COUNT(*),0) AS Result FROM AcO2OEcomOrderStatus WHERE IsSelectedForInvoice = 'Y' AND AcO2OEcomStoreID = @AcO2OEcomStoreID", paramConnection)
                    da.SelectCommand.Parameters.AddWithValue("@AcO2OEcomStoreID", dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore)("AcO2OEcomStoreID").ToString)
                    da.Fill(dtCheck)
                    Application.DoEvents()
                End Using

                For Each dr As DataRow In dtCheck.Rows
                    Dim iCheckResult As Integer = CInt(dr("Result"))
                Next

                ' Turns the store's look-back setting into a negative day offset. Example:
                ' O2OEcom_InvoiceGeneratedFromDays = 7 gives -7, so a run today starts the order
                ' window at midnight seven days ago, because Now.Date has no time part.
                Dim iMinusDaysFromToday As Integer = Convert.ToInt32(dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore)("O2OEcom_InvoiceGeneratedFromDays") * -1)
                Dim dtGenerateFromDate As Date = Now.Date.AddDays(iMinusDaysFromToday)

                Dim dtCheck2 As New DataTable
                ' Reads this store's lock flag for this company. A returned row means the lock is
                ' set by another run; no row means the store can be processed now.
                Using cmd As New SqlClient.SqlCommand("SELECT 1 AS Result FROM AcO2OEcomStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcO2OEcomStoreID = @AcO2OEcomStoreID AND AcCompanyID = @AcCompanyID", paramConnection)
                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = 600
                    cmd.Parameters.AddWithValue("@AcO2OEcomStoreID", bbl_AcO2OEcomStore.AcO2OEcomStoreID)
                    cmd.Parameters.AddWithValue("@AcCompanyID", dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore)("AcCompanyID").ToString)
                    cmd.ExecuteNonQuery()
                    Dim objDA As New SqlDataAdapter(cmd)
                    objDA.Fill(dtCheck2)
                    Application.DoEvents()
                End Using

                ' A locked store is skipped without touching its flag, so the run that set the
                ' lock is the one that clears it.
                If dtCheck2.Rows.Count > 0 Then
                    i_AcO2OEcomStore += 1
                Else
                    ' The lock is set before the prefix lookup, the order fetch and the invoice
                    ' calls. It is cleared after the last order in this branch, or when an error
                    ' ends the branch. A second run that reaches this store in the meantime sees
                    ' the lock and moves on.
                    DoLockGenerateInvoice("O2OECOM", "Y", bbl_AcO2OEcomStore.AcO2OEcomStoreID, dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore)("AcCompanyID").ToString, paramConnection)
                    Try
                    ' The prefix starts as String.Empty for every unlocked store, and only the
                    ' branch below can give it another value.
                    bll_O2OEcom_InvoicePrefix = String.Empty

                    ' Prefix rules: an empty setting and the setting ORDER_ID both leave the
                    ' prefix as String.Empty, and any other setting uses O2OEcom_InvoicePrefix
                    ' when that column is non-empty. Example: setting PREFIX with
                    ' O2OEcom_InvoicePrefix INV passes INV as @Prefix, while setting ORDER_ID with
                    ' the same column passes String.Empty.
                    If IsDBNull(dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore)("O2OEcom_InvoicePrefixSetting").ToString) = False AndAlso dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore)("O2OEcom_InvoicePrefixSetting").ToString <> String.Empty Then
                        If dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore)("O2OEcom_InvoicePrefixSetting").ToString = "ORDER_ID" Then
                            bll_O2OEcom_InvoicePrefix = String.Empty
                        Else
                            If IsDBNull(dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore)("O2OEcom_InvoicePrefix").ToString) = False AndAlso dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore)("O2OEcom_InvoicePrefix").ToString <> String.Empty Then
                                bll_O2OEcom_InvoicePrefix = dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore)("O2OEcom_InvoicePrefix").ToString
                            End If
                        End If
                    End If

                    Dim dt As New DataTable
                    ' The stored procedure returns this company and store's orders in the window
                    ' from dtGenerateFromDate to today. Each returned row must have
                    ' O2OEcom_Order_ID and CustomerID columns, because the loop below reads them
                    ' by name.
                    Using cmd As New SqlClient.SqlCommand("pfO2OEcomGetUnmatchedOrders", paramConnection)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandTimeout = 600
                        cmd.Parameters.AddWithValue("@AcCompanyID", dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore)("AcCompanyID").ToString)
                        cmd.Parameters.AddWithValue("@AcO2OEcomStoreID", bbl_AcO2OEcomStore.AcO2OEcomStoreID)
                        cmd.Parameters.AddWithValue("@OrderDateFrom", dtGenerateFromDate)
                        ' The upper bound is the last second of today, so orders placed later
                        ' today are still included. Example: with a 7-day setting, a run at 10:00
                        ' covers seven days ago 00:00:00 to today 23:59:59.
                        cmd.Parameters.AddWithValue("@OrderDateTo", New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59))
                        cmd.ExecuteNonQuery()
                        Dim objDA As New SqlDataAdapter(cmd)
                        objDA.Fill(dt)
                        Application.DoEvents()
                    End Using

                    For Each dr As DataRow In dt.Rows
                        ' Rows with an empty order ID or customer ID are skipped. A DBNull column
                        ' becomes an empty string through ToString, so null values are skipped as
                        ' well.
                        If dr("O2OEcom_Order_ID").ToString <> String.Empty And dr("CustomerID").ToString <> String.Empty Then
                            bll_CustomerID = dr("CustomerID").ToString
                            bll_O2OEcom_Order_ID = dr("O2OEcom_Order_ID").ToString
                            ' One stored procedure call per order, on the shared open connection
                            ' and with no transaction opened in this method. Orders handled before
                            ' a failing call are therefore not rolled back here.
                            Using cm As New SqlClient.SqlCommand("pfO2OEcomOrderGenerateCustomerInvoice", paramConnection)
                                cm.CommandType = CommandType.StoredProcedure
                                cm.CommandTimeout = 600
                                cm.Parameters.AddWithValue("@OrderID", bll_O2OEcom_Order_ID)
                                cm.Parameters.AddWithValue("@AcCompanyID", dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore)("AcCompanyID").ToString)
                                cm.Parameters.AddWithValue("@StoreID", bbl_AcO2OEcomStore.AcO2OEcomStoreID)
                                cm.Parameters.AddWithValue("@CustomerID", bll_CustomerID)
                                ' @AcDocumentDID gets the fixed value 2060 for every order, and
                                ' @Prefix carries the prefix chosen above for this store.
                                cm.Parameters.AddWithValue("@AcDocumentDID", "2060")
                                cm.Parameters.AddWithValue("@Prefix", bll_O2OEcom_InvoicePrefix)
                                cm.ExecuteNonQuery()

                            End Using
                        End If

                    Next

                    Finally
                    ' Runs whether the order loop finishes or throws, so the store's flag is set
                    ' back to N. If this call throws, its exception replaces any earlier one.
                    DoLockGenerateInvoice("O2OECOM", "N", bbl_AcO2OEcomStore.AcO2OEcomStoreID, dt_AcO2OEcomStore.Rows(i_AcO2OEcomStore)("AcCompanyID").ToString, paramConnection)
                    End Try

                    ' Reached only when the Try block completes, which moves the loop on to the
                    ' next store.
                    i_AcO2OEcomStore += 1
                End If



            End With
        End While

        Return srLog.ToString
    End Function

    ''' <summary>
    ''' Runs the agent upload for each active auto-task row returned for SQLACC_UPLOAD_AGENT. It
    ''' returns True when every row finishes, which includes having no rows, and False after the
    ''' first failure.
    ''' </summary>
    Function DoProcess_SQLACC_UPLOAD_AGENT() As Boolean
        Dim bReturn As Boolean = False

        Dim dTbl As New DataTable
        ' This connection only reads the task list. The task manager gets FAcDBConnection itself,
        ' and the accounting work goes through the per-row SQL Accounting session.
        Dim conn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()
            '=================================================
            ' LOOP AND GET RECORD IN AcSQLAccProjectTask
            '=================================================
            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(sSql, conn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The enum name as text selects which task rows the stored procedure returns. The
                ' six upload methods differ only in this value and in the DoTask call they make.
                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_AGENT.ToString)
                da.Fill(dTbl)
            End Using
            For Each dRowTask As DataRow In dTbl.Rows
                Dim sAcCompanyID As String = dRowTask("AcCompanyID").ToString 'mod210703 
                Dim sAcSQLAccProjectMID As String = dRowTask("AcSQLAccProjectMID").ToString 'mod210703 
                Dim mySQLAccountingManager As SQLAccountingManager
                ' Each task row has its own data file, database name and login, so different rows
                ' can point at different SQL Accounting databases.
                Dim sDCFName As String = dRowTask("SQLAccDCFFullName").ToString
                Dim sDBName As String = dRowTask("SQLAccDBName").ToString
                Dim sUsername As String = dRowTask("SQLAccUserName").ToString
                Dim sPassword As String = dRowTask("SQLAccUserPassword").ToString

                ' A new session is created for each row, and the Finally below releases it whether
                ' the task succeeds, throws, or the connection attempt fails.
                mySQLAccountingManager = New SQLAccountingManager(sDCFName, sDBName, sUsername, sPassword)
                Try
                    ' The task manager is built only after the session opens, because it takes
                    ' MyComServer from that session.
                    If mySQLAccountingManager.DoInitializeConnection(True) = True Then
                        Dim proc As New SQLAccountingTaskManager(FAcDBConnection)
                        proc.AcCompanyID = sAcCompanyID
                        proc.AcSQLAccProjectMID = sAcSQLAccProjectMID

                        ' The shared trigger method, progress label, progress bar and error log
                        ' are handed over, so the task reports into the same UI and log as this
                        ' class.
                        proc.MySyncTriggerMethod = MySyncTriggerMethod
                        proc.lblProgress = lblProgress
                        proc.pbarMaster = pbarMaster
                        proc.SyncErrorLog = SyncErrorLog

                        ' SyncBy is set to the fixed text PROCESS MANAGER for every task started
                        ' from these upload methods.
                        proc.SyncBy = "PROCESS MANAGER"

                        ' Both the COM server and its manager are passed, so the task works
                        ' through the session opened above.
                        proc.MyComServer = mySQLAccountingManager.MyComServer
                        proc.MySQLAccountingManager = mySQLAccountingManager

                        '==========================
                        ' Excute sync
                        '==========================
                        proc.DoTask_UPLOAD_AGENT()
                        '==========================
                        ' end of Excute sync
                        '==========================

                        '-----Added on 11-06-2024-----
                        SyncErrorLog = proc.SyncErrorLog
                        '-----------------------------

                        proc = Nothing
                    Else
                        Dim sErr As String = "Failed to connect to SQL Accounting."
                        ' Throwing here skips the remaining task rows. The outer Catch turns it
                        ' into a False result and logs the message.
                        Throw New Exception(sErr)
                    End If
                Finally
                    ' Release also runs when DoInitializeConnection returned False, before the
                    ' thrown exception reaches the outer Catch.
                    mySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            ' Reached only when every row finished without an exception. An empty task list also
            ' gives True.
            bReturn = True

        Catch ex As Exception
            ' The exception message is added to SyncErrorLog, and the caller sees False.
            SyncErrorLog.AppendLine(ex.Message)
            bReturn = False

        Finally
            ' Close runs on every path, including when Open failed. Closing a SqlConnection that
            ' never opened does nothing.
            conn.Close()

        End Try

        Return bReturn

    End Function
    ''' <summary>
    ''' Same flow as the agent upload, but for the SQLACC_UPLOAD_AREA task rows and
    ''' DoTask_UPLOAD_AREA. True means every returned row ran; False means a row failed and its
    ''' message is in SyncErrorLog.
    ''' </summary>
    Function DoProcess_SQLACC_UPLOAD_AREA() As Boolean
        Dim bReturn As Boolean = False

        Dim dTbl As New DataTable
        Dim conn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' If Open fails, the Catch logs the message and the method returns False without
            ' reading any tasks.
            conn.Open()
            '=================================================
            ' LOOP AND GET RECORD IN AcSQLAccProjectTask
            '=================================================
            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(sSql, conn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' Only rows registered under the SQLACC_UPLOAD_AREA task are returned, so other
                ' upload tasks for the same project are not run here.
                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_AREA.ToString)
                da.Fill(dTbl)
            End Using
            For Each dRowTask As DataRow In dTbl.Rows
                Dim sAcCompanyID As String = dRowTask("AcCompanyID").ToString 'mod210703 
                Dim sAcSQLAccProjectMID As String = dRowTask("AcSQLAccProjectMID").ToString 'mod210703 
                Dim mySQLAccountingManager As SQLAccountingManager
                Dim sDCFName As String = dRowTask("SQLAccDCFFullName").ToString
                Dim sDBName As String = dRowTask("SQLAccDBName").ToString
                Dim sUsername As String = dRowTask("SQLAccUserName").ToString
                Dim sPassword As String = dRowTask("SQLAccUserPassword").ToString

                ' Credentials come straight from the task row and go only to the session
                ' constructor.
                mySQLAccountingManager = New SQLAccountingManager(sDCFName, sDBName, sUsername, sPassword)
                Try
                    If mySQLAccountingManager.DoInitializeConnection(True) = True Then
                        ' A fresh task manager is built for each row, so AcCompanyID and
                        ' AcSQLAccProjectMID from one row do not carry into the next.
                        Dim proc As New SQLAccountingTaskManager(FAcDBConnection)
                        proc.AcCompanyID = sAcCompanyID
                        proc.AcSQLAccProjectMID = sAcSQLAccProjectMID

                        proc.MySyncTriggerMethod = MySyncTriggerMethod
                        proc.lblProgress = lblProgress
                        proc.pbarMaster = pbarMaster
                        ' The log is handed in before the run and read back after it. Whatever log
                        ' object the manager holds at the end becomes this class's SyncErrorLog.
                        proc.SyncErrorLog = SyncErrorLog

                        proc.SyncBy = "PROCESS MANAGER"

                        proc.MyComServer = mySQLAccountingManager.MyComServer
                        proc.MySQLAccountingManager = mySQLAccountingManager

                        '==========================
                        ' Excute sync
                        '==========================
                        proc.DoTask_UPLOAD_AREA()
                        '==========================
                        ' end of Excute sync
                        '==========================

                        '-----Added on 11-06-2024-----
                        SyncErrorLog = proc.SyncErrorLog
                        '-----------------------------

                        proc = Nothing
                    Else
                        Dim sErr As String = "Failed to connect to SQL Accounting."
                        ' As in the agent upload, this ends the loop, the outer Catch logs the message and the method returns False.
                        Throw New Exception(sErr)
                    End If
                Finally
                    ' Because the loop stops at the first failure, rows after a failed one do not
                    ' run until the next call.
                    mySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            bReturn = True

        Catch ex As Exception
            ' Only the message text is kept; the exception's stack trace is not added to the log.
            SyncErrorLog.AppendLine(ex.Message)
            bReturn = False

        Finally
            conn.Close()

        End Try

        Return bReturn

    End Function
    ''' <summary>
    ''' Same flow as the agent upload, but for SQLACC_UPLOAD_CURRENCY task rows, which run
    ''' DoTask_UPLOAD_CURRENCY.
    ''' </summary>
    Function DoProcess_SQLACC_UPLOAD_CURRENCY() As Boolean
        Dim bReturn As Boolean = False

        Dim dTbl As New DataTable
        Dim conn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()
            '=================================================
            ' LOOP AND GET RECORD IN AcSQLAccProjectTask
            '=================================================
            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            ' The adapter sets the stored-procedure type and a 600-second timeout before Fill, so
            ' a slow task query is not stopped at the default 30 seconds.
            Using da As New SqlDataAdapter(sSql, conn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_CURRENCY.ToString)
                da.Fill(dTbl)
            End Using
            ' Each row is one project task. An exception from any row skips the rest, because the
            ' Catch sits outside the loop.
            For Each dRowTask As DataRow In dTbl.Rows
                Dim sAcCompanyID As String = dRowTask("AcCompanyID").ToString 'mod210703 
                Dim sAcSQLAccProjectMID As String = dRowTask("AcSQLAccProjectMID").ToString 'mod210703 
                Dim mySQLAccountingManager As SQLAccountingManager
                Dim sDCFName As String = dRowTask("SQLAccDCFFullName").ToString
                Dim sDBName As String = dRowTask("SQLAccDBName").ToString
                Dim sUsername As String = dRowTask("SQLAccUserName").ToString
                Dim sPassword As String = dRowTask("SQLAccUserPassword").ToString

                ' The session is built before the Try, so the Finally always has a manager to
                ' release, even when DoInitializeConnection throws.
                mySQLAccountingManager = New SQLAccountingManager(sDCFName, sDBName, sUsername, sPassword)
                Try
                    If mySQLAccountingManager.DoInitializeConnection(True) = True Then
                        Dim proc As New SQLAccountingTaskManager(FAcDBConnection)
                        proc.AcCompanyID = sAcCompanyID
                        proc.AcSQLAccProjectMID = sAcSQLAccProjectMID

                        ' These class members are shared by reference with the task, so it updates
                        ' the same progress controls the caller shows.
                        proc.MySyncTriggerMethod = MySyncTriggerMethod
                        proc.lblProgress = lblProgress
                        proc.pbarMaster = pbarMaster
                        proc.SyncErrorLog = SyncErrorLog

                        proc.SyncBy = "PROCESS MANAGER"

                        ' The task receives the session's COM server as opened above, with no
                        ' separate login of its own.
                        proc.MyComServer = mySQLAccountingManager.MyComServer
                        proc.MySQLAccountingManager = mySQLAccountingManager

                        '==========================
                        ' Excute sync
                        '==========================
                        proc.DoTask_UPLOAD_CURRENCY()
                        '==========================
                        ' end of Excute sync
                        '==========================

                        '-----Added on 11-06-2024-----
                        SyncErrorLog = proc.SyncErrorLog
                        '-----------------------------

                        proc = Nothing
                    Else
                        Dim sErr As String = "Failed to connect to SQL Accounting."
                        ' As in the agent upload, this ends the loop, the outer Catch logs the message and the method returns False.
                        Throw New Exception(sErr)
                    End If
                Finally
                    mySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            ' Set after the loop, so True means no row threw, not that any row ran.
            bReturn = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            bReturn = False

        Finally
            ' The task-list connection is closed here, whatever happened to the per-row SQL
            ' Accounting sessions.
            conn.Close()

        End Try

        Return bReturn

    End Function
    ''' <summary>
    ''' Same flow as the agent upload, but for SQLACC_UPLOAD_TERM task rows, which run
    ''' DoTask_UPLOAD_TERM.
    ''' </summary>
    Function DoProcess_SQLACC_UPLOAD_TERM() As Boolean
        Dim bReturn As Boolean = False

        Dim dTbl As New DataTable
        Dim conn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            ' The task-list connection is opened inside the Try, so a failed open becomes a False
            ' result instead of an exception for the caller.
            conn.Open()
            '=================================================
            ' LOOP AND GET RECORD IN AcSQLAccProjectTask
            '=================================================
            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(sSql, conn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The task id string comes from the enum's name, so renaming the enum member
                ' changes which rows the procedure returns.
                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_TERM.ToString)
                da.Fill(dTbl)
            End Using
            For Each dRowTask As DataRow In dTbl.Rows
                Dim sAcCompanyID As String = dRowTask("AcCompanyID").ToString 'mod210703 
                Dim sAcSQLAccProjectMID As String = dRowTask("AcSQLAccProjectMID").ToString 'mod210703 
                Dim mySQLAccountingManager As SQLAccountingManager
                Dim sDCFName As String = dRowTask("SQLAccDCFFullName").ToString
                Dim sDBName As String = dRowTask("SQLAccDBName").ToString
                Dim sUsername As String = dRowTask("SQLAccUserName").ToString
                ' The values are read with ToString, so a DBNull column becomes an empty string
                ' before reaching the session constructor.
                Dim sPassword As String = dRowTask("SQLAccUserPassword").ToString

                mySQLAccountingManager = New SQLAccountingManager(sDCFName, sDBName, sUsername, sPassword)
                Try
                    ' DoInitializeConnection(True) must succeed before any task state is set up. A
                    ' False result goes to the Else branch, which throws.
                    If mySQLAccountingManager.DoInitializeConnection(True) = True Then
                        Dim proc As New SQLAccountingTaskManager(FAcDBConnection)
                        proc.AcCompanyID = sAcCompanyID
                        proc.AcSQLAccProjectMID = sAcSQLAccProjectMID

                        proc.MySyncTriggerMethod = MySyncTriggerMethod
                        proc.lblProgress = lblProgress
                        proc.pbarMaster = pbarMaster
                        proc.SyncErrorLog = SyncErrorLog

                        ' Every task started from these methods carries the same SyncBy text,
                        ' whatever the row or company.
                        proc.SyncBy = "PROCESS MANAGER"

                        proc.MyComServer = mySQLAccountingManager.MyComServer
                        proc.MySQLAccountingManager = mySQLAccountingManager

                        '==========================
                        ' Excute sync
                        '==========================
                        proc.DoTask_UPLOAD_TERM()
                        '==========================
                        ' end of Excute sync
                        '==========================

                        '-----Added on 11-06-2024-----
                        SyncErrorLog = proc.SyncErrorLog
                        '-----------------------------

                        proc = Nothing
                    Else
                        Dim sErr As String = "Failed to connect to SQL Accounting."
                        ' As in the agent upload, this ends the loop, the outer Catch logs the message and the method returns False.
                        Throw New Exception(sErr)
                    End If
                Finally
                    ' Each row's session is released before the next row creates its own, so at
                    ' most one session from this loop is open at a time.
                    mySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            bReturn = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            bReturn = False

        Finally
            ' Closing in Finally means the method leaves no open connection behind on either the
            ' True or the False path.
            conn.Close()

        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Same flow as the agent upload, but for SQLACC_UPLOAD_PROJECT task rows, which run
    ''' DoTask_UPLOAD_PROJECT.
    ''' </summary>
    Function DoProcess_SQLACC_UPLOAD_PROJECT() As Boolean
        Dim bReturn As Boolean = False

        Dim dTbl As New DataTable
        Dim conn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()
            '=================================================
            ' LOOP AND GET RECORD IN AcSQLAccProjectTask
            '=================================================
            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(sSql, conn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The stored procedure gets this single parameter; the rows it returns decide
                ' which companies and projects are processed.
                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_PROJECT.ToString)
                da.Fill(dTbl)
            End Using
            For Each dRowTask As DataRow In dTbl.Rows
                Dim sAcCompanyID As String = dRowTask("AcCompanyID").ToString 'mod210703 
                ' AcCompanyID and AcSQLAccProjectMID come from the task row and tell the task
                ' manager which company and project it works for.
                Dim sAcSQLAccProjectMID As String = dRowTask("AcSQLAccProjectMID").ToString 'mod210703 
                Dim mySQLAccountingManager As SQLAccountingManager
                Dim sDCFName As String = dRowTask("SQLAccDCFFullName").ToString
                Dim sDBName As String = dRowTask("SQLAccDBName").ToString
                Dim sUsername As String = dRowTask("SQLAccUserName").ToString
                Dim sPassword As String = dRowTask("SQLAccUserPassword").ToString

                ' The session object exists before the Try so the Finally can release it on every
                ' path out of this row.
                mySQLAccountingManager = New SQLAccountingManager(sDCFName, sDBName, sUsername, sPassword)
                Try
                    If mySQLAccountingManager.DoInitializeConnection(True) = True Then
                        ' The manager receives FAcDBConnection, not the local conn, which is used
                        ' only for the task-list query.
                        Dim proc As New SQLAccountingTaskManager(FAcDBConnection)
                        proc.AcCompanyID = sAcCompanyID
                        proc.AcSQLAccProjectMID = sAcSQLAccProjectMID

                        proc.MySyncTriggerMethod = MySyncTriggerMethod
                        proc.lblProgress = lblProgress
                        proc.pbarMaster = pbarMaster
                        proc.SyncErrorLog = SyncErrorLog

                        proc.SyncBy = "PROCESS MANAGER"

                        proc.MyComServer = mySQLAccountingManager.MyComServer
                        ' Handing over the whole manager as well as its COM server keeps the
                        ' session and the manager in step for the task.
                        proc.MySQLAccountingManager = mySQLAccountingManager

                        '==========================
                        ' Excute sync
                        '==========================
                        proc.DoTask_UPLOAD_PROJECT()
                        '==========================
                        ' end of Excute sync
                        '==========================

                        '-----Added on 11-06-2024-----
                        SyncErrorLog = proc.SyncErrorLog
                        '-----------------------------

                        proc = Nothing
                    Else
                        Dim sErr As String = "Failed to connect to SQL Accounting."
                        ' As in the agent upload, this ends the loop, the outer Catch logs the message and the method returns False.
                        Throw New Exception(sErr)
                    End If
                Finally
                    ' Release runs before any exception leaves this row, so a failed row does not
                    ' leave its session open.
                    mySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            ' Only reached after all rows ran without throwing. A failure jumps to the Catch,
            ' which leaves bReturn False.
            bReturn = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            bReturn = False

        Finally
            conn.Close()

        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Same flow as the agent upload, but for SQLACC_UPLOAD_COMPANY_CATEGORY task rows, which run
    ''' DoTask_UPLOAD_COMPANY_CATEGORY.
    ''' </summary>
    Function DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY() As Boolean
        Dim bReturn As Boolean = False

        Dim dTbl As New DataTable
        Dim conn As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            conn.Open()
            '=================================================
            ' LOOP AND GET RECORD IN AcSQLAccProjectTask
            '=================================================
            Dim sSql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(sSql, conn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The enum member name selects the company-category task rows, so only projects
                ' with that auto-task active are processed.
                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_UPLOAD_COMPANY_CATEGORY.ToString)
                da.Fill(dTbl)
            End Using
            For Each dRowTask As DataRow In dTbl.Rows
                Dim sAcCompanyID As String = dRowTask("AcCompanyID").ToString 'mod210703 
                Dim sAcSQLAccProjectMID As String = dRowTask("AcSQLAccProjectMID").ToString 'mod210703 
                Dim mySQLAccountingManager As SQLAccountingManager
                Dim sDCFName As String = dRowTask("SQLAccDCFFullName").ToString
                Dim sDBName As String = dRowTask("SQLAccDBName").ToString
                Dim sUsername As String = dRowTask("SQLAccUserName").ToString
                Dim sPassword As String = dRowTask("SQLAccUserPassword").ToString

                ' One SQL Accounting session per task row, built from that row's data file,
                ' database and login.
                mySQLAccountingManager = New SQLAccountingManager(sDCFName, sDBName, sUsername, sPassword)
                Try
                    If mySQLAccountingManager.DoInitializeConnection(True) = True Then
                        Dim proc As New SQLAccountingTaskManager(FAcDBConnection)
                        proc.AcCompanyID = sAcCompanyID
                        proc.AcSQLAccProjectMID = sAcSQLAccProjectMID

                        proc.MySyncTriggerMethod = MySyncTriggerMethod
                        proc.lblProgress = lblProgress
                        proc.pbarMaster = pbarMaster
                        ' The task writes into the same log object this class holds, and that
                        ' object is read back after the run.
                        proc.SyncErrorLog = SyncErrorLog

                        proc.SyncBy = "PROCESS MANAGER"

                        proc.MyComServer = mySQLAccountingManager.MyComServer
                        proc.MySQLAccountingManager = mySQLAccountingManager

                        '==========================
                        ' Excute sync
                        '==========================
                        proc.DoTask_UPLOAD_COMPANY_CATEGORY()
                        '==========================
                        ' end of Excute sync
                        '==========================

                        '-----Added on 11-06-2024-----
                        SyncErrorLog = proc.SyncErrorLog
                        '-----------------------------

                        proc = Nothing
                    Else
                        Dim sErr As String = "Failed to connect to SQL Accounting."
                        ' As in the agent upload, this ends the loop, the outer Catch logs the message and the method returns False.
                        Throw New Exception(sErr)
                    End If
                Finally
                    ' Runs on success, on a failed connection and on any exception from the task,
                    ' so the session does not outlive its row.
                    mySQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            bReturn = True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            ' The caller sees False and the message is in SyncErrorLog. Rows already finished
            ' before the failure are not undone here.
            bReturn = False

        Finally
            conn.Close()

        End Try

        ' True only when the Try block reached its end without an exception.
        Return bReturn

    End Function

End Class

' Runs one sync task between this program's database and the accounting system. A caller sets the
' connection, project, task ID and optional progress controls, then calls RunProcess. RunProcess
' stores the COM server, resets the error log, checks how the accounting database writes boolean
' flags, then runs the before-run, sync and after-run hooks in that order. The before-run hook
' stamps the start time and sets the status to success. The sync hook is empty here and a derived
' class overrides it, while the after-run hook stamps the end time and records the whole run
' through a stored procedure that GetLastSyncDateByType later reads back.
Option Explicit On
Option Strict On

Imports DevExpress.XtraEditors

Public Class SQLAccountingTaskBase
    Public Enum SyncStatusEnum
        Success = 0
        Failed = 1
    End Enum

    Public Enum SyncTriggerMethodEnum
        Auto = 0
        Manual = 1
    End Enum

    ''' <summary>
    ''' Members reach the stored procedures as their names through ToString, not their numbers, so
    ''' renaming a member changes the key under which a task's log is written and looked up.
    ''' </summary>
    Public Enum SQLAccountingTaskEnum
        SQLACC_UPLOAD_AGENT = 1
        SQLACC_DOWNLOAD_AGENT = 2
        SQLACC_UPLOAD_AREA = 3
        SQLACC_DOWNLOAD_AREA = 4
        SQLACC_UPLOAD_TERM = 5
        SQLACC_DOWNLOAD_TERM = 6
        SQLACC_UPLOAD_CURRENCY = 7
        SQLACC_DOWNLOAD_CURRENCY = 8
        SQLACC_UPLOAD_PROJECT = 9
        SQLACC_DOWNLOAD_STOCK_GROUP = 10
        SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST = 11
        SQLACC_DOWNLOAD_TARIFF = 12
        SQLACC_DOWNLOAD_STOCK = 13
        SQLACC_DOWNLOAD_STOCK_CUSTOM_01 = 14
        SQLACC_UPLOAD_COMPANY_CATEGORY = 15
        SQLACC_UPLOAD_CUSTOMER = 16
        SQLACC_DOWNLOAD_COMPANY_CATEGORY = 17
        SQLACC_DOWNLOAD_CUSTOMER = 18
        SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01 = 19
        SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE = 20
        SQLACC_UPLOAD_CASH_SALES = 21
        SQLACC_UPLOAD_CASH_SALES_CUSTOM_01 = 22
        SQLACC_UPLOAD_CUSTOMER_INVOICE = 23
        SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01 = 24
        SQLACC_UPLOAD_STOCK_TRANSFER = 25
        SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01 = 26
        SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01 = 27
    End Enum

    Public Property myDBConnection As AcDBConnection
    Public Property MyComServer As Object
    Public Property MySQLAccountingManager As SQLAccountingManager
    Public Property AcSQLAccProjectMID As String
    Public Property AcCompanyID As String
    Public Property AcSQLAccTaskID As SQLAccountingTaskBase.SQLAccountingTaskEnum
    Public Property SyncTriggerMethod As SyncTriggerMethodEnum
    Public Property SyncStatus As SyncStatusEnum
    Public Property SyncErrorLog As System.Text.StringBuilder
    Public Property SyncBy As String
    Protected Property SyncStartDate As Date
    Protected Property SyncEndDate As Date
    Public Property pbarMaster As ProgressBarControl
    Public Property lblProgress As LabelControl
    ''' <summary>
    ''' These default to T and F, and RunProcess switches both to True and False when the database
    ''' check finds word values.
    ''' </summary>
    Public Property SQLAccounting_TrueValue As String = "T"
    Public Property SQLAccounting_FalseValue As String = "F"

    Public Function GetLastSyncDateByType() As Date
        ' Returned unchanged when no row comes back or the query throws, so callers get 1 Jan 3000
        ' rather than an error; a failure also marks the run Failed and goes to SyncErrorLog.
        Dim dtRet As Date = New Date(3000, 1, 1)
        ' A new connection is opened for each call and closed in Finally, even when Open itself
        ' throws.
        Dim myAcDBConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            myAcDBConnection.Open()
            Using myAcCommand As New SqlClient.SqlDataAdapter("pfGetAcSQLAccProjectTaskAsLastSyncDateByID", myAcDBConnection)
                myAcCommand.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                With myAcCommand.SelectCommand.Parameters
                    .AddWithValue("@AcSQLAccProjectMID", AcSQLAccProjectMID)
                    ' The task goes in as its enum name, for example "SQLACC_UPLOAD_AGENT", not 1.
                    .AddWithValue("@AcSQLAccTaskID", AcSQLAccTaskID.ToString)
                End With
                Dim dtLog As New DataTable

                myAcCommand.Fill(dtLog)
                If dtLog.Rows.Count > 0 Then
                    ' Only the first row is read, and a DBNull there makes CDate throw, so the
                    ' catch below marks the run Failed and the default date is returned.
                    dtRet = CDate(dtLog.Rows(0).Item("LastSyncDate"))
                End If
            End Using
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            ' The log is checked for Nothing because this public method can run before RunProcess
            ' creates the log.
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)
        Finally
            myAcDBConnection.Close()
        End Try

        Return dtRet
    End Function

    Protected Sub DoUpdateProcessLog()
        Dim myAcDBConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            myAcDBConnection.Open()
            Using myAcCommand As New SqlClient.SqlCommand("pfSetAcSQLAccProjectTaskAsProcessLog", myAcDBConnection)
                myAcCommand.CommandType = System.Data.CommandType.StoredProcedure
                With myAcCommand.Parameters
                    .AddWithValue("AcSQLAccProjectMID", AcSQLAccProjectMID)
                    .AddWithValue("AcSQLAccTaskID", AcSQLAccTaskID.ToString)
                    ' The start time is saved as the last sync date, so a run from 10:00 to 10:05
                    ' records 10:00.
                    .AddWithValue("LastSyncDate", SyncStartDate)
                    .AddWithValue("SyncStartTime", SyncStartDate)
                    .AddWithValue("SyncEndTime", SyncEndDate)
                    .AddWithValue("SyncStatus", Me.SyncStatus.ToString)
                    .AddWithValue("SyncTriggerMethod", Me.SyncTriggerMethod.ToString)
                    .AddWithValue("SyncBy", Me.SyncBy)
                    .AddWithValue("SyncLog", SyncErrorLog.ToString)
                End With
                myAcCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' The failed write means nothing about this run is recorded in the database; the cause
            ' is added to the error log that the task manager reads back.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            myAcDBConnection.Close()
        End Try
    End Sub

    Public Overridable Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        ' A fresh builder keeps messages from an earlier run on this instance out of this run's
        ' log.
        Me.SyncErrorLog = New System.Text.StringBuilder
        Me.SyncTriggerMethod = paramSyncTriggerMethod

        Me.MyComServer = paramComServer

        Dim strExceptionMessage As String = ""
        ' The exception message from this check is not used, and when no row comes back the
        ' current flag values stay as they are.
        Dim dtActive As DataTable = MySQLAccountingManager.DoQueryToDatatable("SELECT FIRST 1 ISACTIVE FROM SY_USER", strExceptionMessage)
        If dtActive.Rows.Count > 0 Then
            ' A value of "True" or "false" uppercases to a match and switches to word values,
            ' while "T" or "1" leaves the defaults.
            If dtActive.Rows(0)(0).ToString.ToUpper = "TRUE" OrElse dtActive.Rows(0)(0).ToString.ToUpper = "FALSE" Then
                SQLAccounting_TrueValue = "True"
                SQLAccounting_FalseValue = "False"
            End If
        End If

        ' The order matters because DoSyncData needs the start time and Success status set first
        ' so it can mark a failure, and the after-run step must run last to record the final
        ' status.
        DoProcess_BeforeRun()
        DoSyncData()
        DoProcess_AfterRun()
    End Sub

    Protected Overridable Sub DoProcess_BeforeRun()
        SyncStartDate = Now
        ' Any Failed status set before this point, for example by an early GetLastSyncDateByType
        ' call, is cleared, so only failures from DoSyncData onward are logged.
        SyncStatus = SyncStatusEnum.Success

        SetProgressText("Process start...")
    End Sub

    Protected Overridable Sub DoSyncData()

    End Sub

    Protected Overridable Sub DoProcess_AfterRun()
        Me.SyncEndDate = Now
        DoUpdateProcessLog()

        SetProgressText("Process completed.")

    End Sub

    Protected Sub SetProgressText(paramText As String)
        ' Without a label the text is dropped, and DoEvents lets the label repaint while a long
        ' sync runs on the UI thread.
        If Me.lblProgress Is Nothing = False Then
            Me.lblProgress.Text = paramText
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub
End Class

''' <summary>
''' Provides the shared run cycle and database logging for the sync tasks picked by ALROVIKTaskEnum.
''' RunProcess starts a fresh error log, then calls DoProcess_BeforeRun, the overridable DoSyncData
''' and DoProcess_AfterRun, which writes one process-log row through a stored procedure. SyncStatus,
''' SyncErrorLog and the start and end times are state shared by these steps; the database helpers
''' set Failed and append a message instead of throwing. The progress label and memo are optional,
''' and each call that touches them is skipped when the control is Nothing.
''' </summary>
Public Class ALROVIKTaskBase
    ''' <summary>
    ''' Every call in this class sends the member name through ToString, not its number, so
    ''' ALROVIK_UPLOAD_POS_SALES goes out as the text ALROVIK_UPLOAD_POS_SALES rather than 1; an
    ''' unassigned AcALROVIKTaskMID is 0, which is no member and converts to the text 0.
    ''' </summary>
    Public Enum ALROVIKTaskEnum
        ALROVIK_UPLOAD_POS_SALES = 1
        ALROVIK_IMPORT_STOCK = 2
        ALROVIK_STOCK_MASTER_INTEGRATION = 3
        ALROVIK_STOCK_COST_INTEGRATION = 4
        ALROVIK_STOCK_PRICE_INTEGRATION = 5
        ALROVIK_STOCK_BALANCE_INTEGRATION = 6
        ALROVIK_STOCK_MOVEMENT_INTEGRATION = 7
        ALROVIK_REQUEST_SALES_RECON = 8
        ALROVIK_UPLOAD_POINT_REDEMPTION = 9
    End Enum
    Public Enum SyncStatusEnum
        Success
        Failed
    End Enum
    Public Enum SyncTriggerMethodEnum
        Auto
        Manual
    End Enum
    Public Enum TaskStatus
        Processed
        Err
    End Enum

    Public Property myDBConnection As AcDBConnection
    Public Property AcALROVIKProjectMID As String
    Public Property AcCompanyID As String
    Public Property AcALROVIKTaskMID As ALROVIKTaskEnum
    Public Property SyncTriggerMethod As SyncTriggerMethodEnum
    Public Property SyncStatus As SyncStatusEnum
    Public Property SyncErrorLog As System.Text.StringBuilder
    Public Property SyncBy As String
    ''' <summary>
    ''' Set by DoProcess_BeforeRun; before that it holds the default Date, which is below the SQL
    ''' datetime range, so the logging calls fail into their Catch blocks unless that step ran
    ''' first.
    ''' </summary>
    Protected Property SyncStartDate As Date
    Protected Property SyncEndDate As Date
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl
    Public Property mmProcessLog As DevExpress.XtraEditors.MemoEdit
    Public Property ExportPath As String
    Public Property ImportPath As String
    Public Property Err_Msg_Export As String = "No records found to be exported"
    Public Property Err_Msg_Import As String = "No records found to be imported"

    ''' <summary>
    ''' The new StringBuilder replaces any builder the caller assigned, so earlier messages are not
    ''' part of this run's log. If DoSyncData throws, DoProcess_AfterRun is skipped, no process-log
    ''' row is written and the exception reaches the caller.
    ''' </summary>
    Public Overridable Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        SyncErrorLog = New Text.StringBuilder
        SyncTriggerMethod = paramSyncTriggerMethod
        DoProcess_BeforeRun()
        DoSyncData()
        DoProcess_AfterRun()
    End Sub
    ''' <summary>
    ''' Resetting to Success on each run stops a Failed left by an earlier run of the same object
    ''' from carrying over.
    ''' </summary>
    Protected Overridable Sub DoProcess_BeforeRun()
        SyncStartDate = Now()
        SyncStatus = SyncStatusEnum.Success
        SetProgressText("Process start...")
    End Sub
    Protected Overridable Sub DoSyncData()
        ' to be override by child class
    End Sub
    ''' <summary>
    ''' The completion text is shown whether SyncStatus ended as Success or Failed.
    ''' </summary>
    Protected Overridable Sub DoProcess_AfterRun()
        SyncEndDate = Now()
        DoUpdateProcessLog()
        SetProgressText("Process completed.")
    End Sub
    Protected Sub SetProgressText(paramText As String)
        If lblProgress IsNot Nothing Then
            lblProgress.Text = paramText
            ' DoEvents lets the label repaint when the task runs on the UI thread, which otherwise
            ' would show the text only after the run.
            Application.DoEvents()
        End If
    End Sub
    Protected Sub DoUpdateProcessLog()
        Dim mySQLConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            mySQLConn.Open()
            Dim cmd As New SqlClient.SqlCommand
            cmd = New SqlClient.SqlCommand("pfSetAcALROVIKProjectTaskAsProcessLog", mySQLConn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 600
            With cmd.Parameters
                .AddWithValue("AcALROVIKProjectMID", AcALROVIKProjectMID)
                .AddWithValue("AcALROVIKTaskMID", AcALROVIKTaskMID.ToString)
                .AddWithValue("LastSyncDate", SyncStartDate)
                .AddWithValue("SyncStartTime", SyncStartDate)
                .AddWithValue("SyncEndTime", SyncEndDate)
                .AddWithValue("SyncStatus", SyncStatus.ToString)
                .AddWithValue("SyncTriggerMethod", SyncTriggerMethod.ToString)
                .AddWithValue("SyncBy", SyncBy)
                .AddWithValue("SyncLog", SyncErrorLog.ToString)
            End With
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            ' The log write itself failed, so this Failed status is never stored; the error goes to
            ' SyncErrorLog for the caller.
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)
        Finally
            mySQLConn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Returns a far-future default when no row comes back or the lookup fails, and only the first
    ''' row is read; SyncStatus, not the date, shows which case happened.
    ''' </summary>
    Public Function GetLastSyncDateByType() As Date
        Dim LastSyncDate As Date = #1/1/3000#

        Dim mySQLConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            mySQLConn.Open()
            Using da As New SqlClient.SqlDataAdapter("pfGetAcALROVIKProjectTaskAsLastSyncDateByID", mySQLConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                With da.SelectCommand.Parameters
                    .AddWithValue("@AcALROVIKProjectMID", AcALROVIKProjectMID)
                    .AddWithValue("@AcALROVIKTaskMID", AcALROVIKTaskMID.ToString)
                End With
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    ' A NULL LastSyncDate makes Convert.ToDateTime throw, which lands in the Catch
                    ' and keeps the default.
                    LastSyncDate = Convert.ToDateTime(dt.Rows(0)("LastSyncDate"))
                End If
            End Using
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            ' The error is recorded twice, in SyncErrorLog for the process log and in the memo if
            ' one is attached, as for example ERROR: Timeout expired |
            ' ALROVIK_STOCK_BALANCE_INTEGRATION.
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ErrorLog(ex.Message, AcALROVIKTaskMID.ToString))
            DoAddLog(ErrorLog(ex.Message, AcALROVIKTaskMID.ToString))
        Finally
            mySQLConn.Close()
        End Try
        Return LastSyncDate
    End Function
    ''' <summary>
    ''' Writes one task-log row with the record counts for one file. ProcessEndTime is the time of
    ''' this call while the start comes from SyncStartDate, so several calls in one run share a
    ''' start but differ in end. The user is the fixed text PROCESS MANAGER, not SyncBy, and a
    ''' failure sets Failed, which reaches the process log when this runs before DoProcess_AfterRun.
    ''' </summary>
    Public Sub AddToTaskLog(paramFileName As String, paramRecordPresented As Integer, paramRecordProcessed As Integer, paramRecordRejected As Integer, paramRecordLog As String, paramProcessedFileContent As String)
        Dim mySQLConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            mySQLConn.Open()
            Dim cmd As New SqlClient.SqlCommand
            cmd = New SqlClient.SqlCommand("pfAcALROVIKProjectTaskLogMAddNewUpdateExists", mySQLConn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 600
            With cmd.Parameters
                .AddWithValue("AcALROVIKProjectMID", AcALROVIKProjectMID)
                .AddWithValue("AcALROVIKTaskMID", AcALROVIKTaskMID.ToString())
                .AddWithValue("AcCompanyID", AcCompanyID)
                .AddWithValue("ProcessDate", SyncStartDate)
                .AddWithValue("ProcessStartTime", SyncStartDate)
                .AddWithValue("ProcessEndTime", Now())
                .AddWithValue("ProcessedFileName", paramFileName)
                .AddWithValue("RecordPresented", paramRecordPresented)
                .AddWithValue("RecordProcessed", paramRecordProcessed)
                .AddWithValue("RecordRejected", paramRecordRejected)
                .AddWithValue("RecordLog", paramRecordLog)
                .AddWithValue("ProcessedFileContent", paramProcessedFileContent)
                .AddWithValue("AcUserID", "PROCESS MANAGER")
            End With
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)
        Finally
            mySQLConn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Only the second argument is trimmed and it must not be Nothing: ErrorLog("Timeout", " ROW 5
    ''' ") gives ERROR: Timeout | ROW 5.
    ''' </summary>
    Public Function ErrorLog(paramErrorLog As String, paramRecordLog As String) As String
        Dim ErrText As String = String.Empty
        Return String.Format("ERROR: {0} | {1}", paramErrorLog, paramRecordLog.Trim)
    End Function
    Protected Sub DoAddLog(paramLog As String)
        If mmProcessLog IsNot Nothing Then
            ' A CRLF follows each entry so successive messages stay on separate lines.
            mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbCrLf))
        End If
    End Sub

End Class

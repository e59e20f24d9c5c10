' Base for sync tasks that import data into the accounting database. RunProcess drives a fixed
' sequence: DoProcess_BeforeRun stamps the start time and resets the status, DoSyncData does the
' work (it is empty here and meant to be overridden), and DoProcess_AfterRun stamps the end time
' and writes one run-log row through a stored procedure. SyncStatus, SyncErrorLog and
' SyncStartDate are shared state: the run sets them, and the database helpers read them or, on
' failure, set SyncStatus to Failed and append the exception message. The UI controls are
' optional, and progress and log output is skipped when they are Nothing. Imported files are moved
' into Processed or Error subfolders under ImportPath.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports SmartAccLibrary
Public Class SmartXilnexTaskBase

    ''' <summary>
    ''' MoveFile uses this to pick its target folder: Err goes to "Error" and Processed goes to
    ''' "Processed".
    ''' </summary>
    Public Enum TaskStatus
        Processed
        Err
    End Enum

    Public Enum SyncTriggerMethodEnum
        Auto
        Manual
    End Enum

    Public Enum SyncStatusEnum
        Success
        Failed
    End Enum

    ''' <summary>
    ''' Every database call here passes the member name through ToString, for example
    ''' "XILNEX_IMPORT_OUTLET" rather than 1, so renaming a member changes the key stored in the
    ''' task tables.
    ''' </summary>
    Public Enum SmartXilnexTaskEnum
        XILNEX_IMPORT_OUTLET = 1
        XILNEX_IMPORT_STOCK_BRAND = 2
        XILNEX_IMPORT_STOCK_CATEGORY = 3
        XILNEX_IMPORT_STOCK_DIVISION = 4
        XILNEX_IMPORT_STOCK_TYPE = 5
        XILNEX_IMPORT_STOCK_MASTER_FULL = 6
        XILNEX_IMPORT_STOCK_MASTER_DELTA_FROM = 7
        XILNEX_IMPORT_STOCK_BARCODE_FULL = 8
        XILNEX_IMPORT_STOCK_BARCODE_DELTA_FROM = 9
        XILNEX_IMPORT_STOCK_LOCATION_PRICE_FULL = 10
        XILNEX_IMPORT_STOCK_LOCATION_PRICE_DELTA_FROM = 11
        XILNEX_APPLY_STOCK_INFO = 12
        XILNEX_IMPORT_CUSTOMER_FULL = 13

    End Enum

    ''' <summary>
    ''' Each database helper opens its own SqlConnection from DBConnectionString, so this must be
    ''' set before any of them is called.
    ''' </summary>
    Public Property myDBConnection As AcDBConnection

    Public Property AcXilnexProjectMID As String

    Public Property AcCompanyID As String

    Public Property AcXilnexTaskMID As SmartXilnexTaskEnum

    Public Property SyncTriggerMethod As SyncTriggerMethodEnum

    Public Property SyncStatus As SyncStatusEnum

    ''' <summary>
    ''' RunProcess creates this for each run, and the helpers check it for Nothing before appending,
    ''' so errors raised outside a run are not kept.
    ''' </summary>
    Public Property SyncErrorLog As Text.StringBuilder

    Public Property SyncBy As String

    ''' <summary>
    ''' This is set in DoProcess_BeforeRun and reused as LastSyncDate and SyncStartTime in the run
    ''' log and as ProcessDate and ProcessStartTime in every AddToTaskLog row.
    ''' </summary>
    Protected Property SyncStartDate As Date

    Protected Property SyncEndDate As Date

    Public Property pbarMaster As ProgressBarControl

    Public Property lblProgress As LabelControl

    Public Property mmProcessLog As MemoEdit

    Public Property ImportPath As String

    ''' <summary>
    ''' AddToTaskLog reads AcXilnexStoreID from this, so it must be set before that call.
    ''' </summary>
    Public Property MySmartXilnexStore As SmartXilnexStore


    ''' <summary>
    ''' The order matters: the error log must exist before any step appends to it, and AfterRun must
    ''' come last so that the run log records the final status and every message from DoSyncData.
    ''' </summary>
    Public Overridable Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        SyncErrorLog = New Text.StringBuilder
        SyncTriggerMethod = paramSyncTriggerMethod
        Call DoProcess_BeforeRun()
        Call DoSyncData()
        Call DoProcess_AfterRun()
    End Sub

    Protected Overridable Sub DoProcess_BeforeRun()
        SyncStartDate = Now
        ' The status is reset on every run, so Failed reflects only errors raised during this run.
        SyncStatus = SyncStatusEnum.Success
        Call SetProgressText("Process start...")
    End Sub

    ''' <summary>
    ''' This is the override point for the actual work; a run of the base class alone writes a
    ''' Success log row with an empty SyncLog.
    ''' </summary>
    Protected Overridable Sub DoSyncData()

    End Sub

    Protected Overridable Sub DoProcess_AfterRun()
        ' The end time is stamped before the log write, so SyncEndTime includes the time spent in
        ' DoSyncData.
        SyncEndDate = Now
        Call DoUpdateProcessLog()
        Call SetProgressText("Process completed.")
    End Sub

    Protected Sub SetProgressText(paramText As String)
        If Not lblProgress Is Nothing Then
            lblProgress.Text = paramText
            ' DoEvents lets the label repaint during a long synchronous run, but it also lets
            ' other queued UI events run in the middle of the process.
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' The start time, not the end time, is written as LastSyncDate, so the next call to
    ''' GetLastSyncDateByType returns when this run began.
    ''' </summary>
    Protected Sub DoUpdateProcessLog()
        Dim myDBConn As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            myDBConn.Open()
            Dim myDBCmd As New SqlCommand("pfSetAcXilnexProjectTaskAsProcessLog", myDBConn)

            myDBCmd.CommandType = CommandType.StoredProcedure
            ' 10 * 60 gives a 600-second command timeout.
            myDBCmd.CommandTimeout = 10 * 60

            With myDBCmd.Parameters
                .AddWithValue("AcXilnexProjectMID", AcXilnexProjectMID)
                .AddWithValue("AcXilnexTaskMID", AcXilnexTaskMID.ToString)
                .AddWithValue("LastSyncDate", SyncStartDate)
                .AddWithValue("SyncStartTime", SyncStartDate)
                .AddWithValue("SyncEndTime", SyncEndDate)
                .AddWithValue("SyncStatus", SyncStatus.ToString)
                .AddWithValue("SyncTriggerMethod", SyncTriggerMethod.ToString)
                .AddWithValue("SyncBy", SyncBy)
                .AddWithValue("SyncLog", SyncErrorLog.ToString)
            End With

            myDBCmd.ExecuteNonQuery()
        Catch ex As Exception
            ' If the log write fails, no record of the run is written; SyncStatus becomes Failed
            ' and the error goes to SyncErrorLog for the caller.
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)
        Finally
            myDBConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns 3000-01-01 when there is no row or the query fails; a failure also sets SyncStatus
    ''' to Failed, so callers must tell this default apart from a real date.
    ''' </summary>
    Public Function GetLastSyncDateByType() As Date
        Dim paramLastSyncDate As Date = New Date(3000, 1, 1)

        Dim myDBConn As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            myDBConn.Open()

            Using myDBAdapter As New SqlDataAdapter("pfGetAcXilnexProjectTaskAsLastSyncDateByID", myDBConn)
                myDBAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

                With myDBAdapter.SelectCommand.Parameters
                    .AddWithValue("@AcXilnexProjectMID", AcXilnexProjectMID)
                    .AddWithValue("@AcXilnexTaskMID", AcXilnexTaskMID.ToString)
                End With

                Dim myTable As New DataTable
                myDBAdapter.Fill(myTable)

                If myTable.Rows.Count > 0 Then
                    ' A DBNull value makes Convert.ToDateTime throw InvalidCastException, which
                    ' the Catch handles, so the 3000-01-01 default is returned and the status
                    ' becomes Failed.
                    paramLastSyncDate = Convert.ToDateTime(myTable.Rows(0).Item("LastSyncDate"))
                End If

            End Using

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)

        Finally
            myDBConn.Close()

        End Try

        Return paramLastSyncDate

    End Function

    ''' <summary>
    ''' Unlike GetLastSyncDateByType, this swallows every exception without touching SyncStatus or
    ''' SyncErrorLog and returns the default string.
    ''' </summary>
    Public Function GetLastSyncTimestampByType() As String
        Dim paramLastSyncTimestamp As String = "0x0000000000000000"

        Dim myDBConn As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            myDBConn.Open()

            Using myDBAdapter As New SqlDataAdapter("pfGetAcXilnexProjectTaskAsLastSyncTimestampByID", myDBConn)
                myDBAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

                With myDBAdapter.SelectCommand.Parameters
                    .AddWithValue("@AcXilnexProjectMID", AcXilnexProjectMID)
                    .AddWithValue("@AcXilnexTaskMID", AcXilnexTaskMID.ToString)
                End With

                Dim myTable As New DataTable
                myDBAdapter.Fill(myTable)

                If myTable.Rows.Count > 0 Then
                    ' A DBNull column gives an empty string through ToString, not the default
                    ' string.
                    paramLastSyncTimestamp = myTable.Rows(0).Item("LastSyncTimestamp").ToString
                End If

            End Using

        Catch ex As Exception

        Finally
            myDBConn.Close()
        End Try

        Return paramLastSyncTimestamp

    End Function

    ''' <summary>
    ''' Returns True whenever the UPDATE runs without an exception, even when no row matches the
    ''' project and task, because the affected-row count is ignored.
    ''' </summary>
    Public Function SetLastSyncTimestampByType(paramLastSyncTimestamp As String) As Boolean

        Dim blnOK As Boolean = False

        Dim myDBConn As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            myDBConn.Open()

            Using myDBCmd As New SqlCommand(
                "UPDATE AcXilnexProjectTaskAs SET LastSyncTimestamp = @LastSyncTimestamp WHERE AcXilnexProjectMID = @AcXilnexProjectMID AND AcXilnexTaskMID = @AcXilnexTaskMID",
                myDBConn)

                With myDBCmd.Parameters
                    .AddWithValue("@AcXilnexProjectMID", AcXilnexProjectMID)
                    .AddWithValue("@AcXilnexTaskMID", AcXilnexTaskMID.ToString)
                    .AddWithValue("@LastSyncTimestamp", paramLastSyncTimestamp)
                End With

                myDBCmd.ExecuteNonQuery()

            End Using

            blnOK = True

        Catch ex As Exception
            blnOK = False

        Finally
            myDBConn.Close()

        End Try

        Return blnOK

    End Function

    Public Function CheckDirectoryExist(paramFilePath As String) As Boolean
        Dim isDirExisted As Boolean = False

        ' In VB, Nothing compares equal to String.Empty, so both an empty path and Nothing return
        ' False without touching the disk.
        If paramFilePath <> String.Empty Then
            Dim myDirInfo As New IO.DirectoryInfo(paramFilePath)
            isDirExisted = myDirInfo.Exists()
        End If

        Return isDirExisted
    End Function

    Public Sub MoveFile(paramOldFilePath As String, paramStatus As TaskStatus)
        Dim oldFolder As String = "Processed"
        If paramStatus = TaskStatus.Err Then
            oldFolder = "Error"
        End If

        ' ImportPath is concatenated directly, so it must end with a backslash. For example,
        ' ImportPath "C:\Imp\", status Err and file "a.csv" give "C:\Imp\Error\a.csv".
        Dim oldFile As String = ImportPath & oldFolder & "\"

        Dim isDirExisted As Boolean = False
        isDirExisted = New IO.DirectoryInfo(oldFile).Exists()

        If isDirExisted = False Then
            My.Computer.FileSystem.CreateDirectory(oldFile)
            ' The folder is checked again after creation, and the move runs only if the folder now
            ' exists.
            isDirExisted = New IO.DirectoryInfo(oldFile).Exists()

        End If


        If isDirExisted = True Then
            Dim strTargetFile As String = IO.Path.GetFileName(paramOldFilePath)

            oldFile = oldFile & strTargetFile
            ' Passing True overwrites a file of the same name already in the target folder.
            My.Computer.FileSystem.MoveFile(paramOldFilePath, oldFile, True)
        End If
    End Sub

    ''' <summary>
    ''' Writes or updates one log row per batch. The start time is the run start and the end time is
    ''' the moment of this call, so each row covers the span from the run's beginning to that batch.
    ''' </summary>
    Public Sub AddToTaskLog(paramProcessBatchID As String, paramProcessBatchSeq As Integer, paramRecordPresented As Integer, paramRecordProcessed As Integer, paramRecordRejected As Integer, paramRecordLog As String)
        Dim myDBConn As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            myDBConn.Open()

            Dim myDBCmd As New SqlCommand("pfAcXilnexProjectTaskLogMAddNewUpdateExists", myDBConn)
            myDBCmd.CommandType = CommandType.StoredProcedure
            myDBCmd.CommandTimeout = 10 * 60

            With myDBCmd.Parameters
                .AddWithValue("AcXilnexProjectMID", AcXilnexProjectMID)
                .AddWithValue("AcXilnexTaskMID", AcXilnexTaskMID.ToString)
                ' If MySmartXilnexStore is Nothing, this line throws, and the Catch marks the run
                ' Failed.
                .AddWithValue("AcXilnexStoreID", MySmartXilnexStore.AcXilnexStoreID)
                .AddWithValue("AcCompanyID", AcCompanyID)
                .AddWithValue("ProcessBatchID", paramProcessBatchID)
                .AddWithValue("ProcessBatchSeq", paramProcessBatchSeq)
                .AddWithValue("ProcessDate", SyncStartDate)
                .AddWithValue("ProcessStartTime", SyncStartDate)
                .AddWithValue("ProcessEndTime", Date.Now)
                .AddWithValue("RecordPresented", paramRecordPresented)
                .AddWithValue("RecordProcessed", paramRecordProcessed)
                .AddWithValue("RecordRejected", paramRecordRejected)
                .AddWithValue("RecordLog", paramRecordLog)
                .AddWithValue("AcUserID", "PROCESS MANAGER")
            End With

            myDBCmd.ExecuteNonQuery()
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)

        Finally
            myDBConn.Close()
        End Try
    End Sub

    Public Function ErrorLog(paramErrorLog As String, paramRecordLog As String) As String
        Dim mystrErrorLog = String.Empty
        ' For example, ("Bad qty", " R1 ") gives "ERROR: Bad qty | R1". paramRecordLog must not be
        ' Nothing, because Trim is called on it outside any Try.
        Return String.Format("ERROR: {0} | {1}", paramErrorLog, paramRecordLog.Trim)
    End Function

    Protected Sub DoAddLog(paramLog As String)
        If Not mmProcessLog Is Nothing Then
            ' Text is appended through MaskBox and each entry ends with CRLF, so entries stay one
            ' per line.
            mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbCrLf))
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing on any error, and otherwise a table of active location IDs for AcCompanyID
    ''' sorted by ID, which may be empty; callers must check for Nothing before reading Rows.
    ''' </summary>
    Public Function GetLocationList() As DataTable
        Dim myTable As DataTable = Nothing

        Dim myDBConn As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            myDBConn.Open()

            Using myDBAdapter As New SqlDataAdapter(
                "SELECT AcLocationID FROM AcLocation WHERE IsActive = 'Y' AND AcCompanyID = @AcCompanyID ORDER BY AcLocationID",
                myDBConn)

                myDBAdapter.SelectCommand.CommandType = CommandType.Text

                With myDBAdapter.SelectCommand.Parameters
                    .AddWithValue("@AcCompanyID", AcCompanyID)
                End With

                Dim myResult As New DataTable
                myDBAdapter.Fill(myResult)

                myTable = myResult

            End Using

        Catch ex As Exception

        Finally
            myDBConn.Close()
        End Try

        Return myTable

    End Function

    ''' <summary>
    ''' Default message text for an import that finds nothing; it is settable, so a task can replace
    ''' it.
    ''' </summary>
    Public Property Err_Msg_Import As String = "No records found to be imported"

End Class

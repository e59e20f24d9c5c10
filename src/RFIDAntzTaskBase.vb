' Runs one sync task and records its outcome in the database. RunProcess creates a new error log
' and then calls three hooks in fixed order: the start hook stamps the start time and sets status
' to Success, DoSyncData does the task's work (empty here and overridden by each task), and the
' end hook stamps the end time and writes the process log. The helper methods write per-file logs,
' per-serial and per-order sync results, and look up stock, cost and locations. SyncStatus and
' SyncErrorLog are shared: any helper that fails sets Failed and appends its message. TaskManager
' and myDBConnection are read without null checks, so both must be set before any call.
Imports DevExpress.XtraEditors
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO.Directory
Imports System.IO.File
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Shared base for the RFID sync tasks; each task sets AcRFIDAntzTaskMID and overrides DoSyncData.
''' </summary>
Public Class RFIDAntzTaskBase

    ''' <summary>
    ''' Each database helper opens its own SqlConnection from this connection string and closes it
    ''' in Finally.
    ''' </summary>
    Public Property myDBConnection As AcDBConnection

#Region "Class Property"

    ''' <summary>
    ''' Sent to the stored procedures as the enum name, for example "RFID_Antz_POST_MARK_SOLD", not
    ''' the number 1.
    ''' </summary>
    Public Property AcRFIDAntzTaskMID As RFIDAntzTaskEnum
    Public Property SyncTriggerMethod As SyncTriggerMethodEnum
    Public Property SyncStatus As SyncStatusEnum
    ''' <summary>
    ''' RunProcess replaces this with a new StringBuilder, so it is Nothing before the first run.
    ''' GetLastSyncDateByType and AddToTaskLog check for Nothing, but the other writers append to it
    ''' directly.
    ''' </summary>
    Public Property SyncErrorLog As StringBuilder
    ''' <summary>
    ''' Passed unchanged to the process log as the person or process that ran the sync.
    ''' </summary>
    Public Property SyncBy As String

    ''' <summary>
    ''' Set by DoProcess_BeforeRun and reused as LastSyncDate, as SyncStartTime, and as each file's
    ''' ProcessDate and ProcessStartTime.
    ''' </summary>
    Protected Property SyncStartDate As Date
    Protected Property SyncEndDate As Date

    ''' <summary>
    ''' Optional UI controls; SetProgressText does nothing when the label is Nothing, so tasks can
    ''' run without a form.
    ''' </summary>
    Public Property pbarMaster As ProgressBarControl
    Public Property lblProgress As LabelControl
    ''' <summary>
    ''' Supplies the project ID, the company ID and the API settings that the helpers and properties
    ''' read.
    ''' </summary>
    Public Property TaskManager As RFIDAntzTaskManager

    ''' <summary>
    ''' The service address, key and default warehouse of the project, as the task manager read
    ''' them.
    ''' </summary>
    Protected ReadOnly Property RFIDAntzAPIURL As String
        Get
            Return TaskManager.RFIDAntzAPIURL
        End Get
    End Property

    Protected ReadOnly Property RFIDAntzAPIKey As String
        Get
            Return TaskManager.RFIDAntzAPIKey
        End Get
    End Property

    Protected ReadOnly Property RFIDAntz_DefaultWarehouse_ID As String
        Get
            Return TaskManager.RFIDAntz_DefaultWarehouse_ID
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Template method: the error log is reset and the trigger stored before the hooks run, so
    ''' messages from an earlier run never reach this run's log.
    ''' </summary>
    Public Overridable Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        SyncErrorLog = New StringBuilder()
        SyncTriggerMethod = paramSyncTriggerMethod

        DoProcess_BeforeRun()
        DoSyncData()
        DoProcess_AfterRun()
    End Sub

    ''' <summary>
    ''' Status starts as Success; only the Catch blocks of the helpers change it to Failed during
    ''' the run.
    ''' </summary>
    Protected Overridable Sub DoProcess_BeforeRun()
        SyncStartDate = Now()
        SyncStatus = SyncStatusEnum.Success
    End Sub

    ''' <summary>
    ''' Empty here; each task overrides it to do the actual sync and calls the log and lookup
    ''' helpers below.
    ''' </summary>
    Protected Overridable Sub DoSyncData()

    End Sub

    ''' <summary>
    ''' The end time is stamped before the log write, so the stored SyncEndTime covers all of
    ''' DoSyncData.
    ''' </summary>
    Protected Overridable Sub DoProcess_AfterRun()
        SyncEndDate = Now()

        DoUpdateProcessLog()
    End Sub

    Protected Sub SetProgressText(paramText As String)
        If lblProgress IsNot Nothing Then
            lblProgress.Text = paramText
            ' DoEvents processes pending window messages, so the label repaints during a long sync
            ' running on the UI thread.
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' An error sets SyncStatus to Failed in memory, after the write was tried, so that Failed
    ''' status is never stored; the error is added to SyncErrorLog for the caller.
    ''' </summary>
    Protected Sub DoUpdateProcessLog()
        Dim cUpdateConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try

            cUpdateConn.Open()

            ' CommandTimeout is in seconds, so the call waits up to ten minutes.
            Dim cUpdateCmd As New SqlCommand("pfSetAcRFIDAntzProjectTaskAsProcessLog", cUpdateConn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
            With cUpdateCmd.Parameters
                .AddWithValue("AcRFIDAntzProjectMID", TaskManager.AcRFIDAntzProjectMID)
                .AddWithValue("AcRFIDAntzTaskMID", AcRFIDAntzTaskMID.ToString)

                ' LastSyncDate stores the run's start time, not its end, so work that changes
                ' during the run falls after the stored mark.
                .AddWithValue("LastSyncDate", SyncStartDate)
                .AddWithValue("SyncStartTime", SyncStartDate)
                .AddWithValue("SyncEndTime", SyncEndDate)

                ' Stored as "Success" or "Failed". A failure in any helper during DoSyncData is
                ' written here as "Failed".
                .AddWithValue("SyncStatus", SyncStatus.ToString)
                .AddWithValue("SyncTriggerMethod", SyncTriggerMethod.ToString)
                .AddWithValue("SyncBy", SyncBy)
                ' Holds every message collected during this run, or an empty string if nothing
                ' failed.
                .AddWithValue("SyncLog", SyncErrorLog.ToString)

            End With

            cUpdateCmd.ExecuteNonQuery()

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Closing in Finally returns the connection even when Open or ExecuteNonQuery threw.
            cUpdateConn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns SyncEndTime from the first row of the procedure's result. If there are no rows, or
    ''' the query fails, it returns 1 January 3000. A DBNull SyncEndTime makes CDate throw, so the
    ''' run is marked Failed and the same default is returned.
    ''' </summary>
    Public Function GetLastSyncDateByType() As Date
        Dim bfLastSyncDate As Date = New Date(3000, 1, 1)

        Dim cUpdateConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            cUpdateConn.Open()

            Using adapter As New SqlDataAdapter("pfGetAcRFIDAntzProjectTaskAsLastSyncEndTimeByID", cUpdateConn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure

                With adapter.SelectCommand.Parameters
                    .AddWithValue("@AcRFIDAntzProjectMID", TaskManager.AcRFIDAntzProjectMID)
                    .AddWithValue("@AcRFIDAntzTaskMID", AcRFIDAntzTaskMID.ToString)
                End With

                Dim dataAtSeLog = New DataTable
                adapter.Fill(dataAtSeLog)

                If dataAtSeLog.Rows.Count > 0 Then
                    bfLastSyncDate = CDate(dataAtSeLog.Rows(0).Item("SyncEndTime"))
                End If

            End Using
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)
        Finally
            cUpdateConn.Close()
        End Try

        Return bfLastSyncDate

    End Function

    ''' <summary>
    ''' Writes one log row per processed file. The counts are passed as strings. ProcessStartTime is
    ''' the run's start, so every file in one run shares it, while ProcessEndTime is the moment of
    ''' this call. An error marks the run Failed and goes to SyncErrorLog.
    ''' </summary>
    Public Sub AddToTaskLog(paramFileName As String, paramRecordPresented As String, paramRecordProcessed As String, paramRecordRejected As String, paramRecordLog As String, paramProcessedFileContent As String)
        ' Each call opens its own connection, so a task that processes many files makes one round
        ' trip per file.
        Dim cUpdateConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            cUpdateConn.Open()

            Dim cUpdateCmd As New SqlCommand("pfAcRFIDAntzProjectTaskLogMAddNewUpdateExists", cUpdateConn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
            With cUpdateCmd.Parameters
                .AddWithValue("AcRFIDAntzProjectMID", TaskManager.AcRFIDAntzProjectMID)
                .AddWithValue("AcRFIDAntzTaskMID", AcRFIDAntzTaskMID.ToString)
                .AddWithValue("AcCompanyID", TaskManager.AcCompanyID)

                .AddWithValue("ProcessDate", SyncStartDate)
                .AddWithValue("ProcessStartTime", SyncStartDate)
                ' This end time is taken when the row is written. A file logged 30 seconds into a
                ' run has ProcessStartTime = run start and ProcessEndTime = start + 30 s.
                .AddWithValue("ProcessEndTime", Date.Now)

                .AddWithValue("ProcessedFileName", paramFileName)

                .AddWithValue("RecordPresented", paramRecordPresented)
                .AddWithValue("RecordProcessed", paramRecordProcessed)
                .AddWithValue("RecordRejected", paramRecordRejected)
                .AddWithValue("RecordLog", paramRecordLog)

                .AddWithValue("ProcessedFileContent", paramProcessedFileContent)

                ' Every row is written under this fixed user ID, whoever ran the sync.
                .AddWithValue("AcUserID", "PROCESS MANAGER")
            End With

            cUpdateCmd.ExecuteNonQuery()

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)
        Finally
            cUpdateConn.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Records the sync result of one serial number against its document. A failure marks the run
    ''' Failed and is added to SyncErrorLog.
    ''' </summary>
    Public Sub UpdateAcRFIDAntzSerialSalesM(paramRFIDSerialNumber As String, paramDocumentNo As String,
                                          paramSyncStatus As String, paramResponseMessage As String, paramRequestMessageJson As String,
                                          LastSyncDate As DateTime, SyncStartTime As DateTime, SyncEndTime As DateTime)

        ' The three times come from the caller, not from SyncStartDate, so each serial can carry
        ' its own request timing.
        Dim cUpdateConn As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            cUpdateConn.Open()

            Dim cUpdateCmd As New SqlCommand("pfUpdateAcRFIDAntzSerialSalesM", cUpdateConn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}

            With cUpdateCmd.Parameters
                .AddWithValue("@RFIDSerialNumber", paramRFIDSerialNumber)
                .AddWithValue("@DocumentNo", paramDocumentNo)
                .AddWithValue("@SyncStatus", paramSyncStatus)
                .AddWithValue("@ResponseMessage", paramResponseMessage)
                .AddWithValue("@RequestMessageJson", paramRequestMessageJson)
                .AddWithValue("@LastSyncDate", LastSyncDate)
                .AddWithValue("@SyncStartTime", SyncStartTime)
                .AddWithValue("@SyncEndTime", SyncEndTime)
            End With
            cUpdateCmd.ExecuteNonQuery()

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            cUpdateConn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Records the sync result of one order document for the given Operation; the run is marked
    ''' Failed and the message logged if the write fails.
    ''' </summary>
    Public Sub UpdateAcRFIDAntzSalesOrderM(paramDocumentNo As String, Operation As String,
                                          paramSyncStatus As String, paramResponseMessage As String, paramRequestMessageJson As String,
                                          LastSyncDate As DateTime, SyncStartTime As DateTime, SyncEndTime As DateTime, Optional DocumentEditDate As DateTime = Nothing)

        ' Nothing for a Date is DateTime.MinValue, so an omitted argument and an explicit 1
        ' January 0001 both become the current time.
        If DocumentEditDate = Nothing Then
            DocumentEditDate = Now()
        End If

        Dim cUpdateConn As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            cUpdateConn.Open()

            Dim cUpdateCmd As New SqlCommand("pfUpdateAcRFIDAntzSalesOrderM", cUpdateConn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}

            With cUpdateCmd.Parameters
                .AddWithValue("@DocumentNo", paramDocumentNo)
                .AddWithValue("@Operation", Operation)
                .AddWithValue("@SyncStatus", paramSyncStatus)
                .AddWithValue("@ResponseMessage", paramResponseMessage)
                .AddWithValue("@RequestMessageJson", paramRequestMessageJson)
                .AddWithValue("@LastSyncDate", LastSyncDate)
                .AddWithValue("@SyncStartTime", SyncStartTime)
                .AddWithValue("@SyncEndTime", SyncEndTime)
                .AddWithValue("@DocumentEditDate", DocumentEditDate)
            End With
            cUpdateCmd.ExecuteNonQuery()

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            cUpdateConn.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Request body for the order APIs; Newtonsoft writes the property names as they stand, so
    ''' refno and warehouseCode appear in the JSON in that spelling.
    ''' </summary>
    Public Class OrderRequest
        Public Property refno As String
        Public Property warehouseCode As String
        Public Property remark As String

        ''' <summary>
        ''' One Detail per order line; a list left as Nothing is written to the JSON as null,
        ''' because only the Detail fields ignore nulls.
        ''' </summary>
        Public Property details As List(Of Detail)

    End Class

    Public Class Detail
        Public Property sku As String
        Public Property uom As String
        ''' <summary>
        ''' Whole units only; a fractional quantity must be rounded or rejected before it is put
        ''' here.
        ''' </summary>
        Public Property qty As Integer
        ''' <summary>
        ''' Sent for distribution orders only. Left unset, they are not written to the JSON, so the
        ''' e-commerce order requests keep their three fields.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public Property LineNo As Integer?
        ''' <summary>
        ''' Like LineNo, a Barcode left as Nothing is left out of the JSON.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public Property Barcode As String
    End Class

    ''' <summary>
    ''' Shape of the API reply: one item per identifier, with a success flag and a message.
    ''' </summary>
    Public Class ApiResponse
        Public Property responseDetail As List(Of ResponseDetailItem)
    End Class

    Public Class ResponseDetailItem
        Public Property identifier As String
        Public Property success As Boolean
        Public Property message As String
    End Class

    ''' <summary>
    ''' Splits on semicolons and shows each part in a modal message box before returning the parts.
    ''' "a;b" shows two boxes and returns {"a","b"}; an empty string shows one empty box and returns
    ''' one empty element.
    ''' </summary>
    Public Function StringSplit(paramString As String) As String()
        Dim array1() As String

        array1 = paramString.Split(";"c)

        For index As Integer = 0 To array1.Length - 1
            MsgBox(array1(index))
        Next

        Return array1

    End Function

    Public Enum TaskStatus
        Processed
        Err
    End Enum

#Region "GetData"

    ''' <summary>
    ''' True when any AcStockCompany row matches stock, UOM and company. Errors are swallowed
    ''' without touching SyncStatus, so a failed query reads as "not found".
    ''' </summary>
    Public Function IsStockExist(paramStockID As String, paramStockUOMID As String) As Boolean
        Dim bIsStockExist As Boolean = False

        Dim cUpdateConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            cUpdateConn.Open()

            Using adapter As New SqlDataAdapter("SELECT 1 AS Result FROM AcStockCompany WHERE AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID AND AcCompanyID = @AcCompanyID", cUpdateConn)
                adapter.SelectCommand.CommandType = CommandType.Text

                With adapter.SelectCommand.Parameters
                    .AddWithValue("@AcStockID", paramStockID)
                    .AddWithValue("@AcStockUOMID", paramStockUOMID)
                    .AddWithValue("@AcCompanyID", TaskManager.AcCompanyID)
                End With

                Dim dataAtSeLog = New DataTable
                adapter.Fill(dataAtSeLog)

                If dataAtSeLog.Rows.Count > 0 Then
                    bIsStockExist = True
                End If

            End Using
        Catch ex As Exception
        Finally
            cUpdateConn.Close()
        End Try

        Return bIsStockExist

    End Function

    ''' <summary>
    ''' Checks AcRFIDAntzLocation, while IsLocationExist checks AcLocation with the same parameters;
    ''' one ID can exist in one table and not the other.
    ''' </summary>
    Public Function IsWarehouseExist(paramLocationID As String) As Boolean
        Dim isLocationExist As Boolean = False

        Dim cUpdateConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            cUpdateConn.Open()

            Using adapter As New SqlDataAdapter("SELECT 1 AS Result FROM AcRFIDAntzLocation WHERE AcLocationID = @AcLocationID AND AcCompanyID = @AcCompanyID", cUpdateConn)
                adapter.SelectCommand.CommandType = CommandType.Text

                With adapter.SelectCommand.Parameters
                    .AddWithValue("@AcLocationID", paramLocationID)
                    .AddWithValue("@AcCompanyID", TaskManager.AcCompanyID)
                End With

                Dim dataAtSeLog = New DataTable
                adapter.Fill(dataAtSeLog)

                If dataAtSeLog.Rows.Count > 0 Then
                    isLocationExist = True
                End If

            End Using
        Catch ex As Exception
        Finally
            cUpdateConn.Close()
        End Try

        Return isLocationExist

    End Function


    ''' <summary>
    ''' Same pattern as IsStockExist: any error returns False without logging.
    ''' </summary>
    Public Function IsLocationExist(paramLocationID As String) As Boolean
        Dim bIsLocationExist As Boolean = False

        Dim cUpdateConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            cUpdateConn.Open()

            Using adapter As New SqlDataAdapter("SELECT 1 AS Result FROM AcLocation WHERE AcLocationID = @AcLocationID AND AcCompanyID = @AcCompanyID", cUpdateConn)
                adapter.SelectCommand.CommandType = CommandType.Text

                With adapter.SelectCommand.Parameters
                    .AddWithValue("@AcLocationID", paramLocationID)
                    .AddWithValue("@AcCompanyID", TaskManager.AcCompanyID)
                End With

                Dim dataAtSeLog = New DataTable
                adapter.Fill(dataAtSeLog)

                If dataAtSeLog.Rows.Count > 0 Then
                    bIsLocationExist = True
                End If

            End Using
        Catch ex As Exception
        Finally
            cUpdateConn.Close()
        End Try

        Return bIsLocationExist

    End Function

    ''' <summary>
    ''' Returns StockCost from the first matching row, or 0 when there is no row. A DBNull cost
    ''' makes CDec throw, and that error is swallowed, so it also returns 0.
    ''' </summary>
    Public Function GetStockCost(paramStockID As String, paramStockUOMID As String) As Decimal
        Dim dblStockCost As Decimal = 0

        Dim cUpdateConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            cUpdateConn.Open()

            Using adapter As New SqlDataAdapter("SELECT StockCost FROM AcStockCompany WHERE AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID AND AcCompanyID = @AcCompanyID", cUpdateConn)
                adapter.SelectCommand.CommandType = CommandType.Text

                With adapter.SelectCommand.Parameters
                    .AddWithValue("@AcStockID", paramStockID)
                    .AddWithValue("@AcStockUOMID", paramStockUOMID)
                    .AddWithValue("@AcCompanyID", TaskManager.AcCompanyID)
                End With

                Dim dataAtSeLog = New DataTable
                adapter.Fill(dataAtSeLog)

                If dataAtSeLog.Rows.Count > 0 Then
                    dblStockCost = CDec(dataAtSeLog.Rows(0).Item("StockCost"))
                End If

            End Using
        Catch ex As Exception
        Finally
            cUpdateConn.Close()
        End Try

        Return dblStockCost

    End Function


#End Region

    ''' <summary>
    ''' The numbers are not sent; the helpers store the names through ToString, so renaming a member
    ''' changes the stored task ID.
    ''' </summary>
    Public Enum RFIDAntzTaskEnum
        RFID_Antz_POST_MARK_SOLD = 1
        RFID_Antz_POST_SALES_RETURN = 2
        RFID_Antz_POST_ECOM_ORDER = 3
        RFID_Antz_POST_DIST_ORDER = 4

    End Enum

    ''' <summary>
    ''' Stored by name, "Auto" or "Manual", in the process log.
    ''' </summary>
    Public Enum SyncTriggerMethodEnum
        Auto
        Manual
    End Enum

    ''' <summary>
    ''' Success is member 0, the default, so a new instance reports Success until
    ''' DoProcess_BeforeRun or a failure sets it.
    ''' </summary>
    Public Enum SyncStatusEnum
        Success
        Failed
    End Enum


End Class

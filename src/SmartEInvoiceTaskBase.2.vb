' Provides the shared run cycle and database helpers for e-invoice tasks, where a derived class
' supplies the actual work by overriding DoSyncData. RunProcess resets SyncErrorLog, then calls
' DoProcess_BeforeRun, DoSyncData and DoProcess_AfterRun in that order, and the last of these
' stamps the end time and writes one summary row through a stored procedure. The project, store,
' company and task identifiers set on the instance travel with the log writes, and SyncErrorLog
' collects messages from database helpers whose failures are caught instead of thrown. Optional
' DevExpress controls receive progress text and log lines only when they have been assigned.
Imports System.IO
Imports System.Data.SqlClient
Imports FlexCel.Core
Imports SmartEInvoiceRestClient

''' <summary>
''' Callers set the connection, identifiers, SyncBy and any UI controls before calling RunProcess,
''' because the helpers read them directly from the instance.
''' </summary>
Public Class SmartEInvoiceTaskBase

#Region "Properties"

    ''' <summary>
    ''' Timeout in seconds, one hour. Only DoGetActiveIntegrateProject uses it; the other commands
    ''' here set 600 seconds directly.
    ''' </summary>
    Private Const COMMAND_TIME_OUT As Integer = 3600

    ''' <summary>
    ''' Supplies the connection string for every query in this class. Each method reads
    ''' DBConnectionString before entering its Try, so if this is Nothing the resulting exception
    ''' reaches the caller instead of being logged.
    ''' </summary>
    Private _myDBConnection As AcDBConnection
    Public Property myDBConnection() As AcDBConnection
        Get
            Return Me._myDBConnection
        End Get
        Set(value As AcDBConnection)
            Me._myDBConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Project key sent with the summary row, the last-sync lookup and each task log row.
    ''' </summary>
    Private _AcEInvoiceProjectMID As String
    Public Property AcEInvoiceProjectMID() As String
        Get
            Return Me._AcEInvoiceProjectMID
        End Get
        Set(value As String)
            Me._AcEInvoiceProjectMID = value
        End Set
    End Property

    ''' <summary>
    ''' Store key; among the shown methods only AddToTaskLog sends it.
    ''' </summary>
    Private _AcEInvoiceStoreID As String
    Public Property AcEInvoiceStoreID() As String
        Get
            Return Me._AcEInvoiceStoreID
        End Get
        Set(value As String)
            Me._AcEInvoiceStoreID = value
        End Set
    End Property

    ''' <summary>
    ''' Company key, sent by AddToTaskLog and used as the filter in GetLocationList.
    ''' </summary>
    Private _AcCompanyID As String
    Public Property AcCompanyID() As String
        Get
            Return Me._AcCompanyID
        End Get
        Set(value As String)
            Me._AcCompanyID = value
        End Set
    End Property

    ''' <summary>
    ''' NONE is 0, the default of a new field, so AcEInvoiceTaskMID reads NONE until it is assigned.
    ''' The database calls send the member name through ToString, for example
    ''' EINVOICE_DOCUMENTS_SUBMIT rather than 6, so renaming a member changes what is stored and
    ''' matched.
    ''' </summary>
    Public Enum SmartEInvoiceTaskEnum
        EINVOICE_TIN_VALIDATION_COMPANY = 1
        EINVOICE_TIN_VALIDATION_LOCATION = 2
        EINVOICE_TIN_VALIDATION_CUSTOMER = 3
        EINVOICE_TIN_VALIDATION_SUPPLIER = 4
        EINVOICE_TIN_VALIDATION_ALL = 5
        EINVOICE_DOCUMENTS_SUBMIT = 6
        EINVOICE_DOCUMENTS_GET_SUBMISSION = 7
        EINVOICE_DOCUMENTS_CANCEL = 8
        EINVOICE_EMAIL_CUSTOMER_INVOICE = 9
        EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE = 10
        EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE = 11
        EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE = 12
        EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT = 13
        EINVOICE_EMAIL_CUSTOMER_RECEIPT = 14
        EINVOICE_EMAIL_CASH_SALES = 15
        NONE = 0
    End Enum
    Private _AcEInvoiceTaskMID As SmartEInvoiceTaskEnum
    Public Property AcEInvoiceTaskMID() As SmartEInvoiceTaskEnum
        Get
            Return Me._AcEInvoiceTaskMID
        End Get
        Set(value As SmartEInvoiceTaskEnum)
            Me._AcEInvoiceTaskMID = value
        End Set
    End Property

    Public Enum TaskStatus
        Processed
        Err
    End Enum

    ''' <summary>
    ''' Recorded by RunProcess and written by name, Auto or Manual, into the summary row.
    ''' </summary>
    Public Enum SyncTriggerMethodEnum
        Auto
        Manual
    End Enum
    Private _SyncTriggerMethod As SyncTriggerMethodEnum
    Public Property SyncTriggerMethod() As SyncTriggerMethodEnum
        Get
            Return Me._SyncTriggerMethod
        End Get
        Set(value As SyncTriggerMethodEnum)
            Me._SyncTriggerMethod = value
        End Set
    End Property

    ''' <summary>
    ''' Success is the first member and therefore the default; DoProcess_BeforeRun also sets it
    ''' explicitly at the start of each run.
    ''' </summary>
    Public Enum SyncStatusEnum
        Success
        Failed
    End Enum
    Private _SyncStatus As SyncStatusEnum
    Public Property SyncStatus() As SyncStatusEnum
        Get
            Return Me._SyncStatus
        End Get
        Set(value As SyncStatusEnum)
            Me._SyncStatus = value
        End Set
    End Property

    ''' <summary>
    ''' RunProcess creates a fresh builder each run. The catch blocks in the helpers append to it,
    ''' so it must already exist when those helpers are called outside RunProcess. Its text becomes
    ''' the SyncLog parameter in DoUpdateProcessLog.
    ''' </summary>
    Private _SyncErrorLog As System.Text.StringBuilder
    Public Property SyncErrorLog() As System.Text.StringBuilder
        Get
            Return Me._SyncErrorLog
        End Get
        Set(value As System.Text.StringBuilder)
            Me._SyncErrorLog = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as SyncBy in the summary row and as AcUserID to the TIN update procedures; AddToTaskLog
    ''' sends fixed text instead.
    ''' </summary>
    Private _SyncBy As String
    Public Property SyncBy() As String
        Get
            Return Me._SyncBy
        End Get
        Set(value As String)
            Me._SyncBy = value
        End Set
    End Property

    ''' <summary>
    ''' Set once per run in DoProcess_BeforeRun. AddToTaskLog derives ProcessDate and
    ''' ProcessStartTime from it, and DoUpdateProcessLog sends it as both LastSyncDate and
    ''' SyncStartTime.
    ''' </summary>
    Private _SyncStartDate As DateTime
    Protected Property SyncStartDate() As DateTime
        Get
            Return Me._SyncStartDate
        End Get
        Set(value As DateTime)
            Me._SyncStartDate = value
        End Set
    End Property

    ''' <summary>
    ''' Set in DoProcess_AfterRun just before the summary row is written. AddToTaskLog does not read
    ''' it and stamps its own end time.
    ''' </summary>
    Private _SyncEndDate As DateTime
    Protected Property SyncEndDate() As DateTime
        Get
            Return Me._SyncEndDate
        End Get
        Set(value As DateTime)
            Me._SyncEndDate = value
        End Set
    End Property

    Private _pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    Public Property pbarMaster() As DevExpress.XtraEditors.ProgressBarControl
        Get
            Return Me._pbarMaster
        End Get
        Set(value As DevExpress.XtraEditors.ProgressBarControl)
            Me._pbarMaster = value
        End Set
    End Property

    ''' <summary>
    ''' Optional; SetProgressText does nothing while this is Nothing.
    ''' </summary>
    Private _lblProgress As DevExpress.XtraEditors.LabelControl
    Public Property lblProgress() As DevExpress.XtraEditors.LabelControl
        Get
            Return Me._lblProgress
        End Get
        Set(value As DevExpress.XtraEditors.LabelControl)
            Me._lblProgress = value
        End Set
    End Property

    ''' <summary>
    ''' Optional; both DoAddLog methods skip writing while this is Nothing.
    ''' </summary>
    Private _mmProcessLog As DevExpress.XtraEditors.MemoEdit
    Public Property mmProcessLog() As DevExpress.XtraEditors.MemoEdit
        Get
            Return Me._mmProcessLog
        End Get
        Set(value As DevExpress.XtraEditors.MemoEdit)
            Me._mmProcessLog = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as a new instance, so it is never Nothing unless a caller assigns Nothing.
    ''' </summary>
    Private _MySmartEInvoice_API_Credentials As SmartEInvoice_API_Credentials = New SmartEInvoice_API_Credentials
    Public Property MySmartEInvoice_API_Credentials() As SmartEInvoice_API_Credentials
        Get
            Return Me._MySmartEInvoice_API_Credentials
        End Get
        Set(value As SmartEInvoice_API_Credentials)
            Me._MySmartEInvoice_API_Credentials = value
        End Set
    End Property

    ''' <summary>
    ''' Default message text, which callers can replace through the property.
    ''' </summary>
    Private _Err_Msg_Import As String = "No records found to be imported"
    Public Property Err_Msg_Import() As String
        Get
            Return Me._Err_Msg_Import
        End Get
        Set(value As String)
            Me._Err_Msg_Import = value
        End Set
    End Property

#End Region

#Region "Sub & Functions"

    ''' <summary>
    ''' Runs one task. The order matters: the error log is reset first so no text carries over from
    ''' an earlier run, the start time and Success status are set before DoSyncData does the work,
    ''' and the summary row is written last. An exception escaping DoSyncData skips
    ''' DoProcess_AfterRun, so no summary row is written for that run.
    ''' </summary>
    Public Overridable Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        Me.SyncErrorLog = New System.Text.StringBuilder
        Me.SyncTriggerMethod = paramSyncTriggerMethod

        Me.DoProcess_BeforeRun()
        Me.DoSyncData()
        Me.DoProcess_AfterRun()
    End Sub

    ''' <summary>
    ''' An override that skips this base version leaves SyncStartDate and SyncStatus at the previous
    ''' run's values, and both log writers would then send those values.
    ''' </summary>
    Protected Overridable Sub DoProcess_BeforeRun()
        Me.SyncStartDate = Now()
        Me.SyncStatus = SyncStatusEnum.Success

        SetProgressText("Process start...")
    End Sub

    ''' <summary>
    ''' Empty here, so a task that does not override it still writes a Success summary row with an
    ''' empty log, unless the write itself fails.
    ''' </summary>
    Protected Overridable Sub DoSyncData()
        'implement in child class
    End Sub

    ''' <summary>
    ''' The end time is taken before the write so SyncEndTime covers the whole run. The completion
    ''' text is shown even when the write fails, because DoUpdateProcessLog catches its own errors.
    ''' </summary>
    Protected Overridable Sub DoProcess_AfterRun()
        Me.SyncEndDate = Now()
        Me.DoUpdateProcessLog()

        SetProgressText("Process completed.")
    End Sub

    ''' <summary>
    ''' Sets the label text directly without checking InvokeRequired, so it must run on the thread
    ''' that owns the label. DoEvents then lets the repaint show while the run keeps that thread
    ''' busy.
    ''' </summary>
    Protected Sub SetProgressText(paramText As String)
        If lblProgress IsNot Nothing Then
            lblProgress.Text = paramText
            Application.DoEvents()
        End If
    End Sub


    ''' <summary>
    ''' Writes the run summary row with a 600-second timeout. SyncStatus is sent by name, Success or
    ''' Failed. For example, a run that starts at 09:00 and ends at 09:12 gives LastSyncDate 09:00,
    ''' SyncStartTime 09:00 and SyncEndTime 09:12.
    ''' </summary>
    Protected Sub DoUpdateProcessLog()
        ' Created outside the Try, so a missing myDBConnection raises to the caller instead of
        ' being recorded in SyncErrorLog.
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            cn.Open()
            Dim cm As New SqlClient.SqlCommand("pfSetAcEInvoiceProjectTaskAsProcessLog", cn)
            With cm
                .CommandType = CommandType.StoredProcedure
                .CommandTimeout = 600
                With .Parameters
                    .AddWithValue("AcEInvoiceProjectMID", Me.AcEInvoiceProjectMID)
                    .AddWithValue("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString)
                    .AddWithValue("LastSyncDate", Me.SyncStartDate)
                    .AddWithValue("SyncStartTime", Me.SyncStartDate)
                    .AddWithValue("SyncEndTime", Me.SyncEndDate)
                    .AddWithValue("SyncStatus", Me.SyncStatus.ToString)
                    .AddWithValue("SyncTriggerMethod", Me.SyncTriggerMethod.ToString)
                    .AddWithValue("SyncBy", Me.SyncBy)
                    .AddWithValue("SyncLog", Me.SyncErrorLog.ToString)
                End With
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
            ' This is set only after the write has failed, so the Failed status reaches no stored
            ' row. It and the message are visible to code reading SyncStatus and SyncErrorLog after
            ' RunProcess, and the message is also added to the process log box.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
            Me.DoAddLog(ex.Message.ToString)
        Finally
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Reads the stored LastSyncDate for the current project and task name, using only the first
    ''' row. When no row comes back, or any error occurs, the result stays at 1 January 3000 because
    ''' the catch is empty. A caller therefore cannot tell a missing row from a failure by the
    ''' returned value alone.
    ''' </summary>
    Public Function GetLastSyncDateByType() As DateTime
        Dim result As DateTime = #1/1/3000#
        Dim cn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            cn.Open()
            Using da As New SqlClient.SqlDataAdapter("pfGetAcEInvoiceProjectTaskAsLastSyncDateByID", cn)
                With da.SelectCommand
                    .CommandType = CommandType.StoredProcedure
                    With .Parameters
                        .AddWithValue("@AcEInvoiceProjectMID", Me.AcEInvoiceProjectMID)
                        .AddWithValue("@AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString)
                    End With
                End With

                Dim dtResult As New DataTable
                da.Fill(dtResult)

                If dtResult.Rows.Count > 0 Then
                    ' A DBNull in LastSyncDate makes Convert.ToDateTime throw; the empty catch
                    ' absorbs that, leaving the 3000 default.
                    result = Convert.ToDateTime(dtResult.Rows(0)("LastSyncDate"))
                End If
            End Using
        Catch ex As Exception

        Finally
            cn.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns False for an empty path without touching the file system. In Visual Basic a Nothing
    ''' string compares equal to String.Empty, so Nothing also gives False. Otherwise the result
    ''' reports whether the directory exists at the moment of the call.
    ''' </summary>
    Public Function CheckDirectoryExist(paramFilePath As String) As Boolean
        Dim result As Boolean = False

        If paramFilePath <> String.Empty Then
            result = New DirectoryInfo(paramFilePath).Exists
        End If

        Return result
    End Function

    ''' <summary>
    ''' Writes one request and response record for a batch step, tagged with the instance's project,
    ''' store, task name and company, with ProcessBatchID and ProcessBatchSeq identifying the step.
    ''' A failure here is appended to SyncErrorLog but leaves SyncStatus unchanged, so a run whose
    ''' detail logging fails can still be summarised as Success.
    ''' </summary>
    Public Sub AddToTaskLog(paramProcessBatchID As String, _
                          paramProcessBatchSeq As Integer, _
                          paramProcessIsSuccess As Boolean, _
                          paramProcessLog As String, _
                          paramRequestUrl As String, _
                          paramRequestMethod As String, _
                          paramRequestHeaders As String, _
                          paramRequestBody As String, _
                          paramResponseStatus As Integer, _
                          paramResponseHeaders As String, _
                          paramResponseBody As String, _
                          paramRequestTimestamp As DateTime, _
                          paramResponseTimestamp As DateTime, _
                          paramResponseTimeSpentMS As Long)

        Dim cn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            cn.Open()

            Dim sbSQL As New System.Text.StringBuilder

            ' The EXEC text passes arguments by position, so the placeholder order here must match
            ' the procedure's parameter order. The names added below only bind values to these
            ' placeholders.
            sbSQL.AppendLine("EXEC pfAcEInvoiceProjectTaskLogMAddNewUpdateExists @AcEInvoiceProjectMID, @AcEInvoiceStoreID, @AcEInvoiceTaskMID, @AcCompanyID, @ProcessBatchID, @ProcessBatchSeq, @ProcessDate, @ProcessStartTime, @ProcessEndTime, @ProcessIsSuccess, @ProcessLog, @RequestUrl, @RequestMethod, @RequestHeaders,@RequestBody, @ResponseStatus, @ResponseHeaders, @ResponseBody, @RequestTimestamp, @ResponseTimestamp, @ResponseTimeSpentMS, @AcUserID")

            With New SqlClient.SqlCommand(sbSQL.ToString, cn)
                .CommandType = CommandType.Text
                .CommandTimeout = 600
                With .Parameters
                    .AddWithValue("AcEInvoiceProjectMID", Me.AcEInvoiceProjectMID)
                    .AddWithValue("AcEInvoiceStoreID", Me.AcEInvoiceStoreID)
                    .AddWithValue("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString)
                    .AddWithValue("AcCompanyID", Me.AcCompanyID)
                    .AddWithValue("ProcessBatchID", paramProcessBatchID)
                    .AddWithValue("ProcessBatchSeq", paramProcessBatchSeq)
                    ' ProcessDate is the start day at midnight. A run started at 14:05 stores that
                    ' day at 00:00 here, while ProcessStartTime keeps 14:05.
                    .AddWithValue("ProcessDate", Convert.ToDateTime(Me.SyncStartDate.Date))
                    .AddWithValue("ProcessStartTime", Convert.ToDateTime(Me.SyncStartDate))
                    ' Taken at the moment of this call, not from SyncEndDate, so each logged step
                    ' gets its own end stamp.
                    .AddWithValue("ProcessEndTime", Convert.ToDateTime(Date.Now))
                    ' The boolean is stored as the single character Y or N.
                    If paramProcessIsSuccess Then
                        .AddWithValue("ProcessIsSuccess", "Y")
                    Else
                        .AddWithValue("ProcessIsSuccess", "N")
                    End If
                    .AddWithValue("ProcessLog", paramProcessLog)
                    .AddWithValue("RequestUrl", paramRequestUrl)
                    .AddWithValue("RequestMethod", paramRequestMethod)
                    .AddWithValue("RequestHeaders", paramRequestHeaders)
                    .AddWithValue("RequestBody", paramRequestBody)
                    .AddWithValue("ResponseStatus", paramResponseStatus)
                    .AddWithValue("ResponseHeaders", paramResponseHeaders)
                    .AddWithValue("ResponseBody", paramResponseBody)
                    .AddWithValue("RequestTimestamp", paramRequestTimestamp)
                    .AddWithValue("ResponseTimestamp", paramResponseTimestamp)
                    .AddWithValue("ResponseTimeSpentMS", paramResponseTimeSpentMS)
                    ' Fixed text, whatever SyncBy holds.
                    .AddWithValue("AcUserID", "PROCESS MANAGER")
                End With
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        Finally
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Builds a one-line error message with two spaces after the colon, and trims only the record
    ''' part. For example, ErrorLog("Timeout", " INV001 ") returns "ERROR:  Timeout | INV001". A
    ''' Nothing record text makes Trim throw.
    ''' </summary>
    Public Function ErrorLog(ByVal paramErrorLog As String, ByVal paramRecordLog As String) As String
        Dim ErrDes As String = String.Empty
        Return String.Format("ERROR:  {0} | {1}", paramErrorLog, paramRecordLog.Trim)
    End Function
    ''' <summary>
    ''' Appends the text and a line break to the log box. When called from another thread it
    ''' marshals the append through Invoke, which waits until the append has run. Nothing happens
    ''' when no log box is set.
    ''' </summary>
    Protected Sub DoAddLog(ByVal paramLog As String)
        If Me.mmProcessLog IsNot Nothing Then
            If Me.mmProcessLog.InvokeRequired Then
                Me.mmProcessLog.Invoke(New Delegate_MethodNoParam(Sub() Me.mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbCrLf))))
            Else
                Me.mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbCrLf))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Follows the same steps as DoAddLog, so either one can be called from a worker thread.
    ''' </summary>
    Protected Sub DoAddLog_InvokeIfRequired(ByVal paramLog As String)
        If Me.mmProcessLog IsNot Nothing Then
            If Me.mmProcessLog.InvokeRequired Then
                Me.mmProcessLog.Invoke(New Delegate_MethodNoParam(Sub() Me.mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbCrLf))))
            Else
                Me.mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbCrLf))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the IDs of active locations for AcCompanyID, sorted by ID. An empty table means no
    ''' active location matched. Nothing means the query failed, because the catch is empty and
    ''' result keeps its initial value.
    ''' </summary>
    Public Function GetLocationList() As DataTable
        Dim result As DataTable = Nothing
        Dim cn As New SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            cn.Open()
            Using da As New SqlDataAdapter("SELECT AcLocationID FROM AcLocation WHERE AcCompanyID = @AcCompanyID AND IsActive = 'Y' ORDER BY AcLocationID", cn)
                da.SelectCommand.CommandType = CommandType.Text
                da.SelectCommand.Parameters.AddWithValue("@AcCompanyID", Me.AcCompanyID)
                Dim dt As New DataTable
                da.Fill(dt)
                result = dt
            End Using
        Catch ex As Exception

        Finally
            cn.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' On success, fills paramResult with active projects whose EffectiveDate has passed by the
    ''' database server's clock, and returns True. On failure, returns False, puts the exception
    ''' message in paramErrorLog, and leaves paramResult as the caller passed it.
    ''' </summary>
    Public Function DoGetActiveIntegrateProject(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        Dim result As Boolean = False
        Using cn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
            Try
                cn.Open()
                Using cm As New SqlClient.SqlCommand("SELECT AcEInvoiceProjectMID FROM AcEInvoiceProjectM WHERE IsActive = 'Y' AND EffectiveDate <= GETDATE() ORDER BY AcEInvoiceProjectMID", cn)
                    cm.CommandType = CommandType.Text
                    cm.CommandTimeout = COMMAND_TIME_OUT
                    Using da As New SqlClient.SqlDataAdapter(cm)
                        Using dt As New DataTable
                            da.Fill(dt)
                            paramResult = dt
                        End Using
                    End Using
                End Using
                result = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                result = False
            Finally
                cn.Close()
            End Try
        End Using

        Return result
    End Function
    ''' <summary>
    ''' Stores a company's TIN validation result through a stored procedure called by position,
    ''' sending SyncBy as AcUserID. Errors are appended to SyncErrorLog without changing SyncStatus.
    ''' The location, supplier and customer versions below follow the same steps and differ only in
    ''' the procedure and the key parameter.
    ''' </summary>
    Public Sub UpdateValidateTaxpayerTIN_Company(paramAcCompanyID As String, paramAcUserID As String, paramEInvoiceIsTINValidateSuccess As String, paramEInvoiceTINValidateDateTime As DateTime, paramEInvoiceTINValidateBy As String, paramEInvoiceTINValidateRequestBody As String, paramEInvoiceTINValidateResponseBody As String, paramEInvoiceTINValidateResponseStatus As String, paramEInvoiceTINValidateProcessLog As String)
        Dim cn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            cn.Open()
            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.AppendLine("EXEC pfSmartEInvoiceValidateTaxpayerTIN_AcCompany_Update @AcCompanyID, @AcUserID, @EInvoiceIsTINValidateSuccess, @EInvoiceTINValidateDateTime, @EInvoiceTINValidateBy, @EInvoiceTINValidateRequestBody, @EInvoiceTINValidateResponseBody, @EInvoiceTINValidateResponseStatus, @EInvoiceTINValidateProcessLog")


            With New SqlClient.SqlCommand(sbSQL.ToString, cn)
                .CommandType = CommandType.Text
                .CommandTimeout = 600
                With .Parameters
                    .AddWithValue("AcCompanyID", paramAcCompanyID)
                    .AddWithValue("AcUserID", Me.SyncBy)
                    ' The success flag is passed through as the text given, with no Y/N conversion
                    ' as in AddToTaskLog.
                    .AddWithValue("EInvoiceIsTINValidateSuccess", paramEInvoiceIsTINValidateSuccess)
                    .AddWithValue("EInvoiceTINValidateDateTime", paramEInvoiceTINValidateDateTime)
                    .AddWithValue("EInvoiceTINValidateBy", paramEInvoiceTINValidateBy)
                    .AddWithValue("EInvoiceTINValidateRequestBody", paramEInvoiceTINValidateRequestBody)
                    .AddWithValue("EInvoiceTINValidateResponseBody", paramEInvoiceTINValidateResponseBody)
                    .AddWithValue("EInvoiceTINValidateResponseStatus", paramEInvoiceTINValidateResponseStatus)
                    .AddWithValue("EInvoiceTINValidateProcessLog", paramEInvoiceTINValidateProcessLog)
                End With
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        Finally
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as the company version, keyed by location ID and sending SyncBy as the user.
    ''' </summary>
    Public Sub UpdateValidateTaxpayerTIN_Location(paramAcLocationID As String, paramAcUserID As String, paramEInvoiceIsTINValidateSuccess As String, paramEInvoiceTINValidateDateTime As DateTime, paramEInvoiceTINValidateBy As String, paramEInvoiceTINValidateRequestBody As String, paramEInvoiceTINValidateResponseBody As String, paramEInvoiceTINValidateResponseStatus As String, paramEInvoiceTINValidateProcessLog As String)
        Dim cn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            cn.Open()
            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.AppendLine("EXEC pfSmartEInvoiceValidateTaxpayerTIN_AcLocation_Update @AcLocationID, @AcUserID, @EInvoiceIsTINValidateSuccess, @EInvoiceTINValidateDateTime, @EInvoiceTINValidateBy, @EInvoiceTINValidateRequestBody, @EInvoiceTINValidateResponseBody, @EInvoiceTINValidateResponseStatus, @EInvoiceTINValidateProcessLog")


            With New SqlClient.SqlCommand(sbSQL.ToString, cn)
                .CommandType = CommandType.Text
                .CommandTimeout = 600
                With .Parameters
                    .AddWithValue("AcLocationID", paramAcLocationID)
                    .AddWithValue("AcUserID", Me.SyncBy)
                    .AddWithValue("EInvoiceIsTINValidateSuccess", paramEInvoiceIsTINValidateSuccess)
                    .AddWithValue("EInvoiceTINValidateDateTime", paramEInvoiceTINValidateDateTime)
                    .AddWithValue("EInvoiceTINValidateBy", paramEInvoiceTINValidateBy)
                    .AddWithValue("EInvoiceTINValidateRequestBody", paramEInvoiceTINValidateRequestBody)
                    .AddWithValue("EInvoiceTINValidateResponseBody", paramEInvoiceTINValidateResponseBody)
                    .AddWithValue("EInvoiceTINValidateResponseStatus", paramEInvoiceTINValidateResponseStatus)
                    .AddWithValue("EInvoiceTINValidateProcessLog", paramEInvoiceTINValidateProcessLog)
                End With
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        Finally
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as the company version, keyed by supplier ID and sending SyncBy as the user.
    ''' </summary>
    Public Sub UpdateValidateTaxpayerTIN_Supplier(paramAcSupplierID As String, paramAcUserID As String, paramEInvoiceIsTINValidateSuccess As String, paramEInvoiceTINValidateDateTime As DateTime, paramEInvoiceTINValidateBy As String, paramEInvoiceTINValidateRequestBody As String, paramEInvoiceTINValidateResponseBody As String, paramEInvoiceTINValidateResponseStatus As String, paramEInvoiceTINValidateProcessLog As String)
        Dim cn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            cn.Open()
            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.AppendLine("EXEC pfSmartEInvoiceValidateTaxpayerTIN_AcSupplier_Update @AcSupplierID, @AcUserID, @EInvoiceIsTINValidateSuccess, @EInvoiceTINValidateDateTime, @EInvoiceTINValidateBy, @EInvoiceTINValidateRequestBody, @EInvoiceTINValidateResponseBody, @EInvoiceTINValidateResponseStatus, @EInvoiceTINValidateProcessLog")


            With New SqlClient.SqlCommand(sbSQL.ToString, cn)
                .CommandType = CommandType.Text
                .CommandTimeout = 600
                With .Parameters
                    .AddWithValue("AcSupplierID", paramAcSupplierID)
                    .AddWithValue("AcUserID", Me.SyncBy)
                    .AddWithValue("EInvoiceIsTINValidateSuccess", paramEInvoiceIsTINValidateSuccess)
                    .AddWithValue("EInvoiceTINValidateDateTime", paramEInvoiceTINValidateDateTime)
                    .AddWithValue("EInvoiceTINValidateBy", paramEInvoiceTINValidateBy)
                    .AddWithValue("EInvoiceTINValidateRequestBody", paramEInvoiceTINValidateRequestBody)
                    .AddWithValue("EInvoiceTINValidateResponseBody", paramEInvoiceTINValidateResponseBody)
                    .AddWithValue("EInvoiceTINValidateResponseStatus", paramEInvoiceTINValidateResponseStatus)
                    .AddWithValue("EInvoiceTINValidateProcessLog", paramEInvoiceTINValidateProcessLog)
                End With
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        Finally
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as the company version, keyed by customer ID and sending SyncBy as the user.
    ''' </summary>
    Public Sub UpdateValidateTaxpayerTIN_Customer(paramAcCustomerID As String, paramAcUserID As String, paramEInvoiceIsTINValidateSuccess As String, paramEInvoiceTINValidateDateTime As DateTime, paramEInvoiceTINValidateBy As String, paramEInvoiceTINValidateRequestBody As String, paramEInvoiceTINValidateResponseBody As String, paramEInvoiceTINValidateResponseStatus As String, paramEInvoiceTINValidateProcessLog As String)
        Dim cn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            cn.Open()
            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.AppendLine("EXEC pfSmartEInvoiceValidateTaxpayerTIN_AcCustomer_Update @AcCustomerID, @AcUserID, @EInvoiceIsTINValidateSuccess, @EInvoiceTINValidateDateTime, @EInvoiceTINValidateBy, @EInvoiceTINValidateRequestBody, @EInvoiceTINValidateResponseBody, @EInvoiceTINValidateResponseStatus, @EInvoiceTINValidateProcessLog")


            With New SqlClient.SqlCommand(sbSQL.ToString, cn)
                .CommandType = CommandType.Text
                .CommandTimeout = 600
                With .Parameters
                    .AddWithValue("AcCustomerID", paramAcCustomerID)
                    .AddWithValue("AcUserID", Me.SyncBy)
                    .AddWithValue("EInvoiceIsTINValidateSuccess", paramEInvoiceIsTINValidateSuccess)
                    .AddWithValue("EInvoiceTINValidateDateTime", paramEInvoiceTINValidateDateTime)
                    .AddWithValue("EInvoiceTINValidateBy", paramEInvoiceTINValidateBy)
                    .AddWithValue("EInvoiceTINValidateRequestBody", paramEInvoiceTINValidateRequestBody)
                    .AddWithValue("EInvoiceTINValidateResponseBody", paramEInvoiceTINValidateResponseBody)
                    .AddWithValue("EInvoiceTINValidateResponseStatus", paramEInvoiceTINValidateResponseStatus)
                    .AddWithValue("EInvoiceTINValidateProcessLog", paramEInvoiceTINValidateProcessLog)
                End With
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        Finally
            cn.Close()
        End Try
    End Sub


#End Region

End Class

' Provides the shared run cycle and database helpers for e-invoice background tasks, which a
' subclass specializes by overriding DoSyncData. RunProcess resets SyncErrorLog and then calls
' DoProcess_BeforeRun, DoSyncData and DoProcess_AfterRun in that order, so the start time, status
' and error text gathered by the helpers are written as one run record at the end. Most helpers
' open their own SqlConnection from myDBConnection, run a stored procedure or query, append any
' exception message to SyncErrorLog instead of throwing, and close the connection. The optional
' DevExpress label and memo show progress when they are set. The remaining helpers fill file-name
' tokens from document rows, read values from XML and pack PDF files into size-limited zip
' archives.
Imports System.IO
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Text

''' <summary>
''' Per-run state such as the start time, status and error log lives in instance properties and is
''' shared by every helper, so two runs on one instance at the same time would mix their results.
''' </summary>
Public Class SmartEInvoiceTaskBase

    ''' <summary>
    ''' Command timeout in seconds, used only by the active-project query; the other commands in
    ''' this class set 600 seconds directly.
    ''' </summary>
    Const COMMAND_TIME_OUT = 3600

    ''' <summary>
    ''' Every database call passes a task as its member name via ToString, for example
    ''' EINVOICE_DOCUMENTS_SUBMIT, not as its number, so renaming a member changes what is stored
    ''' and what GetLastSyncDateByType looks up.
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
        EINVOICE_CONSOLIDATE_GENERATE = 16
        ''' <summary>
        ''' NONE is 0, which is the value AcEInvoiceTaskMID holds until a caller sets it.
        ''' </summary>
        NONE = 0

    End Enum
    Public Enum TaskStatus
        Processed
        Err
    End Enum

    Public Enum SyncTriggerMethodEnum
        Auto
        Manual
    End Enum

    ''' <summary>
    ''' This is also sent by name. DoProcess_BeforeRun sets Success, and only GetLastSyncDateByType
    ''' and DoUpdateProcessLog switch it to Failed; the other helpers only append to SyncErrorLog.
    ''' </summary>
    Public Enum SyncStatusEnum
        Success
        Failed
    End Enum

    ''' <summary>
    ''' Each helper builds its own SqlConnection from this connection string and closes it again, so
    ''' no connection stays open between calls.
    ''' </summary>
    Public Property myDBConnection As AcDBConnection
    Public Property AcEInvoiceProjectMID As String
    Public Property AcEInvoiceStoreID As String
    Public Property AcCompanyID As String
    Public Property AcEInvoiceTaskMID As SmartEInvoiceTaskEnum
    Public Property SyncTriggerMethod As SyncTriggerMethodEnum
    Public Property SyncStatus As SyncStatusEnum
    ''' <summary>
    ''' RunProcess replaces this with an empty builder. Several helpers call AppendLine on it
    ''' without a null check, so it must exist before they run.
    ''' </summary>
    Public Property SyncErrorLog As System.Text.StringBuilder
    Public Property SyncBy As String
    ''' <summary>
    ''' Set by DoProcess_BeforeRun and DoProcess_AfterRun, and read by AddToTaskLog and
    ''' DoUpdateProcessLog.
    ''' </summary>
    Protected Property SyncStartDate As DateTime
    Protected Property SyncEndDate As DateTime
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' The label and memo are checked for Nothing before each use, so a task can run without any
    ''' form attached.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl
    Public Property mmProcessLog As DevExpress.XtraEditors.MemoEdit

    Public Property MySmartEInvoice_API_Credentials As New SmartEInvoice_API_Credentials

    Public Property CustomScript As String
    ''' <summary>
    ''' Exceptions thrown from DoSyncData are not caught here, so in that case DoProcess_AfterRun
    ''' and its log write are skipped. Overrides of the three steps need to call the base versions
    ''' or set the start time and status themselves, because DoProcess_AfterRun writes whatever
    ''' those properties hold.
    ''' </summary>
    Public Overridable Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        ' A new builder for each run keeps messages from an earlier run out of this run's stored
        ' SyncLog.
        SyncErrorLog = New StringBuilder

        SyncTriggerMethod = paramSyncTriggerMethod

        DoProcess_BeforeRun()
        DoSyncData()
        DoProcess_AfterRun()

    End Sub

    Public Property Err_Msg_Import As String = "No records found to be imported"

    Protected Overridable Sub DoProcess_BeforeRun()

        ' Now is local time, and every timestamp this class writes comes from the local clock.
        Me.SyncStartDate = Now
        ' The run starts out as Success; only a later error path turns it to Failed.
        Me.SyncStatus = SyncStatusEnum.Success
        SetProgressText("Process start...")

    End Sub


    ''' <summary>
    ''' Empty in the base class; a subclass puts its work here, between the start and end
    ''' bookkeeping.
    ''' </summary>
    Protected Overridable Sub DoSyncData()
    End Sub

    Protected Overridable Sub DoProcess_AfterRun()

        ' The end time is set first because DoUpdateProcessLog sends SyncEndDate along with the
        ' start time.
        Me.SyncEndDate = Now
        DoUpdateProcessLog()
        SetProgressText("Process completed.")

    End Sub

    Protected Sub SetProgressText(ByVal paramText As String)

        ' Update current progress Text
        If Me.lblProgress IsNot Nothing Then
            Me.lblProgress.Text = paramText
            ' DoEvents lets the form repaint the label while a task runs on the UI thread. The
            ' label is set directly, without the Invoke check that DoAddLog uses, so this must be
            ' called from the thread that owns the label.
            Application.DoEvents()
        End If

    End Sub

    ''' <summary>
    ''' Writes one run record through pfSetAcEInvoiceProjectTaskAsProcessLog. LastSyncDate and
    ''' SyncStartTime both receive SyncStartDate, so the stored last-sync value is when this run
    ''' began, not when it ended.
    ''' </summary>
    Protected Sub DoUpdateProcessLog()

        Dim myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        Try

            myConnection.Open()

            Dim myCommand = New SqlCommand("pfSetAcEInvoiceProjectTaskAsProcessLog", myConnection)
            myCommand.CommandType = CommandType.StoredProcedure
            myCommand.CommandTimeout = 600

            With myCommand.Parameters
                .AddWithValue("AcEInvoiceProjectMID", Me.AcEInvoiceProjectMID)
                ' Enum values go as names, for example Manual for the trigger and Failed for the
                ' status.
                .AddWithValue("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString)
                .AddWithValue("LastSyncDate", Me.SyncStartDate)
                .AddWithValue("SyncStartTime", Me.SyncStartDate)
                .AddWithValue("SyncEndTime", Me.SyncEndDate)
                .AddWithValue("SyncStatus", Me.SyncStatus.ToString)
                .AddWithValue("SyncTriggerMethod", Me.SyncTriggerMethod.ToString)
                .AddWithValue("SyncBy", Me.SyncBy)
                ' The whole error text gathered during the run is stored here. Messages appended
                ' after this point, including one from this method's own catch, are not stored.
                .AddWithValue("SyncLog", Me.SyncErrorLog.ToString)
            End With

            myCommand.ExecuteNonQuery()

        Catch ex As Exception
            ' The run record was not written, so this status is not stored; the error goes to
            ' SyncErrorLog for the caller.
            Me.SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)

        Finally
            ' Close sits in Finally so the connection is released even when Open or the procedure
            ' call fails.
            myConnection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Looks up the stored LastSyncDate for this project and task, passing the task as its enum
    ''' name.
    ''' </summary>
    Public Function GetLastSyncDateByType() As DateTime

        ' This year-3000 value is returned when no row comes back, when LastSyncDate cannot be
        ' converted, or when the query fails. The failure marks the run Failed and goes to
        ' SyncErrorLog.
        Dim resultData = New DateTime(3000, 1, 1)

        Dim myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        Try

            myConnection.Open()

            Using da As New SqlDataAdapter("pfGetAcEInvoiceProjectTaskAsLastSyncDateByID", myConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                With da.SelectCommand.Parameters
                    .AddWithValue("@AcEInvoiceProjectMID", Me.AcEInvoiceProjectMID)
                    .AddWithValue("@AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString)
                End With

                Dim dt As New DataTable
                da.Fill(dt)

                If dt.Rows.Count > 0 Then
                    ' If the procedure returns several rows, only the first one is read.
                    resultData = Convert.ToDateTime(dt.Rows(0).Item("LastSyncDate"))
                End If
            End Using

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)

        Finally
            myConnection.Close()

        End Try

        Return resultData

    End Function

    ''' <summary>
    ''' In Visual Basic a Nothing string compares equal to String.Empty, so both Nothing and an
    ''' empty path return False without creating a DirectoryInfo. A path that names a file returns
    ''' False too, because Exists is true only for directories.
    ''' </summary>
    Public Function CheckDirectoryExist(paramFilePath As String) As Boolean

        Dim result As Boolean = False

        If paramFilePath <> String.Empty Then
            Dim directory_path As New DirectoryInfo(paramFilePath)
            result = directory_path.Exists
        End If

        Return result

    End Function

    ''' <summary>
    ''' Records one API request and response for the current project, store, task and company
    ''' through pfAcEInvoiceProjectTaskLogMAddNewUpdateExists. The batch ID, sequence, HTTP details
    ''' and timings are passed on exactly as given.
    ''' </summary>
    Public Sub AddToTaskLog(paramProcessBatchID As String,
                            paramProcessBatchSeq As Integer,
                            paramProcessIsSuccess As Boolean,
                            paramProcessLog As String,
                            paramRequestUrl As String,
                            paramRequestMethod As String,
                            paramRequestHeaders As String,
                            paramRequestBody As String,
                            paramResponseStatus As Integer,
                            paramResponseHeaders As String,
                            paramResponseBody As String,
                            paramRequestTimestamp As DateTime,
                            paramResponseTimestamp As DateTime,
                            paramResponseTimeSpentMS As Long)

        Dim myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        Try

            'static data
            myConnection.Open()

            Dim strSQL As New StringBuilder
            ' The EXEC text passes its values by position, so their order must match the
            ' procedure's parameter order. The names only bind the values that are added below.
            strSQL.AppendLine("EXEC pfAcEInvoiceProjectTaskLogMAddNewUpdateExists @AcEInvoiceProjectMID, @AcEInvoiceStoreID, @AcEInvoiceTaskMID, @AcCompanyID, @ProcessBatchID, @ProcessBatchSeq, @ProcessDate, @ProcessStartTime, @ProcessEndTime, @ProcessIsSuccess, @ProcessLog, @RequestUrl, @RequestMethod, @RequestHeaders,@RequestBody, @ResponseStatus, @ResponseHeaders, @ResponseBody, @RequestTimestamp, @ResponseTimestamp, @ResponseTimeSpentMS, @AcUserID")
            Dim myCommand = New SqlCommand(strSQL.ToString(), myConnection)
            myCommand.CommandType = CommandType.Text
            myCommand.CommandTimeout = 600

            With myCommand.Parameters

                .AddWithValue("AcEInvoiceProjectMID", Me.AcEInvoiceProjectMID)
                .AddWithValue("AcEInvoiceStoreID", Me.AcEInvoiceStoreID)
                .AddWithValue("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString)
                .AddWithValue("AcCompanyID", Me.AcCompanyID)
                .AddWithValue("ProcessBatchID", paramProcessBatchID)
                .AddWithValue("ProcessBatchSeq", paramProcessBatchSeq)
                ' ProcessDate is the start date with the time set to midnight, and
                ' ProcessStartTime is the run start. ProcessEndTime is the moment of this call, so
                ' every entry in one run shares the same start but has its own end.
                .AddWithValue("ProcessDate", Convert.ToDateTime(Me.SyncStartDate.Date))
                .AddWithValue("ProcessStartTime", Convert.ToDateTime(Me.SyncStartDate))
                .AddWithValue("ProcessEndTime", Convert.ToDateTime(DateTime.Now))

                ' The Boolean is stored as Y or N.
                If paramProcessIsSuccess = True Then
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
                ' The user is fixed text here, whereas the run record and the TIN updates use
                ' SyncBy.
                .AddWithValue("AcUserID", "PROCESS MANAGER")
            End With

            myCommand.ExecuteNonQuery()

        Catch ex As Exception
            ' A failure is added to SyncErrorLog but leaves SyncStatus unchanged, so the run can
            ' still be recorded as Success with this message in its log.
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)

        Finally
            myConnection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Example: ErrorLog("Timeout", " INV1 ") returns "ERROR:  Timeout | INV1", with two spaces
    ''' after the colon and only the record text trimmed. paramRecordLog must not be Nothing,
    ''' because Trim is called on it.
    ''' </summary>
    Public Function ErrorLog(paramErrorLog As String, paramRecordLog As String) As String

        Return String.Format("ERROR:  {0} | {1}", paramErrorLog, paramRecordLog.Trim)

    End Function

    ''' <summary>
    ''' Appends one line to the memo. When called from a worker thread, Invoke runs the append on
    ''' the memo's UI thread and waits for it to finish. AppendText adds to the end without
    ''' resetting the text already shown.
    ''' </summary>
    Protected Sub DoAddLog(ByVal paramLog As String)

        ' Write progress log on FORM VIEW
        If Me.mmProcessLog IsNot Nothing Then
            If Me.mmProcessLog.InvokeRequired Then
                Me.mmProcessLog.Invoke(New MethodInvoker(Sub() Me.mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbNewLine))))
            Else
                Me.mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbNewLine))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Does the same as DoAddLog, with the same thread check.
    ''' </summary>
    Protected Sub DoAddLog_InvokeIfRequired(ByVal paramLog As String)

        ' Write progress log on FORM VIEW
        If Me.mmProcessLog IsNot Nothing Then
            If Me.mmProcessLog.InvokeRequired Then
                Me.mmProcessLog.Invoke(New MethodInvoker(Sub() Me.mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbNewLine))))
            Else
                Me.mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbNewLine))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the active locations of AcCompanyID, sorted by ID. Any error is swallowed and
    ''' Nothing is returned, so callers must check for Nothing; an empty table means the query ran
    ''' but matched no location.
    ''' </summary>
    Public Function GetLocationList() As DataTable

        Dim resultList As DataTable = Nothing
        Dim myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        Try

            myConnection.Open()

            Using da As New SqlDataAdapter("SELECT AcLocationID FROM AcLocation WHERE AcCompanyID = @AcCompanyID AND IsActive = 'Y' ORDER BY AcLocationID", myConnection)
                da.SelectCommand.CommandType = CommandType.Text
                da.SelectCommand.Parameters.AddWithValue("@AcCompanyID", Me.AcCompanyID)

                Dim dt As New DataTable
                da.Fill(dt)

                resultList = dt

            End Using

        Catch ex As Exception

        Finally
            myConnection.Close()

        End Try

        Return resultList

    End Function

    ''' <summary>
    ''' On success this returns True with the filled table in paramResult. On failure it returns
    ''' False, sets paramErrorLog to the message and leaves paramResult as the caller passed it;
    ''' paramErrorLog is not touched on success.
    ''' </summary>
    Public Function DoGetActiveIntegrateProject(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean

        Dim isSuccess As Boolean = False

        ' INIT CONNECTION 
        Using myConnection As New SqlConnection(Me.myDBConnection.DBConnectionString)

            Try

                myConnection.Open()

                ' GETDATE() uses the database server's clock, so a project whose EffectiveDate is
                ' later than now is left out until that time passes.
                Using cmd As New SqlCommand("SELECT AcEInvoiceProjectMID FROM AcEInvoiceProjectM WHERE IsActive = 'Y' AND EffectiveDate <= GETDATE() ORDER BY AcEInvoiceProjectMID", myConnection)

                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = COMMAND_TIME_OUT

                    Using da As New SqlDataAdapter(cmd)
                        Using dt As New DataTable
                            da.Fill(dt)
                            paramResult = dt
                        End Using
                    End Using
                End Using

                isSuccess = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                isSuccess = False

            Finally

                myConnection.Close()

            End Try

        End Using

        Return isSuccess

    End Function

    ''' <summary>
    ''' Stores one company's TIN validation outcome through its update procedure, passing the flag,
    ''' timestamp, bodies, status and log unchanged. The location, supplier and customer updates
    ''' below follow the same pattern and differ only in the procedure and the key parameter.
    ''' </summary>
    Public Sub UpdateValidateTaxpayerTIN_Company(paramAcCompanyID As String,
                                                 paramAcUserID As String,
                                                 paramEInvoiceIsTINValidateSuccess As String,
                                                 paramEInvoiceTINValidateDateTime As DateTime,
                                                 paramEInvoiceTINValidateBy As String,
                                                 paramEInvoiceTINValidateRequestBody As String,
                                                 paramEInvoiceTINValidateResponseBody As String,
                                                 paramEInvoiceTINValidateResponseStatus As String,
                                                 paramEInvoiceTINValidateProcessLog As String)


        Dim myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        Try

            'static data
            myConnection.Open()

            Dim strSQL As New StringBuilder
            ' The EXEC text passes values by position, so this order must match the procedure's
            ' signature.
            strSQL.AppendLine("EXEC pfSmartEInvoiceValidateTaxpayerTIN_AcCompany_Update @AcCompanyID, @AcUserID, @EInvoiceIsTINValidateSuccess, @EInvoiceTINValidateDateTime, @EInvoiceTINValidateBy, @EInvoiceTINValidateRequestBody, @EInvoiceTINValidateResponseBody, @EInvoiceTINValidateResponseStatus, @EInvoiceTINValidateProcessLog")
            Dim myCommand = New SqlCommand(strSQL.ToString(), myConnection)
            myCommand.CommandType = CommandType.Text
            myCommand.CommandTimeout = 600

            With myCommand.Parameters

                .AddWithValue("AcCompanyID", paramAcCompanyID)
                ' AcUserID is bound to SyncBy.
                .AddWithValue("AcUserID", Me.SyncBy)
                .AddWithValue("EInvoiceIsTINValidateSuccess", paramEInvoiceIsTINValidateSuccess)
                .AddWithValue("EInvoiceTINValidateDateTime", paramEInvoiceTINValidateDateTime)
                .AddWithValue("EInvoiceTINValidateBy", paramEInvoiceTINValidateBy)
                .AddWithValue("EInvoiceTINValidateRequestBody", paramEInvoiceTINValidateRequestBody)
                .AddWithValue("EInvoiceTINValidateResponseBody", paramEInvoiceTINValidateResponseBody)
                .AddWithValue("EInvoiceTINValidateResponseStatus", paramEInvoiceTINValidateResponseStatus)
                .AddWithValue("EInvoiceTINValidateProcessLog", paramEInvoiceTINValidateProcessLog)
            End With

            myCommand.ExecuteNonQuery()

        Catch ex As Exception
            ' No exception reaches the caller, so a failed update shows up only in SyncErrorLog
            ' and not in SyncStatus.
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)

        Finally
            myConnection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Same steps as the company update, keyed by location ID and sent to the location procedure.
    ''' </summary>
    Public Sub UpdateValidateTaxpayerTIN_Location(paramAcLocationID As String,
                                                 paramAcUserID As String,
                                                 paramEInvoiceIsTINValidateSuccess As String,
                                                 paramEInvoiceTINValidateDateTime As DateTime,
                                                 paramEInvoiceTINValidateBy As String,
                                                 paramEInvoiceTINValidateRequestBody As String,
                                                 paramEInvoiceTINValidateResponseBody As String,
                                                 paramEInvoiceTINValidateResponseStatus As String,
                                                 paramEInvoiceTINValidateProcessLog As String)

        Dim myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        Try

            'static data
            myConnection.Open()

            Dim strSQL As New StringBuilder
            strSQL.AppendLine("EXEC pfSmartEInvoiceValidateTaxpayerTIN_AcLocation_Update @AcLocationID, @AcUserID, @EInvoiceIsTINValidateSuccess, @EInvoiceTINValidateDateTime, @EInvoiceTINValidateBy, @EInvoiceTINValidateRequestBody, @EInvoiceTINValidateResponseBody, @EInvoiceTINValidateResponseStatus, @EInvoiceTINValidateProcessLog")
            Dim myCommand = New SqlCommand(strSQL.ToString(), myConnection)
            myCommand.CommandType = CommandType.Text
            myCommand.CommandTimeout = 600

            With myCommand.Parameters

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

            myCommand.ExecuteNonQuery()

        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)

        Finally
            myConnection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Same steps as the company update, keyed by supplier ID and sent to the supplier procedure.
    ''' </summary>
    Public Sub UpdateValidateTaxpayerTIN_Supplier(paramAcSupplierID As String,
                                                 paramAcUserID As String,
                                                 paramEInvoiceIsTINValidateSuccess As String,
                                                 paramEInvoiceTINValidateDateTime As DateTime,
                                                 paramEInvoiceTINValidateBy As String,
                                                 paramEInvoiceTINValidateRequestBody As String,
                                                 paramEInvoiceTINValidateResponseBody As String,
                                                 paramEInvoiceTINValidateResponseStatus As String,
                                                 paramEInvoiceTINValidateProcessLog As String)

        Dim myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        Try

            'static data
            myConnection.Open()

            Dim strSQL As New StringBuilder
            strSQL.AppendLine("EXEC pfSmartEInvoiceValidateTaxpayerTIN_AcSupplier_Update @AcSupplierID, @AcUserID, @EInvoiceIsTINValidateSuccess, @EInvoiceTINValidateDateTime, @EInvoiceTINValidateBy, @EInvoiceTINValidateRequestBody, @EInvoiceTINValidateResponseBody, @EInvoiceTINValidateResponseStatus, @EInvoiceTINValidateProcessLog")
            Dim myCommand = New SqlCommand(strSQL.ToString(), myConnection)
            myCommand.CommandType = CommandType.Text
            myCommand.CommandTimeout = 600

            With myCommand.Parameters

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

            myCommand.ExecuteNonQuery()

        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)

        Finally
            myConnection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Same steps as the company update, keyed by customer ID and sent to the customer procedure.
    ''' </summary>
    Public Sub UpdateValidateTaxpayerTIN_Customer(paramAcCustomerID As String,
                                                 paramAcUserID As String,
                                                 paramEInvoiceIsTINValidateSuccess As String,
                                                 paramEInvoiceTINValidateDateTime As DateTime,
                                                 paramEInvoiceTINValidateBy As String,
                                                 paramEInvoiceTINValidateRequestBody As String,
                                                 paramEInvoiceTINValidateResponseBody As String,
                                                 paramEInvoiceTINValidateResponseStatus As String,
                                                 paramEInvoiceTINValidateProcessLog As String)

        Dim myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        Try

            'static data
            myConnection.Open()

            Dim strSQL As New StringBuilder
            strSQL.AppendLine("EXEC pfSmartEInvoiceValidateTaxpayerTIN_AcCustomer_Update @AcCustomerID, @AcUserID, @EInvoiceIsTINValidateSuccess, @EInvoiceTINValidateDateTime, @EInvoiceTINValidateBy, @EInvoiceTINValidateRequestBody, @EInvoiceTINValidateResponseBody, @EInvoiceTINValidateResponseStatus, @EInvoiceTINValidateProcessLog")
            Dim myCommand = New SqlCommand(strSQL.ToString(), myConnection)
            myCommand.CommandType = CommandType.Text
            myCommand.CommandTimeout = 600

            With myCommand.Parameters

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

            myCommand.ExecuteNonQuery()

        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)

        Finally
            myConnection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Returns the text of the first element named tagName anywhere in the document. It returns an
    ''' empty string when the input is blank, the tag is missing or parsing fails. Example:
    ''' GetXmlValue("&lt;r&gt;&lt;a&gt;1&lt;/a&gt;&lt;b&gt;2&lt;/b&gt;&lt;/r&gt;", "b") returns "2".
    ''' </summary>
    Public Function GetXmlValue(xmlString As String, tagName As String) As String
        Try
            If String.IsNullOrWhiteSpace(xmlString) Then Return ""

            ' Line breaks are removed before parsing, so they are also removed from inside text
            ' values, and the returned text has none.
            xmlString = xmlString.Replace(vbCr, "").Replace(vbLf, "")
            xmlString = xmlString.Trim()

            Dim xdoc = XDocument.Parse(xmlString)

            ' A plain string becomes an XName with no namespace, so an element inside a default or
            ' prefixed namespace is not matched and the result is empty. Value joins the text of
            ' all nested child elements.
            Dim element = xdoc.Descendants(tagName).FirstOrDefault()

            If element IsNot Nothing Then
                Return element.Value
            End If

        Catch ex As Exception
            ' A parse error is logged and the empty string below is returned. Callers can tell a
            ' malformed document from a missing tag only through SyncErrorLog.
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Fills tokens in a file name template. {DocumentType} and {DocumentNumber} come straight from
    ''' the arguments; the other tokens come from the first row found for the document number in the
    ''' table picked by document type. Example: the template "{DocumentType}_{DocumentNumber}" with
    ''' "Cash Sales" and "CS100" gives "Cash Sales_CS100".
    ''' </summary>
    Public Function DoFileNameByMergeToken(paramDocumentType As String, paramDocumentNumber As String, strCustomFileName As String) As String

        Dim _tableName As String = "AcEInvoiceTransactionM"
        Dim _primaryKeyName As String = "AcEInvoiceTransactionMID"
        Dim _documentCardName As String = "DocumentCardID"

        ' String.Replace matches case, so a token written as {documenttype} is left unchanged.
        If strCustomFileName.Contains("{DocumentType}") = True Then
            strCustomFileName = strCustomFileName.Replace("{DocumentType}", paramDocumentType)
        End If

        If strCustomFileName.Contains("{DocumentNumber}") = True Then
            strCustomFileName = strCustomFileName.Replace("{DocumentNumber}", paramDocumentNumber)
        End If

        ' Every named document type reads the card value from AcCustomerID; only the fallback
        ' branch below keeps DocumentCardID.
        _documentCardName = "AcCustomerID"
        If paramDocumentType = "Cash Sales" Then
            _tableName = "AcCSM"
            _primaryKeyName = "DocumentNo"

        ElseIf paramDocumentType = "Customer Invoice" Then
            _tableName = "AcCusInvoiceM"
            _primaryKeyName = "AcCusInvoiceMID"

        ElseIf paramDocumentType = "Customer Credit Note" Then
            _tableName = "AcCusCreditNoteM"
            _primaryKeyName = "AcCusCreditNoteMID"

        ElseIf paramDocumentType = "Customer Debit Note" Then
            _tableName = "AcCusDebitNoteM"
            _primaryKeyName = "AcCusDebitNoteMID"

        ElseIf paramDocumentType = "Customer Adjustment" Then
            _tableName = "AcCusAdjustmentM"
            _primaryKeyName = "AcCusAdjustmentMID"

        ElseIf paramDocumentType = "Customer Refund Note" Then
            _tableName = "AcCusRefundNoteM"
            _primaryKeyName = "AcCusRefundNoteMID"

        ElseIf paramDocumentType = "Customer Receipt" Then
            _tableName = "AcCusReceiptM"
            _primaryKeyName = "AcCusReceiptMID"

        Else
            _tableName = "AcEInvoiceTransactionM"
            _primaryKeyName = "AcEInvoiceTransactionMID"
            _documentCardName = "DocumentCardID"
        End If

        Dim myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        Try

            myConnection.Open()

            ' The table and key names come only from the fixed branches above and are placed in
            ' brackets, while the document number is bound as a parameter.
            Dim mySqlCmd As New SymeTra(String.Format("SELECT * FROM [{0}] WHERE [{1}] = @DocNum#s", _tableName, _primaryKeyName))
            mySqlCmd.SetParameter("DocNum", paramDocumentNumber, True)

            Dim myGetData As DataTable
            myGetData = mySqlCmd.ExecuteDataTable(myConnection)

            ' A query that finds no row still returns a table here. If that table is empty and the
            ' template holds any of the tokens below, Rows(0) throws; the catch logs the error and
            ' the name keeps only the first two tokens filled.
            If myGetData IsNot Nothing Then

                ' Unlike the tokens after it, this one reads its column without checking that it
                ' exists, so a missing column throws and stops all the tokens after it from being
                ' filled.
                If strCustomFileName.Contains("{DocumentCardID}") = True Then
                    strCustomFileName = strCustomFileName.Replace("{DocumentCardID}", myGetData.Rows(0)(_documentCardName).ToString)
                End If

                If strCustomFileName.Contains("{RefDocumentNo}") = True Then

                    Dim strRefDocumentNo As String = ""
                    ' When the table lacks an optional column, its token is replaced with an empty
                    ' string rather than left in the name.
                    If myGetData.Columns.IndexOf("RefDocumentNo") >= 0 Then
                        strRefDocumentNo = myGetData.Rows(0)("RefDocumentNo").ToString
                    End If

                    strCustomFileName = strCustomFileName.Replace("{RefDocumentNo}", strRefDocumentNo)
                End If

                If strCustomFileName.Contains("{DocumentYourReference}") = True Then

                    Dim strDocumentYourReference As String = ""
                    If myGetData.Columns.IndexOf("DocumentYourReference") >= 0 Then
                        strDocumentYourReference = myGetData.Rows(0)("DocumentYourReference").ToString
                    End If

                    strCustomFileName = strCustomFileName.Replace("{DocumentYourReference}", strDocumentYourReference)
                End If

                If strCustomFileName.Contains("{EInvoiceRegTIN_Buyer}") = True Then

                    Dim strEInvoiceRegTIN_Buyer As String = ""
                    If myGetData.Columns.IndexOf("EInvoiceRegTIN_Buyer") >= 0 Then
                        strEInvoiceRegTIN_Buyer = myGetData.Rows(0)("EInvoiceRegTIN_Buyer").ToString
                    End If

                    strCustomFileName = strCustomFileName.Replace("{EInvoiceRegTIN_Buyer}", strEInvoiceRegTIN_Buyer)
                End If

                If strCustomFileName.Contains("{EInvoiceRegName_Buyer}") = True Then

                    Dim strEInvoiceRegName_Buyer As String = ""
                    If myGetData.Columns.IndexOf("EInvoiceRegName_Buyer") >= 0 Then
                        strEInvoiceRegName_Buyer = myGetData.Rows(0)("EInvoiceRegName_Buyer").ToString
                    End If

                    strCustomFileName = strCustomFileName.Replace("{EInvoiceRegName_Buyer}", strEInvoiceRegName_Buyer)
                End If

                If strCustomFileName.Contains("{EInvoiceRegNumber_Buyer}") = True Then

                    Dim strEInvoiceRegNumber_Buyer As String = ""
                    If myGetData.Columns.IndexOf("EInvoiceRegNumber_Buyer") >= 0 Then
                        strEInvoiceRegNumber_Buyer = myGetData.Rows(0)("EInvoiceRegNumber_Buyer").ToString
                    End If

                    strCustomFileName = strCustomFileName.Replace("{EInvoiceRegNumber_Buyer}", strEInvoiceRegNumber_Buyer)
                End If

                If strCustomFileName.Contains("{EInvoiceDate}") = True Then

                    Dim strEInvoiceDate As String = ""
                    If myGetData.Columns.IndexOf("EInvoiceDate") >= 0 Then
                        ' The date is written as yyyyMMdd, eight digits with no separators. A
                        ' DBNull value makes Convert.ToDateTime throw, and the catch logs it.
                        strEInvoiceDate = Convert.ToDateTime(myGetData.Rows(0)("EInvoiceDate")).ToString("yyyyMMdd")
                    End If

                    strCustomFileName = strCustomFileName.Replace("{EInvoiceDate}", strEInvoiceDate)
                End If

            End If

        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message.ToString)

        Finally
            myConnection.Close()

        End Try

        ' The result can still contain tokens if an error stopped the filling part way.
        Return strCustomFileName

    End Function

    ''' <summary>
    ''' Moves every PDF in pdfFolder into archives named after the folder and stored in it; for
    ''' example, a folder named Batch gives Batch_1.zip, Batch_2.zip and so on. pdfFilePrefix
    ''' returns the folder name and OutputZipCount the number of archives, which stays 0 if an error
    ''' stops the loop. Each PDF's archive path is written to the email schedule header whose detail
    ''' row names that file.
    ''' </summary>
    Public Sub CreateZipBySize(pdfFolder As String, ByRef pdfFilePrefix As String, ByRef OutputZipCount As Integer, ByRef myEmailScheduleHList As System.Collections.Generic.List(Of SmartEInvoiceEmailScheduleHeader))

        ' 18 * 1024 * 1024 = 18,874,368 bytes per archive. The limit is checked against the
        ' uncompressed PDF sizes, not the compressed archive size.
        Dim maxBytes As Long = 18 * 1024 * 1024 ' Fix limit : 18MB
        Dim currentBytes As Long = 0
        Dim zipIndex As Integer = 1
        OutputZipCount = 0

        Dim folderName As String = (New DirectoryInfo(pdfFolder)).Name
        pdfFilePrefix = folderName

        Dim zipPath As String = IO.Path.Combine(pdfFolder, folderName & "_" & zipIndex & ".zip")
        ' The first archive is created before the Try block. Create mode fails if Batch_1.zip
        ' already exists, and that exception goes to the caller.
        Dim zip As ZipArchive = ZipFile.Open(zipPath, ZipArchiveMode.Create)

        Dim myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        Try

            ' Only *.pdf files are listed, so the archives being written in the same folder are
            ' never picked up.
            Dim pdfFiles = Directory.GetFiles(pdfFolder, "*.pdf")

            For Each pdfPath In pdfFiles

                Dim fileInfo As New FileInfo(pdfPath)

                ' A new archive is started only when the current one holds files and adding this
                ' file would exceed the limit. The file itself always goes into the current archive
                ' afterwards.
                If currentBytes > 0 AndAlso currentBytes + fileInfo.Length > maxBytes Then
                    ' Example: with files of 10 MB and 9 MB, the first goes into _1 because 0 + 10
                    ' ≤ 18. The second starts _2 because 10 + 9 = 19 exceeds 18. A single 25 MB
                    ' file still goes alone into an empty archive.
                    zip.Dispose()
                    zipIndex += 1
                    zipPath = Path.Combine(pdfFolder, folderName & "_" & zipIndex & ".zip")
                    zip = ZipFile.Open(zipPath, ZipArchiveMode.Create)
                    currentBytes = 0
                End If

                ' The connection is opened at the first PDF, so an empty folder never opens it.
                If myConnection.State <> ConnectionState.Open Then
                    myConnection.Open()
                End If

                Dim strEmailFileName As String = Path.GetFileName(pdfPath)
                ' Finds the email schedule that owns the file by matching its name to
                ' FileNameAttachment; if several detail rows match, the first one is used.
                Dim myEmailCmd As New SymeTra("SELECT AcEInvoiceEmailScheduleMID FROM AcEInvoiceEmailScheduleD WHERE FileNameAttachment = @FileNameAttachment#s")
                myEmailCmd.SetParameter("FileNameAttachment", strEmailFileName, True)

                Dim myEmailData As DataTable = myEmailCmd.ExecuteDataTable(myConnection)

                Dim AcEInvoiceEmailScheduleMID As String = ""
                If myEmailData.Rows.Count > 0 Then
                    AcEInvoiceEmailScheduleMID = myEmailData.Rows(0)("AcEInvoiceEmailScheduleMID").ToString
                End If

                ' If no detail row matches, or no header in the list has that ID, FirstOrDefault
                ' returns Nothing and setting the property throws. The catch then stops the loop,
                ' leaving this PDF and the rest in the folder. Only the first header with a
                ' matching ID is updated.
                myEmailScheduleHList.FirstOrDefault(Function(x) x.AcEInvoiceEmailScheduleMID = AcEInvoiceEmailScheduleMID).AttachmentZipFileName = zipPath

                ' The entry name is the bare file name, so the archive has no subfolders. The PDF
                ' is deleted only after it has been added, so a failed add leaves the file on
                ' disk.
                zip.CreateEntryFromFile(pdfPath, Path.GetFileName(pdfPath))
                currentBytes += fileInfo.Length
                File.Delete(pdfPath)
            Next

            ' With no PDFs the loop is skipped, and the single empty archive _1 is closed, which
            ' gives OutputZipCount 1.
            zip.Dispose()
            OutputZipCount = zipIndex

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message.ToString)
            ' Disposing after an error finishes the current archive with the entries added so far;
            ' PDFs already moved and deleted are not restored.
            zip.Dispose()

        Finally

            ' Skips closing when the connection was never opened because the folder had no PDFs.
            If myConnection.State <> ConnectionState.Closed Then
                myConnection.Close()
            End If

        End Try

    End Sub

End Class

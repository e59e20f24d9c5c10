' Runs the e-invoice task that turns queued consolidate-generate requests into consolidated
' documents for the current company. DoSyncData calls DoGenerateEInvoiceConsolidateInvoice, which
' reads the pending queue and the company's consolidation and threshold settings once, then
' handles each queue row in turn. For each row it marks the row Processing, finds the month range
' for its YearMonthID, and loads that document type's settings through DoInitData. It then calls
' the generate stored procedure, writes the final status and adds a task log entry. DoInitData
' fills shared public properties that the loop reads straight after the call, so DoInitData must
' run before the flow is chosen. One SqlConnection is closed at the end of each row and reopened
' at the start of the next.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows.Forms
Imports SmartAccLibrary

Public Class SmartEInvoiceTaskRun_EINVOICE_CONSOLIDATE_GENERATE
    Inherits SmartEInvoiceTaskBase

    Private myConnection As New SqlConnection

    ' ====================================================================
    ' INITIALISE DATA
    ' ====================================================================

    '-------------------------------------------------------------------------------------------------
    ' Local Variable
    '-------------------------------------------------------------------------------------------------
    Public Property DocumentTypeID As String
    ''' <summary>
    ''' Set by DoInitData from a "Y" column value; when True, the loop sends "Ready to Submit" to
    ''' the stored procedure instead of the configured flow.
    ''' </summary>
    Public Property IsEnableAutoReadyToSubmit As Boolean
    Public Property IsEnableAutoSubmit As Boolean
    Public Property AcEInvoiceDocumentTypeID As String
    Public Property AcEInvoiceDocumentTypeDesc As String
    ''' <summary>
    ''' Flow passed to the generate procedure for the current row unless IsEnableAutoReadyToSubmit
    ''' overrides it. DoInitData overwrites it for every row.
    ''' </summary>
    Public Property AcEInvoiceDocumentFlowID As String
    '-------------------------------------------------------------------------------------------------

    Dim FIsRecordFound As Boolean

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()

        ' Assigned in the constructor so the task identifier is already set before RunProcess is
        ' called.
        Me.AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_CONSOLIDATE_GENERATE

    End Sub

    ''' <summary>
    ''' Runs the base sync step first, then the consolidate generation.
    ''' </summary>
    Protected Overrides Sub DoSyncData()

        MyBase.DoSyncData()

        DoGenerateEInvoiceConsolidateInvoice()

    End Sub

    ''' <summary>
    ''' Processes every pending queue row for AcCompanyID. A failure inside one row is recorded on
    ''' that row and the loop goes on. A failure outside the per-row block, such as in the queue
    ''' read or the settings read, ends the whole run and marks SyncStatus Failed.
    ''' </summary>
    Private Sub DoGenerateEInvoiceConsolidateInvoice()

        lblProgress.Text = "Processing Generate E-Invoice Consolidate Invoices..."
        DoAddLog_InvokeIfRequired(lblProgress.Text)
        ' Lets the form repaint the progress label while this long loop runs on the UI thread.
        Application.DoEvents()

        Dim n_SqlConn As New SqlConnection(myDBConnection.DBConnectionString)

        ' One timestamp string for the whole run, passed to every AddToTaskLog call so all entries
        ' from this run share it.
        Dim lExecDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim n_No As Integer = 0
        Dim n_Success As Boolean = False
        Dim n_Remark As String = String.Empty
        Dim n_FromDateTime As Date = Now
        Dim n_ToDateTime As Date = Now
        ' Fixed user name used for the status updates, the document-setting lookup and the stored
        ' procedure.
        Dim n_AcUserID As String = "Process Manager"
        Dim n_AcCompanyID As String = AcCompanyID

        Try
            ' The queue is read through myDBConnection before n_SqlConn is opened. Status updates
            ' also use myDBConnection, so they do not depend on n_SqlConn.
            Dim dtQueue As DataTable = SmartEInvoiceLib.GetEInvoiceTransaction_PendingGenerateDocument(AcCompanyID, myDBConnection)

            Dim n_TotalTask As Integer = dtQueue.Rows.Count
            Dim n_CurrentTask As Integer = 0

            n_SqlConn.Open()

            lblProgress.Text = String.Format("Total pending consolidate generate tasks: {0}", n_TotalTask)
            DoAddLog_InvokeIfRequired(lblProgress.Text)
            Application.DoEvents()

            If n_TotalTask = 0 Then
                lblProgress.Text = "No pending consolidate generate tasks found."
                DoAddLog_InvokeIfRequired(lblProgress.Text)
                Application.DoEvents()
                ' Returning here still runs the outer Finally, which disposes n_SqlConn. No task
                ' log entry is written when the queue is empty.
                Exit Sub
            End If

            ' ==========================================================================================================
            ' Resolve parameters from company setting
            ' ==========================================================================================================
            Dim n_Command = New SymeTra("SELECT EInvoiceMYSConsolidateMethod, EInvoiceMYSConsolidateByDocumentRecordPerBatch, IsEnableEInvoiceMYSThresholdMandatory, EInvoiceMYSThresholdMandatoryEffectiveDate, EInvoiceMYSThresholdMandatory FROM AcCompanySystemSetting WHERE AcCompanyID = @AcCompanyID#s")
            n_Command.SetParameter("AcCompanyID", n_AcCompanyID, True)
            Dim dtAcCompanySystemSetting As DataTable = n_Command.ExecuteDataTable(n_SqlConn)

            ' A missing settings row throws into the outer Catch, so no queue row is processed.
            If dtAcCompanySystemSetting.Rows.Count = 0 Then
                Throw New Exception("Company setting not found.")
            End If

            Dim n_EInvoiceMYSConsolidateMethod As String = dtAcCompanySystemSetting.Rows(0).Item("EInvoiceMYSConsolidateMethod").ToString()
            ' Convert.ToInt32, ToDateTime and ToDecimal throw on DBNull, so a null in any of these
            ' settings columns also aborts the run before the first row.
            Dim n_EInvoiceMYSConsolidateByDocumentRecordPerBatch As Integer = Convert.ToInt32(dtAcCompanySystemSetting.Rows(0).Item("EInvoiceMYSConsolidateByDocumentRecordPerBatch"))

            ' Kept as the raw column text and passed unchanged to the stored procedure.
            Dim n_IsEnableEInvoiceMYSThresholdMandatory As String = dtAcCompanySystemSetting.Rows(0).Item("IsEnableEInvoiceMYSThresholdMandatory").ToString()
            Dim n_EInvoiceMYSThresholdMandatoryEffectiveDate As Date = Convert.ToDateTime(dtAcCompanySystemSetting.Rows(0).Item("EInvoiceMYSThresholdMandatoryEffectiveDate"))
            Dim n_EInvoiceMYSThresholdMandatory As Decimal = Convert.ToDecimal(dtAcCompanySystemSetting.Rows(0).Item("EInvoiceMYSThresholdMandatory"))

            For Each dr As DataRow In dtQueue.Rows

                ' n_No is the sequence number for the task log. The outer Catch logs whatever
                ' value it had reached.
                n_No = n_No + 1
                n_CurrentTask = n_CurrentTask + 1

                ' The per-row Finally closes the connection, so every row after the first reopens
                ' it here. On the first row it is already open.
                If n_SqlConn IsNot Nothing AndAlso n_SqlConn.State = ConnectionState.Closed Then
                    n_SqlConn.Open()
                End If

                Dim AcEInvoiceConsolidateGenerateID As String = dr("AcEInvoiceConsolidateGenerateID").ToString()
                Dim YearMonthID As Integer = Convert.ToInt32(dr("YearMonthID"))
                Dim AcLocationID As String = dr("AcLocationID").ToString()
                Dim DocumentType As String = dr("DocumentType").ToString()

                lblProgress.Text = String.Format("Processing task: YearMonthID={0}, Location={1}, DocumentType={2} [{3}/{4}]",
                                                 YearMonthID, AcLocationID, DocumentType, n_CurrentTask, n_TotalTask)
                DoAddLog_InvokeIfRequired(lblProgress.Text)
                Application.DoEvents()

                Dim sbLog As New StringBuilder()
                Dim taskStartDateTime As DateTime = Now
                Dim taskEndDateTime As DateTime = Now
                Dim taskStatus As String = "Processing"

                ' The per-row Try keeps one bad row from stopping the others. Its Catch records
                ' the error in sbLog and sets taskStatus to "Failed" for the final update.
                Try
                    ' ==========================================================================================================
                    ' Mark task as Processing
                    ' ==========================================================================================================
                    If Not SmartEInvoiceLib.DoAcEInvoiceTransactionM_GenerateDocument_Update(
                        AcEInvoiceConsolidateGenerateID,
                        "Processing",
                        String.Empty,
                        n_AcUserID,
                        taskStartDateTime,
                        taskStartDateTime,
                        myDBConnection) _
                    Then
                        ' If the Processing update fails, the row goes to Catch. Finally then
                        ' still tries to write "Failed".
                        Throw New Exception(String.Format("Unable to mark consolidate task {0} as Processing.", AcEInvoiceConsolidateGenerateID))
                    End If

                    ' ==========================================================================================================
                    ' Resolve EInvoiceProcessMonthFrom/To from YearMonthID
                    ' ==========================================================================================================
                    Dim n_Command9 As New SymeTra("SELECT TOP 1 EInvoiceProcessMonthFrom, EInvoiceProcessMonthTo FROM AcEInvoiceProcessProfileD WHERE YearMonthID = @YearMonthID#n AND AcCompanyID = @AcCompanyID#s")
                    n_Command9.SetParameter("YearMonthID", YearMonthID)
                    n_Command9.SetParameter("AcCompanyID", n_AcCompanyID, True)

                    Dim dtProcessProfileD As DataTable = n_Command9.ExecuteDataTable(n_SqlConn)

                    ' With no profile row for this YearMonthID and company, the row fails and the
                    ' loop moves on.
                    If dtProcessProfileD.Rows.Count = 0 Then
                        Throw New Exception(String.Format("No process profile found for YearMonthID: {0}", YearMonthID))
                    End If

                    Dim n_EInvoiceProcessMonthFrom As Date = Convert.ToDateTime(dtProcessProfileD.Rows(0).Item("EInvoiceProcessMonthFrom"))
                    Dim n_EInvoiceProcessMonthTo As Date = Convert.ToDateTime(dtProcessProfileD.Rows(0).Item("EInvoiceProcessMonthTo"))

                    ' ==========================================================================================================
                    ' Initial Document Flow
                    ' ==========================================================================================================
                    Dim processDocumentFlowID As String = "Open"

                    ' ==========================================================================================================
                    ' Initialise parameter from AcEInvoiceDocumentSetting
                    ' ==========================================================================================================
                    If DocumentType = "Cash Sales" Then
                        ' Each of the four supported queue DocumentType values maps to a
                        ' consolidated document type name used as the setting key. For example,
                        ' "Customer Credit Note" maps to "Consolidated Credit Note (CCN)". Any
                        ' other value fails the row.
                        Call Me.DoInitData("Consolidated Invoice (CS)", n_AcUserID, n_SqlConn)
                    ElseIf DocumentType = "Customer Invoice" Then
                        Call Me.DoInitData("Consolidated Invoice (CINV)", n_AcUserID, n_SqlConn)
                    ElseIf DocumentType = "Customer Credit Note" Then
                        Call Me.DoInitData("Consolidated Credit Note (CCN)", n_AcUserID, n_SqlConn)
                    ElseIf DocumentType = "Customer Debit Note" Then
                        Call Me.DoInitData("Consolidated Debit Note (CDN)", n_AcUserID, n_SqlConn)
                    Else
                        Throw New Exception(String.Format("Unsupported consolidate document type: {0}", DocumentType))
                    End If

                    ' Worked case: a setting row with flow "Open" and IsEnableAutoReadyToSubmit
                    ' "Y" sends "Ready to Submit". With no setting row for CCN, the defaults send
                    ' "Not Applicable", because the default auto flag is False.
                    processDocumentFlowID = Me.AcEInvoiceDocumentFlowID
                    If IsEnableAutoReadyToSubmit Then
                        processDocumentFlowID = "Ready to Submit"
                    End If

                    ' ==========================================================================================================
                    ' Call Generate Consolidate Invoice SP
                    ' ==========================================================================================================
                    Using n_SqlCmd As New SqlCommand("pfEInvoiceGenerateConsolidateInvoice_Generate", n_SqlConn)
                        n_SqlCmd.CommandType = CommandType.StoredProcedure
                        ' 3600 seconds, which is one hour, so a large month range can finish
                        ' without the command timing out.
                        n_SqlCmd.CommandTimeout = 3600

                        With n_SqlCmd.Parameters
                            .AddWithValue("AcLocationID", AcLocationID)
                            ' Always "AR", because every supported document type here is a
                            ' customer-side document.
                            .AddWithValue("DocumentSource", "AR")
                            .AddWithValue("DocumentType", DocumentType)
                            .AddWithValue("YearMonthID", YearMonthID)
                            .AddWithValue("DateFrom", n_EInvoiceProcessMonthFrom)
                            .AddWithValue("DateTo", n_EInvoiceProcessMonthTo)
                            .AddWithValue("AcUserID", n_AcUserID)
                            .AddWithValue("AcEInvoiceDocumentFlowID", processDocumentFlowID)
                            .AddWithValue("ConsolidateMethod", n_EInvoiceMYSConsolidateMethod)
                            ' The company's records-per-batch setting is sent under the
                            ' procedure's daily-consolidate parameter name.
                            .AddWithValue("DailyConsolidate_DocumentPerBatch", n_EInvoiceMYSConsolidateByDocumentRecordPerBatch)
                            .AddWithValue("IsEnableEInvoiceMYSThresholdMandatory", n_IsEnableEInvoiceMYSThresholdMandatory)
                            .AddWithValue("EInvoiceMYSThresholdMandatoryEffectiveDate", n_EInvoiceMYSThresholdMandatoryEffectiveDate)
                            .AddWithValue("EInvoiceMYSThresholdMandatory", n_EInvoiceMYSThresholdMandatory)
                        End With

                        ' No result is read. The row counts as successful only if the procedure
                        ' raises no exception.
                        n_SqlCmd.ExecuteNonQuery()
                    End Using

                    sbLog.AppendLine("Generate consolidate invoice completed successfully.")
                    ' n_Success is shared across the loop and overwritten for each row, so it
                    ' reflects the current row when the log entry is added.
                    n_Success = True
                    taskStatus = "Completed"

                    lblProgress.Text = String.Format("Task completed: YearMonthID={0}, Location={1}, DocumentType={2}", YearMonthID, AcLocationID, DocumentType)
                    DoAddLog_InvokeIfRequired(lblProgress.Text)
                    Application.DoEvents()

                Catch ex As Exception
                    n_Success = False
                    taskStatus = "Failed"
                    sbLog.AppendLine(String.Format("Error: {0}", ex.Message))
                    lblProgress.Text = String.Format("Task failed: YearMonthID={0}, Location={1}, DocumentType={2}. Error: {3}",
                                                     YearMonthID, AcLocationID, DocumentType, ex.Message)
                    DoAddLog_InvokeIfRequired(lblProgress.Text)
                    Application.DoEvents()
                Finally
                    ' Runs after success or failure. It writes the final status, the trimmed log
                    ' text and the row's start and end times.
                    taskEndDateTime = Now

                    Try
                        If Not SmartEInvoiceLib.DoAcEInvoiceTransactionM_GenerateDocument_Update(
                            AcEInvoiceConsolidateGenerateID,
                            taskStatus,
                            sbLog.ToString().Trim(),
                            n_AcUserID,
                            taskStartDateTime,
                            taskEndDateTime,
                            myDBConnection) _
                        Then
                            Throw New Exception(String.Format("Unable to update consolidate task {0} to {1}.", AcEInvoiceConsolidateGenerateID, taskStatus))
                        End If
                    Catch ex As Exception
                        ' A failed final update marks the whole sync Failed but does not stop the
                        ' loop. The row's task log entry is still added below.
                        SyncStatus = SyncStatusEnum.Failed
                        SyncErrorLog.AppendLine(String.Format("Unable to finalize consolidate task {0}: {1}", AcEInvoiceConsolidateGenerateID, ex.Message))
                        ' The whole accumulated SyncErrorLog is logged, so earlier messages are
                        ' repeated each time this runs.
                        DoAddLog_InvokeIfRequired(SyncErrorLog.ToString)
                    End Try

                    If n_SqlConn IsNot Nothing AndAlso n_SqlConn.State = ConnectionState.Open Then
                        ' Closed after every row. The check at the top of the loop reopens it for
                        ' the next row.
                        n_SqlConn.Close()
                    End If
                End Try

                ' The row's log text becomes the task log remark. It is the success line or the
                ' error message.
                n_Remark = sbLog.ToString()
                n_ToDateTime = Now
                ' Each duration runs from this task's own start, so it covers that task alone.
                Dim n_TimeDifference = n_ToDateTime - taskStartDateTime

                ' ================================================================================================
                ' Update Task Log
                ' ================================================================================================
                Call Me.AddToTaskLog(lExecDate, n_No, n_Success, n_Remark,
                                     String.Empty,
                                     String.Empty,
                                     String.Empty,
                                     String.Empty,
                                     0,
                                     String.Empty,
                                     String.Empty,
                                     taskStartDateTime,
                                     n_ToDateTime,
                                     Convert.ToInt64(n_TimeDifference.TotalMilliseconds))
            Next

            ' Reached only after every queue row has been attempted, whatever each row's outcome.
            lblProgress.Text = String.Format("Generate Consolidate Invoice process completed. Total: {0}", n_TotalTask)
            DoAddLog_InvokeIfRequired(lblProgress.Text)
            Application.DoEvents()

        Catch ex As Exception
            ' Only failures outside the per-row Try arrive here. Examples are the queue or
            ' settings reads, the settings conversions, or an exception raised while adding a task
            ' log entry.
            n_Success = False
            lblProgress.Text = String.Format("Error in Generate Consolidate Invoice process: {0}", ex.Message)
            DoAddLog_InvokeIfRequired(lblProgress.Text)
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()

            ' ================================================================================================
            ' Update Task Log
            ' ================================================================================================
            n_ToDateTime = Now
            ' Measured from method start rather than from a row. For example, a start at
            ' 10:00:00.000 and an error at 10:00:02.500 log 2500 ms.
            Dim n_TimeDifference = n_ToDateTime - n_FromDateTime
            Call Me.AddToTaskLog(lExecDate, n_No, n_Success, n_Remark,
                                 String.Empty,
                                 String.Empty,
                                 String.Empty,
                                 String.Empty,
                                 0,
                                 String.Empty,
                                 String.Empty,
                                 n_FromDateTime,
                                 n_ToDateTime,
                                 Convert.ToInt64(n_TimeDifference.TotalMilliseconds))
        Finally
            ' Runs on every exit path, including the early return for an empty queue. Close is
            ' called only when needed before Dispose.
            If n_SqlConn IsNot Nothing Then
                If n_SqlConn.State <> ConnectionState.Closed Then
                    n_SqlConn.Close()
                End If
                n_SqlConn.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Loads the e-invoice settings for a consolidated document type name and user into the class
    ''' properties. It takes the first row the procedure returns, or fixed defaults if it returns
    ''' none. Callers read the properties right after, so each call replaces the previous row's
    ''' values.
    ''' </summary>
    Sub DoInitData(ByVal paramDocumentTypeID As String, ByVal paramAcUserID As String, ByVal paramMyConnection As SqlConnection)

        Dim n_Command = New SymeTra("EXEC pfGetAcEInvoiceDocumentSettingByDocumentTypeAndUser @DocumentTypeID#s, @AcUserID#s")
        n_Command.SetParameter("DocumentTypeID", paramDocumentTypeID, True)
        n_Command.SetParameter("AcUserID", paramAcUserID, True)
        Dim dt As DataTable = n_Command.ExecuteDataTable(paramMyConnection)

        If dt.Rows.Count > 0 Then

            FIsRecordFound = True

            DocumentTypeID = dt.Rows(0).Item("DocumentTypeID").ToString()

            ' The comparison is exact and case-sensitive. "y", any other text, or DBNull, which
            ' ToString turns into an empty string, all give False.
            If dt.Rows(0).Item("IsEnableAutoReadyToSubmit").ToString().Equals("Y") Then
                IsEnableAutoReadyToSubmit = True
            Else
                IsEnableAutoReadyToSubmit = False
            End If

            If dt.Rows(0).Item("IsEnableAutoSubmit").ToString().Equals("Y") Then
                IsEnableAutoSubmit = True
            Else
                IsEnableAutoSubmit = False
            End If

            AcEInvoiceDocumentTypeID = dt.Rows(0).Item("AcEInvoiceDocumentTypeID").ToString()
            AcEInvoiceDocumentTypeDesc = dt.Rows(0).Item("AcEInvoiceDocumentTypeDesc").ToString()
            AcEInvoiceDocumentFlowID = dt.Rows(0).Item("AcEInvoiceDocumentFlowID").ToString()

        Else

            FIsRecordFound = False

            ' Value when Record not found
            DocumentTypeID = paramDocumentTypeID

            ' Default values: the CS and CINV names get type "01" with flow "Open". The
            ' credit-note and debit-note names get "NA" and "Not Applicable". Both branches leave
            ' the auto flags False.
            If paramDocumentTypeID.Equals("Consolidated Invoice (CS)") Or paramDocumentTypeID.Equals("Consolidated Invoice (CINV)") Then
                IsEnableAutoReadyToSubmit = False
                IsEnableAutoSubmit = False
                AcEInvoiceDocumentTypeID = "01"
                AcEInvoiceDocumentTypeDesc = "Invoice"
                AcEInvoiceDocumentFlowID = "Open"
            Else
                IsEnableAutoReadyToSubmit = False
                IsEnableAutoSubmit = False
                AcEInvoiceDocumentTypeID = "NA"
                AcEInvoiceDocumentTypeDesc = "Not Applicable"
                AcEInvoiceDocumentFlowID = "Not Applicable"
            End If

        End If

    End Sub

End Class

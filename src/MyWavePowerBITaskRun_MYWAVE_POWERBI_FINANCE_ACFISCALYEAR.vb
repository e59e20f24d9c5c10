' Sends one batch of AcFiscalYear data to the finance API for the current project and records the
' result. DoSyncData runs the base step, then fetches a JSON body and a row count from
' DoGet_AcFiscalYear_RequestBody. It deserializes the body into a typed request and posts it
' through a MyWavePowerBI_API_Manager built from the stored credentials, with progress shown on
' the label and run log. The call's Boolean result drives the closing label, Me.SyncStatus and the
' AddToTaskLog row. Anything that throws is logged as a failure by the Catch. The constructor sets
' the task id before any run.
Imports CsvHelper
Imports Newtonsoft.Json
Imports SmartAccLibrary

Public Class MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACFISCALYEAR
    Inherits MyWavePowerBITaskBase
    Private myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection


    ''' <summary>
    ''' Forwards the trigger method to the base run, adding nothing.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As MyWavePowerBITaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub


    Public Sub New()
        ' The task id is set here so the base class has it before RunProcess or DoSyncData run.
        Me.AcMyWavePowerBITaskMID = MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACFISCALYEAR
    End Sub

    ''' <summary>
    ''' Logs once at the end of the Try whatever the API answered, or once in the Catch if an
    ''' exception stops the run early.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()

        ' A millisecond-precision start time recorded before any work, used as the run's start in
        ' the log.
        Dim SQLStartDatetime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff") '2024-01-25 01:41:06.217
        ' Unchanged anywhere in this method, so the log is passed 0.
        Dim ResponseHTTPStatusCode As Integer = 0
        Dim SyncStatus As Boolean = False
        Dim ErrMsg As String = String.Empty

        Dim MyRequestBody As String = String.Empty
        Dim MyResponseBody As String = String.Empty

        ' Starts as a blank reply so the Catch can log its fields even if the API was never
        ' reached.
        Dim MyWavePowerBI_ResponseObj As New MyWavePowerBI_API_Response


        Try
            Dim TaskSQLErrMessage As String = String.Empty

            'GET JSON REQUEST BODY STRING
            '-----------------------------------------------
            Dim QueryRecordCount As Integer = 0
            ' The builder reports failure through a False return and TaskSQLErrMessage. Throwing
            ' makes that message the logged failure and sets the status to Failed.
            If Me.DoGet_AcFiscalYear_RequestBody(Me.AcMyWavePowerBIProjectMID,
                                           MyRequestBody, QueryRecordCount,
                                           TaskSQLErrMessage) = False Then
                'DO NOT USE "finally"...
                'This solve the SGAccessError problem. To explain: the progress bar does not stop and continues keep on running
                '--------------------------------------------------------------------------------------------------------------------
                Throw New Exception(TaskSQLErrMessage)
            End If

            Dim MyWavePowerBI_AcFiscalYear_Request As MyWavePowerBI_FinanceAPI_AcFiscalYear_Request
            ' A body that is not valid JSON for this request type throws here. MyRequestBody,
            ' already filled, is still logged by the Catch.
            MyWavePowerBI_AcFiscalYear_Request = JsonConvert.DeserializeObject(Of MyWavePowerBI_FinanceAPI_AcFiscalYear_Request)(
               MyRequestBody)

            'VALIDATE CREDENTIALS
            '-----------------------------------------------
            Dim MYWAVE_POWERBI_FINANCEAPIManagerObj As New MyWavePowerBI_API_Manager(Me.MyMyWavePowerBI_API_Credentials)

            'CALL API
            '-----------------------------------------------
            Me.lblProgress.Text = String.Format("Uploading data...[{0} records]", QueryRecordCount.ToString("n0"))
            ' For 1250 rows the label shows "Uploading data...[1,250 records]" under an en-US
            ' culture, because "n0" groups digits with no decimals. The line is also logged.
            Me.DoAddLog(Me.lblProgress.Text)
            ' Pumps window messages so the label redraws while the UI thread is occupied.
            Application.DoEvents()

            Dim ResponseObj As New MyWavePowerBI_API_Response
            Dim ErrorMessage As String = String.Empty
            ' SyncStatus is replaced by the call's return value. ResponseObj and ErrorMessage are
            ' given to the call to fill with the reply and error text.
            SyncStatus = MYWAVE_POWERBI_FINANCEAPIManagerObj.CallApi(MyWavePowerBI_AcFiscalYear_Request, SyncStatus,
                                                          ResponseObj, ErrorMessage)
            ' Captured immediately so later exceptions still log the real reply fields rather than
            ' the blank start object.
            MyWavePowerBI_ResponseObj = ResponseObj
            If SyncStatus = True Then
                Me.lblProgress.Text = String.Format("Success...")
                Me.DoAddLog(Me.lblProgress.Text)
                Application.DoEvents()
            Else

                ' A reason and an exception text are checked independently. When both exist, both
                ' reach the log, and the label shows the exception text last.
                If ResponseObj.reason IsNot Nothing Then
                    Me.lblProgress.Text = String.Format("Failed. Reason: {0}", ResponseObj.reason)
                    Me.DoAddLog(Me.lblProgress.Text)
                    Application.DoEvents()
                End If
                If ErrorMessage <> String.Empty Then
                    Me.lblProgress.Text = String.Format("Failed. Exception: {0}", ErrorMessage)
                    Me.DoAddLog(Me.lblProgress.Text)
                    Application.DoEvents()
                End If
            End If

            ' Serialized on both success and failure so the log row keeps the full reply.
            MyResponseBody = JsonConvert.SerializeObject(ResponseObj, Formatting.Indented)
            ' Resets the master progress bar after the upload returns.
            Me.pbarMaster.Properties.Maximum = 0
            Me.pbarMaster.Position = 0
            ' Reached whether or not the upload succeeded. The task log and Me.SyncStatus record
            ' the result of the upload call, and its failure details show in the progress
            ' messages and the response body.
            Me.lblProgress.Text = If(SyncStatus, "Process completed.", "Process completed with errors.")
            Application.DoEvents()

            'Setup sync status
            '-----------------------------------------------
            Me.SyncStatus = If(SyncStatus, MyWavePowerBITaskBase.SyncStatusEnum.Success,
                               MyWavePowerBITaskBase.SyncStatusEnum.Failed)

            'DO NOT USE "finally"...
            'This solve the SGAccessError problem. To explain: the progress bar does not stop and continues keep on running
            '--------------------------------------------------------------------------------------------------------------------
            Me.AddToTaskLog(SQLStartDatetime, ResponseHTTPStatusCode, SyncStatus, Me.lblProgress.Text,
                                Me.MyMyWavePowerBI_API_Credentials.APIEndPoint,
                                MyRequestBody, MyResponseBody,
                                MyWavePowerBI_ResponseObj.status, MyWavePowerBI_ResponseObj.message,
                                MyWavePowerBI_ResponseObj.api, MyWavePowerBI_ResponseObj.reason,
                                MyWavePowerBI_ResponseObj.errorCode, MyWavePowerBI_ResponseObj.developerMessage)

        Catch MyException As Exception
            ' Handles every exception from the Try. The run is marked Failed, the message is added
            ' to SyncErrorLog, and it is logged in place of the label text.
            SyncStatus = False
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(MyException.Message)
            Me.SyncStatus = MyWavePowerBITaskBase.SyncStatusEnum.Failed
            Application.DoEvents()

            'DO NOT USE "finally"...
            'This solve the SGAccessError problem. To explain: the progress bar does not stop and continues keep on running
            '--------------------------------------------------------------------------------------------------------------------
            Me.AddToTaskLog(SQLStartDatetime, ResponseHTTPStatusCode, SyncStatus, MyException.Message,
                                Me.MyMyWavePowerBI_API_Credentials.APIEndPoint,
                                MyRequestBody, MyResponseBody,
                                MyWavePowerBI_ResponseObj.status, MyWavePowerBI_ResponseObj.message,
                                MyWavePowerBI_ResponseObj.api, MyWavePowerBI_ResponseObj.reason,
                                MyWavePowerBI_ResponseObj.errorCode, MyWavePowerBI_ResponseObj.developerMessage)

        End Try
    End Sub

End Class

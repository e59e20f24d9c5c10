' Uploads the fiscal year data to the finance API and logs the result, following the same build,
' deserialize, call and log sequence as the other finance tasks. DoGet_AcFiscalYear_RequestBody
' returns the JSON body and its expected record count. The API manager sends the typed request and
' reports success as a Boolean. Here the record count and the final label depend on that result,
' so a failed upload is logged with zero records and the text "Process completed with errors.".
' The base class supplies the project ID, credentials, progress controls and logging helpers.
Imports Newtonsoft.Json
Imports System.Data.SqlClient

''' <summary>
''' Integration AcFiscalYear to MyWavePowerBI
''' </summary>
''' <remarks></remarks>
Public Class MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACFISCALYEAR
    Inherits MyWavePowerBITaskBase

    Dim myConnection As New SqlConnection
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' The fiscal year task enum value is assigned here and identifies the instance.
        Me.AcMyWavePowerBITaskMID = IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACFISCALYEAR
    End Sub
    ''' <summary>
    ''' All locals are declared before Try so both log calls can read them, whichever path is taken.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        'Remember call classses init and setdatabase
        MyBase.DoSyncData()

        'Stating point
        'Some pre-settings, eg: Start date, Number of records
        Dim tempAcSyncDateTimeStart As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' The count remains 0 unless the upload succeeds, so both the exception path and a failed
        ' upload log zero records.
        Dim tempRecordCount As Integer = 0
        Dim tempIsSuccess As Boolean = False
        Dim tempExceptionMessage As String = String.Empty

        Dim tempRequestBodyMessage As String = String.Empty
        Dim tempResponseJsonMessage As String = String.Empty

        Dim tempResponseBodyMessage As New MyWavePowerBI_API_Response

        Try


            '-------------------------------- To modify --------------------------------
            '1.Get the data from the source

            '2.Upload the data to the cloud mandatory data platform

            '3.Post upload operation, if required

            'STEP1: Generate the request data source
            ' - use Newtonsoft.Json instead of custom json text
            '1) Define Ac Request Object and assign value


            Dim tempErrorMessage As String = String.Empty
            Dim tempExpectedRecord As Integer = 0
            ' A False return throws with the helper's message and skips the upload entirely.
            If DoGet_AcFiscalYear_RequestBody(Me.AcMyWavePowerBIProjectMID, tempRequestBodyMessage, tempExpectedRecord, tempErrorMessage) = False Then
                Throw New Exception(tempErrorMessage)
            End If

            ' A body that does not match the fiscal year request type throws here and is handled
            ' by the catch block.
            Dim myMyWavePowerBI_FinanceAPI_Request = JsonConvert.DeserializeObject(Of MyWavePowerBI_FinanceAPI_AcFiscalYear_Request)(tempRequestBodyMessage)

            'STEP3: Create REST API object
            Dim myMyWavePowerBI_API_Mgr = New MyWavePowerBI_API_Manager(Me.MyMyWavePowerBI_API_Credentials)

            ' The expected count is shown before the upload even though it is logged only if the
            ' upload succeeds; 2500 shows as 2,500 under a comma-grouping culture.
            lblProgress.Text = String.Format("Uploading data...[{0} records]", tempExpectedRecord.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()


            '-------------------------------- To modify --------------------------------
            Dim tempReturnResponse As MyWavePowerBI_API_Response = New MyWavePowerBI_API_Response()

            Dim tempCallApiErrorMessage As String = String.Empty

            ' The return value of CallApi is what decides the outcome, and the response and error
            ' message it fills are read below.
            tempIsSuccess = myMyWavePowerBI_API_Mgr.CallApi(myMyWavePowerBI_FinanceAPI_Request, tempIsSuccess, tempReturnResponse, tempCallApiErrorMessage)
            ' The response is copied immediately so that both the normal log and the catch block
            ' see the API's fields.
            tempResponseBodyMessage = tempReturnResponse
            If tempIsSuccess Then
                ' The count is recorded only on success, so a failed upload logs 0 even when
                ' records were sent.
                tempRecordCount = tempExpectedRecord
                lblProgress.Text = String.Format("Success...")
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
            Else

                ' The reason and the call's exception text are each logged only if present, and
                ' the later one stays on the label.
                If tempReturnResponse.reason IsNot Nothing Then
                    lblProgress.Text = String.Format("Failed. Reason: {0}", tempReturnResponse.reason)
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()
                End If
                If tempCallApiErrorMessage <> String.Empty Then
                    lblProgress.Text = String.Format("Failed. Exception: {0}", tempCallApiErrorMessage)
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()
                End If

            End If

            'Serialize Json
            tempResponseJsonMessage = JsonConvert.SerializeObject(tempReturnResponse, Formatting.Indented)


            'Syncing result
            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0
            ' The final label depends on the outcome and becomes the log message, so a failed
            ' upload is logged as "Process completed with errors.".
            lblProgress.Text = If(tempIsSuccess, "Process completed.", "Process completed with errors.")
            Application.DoEvents()
            Me.SyncStatus = If(tempIsSuccess, SyncStatusEnum.Success, SyncStatusEnum.Failed)
            '-------------------------------- To modify --------------------------------

            'Update Task Log
            Me.AddToTaskLog(tempAcSyncDateTimeStart, tempRecordCount,
                            tempIsSuccess, lblProgress.Text, Me.MyMyWavePowerBI_API_Credentials.APIEndPoint,
                            tempRequestBodyMessage, tempResponseJsonMessage,
                            tempResponseBodyMessage.status, tempResponseBodyMessage.message, tempResponseBodyMessage.api,
                            tempResponseBodyMessage.reason, tempResponseBodyMessage.errorCode, tempResponseBodyMessage.developerMessage)

        Catch ex As Exception
            ' Exceptions from any earlier step land here; the run is set to Failed, and ex.Message
            ' is both appended to SyncErrorLog and used as the log message.
            tempIsSuccess = False
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            Me.SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()
            '-------------------------------- To modify --------------------------------
            Me.AddToTaskLog(tempAcSyncDateTimeStart, tempRecordCount,
                            tempIsSuccess, ex.Message, Me.MyMyWavePowerBI_API_Credentials.APIEndPoint,
                            tempRequestBodyMessage, tempResponseJsonMessage,
                            tempResponseBodyMessage.status, tempResponseBodyMessage.message, tempResponseBodyMessage.api,
                            tempResponseBodyMessage.reason, tempResponseBodyMessage.errorCode, tempResponseBodyMessage.developerMessage)
        End Try
    End Sub

End Class

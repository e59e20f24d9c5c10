' Uploads location data for one project to the finance API and records the result of the run.
' DoGet_AcLocation_RequestBody builds the JSON body, which is parsed into the typed location
' request and posted through MyWavePowerBI_API_Manager.CallApi, with progress shown on lblProgress
' and in the log. The success path and the Catch block each end in one AddToTaskLog call, so a run
' writes exactly one task-log entry. That entry carries the start time, row count, request and
' response bodies, and response fields. SyncStatus becomes Success or Failed, and failures also
' append their message to SyncErrorLog.
Imports System.Data.SqlClient

Partial Public Class MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACLOCATION
    Inherits MyWavePowerBITaskBase

    Private myConnection As New SqlConnection()

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Tags the instance with its task identifier so the shared base class knows which
        ' integration task it runs.
        Me.AcMyWavePowerBITaskMID = IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACLOCATION
    End Sub

    Private Sub NewMethod()
        MyBase.DoSyncData()
    End Sub

    Protected Overrides Async Sub DoSyncData()
        ' The base DoSyncData runs first, before the start timestamp below is taken.
        Call NewMethod()

        ' The start time is kept as text with millisecond precision because it is passed to the
        ' task log as is.
        Dim strProcessStartDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intTotalRowsFetched As Integer = 0
        Dim boolIsSuccess As Boolean = False

        Dim strRequestException As String = String.Empty
        Dim strRequest_RequestBody As String = String.Empty
        Dim strResponse_ResponseBody As String = String.Empty

        ' This is created up front so the Catch block can read its fields even when the failure
        ' happens before any API call.
        Dim MyMyWavePowerBI_API_Response As New MyWavePowerBI_API_Response

        Try
            Dim strException As String = String.Empty
            Dim intTotalRowsRequestBody As Integer = 0
            ' A False result carries its message out through strException, and the throw sends it
            ' to the Catch block, so intTotalRowsFetched is still 0 in that log entry.
            If DoGet_AcLocation_RequestBody(Me.AcMyWavePowerBIProjectMID, strRequest_RequestBody, intTotalRowsRequestBody, strException) = False Then
                Throw New Exception(strException)
            End If
            intTotalRowsFetched = intTotalRowsRequestBody

            ' The body is parsed from text into the typed request here, and CallApi serializes it
            ' back to JSON when it posts.
            Dim MyMyWavePowerBI_FinanceAPI_AcLocation_Request As MyWavePowerBI_FinanceAPI_AcLocation_Request = Newtonsoft.Json.JsonConvert.DeserializeObject(Of MyWavePowerBI_FinanceAPI_AcLocation_Request)(strRequest_RequestBody)
            Dim MyAPIManager As New MyWavePowerBI_API_Manager(Me.MyMyWavePowerBI_API_Credentials)

            Me.lblProgress.Text = $"Uploading data...[{intTotalRowsRequestBody.ToString("n0")} records]"
            Call DoAddLog(Me.lblProgress.Text)
            ' DoEvents lets the label repaint, because the API call that follows blocks this
            ' thread.
            Application.DoEvents()

            Dim objResponse As New MyWavePowerBI_API_Response

            Dim strRequestException2 As String = String.Empty
            ' CallApi writes the same flag through its ByRef argument and its return value, and
            ' the return value is what is kept.
            boolIsSuccess = MyAPIManager.CallApi(MyMyWavePowerBI_FinanceAPI_AcLocation_Request, boolIsSuccess, objResponse, strRequestException2)
            MyMyWavePowerBI_API_Response = objResponse

            If boolIsSuccess = True Then
                Me.lblProgress.Text = $"Success..."
                Call DoAddLog(Me.lblProgress.Text)
                Application.DoEvents()
            Else
                ' A reply with a reason and a request exception are reported separately, and
                ' either or both may be logged. When both are present, the exception text is what
                ' stays in lblProgress.
                If objResponse.reason Is Nothing = False Then
                    Me.lblProgress.Text = $"Failed. Reason: {objResponse.reason}"
                    Call DoAddLog(Me.lblProgress.Text)
                    Application.DoEvents()
                End If

                If strRequestException2 = String.Empty = False Then
                    Me.lblProgress.Text = $"Failed. Exception: {strRequestException2}"
                    Call DoAddLog(Me.lblProgress.Text)
                    Application.DoEvents()
                End If
            End If

            ' The response is serialized whatever the outcome, so a failed call still logs a body.
            ' After a WebException this is the empty object created above.
            strResponse_ResponseBody = Newtonsoft.Json.JsonConvert.SerializeObject(objResponse, Newtonsoft.Json.Formatting.Indented)

            Me.pbarMaster.Properties.Maximum = Nothing
            Me.pbarMaster.Position = Nothing

            ' The failure is rethrown with the label text, so a message such as "Failed.
            ' Exception: ..." becomes the Catch block's ex.Message and lands in SyncErrorLog and
            ' the task log.
            If boolIsSuccess = False Then Throw New Exception(Me.lblProgress.Text)

            Me.lblProgress.Text = "Process completed."
            Application.DoEvents()

            Me.SyncStatus = SyncStatusEnum.Success

            Call AddToTaskLog(
                strProcessStartDateTime, intTotalRowsFetched, boolIsSuccess, Me.lblProgress.Text,
                Me.MyMyWavePowerBI_API_Credentials.APIEndPoint, strRequest_RequestBody, strResponse_ResponseBody,
                MyMyWavePowerBI_API_Response.status, MyMyWavePowerBI_API_Response.message, MyMyWavePowerBI_API_Response.api, MyMyWavePowerBI_API_Response.reason, MyMyWavePowerBI_API_Response.errorCode, MyMyWavePowerBI_API_Response.developerMessage
                )
        Catch ex As Exception
            ' An exception can arrive after CallApi succeeded, for example from AddToTaskLog
            ' itself, so the flag is forced back to False.
            boolIsSuccess = False

            Me.lblProgress.Text = "Process completed with errors."

            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncStatus = SyncStatusEnum.Failed

            Application.DoEvents()

            Call AddToTaskLog(
                strProcessStartDateTime, intTotalRowsFetched, boolIsSuccess, ex.Message,
                Me.MyMyWavePowerBI_API_Credentials.APIEndPoint, strRequest_RequestBody, strResponse_ResponseBody,
                MyMyWavePowerBI_API_Response.status, MyMyWavePowerBI_API_Response.message, MyMyWavePowerBI_API_Response.api, MyMyWavePowerBI_API_Response.reason, MyMyWavePowerBI_API_Response.errorCode, MyMyWavePowerBI_API_Response.developerMessage
                )
        End Try
    End Sub
End Class

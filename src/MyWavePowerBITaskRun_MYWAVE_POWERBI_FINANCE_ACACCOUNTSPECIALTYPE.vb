' Uploads account special-type data. A body builder on the base class produces the JSON request
' and a record count, the JSON is deserialized into the special-type request, and a
' MyWavePowerBI_API_Manager built from the stored credentials posts it. The Boolean returned by
' CallApi settles the final label, SyncStatus and task-log row, while any thrown exception,
' including a failed build, goes to the catch block. That block marks the run failed and logs the
' exception message.
Imports MyB2bApiLib
Imports MyB2bApiLib.B2bRestClient
Imports MyInvois.PintAPI
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports MyWavePowerBI.Repository
Imports MyWavePowerBI.Repository.FinanceAPI
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports System.Threading.Tasks

Public Class MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE
    Inherits MyWavePowerBITaskBase
    Dim myConnection As New SqlConnection

    Sub New()
        MyBase.New
        ' Assigns the account special-type task enum value to this instance.
        Me.AcMyWavePowerBITaskMID = IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE
    End Sub

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()
        ' The key is the run's start time with milliseconds, in year-month-day and 24-hour form.
        Dim TaskListID As String = DateAndTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim requestSysId As Integer = 0
        Dim status As Boolean = False
        Dim message As String = String.Empty
        Dim requestBodyString As String = String.Empty
        Dim responseString As String = String.Empty
        Dim myWavePowerBI_API_Response As New MyWavePowerBI_API_Response
        Try
            '
            '>>>>>> Get Request Body
            Dim errMessage As String = String.Empty
            Dim uploadCount As Integer = 0
            ' The code relies on this call to fill requestBodyString, uploadCount and errMessage,
            ' all of which are used below.
            Dim getRepsonseOK As Boolean = Me.DoGet_AcAccountSpecialType_RequestBody(Me.AcMyWavePowerBIProjectMID, requestBodyString, uploadCount, errMessage)
            If getRepsonseOK = False Then
                ' A False result from the builder is turned into an exception so that the catch
                ' block logs errMessage and fails the sync.
                Throw New Exception(errMessage)
            End If
            '
            Dim oRequestBody As MyWavePowerBI_FinanceAPI_AcAccountSpecialType_Request = JsonConvert.DeserializeObject(Of MyWavePowerBI_FinanceAPI_AcAccountSpecialType_Request)(requestBodyString)
            Dim pintApi As New MyWavePowerBI_API_Manager(Me.MyMyWavePowerBI_API_Credentials)
            ' With n0, a count such as 40000 is shown as 40,000 under a comma-grouping culture.
            Me.lblProgress.Text = $"Uploading data...[{uploadCount.ToString("n0")} records]"
            Me.DoAddLog(Me.lblProgress.Text)
            Application.DoEvents()
            '
            Dim myWavePowerBI_FinanceAPI_Response As New MyWavePowerBI_API_Response
            Dim requestException As String = String.Empty
            ' The returned Boolean replaces status, which is False going in, and decides success
            ' or failure from here on.
            status = pintApi.CallApi(oRequestBody, status, myWavePowerBI_FinanceAPI_Response, requestException)
            ' Holding the API's response in the outer variable gives the catch block its status,
            ' message and reason fields for the log if anything throws after this call.
            myWavePowerBI_API_Response = myWavePowerBI_FinanceAPI_Response
            If status = True Then
                Me.lblProgress.Text = $"Success..."
                Me.DoAddLog(Me.lblProgress.Text)
                Application.DoEvents()
            Else
                If myWavePowerBI_FinanceAPI_Response.reason IsNot Nothing Then
                    Me.lblProgress.Text = $"Failed. Reason: {myWavePowerBI_FinanceAPI_Response.reason}"
                    Me.DoAddLog(Me.lblProgress.Text)
                    Application.DoEvents()
                End If
                ' This runs regardless of the reason check above, so with both present two lines
                ' are logged and the label shows the exception.
                If requestException <> String.Empty Then
                    Me.lblProgress.Text = $"Failed. Exception: {requestException}"
                    Me.DoAddLog(Me.lblProgress.Text)
                    Application.DoEvents()
                End If
            End If
            '
            'Get Response String
            responseString = JsonConvert.SerializeObject(myWavePowerBI_FinanceAPI_Response, Formatting.Indented)
            '
            Me.pbarMaster.Properties.Maximum = 0
            ' With the maximum already zero, a zero position leaves the progress bar empty for the
            ' finished state.
            Me.pbarMaster.Position = 0
            '
            Me.lblProgress.Text = If(status, "Process completed.", "Process completed with errors.")
            Application.DoEvents()
            ' SyncStatus follows the same Boolean as the label, so a False from CallApi marks the
            ' sync failed without adding to SyncErrorLog.
            Me.SyncStatus = If(status, SyncStatusEnum.Success, SyncStatusEnum.Failed)
            '
            Me.AddToTaskLog(TaskListID, requestSysId, status, Me.lblProgress.Text, Me.MyMyWavePowerBI_API_Credentials.APIEndPoint, requestBodyString, responseString, myWavePowerBI_API_Response.status, myWavePowerBI_API_Response.message, myWavePowerBI_API_Response.api, myWavePowerBI_API_Response.reason, myWavePowerBI_API_Response.errorCode, myWavePowerBI_API_Response.developerMessage)
            '
        Catch ex As Exception
            ' The exception path resets status to False even if CallApi had returned True before
            ' something later threw.
            status = False
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncStatus = SyncStatusEnum.Failed
            ' DoEvents lets the updated label repaint before the task-log row is written.
            Application.DoEvents()
            '>>>>>> Add to Task Log
            Me.AddToTaskLog(TaskListID, requestSysId, status, ex.Message, Me.MyMyWavePowerBI_API_Credentials.APIEndPoint, requestBodyString, responseString, myWavePowerBI_API_Response.status, myWavePowerBI_API_Response.message, myWavePowerBI_API_Response.api, myWavePowerBI_API_Response.reason, myWavePowerBI_API_Response.errorCode, myWavePowerBI_API_Response.developerMessage)
        End Try
    End Sub


End Class

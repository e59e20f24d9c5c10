' Pushes account job finance data to the reporting API. The project's request JSON comes from a
' base-class builder and is parsed into the typed job request. It goes out in a single CallApi
' through MyWavePowerBI_API_Manager, with status lines reaching the user through lblProgress and
' DoAddLog. Afterwards the progress bar is cleared and SyncStatus is set from the call's result.
' AddToTaskLog stores the timing, count, request, reply and response fields, and the Catch block
' writes a parallel entry on any exception.
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Public Class MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB
    Inherits MyWavePowerBITaskBase

    Dim myConnection As New SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub



    Public Sub New()
        MyBase.New
        ' Sets the task value this class stands for before any run starts.
        AcMyWavePowerBITaskMID = MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB
    End Sub

    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()


        Dim tmpStartDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim tmpRecordCount As Integer = 0
        Dim tmpSuccess As Boolean = False
        Dim tmpMessage As String = String.Empty
        Dim tmpRequest As String = String.Empty
        Dim tmpResponse As String = String.Empty

        ' Starts as an empty reply so the Catch block's log call has fields to read even if no API
        ' call was made.
        Dim tmpAPIResponse As New MyWavePowerBI_API_Response

        Try
            Dim tmpMessage2 As String = String.Empty
            Dim tmpRecordCount2 As Integer = 0
            If Not DoGet_AcAccountJob_RequestBody(AcMyWavePowerBIProjectMID, tmpRequest, tmpRecordCount2, tmpMessage2) Then
                Throw New Exception(tmpMessage2)
            End If
            ' Only set after a successful build; an earlier failure is logged with 0 records.
            tmpRecordCount = tmpRecordCount2


            Dim stud1Request = JsonConvert.DeserializeObject(Of MyWavePowerBI_FinanceAPI_AcAccountJob_Request)(tmpRequest)

            ' Create an instance for the web service call.
            Dim tmpMyWavePowerBI_API_Manager As New MyWavePowerBI_API_Manager(MyMyWavePowerBI_API_Credentials)

            lblProgress.Text = String.Format("Uploading data...[{0} records]", tmpRecordCount2.ToString("n0"))
            DoAddLog(lblProgress.Text)
            ' Lets the form repaint the new label text before the blocking API call below.
            Application.DoEvents()
            Dim tmpAPIResponse2 As New MyWavePowerBI_API_Response
            Dim tmpException As String = String.Empty
            ' The call's return value decides success; the passed-in flag starts False, and the
            ' reply and exception text are read back from the other arguments.
            tmpSuccess = tmpMyWavePowerBI_API_Manager.CallApi(stud1Request, tmpSuccess, tmpAPIResponse2, tmpException)
            If tmpSuccess Then
                lblProgress.Text = String.Format("Success...")
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
            Else
                ' A non-null reason from the API is shown first; a later exception text overwrites
                ' the label, but both reach DoAddLog.
                If Not tmpAPIResponse2.reason Is Nothing Then
                    lblProgress.Text = String.Format("Failed. Reason: {0}", tmpAPIResponse2.reason)
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                End If
                If Not tmpException = String.Empty Then
                    lblProgress.Text = String.Format("Failed. Exception: {0}", tmpException)
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()
                End If

            End If
            tmpResponse = JsonConvert.SerializeObject(tmpAPIResponse2, Formatting.Indented)
            ' From here the reply's fields, not the empty placeholder, feed both log calls.
            tmpAPIResponse = tmpAPIResponse2

            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0

            If tmpSuccess Then
                lblProgress.Text = "Process completed."
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
            End If
            Application.DoEvents()
            ' The message logged is the final label text, so a failed call is recorded as Process
            ' completed with errors.
            AddToTaskLog(tmpStartDate, tmpRecordCount, tmpSuccess, lblProgress.Text, MyMyWavePowerBI_API_Credentials.APIEndPoint, tmpRequest, tmpResponse, tmpAPIResponse.status, tmpAPIResponse.message, tmpAPIResponse.api, tmpAPIResponse.reason, tmpAPIResponse.errorCode, tmpAPIResponse.developerMessage)

        Catch ex As Exception
            tmpSuccess = False
            lblProgress.Text = "Process completed with errors."
            ' Exceptions, unlike rejected calls, also accumulate in SyncErrorLog.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()
            AddToTaskLog(tmpStartDate, tmpRecordCount, tmpSuccess, ex.Message, MyMyWavePowerBI_API_Credentials.APIEndPoint, tmpRequest, tmpResponse, tmpAPIResponse.status, tmpAPIResponse.message, tmpAPIResponse.api, tmpAPIResponse.reason, tmpAPIResponse.errorCode, tmpAPIResponse.developerMessage)
        End Try
    End Sub

End Class

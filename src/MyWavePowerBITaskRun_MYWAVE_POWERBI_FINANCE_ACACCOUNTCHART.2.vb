' Sends the account chart finance data to the reporting API in one upload. A base-class helper
' builds the request body as JSON for the current project. That JSON is deserialized into the
' typed chart request and passed to MyWavePowerBI_API_Manager with the shared credentials. Each
' stage reports through lblProgress and DoAddLog, and the result sets SyncStatus. Both the normal
' path and the exception path write an AddToTaskLog entry holding the request, the serialized
' reply and the reply's fields.
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Public Class MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART
    Inherits MyWavePowerBITaskBase

    Dim myConnection As New SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub



    Public Sub New()
        MyBase.New
        AcMyWavePowerBITaskMID = MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART
    End Sub

    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()


        Dim tmpStartDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim tmpRecordCount As Integer = 0
        Dim tmpSuccess As Boolean = False
        Dim tmpMessage As String = String.Empty
        Dim tmpRequest As String = String.Empty
        Dim tmpResponse As String = String.Empty

        ' Created empty up front so the Catch block can read status, reason and the other fields
        ' when failure comes before any API call.
        Dim tmpAPIResponse As New MyWavePowerBI_API_Response

        Try
            Dim tmpMessage2 As String = String.Empty
            Dim tmpRecordCount2 As Integer = 0
            ' A False return turns the helper's message into an exception and jumps to the Catch
            ' block; the request text and count are used only after a True return.
            If Not DoGet_AcAccountChart_RequestBody(AcMyWavePowerBIProjectMID, tmpRequest, tmpRecordCount2, tmpMessage2) Then
                Throw New Exception(tmpMessage2)
            End If
            ' Copied only after the body is built, so a build failure logs a count of 0.
            tmpRecordCount = tmpRecordCount2


            Dim stud1Request = JsonConvert.DeserializeObject(Of MyWavePowerBI_FinanceAPI_AcAccountChart_Request)(tmpRequest)

            ' Create an instance for the web service call.
            Dim tmpMyWavePowerBI_API_Manager As New MyWavePowerBI_API_Manager(MyMyWavePowerBI_API_Credentials)

            ' The n0 format adds group separators and drops decimals, so 12345 shows as 12,345
            ' under an en-US culture.
            lblProgress.Text = String.Format("Uploading data...[{0} records]", tmpRecordCount2.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()
            Dim tmpAPIResponse2 As New MyWavePowerBI_API_Response
            Dim tmpException As String = String.Empty
            ' The returned value replaces tmpSuccess, which is still False when passed in; the
            ' response object and exception text are read afterwards as the call's outputs.
            tmpSuccess = tmpMyWavePowerBI_API_Manager.CallApi(stud1Request, tmpSuccess, tmpAPIResponse2, tmpException)
            If tmpSuccess Then
                lblProgress.Text = String.Format("Success...")
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
            Else
                ' Both checks can fire, leaving the exception text on the label; if neither is set
                ' the label keeps the uploading message.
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
            ' The label text is the logged message here, and a failed upload only sets SyncStatus
            ' without adding to SyncErrorLog.
            AddToTaskLog(tmpStartDate, tmpRecordCount, tmpSuccess, lblProgress.Text, MyMyWavePowerBI_API_Credentials.APIEndPoint, tmpRequest, tmpResponse, tmpAPIResponse.status, tmpAPIResponse.message, tmpAPIResponse.api, tmpAPIResponse.reason, tmpAPIResponse.errorCode, tmpAPIResponse.developerMessage)

        Catch ex As Exception
            tmpSuccess = False
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()
            AddToTaskLog(tmpStartDate, tmpRecordCount, tmpSuccess, ex.Message, MyMyWavePowerBI_API_Credentials.APIEndPoint, tmpRequest, tmpResponse, tmpAPIResponse.status, tmpAPIResponse.message, tmpAPIResponse.api, tmpAPIResponse.reason, tmpAPIResponse.errorCode, tmpAPIResponse.developerMessage)
        End Try
    End Sub


End Class

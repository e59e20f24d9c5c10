' Uploads account special type finance data. A base-class builder returns the project's request
' JSON and record count, and the JSON is turned into the typed special type request.
' MyWavePowerBI_API_Manager sends it with the shared credentials, and steps are reported through
' lblProgress and DoAddLog. A rejected upload is rethrown, so failures in building, parsing or the
' API call all end in the single Catch block. That block marks the run Failed and adds the message
' to SyncErrorLog.
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Public Class MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE
    Inherits MyWavePowerBITaskBase

    Dim myConnection As New SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub



    Public Sub New()
        MyBase.New
        AcMyWavePowerBITaskMID = MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE
    End Sub

    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()


        ' Taken before the request is built so the logged start time covers the whole attempt.
        Dim tmpStartDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim tmpRecordCount As Integer = 0
        Dim tmpSuccess As Boolean = False
        Dim tmpMessage As String = String.Empty
        Dim tmpRequest As String = String.Empty
        Dim tmpResponse As String = String.Empty

        ' Non-null from the start because the Catch block reads its fields even when no reply was
        ' received.
        Dim tmpAPIResponse As New MyWavePowerBI_API_Response

        Try
            Dim tmpMessage2 As String = String.Empty
            Dim tmpRecordCount2 As Integer = 0
            ' False from the builder becomes an exception carrying its message.
            If Not DoGet_AcAccountSpecialType_RequestBody(AcMyWavePowerBIProjectMID, tmpRequest, tmpRecordCount2, tmpMessage2) Then
                Throw New Exception(tmpMessage2)
            End If
            tmpRecordCount = tmpRecordCount2


            Dim stud1Request = JsonConvert.DeserializeObject(Of MyWavePowerBI_FinanceAPI_AcAccountSpecialType_Request)(tmpRequest)

            ' Create an instance for the web service call.
            Dim tmpMyWavePowerBI_API_Manager As New MyWavePowerBI_API_Manager(MyMyWavePowerBI_API_Credentials)

            lblProgress.Text = String.Format("Uploading data...[{0} records]", tmpRecordCount2.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()
            Dim tmpAPIResponse2 As New MyWavePowerBI_API_Response
            Dim tmpException As String = String.Empty
            ' Success comes from the return value; tmpSuccess is only passed in while still False,
            ' and the reply and exception text are read back afterwards.
            tmpSuccess = tmpMyWavePowerBI_API_Manager.CallApi(stud1Request, tmpSuccess, tmpAPIResponse2, tmpException)
            If tmpSuccess Then
                lblProgress.Text = String.Format("Success...")
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
            Else
                ' When both a reason and an exception text exist, the exception text is the one
                ' left on the label.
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
            ' Serialized and assigned before the failure check so the Catch block logs the real
            ' reply rather than the empty one.
            tmpResponse = JsonConvert.SerializeObject(tmpAPIResponse2, Formatting.Indented)
            tmpAPIResponse = tmpAPIResponse2

            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0

            ' The label text at this point, such as Failed. Reason: followed by the reason,
            ' becomes ex.Message, so the Catch block logs that text and appends it to
            ' SyncErrorLog; if neither reason nor exception was set it is still the uploading
            ' message.
            If Not tmpSuccess Then
                Throw New Exception(lblProgress.Text)
            End If

            ' Reached only after a successful upload, so this path always logs success.
            lblProgress.Text = "Process completed."
            Application.DoEvents()
            SyncStatus = SyncStatusEnum.Success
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

' Uploads account department finance data. The base class supplies the request JSON and record
' count for the current project, and the JSON becomes a typed department request.
' MyWavePowerBI_API_Manager then posts it using the stored credentials. Progress text is shown on
' lblProgress, echoed to DoAddLog and painted with Application.DoEvents between steps. SyncStatus
' and an AddToTaskLog entry record the outcome whether the run ends normally or through the Catch
' block.
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Public Class MyWavePowerBITaskRun_MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT
    Inherits MyWavePowerBITaskBase

    Dim myConnection As New SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub



    Public Sub New()
        MyBase.New
        AcMyWavePowerBITaskMID = MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT
    End Sub

    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()


        ' Captured before any work, as fixed-width text with milliseconds, so the log shows when
        ' the attempt began even if it fails at once.
        Dim tmpStartDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim tmpRecordCount As Integer = 0
        Dim tmpSuccess As Boolean = False
        Dim tmpMessage As String = String.Empty
        Dim tmpRequest As String = String.Empty
        Dim tmpResponse As String = String.Empty

        ' Kept non-null so the Catch block can pass its fields to the log when the failure happens
        ' before a reply exists.
        Dim tmpAPIResponse As New MyWavePowerBI_API_Response

        Try
            Dim tmpMessage2 As String = String.Empty
            Dim tmpRecordCount2 As Integer = 0
            ' On a False return the helper's message becomes the exception text logged in Catch.
            If Not DoGet_AcAccountDepartment_RequestBody(AcMyWavePowerBIProjectMID, tmpRequest, tmpRecordCount2, tmpMessage2) Then
                Throw New Exception(tmpMessage2)
            End If
            tmpRecordCount = tmpRecordCount2


            ' Request JSON that cannot be parsed throws here and is logged through the Catch
            ' block.
            Dim stud1Request = JsonConvert.DeserializeObject(Of MyWavePowerBI_FinanceAPI_AcAccountDepartment_Request)(tmpRequest)

            ' Create an instance for the web service call.
            Dim tmpMyWavePowerBI_API_Manager As New MyWavePowerBI_API_Manager(MyMyWavePowerBI_API_Credentials)

            lblProgress.Text = String.Format("Uploading data...[{0} records]", tmpRecordCount2.ToString("n0"))
            DoAddLog(lblProgress.Text)
            Application.DoEvents()
            Dim tmpAPIResponse2 As New MyWavePowerBI_API_Response
            Dim tmpException As String = String.Empty
            ' tmpSuccess goes in as False and is overwritten by the return value; tmpAPIResponse2
            ' and tmpException are then read as the call's results.
            tmpSuccess = tmpMyWavePowerBI_API_Manager.CallApi(stud1Request, tmpSuccess, tmpAPIResponse2, tmpException)
            If tmpSuccess Then
                lblProgress.Text = String.Format("Success...")
                DoAddLog(lblProgress.Text)
                Application.DoEvents()
            Else
                If Not tmpAPIResponse2.reason Is Nothing Then
                    lblProgress.Text = String.Format("Failed. Reason: {0}", tmpAPIResponse2.reason)
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                End If
                ' Checked after the reason, so when both exist the label ends on the exception
                ' text.
                If Not tmpException = String.Empty Then
                    lblProgress.Text = String.Format("Failed. Exception: {0}", tmpException)
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()
                End If

            End If
            ' Stored as indented JSON so the log keeps the whole reply, including on failure.
            tmpResponse = JsonConvert.SerializeObject(tmpAPIResponse2, Formatting.Indented)

            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0

            tmpAPIResponse = tmpAPIResponse2

            ' Both the label and SyncStatus follow the single success flag, and the label text
            ' then becomes the logged message.
            lblProgress.Text = If(tmpSuccess, "Process completed.", "Process completed with errors.")
            Application.DoEvents()
            SyncStatus = If(tmpSuccess, SyncStatusEnum.Success, SyncStatusEnum.Failed)
            AddToTaskLog(tmpStartDate, tmpRecordCount, tmpSuccess, lblProgress.Text, MyMyWavePowerBI_API_Credentials.APIEndPoint, tmpRequest, tmpResponse, tmpAPIResponse.status, tmpAPIResponse.message, tmpAPIResponse.api, tmpAPIResponse.reason, tmpAPIResponse.errorCode, tmpAPIResponse.developerMessage)

        Catch ex As Exception
            tmpSuccess = False
            lblProgress.Text = "Process completed with errors."
            ' Only thrown errors are added to SyncErrorLog; a rejected upload is logged above
            ' without it.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()
            AddToTaskLog(tmpStartDate, tmpRecordCount, tmpSuccess, ex.Message, MyMyWavePowerBI_API_Credentials.APIEndPoint, tmpRequest, tmpResponse, tmpAPIResponse.status, tmpAPIResponse.message, tmpAPIResponse.api, tmpAPIResponse.reason, tmpAPIResponse.errorCode, tmpAPIResponse.developerMessage)
        End Try
    End Sub

End Class

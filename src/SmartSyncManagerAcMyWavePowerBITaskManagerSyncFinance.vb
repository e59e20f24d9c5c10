' Runs the MyWave PowerBI finance account-department task for each active auto-task assignment of
' that task type. It reads the assignments through a stored procedure and builds API credentials
' and an endpoint from each row. It then hands these, together with the shared progress controls
' and error log, to a new MyWavePowerBITaskManager. The first row whose task throws stops the
' loop, its prefixed message is appended to SyncErrorLog, and the method returns False.
Imports System.Data.SqlClient

Partial Public Class SmartSyncManager


    ''' <summary>
    ''' Returns True only when every row's task finished without throwing; with no rows it also
    ''' returns True.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT() As Boolean
        Dim ret As Boolean = False

        Dim dt As New DataTable

        ' This connection serves only the task-list query, since each task manager receives
        ' FAcDBConnection instead.
        Dim acCon As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            acCon.Open()

            Dim selectSQL As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"
            Using aDA As New SqlClient.SqlDataAdapter(selectSQL, acCon)
                aDA.SelectCommand.CommandType = CommandType.StoredProcedure
                aDA.SelectCommand.CommandTimeout = 600
                ' The enum member's name is passed as the task MID, so the procedure receives
                ' "MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT".
                aDA.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT.ToString)
                aDA.Fill(dt)
            End Using

            For Each r As DataRow In dt.Rows
                Dim lAcMyWavePowerBIProjectMID As String = r.Item("AcMyWavePowerBIProjectMID").ToString
                Dim lAcMyWavePowerBITaskMID As String = r.Item("AcMyWavePowerBITaskMID").ToString
                Dim lAcCompanyID As String = r.Item("AcCompanyID").ToString
                ' Convert.ToDateTime throws on a DBNull EffectiveDate, and the outer Catch turns
                ' that into a False result.
                Dim lEffectiveDate As Date = Convert.ToDateTime(r.Item("EffectiveDate"))
                Dim lAcMyWavePowerBIStoreID As String = r.Item("AcMyWavePowerBIStoreID").ToString

                Dim lClientID As String = r.Item("ClientID").ToString
                Dim lClientPassword As String = r.Item("ClientPassword").ToString
                Dim lHostName As String = r.Item("HostName").ToString
                Dim lCompanyUUID As String = r.Item("CompanyUUID").ToString
                Dim lBaseUrl As String = r.Item("BaseUrl").ToString
                Dim lMyWaveFinanceEndPoint As String = r.Item("MyWaveFinanceEndPoint").ToString
                Dim lServiceUrl As String = r.Item("ServiceUrl").ToString

                Dim MyMyWavePowerBI_API_Credentials As New MyWavePowerBI_API_Credentials
                MyMyWavePowerBI_API_Credentials.Username = lClientID
                ' The ClientPassword column value is assigned to Password_Encrypted unchanged.
                MyMyWavePowerBI_API_Credentials.Password_Encrypted = lClientPassword
                MyMyWavePowerBI_API_Credentials.Host = lHostName
                MyMyWavePowerBI_API_Credentials.CompanyUUID = lCompanyUUID
                ' The base URL and finance endpoint are joined directly, and the service URL
                ' follows a slash: base "A", endpoint "B" and service "C" give "AB/C".
                MyMyWavePowerBI_API_Credentials.APIEndPoint = String.Format("{0}{1}/{2}", lBaseUrl, lMyWaveFinanceEndPoint, lServiceUrl)

                Dim myAcMyWavePowerBITaskManager As MyWavePowerBITaskManager = Nothing

                Try
                    ' A new manager is created for each row, so company, project and store
                    ' settings do not carry over from one row to the next.
                    myAcMyWavePowerBITaskManager = New MyWavePowerBITaskManager(Me.FAcDBConnection)

                    myAcMyWavePowerBITaskManager.AcCompanyID = lAcCompanyID

                    myAcMyWavePowerBITaskManager.AcMyWavePowerBIProjectMID = lAcMyWavePowerBIProjectMID
                    myAcMyWavePowerBITaskManager.AcMyWavePowerBIStoreID = lAcMyWavePowerBIStoreID

                    myAcMyWavePowerBITaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    myAcMyWavePowerBITaskManager.lblProgress = lblProgress
                    myAcMyWavePowerBITaskManager.pbarMaster = pbarMaster
                    myAcMyWavePowerBITaskManager.mmProcessLog = mmProcessLog
                    myAcMyWavePowerBITaskManager.SyncErrorLog = SyncErrorLog
                    myAcMyWavePowerBITaskManager.SyncBy = "PROCESS MANAGER"

                    myAcMyWavePowerBITaskManager.MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials

                    myAcMyWavePowerBITaskManager.DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT()

                    ' The error log is handed to the manager and read back afterwards, so whatever
                    ' the manager appends or assigns is kept on this class.
                    SyncErrorLog = myAcMyWavePowerBITaskManager.SyncErrorLog
                    myAcMyWavePowerBITaskManager = Nothing

                Catch ex As Exception
                    Dim lErrorLog As String = "Failed to export to MyWave PowerBI"
                    ' Rethrowing with the inner exception attached ends the row loop, and the
                    ' outer Catch records this combined message.
                    Throw New Exception(lErrorLog & ": " & ex.Message, ex)
                End Try
            Next

            ret = True

        Catch ex As Exception
            ' Only the message is logged, without the blank lines or context lines the ETL method
            ' adds.
            SyncErrorLog.AppendLine(ex.Message)
            ret = False
        Finally
            acCon.Close()
        End Try

        Return ret

    End Function

End Class

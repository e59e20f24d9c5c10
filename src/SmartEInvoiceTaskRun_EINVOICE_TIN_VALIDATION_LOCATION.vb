' Checks the taxpayer TIN of each company location against the e-invoice REST API and stores a Y/N
' result per location. DoSyncData reads the candidate locations with a stored procedure and logs
' in through SmartEInvoiceRestApiClientManager. Once login succeeds, it calls ValidateTaxpayerTin
' for one row at a time, writes a task-log entry and updates the location. If the configuration is
' not ready or login fails, it throws. The Catch block then marks the sync Failed and writes a
' single task-log entry with empty API fields. Progress is shown through the inherited label,
' progress bar and log.
Imports Newtonsoft.Json
Imports SmartEInvoiceRestClient
Imports SmartEInvoiceRestClient.SmartEInvoiceRestClient
Public Class SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_LOCATION
    Inherits SmartEInvoiceTaskBase

    Private myConnection As New SqlClient.SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartEInvoiceTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()

        Me.AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_TIN_VALIDATION_LOCATION
    End Sub

    ''' <summary>
    ''' Being an Async Sub, this returns to its caller at the first Await that has not yet
    ''' completed. SyncStatus and the progress controls are set later, when the awaited calls
    ''' resume. Application.DoEvents lets the form repaint between steps.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()

        ' This one connection object is passed to every SymeTra query in the method.
        Dim cn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)

        ' This timestamp and taskLogID are fixed once, so every task-log entry from this run
        ' carries the same date string and ID 1. taskRefKey01 is only given a value (the exception
        ' message) in the Catch block.
        Dim taskLogDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim taskLogID As Integer = 1
        Dim taskLogIsSuccess As Boolean = False
        Dim taskRefKey01 As String = String.Empty
        Dim apiRequestUrl As String = String.Empty
        Dim apiRequestMethod As String = String.Empty
        Dim apiRequestHeaders As String = String.Empty
        Dim apiRequestContent As String = String.Empty
        Dim apiResponseHttpStatusCode As Integer = 0
        Dim apiResponseHeader As String = String.Empty
        Dim apiResponseBody As String = String.Empty
        ' taskStartDateTime is reset for each location. The Catch block measures its duration from
        ' the last reset, or from method start if the failure came before the loop.
        Dim taskStartDateTime As DateTime = Now
        Dim taskFinishDateTime As DateTime = Now
        Dim apiDurationMS As Long = 0

        Dim locCount As Integer = 0
        Dim locTotalCount As Integer = 0
        Dim p_AcLocationID As String = String.Empty
        Dim p_AcLocationDesc As String = String.Empty
        Dim p_EInvoiceRegTIN As String
        Dim p_EInvoiceRegType As String
        Dim p_EInvoiceRegNumber As String

        Dim myAPIClientMgr As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)

        Try

            Dim mySQLCmd, cmd2 As SymeTra
            Dim dt As DataTable

            ' Returns the locations for this company limited by GetLastSyncDateByType. The loop
            ' below reads AcLocationID, AcLocationDesc, EInvoiceRegTIN, EInvoiceRegType and
            ' EInvoiceRegNumber from each row.
            mySQLCmd = New SymeTra("EXEC pfSmartEInvoiceValidateTaxpayerTIN_AcLocation_Select @AcCompanyID#s, @LastSyncDate#t")
            mySQLCmd.SetParameter("AcCompanyID", Me.AcCompanyID, True)
            mySQLCmd.SetParameter("LastSyncDate", Me.GetLastSyncDateByType())
            dt = mySQLCmd.ExecuteDataTable(cn)

            ' This row count sets the progress bar maximum and the "[n/total]" counter.
            locTotalCount = dt.Rows.Count

            '<-- Get E-Invoice Registration Number to test running the process.
            cmd2 = New SymeTra("SELECT EInvoiceRegTIN FROM AcCompany WHERE AcCompanyID = @AcCompanyID#s")
            cmd2.SetParameter("AcCompanyID", Me.AcCompanyID, True)
            Dim dtCompany As DataTable = cmd2.ExecuteDataTable(cn)

            ' Stays empty when no AcCompany row matches the company ID.
            Dim einvoiceRegTIN As String = String.Empty
            If dtCompany.Rows.Count > 0 Then
                einvoiceRegTIN = dtCompany.Rows(0).Item("EInvoiceRegTIN").ToString
            End If
            '-->

            Me.lblProgress.Text = String.Format("Validating location TIN...")
            Me.DoAddLog(Me.lblProgress.Text)

            ' The bar advances by one per location, so after the last row Position equals Maximum.
            Me.pbarMaster.Properties.Maximum = locTotalCount
            Me.pbarMaster.Position = 0
            Application.DoEvents()

            'Do start login
            Await myAPIClientMgr.DoLogin()

            ' Readiness is checked before login success, and the two cases give different
            ' messages. Not ready gives the configuration notes. Ready but not logged in gives the
            ' login error details. Both throw into the Catch below.
            If myAPIClientMgr.IsReadyToUse Then

                If myAPIClientMgr.IsLoginSuccess Then

                    ' Set once for the whole loop, so every per-location log entry records success
                    ' even when the API rejects the TIN.
                    taskLogIsSuccess = True

                    ' Locations are validated one at a time, and each API call is awaited before
                    ' the next row starts.
                    For Each row As DataRow In dt.Rows

                        locCount += 1
                        p_AcLocationID = row.Item("AcLocationID").ToString
                        p_AcLocationDesc = row.Item("AcLocationDesc").ToString
                        p_EInvoiceRegTIN = row.Item("EInvoiceRegTIN").ToString
                        p_EInvoiceRegType = row.Item("EInvoiceRegType").ToString
                        p_EInvoiceRegNumber = row.Item("EInvoiceRegNumber").ToString

                        taskStartDateTime = Now

                        ' For example, location L01 as the 1,234th of 5,000 rows shows "Validating
                        ' location TIN L01 [1,234/5,000]...". The n0 format adds group separators.
                        Me.lblProgress.Text = String.Format("Validating location TIN {0} [{1}/{2}]...", p_AcLocationID, locCount.ToString("n0"), locTotalCount.ToString("n0"))

                        Me.DoAddLog(Me.lblProgress.Text)

                        Me.pbarMaster.Position += 1
                        Application.DoEvents()


                        ' Sends the row's TIN, ID type and ID value. The response carries both the
                        ' request and the response details used for logging.
                        Dim response As SmartEInvoiceRestClient.SmartEInvoiceRestClient.MyInvoisApiResponse(Of SmartEInvoiceRestClient.SmartEInvoiceRestClient.MyInvoisTaxpayerTINValidationResponse, String) = Await myAPIClientMgr.myAPIClient.ValidateTaxpayerTin(p_EInvoiceRegTIN, p_EInvoiceRegType, p_EInvoiceRegNumber)


                        ' These variables live outside the loop, so they are cleared for each
                        ' location. A field that comes back Nothing stays empty.
                        apiRequestUrl = String.Empty
                        apiRequestMethod = String.Empty
                        apiRequestHeaders = String.Empty
                        apiRequestContent = String.Empty
                        apiResponseHeader = String.Empty
                        apiResponseBody = String.Empty
                        apiResponseHttpStatusCode = 0
                        apiDurationMS = 0
                        If Not IsNothing(response.RequestUrl) Then apiRequestUrl = response.RequestUrl
                        If Not IsNothing(response.RequestMethod) Then apiRequestMethod = response.RequestMethod
                        If Not IsNothing(response.RequestHeaders) Then apiRequestHeaders = response.RequestHeaders
                        If Not IsNothing(response.RequestBody) Then apiRequestContent = response.RequestBody
                        If Not IsNothing(response.Headers) Then apiResponseHeader = response.Headers
                        If Not IsNothing(response.Body) Then apiResponseBody = response.Body
                        If Not IsNothing(response.StatusCode) Then apiResponseHttpStatusCode = response.StatusCode
                        If Not IsNothing(response.TimeSpentMs) Then apiDurationMS = response.TimeSpentMs
                        taskFinishDateTime = Now

                        ' Only HTTP 200 is treated as valid. Every other status, such as 400 or
                        ' 404, is logged as INVALID, but the loop carries on.
                        If response.StatusCode = 200 Then

                            Me.lblProgress.Text = String.Format("Location ID {0} TIN is VALID with status code: {1} (TIN: {2}; ID Type: {3}; ID Value: {4})", p_AcLocationID, response.StatusCode, p_EInvoiceRegTIN, p_EInvoiceRegType, p_EInvoiceRegNumber)
                            Me.DoAddLog(Me.lblProgress.Text)
                            Application.DoEvents()

                        Else

                            Me.lblProgress.Text = String.Format("Location ID {0} TIN is INVALID with status code: {1} (TIN: {2}; ID Type: {3}; ID Value: {4})", p_AcLocationID, response.StatusCode, p_EInvoiceRegTIN, p_EInvoiceRegType, p_EInvoiceRegNumber)
                            Me.DoAddLog(Me.lblProgress.Text)
                            Application.DoEvents()

                        End If

                        ' Writes one task-log entry per location with the request and response
                        ' captured above. taskRefKey01 is still empty at this point.
                        Me.AddToTaskLog(taskLogDateTime, taskLogID, taskLogIsSuccess, taskRefKey01, apiRequestUrl, apiRequestMethod, apiRequestHeaders, apiRequestContent, apiResponseHttpStatusCode, apiResponseHeader, apiResponseBody, taskStartDateTime, taskFinishDateTime, apiDurationMS)

                        ' The stored flag follows the same rule as the message above: status 200
                        ' gives "Y", and any other code, including 0 when no status was set, gives
                        ' "N".
                        Dim validateTaxpayerTin_IsValid As String = "N"
                        If apiResponseHttpStatusCode = 200 Then
                            validateTaxpayerTin_IsValid = "Y"
                        End If

                        ' Writes the flag, finish time, request content, response body and status
                        ' code back to this location.
                        Me.UpdateValidateTaxpayerTIN_Location(p_AcLocationID, Me.SyncBy, validateTaxpayerTin_IsValid, taskFinishDateTime, Me.SyncBy, apiRequestContent, apiResponseBody, apiResponseHttpStatusCode, taskRefKey01)

                    Next

                Else

                    ' Error code and description are added only when both the login response and
                    ' its ErrorResponse exist. The store ID line is always added.
                    Dim sb As New System.Text.StringBuilder
                    If Not myAPIClientMgr.myLoginResponse Is Nothing Then
                        If Not myAPIClientMgr.myLoginResponse.ErrorResponse Is Nothing Then
                            sb.AppendLine("Login Failed.")
                            sb.AppendLine(String.Format("Error Code: {0}", myAPIClientMgr.myLoginResponse.ErrorResponse.error))
                            sb.AppendLine(String.Format("Error Message: {0}", myAPIClientMgr.myLoginResponse.ErrorResponse.error_description))
                        End If
                    End If

                    sb.AppendLine(String.Format("Failed to login to LHDN portal. Please ensure credential is correct or try again later.{0}Store ID: {1}", vbNewLine, myAPIClientMgr.AcEInvoiceStoreID))
                    Me.DoAddLog(sb.ToString)
                    Application.DoEvents()
                    ' Thrown on purpose so the Catch block records the failure in SyncErrorLog and
                    ' SyncStatus.
                    Throw New Exception(sb.ToString)
                End If
            Else
                Dim sb As New System.Text.StringBuilder
                sb.AppendLine("Your e-Invoice configuration not ready for the process.")
                sb.AppendLine("Please ensure you'd properly configured and activate for E-Invoice process.")
                sb.AppendLine(String.Empty)
                sb.AppendLine("Note 1: Please ensure you'd configured for active E-Invoice Store.")
                sb.AppendLine("Note 2: Please ensure you'd configured for active E-Invoice Project.")
                sb.AppendLine(String.Format("Failed to login to LHDN portal. Please ensure credential is correct or try again later.{0}", vbNewLine))

                Me.DoAddLog(sb.ToString)
                Application.DoEvents()
                Throw New Exception(sb.ToString)
            End If

            ' Reached only when every location was processed without an exception.
            Me.pbarMaster.Properties.Maximum = 0
            Me.pbarMaster.Position = 0

            Me.lblProgress.Text = "Process completed."
            Application.DoEvents()

            ' Invalid TINs do not make the run fail; only an exception does.
            Me.SyncStatus = SyncStatusEnum.Success

        Catch ex As Exception
            ' Any exception ends the loop, including a SQL or API error partway through, so the
            ' remaining locations are not processed. For example, if the third location's call
            ' throws, two locations have already been updated and logged, and no later rows are
            ' touched.
            taskLogIsSuccess = False
            taskRefKey01 = ex.Message
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()

            taskFinishDateTime = Now

            ' Measured from the latest taskStartDateTime. When the failure happens inside the
            ' loop, this covers only the failing location's attempt.
            Dim apiDuration As TimeSpan = (taskFinishDateTime - taskStartDateTime)

            ' API fields are logged empty and status 0 here, because the failure details are
            ' carried by taskRefKey01.
            Me.AddToTaskLog(taskLogDateTime, taskLogID, taskLogIsSuccess, taskRefKey01, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, taskStartDateTime, taskFinishDateTime, CLng(apiDuration.TotalMilliseconds))

        End Try

    End Sub

End Class

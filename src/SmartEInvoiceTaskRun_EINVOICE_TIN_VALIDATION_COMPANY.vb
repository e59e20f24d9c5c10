' Checks the company's taxpayer TIN against the e-invoice API as one sync task. RunProcess hands
' control to the base class, which is expected to call DoSyncData. DoSyncData first runs the base
' sync steps and reads the company rows to check. It then logs in through
' SmartEInvoiceRestApiClientManager and validates each row. Each call is written to the task log,
' and a header result derived from the last status code is stored. Any thrown error is caught,
' logged as one error entry and turns SyncStatus to Failed.
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports SmartEInvoiceRestClient.SmartEInvoiceRestClient


Public Class SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_COMPANY
    Inherits SmartEInvoiceTaskBase

    Dim myConnection As New SqlClient.SqlConnection
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Sub New()
        MyBase.New()
        ' Tags the instance with the TIN-validation task kind held in the base class.
        AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_TIN_VALIDATION_COMPANY
    End Sub

    ''' <summary>
    ''' Runs the base class's sync steps. DoSyncData calls this before doing its own work.
    ''' </summary>
    Private Sub CallBaseSyncData()
        MyBase.DoSyncData()

    End Sub

    Protected Overrides Async Sub DoSyncData()
        Me.CallBaseSyncData()
        ' Opens a separate connection from the task's connection string for this run's queries.
        ' The Finally block disposes it whether the run succeeds or throws.
        Dim lmsmyConnection As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)

        ' Formatted once per run, so every log entry written during this run shares the same sync
        ' date.
        Dim logSyncDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Never incremented below, so each entry of a run, including the error entry, is logged
        ' with line number 1.
        Dim logLineNum As Integer = 1
        Dim logIsError As Boolean = False
        Dim logErrorMsg As String = String.Empty
        Dim logRequestUrl As String = String.Empty
        Dim logMethod As String = String.Empty
        Dim logRequestHeader As String = String.Empty
        Dim logRequestBody As String = String.Empty
        Dim logStatusCode As Integer = 0
        Dim logResponseHeaders As String = String.Empty
        Dim logResponseBody As String = String.Empty
        Dim logStartDate As DateTime = Now
        Dim logEndDate As DateTime = Now
        Dim logTimeSpentMs As Long = 0

        ' Both the login state and the API client used below come from this manager, built for the
        ' current company.
        Dim myAPIClientManager As SmartEInvoiceRestApiClientManager = New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)

        Try


            'Update Company First Batch 
            Dim aCmd As New SymeTra("EXEC pfSmartEInvoiceValidateTaxpayerTIN_AcCompany_Select @AcCompanyID#s, @LastSyncDate#t")
            aCmd.SetParameter("AcCompanyID", Me.AcCompanyID, True)
            aCmd.SetParameter("LastSyncDate", GetLastSyncDateByType)
            ' Each returned row supplies the TIN, ID type and ID value for one validation call.
            Dim myDTCompany As DataTable = aCmd.ExecuteDataTable(lmsmyConnection)
            aCmd = New SymeTra("SELECT EInvoiceRegTIN FROM AcCompany WHERE AcCompanyID = @AcCompanyID#s")
            aCmd.SetParameter("AcCompanyID", Me.AcCompanyID, True)
            Dim myDTCompanyCheck As DataTable = aCmd.ExecuteDataTable(lmsmyConnection)
            Dim _acCompanyTIN As String = String.Empty

            ' When the company row is missing, the TIN stays an empty string instead of raising an
            ' error.
            If myDTCompanyCheck.Rows.Count > 0 Then
                _acCompanyTIN = myDTCompanyCheck.Rows(0).Item("EInvoiceRegTIN").ToString
            End If

            Me.lblProgress.Text = $"Validating company TIN..."
            Me.DoAddLog(Me.lblProgress.Text)
            ' Lets the form repaint the progress label while this work runs on the UI thread.
            Application.DoEvents()

            ' The login must finish before IsReadyToUse and IsLoginSuccess are read.
            Await myAPIClientManager.DoLogin()

            ' Not ready means a configuration problem, and a failed login is a separate error.
            ' Both paths throw into the Catch block, so the run ends as Failed.
            If myAPIClientManager.IsReadyToUse Then

                Dim myLoginSuccess As Boolean = myAPIClientManager.IsLoginSuccess

                If myLoginSuccess Then

                    For Each dr As DataRow In myDTCompany.Rows
                        Dim entry1_TIN As String = dr("EInvoiceRegTIN").ToString
                        Dim entry2_IDType As String = dr("EInvoiceRegType").ToString
                        Dim entry3_IDValue As String = dr("EInvoiceRegNumber").ToString


                        ' Marks this row's start time. If a later step throws, the Catch block
                        ' measures elapsed time from this value.
                        logStartDate = Now
                        logRequestUrl = String.Empty
                        logMethod = String.Empty
                        logRequestHeader = String.Empty
                        logRequestBody = String.Empty
                        logResponseHeaders = String.Empty
                        logResponseBody = String.Empty
                        logStatusCode = 0
                        logTimeSpentMs = 0
                        ' Each call returns the request and response details, and the loop copies
                        ' them into the log variables.
                        Dim apiResponse = Await myAPIClientManager.myAPIClient.ValidateTaxpayerTin(entry1_TIN, entry2_IDType, entry3_IDValue)

                        'Get request info for logging
                        If Not IsNothing(apiResponse.RequestUrl) Then
                            logRequestUrl = apiResponse.RequestUrl
                        End If

                        If Not IsNothing(apiResponse.RequestMethod) Then
                            logMethod = apiResponse.RequestMethod
                        End If

                        If Not IsNothing(apiResponse.RequestHeaders) Then
                            logRequestHeader = apiResponse.RequestHeaders
                        End If

                        If Not IsNothing(apiResponse.RequestBody) Then
                            logRequestBody = apiResponse.RequestBody
                        End If

                        If Not IsNothing(apiResponse.Headers) Then
                            logResponseHeaders = apiResponse.Headers
                        End If

                        If Not IsNothing(apiResponse.Body) Then
                            logResponseBody = apiResponse.Body
                        End If

                        If Not IsNothing(apiResponse.StatusCode) Then
                            logStatusCode = apiResponse.StatusCode
                        End If

                        If Not IsNothing(apiResponse.TimeSpentMs) Then
                            logTimeSpentMs = apiResponse.TimeSpentMs
                        End If

                        logEndDate = Now

                        'Response
                        If apiResponse.StatusCode = 200 Then
                            'Add to Task Log
                            Me.lblProgress.Text = $"Company ID {Me.AcCompanyID} TIN is VALID with status code: {apiResponse.StatusCode} (TIN: {entry1_TIN}; ID Type: {entry2_IDType}; ID Value: {entry3_IDValue})"
                            Me.DoAddLog(Me.lblProgress.Text)
                            Application.DoEvents()

                        Else
                            'Add to Task Log
                            Me.lblProgress.Text = $"Company ID {Me.AcCompanyID} TIN is INVALID with status code: {apiResponse.StatusCode} (TIN: {entry1_TIN}; ID Type: {entry2_IDType}; ID Value: {entry3_IDValue})"
                            Me.DoAddLog(Me.lblProgress.Text)
                            Application.DoEvents()

                        End If

                        ' The log variables are reset for each row. A field the response leaves
                        ' as Nothing is logged as empty.
                        Me.AddToTaskLog(logSyncDate,
                                        logLineNum, logIsError, logErrorMsg, logRequestUrl,
                                        logMethod, logRequestHeader, logRequestBody, logStatusCode,
                                        logResponseHeaders, logResponseBody, logStartDate,
                                        logEndDate, logTimeSpentMs
                                       )

                    Next

                    ' Read after the loop ends, so the result reflects only the last row's call.
                    ' Rows returning 200 then 400 give "N". With no rows, logStatusCode stays 0
                    ' and the result is "N".
                    Dim _hdrResult As String = "N"
                    If logStatusCode = 200 Then
                        _hdrResult = "Y"
                    End If

                    ' Stores the header result together with the last row's request body, response
                    ' body and status code. With no rows, logEndDate is still the value set when
                    ' the run began.
                    Me.UpdateValidateTaxpayerTIN_Company(
                        Me.AcCompanyID, Me.SyncBy, _hdrResult, logEndDate,
                        Me.SyncBy, logRequestBody, logResponseBody, logStatusCode, logErrorMsg
                    )

                Else
                    ' Error details are added only when the login response carries an error
                    ' object. The generic message is always appended.
                    Dim errorMsg As New System.Text.StringBuilder
                    If myAPIClientManager.myLoginResponse IsNot Nothing AndAlso myAPIClientManager.myLoginResponse.ErrorResponse IsNot Nothing Then
                        errorMsg.AppendLine("Login Failed.")
                        errorMsg.AppendLine($"Error Code: {myAPIClientManager.myLoginResponse.ErrorResponse.error}")
                        errorMsg.AppendLine($"Error Message: {myAPIClientManager.myLoginResponse.ErrorResponse.error_description}")

                    End If
                    errorMsg.AppendLine($"Failed to login to LHDN portal. Please ensure credential is correct or try again later.{vbNewLine}Store ID: {myAPIClientManager.AcEInvoiceStoreID}")


                    Me.DoAddLog(errorMsg.ToString)
                    Application.DoEvents()
                    ' Throwing here sends control to the Catch block, which records the failure,
                    ' so SyncStatus is never set to Success.
                    Throw New Exception(errorMsg.ToString)

                End If
            Else

                ' Reached when the manager reports it is not ready to use, before any validation
                ' call is made.
                Dim errorMsg As New System.Text.StringBuilder
                errorMsg.AppendLine("Your e-Invoice configuration not ready for the process.")
                errorMsg.AppendLine("Please ensure you'd properly configured and activate for E-Invoice process.")
                errorMsg.AppendLine(String.Empty)
                errorMsg.AppendLine("Note 1: Please ensure you'd configured for active E-Invoice Store.")
                errorMsg.AppendLine("Note 2: Please ensure you'd configured for active E-Invoice Project.")
                errorMsg.AppendLine($"Failed to login to LHDN portal. Please ensure credential is correct or try again later.{vbNewLine}")

                Me.DoAddLog(errorMsg.ToString)
                Application.DoEvents()
                Throw New Exception(errorMsg.ToString)

            End If

            ' Clears the progress bar once all rows have been processed.
            Me.pbarMaster.Properties.Maximum = 0
            Me.pbarMaster.Position = 0
            Me.lblProgress.Text = "Process completed."
            Application.DoEvents()

            ' Reached only if nothing above threw.
            Me.SyncStatus = SyncStatusEnum.Success

        Catch ex As Exception
            ' Marks the entry as an error and keeps the exception message, both for SyncErrorLog
            ' and for the task log entry below.
            logIsError = True
            logErrorMsg = ex.Message
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()

            logEndDate = Now
            ' Measured from the last logStartDate. That is either the start of the failing row's
            ' call or, when no row started, the time the run began.
            Dim logTimeSpent = logEndDate - logStartDate

            ' The error entry leaves out request and response details and logs status 0.
            Me.AddToTaskLog(logSyncDate,
                            logLineNum, logIsError, logErrorMsg, String.Empty,
                            String.Empty, String.Empty, String.Empty, 0,
                            String.Empty, String.Empty, logStartDate,
                            logEndDate, Convert.ToInt64(logTimeSpent.TotalMilliseconds)
                           )

        Finally
            ' Runs on both success and failure, so the connection opened for this run is always
            ' released.
            lmsmyConnection.Dispose()
        End Try
    End Sub


End Class

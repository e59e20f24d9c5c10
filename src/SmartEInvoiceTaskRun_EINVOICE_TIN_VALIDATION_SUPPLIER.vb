' Validates each supplier's taxpayer TIN against the e-invoice API and saves the outcome per
' supplier. DoSyncData selects supplier rows through a stored procedure given the company ID and
' the last sync date, reads the company's registered TIN, then logs in through
' SmartEInvoiceRestApiClientManager and throws if the client is not ready or login fails. For each
' row it awaits ValidateTaxpayerTin, copies the request and response details into per-row log
' variables, writes a task log entry and stores a Y/N flag through
' UpdateValidateTaxpayerTIN_Supplier. Progress label, progress bar, SyncStatus and SyncErrorLog
' inherited from SmartEInvoiceTaskBase report the state as it runs.
Imports System.Data.SqlClient
Imports SmartEInvoiceRestClient.SmartEInvoiceRestClient

Public Class SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_SUPPLIER : Inherits SmartEInvoiceTaskBase

    Dim myConnection As New SqlClient.SqlConnection

    Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Sub New()
        ' Marks this instance as the supplier TIN validation task through the inherited
        ' AcEInvoiceTaskMID.
        AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_TIN_VALIDATION_SUPPLIER
    End Sub

    ''' <summary>
    ''' Being an Async Sub, the caller gets control back at the first Await and cannot wait for
    ''' completion, so the outcome is reported only through SyncStatus, SyncErrorLog, the task log
    ''' and the saved supplier flags.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()

        ' One connection built from the inherited connection string serves both queries below.
        Dim myThisConnection As New SqlConnection(Me.myDBConnection.DBConnectionString)

        ' This formatted start time is captured once and passed unchanged to every AddToTaskLog
        ' call of the run, while myProcessStartTime is reset for each supplier.
        Dim myTaskLog_ProcessStartDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myTaskLog_ModuleOrder As Integer = 1
        Dim myTaskLog_Success As Boolean = False
        Dim myTaskLog_ErrorDesc As String = String.Empty
        Dim myTaskLog_RequestUrl As String = String.Empty
        Dim myTaskLog_RequestMethod As String = String.Empty
        Dim myTaskLog_RequestHeaders As String = String.Empty
        Dim myTaskLog_RequestBody As String = String.Empty
        Dim myTaskLog_ResponseCode As Integer = 0
        Dim myTaskLog_ResponseHeaders As String = String.Empty
        Dim myTaskLog_ResponseBody As String = String.Empty
        Dim myProcessStartTime As DateTime = Now
        Dim myProcessEndDate As DateTime = Now

        Dim myTaskLog_ElaspedMiliseconds As Long = 0

        Dim myRowsCounter As Integer = 0
        Dim myRowsTotal As Integer = 0

        Dim mySupplierID As String = String.Empty
        Dim mySupplierName As String = String.Empty

        Dim myTaxpayerTIN As String

        Dim apiManager As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)

        Try
            ' The returned rows must carry AcSupplierID, AcSupplierName, EInvoiceRegTIN,
            ' EInvoiceRegType and EInvoiceRegNumber, which the loop reads by name.
            Dim mySQL As String = "EXEC pfSmartEInvoiceValidateTaxpayerTIN_AcSupplier_Select @AcCompanyID#s, @LastSyncDate#t"
            Dim myCommand As SymeTra = New SymeTra(mySQL)
            myCommand.SetParameter("AcCompanyID", Me.AcCompanyID, True)
            myCommand.SetParameter("LastSyncDate", GetLastSyncDateByType())

            Dim myDT As DataTable = myCommand.ExecuteDataTable(myThisConnection)
            ' The row count sizes the progress bar and the [n/total] counter shown per supplier.
            myRowsTotal = myDT.Rows.Count

            Dim mySQL_EINVCompany As String = "SELECT EInvoiceRegTIN FROM AcCompany WHERE AcCompanyID = @AcCompanyID#s"
            Dim myCommand_EINVCompany As SymeTra = New SymeTra(mySQL_EINVCompany)
            myCommand_EINVCompany.SetParameter("AcCompanyID", Me.AcCompanyID, True)
            Dim myDT_EINVCompany As DataTable = myCommand_EINVCompany.ExecuteDataTable(myThisConnection)

            Dim myCompanyTIN As String = String.Empty

            ' With no company row the TIN stays empty instead of raising an error.
            If myDT_EINVCompany.Rows.Count > 0 Then
                myCompanyTIN = myDT_EINVCompany.Rows(0)("EInvoiceRegTIN").ToString
            End If

            Me.lblProgress.Text = String.Format("Validating supplier TIN...")
            Me.DoAddLog(Me.lblProgress.Text)
            Me.pbarMaster.Properties.Maximum = myRowsTotal
            Me.pbarMaster.Position = 0
            ' DoEvents processes pending window messages so the label and bar repaint before the
            ' slow API calls start.
            Application.DoEvents()

            ' Login must finish before IsReadyToUse and IsLoginSuccess are read, since both checks
            ' below depend on its result.
            Await apiManager.DoLogin()

            ' Throwing here sends control to the Catch block, which marks the run Failed and
            ' writes a single task log entry with empty request and response fields.
            If apiManager.IsReadyToUse = False Then
                Dim msg As New Text.StringBuilder
                msg.AppendLine("Your e-Invoice configuration not ready for the process.")
                msg.AppendLine("Please ensure you'd properly configured and activate for E-Invoice process.")
                msg.AppendLine(String.Empty)
                msg.AppendLine("Note 1: Please ensure you'd configured for active E-Invoice Store.")
                msg.AppendLine("Note 2: Please ensure you'd configured for active E-Invoice Project.")
                msg.AppendLine($"Failed to login to LHDN portal. Please ensure credential is correct or try again later.{vbCrLf}")
                Me.DoAddLog(msg.ToString)
                Application.DoEvents()
                Throw New Exception(msg.ToString)
            End If

            If apiManager.IsLoginSuccess = False Then
                Dim msg As New Text.StringBuilder
                ' Error code and description are added only when the login response and its
                ' ErrorResponse both exist; otherwise the message holds just the generic text and
                ' store ID.
                If Not apiManager.myLoginResponse Is Nothing Then
                    If Not apiManager.myLoginResponse.ErrorResponse Is Nothing Then
                        msg.AppendLine("Login Failed.")
                        msg.AppendLine($"Error Code: {apiManager.myLoginResponse.ErrorResponse.error}")
                        msg.AppendLine($"Error Message: {apiManager.myLoginResponse.ErrorResponse.error_description}")
                    End If
                End If

                msg.AppendLine($"Failed to login to LHDN portal. Please ensure credential is correct or try again later.{vbCrLf}Store ID: {apiManager.AcEInvoiceStoreID}")
                Me.DoAddLog(msg.ToString)
                Application.DoEvents()
                Throw New Exception(msg.ToString)
            End If

            ' Set once before the loop, so every per-supplier log entry is recorded as successful
            ' whatever HTTP status comes back; validity is carried by the response code and the
            ' Y/N flag instead.
            myTaskLog_Success = True

            ' EINVOICE TIN VALIDATION SUPPLIER
            For Each myDR As DataRow In myDT.Rows
                myRowsCounter += 1
                mySupplierID = myDR("AcSupplierID").ToString
                mySupplierName = myDR("AcSupplierName").ToString
                myTaxpayerTIN = myDR("EInvoiceRegTIN").ToString
                Dim myRegType As String = myDR("EInvoiceRegType").ToString
                Dim myRegNumber As String = myDR("EInvoiceRegNumber").ToString
                ' Resetting per row keeps a part the API result leaves as Nothing from carrying
                ' the previous supplier's value into this row's log.
                myTaskLog_RequestUrl = String.Empty
                myTaskLog_RequestMethod = String.Empty
                myTaskLog_RequestHeaders = String.Empty
                myTaskLog_RequestBody = String.Empty
                myTaskLog_ResponseHeaders = String.Empty
                myTaskLog_ResponseBody = String.Empty
                myTaskLog_ResponseCode = 0
                myTaskLog_ElaspedMiliseconds = 0

                myProcessStartTime = Now
                Me.lblProgress.Text = String.Format("Validating supplier TIN {0} [{1}/{2}]...", mySupplierID, myRowsCounter.ToString("n0"), myRowsTotal.ToString("n0"))
                Me.DoAddLog(Me.lblProgress.Text)
                Me.pbarMaster.Position += 1
                Application.DoEvents()

                ' Calls are awaited one at a time, so a run makes exactly one API request per
                ' supplier row, in table order.
                Dim myResult As MyInvoisApiResponse(Of MyInvoisTaxpayerTINValidationResponse, String) = Await apiManager.myAPIClient.ValidateTaxpayerTin(myTaxpayerTIN, myRegType, myRegNumber)

                ' Only parts the result actually holds overwrite the reset defaults.
                If Not IsNothing(myResult.RequestUrl) Then
                    myTaskLog_RequestUrl = myResult.RequestUrl
                End If

                If Not IsNothing(myResult.RequestMethod) Then
                    myTaskLog_RequestMethod = myResult.RequestMethod
                End If

                If Not IsNothing(myResult.RequestHeaders) Then
                    myTaskLog_RequestHeaders = myResult.RequestHeaders
                End If

                If Not IsNothing(myResult.RequestBody) Then
                    myTaskLog_RequestBody = myResult.RequestBody
                End If

                If Not IsNothing(myResult.Headers) Then
                    myTaskLog_ResponseHeaders = myResult.Headers
                End If

                If Not IsNothing(myResult.Body) Then
                    myTaskLog_ResponseBody = myResult.Body
                End If

                If Not IsNothing(myResult.StatusCode) Then
                    myTaskLog_ResponseCode = myResult.StatusCode
                End If

                If Not IsNothing(myResult.TimeSpentMs) Then
                    myTaskLog_ElaspedMiliseconds = myResult.TimeSpentMs
                End If

                myProcessEndDate = Now

                ' Only status 200 counts as valid; any other code, for example 400, is reported
                ' INVALID.
                If myResult.StatusCode = 200 Then
                    Me.lblProgress.Text = String.Format("Supplier ID {0} TIN is VALID with status code: {1} (TIN: {2}; ID Type: {3}; ID Value: {4})", mySupplierID, myResult.StatusCode, myTaxpayerTIN, myRegType, myRegNumber)
                    Me.DoAddLog(Me.lblProgress.Text)
                    Application.DoEvents()
                Else
                    Me.lblProgress.Text = String.Format("Supplier ID {0} TIN is INVALID with status code: {1} (TIN: {2}; ID Type: {3}; ID Value: {4})", mySupplierID, myResult.StatusCode, myTaxpayerTIN, myRegType, myRegNumber)
                    Me.DoAddLog(Me.lblProgress.Text)
                    Application.DoEvents()
                End If

                Me.AddToTaskLog(myTaskLog_ProcessStartDate, myTaskLog_ModuleOrder, myTaskLog_Success, myTaskLog_ErrorDesc, myTaskLog_RequestUrl, myTaskLog_RequestMethod, myTaskLog_RequestHeaders, myTaskLog_RequestBody, myTaskLog_ResponseCode, myTaskLog_ResponseHeaders, myTaskLog_ResponseBody, myProcessStartTime, myProcessEndDate, myTaskLog_ElaspedMiliseconds)

                ' The same 200 rule is applied to the logged response code, so the stored flag
                ' matches the message above.
                Dim myValidStatusCode As String = "N"

                If myTaskLog_ResponseCode = 200 Then
                    myValidStatusCode = "Y"
                End If

                ' myTaskLog_ErrorDesc is still empty here because it is only set in the Catch
                ' block, which ends the loop.
                UpdateValidateTaxpayerTIN_Supplier(mySupplierID, Me.SyncBy, myValidStatusCode, myProcessEndDate, Me.SyncBy, myTaskLog_RequestBody, myTaskLog_ResponseBody, myTaskLog_ResponseCode, myTaskLog_ErrorDesc)
            Next

            ' Reached only when every row finished without an exception, so Success means all
            ' suppliers were processed.
            Me.pbarMaster.Properties.Maximum = 0
            Me.pbarMaster.Position = 0
            Me.lblProgress.Text = "Process completed."
            Application.DoEvents()
            Me.SyncStatus = SyncStatusEnum.Success

        Catch ex As Exception
            ' An exception at any step, even mid-loop, stops the whole run; suppliers already
            ' updated keep their saved results.
            myTaskLog_Success = False
            myTaskLog_ErrorDesc = ex.Message
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()

            myProcessEndDate = Now

            ' The span is measured from the current supplier's start if the loop had begun,
            ' otherwise from the start of DoSyncData.
            Dim myTimeSpent As TimeSpan = myProcessEndDate - myProcessStartTime
            Me.AddToTaskLog(myTaskLog_ProcessStartDate, myTaskLog_ModuleOrder, myTaskLog_Success, myTaskLog_ErrorDesc, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, myProcessStartTime, myProcessEndDate, Convert.ToInt64(myTimeSpent.TotalMilliseconds))
        End Try

    End Sub

End Class

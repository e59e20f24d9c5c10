' Validates each customer's tax identification number against the e-Invoice API for the current
' company and records the outcome. DoSyncData selects customer rows through a stored procedure,
' reads the company's own registered TIN, and logs in with the API client manager. It then sends
' one validation request per customer, writes the request and response to the task log, and saves
' a Y or N status back to the customer. The label and progress bar are refreshed with
' Application.DoEvents throughout. An unready configuration or a failed login throws; the single
' Catch sets SyncStatus to Failed and writes one task log entry holding the exception message.
Imports System.Data.SqlClient

Public Class SmartEInvoiceTaskRun_EINVOICE_TIN_VALIDATION_CUSTOMER
    Inherits SmartEInvoiceTaskBase

    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Adds nothing of its own; the base class runs the process, and this class supplies its work
    ''' through the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Setting AcEInvoiceTaskMID tells the shared base class which e-Invoice task this instance
    ''' performs.
    ''' </summary>
    Sub New()
        MyBase.New()
        Me.AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_TIN_VALIDATION_CUSTOMER
    End Sub

    ''' <summary>
    ''' Async Sub, so the caller is not suspended by the Awaits here. SyncStatus, SyncErrorLog and
    ''' the task log are the only outputs a caller can observe.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()

        ' Both queries run on this connection, which is built from the base class's connection
        ' string.
        Dim myConnect As New SqlConnection(Me.myDBConnection.DBConnectionString)

        ' Every AddToTaskLog call in this run receives this same millisecond-precision text, so
        ' all entries from one run share one RunStartDate.
        Dim RunStartDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim EInvoiceTaskMID As Integer = 1

        Dim IsLoginSuccess As Boolean = False
        Dim ExceptionMsg As String = String.Empty
        Dim RequestUrl As String = String.Empty
        Dim RequestMethod As String = String.Empty
        Dim RequestHeaders As String = String.Empty
        Dim RequestBody As String = String.Empty
        Dim StatusCode As Integer = 0
        Dim Headers As String = String.Empty
        Dim Body As String = String.Empty
        ' StartDate and FinishDate start at Now so the Catch block has a real start time even when
        ' the failure comes before the loop. For example, a failed login measures from here to the
        ' moment of failure.
        Dim StartDate As Date = Now
        Dim FinishDate As Date = Now
        Dim TimeSpentMs As Long = 0

        Dim mDataTable As DataTable

        Dim myCounter As Integer = 0
        Dim myTotalCount As Integer = 0
        Dim ID As String = String.Empty
        Dim Name As String = String.Empty
        Dim RegTIN As String
        Dim ID_Type As String
        Dim ID_Value As String
        Dim myNewStatus As String

        Dim SqlResultTable As DataTable

        ' DoLogin must be awaited before IsReadyToUse, IsLoginSuccess, myLoginResponse or
        ' myAPIClient on this manager are read.
        Dim myApiClientManager As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)

        Try
            ' The company ID and the last sync date for this task type are passed to the
            ' procedure. The loop below reads the AcCustomerID, AcCustomerName, EInvoiceRegTIN,
            ' EInvoiceRegType and EInvoiceRegNumber columns from its result.
            Dim SQLCommand2 As New SymeTra("EXEC pfSmartEInvoiceValidateTaxpayerTIN_AcCustomer_Select @AcCompanyID#s, @LastSyncDate#t")
            SQLCommand2.SetParameter("AcCompanyID", Me.AcCompanyID, True)
            SQLCommand2.SetParameter("LastSyncDate", Me.GetLastSyncDateByType)
            mDataTable = SQLCommand2.ExecuteDataTable(myConnect)

            '20240420 get total count of customer data to be validated.
            myTotalCount = mDataTable.Rows.Count

            ' Reads the company's own registered TIN. If no company row comes back, SupplierRegTIN
            ' stays an empty string.
            Dim SqlCheckTINRequired As New SymeTra("SELECT EInvoiceRegTIN FROM AcCompany WHERE AcCompanyID = @AcCompanyID#s")
            SqlCheckTINRequired.SetParameter("AcCompanyID", Me.AcCompanyID, True)
            SqlResultTable = SqlCheckTINRequired.ExecuteDataTable(myConnect)

            Dim SupplierRegTIN As String = String.Empty
            If SqlResultTable.Rows.Count > 0 Then
                SupplierRegTIN = SqlResultTable.Rows.Item(0)("EInvoiceRegTIN").ToString
            End If

            Me.lblProgress.Text = String.Format("Validating Customer TIN...")
            Me.DoAddLog(Me.lblProgress.Text)
            ' The maximum equals the row count and the position rises by one per customer, so the
            ' bar is full after the last row. With zero rows the maximum is 0.
            Me.pbarMaster.Properties.Maximum = myTotalCount
            Me.pbarMaster.Position = 0
            Application.DoEvents()

            '20240420 do e-Invoice API Login
            Await myApiClientManager.DoLogin()

            ' There are two separate failure branches. A manager that is not ready gets the
            ' configuration message, and a ready manager whose login failed gets the login-error
            ' message. Both throw, so SyncStatus becomes Success only after the loop finishes.
            If myApiClientManager.IsReadyToUse Then

                If myApiClientManager.IsLoginSuccess Then

                    '20240420 initiate parameter for add log later.
                    IsLoginSuccess = True

                    ' With no rows the loop does nothing, no per-customer log is written, and the
                    ' run still ends as Success.
                    For Each Row As DataRow In mDataTable.Rows

                        ' Counts from 1, so the third of ten customers shows as "[3/10]".
                        myCounter = myCounter + 1

                        ID = Row("AcCustomerID").ToString
                        Name = Row("AcCustomerName").ToString
                        RegTIN = Row("EInvoiceRegTIN").ToString
                        ID_Type = Row("EInvoiceRegType").ToString
                        ID_Value = Row("EInvoiceRegNumber").ToString

                        '20240420 get start date for add log later.
                        StartDate = Now
                        ' Every response field is reset per customer. Without this, a field
                        ' missing from one response would keep the previous customer's value in
                        ' the log and the saved status.
                        RequestUrl = String.Empty
                        RequestMethod = String.Empty
                        RequestHeaders = String.Empty
                        RequestBody = String.Empty
                        Headers = String.Empty
                        Body = String.Empty
                        StatusCode = 0
                        TimeSpentMs = 0

                        '20240420 show validating result on label.
                        Me.lblProgress.Text = String.Format("Validating Customer TIN {0} [{1}/{2}]...",
                                                            ID,
                                                            myCounter.ToString("n0"),
                                                            myTotalCount.ToString("n0"))
                        Me.DoAddLog(Me.lblProgress.Text)
                        Me.pbarMaster.Position += 1
                        Application.DoEvents()

                        '20240420 do e-Invoice API validate taxpayer TIN.
                        Dim myValidateApiResult As SmartEInvoiceRestClient.SmartEInvoiceRestClient.MyInvoisApiResponse(Of SmartEInvoiceRestClient.SmartEInvoiceRestClient.MyInvoisTaxpayerTINValidationResponse, String) =
                                Await myApiClientManager.myAPIClient.ValidateTaxpayerTin(RegTIN, ID_Type, ID_Value)
                        '20240420 check and assign value if not nothing.  
                        If Not IsNothing(myValidateApiResult.RequestUrl) Then
                            ' Each response field overwrites its reset default only when the API
                            ' result supplies it.
                            RequestUrl = myValidateApiResult.RequestUrl
                        End If
                        If Not IsNothing(myValidateApiResult.RequestMethod) Then
                            RequestMethod = myValidateApiResult.RequestMethod
                        End If
                        If Not IsNothing(myValidateApiResult.RequestHeaders) Then
                            RequestHeaders = myValidateApiResult.RequestHeaders
                        End If
                        If Not IsNothing(myValidateApiResult.RequestBody) Then
                            RequestBody = myValidateApiResult.RequestBody
                        End If
                        If Not IsNothing(myValidateApiResult.Headers) Then
                            Headers = myValidateApiResult.Headers
                        End If
                        If Not IsNothing(myValidateApiResult.Body) Then
                            Body = myValidateApiResult.Body
                        End If
                        If Not IsNothing(myValidateApiResult.StatusCode) Then
                            StatusCode = myValidateApiResult.StatusCode
                        End If
                        If Not IsNothing(myValidateApiResult.TimeSpentMs) Then
                            TimeSpentMs = myValidateApiResult.TimeSpentMs
                        End If

                        '20240420 get finish date for add log later.
                        FinishDate = Now

                        ' Only status 200 counts as valid. Any other code, including a 400, a 500
                        ' or a 0 from a request that got no response, is reported as invalid.
                        If myValidateApiResult.StatusCode = 200 Then

                            '20240420 show validating result on label.
                            Me.lblProgress.Text = String.Format("Customer ID {0} TIN is VALID with status code: {1} (TIN: {2}; ID Type: {3}; ID Value: {4})",
                                                            ID,
                                                            myValidateApiResult.StatusCode,
                                                            RegTIN,
                                                            ID_Type,
                                                            ID_Value
                                                            )
                            Me.DoAddLog(Me.lblProgress.Text)
                            Application.DoEvents()
                        Else
                            '20240420 show validating result on label.
                            Me.lblProgress.Text = String.Format("Customer ID {0} TIN is INVALID with status code: {1} (TIN: {2}; ID Type: {3}; ID Value: {4})",
                                                            ID,
                                                            myValidateApiResult.StatusCode,
                                                            RegTIN,
                                                            ID_Type,
                                                            ID_Value
                                                            )
                            Me.DoAddLog(Me.lblProgress.Text)
                            Application.DoEvents()
                        End If

                        '20240420 do add log status for this TIN validation.
                        Me.AddToTaskLog(RunStartDate,
                                        EInvoiceTaskMID,
                                        IsLoginSuccess,
                                        ExceptionMsg,
                                        RequestUrl,
                                        RequestMethod,
                                        RequestHeaders,
                                        RequestBody,
                                        StatusCode,
                                        Headers,
                                        Body,
                                        StartDate,
                                        FinishDate,
                                        TimeSpentMs
                                        )
                        ' The stored status uses the local StatusCode, which is reset for each
                        ' customer. For example, 200 stores "Y" and 404 stores "N".
                        myNewStatus = "N"
                        ' After the status is chosen, it is saved to the customer along with
                        ' FinishDate, SyncBy, the request body, the response body, the status code
                        ' as text, and ExceptionMsg.
                        If StatusCode = 200 Then
                            myNewStatus = "Y"
                        End If

                        '20240422 update validation status to database table.
                        Me.UpdateValidateTaxpayerTIN_Customer(
                                                        ID,
                                                        Me.SyncBy,
                                                        myNewStatus,
                                                        FinishDate,
                                                        Me.SyncBy,
                                                        RequestBody,
                                                        Body,
                                                        CStr(StatusCode),
                                                        ExceptionMsg
                                                        )

                    Next
                Else
                    '20240420 initiate response on login failed.
                    Dim myResultMsg As New Text.StringBuilder
                    ' The error code and description are added only when both the login response
                    ' and its ErrorResponse exist. The generic message and the store ID are always
                    ' added.
                    If myApiClientManager.myLoginResponse IsNot Nothing Then

                        If myApiClientManager.myLoginResponse.ErrorResponse IsNot Nothing Then
                            myResultMsg.AppendLine($"Login Failed.")
                            myResultMsg.AppendLine($"Error Code: {myApiClientManager.myLoginResponse.ErrorResponse.error}")
                            myResultMsg.AppendLine($"Error Message: {myApiClientManager.myLoginResponse.ErrorResponse.error_description}")

                        End If

                    End If
                    myResultMsg.AppendLine($"Failed to login to LHDN portal. Please ensure credential is correct or try again later.{vbNewLine}Store ID: {myApiClientManager.AcEInvoiceStoreID}")

                    '20240420 show failed login result on label and throw exception.
                    Me.DoAddLog(myResultMsg.ToString)
                    Application.DoEvents()
                    ' The exception is caught by the Catch below, which turns the message into
                    ' SyncErrorLog text and a Failed status.
                    Throw New Exception(myResultMsg.ToString)
                End If

            Else

                '20240420 initiate response on login failed.
                Dim myResultMsg As New Text.StringBuilder
                ' Reached when the manager reports it is not ready after DoLogin. No validation
                ' request is sent in this case.
                myResultMsg.AppendLine($"Your e-Invoice configuration not ready for the process.")
                myResultMsg.AppendLine($"Please ensure you'd properly configured and activate for E-Invoice process.")
                myResultMsg.AppendLine(String.Empty)
                myResultMsg.AppendLine($"Note 1: Please ensure you'd configured for active E-Invoice Store.")
                myResultMsg.AppendLine($"Note 2: Please ensure you'd configured for active E-Invoice Project.")
                myResultMsg.AppendLine($"Failed to login to LHDN portal. Please ensure credential is correct or try again later.{vbNewLine}")

                '20240420 show failed login result on label and throw exception.
                Me.DoAddLog(myResultMsg.ToString)
                Application.DoEvents()
                Throw New Exception(myResultMsg.ToString)
            End If

            ' Reached only after the loop completes. It clears the bar before SyncStatus is set to
            ' Success.
            Me.pbarMaster.Properties.Maximum = 0
            Me.pbarMaster.Position = 0
            Me.lblProgress.Text = "Process completed."
            Application.DoEvents()
            Me.SyncStatus = SyncStatusEnum.Success

        Catch ex As Exception
            ' Forced to False on every exception, even one raised inside the loop after a
            ' successful login. The failure entry therefore always records the login as
            ' unsuccessful.
            IsLoginSuccess = False
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()

            FinishDate = Now
            ' Writes one failure entry with empty request and response fields and status 0. The
            ' elapsed time is computed from StartDate, which is the current customer's start if
            ' the failure happened in the loop. For example, 10:00:00.000 to 10:00:01.250 gives
            ' 1250.
            Me.AddToTaskLog(RunStartDate,
                            EInvoiceTaskMID,
                            IsLoginSuccess,
                            ex.Message,
                            String.Empty,
                            String.Empty,
                            String.Empty,
                            String.Empty,
                            0,
                            String.Empty,
                            String.Empty,
                            StartDate,
                            FinishDate,
                            Convert.ToInt64((FinishDate - StartDate).TotalMilliseconds)
                            )
        End Try

    End Sub
End Class

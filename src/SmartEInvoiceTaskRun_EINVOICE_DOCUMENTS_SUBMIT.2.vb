' Submits pending e-invoice records to the tax portal's API and saves each result to the database.
' It runs two passes, first for ordinary transactions and then for consolidated invoices. Each
' pass writes the soft-certificate file, logs in, and for each pending row builds a transaction
' object, signs it, and submits it base64-encoded with its SHA-256 hash. It then polls the
' submission status up to three times, three seconds apart, and fetches validation reasons for a
' document found Invalid. One transaction object and one log StringBuilder per row carry state
' from the submit, through polling, to the last database update.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports SmartAccLibrary.SmartAccFunction
Imports SmartAccLibrary.SmartAccModule
Imports SmartEInvoiceRestClient.SmartEInvoiceRestClient
Imports Newtonsoft.Json

''' <summary>
''' Its DoSyncData override drives both submission passes on the calling thread. Progress is
''' reported through lblProgress and DoAddLog_InvokeIfRequired, and failures through SyncErrorLog
''' and SyncStatus. Rows are processed one at a time, and each API call blocks until it finishes, so
''' a pass takes at least as long as all of its calls and waits added together.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_DOCUMENTS_SUBMIT
    Inherits SmartEInvoiceTaskBase

    Private myConnection As New SqlConnection

    ''' <summary>
    ''' Stores the submit task's enum value in the inherited AcEInvoiceTaskMID. Nothing else is
    ''' prepared here: the API manager, the certificate file and the login are all created again
    ''' inside each pass.
    ''' </summary>
    Sub New()
        Me.AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_DOCUMENTS_SUBMIT
    End Sub

    ''' <summary>
    ''' Only forwards to the base implementation. The submission work itself lives in the DoSyncData
    ''' override below.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base step runs first, and then the two passes run in a fixed order. DoSubmitEInvoice
        ' catches every exception raised inside its Try and does not rethrow, so a failed login or
        ' a failed run in the first pass still lets the consolidated pass start. Each pass builds
        ' its own API manager and logs in separately.
        MyBase.DoSyncData()

        Call DoSubmitEInvoice()
        Call DoSubmitEInvoiceConsolidateInvoice()

    End Sub

    ''' <summary>
    ''' Writes the certificate bytes held by the API manager to a file in the application base
    ''' directory. TPS login uses the taxpayer certificate and IS login uses the intermediary one;
    ''' any other login option writes nothing. An empty file name skips the step, and delete or
    ''' write errors are caught rather than thrown, so the pass continues either way.
    ''' </summary>
    Private Function DoExtractSoftCertFile(myEInvoiceApiManager As SmartEInvoiceRestApiClientManager) As Boolean
        Dim SuccessBool As Boolean

        If myEInvoiceApiManager.ClientLoginOptionEnum = SmartEInvoiceRestApiClientManager.ClientLoginOptions.TPS Then
            If myEInvoiceApiManager.TaxpayerSoftCertFileName <> String.Empty Then
                ' Path.Combine places the name under the executable's folder. If the stored name
                ' is itself a rooted path, Combine returns that path unchanged and the file is
                ' written there instead.
                Dim softCertFilePath As String = Path.Combine(AppContext.BaseDirectory, myEInvoiceApiManager.TaxpayerSoftCertFileName)
                ' The old file is deleted first so the written file matches the current
                ' attachment. A TPS delete failure is logged. The following File.Exists check then
                ' skips the write and keeps the old file.
                If File.Exists(softCertFilePath) Then
                    Try
                        File.Delete(softCertFilePath)
                    Catch ex As Exception
                        Call DoAddLog_InvokeIfRequired(String.Format("Failed to delete existing Taxpayer Soft Cert file.{0}{0}Error: {1}", vbCrLf, ex.Message))
                    End Try
                End If

                If Not File.Exists(softCertFilePath) Then
                    Try
                        If myEInvoiceApiManager.TaxpayerSoftCertFileAttachment IsNot Nothing Then
                            ' WriteAllBytes creates or overwrites the file with the attachment
                            ' bytes. With no attachment loaded, the delete above has already
                            ' removed any old copy, so no taxpayer certificate file is left on
                            ' disk.
                            File.WriteAllBytes(softCertFilePath, myEInvoiceApiManager.TaxpayerSoftCertFileAttachment)
                        End If
                    Catch ex As Exception
                        Call DoAddLog_InvokeIfRequired(String.Format("Failed to write Taxpayer Soft Cert file.{0}{0}Error: {1}", vbCrLf, ex.Message))
                    End Try
                End If
            End If

        ElseIf myEInvoiceApiManager.ClientLoginOptionEnum = SmartEInvoiceRestApiClientManager.ClientLoginOptions.IS Then
            ' IS login follows the same delete-then-write order, using the intermediary name and
            ' attachment. An empty intermediary name leaves any existing file in the folder
            ' untouched.
            If myEInvoiceApiManager.IntermediarySoftCertFileName <> String.Empty Then
                Dim softCertFilePath As String = Path.Combine(AppContext.BaseDirectory, myEInvoiceApiManager.IntermediarySoftCertFileName)

                If File.Exists(softCertFilePath) Then
                    Try
                        File.Delete(softCertFilePath)
                    Catch ex As Exception
                        ' This branch logs the delete failure. The write is then skipped because
                        ' the old file still exists.
                        Call DoAddLog_InvokeIfRequired(String.Format("Failed to delete existing Intermediary Soft Cert file.{0}{0}Error: {1}", vbCrLf, ex.Message))
                    End Try
                End If

                If Not File.Exists(softCertFilePath) Then
                    Try
                        ' The file is written only when an attachment is loaded. Otherwise, after
                        ' the delete above, no intermediary certificate file remains in the
                        ' folder.
                        If myEInvoiceApiManager.IntermediarySoftCertFileAttachment IsNot Nothing Then
                            File.WriteAllBytes(softCertFilePath, myEInvoiceApiManager.IntermediarySoftCertFileAttachment)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If

        End If

        Return SuccessBool
    End Function

    ''' <summary>
    ''' Runs the pass for ordinary e-invoice transactions. Login happens once, and then each pending
    ''' row goes through three stages that share one transaction object and one log builder. The
    ''' stages are an optional submit, up to three status polls, and a reason fetch when polling
    ''' ends Invalid. Each stage writes its own database update, so one record can be written up to
    ''' five times in a pass: one submit, three polls and one reason update.
    ''' </summary>
    Private Sub DoSubmitEInvoice()
        ' String.Format with no arguments returns the text as it is. Application.DoEvents after
        ' each label change lets the form repaint and handle input while this long-running method
        ' holds the thread.
        lblProgress.Text = String.Format("Processing Submit E-Invoice...")
        Call DoAddLog_InvokeIfRequired(lblProgress.Text)
        Application.DoEvents()

        Dim CurrentSQLConnection As New SqlConnection(myDBConnection.DBConnectionString)

        ' Captured once per pass to millisecond precision and passed as the first argument of
        ' every AddToTaskLog call below. All task-log entries from one pass therefore share this
        ' start-time string.
        Dim loopStartDateBasicFormat As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Counts rows started in this pass and goes into each task-log entry. After the second row
        ' it is 2. The entry written by the final Catch shows how many rows had been started
        ' before the failure.
        Dim iTotalCount As Integer = 0

        ' These task-log fields live at pass level, not per row. The submit stage fills them from
        ' each response, and the Finally after the submit hands them to AddToTaskLog.
        Dim taskRunSuccessBool As Boolean = False
        Dim taskRunRemarks As String = String.Empty
        Dim taskRunRequestUrl As String = String.Empty
        Dim taskRunRequestMethod As String = String.Empty
        Dim taskRunRequestHeaders As String = String.Empty
        Dim taskRunRequestBody As String = String.Empty
        Dim taskRunResponseStatusCode As Integer = 0
        Dim taskRunResponseHeaders As String = String.Empty
        Dim taskRunResponseBody As String = String.Empty
        ' Set once at the start of the pass and not reset per row, so each task-log duration is
        ' measured from the start of the pass. For example, a second row finishing 12 seconds in
        ' logs 12000 ms, not that row's own time.
        Dim loopProcessStartDate As Date = Now
        Dim loopProcessEndDate As Date = Now

        ' Written into the transaction's RequestBy and ProcessBy fields on every submit and poll,
        ' so each record this pass touches carries this fixed name.
        Dim taskRunUpdateBy As String = "Process Manager"
        ' Names given to the fetched master, detail and match tables before they are handed to
        ' InitializeTransaction.
        Dim masterTableName As String = "AcEInvoiceTransactionM"
        Dim detailTableName As String = "AcEInvoiceTransactionD"
        Dim matchAsTableName As String = "AcEInvoiceTransactionMatchDocumentAs"

        Dim docType As String = ""
        Dim docNo As String = ""
        ' Built before the Try, so an exception thrown by this constructor is not caught by this
        ' method's Catch. It would leave DoSyncData, and the consolidated pass would not be
        ' reached.
        Dim myEInvoiceApiManager As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            lblProgress.Text = String.Format("Login to LHDN Portal...")
            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
            Application.DoEvents()

            ' The certificate file is refreshed once per pass, before login. The signing step
            ' later reads the certificate name and password from this same manager.
            DoExtractSoftCertFile(myEInvoiceApiManager)
            ' If the manager is not ready or login fails, the If below skips every document and
            ' its Else throws, so the Catch marks the sync Failed and writes a task-log entry.
            Task.Run(Function() myEInvoiceApiManager.DoLogin).GetAwaiter().GetResult()

            If myEInvoiceApiManager.IsReadyToUse AndAlso myEInvoiceApiManager.IsLoginSuccess Then
                ' Reads the pending rows for this company. Each row must supply DocumentType and
                ' DocumentNumber columns, which select the master, detail and match records below.
                ' An empty table skips the loop, so only the completion message is logged and no
                ' task-log entry is written for the pass.
                Dim myPendingSubmissionDatatable As DataTable = GetEInvoiceTransaction_PendingSubmissionDocument(AcCompanyID, myDBConnection)
                Dim pendingRecordCount As Integer = myPendingSubmissionDatatable.Rows.Count
                Dim currentRecordCount As Integer = 0

                For Each mydatarow As DataRow In myPendingSubmissionDatatable.Rows
                    docType = mydatarow.Item("DocumentType").ToString
                    docNo = mydatarow.Item("DocumentNumber").ToString

                    ' iTotalCount and currentRecordCount advance together. On the third of five
                    ' rows the label reads [3/5], and that row's task-log entry gets 3.
                    iTotalCount += 1
                    currentRecordCount += 1

                    lblProgress.Text = String.Format("Submitting DocType: {0} DocNo: {1} ... [{2}/{3}]", docType, docNo, currentRecordCount.ToString, pendingRecordCount.ToString)
                    Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                    Application.DoEvents()

                    ' Each record is loaded fresh from the database by type and number. Statuses
                    ' saved by an earlier pass therefore decide below whether the record is
                    ' submitted again or only polled.
                    Dim myEInvoiceMaster As DataTable = GetAcEInvoiceTransactionMByDocumentNumber(docType, docNo, myDBConnection)
                    Dim myEInvoiceDetail As DataTable = GetAcEInvoiceTransactionDByDocumentNumber(docType, docNo, myDBConnection)
                    Dim myEInvoiceMatchAs As DataTable = GetAcEInvoiceTransactionMatchDocumentAsByDocumentNumber(docType, docNo, myDBConnection)

                    myEInvoiceMaster.TableName = masterTableName
                    myEInvoiceDetail.TableName = detailTableName
                    myEInvoiceMatchAs.TableName = matchAsTableName

                    Dim myLogStringBuilder As New StringBuilder
                    Dim myTransaction As MyInvoisTransactionM

                    ' InitializeTransaction builds the working object from the three tables. The
                    ' stored status it loads is read by the gate below, and the stored submission
                    ' UUID is what polling sends when no new submit happens. The process fields
                    ' set next start a fresh log for this run.
                    myTransaction = MyInvoisUtil.InitializeTransaction(myEInvoiceMaster, myEInvoiceDetail, myEInvoiceMatchAs)
                    ' This start date is passed to every update for this record.
                    ' EInvoiceProcessEndDate, by contrast, is moved forward after each API call.
                    myTransaction.EInvoiceProcessStartDate = Now
                    myTransaction.EInvoiceProcessLog = String.Empty
                    myTransaction.EInvoiceProcessName = "DynaMod"
                    myTransaction.EInvoiceProcessBy = taskRunUpdateBy

                    ' Only records with no status, or with status Invalid or Cancelled, are signed
                    ' and submitted. VB string comparison treats Nothing as an empty string, so
                    ' the non-short-circuit Or does not fail on a null status. A record already
                    ' Submitted skips straight to polling with its stored UUID. A record already
                    ' Valid ends polling on the first turn without making a call.
                    If String.IsNullOrEmpty(myTransaction.AcEInvoiceDocumentStatusID) Or myTransaction.AcEInvoiceDocumentStatusID = "Invalid" Or myTransaction.AcEInvoiceDocumentStatusID = "Cancelled" Then
                        Dim mainCodeNumber As String = myTransaction.EInvoiceDocumentNumber
                        Dim myMinifiedJson As String = String.Empty
                        Dim myDocument As String = String.Empty
                        Dim myDocumentHash As String = String.Empty

                        Dim mySubmitDocumentRequestDocument As MyInvoisDocument
                        Dim mySubmitDocumentRequest As MyInvoisSubmitDocumentRequest

                        Try
                            Dim isTaxPayerLogin As Boolean = False
                            Dim certFileFullName As String = String.Empty
                            Dim certPassword As String = String.Empty
                            ' TPS login signs with the taxpayer certificate. Any other login
                            ' option, including IS, uses the intermediary certificate file name
                            ' and password.
                            If myEInvoiceApiManager.ClientLoginOptionEnum = SmartEInvoiceRestApiClientManager.ClientLoginOptions.TPS Then
                                isTaxPayerLogin = True
                                certFileFullName = myEInvoiceApiManager.TaxpayerSoftCertFileName
                                certPassword = myEInvoiceApiManager.TaxpayerSoftCertFilePassword
                            Else
                                isTaxPayerLogin = False
                                certFileFullName = myEInvoiceApiManager.IntermediarySoftCertFileName
                                certPassword = myEInvoiceApiManager.IntermediarySoftCertFilePassword
                            End If

                            ' The returned string is the single source for both the encoded
                            ' document and its hash below. An exception here skips to the Catch
                            ' before any submit-stage field is changed.
                            myMinifiedJson = MyInvoisUtil.GenerateDocumentWithDigitalSignature(myTransaction, isTaxPayerLogin, certFileFullName, certPassword)
                        Catch ex As Exception
                            ' The failure is logged and this document is skipped; the pass
                            ' goes on with the remaining pending documents. No submit update or
                            ' task-log entry is written for this document.
                            Call DoAddLog_InvokeIfRequired(String.Format("Failed to generate document.{0}{0}Error: {1}", vbCrLf, ex.Message))
                            ' SyncStatus becomes Failed for the whole sync even though later rows
                            ' may still succeed. The error text is appended to SyncErrorLog for
                            ' the sync's own report.
                            SyncErrorLog.AppendLine(ex.Message)
                            SyncStatus = SyncStatusEnum.Failed
                            Continue For
                        End Try

                        ' The hash is taken over the same string that is base64-encoded, so the
                        ' document and its digest describe the same content. Changing the string
                        ' between these two calls would make them disagree.
                        myDocument = MyInvoisUtil.ConvertToBase64(myMinifiedJson)
                        myDocumentHash = MyInvoisUtil.ComputeSHA256Hash(myMinifiedJson)

                        ' One document per request. codeNumber carries the record's own document
                        ' number, and the format field is fixed to XML.
                        mySubmitDocumentRequestDocument = New MyInvoisDocument With {
                                                        .format = "XML",
                                                        .documentHash = myDocumentHash,
                                                        .codeNumber = mainCodeNumber,
                                                        .document = myDocument
                                                    }

                        ' The request holds a single document, so the accepted and rejected lists
                        ' in the response concern this record alone.
                        mySubmitDocumentRequest = New MyInvoisSubmitDocumentRequest With {
                            .documents = New List(Of MyInvoisDocument) From {mySubmitDocumentRequestDocument}
                        }

                        ' This Try has only a Finally: errors from the call are caught by the
                        ' inner Try. The Finally writes the outcome to the database and the task
                        ' log whether the call succeeded, returned an error or threw.
                        Try
                            lblProgress.Text = String.Format("Submitting document To MyInvois Portal...")
                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                            Application.DoEvents()

                            Try
                                ' Flow and statuses are reset before the call. If the call throws,
                                ' the record is saved as Submitted with empty statuses. Polling
                                ' then makes no call on any turn and only runs the three 3000 ms
                                ' waits. Because the status is empty, the next pass submits the
                                ' record again.
                                myTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                myTransaction.AcEInvoiceDocumentStatusID = String.Empty
                                myTransaction.AcEInvoiceDocumentOverallStatusID = String.Empty

                                myTransaction.EInvoiceSubmissionRequestDate = Now
                                myTransaction.EInvoiceSubmissionRequestBy = taskRunUpdateBy
                                myTransaction.EInvoiceSubmissionResponseBy = "MyInvois API"

                                ' Task.Run followed by GetAwaiter().GetResult blocks until the
                                ' submit finishes and rethrows its original exception rather than
                                ' an AggregateException. The inner Catch then logs that exception.
                                Dim submitDocumentResponse = Task.Run(Function() myEInvoiceApiManager.myAPIClient.SubmitDocument(mySubmitDocumentRequest)).GetAwaiter().GetResult()
                                myTransaction.EInvoiceProcessEndDate = Now
                                myTransaction.EInvoiceSubmissionResponseDate = Now

                                ' Request and response bodies are replaced only when present, so a
                                ' null keeps whatever value the transaction already held.
                                If submitDocumentResponse.RequestBody IsNot Nothing Then
                                    myTransaction.EInvoiceSubmissionRequestBody = submitDocumentResponse.RequestBody
                                End If

                                If submitDocumentResponse.Body IsNot Nothing Then
                                    myTransaction.EInvoiceSubmissionResponseBody = submitDocumentResponse.Body
                                End If

                                ' These copies feed the task-log entry written in the Finally. The
                                ' bodies are read back from the transaction, so the task log
                                ' matches what the database update stores.
                                taskRunRequestUrl = submitDocumentResponse.RequestUrl
                                taskRunRequestHeaders = submitDocumentResponse.RequestHeaders
                                taskRunRequestBody = myTransaction.EInvoiceSubmissionRequestBody
                                taskRunResponseStatusCode = submitDocumentResponse.StatusCode
                                If submitDocumentResponse.Headers IsNot Nothing Then
                                    taskRunResponseHeaders = submitDocumentResponse.Headers
                                End If
                                taskRunResponseBody = myTransaction.EInvoiceSubmissionResponseBody

                                ' IsSuccessStatusCode reflects only the HTTP outcome. Whether the
                                ' document itself was accepted or rejected is read from the two
                                ' lists inside Data.
                                If submitDocumentResponse.IsSuccessStatusCode Then
                                    myTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                    myTransaction.AcEInvoiceDocumentStatusID = String.Empty
                                    myTransaction.AcEInvoiceDocumentOverallStatusID = String.Empty
                                    ' The submission UUID saved here is what each GetSubmission
                                    ' poll below sends.
                                    myTransaction.EInvoiceSubmissionUUID = submitDocumentResponse.Data.submissionUID
                                    myTransaction.EInvoiceSubmissionDocumentIsRejected = "N"

                                    myLogStringBuilder.AppendLine("Document submitted Get success response.")

                                    ' Acceptance sets status Submitted and overall status
                                    ' InProgress, the pair that lets the polling loop call
                                    ' GetSubmission. The same uuid goes to both the validation and
                                    ' submission-document fields, and the reason fetch later uses
                                    ' the validation one. If both lists come back empty, the
                                    ' statuses stay empty and the record is treated like a thrown
                                    ' call.
                                    For Each myAcceptedDocument As MyInvoisAcceptedDocument In submitDocumentResponse.Data.acceptedDocuments
                                        myTransaction.EInvoiceValidationUUID = myAcceptedDocument.uuid
                                        myTransaction.EInvoiceSubmissionDocumentUUID = myAcceptedDocument.uuid
                                        myTransaction.EInvoiceSubmissionDocumentInvoiceCodeNumber = myAcceptedDocument.invoiceCodeNumber
                                        myTransaction.AcEInvoiceDocumentFlowID = "Accepted"
                                        myTransaction.AcEInvoiceDocumentStatusID = "Submitted"
                                        myTransaction.AcEInvoiceDocumentOverallStatusID = "InProgress"

                                        myLogStringBuilder.AppendLine("Document accepted.")

                                        lblProgress.Text = String.Format("Document accepted...")
                                        Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                                        Application.DoEvents()
                                    Next

                                    ' A rejection sets status and overall status to Invalid. That
                                    ' makes the poll condition false and the exit check true on
                                    ' the first turn, so no GetSubmission call is made.
                                    For Each myRejectedDocument As MyInvoisRejectedDocument In submitDocumentResponse.Data.rejectedDocuments
                                        ' This loop runs after the accepted loop. If a response
                                        ' listed the document in both, the rejected values are the
                                        ' ones kept. A rejected record stays Invalid, so the gate
                                        ' at the top of the row resubmits it on the next pass.
                                        myTransaction.EInvoiceSubmissionDocumentIsRejected = "Y"
                                        myTransaction.EInvoiceSubmissionDocumentRejectedErrorCode = myRejectedDocument.error.code
                                        myTransaction.EInvoiceSubmissionDocumentRejectedErrorMessage = myRejectedDocument.error.message
                                        myTransaction.AcEInvoiceDocumentFlowID = "Rejected"
                                        myTransaction.AcEInvoiceDocumentStatusID = "Invalid"
                                        myTransaction.AcEInvoiceDocumentOverallStatusID = "Invalid"

                                        myLogStringBuilder.AppendLine("Document rejected.")
                                        myLogStringBuilder.AppendLine(String.Format("Document rejected reason: {0}", myRejectedDocument.error.message))

                                        lblProgress.Text = String.Format("Document rejected...")
                                        Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                                        Application.DoEvents()
                                    Next
                                Else
                                    ' The error path sets status Invalid, so polling is skipped,
                                    ' and the reason fetch after the loop is skipped because the
                                    ' flow is not Validated - Failed. Flow stays Submitted rather than Rejected.
                                    myTransaction.EInvoiceSubmissionResponseErrorHttpStatusCode = submitDocumentResponse.StatusCode.ToString
                                    ' The error body may be missing, so code and message are
                                    ' copied only when both ErrorResponse and its error are
                                    ' present. The HTTP status code is recorded either way.
                                    If submitDocumentResponse.ErrorResponse IsNot Nothing AndAlso submitDocumentResponse.ErrorResponse.error IsNot Nothing Then
                                        myTransaction.EInvoiceSubmissionResponseErrorCode = submitDocumentResponse.ErrorResponse.error.code
                                        myTransaction.EInvoiceSubmissionResponseErrorMessage = submitDocumentResponse.ErrorResponse.error.message
                                    End If
                                    myTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                    ' Invalid is one of the gate's resubmit statuses, so a record
                                    ' that got an error response here is signed and submitted
                                    ' again on the next pass.
                                    myTransaction.AcEInvoiceDocumentStatusID = "Invalid"
                                    myTransaction.AcEInvoiceDocumentOverallStatusID = "Invalid"

                                    myLogStringBuilder.AppendLine("Document submitted get failed response.")

                                    lblProgress.Text = String.Format("Document submitted get failed response...")
                                    Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                                    Application.DoEvents()

                                    ' Detail entries from the error body go only into the process
                                    ' log, one line each as code and message.
                                    If submitDocumentResponse.ErrorResponse IsNot Nothing AndAlso submitDocumentResponse.ErrorResponse.error IsNot Nothing AndAlso submitDocumentResponse.ErrorResponse.error.details IsNot Nothing Then
                                        For Each myErrorDetail As MyInvoisStandardError In submitDocumentResponse.ErrorResponse.error.details
                                            myLogStringBuilder.AppendLine(String.Format("Detail Error Code: {0} with Message: {1}", myErrorDetail.code, myErrorDetail.message))
                                        Next
                                    End If
                                End If

                            Catch ex As Exception
                                ' A thrown call leaves the fields as they were set before the call
                                ' and adds only this line to the log.
                                myLogStringBuilder.AppendLine(String.Format("Submit Document error: {0}", ex.Message))
                            End Try
                        Finally
                            lblProgress.Text = String.Format("Updating response...")
                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                            Application.DoEvents()

                            ' The trimmed log becomes the process log. The builder keeps growing
                            ' through the polls below, so later updates store the submit lines
                            ' plus each poll's lines, until an Invalid reason fetch clears it.
                            myTransaction.EInvoiceProcessLog = myLogStringBuilder.ToString.Trim

                            ' The Boolean returned by the update becomes this row's task-log
                            ' success flag. It reflects the database write, not the portal's
                            ' answer.
                            taskRunSuccessBool = DoAcEInvoiceTransactionM_SubmitDocument_Update(
                            myTransaction.AcEInvoiceTransactionMID,
                            myTransaction.AcEInvoiceDocumentFlowID,
                            myTransaction.AcEInvoiceDocumentStatusID,
                            myTransaction.AcEInvoiceDocumentOverallStatusID,
                            myTransaction.EInvoiceSubmissionUUID,
                            myTransaction.EInvoiceValidationUUID,
                            myTransaction.EInvoiceSubmissionDocumentUUID,
                            myTransaction.EInvoiceSubmissionDocumentInvoiceCodeNumber,
                            myTransaction.EInvoiceSubmissionDocumentIsRejected,
                            myTransaction.EInvoiceSubmissionDocumentRejectedErrorCode,
                            myTransaction.EInvoiceSubmissionDocumentRejectedErrorMessage,
                            myTransaction.EInvoiceSubmissionDocumentRejectedErrorTarget,
                            myTransaction.EInvoiceSubmissionDocumentRejectedErrorDetails,
                            myTransaction.EInvoiceSubmissionRequestDate,
                            myTransaction.EInvoiceSubmissionRequestBy,
                            myTransaction.EInvoiceSubmissionRequestBody,
                            myTransaction.EInvoiceSubmissionResponseDate,
                            myTransaction.EInvoiceSubmissionResponseBy,
                            myTransaction.EInvoiceSubmissionResponseBody,
                            myTransaction.EInvoiceSubmissionResponseIsError,
                            myTransaction.EInvoiceSubmissionResponseErrorHttpStatusCode,
                            myTransaction.EInvoiceSubmissionResponseErrorCode,
                            myTransaction.EInvoiceSubmissionResponseErrorMessage,
                            myTransaction.EInvoiceSubmissionResponseErrorTarget,
                            myTransaction.EInvoiceSubmissionResponseErrorDetails,
                            myTransaction.EInvoiceProcessLog,
                            myTransaction.EInvoiceProcessName,
                            myTransaction.EInvoiceProcessBy,
                            myTransaction.EInvoiceProcessStartDate,
                            myTransaction.EInvoiceProcessEndDate,
                            myDBConnection)

                            ' Remarks take the untrimmed log text for this row. The duration uses
                            ' the pass-level start date, as described where that date is declared.
                            taskRunRemarks = myLogStringBuilder.ToString
                            loopProcessEndDate = Now
                            Dim ts As TimeSpan = loopProcessEndDate - loopProcessStartDate

                            Call AddToTaskLog(loopStartDateBasicFormat, iTotalCount, taskRunSuccessBool, taskRunRemarks, taskRunRequestUrl, taskRunRequestMethod, taskRunRequestHeaders, taskRunRequestBody, taskRunResponseStatusCode, taskRunResponseHeaders, taskRunResponseBody, loopProcessStartDate, loopProcessEndDate, Convert.ToInt64(ts.TotalMilliseconds))
                        End Try
                    End If

                    ' Polling runs three turns at most. A turn calls GetSubmission only while
                    ' status is Submitted or overall status is InProgress. It stops once status is
                    ' Valid or Invalid, and otherwise waits three seconds. For example, a document
                    ' accepted on submit and reported Valid on the second poll costs two calls and
                    ' one wait. A document still pending after three polls costs three calls and
                    ' nine seconds.
                    Dim getSubmissionloopCount As Integer = 3
                    For iLoop As Integer = 1 To getSubmissionloopCount
                        ' Any other state, such as the empty statuses left after a thrown submit,
                        ' passes this turn without a call but still reaches the exit check and the
                        ' wait below.
                        If myTransaction.AcEInvoiceDocumentStatusID = "Submitted" Or myTransaction.AcEInvoiceDocumentOverallStatusID = "InProgress" Then
                            lblProgress.Text = String.Format(String.Format("Attempting to get submission status...[{0}/{1}]", iLoop.ToString, getSubmissionloopCount.ToString))
                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                            Application.DoEvents()

                            Try
                                myTransaction.EInvoiceGetSubmissionRequestDate = Now
                                myTransaction.EInvoiceGetSubmissionRequestBy = taskRunUpdateBy
                                myTransaction.EInvoiceGetSubmissionResponseBy = "MyInvois API"

                                ' For a record not submitted in this pass, the UUID comes from the
                                ' stored transaction. The lambda reads the field when the task
                                ' runs, after the assignments above.
                                Dim myGetSubmissionResponse = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetSubmission(myTransaction.EInvoiceSubmissionUUID)).GetAwaiter().GetResult()
                                myTransaction.EInvoiceProcessEndDate = Now
                                myTransaction.EInvoiceGetSubmissionResponseDate = Now

                                If myGetSubmissionResponse.RequestBody IsNot Nothing Then
                                    myTransaction.EInvoiceGetSubmissionRequestBody = myGetSubmissionResponse.RequestBody
                                End If

                                If myGetSubmissionResponse.Body IsNot Nothing Then
                                    myTransaction.EInvoiceGetSubmissionResponseBody = myGetSubmissionResponse.Body
                                End If

                                'response success data related fields
                                'response error data related fields
                                If myGetSubmissionResponse.IsSuccessStatusCode Then
                                    ' SubmissionUUID is refreshed from the response. The overall
                                    ' status stored here is overwritten below with the document
                                    ' status when the document is Valid or Invalid.
                                    myTransaction.EInvoiceSubmissionUUID = myGetSubmissionResponse.Data.submissionUid
                                    myTransaction.EInvoiceGetSubmissionOutputDocumentCount = myGetSubmissionResponse.Data.documentCount
                                    myTransaction.EInvoiceGetSubmissionOutputOverallStatus = myGetSubmissionResponse.Data.overallStatus
                                    myTransaction.EInvoiceGetSubmissionOutputSubmissionUUID = myGetSubmissionResponse.Data.submissionUid
                                    myTransaction.AcEInvoiceDocumentOverallStatusID = myGetSubmissionResponse.Data.overallStatus

                                    ' Each summary entry overwrites the same transaction fields,
                                    ' so with more than one entry the last entry's values are
                                    ' kept.
                                    For Each mySubmissionDocument As DocumentSummary In myGetSubmissionResponse.Data.documentSummary
                                        ' Valid and Invalid set both the flow and the overall
                                        ' status. Submitted and Cancelled change only the flow,
                                        ' and any other status leaves the flow as it was.
                                        If mySubmissionDocument.status = "Valid" Then

                                            myTransaction.AcEInvoiceDocumentFlowID = "Validated - Success"
                                            myTransaction.AcEInvoiceDocumentOverallStatusID = mySubmissionDocument.status

                                            lblProgress.Text = String.Format("Validated - Success")
                                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            Application.DoEvents()

                                        ElseIf mySubmissionDocument.status = "Invalid" Then
                                            myTransaction.AcEInvoiceDocumentFlowID = "Validated - Failed"
                                            myTransaction.AcEInvoiceDocumentOverallStatusID = mySubmissionDocument.status

                                            lblProgress.Text = String.Format("Validated - Failed")
                                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            Application.DoEvents()

                                        ElseIf mySubmissionDocument.status = "Submitted" Then
                                            myTransaction.AcEInvoiceDocumentFlowID = "Accepted"

                                            lblProgress.Text = String.Format("Accepted")
                                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            Application.DoEvents()

                                        ElseIf mySubmissionDocument.status = "Cancelled" Then
                                            myTransaction.AcEInvoiceDocumentFlowID = "Cancellation - Success"

                                            lblProgress.Text = String.Format("Cancellation - Success")
                                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            Application.DoEvents()

                                        End If

                                        myTransaction.EInvoiceValidationUUID = mySubmissionDocument.uuid

                                        ' The validation time falls back to the current time when
                                        ' the portal value does not parse as a date. The date
                                        ' field keeps only the date part, with the time set to
                                        ' midnight.
                                        Dim myEInvoiceValidationDateTime As Date = Now
                                        If IsDate(mySubmissionDocument.dateTimeValidated) Then
                                            myEInvoiceValidationDateTime = Convert.ToDateTime(mySubmissionDocument.dateTimeValidated)
                                        End If
                                        myTransaction.EInvoiceValidationDateTime = myEInvoiceValidationDateTime
                                        myTransaction.EInvoiceValidationDate = myEInvoiceValidationDateTime.Date
                                        ' The share link joins the portal URL, the uuid, the
                                        ' literal share and the long id with slashes. For example,
                                        ' portal P, uuid U and long id L give P/U/share/L.
                                        myTransaction.EInvoiceValidationLink = String.Format("{0}/{1}/share/{2}", myEInvoiceApiManager.InvoicingPortalUrl, mySubmissionDocument.uuid, mySubmissionDocument.longId)

                                        ' Date fields are copied only when IsDate accepts the
                                        ' text. A missing or unparsable value leaves the earlier
                                        ' value in place instead of making Convert.ToDateTime
                                        ' throw.
                                        If IsDate(mySubmissionDocument.dateTimeReceived) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDateTimeReceived = Convert.ToDateTime(mySubmissionDocument.dateTimeReceived)
                                        End If
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentUUID = mySubmissionDocument.uuid
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = mySubmissionDocument.submissionUid
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentLongID = mySubmissionDocument.longId
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentInternalID = mySubmissionDocument.internalId
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTypeName = mySubmissionDocument.typeName
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTypeVersionName = mySubmissionDocument.typeVersionName
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentIssuerTIN = mySubmissionDocument.issuerTin
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentIssuerName = mySubmissionDocument.issuerName
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentReceiverID = mySubmissionDocument.receiverId
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentReceiverName = mySubmissionDocument.receiverName
                                        If IsDate(mySubmissionDocument.dateTimeIssued) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Convert.ToDateTime(mySubmissionDocument.dateTimeIssued)
                                        End If
                                        If IsDate(mySubmissionDocument.dateTimeReceived) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Convert.ToDateTime(mySubmissionDocument.dateTimeReceived)
                                        End If
                                        If IsDate(mySubmissionDocument.dateTimeValidated) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Convert.ToDateTime(mySubmissionDocument.dateTimeValidated)
                                        End If
                                        ' Amounts and the document status are copied as received,
                                        ' without parsing or conversion.
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTotalSales = mySubmissionDocument.totalSales
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTotalDiscount = mySubmissionDocument.totalDiscount
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentNetAmount = mySubmissionDocument.netAmount
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTotal = mySubmissionDocument.total
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentStatus = mySubmissionDocument.status
                                        If IsDate(mySubmissionDocument.cancelDateTime) Then
                                            myTransaction.EInvoiceGetSubmissionOutputCancelDateTime = Convert.ToDateTime(mySubmissionDocument.cancelDateTime)
                                        End If
                                        If IsDate(mySubmissionDocument.rejectRequestDateTime) Then
                                            myTransaction.EInvoiceGetSubmissionOutputRejectRequestDateTime = Convert.ToDateTime(mySubmissionDocument.rejectRequestDateTime)
                                        End If
                                        ' The status reason from an earlier poll is kept when this
                                        ' poll returns none.
                                        If mySubmissionDocument.documentStatusReason IsNot Nothing Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentStatusReason = mySubmissionDocument.documentStatusReason
                                        End If
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = mySubmissionDocument.createdByUserId

                                        ' This assignment drives the exit check after the turn.
                                        ' Valid or Invalid ends polling; Submitted leads to
                                        ' another wait and poll.
                                        myTransaction.AcEInvoiceDocumentStatusID = mySubmissionDocument.status

                                        ' For an Invalid document the reasons are fetched at once.
                                        ' On success the log is cleared and replaced with a name
                                        ' and status block per validation step, with error code
                                        ' and message added only for steps that carry an error. A
                                        ' failure here only appends a line, so the poll update
                                        ' still runs.
                                        If mySubmissionDocument.status = "Invalid" Then
                                            Try
                                                Dim getDocumentDetailsResponse = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetDocumentDetails(mySubmissionDocument.uuid)).GetAwaiter().GetResult()

                                                If getDocumentDetailsResponse.IsSuccessStatusCode Then
                                                    myLogStringBuilder.Clear()
                                                    myLogStringBuilder.AppendLine(String.Format("Invalid reasons:"))
                                                    For Each validationStep As ValidationStepResult In getDocumentDetailsResponse.Data.validationResults.validationSteps
                                                        myLogStringBuilder.AppendLine(String.Format("Validation Name: {0}", validationStep.name))
                                                        myLogStringBuilder.AppendLine(String.Format("Validation Status: {0}", validationStep.status))
                                                        If validationStep.error IsNot Nothing Then
                                                            myLogStringBuilder.AppendLine(String.Format("Validation Error Code: {0}", validationStep.error.code))
                                                            myLogStringBuilder.AppendLine(String.Format("Validation Error Message: {0}", validationStep.error.message))
                                                        End If
                                                    Next
                                                End If
                                            Catch ex As Exception
                                                myLogStringBuilder.AppendLine(String.Format("Get Document Details error: {0}", ex.Message))
                                            End Try
                                        End If

                                    Next

                                    ' if cannot get valid result, then add the log. This is to improve processing time because next cycle will check again.
                                    If myGetSubmissionResponse.Data.documentSummary.Count = 0 Then
                                        myLogStringBuilder.AppendLine("Get Submission get success response, but with empty document summary returned.")
                                        ' Continue For inside the Try still runs the Finally, so
                                        ' this poll is saved. It skips the exit check and the
                                        ' three-second wait, so three empty summaries in a row
                                        ' make three back-to-back calls with no waiting.
                                        Continue For
                                    Else
                                        ' The summary line records the statuses after the last
                                        ' entry was applied, which are the values the exit check
                                        ' below will test.
                                        myLogStringBuilder.AppendLine("Get Submission get success response.")
                                        myLogStringBuilder.AppendLine(String.Format("Get Submission get success response: Document Status: {0}; Document Overall Status: {1}", myTransaction.AcEInvoiceDocumentStatusID, myTransaction.AcEInvoiceDocumentOverallStatusID))
                                    End If

                                Else
                                    ' A failed response leaves the statuses unchanged, so the next
                                    ' turn polls again under the same condition. After the third
                                    ' turn the loop ends following its wait.
                                    myLogStringBuilder.AppendLine("Get Submission get failed response.")

                                    If myGetSubmissionResponse.ErrorResponse IsNot Nothing AndAlso myGetSubmissionResponse.ErrorResponse.error IsNot Nothing Then
                                        myLogStringBuilder.AppendLine(String.Format("Failed response with error code: {0}; error message: {1}", myGetSubmissionResponse.ErrorResponse.error.code, myGetSubmissionResponse.ErrorResponse.error.message))
                                        ' Error code and message are stored only when the error
                                        ' body is present. When details exist, the target is
                                        ' cleared and the details are stored as indented JSON
                                        ' serialized by Newtonsoft.Json.
                                        myTransaction.EInvoiceGetSubmissionResponseErrorCode = myGetSubmissionResponse.ErrorResponse.error.code
                                        myTransaction.EInvoiceGetSubmissionResponseErrorMessage = myGetSubmissionResponse.ErrorResponse.error.message

                                        If myGetSubmissionResponse.ErrorResponse.error.details IsNot Nothing Then
                                            myTransaction.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                                            myTransaction.EInvoiceGetSubmissionResponseErrorDetails = JsonConvert.SerializeObject(myGetSubmissionResponse.ErrorResponse.error.details, Formatting.Indented)

                                            For Each errorDetail As MyInvoisStandardError In myGetSubmissionResponse.ErrorResponse.error.details
                                                myLogStringBuilder.AppendLine(String.Format("Detail Error Code: {0} with Message: {1}", errorDetail.code, errorDetail.message))
                                            Next
                                        End If
                                    End If

                                End If

                            Catch ex As Exception
                                ' A thrown poll also leaves the statuses as they were, so the next
                                ' turn polls again.
                                myLogStringBuilder.AppendLine(String.Format("Get Submission error: {0}", ex.Message))
                            Finally
                                ' Every polled turn, whether it succeeded, failed or threw, ends
                                ' with this update. One record can therefore receive up to three
                                ' GetSubmission writes per pass.
                                myTransaction.EInvoiceProcessLog = myLogStringBuilder.ToString.Trim

                                Dim myGetSubmissionTransaction As MyInvoisTransactionM = myTransaction
                                Call DoAcEInvoiceTransactionM_GetSubmission_Update(
                                                                myGetSubmissionTransaction.AcEInvoiceTransactionMID,
                                                                myGetSubmissionTransaction.AcEInvoiceDocumentFlowID,
                                                                myGetSubmissionTransaction.AcEInvoiceDocumentStatusID,
                                                                myGetSubmissionTransaction.AcEInvoiceDocumentOverallStatusID,
                                                                myGetSubmissionTransaction.EInvoiceSubmissionUUID,
                                                                myGetSubmissionTransaction.EInvoiceValidationUUID,
                                                                myGetSubmissionTransaction.EInvoiceValidationDateTime,
                                                                myGetSubmissionTransaction.EInvoiceValidationDate,
                                                                myGetSubmissionTransaction.EInvoiceValidationLink,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionRequestDate,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionRequestBy,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionRequestBody,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionResponseDate,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionResponseBy,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionResponseBody,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionResponseIsError,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionResponseErrorHttpStatusCode,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionResponseErrorCode,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionResponseErrorMessage,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionResponseErrorTarget,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionResponseErrorDetails,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputSubmissionUUID,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentCount,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDateTimeReceived,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputOverallStatus,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentUUID,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentSubmissionUUID,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentLongID,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentInternalID,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentTypeName,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentTypeVersionName,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentIssuerTIN,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentIssuerName,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentReceiverID,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentReceiverName,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeIssued,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeReceived,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeValidated,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentTotalSales,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentTotalDiscount,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentNetAmount,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentTotal,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentStatus,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputCancelDateTime,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputRejectRequestDateTime,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentStatusReason,
                                                                myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentCreatedByUserID,
                                                                myGetSubmissionTransaction.EInvoiceProcessLog,
                                                                myGetSubmissionTransaction.EInvoiceProcessBy,
                                                                myGetSubmissionTransaction.EInvoiceProcessName,
                                                                myGetSubmissionTransaction.EInvoiceProcessStartDate,
                                                                myGetSubmissionTransaction.EInvoiceProcessEndDate,
                                                                myDBConnection)
                            End Try
                        End If

                        ' Valid or Invalid ends polling without the wait. A record that entered
                        ' the row as Valid was not resubmitted, so it exits here on the first turn
                        ' without any call.
                        If myTransaction.AcEInvoiceDocumentStatusID = "Valid" Or myTransaction.AcEInvoiceDocumentStatusID = "Invalid" Then
                            Exit For
                        End If

                        ' The pass waits 3000 ms before the next poll.
                        System.Threading.Tasks.Task.Delay(3000).Wait()
                    Next

                    ' This runs for every document that polling found Invalid; a rejection or an
                    ' error response has no validated document, so its flow keeps this from
                    ' running. Only the log and process fields are written.
                    If myTransaction.AcEInvoiceDocumentStatusID = "Invalid" AndAlso myTransaction.AcEInvoiceDocumentFlowID = "Validated - Failed" Then
                        ' Reason fetch for a document that polling validated as Invalid. The poll
                        ' already fetched these reasons; this call clears and refills the log with
                        ' them again, or appends an error line if it fails.
                        Try
                            lblProgress.Text = String.Format(String.Format("Getting Invalid Document reason..."))
                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                            Application.DoEvents()

                            ' Uses the validation UUID set by the last summary entry applied
                            ' during polling.
                            Dim getDocumentDetailsResponse = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetDocumentDetails(myTransaction.EInvoiceValidationUUID)).GetAwaiter().GetResult()

                            If getDocumentDetailsResponse.IsSuccessStatusCode Then
                                myLogStringBuilder.Clear()
                                myLogStringBuilder.AppendLine(String.Format("Invalid reasons:"))
                                For Each validationStep As ValidationStepResult In getDocumentDetailsResponse.Data.validationResults.validationSteps
                                    myLogStringBuilder.AppendLine(String.Format("Validation Name: {0}", validationStep.name))
                                    myLogStringBuilder.AppendLine(String.Format("Validation Status: {0}", validationStep.status))
                                    If validationStep.error IsNot Nothing Then
                                        myLogStringBuilder.AppendLine(String.Format("Validation Error Code: {0}", validationStep.error.code))
                                        myLogStringBuilder.AppendLine(String.Format("Validation Error Message: {0}", validationStep.error.message))
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                            myLogStringBuilder.AppendLine(String.Format("Get Document Details error: {0}", ex.Message))
                        Finally
                            ' The update stores only the log and process fields, so the statuses
                            ' stay as the last poll update saved them.
                            myTransaction.EInvoiceProcessLog = myLogStringBuilder.ToString

                            Call DoAcEInvoiceTransactionM_GetDocumentDetails_Update(
                                                            myTransaction.AcEInvoiceTransactionMID,
                                                            myTransaction.EInvoiceProcessLog,
                                                            myTransaction.EInvoiceProcessBy,
                                                            myTransaction.EInvoiceProcessName,
                                                            myTransaction.EInvoiceProcessStartDate,
                                                            myTransaction.EInvoiceProcessEndDate,
                                                            myDBConnection)
                        End Try
                    End If
                Next

                ' Logged once after all rows, whether or not individual rows failed to sign or
                ' submit.
                lblProgress.Text = String.Format("Submit Document process completed.")
                Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                Application.DoEvents()

            Else
                ' IsReadyToUse picks the message: a ready manager means the login itself was
                ' refused, while an unready one means configuration is incomplete. Either way,
                ' control jumps to the Catch below.
                Throw New Exception(If(myEInvoiceApiManager.IsReadyToUse, "Login to LHDN portal was refused.", "Your e-Invoice configuration not ready for the process."))
            End If

        Catch ex As Exception
            ' Any exception escaping the pass lands here
            ' and is reported with the login-failure text. The sync is marked Failed, and one
            ' task-log entry is written with empty request and response data.
            taskRunSuccessBool = False

            lblProgress.Text = String.Format("Failed to login to LHDN portal. Please ensure credential is correct or try again later.{0}Store ID: {1}{0}{0}Message: {2}", vbCrLf, myEInvoiceApiManager.AcEInvoiceStoreID, ex.Message)
            Call DoAddLog_InvokeIfRequired(lblProgress.Text)

            ' The message is added to SyncErrorLog and the whole sync is marked Failed. The
            ' consolidated pass in DoSyncData still runs afterwards.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed

            Application.DoEvents()

            loopProcessEndDate = Now
            Dim ts As TimeSpan = loopProcessEndDate - loopProcessStartDate

            ' Remarks still hold the log of the last row that reached its submit Finally, if any,
            ' so this failure entry can carry that row's text.
            Call AddToTaskLog(loopStartDateBasicFormat, iTotalCount, taskRunSuccessBool, taskRunRemarks, String.Empty, String.Empty, String.Empty, String.Empty,
                              0, String.Empty, String.Empty, loopProcessStartDate, loopProcessEndDate,
                              Convert.ToInt64(ts.TotalMilliseconds))
        End Try

    End Sub


    ''' <summary>
    ''' Consolidated-invoice pass. It follows the same submit, poll and reason-fetch sequence as
    ''' DoSubmitEInvoice, with four differences. An expiry update runs before login, pending rows
    ''' come from the consolidated query, each record is loaded by number alone with no match table,
    ''' and every write goes to the consolidated update methods.
    ''' </summary>
    Private Sub DoSubmitEInvoiceConsolidateInvoice()
        lblProgress.Text = String.Format("Processing Submit E-Invoice Consolidate Invoices...")
        Call DoAddLog_InvokeIfRequired(lblProgress.Text)
        Application.DoEvents()

        Dim CurrentSQLConnection As New SqlConnection(myDBConnection.DBConnectionString)

        ' This pass keeps its own task-log state: a new start-time string, a count restarting at
        ' zero, and a start date from which all of this pass's durations are measured.
        Dim loopStartDateBasicFormat As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim iTotalCount As Integer = 0

        Dim taskRunSuccessBool As Boolean = False
        Dim taskRunRemarks As String = String.Empty
        Dim taskRunRequestUrl As String = String.Empty
        Dim taskRunRequestMethod As String = String.Empty
        Dim taskRunRequestHeaders As String = String.Empty
        Dim taskRunRequestBody As String = String.Empty
        Dim taskRunResponseStatusCode As Integer = 0
        Dim taskRunResponseHeaders As String = String.Empty
        Dim taskRunResponseBody As String = String.Empty
        Dim loopProcessStartDate As Date = Now
        Dim loopProcessEndDate As Date = Now

        ' Same fixed name as in the first pass, written into RequestBy and ProcessBy.
        Dim taskRunUpdateBy As String = "Process Manager"
        Dim masterTableName As String = "AcEInvoiceTransactionM"
        Dim detailTableName As String = "AcEInvoiceTransactionD"

        Dim docType As String = ""
        Dim docNo As String = ""
        ' A second manager with its own login; no session from the first pass is reused. It is
        ' built outside the Try, so an exception from its constructor leaves DoSyncData.
        Dim myEInvoiceApiManager As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            lblProgress.Text = String.Format("Performing Submission Expiry Process E-Invoice Consolidated Invoices...")
            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
            Application.DoEvents()

            ' The expiry update runs before login, so it happens even when login later fails. If
            ' it throws, the Catch reports the error with the login-failure text and no rows are
            ' processed.
            GetEInvoiceTransaction_ConsolidatedInvoice_UpdateSubmissionExpired(AcCompanyID, myDBConnection)

            lblProgress.Text = String.Format("Login to LHDN Portal...")
            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
            Application.DoEvents()

            ' The certificate file is deleted and rewritten again for this pass, before this
            ' pass's own login.
            DoExtractSoftCertFile(myEInvoiceApiManager)
            ' A failed or unready login skips all records and throws to the Catch, which marks the
            ' sync Failed.
            Task.Run(Function() myEInvoiceApiManager.DoLogin).GetAwaiter().GetResult()

            If myEInvoiceApiManager.IsReadyToUse AndAlso myEInvoiceApiManager.IsLoginSuccess Then
                ' Pending consolidated rows also supply DocumentType and DocumentNumber. An empty
                ' result writes no task-log entry for the pass.
                Dim myPendingSubmissionDatatable As DataTable = GetEInvoiceTransaction_ConsolidateInvoice_PendingSubmissionDocument(AcCompanyID, myDBConnection)
                Dim pendingRecordCount As Integer = myPendingSubmissionDatatable.Rows.Count
                Dim currentRecordCount As Integer = 0

                For Each mydatarow As DataRow In myPendingSubmissionDatatable.Rows
                    docType = mydatarow.Item("DocumentType").ToString
                    docNo = mydatarow.Item("DocumentNumber").ToString

                    iTotalCount += 1
                    currentRecordCount += 1

                    lblProgress.Text = String.Format("Submitting DocType: {0} DocNo: {1} ... [{2}/{3}]", docType, docNo, currentRecordCount.ToString, pendingRecordCount.ToString)
                    Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                    Application.DoEvents()

                    ' Consolidated master and detail are looked up by document number alone.
                    ' DocumentType appears only in the progress text.
                    Dim myEInvoiceMaster As DataTable = GetAcEInvoiceConsolidateMByRecordNumber(docNo, myDBConnection)
                    Dim myEInvoiceDetail As DataTable = GetAcEInvoiceConsolidateDByRecordNumber(docNo, myDBConnection)

                    myEInvoiceMaster.TableName = masterTableName
                    myEInvoiceDetail.TableName = detailTableName

                    Dim myLogStringBuilder As New StringBuilder
                    Dim myTransaction As MyInvoisTransactionM

                    ' The two-table overload builds the transaction without match documents. The
                    ' status it loads drives the same gate as in the first pass.
                    myTransaction = MyInvoisUtil.InitializeTransaction(myEInvoiceMaster, myEInvoiceDetail)
                    myTransaction.EInvoiceProcessStartDate = Now
                    myTransaction.EInvoiceProcessLog = String.Empty
                    myTransaction.EInvoiceProcessName = "DynaMod"
                    myTransaction.EInvoiceProcessBy = taskRunUpdateBy

                    ' Same gate as the first pass: records with no status, Invalid or Cancelled
                    ' are signed and submitted, and any other status goes straight to polling.
                    If String.IsNullOrEmpty(myTransaction.AcEInvoiceDocumentStatusID) Or myTransaction.AcEInvoiceDocumentStatusID = "Invalid" Or myTransaction.AcEInvoiceDocumentStatusID = "Cancelled" Then
                        Dim mainCodeNumber As String = myTransaction.EInvoiceDocumentNumber
                        Dim myMinifiedJson As String = String.Empty
                        Dim myDocument As String = String.Empty
                        Dim myDocumentHash As String = String.Empty

                        Dim mySubmitDocumentRequestDocument As MyInvoisDocument
                        Dim mySubmitDocumentRequest As MyInvoisSubmitDocumentRequest

                        Try
                            Dim isTaxPayerLogin As Boolean = False
                            Dim certFileFullName As String = String.Empty
                            Dim certPassword As String = String.Empty
                            ' Certificate choice follows the same rule: TPS uses the taxpayer
                            ' certificate, and any other option uses the intermediary one.
                            If myEInvoiceApiManager.ClientLoginOptionEnum = SmartEInvoiceRestApiClientManager.ClientLoginOptions.TPS Then
                                isTaxPayerLogin = True
                                certFileFullName = myEInvoiceApiManager.TaxpayerSoftCertFileName
                                certPassword = myEInvoiceApiManager.TaxpayerSoftCertFilePassword
                            Else
                                isTaxPayerLogin = False
                                certFileFullName = myEInvoiceApiManager.IntermediarySoftCertFileName
                                certPassword = myEInvoiceApiManager.IntermediarySoftCertFilePassword
                            End If

                            myMinifiedJson = MyInvoisUtil.GenerateDocumentWithDigitalSignature(myTransaction, isTaxPayerLogin, certFileFullName, certPassword)
                        Catch ex As Exception
                            ' The failure is logged and this record is skipped; the pass goes on
                            ' with the remaining records. No update is written for this record.
                            Call DoAddLog_InvokeIfRequired(String.Format("Failed to generate document.{0}{0}Error: {1}", vbCrLf, ex.Message))
                            ' The sync is marked Failed while the loop moves on, so a pass with
                            ' one record that cannot be signed still ends Failed.
                            SyncErrorLog.AppendLine(ex.Message)
                            SyncStatus = SyncStatusEnum.Failed
                            Continue For
                        End Try

                        ' Encoding and hashing take the same string, so the digest matches the
                        ' encoded content.
                        myDocument = MyInvoisUtil.ConvertToBase64(myMinifiedJson)
                        myDocumentHash = MyInvoisUtil.ComputeSHA256Hash(myMinifiedJson)

                        mySubmitDocumentRequestDocument = New MyInvoisDocument With {
                                                            .format = "XML",
                                                            .documentHash = myDocumentHash,
                                                            .codeNumber = mainCodeNumber,
                                                            .document = myDocument
                                                        }

                        ' Single-document request, so the response's accepted and rejected lists
                        ' concern this record alone.
                        mySubmitDocumentRequest = New MyInvoisSubmitDocumentRequest With {
                            .documents = New List(Of MyInvoisDocument) From {mySubmitDocumentRequestDocument}
                        }

                        ' The Finally saves the submit outcome to the consolidated table and
                        ' writes the task-log entry, whatever happened in the inner Try.
                        Try
                            lblProgress.Text = String.Format("Submitting document To MyInvois Portal...")
                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                            Application.DoEvents()

                            Try
                                ' Reset before the call. A thrown call leaves the statuses empty,
                                ' so no polling call is made for this record and it is submitted
                                ' again on the next pass.
                                myTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                myTransaction.AcEInvoiceDocumentStatusID = String.Empty
                                myTransaction.AcEInvoiceDocumentOverallStatusID = String.Empty

                                myTransaction.EInvoiceSubmissionRequestDate = Now
                                myTransaction.EInvoiceSubmissionRequestBy = taskRunUpdateBy
                                myTransaction.EInvoiceSubmissionResponseBy = "MyInvois API"

                                ' Blocks until the submit completes, and any exception reaches the
                                ' inner Catch as its original type.
                                Dim submitDocumentResponse = Task.Run(Function() myEInvoiceApiManager.myAPIClient.SubmitDocument(mySubmitDocumentRequest)).GetAwaiter().GetResult()
                                myTransaction.EInvoiceProcessEndDate = Now
                                myTransaction.EInvoiceSubmissionResponseDate = Now

                                If submitDocumentResponse.RequestBody IsNot Nothing Then
                                    myTransaction.EInvoiceSubmissionRequestBody = submitDocumentResponse.RequestBody
                                End If

                                If submitDocumentResponse.Body IsNot Nothing Then
                                    myTransaction.EInvoiceSubmissionResponseBody = submitDocumentResponse.Body
                                End If

                                ' Copied for this row's task-log entry. The bodies come from the
                                ' transaction so they match what the update stores.
                                taskRunRequestUrl = submitDocumentResponse.RequestUrl
                                taskRunRequestHeaders = submitDocumentResponse.RequestHeaders
                                taskRunRequestBody = myTransaction.EInvoiceSubmissionRequestBody
                                taskRunResponseStatusCode = submitDocumentResponse.StatusCode
                                If submitDocumentResponse.Headers IsNot Nothing Then
                                    taskRunResponseHeaders = submitDocumentResponse.Headers
                                End If
                                taskRunResponseBody = myTransaction.EInvoiceSubmissionResponseBody

                                If submitDocumentResponse.IsSuccessStatusCode Then
                                    myTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                    myTransaction.AcEInvoiceDocumentStatusID = String.Empty
                                    myTransaction.AcEInvoiceDocumentOverallStatusID = String.Empty
                                    ' The UUID kept here is the one each poll below sends.
                                    myTransaction.EInvoiceSubmissionUUID = submitDocumentResponse.Data.submissionUID
                                    myTransaction.EInvoiceSubmissionDocumentIsRejected = "N"

                                    myLogStringBuilder.AppendLine("Document submitted Get success response.")

                                    ' Acceptance sets the Submitted and InProgress pair that
                                    ' starts polling, and stores the uuid later used for the
                                    ' reason fetch.
                                    For Each myAcceptedDocument As MyInvoisAcceptedDocument In submitDocumentResponse.Data.acceptedDocuments
                                        myTransaction.EInvoiceValidationUUID = myAcceptedDocument.uuid
                                        myTransaction.EInvoiceSubmissionDocumentUUID = myAcceptedDocument.uuid
                                        myTransaction.EInvoiceSubmissionDocumentInvoiceCodeNumber = myAcceptedDocument.invoiceCodeNumber
                                        myTransaction.AcEInvoiceDocumentFlowID = "Accepted"
                                        myTransaction.AcEInvoiceDocumentStatusID = "Submitted"
                                        myTransaction.AcEInvoiceDocumentOverallStatusID = "InProgress"

                                        myLogStringBuilder.AppendLine("Document accepted.")

                                        lblProgress.Text = String.Format("Document accepted...")
                                        Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                                        Application.DoEvents()
                                    Next

                                    ' Rejected values are applied after the accepted loop and
                                    ' leave the record Rejected and Invalid. Invalid is in the
                                    ' gate, so the next pass signs and submits it again.
                                    For Each myRejectedDocument As MyInvoisRejectedDocument In submitDocumentResponse.Data.rejectedDocuments
                                        myTransaction.EInvoiceSubmissionDocumentIsRejected = "Y"
                                        myTransaction.EInvoiceSubmissionDocumentRejectedErrorCode = myRejectedDocument.error.code
                                        myTransaction.EInvoiceSubmissionDocumentRejectedErrorMessage = myRejectedDocument.error.message
                                        myTransaction.AcEInvoiceDocumentFlowID = "Rejected"
                                        myTransaction.AcEInvoiceDocumentStatusID = "Invalid"
                                        myTransaction.AcEInvoiceDocumentOverallStatusID = "Invalid"

                                        myLogStringBuilder.AppendLine("Document rejected.")
                                        myLogStringBuilder.AppendLine(String.Format("Document rejected reason: {0}", myRejectedDocument.error.message))

                                        lblProgress.Text = String.Format("Document rejected...")
                                        Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                                        Application.DoEvents()
                                    Next
                                Else
                                    ' On the error path the status becomes Invalid, which skips
                                    ' polling; the flow is not Validated - Failed, so no reason fetch follows.
                                    myTransaction.EInvoiceSubmissionResponseErrorHttpStatusCode = submitDocumentResponse.StatusCode.ToString
                                    ' Code and message are copied only when the error body exists.
                                    ' The HTTP status code was stored just before, either way.
                                    If submitDocumentResponse.ErrorResponse IsNot Nothing AndAlso submitDocumentResponse.ErrorResponse.error IsNot Nothing Then
                                        myTransaction.EInvoiceSubmissionResponseErrorCode = submitDocumentResponse.ErrorResponse.error.code
                                        myTransaction.EInvoiceSubmissionResponseErrorMessage = submitDocumentResponse.ErrorResponse.error.message
                                    End If
                                    myTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                    myTransaction.AcEInvoiceDocumentStatusID = "Invalid"
                                    myTransaction.AcEInvoiceDocumentOverallStatusID = "Invalid"

                                    myLogStringBuilder.AppendLine("Document submitted get failed response.")

                                    lblProgress.Text = String.Format("Document submitted get failed response...")
                                    Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                                    Application.DoEvents()

                                    ' Detail errors are written only to the process log.
                                    If submitDocumentResponse.ErrorResponse IsNot Nothing AndAlso submitDocumentResponse.ErrorResponse.error IsNot Nothing AndAlso submitDocumentResponse.ErrorResponse.error.details IsNot Nothing Then
                                        For Each myErrorDetail As MyInvoisStandardError In submitDocumentResponse.ErrorResponse.error.details
                                            myLogStringBuilder.AppendLine(String.Format("Detail Error Code: {0} with Message: {1}", myErrorDetail.code, myErrorDetail.message))
                                        Next
                                    End If
                                End If

                            Catch ex As Exception
                                ' A thrown call adds only this line; the statuses stay empty from
                                ' the reset above.
                                myLogStringBuilder.AppendLine(String.Format("Submit Document error: {0}", ex.Message))
                            End Try
                        Finally
                            lblProgress.Text = String.Format("Updating response...")
                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                            Application.DoEvents()

                            ' The trimmed log is saved, and it keeps accumulating poll lines after
                            ' this point.
                            myTransaction.EInvoiceProcessLog = myLogStringBuilder.ToString.Trim

                            ' Consolidated submit update. Its Boolean result is this row's
                            ' task-log success flag and reflects the database write.
                            taskRunSuccessBool = DoAcEInvoiceConsolidateM_SubmitDocument_Update(
                            myTransaction.AcEInvoiceTransactionMID,
                            myTransaction.AcEInvoiceDocumentFlowID,
                            myTransaction.AcEInvoiceDocumentStatusID,
                            myTransaction.AcEInvoiceDocumentOverallStatusID,
                            myTransaction.EInvoiceSubmissionUUID,
                            myTransaction.EInvoiceValidationUUID,
                            myTransaction.EInvoiceSubmissionDocumentUUID,
                            myTransaction.EInvoiceSubmissionDocumentInvoiceCodeNumber,
                            myTransaction.EInvoiceSubmissionDocumentIsRejected,
                            myTransaction.EInvoiceSubmissionDocumentRejectedErrorCode,
                            myTransaction.EInvoiceSubmissionDocumentRejectedErrorMessage,
                            myTransaction.EInvoiceSubmissionDocumentRejectedErrorTarget,
                            myTransaction.EInvoiceSubmissionDocumentRejectedErrorDetails,
                            myTransaction.EInvoiceSubmissionRequestDate,
                            myTransaction.EInvoiceSubmissionRequestBy,
                            myTransaction.EInvoiceSubmissionRequestBody,
                            myTransaction.EInvoiceSubmissionResponseDate,
                            myTransaction.EInvoiceSubmissionResponseBy,
                            myTransaction.EInvoiceSubmissionResponseBody,
                            myTransaction.EInvoiceSubmissionResponseIsError,
                            myTransaction.EInvoiceSubmissionResponseErrorHttpStatusCode,
                            myTransaction.EInvoiceSubmissionResponseErrorCode,
                            myTransaction.EInvoiceSubmissionResponseErrorMessage,
                            myTransaction.EInvoiceSubmissionResponseErrorTarget,
                            myTransaction.EInvoiceSubmissionResponseErrorDetails,
                            myTransaction.EInvoiceProcessLog,
                            myTransaction.EInvoiceProcessName,
                            myTransaction.EInvoiceProcessBy,
                            myTransaction.EInvoiceProcessStartDate,
                            myTransaction.EInvoiceProcessEndDate,
                            myDBConnection)

                            ' Remarks are untrimmed, and the duration is measured from the start
                            ' of this pass.
                            taskRunRemarks = myLogStringBuilder.ToString
                            loopProcessEndDate = Now
                            Dim ts As TimeSpan = loopProcessEndDate - loopProcessStartDate

                            Call AddToTaskLog(loopStartDateBasicFormat, iTotalCount, taskRunSuccessBool, taskRunRemarks, taskRunRequestUrl, taskRunRequestMethod, taskRunRequestHeaders, taskRunRequestBody, taskRunResponseStatusCode, taskRunResponseHeaders, taskRunResponseBody, loopProcessStartDate, loopProcessEndDate, Convert.ToInt64(ts.TotalMilliseconds))
                        End Try
                    End If

                    ' At most three polling turns, three seconds apart. A turn whose summary comes
                    ' back empty skips the wait, and Valid or Invalid ends the loop early.
                    Dim getSubmissionloopCount As Integer = 3
                    For iLoop As Integer = 1 To getSubmissionloopCount
                        ' Only Submitted or InProgress records are polled. Other states pass
                        ' through to the exit check and the wait without a call.
                        If myTransaction.AcEInvoiceDocumentStatusID = "Submitted" Or myTransaction.AcEInvoiceDocumentOverallStatusID = "InProgress" Then
                            lblProgress.Text = String.Format(String.Format("Attempting to get submission status...[{0}/{1}]", iLoop.ToString, getSubmissionloopCount.ToString))
                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                            Application.DoEvents()

                            Try
                                myTransaction.EInvoiceGetSubmissionRequestDate = Now
                                myTransaction.EInvoiceGetSubmissionRequestBy = taskRunUpdateBy
                                myTransaction.EInvoiceGetSubmissionResponseBy = "MyInvois API"

                                ' Sends the stored or newly returned submission UUID and blocks
                                ' until the status call returns.
                                Dim myGetSubmissionResponse = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetSubmission(myTransaction.EInvoiceSubmissionUUID)).GetAwaiter().GetResult()
                                myTransaction.EInvoiceProcessEndDate = Now
                                myTransaction.EInvoiceGetSubmissionResponseDate = Now

                                If myGetSubmissionResponse.RequestBody IsNot Nothing Then
                                    myTransaction.EInvoiceGetSubmissionRequestBody = myGetSubmissionResponse.RequestBody
                                End If

                                If myGetSubmissionResponse.Body IsNot Nothing Then
                                    myTransaction.EInvoiceGetSubmissionResponseBody = myGetSubmissionResponse.Body
                                End If

                                'response success data related fields
                                'response error data related fields
                                If myGetSubmissionResponse.IsSuccessStatusCode Then
                                    ' The overall status from the submission is stored first and
                                    ' then replaced by the document's own status when it is Valid
                                    ' or Invalid.
                                    myTransaction.EInvoiceSubmissionUUID = myGetSubmissionResponse.Data.submissionUid
                                    myTransaction.EInvoiceGetSubmissionOutputDocumentCount = myGetSubmissionResponse.Data.documentCount
                                    myTransaction.EInvoiceGetSubmissionOutputOverallStatus = myGetSubmissionResponse.Data.overallStatus
                                    myTransaction.EInvoiceGetSubmissionOutputSubmissionUUID = myGetSubmissionResponse.Data.submissionUid
                                    myTransaction.AcEInvoiceDocumentOverallStatusID = myGetSubmissionResponse.Data.overallStatus

                                    ' Each summary entry overwrites the same fields, so the last
                                    ' entry wins when more than one is returned.
                                    For Each mySubmissionDocument As DocumentSummary In myGetSubmissionResponse.Data.documentSummary
                                        ' The status maps to a flow: Valid to Validated - Success,
                                        ' Invalid to Validated - Failed, Submitted to Accepted,
                                        ' and Cancelled to Cancellation - Success.
                                        If mySubmissionDocument.status = "Valid" Then

                                            myTransaction.AcEInvoiceDocumentFlowID = "Validated - Success"
                                            myTransaction.AcEInvoiceDocumentOverallStatusID = mySubmissionDocument.status

                                            lblProgress.Text = String.Format("Validated - Success")
                                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            Application.DoEvents()

                                        ElseIf mySubmissionDocument.status = "Invalid" Then
                                            myTransaction.AcEInvoiceDocumentFlowID = "Validated - Failed"
                                            myTransaction.AcEInvoiceDocumentOverallStatusID = mySubmissionDocument.status

                                            lblProgress.Text = String.Format("Validated - Failed")
                                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            Application.DoEvents()

                                        ElseIf mySubmissionDocument.status = "Submitted" Then
                                            myTransaction.AcEInvoiceDocumentFlowID = "Accepted"

                                            lblProgress.Text = String.Format("Accepted")
                                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            Application.DoEvents()

                                        ElseIf mySubmissionDocument.status = "Cancelled" Then
                                            myTransaction.AcEInvoiceDocumentFlowID = "Cancellation - Success"

                                            lblProgress.Text = String.Format("Cancellation - Success")
                                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            Application.DoEvents()

                                        End If

                                        myTransaction.EInvoiceValidationUUID = mySubmissionDocument.uuid

                                        ' Falls back to the current time when the validated time
                                        ' does not parse. The stored date keeps only the date
                                        ' part.
                                        Dim myEInvoiceValidationDateTime As Date = Now
                                        If IsDate(mySubmissionDocument.dateTimeValidated) Then
                                            myEInvoiceValidationDateTime = Convert.ToDateTime(mySubmissionDocument.dateTimeValidated)
                                        End If
                                        myTransaction.EInvoiceValidationDateTime = myEInvoiceValidationDateTime
                                        myTransaction.EInvoiceValidationDate = myEInvoiceValidationDateTime.Date
                                        ' Share link built as portal, uuid, share and long id
                                        ' joined by slashes.
                                        myTransaction.EInvoiceValidationLink = String.Format("{0}/{1}/share/{2}", myEInvoiceApiManager.InvoicingPortalUrl, mySubmissionDocument.uuid, mySubmissionDocument.longId)

                                        ' Dates are copied only when IsDate accepts them, so bad
                                        ' or missing text keeps the earlier value.
                                        If IsDate(mySubmissionDocument.dateTimeReceived) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDateTimeReceived = Convert.ToDateTime(mySubmissionDocument.dateTimeReceived)
                                        End If
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentUUID = mySubmissionDocument.uuid
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = mySubmissionDocument.submissionUid
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentLongID = mySubmissionDocument.longId
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentInternalID = mySubmissionDocument.internalId
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTypeName = mySubmissionDocument.typeName
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTypeVersionName = mySubmissionDocument.typeVersionName
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentIssuerTIN = mySubmissionDocument.issuerTin
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentIssuerName = mySubmissionDocument.issuerName
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentReceiverID = mySubmissionDocument.receiverId
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentReceiverName = mySubmissionDocument.receiverName
                                        If IsDate(mySubmissionDocument.dateTimeIssued) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Convert.ToDateTime(mySubmissionDocument.dateTimeIssued)
                                        End If
                                        If IsDate(mySubmissionDocument.dateTimeReceived) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Convert.ToDateTime(mySubmissionDocument.dateTimeReceived)
                                        End If
                                        If IsDate(mySubmissionDocument.dateTimeValidated) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Convert.ToDateTime(mySubmissionDocument.dateTimeValidated)
                                        End If
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTotalSales = mySubmissionDocument.totalSales
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTotalDiscount = mySubmissionDocument.totalDiscount
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentNetAmount = mySubmissionDocument.netAmount
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTotal = mySubmissionDocument.total
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentStatus = mySubmissionDocument.status
                                        If IsDate(mySubmissionDocument.cancelDateTime) Then
                                            myTransaction.EInvoiceGetSubmissionOutputCancelDateTime = Convert.ToDateTime(mySubmissionDocument.cancelDateTime)
                                        End If
                                        If IsDate(mySubmissionDocument.rejectRequestDateTime) Then
                                            myTransaction.EInvoiceGetSubmissionOutputRejectRequestDateTime = Convert.ToDateTime(mySubmissionDocument.rejectRequestDateTime)
                                        End If
                                        If mySubmissionDocument.documentStatusReason IsNot Nothing Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentStatusReason = mySubmissionDocument.documentStatusReason
                                        End If
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = mySubmissionDocument.createdByUserId

                                        ' The stored status drives the exit check at the end of
                                        ' this turn.
                                        myTransaction.AcEInvoiceDocumentStatusID = mySubmissionDocument.status

                                        ' Invalid documents get their validation reasons
                                        ' immediately. A successful fetch clears the log and
                                        ' rebuilds it from the validation steps.
                                        If mySubmissionDocument.status = "Invalid" Then
                                            Try
                                                Dim getDocumentDetailsResponse = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetDocumentDetails(mySubmissionDocument.uuid)).GetAwaiter().GetResult()

                                                If getDocumentDetailsResponse.IsSuccessStatusCode Then
                                                    myLogStringBuilder.Clear()
                                                    myLogStringBuilder.AppendLine(String.Format("Invalid reasons:"))
                                                    For Each validationStep As ValidationStepResult In getDocumentDetailsResponse.Data.validationResults.validationSteps
                                                        myLogStringBuilder.AppendLine(String.Format("Validation Name: {0}", validationStep.name))
                                                        myLogStringBuilder.AppendLine(String.Format("Validation Status: {0}", validationStep.status))
                                                        If validationStep.error IsNot Nothing Then
                                                            myLogStringBuilder.AppendLine(String.Format("Validation Error Code: {0}", validationStep.error.code))
                                                            myLogStringBuilder.AppendLine(String.Format("Validation Error Message: {0}", validationStep.error.message))
                                                        End If
                                                    Next
                                                End If
                                            Catch ex As Exception
                                                myLogStringBuilder.AppendLine(String.Format("Get Document Details error: {0}", ex.Message))
                                            End Try
                                        End If
                                    Next

                                    ' if cannot get valid result, then add the log. This is to improve processing time because next cycle will check again.
                                    If myGetSubmissionResponse.Data.documentSummary.Count = 0 Then
                                        myLogStringBuilder.AppendLine("Get Submission get success response, but with empty document summary returned.")
                                        ' The Finally still saves this poll, but the exit check
                                        ' and the wait are skipped, so the next call follows
                                        ' immediately.
                                        Continue For
                                    Else
                                        myLogStringBuilder.AppendLine("Get Submission get success response.")
                                        myLogStringBuilder.AppendLine(String.Format("Get Submission get success response: Document Status: {0}; Document Overall Status: {1}", myTransaction.AcEInvoiceDocumentStatusID, myTransaction.AcEInvoiceDocumentOverallStatusID))
                                    End If

                                Else
                                    ' A failed status call leaves the statuses as they were, so
                                    ' the next turn polls again.
                                    myLogStringBuilder.AppendLine("Get Submission get failed response.")

                                    If myGetSubmissionResponse.ErrorResponse IsNot Nothing AndAlso myGetSubmissionResponse.ErrorResponse.error IsNot Nothing Then
                                        myLogStringBuilder.AppendLine(String.Format("Failed response with error code: {0}; error message: {1}", myGetSubmissionResponse.ErrorResponse.error.code, myGetSubmissionResponse.ErrorResponse.error.message))
                                        ' The error fields are stored only when the error body
                                        ' exists. Details are saved as indented JSON and also
                                        ' logged line by line.
                                        myTransaction.EInvoiceGetSubmissionResponseErrorCode = myGetSubmissionResponse.ErrorResponse.error.code
                                        myTransaction.EInvoiceGetSubmissionResponseErrorMessage = myGetSubmissionResponse.ErrorResponse.error.message

                                        If myGetSubmissionResponse.ErrorResponse.error.details IsNot Nothing Then
                                            myTransaction.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                                            myTransaction.EInvoiceGetSubmissionResponseErrorDetails = JsonConvert.SerializeObject(myGetSubmissionResponse.ErrorResponse.error.details, Formatting.Indented)

                                            For Each errorDetail As MyInvoisStandardError In myGetSubmissionResponse.ErrorResponse.error.details
                                                myLogStringBuilder.AppendLine(String.Format("Detail Error Code: {0} with Message: {1}", errorDetail.code, errorDetail.message))
                                            Next
                                        End If
                                    End If

                                End If

                            Catch ex As Exception
                                ' A thrown poll is logged, and the statuses stay unchanged for the
                                ' next turn.
                                myLogStringBuilder.AppendLine(String.Format("Get Submission error: {0}", ex.Message))
                            Finally
                                ' Each polled turn ends with this consolidated update, giving up
                                ' to three writes per record.
                                myTransaction.EInvoiceProcessLog = myLogStringBuilder.ToString.Trim

                                Dim myGetSubmissionTransaction As MyInvoisTransactionM = myTransaction
                                ' Writes the full set of poll fields, including the current flow
                                ' and statuses, to the consolidated master.
                                Call DoAcEInvoiceConsolidateM_GetSubmission_Update(
                                                                    myGetSubmissionTransaction.AcEInvoiceTransactionMID,
                                                                    myGetSubmissionTransaction.AcEInvoiceDocumentFlowID,
                                                                    myGetSubmissionTransaction.AcEInvoiceDocumentStatusID,
                                                                    myGetSubmissionTransaction.AcEInvoiceDocumentOverallStatusID,
                                                                    myGetSubmissionTransaction.EInvoiceSubmissionUUID,
                                                                    myGetSubmissionTransaction.EInvoiceValidationUUID,
                                                                    myGetSubmissionTransaction.EInvoiceValidationDateTime,
                                                                    myGetSubmissionTransaction.EInvoiceValidationDate,
                                                                    myGetSubmissionTransaction.EInvoiceValidationLink,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionRequestDate,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionRequestBy,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionRequestBody,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionResponseDate,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionResponseBy,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionResponseBody,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionResponseIsError,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionResponseErrorHttpStatusCode,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionResponseErrorCode,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionResponseErrorMessage,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionResponseErrorTarget,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionResponseErrorDetails,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputSubmissionUUID,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentCount,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDateTimeReceived,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputOverallStatus,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentUUID,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentSubmissionUUID,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentLongID,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentInternalID,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentTypeName,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentTypeVersionName,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentIssuerTIN,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentIssuerName,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentReceiverID,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentReceiverName,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeIssued,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeReceived,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeValidated,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentTotalSales,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentTotalDiscount,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentNetAmount,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentTotal,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentStatus,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputCancelDateTime,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputRejectRequestDateTime,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentStatusReason,
                                                                    myGetSubmissionTransaction.EInvoiceGetSubmissionOutputDocumentCreatedByUserID,
                                                                    myGetSubmissionTransaction.EInvoiceProcessLog,
                                                                    myGetSubmissionTransaction.EInvoiceProcessBy,
                                                                    myGetSubmissionTransaction.EInvoiceProcessName,
                                                                    myGetSubmissionTransaction.EInvoiceProcessStartDate,
                                                                    myGetSubmissionTransaction.EInvoiceProcessEndDate,
                                                                    myDBConnection)
                            End Try
                        End If

                        ' Valid or Invalid stops polling before the wait.
                        If myTransaction.AcEInvoiceDocumentStatusID = "Valid" Or myTransaction.AcEInvoiceDocumentStatusID = "Invalid" Then
                            Exit For
                        End If

                        ' The pass waits 3000 ms before the next poll.
                        System.Threading.Tasks.Task.Delay(3000).Wait()
                    Next

                    ' This runs for any record that polling found Invalid, and writes only the log
                    ' and process fields.
                    If myTransaction.AcEInvoiceDocumentStatusID = "Invalid" AndAlso myTransaction.AcEInvoiceDocumentFlowID = "Validated - Failed" Then
                        ' Runs only when polling validated the record as Invalid; rejections and
                        ' error responses keep their own flow and skip this.
                        Try
                            lblProgress.Text = String.Format(String.Format("Getting Invalid Document reason..."))
                            Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                            Application.DoEvents()

                            ' Uses the validation UUID from the last summary entry applied during
                            ' polling.
                            Dim getDocumentDetailsResponse = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetDocumentDetails(myTransaction.EInvoiceValidationUUID)).GetAwaiter().GetResult()

                            If getDocumentDetailsResponse.IsSuccessStatusCode Then
                                myLogStringBuilder.Clear()
                                myLogStringBuilder.AppendLine(String.Format("Invalid reasons:"))
                                For Each validationStep As ValidationStepResult In getDocumentDetailsResponse.Data.validationResults.validationSteps
                                    myLogStringBuilder.AppendLine(String.Format("Validation Name: {0}", validationStep.name))
                                    myLogStringBuilder.AppendLine(String.Format("Validation Status: {0}", validationStep.status))
                                    If validationStep.error IsNot Nothing Then
                                        myLogStringBuilder.AppendLine(String.Format("Validation Error Code: {0}", validationStep.error.code))
                                        myLogStringBuilder.AppendLine(String.Format("Validation Error Message: {0}", validationStep.error.message))
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                            myLogStringBuilder.AppendLine(String.Format("Get Document Details error: {0}", ex.Message))
                        Finally
                            ' The process log now holds either the fetched reasons or the earlier
                            ' text plus an error line.
                            myTransaction.EInvoiceProcessLog = myLogStringBuilder.ToString

                            ' Only the log and process fields are written, so the statuses from
                            ' the last poll update stay in place.
                            Call DoAcEInvoiceConsolidateM_GetDocumentDetails_Update(
                                                            myTransaction.AcEInvoiceTransactionMID,
                                                            myTransaction.EInvoiceProcessLog,
                                                            myTransaction.EInvoiceProcessBy,
                                                            myTransaction.EInvoiceProcessName,
                                                            myTransaction.EInvoiceProcessStartDate,
                                                            myTransaction.EInvoiceProcessEndDate,
                                                            myDBConnection)
                        End Try
                    End If
                Next

                ' Logged after all consolidated rows, regardless of how individual rows ended.
                lblProgress.Text = String.Format("Submit Document process completed.")
                Call DoAddLog_InvokeIfRequired(lblProgress.Text)
                Application.DoEvents()

            Else
                ' The message depends on IsReadyToUse: a ready manager means the login was
                ' refused, an unready one means configuration is incomplete.
                Throw New Exception(If(myEInvoiceApiManager.IsReadyToUse, "Login to LHDN portal was refused.", "Your e-Invoice configuration not ready for the process."))
            End If

        Catch ex As Exception
            ' Whatever the cause, including the expiry step, the error is reported with the
            ' login-failure text. The sync is marked Failed and one task-log entry with empty
            ' request and response data is written.
            taskRunSuccessBool = False

            lblProgress.Text = String.Format("Failed to login to LHDN portal. Please ensure credential is correct or try again later.{0}Store ID: {1}{0}{0}Message: {2}", vbCrLf, myEInvoiceApiManager.AcEInvoiceStoreID, ex.Message)
            Call DoAddLog_InvokeIfRequired(lblProgress.Text)

            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed

            Application.DoEvents()

            loopProcessEndDate = Now
            Dim ts As TimeSpan = loopProcessEndDate - loopProcessStartDate

            ' Remarks carry the last saved row's log, if any; the duration runs from the start of
            ' this pass to the failure.
            Call AddToTaskLog(loopStartDateBasicFormat, iTotalCount, taskRunSuccessBool, taskRunRemarks, String.Empty, String.Empty, String.Empty, String.Empty,
                              0, String.Empty, String.Empty, loopProcessStartDate, loopProcessEndDate,
                              Convert.ToInt64(ts.TotalMilliseconds))
        End Try

    End Sub

End Class

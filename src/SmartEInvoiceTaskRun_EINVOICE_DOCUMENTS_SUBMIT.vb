Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports SmartEInvoiceRestClient.SmartEInvoiceRestClient
''' <summary>
''' Signs, submits and polls pending e-invoice documents and consolidated invoices. For each
''' document the order is: submit (when its status allows), up to three status polls, then the
''' invalid-reason lookup. Each stage stores its own database update, so a failure in a later stage
''' keeps the earlier results.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_DOCUMENTS_SUBMIT
    Inherits SmartEInvoiceTaskBase

    Dim myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection

    ''' <summary>
    ''' Adds no steps of its own: the trigger method goes straight to the base implementation, and
    ''' the work specific to this task sits in the DoSyncData override below.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()

        ' Assigned after MyBase.New has returned, so this value replaces any identifier set during
        ' base construction, and every later call on this instance sees the documents-submit task.
        AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_DOCUMENTS_SUBMIT

    End Sub

    ''' <summary>
    ''' Documents run first, then consolidated invoices. Each pass waits for its service calls, so
    ''' the consolidated pass begins after the documents pass ends, and this method returns after
    ''' both have finished.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base step runs first, then the two passes follow strictly one after the other on the
        ' same thread; nothing in this method runs in parallel.
        MyBase.DoSyncData()
        DoSubmitEInvoice()
        ' The consolidated pass still runs after a failed documents pass, because DoSubmitEInvoice
        ' catches errors from its login and document loop in its own handler and records them in
        ' SyncStatus instead of rethrowing.
        DoSubmitEInvoiceConsolidateInvoice()
    End Sub

    ''' <summary>
    ''' Writes the soft certificate for the current login option into the application base directory
    ''' under its configured name, replacing any earlier copy. Nothing is written when the name is
    ''' empty or the attachment is Nothing. A failed delete, or a failed taxpayer write, is added to
    ''' the log; other errors are swallowed.
    ''' </summary>
    Private Function DoExtractSoftCertFile(myEInvoiceApiManager As SmartEInvoiceRestApiClientManager) As Boolean
        ' Always write fresh each run, delete existing file if exists
        If myEInvoiceApiManager.ClientLoginOptionEnum = SmartEInvoiceRestApiClientManager.ClientLoginOptions.TPS Then
            If myEInvoiceApiManager.TaxpayerSoftCertFileName <> String.Empty Then
                ' The path is relative to AppContext.BaseDirectory, so the process needs write
                ' access to its own folder.
                Dim filePath As String = Path.Combine(AppContext.BaseDirectory, myEInvoiceApiManager.TaxpayerSoftCertFileName)
                ' Path.Combine returns the second argument alone when it is an absolute path, so a
                ' rooted configured file name is used as it stands rather than being placed under
                ' the base directory.
                If File.Exists(filePath) Then
                    Try
                        File.Delete(filePath)
                    Catch ex As Exception
                        DoAddLog_InvokeIfRequired($"Failed to delete existing Taxpayer Soft Cert file.{vbCrLf}{vbCrLf}Error: {ex.Message}")
                    End Try
                End If
                ' Checked again because a failed delete leaves the old file, which is then kept
                ' and not overwritten. With a Nothing attachment, the old file is gone and no new
                ' one is written.
                If Not File.Exists(filePath) Then
                    Try
                        ' File.WriteAllBytes creates the file, or truncates an existing one, and
                        ' writes the whole array in one call; an empty array produces a
                        ' zero-length file rather than no file.
                        If myEInvoiceApiManager.TaxpayerSoftCertFileAttachment IsNot Nothing Then
                            File.WriteAllBytes(filePath, myEInvoiceApiManager.TaxpayerSoftCertFileAttachment)
                        End If
                    Catch ex As Exception
                        ' The write error is logged and not rethrown, so the caller goes on to
                        ' login and signing whether or not the certificate file now exists.
                        DoAddLog_InvokeIfRequired($"Failed to write Taxpayer Soft Cert file.{vbCrLf}{vbCrLf}Error: {ex.Message}")
                    End Try
                End If
            End If
        ElseIf myEInvoiceApiManager.ClientLoginOptionEnum = SmartEInvoiceRestApiClientManager.ClientLoginOptions.IS Then
            If myEInvoiceApiManager.IntermediarySoftCertFileName <> String.Empty Then
                Dim filePath As String = Path.Combine(AppContext.BaseDirectory, myEInvoiceApiManager.IntermediarySoftCertFileName)
                If File.Exists(filePath) Then
                    Try
                        File.Delete(filePath)
                    Catch ex As Exception
                        ' A failed delete is added to the log and the run continues.
                        DoAddLog_InvokeIfRequired($"Failed to delete existing Intermediary Soft Cert file.{vbCrLf}{vbCrLf}Error: {ex.Message}")
                    End Try
                End If
                ' As in the taxpayer branch, a file that survived the delete is left in place.
                If Not File.Exists(filePath) Then
                    Try
                        If myEInvoiceApiManager.IntermediarySoftCertFileAttachment IsNot Nothing Then
                            File.WriteAllBytes(filePath, myEInvoiceApiManager.IntermediarySoftCertFileAttachment)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Processes every document pending submission for the company, one at a time. Only an
    ''' exception that escapes the per-document stages stops the rest of the pass.
    ''' </summary>
    Private Sub DoSubmitEInvoice()
        ' Each status message in this pass is written in one step: it is set on lblProgress and
        ' then that same label text is sent to DoAddLog_InvokeIfRequired, so the screen and the
        ' log show identical wording.
        lblProgress.Text = $"Processing Submit E-Invoice..."
        DoAddLog_InvokeIfRequired(lblProgress.Text)
        ' Pumps pending window messages so the label repaints between steps.
        Application.DoEvents()

        Dim myConnection1 As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' One start time, formatted with milliseconds, is passed to every AddToTaskLog of this
        ' pass, so all rows from one pass share it.
        Dim myLogTimeStart As Date = Now
        Dim myLogTimeStartText As String = myLogTimeStart.ToString("yyyy-MM-dd HH:mm:ss.fff")

        ' Counts processed documents across the whole pass, and each task log row receives the
        ' running total, so the third processed document logs 3.
        Dim CountTotalNumberOfRecordCreated As Integer = 0

        ' Starts False and takes the row update result in each submit Finally; the outer handler
        ' forces it back to False, so the failure row it writes never reports success.
        Dim myLogIsSuccess As Boolean = False

        Dim myLogBatchNo As String = String.Empty
        Dim myLogApiName As String = String.Empty
        Dim myLogRequestUrl As String = String.Empty
        ' Never assigned after this declaration, so every task log row written by this pass
        ' records an empty request method, including the rows for documents that reached the
        ' portal.
        Dim myLogRequestMethod As String = String.Empty
        Dim myLogRequestHeaders As String = String.Empty
        Dim myLogRequestContent As String = String.Empty
        Dim myLogResponseStatusCode As Integer = 0
        Dim myLogResponseHeaders As String = String.Empty
        Dim myLogResponseContent As String = String.Empty
        ' Set once per pass; the failure row in the outer handler measures its duration from the
        ' start of the pass, while each document row uses its own start time.
        Dim myLogTimeStart_Calc As Date = Now
        ' Reassigned just before every AddToTaskLog call in this pass, so the Now given here is
        ' never the end time that gets logged.
        Dim myLogTimeEnd_Calc As Date = Now
        ' Written as the process and request author on every update this pass makes.
        Dim myLogProcessBy As String = "Process Manager"

        ' Applied to each document's freshly loaded tables below; changing one of these strings
        ' changes the table name InitializeTransaction receives for every document of this pass.
        Dim myTable_AcEInvoiceTransactionM As String = "AcEInvoiceTransactionM"
        Dim myTable_AcEInvoiceTransactionD As String = "AcEInvoiceTransactionD"
        Dim myTable_AcEInvoiceTransactionMatchDocumentAs As String = "AcEInvoiceTransactionMatchDocumentAs"

        Dim myDocumentType As String = ""
        Dim myDocumentNumber As String = ""
        ' Hold the current row's type, number and location for one iteration; they are reassigned
        ' at the top of each pass through the loop and the outer handler never reads them.
        Dim myAcLocationID As String = ""

        ' Each pass builds its own manager and logs in again; nothing is shared between the
        ' documents pass and the consolidated pass.
        Dim myEInvoiceApiManager As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' Certificate extraction, login and the whole document loop share this one handler. For
        ' example, if the skip check throws a database error on the fifth pending row with none
        ' skipped before it, rows six onward are never processed and the failure row carries a
        ' count of four.
        Try

            lblProgress.Text = $"Login to LHDN Portal..."
            DoAddLog_InvokeIfRequired(lblProgress.Text)
            Application.DoEvents()

            ' Runs before login on every pass, and its return value is not checked. The file name
            ' it writes is the one passed to GenerateDocumentWithDigitalSignature below.
            DoExtractSoftCertFile(myEInvoiceApiManager)
            ' Running the call through Task.Run keeps any awaits inside it off the form's
            ' synchronization context, so blocking here does not deadlock the UI thread;
            ' GetAwaiter().GetResult() rethrows the original exception rather than an
            ' AggregateException, so the handler's ex.Message is the login error itself.
            Task.Run(Function() myEInvoiceApiManager.DoLogin()).GetAwaiter().GetResult()

            ' When the manager isn't ready or login fails, the Else below throws, so the Catch marks
            ' the run Failed and writes its task log row.
            If myEInvoiceApiManager.IsReadyToUse AndAlso myEInvoiceApiManager.IsLoginSuccess Then

                ' The pending rows are read once into a DataTable before the loop starts, so a
                ' document that becomes pending while this pass runs is not picked up until a
                ' later run.
                Dim myDBT As DataTable = SmartEInvoiceLib.GetEInvoiceTransaction_PendingSubmissionDocument(AcCompanyID, myDBConnection)

                ' The total includes rows the skip check drops, while the current count rises only
                ' for processed rows. Ten rows with two skipped finish at [8/10].
                Dim LoopTotalCount As Integer = myDBT.Rows.Count
                Dim LoopCurrentCount As Integer = 0

                ' Each iteration builds its own transaction object and log buffer; only the
                ' counters, the document key variables and the myLog request, response and
                ' API-name variables carry over from one document to the next.
                For Each myDBTr As DataRow In myDBT.Rows

                    ' ToString on a DBNull column value gives an empty string, so a null key
                    ' reaches the skip check and the library lookups as empty text instead of
                    ' failing here.
                    myDocumentType = myDBTr("DocumentType").ToString
                    myDocumentNumber = myDBTr("DocumentNumber").ToString
                    myAcLocationID = myDBTr("AcLocationID").ToString

                    Dim myTaskInfoPanelEnum As Integer = 0

                    ' The check runs per row at processing time rather than inside the pending
                    ' query, so a document that became skippable after the pending list was read
                    ' is still dropped here.
                    Dim myDBT_CheckShouldSkip As DataTable = SmartEInvoiceLib.CheckEInvoiceTransactionShouldSkip(myDocumentType, myDocumentNumber, myAcLocationID, AcCompanyID, myDBConnection)
                    ' Any returned row means skip; Nothing or an empty table means process.
                    ' Skipped rows do nothing: no count, no update and no log row.
                    If myDBT_CheckShouldSkip IsNot Nothing AndAlso myDBT_CheckShouldSkip.Rows.Count > 0 Then
                    Else

                        ' The two counters rise together, but only CountTotalNumberOfRecordCreated
                        ' is passed into task log rows, while LoopCurrentCount feeds the progress
                        ' label alone.
                        CountTotalNumberOfRecordCreated = CountTotalNumberOfRecordCreated + 1
                        LoopCurrentCount = LoopCurrentCount + 1

                        lblProgress.Text = $"Submitting DocType: {myDocumentType} DocNo: {myDocumentNumber} ... [{LoopCurrentCount.ToString}/{LoopTotalCount.ToString}]"
                        DoAddLog_InvokeIfRequired(lblProgress.Text)
                        Application.DoEvents()

                        Dim DocValidate As String = SmartEInvoiceLib.ValidateEInvoiceByDocumentNumber(AcCompanyID, myAcLocationID, myDocumentType, myDocumentNumber, myDBConnection)

                        ' These three lookups take only the document type and number; the location
                        ' read from the pending row is used by the skip check and the validation
                        ' call but not by any of these loads.
                        Dim myDBT_AcEInvoiceTransactionM As DataTable = SmartEInvoiceLib.GetAcEInvoiceTransactionMByDocumentNumber(myDocumentType, myDocumentNumber, myDBConnection)
                        Dim myDBT_AcEInvoiceTransactionD As DataTable = SmartEInvoiceLib.GetAcEInvoiceTransactionDByDocumentNumber(myDocumentType, myDocumentNumber, myDBConnection)
                        Dim myDBT_AcEInvoiceTransactionMatchDocumentAs As DataTable = SmartEInvoiceLib.GetAcEInvoiceTransactionMatchDocumentAsByDocumentNumber(myDocumentType, myDocumentNumber, myDBConnection)

                        ' InitializeTransaction receives the tables under these fixed names. The
                        ' consolidated pass uses the same names.
                        myDBT_AcEInvoiceTransactionM.TableName = myTable_AcEInvoiceTransactionM
                        myDBT_AcEInvoiceTransactionD.TableName = myTable_AcEInvoiceTransactionD
                        myDBT_AcEInvoiceTransactionMatchDocumentAs.TableName = myTable_AcEInvoiceTransactionMatchDocumentAs

                        ' Initialize logging
                        Dim SmartEInvoiceTransaction As MyInvoisTransactionM
                        ' One buffer per document collects messages from the submit stage, every
                        ' poll and the details lookups; its text is copied into the process log
                        ' before each database update, and the submit stage also sends it to the
                        ' task log.
                        Dim logMessage As New StringBuilder()

                        ' Initialize and prepare the transaction
                        SmartEInvoiceTransaction = MyInvoisUtil.InitializeTransaction(myDBT_AcEInvoiceTransactionM, myDBT_AcEInvoiceTransactionD, myDBT_AcEInvoiceTransactionMatchDocumentAs)

                        ' True only when the column exists, there is at least one row, and the
                        ' first row's value is "Y" in any case. DBNull, "N" or a missing column
                        ' all give False.
                        Dim IsSVDP As Boolean = myDBT_AcEInvoiceTransactionM.Columns.Contains("IsSVDP") AndAlso myDBT_AcEInvoiceTransactionM.Rows.Count > 0 AndAlso myDBT_AcEInvoiceTransactionM.Rows(0)("IsSVDP").ToString().Equals("Y", StringComparison.OrdinalIgnoreCase)
                        ' Set before the payload is generated below, which is built from this
                        ' transaction.
                        SmartEInvoiceTransaction.EInvoiceVersion = SmartEInvoiceLib.GetSubmissionVersion(SmartEInvoiceTransaction.EInvoiceVersion, IsSVDP)

                        ' The process start date is stamped once here and sent unchanged with
                        ' every update for this document, while the process end date moves forward
                        ' with each portal reply received.
                        SmartEInvoiceTransaction.EInvoiceProcessStartDate = Now
                        SmartEInvoiceTransaction.EInvoiceProcessLog = String.Empty
                        ' The process name and author are fixed values set once here and sent with
                        ' every update this document receives, whichever stage writes it.
                        SmartEInvoiceTransaction.EInvoiceProcessName = "DynaMod"
                        SmartEInvoiceTransaction.EInvoiceProcessBy = myLogProcessBy

                        ' Submission happens only for a new document (empty status) or one that
                        ' was Invalid or Cancelled. Any other status, such as Submitted or Valid,
                        ' goes straight to polling with the submission UUID already on the
                        ' transaction. Or evaluates all three tests, and comparing Nothing with a
                        ' string by = gives False, so a null status passes only through
                        ' IsNullOrEmpty.
                        If String.IsNullOrEmpty(SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID) Or SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Invalid" Or SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Cancelled" Then

                            ' Document preparation
                            Dim documentCodeNumber As String = SmartEInvoiceTransaction.EInvoiceDocumentNumber
                            ' Stays empty only when signing throws, and in that case the Catch
                            ' leaves the loop iteration, so an empty payload is never encoded,
                            ' hashed or sent.
                            Dim documentPayload As String = String.Empty

                            Try
                                Dim isTps As Boolean = False
                                Dim certFileName As String = String.Empty
                                Dim filePassword As String = String.Empty

                                ' TPS signs with the taxpayer certificate, and every other login
                                ' option uses the intermediary one. DoExtractSoftCertFile writes a
                                ' file only for TPS and IS.
                                If myEInvoiceApiManager.ClientLoginOptionEnum = SmartEInvoiceRestApiClientManager.ClientLoginOptions.TPS Then
                                    isTps = True
                                    certFileName = myEInvoiceApiManager.TaxpayerSoftCertFileName
                                    filePassword = myEInvoiceApiManager.TaxpayerSoftCertFilePassword
                                Else
                                    isTps = False
                                    certFileName = myEInvoiceApiManager.IntermediarySoftCertFileName
                                    filePassword = myEInvoiceApiManager.IntermediarySoftCertFilePassword
                                End If

                                ' The final argument is passed as Nothing. Whatever this call
                                ' throws is caught just below, and the returned payload string is
                                ' used unchanged for both the Base64 body and the hash.
                                documentPayload = MyInvoisUtil.GenerateDocumentWithDigitalSignature(SmartEInvoiceTransaction, isTps, certFileName, filePassword, Nothing)

                            Catch ex As Exception
                                ' A signing failure is reported and only this document is
                                ' skipped; the remaining rows of the pass are still processed.
                                lblProgress.Text = $"Failed to generate document.{vbCrLf}{vbCrLf}Error: {ex.Message}"
                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                SyncErrorLog.AppendLine(lblProgress.Text)
                                ' SyncStatus is set to Failed for the whole run while the loop
                                ' carries on, so one document that cannot be signed marks the run
                                ' Failed even when every other document succeeds; this document
                                ' gets no update, no polling and no task log row.
                                SyncStatus = SyncStatusEnum.Failed
                                Continue For
                            End Try

                            ' Both values come from the same payload string. Changing the payload
                            ' between these two lines, or after them, makes documentHash disagree
                            ' with document.
                            Dim documentBase64 As String = MyInvoisUtil.ConvertToBase64(documentPayload)
                            Dim documentHash As String = MyInvoisUtil.ComputeSHA256Hash(documentPayload)

                            ' The format is fixed as XML for every document, the hash and Base64
                            ' text come from the one payload above, and codeNumber is taken from
                            ' the transaction built by InitializeTransaction rather than from the
                            ' pending row.
                            Dim documentObject As New MyInvoisDocument() With {
                        .format = "XML",
                        .documentHash = documentHash,
                        .codeNumber = documentCodeNumber,
                        .document = documentBase64
                    }

                            ' This per-document start time bounds the task log row's duration,
                            ' which therefore covers the submit call and the database update in
                            ' the Finally but not the signing step before it.
                            Dim myDocLogTimeStart_Calc As Date = Now
                            myLogRequestUrl = String.Empty
                            myLogRequestHeaders = String.Empty
                            myLogRequestContent = String.Empty
                            myLogResponseStatusCode = 0
                            myLogResponseHeaders = String.Empty
                            myLogResponseContent = String.Empty

                            ' Each request carries exactly one document, and its result lands on
                            ' this one transaction.
                            Dim docs As New MyInvoisSubmitDocumentRequest() With {
                        .documents = New List(Of MyInvoisDocument) From {documentObject}
                    }

                            Try
                                lblProgress.Text = $"Submitting document To MyInvois Portal..."
                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                Application.DoEvents()

                                ' These are set before the call so that, if SubmitDocument throws,
                                ' the Finally still stores flow "Submitted" with empty statuses.
                                ' With both statuses empty, the polling below sends no request for
                                ' that document.
                                SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = String.Empty
                                SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = String.Empty
                                ' The request date is stamped just before the blocking call and
                                ' the response date just after it returns, so the gap between the
                                ' two stored values spans the whole call.
                                SmartEInvoiceTransaction.EInvoiceSubmissionRequestDate = Now
                                SmartEInvoiceTransaction.EInvoiceSubmissionRequestBy = myLogProcessBy
                                SmartEInvoiceTransaction.EInvoiceSubmissionResponseBy = "MyInvois API"

                                ' Blocks until the reply arrives, wrapped in Task.Run for the same
                                ' reason as the login call; the form does not repaint while this
                                ' wait lasts.
                                Dim mySubmissionResponse = Task.Run(Function() myEInvoiceApiManager.myAPIClient.SubmitDocument(docs)).GetAwaiter().GetResult()

                                SmartEInvoiceTransaction.EInvoiceProcessEndDate = Now
                                ' Both end stamps read Now right after the call, so they match to
                                ' within milliseconds; the process end date is moved again by each
                                ' status poll that follows.
                                SmartEInvoiceTransaction.EInvoiceSubmissionResponseDate = Now
                                ' Each body is kept only when present. Otherwise the value already
                                ' on the transaction stays, and that value is stored and logged.
                                If mySubmissionResponse.RequestBody IsNot Nothing Then
                                    SmartEInvoiceTransaction.EInvoiceSubmissionRequestBody = mySubmissionResponse.RequestBody
                                End If
                                If mySubmissionResponse.Body IsNot Nothing Then
                                    SmartEInvoiceTransaction.EInvoiceSubmissionResponseBody = mySubmissionResponse.Body
                                End If

                                ' The URL and request headers are copied as returned, even when
                                ' Nothing, while the response headers are copied only when
                                ' present, so otherwise the empty string set before the call
                                ' remains.
                                myLogRequestUrl = mySubmissionResponse.RequestUrl
                                myLogRequestHeaders = mySubmissionResponse.RequestHeaders
                                ' Taken from the transaction rather than the response, so it can
                                ' be a body stored earlier when this response had none.
                                myLogRequestContent = SmartEInvoiceTransaction.EInvoiceSubmissionRequestBody
                                myLogResponseStatusCode = mySubmissionResponse.StatusCode
                                If mySubmissionResponse.Headers IsNot Nothing Then
                                    myLogResponseHeaders = mySubmissionResponse.Headers
                                End If
                                myLogResponseContent = SmartEInvoiceTransaction.EInvoiceSubmissionResponseBody

                                Dim documentStatusFlow As String = "Submitted"

                                ' The HTTP result alone picks the branch; a success reply can
                                ' still carry rejected documents, which the second loop inside
                                ' this branch handles.
                                If mySubmissionResponse.IsSuccessStatusCode Then
                                    SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                    ' The statuses are cleared again here, so a success reply
                                    ' whose accepted and rejected lists are both empty ends with
                                    ' flow Submitted and empty statuses, and polling then sends no
                                    ' request for this document.
                                    SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = String.Empty
                                    SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = String.Empty
                                    ' Stored from the success reply whether the document is later
                                    ' accepted or rejected; the update below saves it, and polling
                                    ' sends it as the submission to look up.
                                    SmartEInvoiceTransaction.EInvoiceSubmissionUUID = mySubmissionResponse.Data.submissionUID
                                    ' Reset to N on every success reply and turned to Y only
                                    ' inside the rejected loop, so the stored flag reflects this
                                    ' reply alone.
                                    SmartEInvoiceTransaction.EInvoiceSubmissionDocumentIsRejected = "N"
                                    logMessage.AppendLine("Document submitted Get success response.")

                                    ' Each entry overwrites the same fields, so if the reply lists
                                    ' more than one accepted entry, the last one's UUID and code
                                    ' number are the ones kept.
                                    For Each acceptedDoc In mySubmissionResponse.Data.acceptedDocuments
                                        ' The accepted UUID goes into both the validation UUID and
                                        ' the submission document UUID; a successful poll later
                                        ' replaces the validation UUID with the UUID from the
                                        ' document summary.
                                        SmartEInvoiceTransaction.EInvoiceValidationUUID = acceptedDoc.uuid
                                        SmartEInvoiceTransaction.EInvoiceSubmissionDocumentUUID = acceptedDoc.uuid
                                        SmartEInvoiceTransaction.EInvoiceSubmissionDocumentInvoiceCodeNumber = acceptedDoc.invoiceCodeNumber
                                        SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Accepted"
                                        ' Status "Submitted" and overall "InProgress" are exactly
                                        ' what the polling condition tests. Any other values after
                                        ' a submit mean no GetSubmission call is made.
                                        SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Submitted"
                                        SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = "InProgress"
                                        logMessage.AppendLine("Document accepted.")

                                        lblProgress.Text = $"Document accepted..."
                                        DoAddLog_InvokeIfRequired(lblProgress.Text)
                                        Application.DoEvents()
                                    Next

                                    ' This loop runs after the accepted loop and writes the same
                                    ' flow and status fields. A rejection entry therefore
                                    ' overrides an acceptance, and with several entries the last
                                    ' one wins.
                                    For Each rejectedDoc In mySubmissionResponse.Data.rejectedDocuments
                                        ' Only the top-level error code and message go into
                                        ' columns; the details are written to the log text, and
                                        ' the rejected target and details fields sent to the
                                        ' update keep whatever values the transaction already had.
                                        SmartEInvoiceTransaction.EInvoiceSubmissionDocumentIsRejected = "Y"
                                        SmartEInvoiceTransaction.EInvoiceSubmissionDocumentRejectedErrorCode = rejectedDoc.error.code
                                        SmartEInvoiceTransaction.EInvoiceSubmissionDocumentRejectedErrorMessage = rejectedDoc.error.message
                                        SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Rejected"
                                        ' Invalid here skips polling, and the flow "Rejected"
                                        ' keeps the document-details lookup after it from
                                        ' running.
                                        SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Invalid"
                                        SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = "Invalid"
                                        logMessage.AppendLine("Document rejected.")

                                        ' With details present, each one adds four log lines, the
                                        ' last of them blank, so a rejection carrying two details
                                        ' adds the header plus eight lines.
                                        If rejectedDoc.error.details IsNot Nothing Then
                                            logMessage.AppendLine("Document rejected reason:")
                                            For Each rejectionDetail In rejectedDoc.error.details
                                                logMessage.AppendLine($"code: {rejectionDetail.code}")
                                                logMessage.AppendLine($"message: {rejectionDetail.message}")
                                                logMessage.AppendLine($"target: {rejectionDetail.target}")
                                                logMessage.AppendLine("")
                                            Next
                                        Else
                                            logMessage.AppendLine($"Document rejected reason: {rejectedDoc.error.message}")
                                        End If
                                        lblProgress.Text = $"Document rejected..."
                                        DoAddLog_InvokeIfRequired(lblProgress.Text)
                                        Application.DoEvents()
                                    Next

                                Else
                                    ' A non-success HTTP response leaves flow "Submitted" with
                                    ' status Invalid, unlike a portal rejection, which sets flow
                                    ' "Rejected". Invalid stops polling, and the flow keeps the
                                    ' details lookup below from running.
                                    SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorHttpStatusCode = mySubmissionResponse.StatusCode.ToString()
                                    ' The error code and message are stored only when the reply
                                    ' parsed into an error object; otherwise those fields keep
                                    ' their earlier values while the HTTP status text above is
                                    ' still stored.
                                    If mySubmissionResponse IsNot Nothing AndAlso mySubmissionResponse.ErrorResponse IsNot Nothing AndAlso mySubmissionResponse.ErrorResponse.error IsNot Nothing Then
                                        SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorCode = mySubmissionResponse.ErrorResponse.error.code
                                        SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorMessage = mySubmissionResponse.ErrorResponse.error.message
                                    End If

                                    SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                    SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Invalid"
                                    SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = "Invalid"
                                    logMessage.AppendLine("Document submitted get failed response.")

                                    lblProgress.Text = $"Document submitted get failed response..."
                                    DoAddLog_InvokeIfRequired(lblProgress.Text)
                                    Application.DoEvents()

                                    ' The detail entries go only into the log text here; the error
                                    ' details column is not filled by this stage, so the stored
                                    ' columns hold the top-level code and message alone.
                                    If mySubmissionResponse IsNot Nothing AndAlso mySubmissionResponse.ErrorResponse IsNot Nothing AndAlso mySubmissionResponse.ErrorResponse.error IsNot Nothing Then
                                        If mySubmissionResponse.ErrorResponse.error.details IsNot Nothing Then
                                            For Each errorDetail In mySubmissionResponse.ErrorResponse.error.details
                                                logMessage.AppendLine($"Detail Error Code: {errorDetail.code} with Message: {errorDetail.message}")
                                            Next
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                ' Not rethrown, so the document still goes through the Finally
                                ' update, polling and the details lookup, and the loop moves on.
                                logMessage.AppendLine($"Submit Document error: {ex.Message}")
                            Finally
                                ' Whatever path the Try took, this block runs once per document
                                ' that reached submission, so the update sees the fields as they
                                ' stood when the Try ended, including the Submitted flow set
                                ' before a call that threw.
                                lblProgress.Text = $"Updating response..."
                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                Application.DoEvents()

                                ' Trim removes the line break that the last AppendLine leaves, so
                                ' the stored log ends with text; a buffer that received nothing
                                ' stores an empty string.
                                SmartEInvoiceTransaction.EInvoiceProcessLog = logMessage.ToString().Trim()

                                ' isSuccessTask is the result of the row update, not of the portal
                                ' call. A rejected or failed submission whose update succeeds is
                                ' logged as a success.
                                Dim isSuccessTask As Boolean = SmartEInvoiceLib.DoAcEInvoiceTransactionM_SubmitDocument_Update(
                            SmartEInvoiceTransaction.AcEInvoiceTransactionMID,
                            SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID,
                            SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID,
                            SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID,
                            SmartEInvoiceTransaction.EInvoiceSubmissionUUID,
                            SmartEInvoiceTransaction.EInvoiceValidationUUID,
                            SmartEInvoiceTransaction.EInvoiceSubmissionDocumentUUID,
                            SmartEInvoiceTransaction.EInvoiceSubmissionDocumentInvoiceCodeNumber,
                            SmartEInvoiceTransaction.EInvoiceSubmissionDocumentIsRejected,
                            SmartEInvoiceTransaction.EInvoiceSubmissionDocumentRejectedErrorCode,
                            SmartEInvoiceTransaction.EInvoiceSubmissionDocumentRejectedErrorMessage,
                            SmartEInvoiceTransaction.EInvoiceSubmissionDocumentRejectedErrorTarget,
                            SmartEInvoiceTransaction.EInvoiceSubmissionDocumentRejectedErrorDetails,
                            SmartEInvoiceTransaction.EInvoiceSubmissionRequestDate,
                            SmartEInvoiceTransaction.EInvoiceSubmissionRequestBy,
                            SmartEInvoiceTransaction.EInvoiceSubmissionRequestBody,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseDate,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseBy,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseBody,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseIsError,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorHttpStatusCode,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorCode,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorMessage,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorTarget,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorDetails,
                            SmartEInvoiceTransaction.EInvoiceProcessLog,
                            SmartEInvoiceTransaction.EInvoiceProcessBy,
                            SmartEInvoiceTransaction.EInvoiceProcessName,
                            SmartEInvoiceTransaction.EInvoiceProcessStartDate,
                            SmartEInvoiceTransaction.EInvoiceProcessEndDate,
                            myDBConnection)

                                ' The whole log text goes into the API-name column of the task
                                ' log.
                                myLogApiName = logMessage.ToString()
                                ' The row's success flag is the result of the database update, so
                                ' a portal acceptance whose row update fails is logged as False.
                                myLogIsSuccess = isSuccessTask
                                myLogTimeEnd_Calc = Now
                                ' Convert.ToInt64 rounds the fractional milliseconds to the
                                ' nearest whole number, so a span of 1234.6 ms is logged as 1235.
                                Dim myTaskSpan As TimeSpan = myLogTimeEnd_Calc - myDocLogTimeStart_Calc
                                ' One task log row is written per submitted document. The myLog
                                ' request and response variables are cleared before each submit,
                                ' so when a submit throws before they are assigned, this row
                                ' carries empty values. Documents that skip submission write
                                ' no row here.
                                AddToTaskLog(myLogTimeStartText, CountTotalNumberOfRecordCreated, myLogIsSuccess, myLogApiName, myLogRequestUrl, myLogRequestMethod, myLogRequestHeaders, myLogRequestContent, myLogResponseStatusCode, myLogResponseHeaders, myLogResponseContent, myDocLogTimeStart_Calc, myLogTimeEnd_Calc, Convert.ToInt64(myTaskSpan.TotalMilliseconds))
                            End Try

                        End If

                        ' Get Status

                        Dim maxRetries As Integer = 3
                        ' Up to three GetSubmission calls per document, 3000 ms apart.
                        For retryCount As Integer = 1 To maxRetries

                            ' Polls only while the document is Submitted or the submission is
                            ' InProgress. Other states reach the exit check without a request.
                            If SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Submitted" Or
                                SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = "InProgress" Then
                                ' After an accepted submission both tested values match, so the
                                ' first pass sends a request; after a rejection or a failed reply
                                ' both are Invalid, no request is sent, and the first exit check
                                ' ends the loop.
                                lblProgress.Text = $"Attempting to get submission status...[{retryCount.ToString}/{maxRetries.ToString}]"
                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                Application.DoEvents()

                                Try

                                    ' Check Submission Status
                                    SmartEInvoiceTransaction.EInvoiceGetSubmissionRequestDate = Now
                                    ' Stamped again on every attempt that sends a request, so the
                                    ' stored request date, author and response author belong to
                                    ' the last attempt made.
                                    SmartEInvoiceTransaction.EInvoiceGetSubmissionRequestBy = myLogProcessBy
                                    SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseBy = "MyInvois API"

                                    ' The UUID sent is the one from this run's submit reply or,
                                    ' when submission was skipped, the one loaded with the row; an
                                    ' empty status after a failed submit means this line is never
                                    ' reached.
                                    Dim SubmissionRes = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetSubmission(SmartEInvoiceTransaction.EInvoiceSubmissionUUID)).GetAwaiter().GetResult()

                                    ' Each reply moves the process end date forward, so after
                                    ' three polls the stored end date is the time of the third
                                    ' reply.
                                    SmartEInvoiceTransaction.EInvoiceProcessEndDate = Now
                                    SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseDate = Now

                                    ' As in the submit stage, bodies are replaced only when
                                    ' present, so a reply without a body lets the next update
                                    ' store the previous attempt's body.
                                    If SubmissionRes.RequestBody IsNot Nothing Then
                                        SmartEInvoiceTransaction.EInvoiceGetSubmissionRequestBody = SubmissionRes.RequestBody
                                    End If

                                    If SubmissionRes.Body IsNot Nothing Then
                                        SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseBody = SubmissionRes.Body
                                    End If

                                    If SubmissionRes.IsSuccessStatusCode Then
                                        ' Replaced by the UUID the portal returns; later attempts
                                        ' and the update use this value.
                                        SmartEInvoiceTransaction.EInvoiceSubmissionUUID = SubmissionRes.Data.submissionUid
                                        ' These submission-level outputs are taken once per reply,
                                        ' before the summaries are read, and are stored even when
                                        ' the summary list turns out to be empty.
                                        SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentCount = SubmissionRes.Data.documentCount
                                        SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputOverallStatus = SubmissionRes.Data.overallStatus
                                        SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputSubmissionUUID = SubmissionRes.Data.submissionUid

                                        ' The submission-level status is set first. A document
                                        ' summary overrides it only for Valid or Invalid, so for
                                        ' Submitted or Cancelled documents it stays as the
                                        ' submission reported it.
                                        SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = SubmissionRes.Data.overallStatus

                                        ' Each summary overwrites the same fields, so with more
                                        ' than one summary the last wins.
                                        For Each docSummary In SubmissionRes.Data.documentSummary
                                            ' Only these four statuses change the flow; any other
                                            ' status string leaves the flow as it was while the
                                            ' summary fields and the status itself are still
                                            ' copied below.
                                            If docSummary.status = "Valid" Then
                                                ' For Valid, the flow and the overall status move
                                                ' together, so the overall status becomes Valid even
                                                ' when the submission-level status set just above
                                                ' said otherwise.
                                                SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Validated - Success"
                                                SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = docSummary.status
                                                lblProgress.Text = $"Validated - Success"
                                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                                Application.DoEvents()
                                            ElseIf docSummary.status = "Invalid" Then
                                                ' The flow set here is exactly the value that the
                                                ' details lookup after the polling loop requires,
                                                ' together with status Invalid.
                                                SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Validated - Failed"
                                                SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = docSummary.status
                                                lblProgress.Text = $"Validated - Failed"
                                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                                Application.DoEvents()
                                            ElseIf docSummary.status = "Submitted" Then
                                                ' Only the flow changes here; the status becomes
                                                ' "Submitted" below, which keeps the loop polling.
                                                SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Accepted"
                                                lblProgress.Text = $"Accepted"
                                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                                Application.DoEvents()
                                            ElseIf docSummary.status = "Cancelled" Then
                                                SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Cancellation - Success"
                                                lblProgress.Text = $"Cancellation - Success"
                                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                                Application.DoEvents()
                                            End If

                                            ' The validation UUID becomes this summary's UUID, and
                                            ' the details lookup after the polling loop sends this
                                            ' field to find the document.
                                            SmartEInvoiceTransaction.EInvoiceValidationUUID = docSummary.uuid

                                            ' Falls back to the local clock when the portal gives
                                            ' no parsable validation time, which includes
                                            ' documents still Submitted. The validation date and
                                            ' time are then the moment of this poll.
                                            Dim validationDateTimeValidated = Now
                                            ' IsDate and Convert.ToDateTime parse with the current
                                            ' culture. An ISO value ending in Z is converted to
                                            ' the machine's local time, so the stored times are
                                            ' local, not UTC.
                                            If IsDate(docSummary.dateTimeValidated) Then
                                                validationDateTimeValidated = Convert.ToDateTime(docSummary.dateTimeValidated)
                                            End If
                                            ' Written for every summary on every poll, so a later
                                            ' poll overwrites the time an earlier one stored; a
                                            ' document still Submitted after three polls keeps the
                                            ' clock time of the third poll.
                                            SmartEInvoiceTransaction.EInvoiceValidationDateTime = validationDateTimeValidated
                                            ' The date is taken after conversion to local time, so
                                            ' 23:30 UTC on a UTC+8 machine is stored as the next
                                            ' day.
                                            SmartEInvoiceTransaction.EInvoiceValidationDate = validationDateTimeValidated.Date
                                            ' Built on every poll, even when longId is empty.
                                            SmartEInvoiceTransaction.EInvoiceValidationLink = $"{myEInvoiceApiManager.InvoicingPortalUrl}/{docSummary.uuid}/share/{docSummary.longId}"

                                            ' The same received time is stored twice, here at
                                            ' submission level and below at document level.
                                            If IsDate(docSummary.dateTimeReceived) Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDateTimeReceived = Convert.ToDateTime(docSummary.dateTimeReceived)
                                            End If

                                            ' These identifiers and names are copied verbatim with
                                            ' no Nothing check, so a later reply missing one of
                                            ' them clears the value an earlier reply stored.
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentUUID = docSummary.uuid
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = docSummary.submissionUid
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentLongID = docSummary.longId
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentInternalID = docSummary.internalId
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTypeName = docSummary.typeName
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTypeVersionName = docSummary.typeVersionName
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentIssuerTIN = docSummary.issuerTin
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentIssuerName = docSummary.issuerName
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentReceiverID = docSummary.receiverId
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentReceiverName = docSummary.receiverName

                                            ' Issued, received and validated times are set only
                                            ' when IsDate accepts the text, so a missing or
                                            ' unparsable value keeps the earlier value rather than
                                            ' clearing it.
                                            If IsDate(docSummary.dateTimeIssued) Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Convert.ToDateTime(docSummary.dateTimeIssued)
                                            End If
                                            If IsDate(docSummary.dateTimeReceived) Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Convert.ToDateTime(docSummary.dateTimeReceived)
                                            End If
                                            If IsDate(docSummary.dateTimeValidated) Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Convert.ToDateTime(docSummary.dateTimeValidated)
                                            End If

                                            ' The totals are copied as given on every poll, with
                                            ' no conversion or rounding in this method.
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTotalSales = docSummary.totalSales
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTotalDiscount = docSummary.totalDiscount
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentNetAmount = docSummary.netAmount
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTotal = docSummary.total
                                            ' The document-level status column receives the raw
                                            ' summary status, separate from the flow and status
                                            ' fields that drive the exit test.
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentStatus = docSummary.status
                                            If IsDate(docSummary.cancelDateTime) Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputCancelDateTime = Convert.ToDateTime(docSummary.cancelDateTime)
                                            End If
                                            If IsDate(docSummary.rejectRequestDateTime) Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputRejectRequestDateTime = Convert.ToDateTime(docSummary.rejectRequestDateTime)
                                            End If
                                            ' Overwritten only when present, so an earlier reason
                                            ' survives a poll that returns none.
                                            If docSummary.documentStatusReason IsNot Nothing Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentStatusReason = docSummary.documentStatusReason
                                            End If
                                            ' Copied with no Nothing check, unlike the status
                                            ' reason just above, so a reply without a creator
                                            ' clears the stored value.
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = docSummary.createdByUserId

                                            ' Copied verbatim, and the exit test below looks only
                                            ' at this field. "Submitted" or "Cancelled" keep the
                                            ' loop going, while "Valid" or "Invalid" end it.
                                            SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = docSummary.status

                                            ' This immediate lookup sends the summary's UUID
                                            ' directly, while the lookup after the polling loop
                                            ' sends EInvoiceValidationUUID, which was set from the
                                            ' same summary a few lines above.
                                            If docSummary.status = "Invalid" Then
                                                ' Get Document Details
                                                Try
                                                    Dim DocumentDetailsRes = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetDocumentDetails(docSummary.uuid)).GetAwaiter().GetResult()

                                                    If DocumentDetailsRes.IsSuccessStatusCode Then

                                                        ' Clearing drops every message logged for this
                                                        ' document so far; the submit stage has already
                                                        ' stored its own copy. The GetSubmission update in
                                                        ' the Finally then stores only the invalid reasons
                                                        ' and the lines appended after them.
                                                        logMessage.Clear()
                                                        logMessage.AppendLine($"Invalid reasons:")

                                                        ' If Data or validationResults is Nothing, this
                                                        ' access throws and the Catch appends the error, so
                                                        ' the log becomes the Invalid reasons header
                                                        ' followed by that error line.
                                                        Dim validationSteps = DocumentDetailsRes.Data.validationResults.validationSteps

                                                        ' Each step logs its name and status, and inner
                                                        ' errors are listed only for steps carrying an error
                                                        ' object, so a passing step adds exactly two lines.
                                                        For Each validationStep In validationSteps
                                                            logMessage.AppendLine($"Validation Name: {validationStep.name}")
                                                            logMessage.AppendLine($"Validation Status: {validationStep.status}")
                                                            If validationStep.error IsNot Nothing Then
                                                                Dim innerErrors = validationStep.error.innerError

                                                                For Each innerError In innerErrors
                                                                    ' Nothing entries in the inner error list are
                                                                    ' skipped, so they add no lines to the log.
                                                                    If innerError IsNot Nothing Then
                                                                        logMessage.AppendLine($"Validation Error Code: {innerError.errorCode}")
                                                                        logMessage.AppendLine($"Validation Error Message: {innerError.error}")
                                                                    End If
                                                                Next
                                                            End If
                                                        Next
                                                    End If
                                                Catch ex As Exception
                                                    logMessage.AppendLine($"Get Document Details error: {ex.Message}")
                                                End Try
                                            End If
                                        Next

                                        ' An empty list counts as a successful reply with nothing
                                        ' to read: the status keeps its previous value, so the
                                        ' exit test does not end the loop and the next pass polls
                                        ' again.
                                        If SubmissionRes.Data.documentSummary.Count = 0 Then
                                            logMessage.AppendLine("Get Submission get success response, but with empty document summary returned.")
                                            ' Continue For still runs the Finally update. It skips
                                            ' the exit check and the pause below, so the 3000 ms
                                            ' pause is taken here before the next attempt.
                                            System.Threading.Tasks.Task.Delay(3000).Wait()
                                            Continue For
                                        Else
                                            ' The second line records the status and overall
                                            ' status after every summary was applied, which are
                                            ' the values the exit test is about to read.
                                            logMessage.AppendLine("Get Submission get success response.")
                                            logMessage.AppendLine($"Get Submission get success response: Document Status: {SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID}; Document Overall Status: {SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID}")
                                        End If
                                    Else
                                        ' The status is left unchanged, so a later attempt can
                                        ' still succeed.
                                        logMessage.AppendLine("Get Submission get failed response.")
                                        ' The error code and message are stored only when the
                                        ' failed reply parsed into an error object; a failure
                                        ' without one adds only the line above to the log.
                                        If SubmissionRes.ErrorResponse IsNot Nothing AndAlso SubmissionRes.ErrorResponse.error IsNot Nothing Then
                                            logMessage.AppendLine($"Failed response with error code: {SubmissionRes.ErrorResponse.error.code}; error message: {SubmissionRes.ErrorResponse.error.message}")

                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorCode = SubmissionRes.ErrorResponse.error.code
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorMessage = SubmissionRes.ErrorResponse.error.message
                                            If SubmissionRes.ErrorResponse.error.details IsNot Nothing Then
                                                ' Target is cleared and the details are stored as
                                                ' indented JSON. Without details, both fields keep
                                                ' their earlier values.
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                                                ' Formatting.Indented spreads the stored JSON over
                                                ' several lines, one property per line, so the
                                                ' column holds readable but longer text.
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorDetails = JsonConvert.SerializeObject(SubmissionRes.ErrorResponse.error.details, Formatting.Indented)

                                                For Each errorDetail In SubmissionRes.ErrorResponse.error.details
                                                    logMessage.AppendLine($"Detail Error Code: {errorDetail.code} with Message: {errorDetail.message}")
                                                Next
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' A thrown poll is logged and leaves the status as it was, so
                                    ' the exit test decides as if no reply had come and the next
                                    ' pass tries again while attempts remain.
                                    logMessage.AppendLine($"Get Submission error: {ex.Message}")
                                Finally
                                    ' Runs on every attempt that sent a request, so a document can
                                    ' be updated up to three times. logMessage is not cleared
                                    ' between attempts, so each update stores the log of all
                                    ' attempts so far.
                                    SmartEInvoiceTransaction.EInvoiceProcessLog = logMessage.ToString().Trim()
                                    SmartEInvoiceLib.DoAcEInvoiceTransactionM_GetSubmission_Update(
                                            SmartEInvoiceTransaction.AcEInvoiceTransactionMID,
                                            SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID,
                                            SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID,
                                            SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID,
                                            SmartEInvoiceTransaction.EInvoiceSubmissionUUID,
                                            SmartEInvoiceTransaction.EInvoiceValidationUUID,
                                            SmartEInvoiceTransaction.EInvoiceValidationDateTime,
                                            SmartEInvoiceTransaction.EInvoiceValidationDate,
                                            SmartEInvoiceTransaction.EInvoiceValidationLink,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionRequestDate,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionRequestBy,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionRequestBody,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseDate,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseBy,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseBody,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseIsError,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorHttpStatusCode,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorCode,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorMessage,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorTarget,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorDetails,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputSubmissionUUID,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentCount,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDateTimeReceived,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputOverallStatus,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentUUID,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentSubmissionUUID,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentLongID,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentInternalID,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTypeName,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTypeVersionName,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentIssuerTIN,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentIssuerName,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentReceiverID,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentReceiverName,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeIssued,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeReceived,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeValidated,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTotalSales,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTotalDiscount,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentNetAmount,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTotal,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentStatus,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputCancelDateTime,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputRejectRequestDateTime,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentStatusReason,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentCreatedByUserID,
                                            SmartEInvoiceTransaction.EInvoiceProcessLog,
                                            SmartEInvoiceTransaction.EInvoiceProcessBy,
                                            SmartEInvoiceTransaction.EInvoiceProcessName,
                                            SmartEInvoiceTransaction.EInvoiceProcessStartDate,
                                            SmartEInvoiceTransaction.EInvoiceProcessEndDate,
                                            myDBConnection)
                                End Try
                            End If

                            ' Only these two statuses end polling early.
                            If SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Valid" Or
                                           SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Invalid" Then
                                ' For example, a document loaded with status Valid never enters
                                ' the request branch and leaves here on the first pass, with no
                                ' poll update, no pause and no task log row.
                                Exit For
                            Else
                                ' This pause runs after every attempt that did not end in Valid or
                                ' Invalid, the last one included. It also runs when the condition
                                ' above sent no request at all. A document that never reaches
                                ' those states waits 3 × 3000 = 9000 ms.
                                System.Threading.Tasks.Task.Delay(3000).Wait()
                            End If
                        Next


                        ' Reached when polling ends in Invalid. A rejected or failed submit also
                        ' sets Invalid but has no validated document, so its flow keeps this
                        ' lookup from running. For a document found Invalid during polling, the
                        ' details are fetched a second time here.
                        If SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Invalid" AndAlso SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Validated - Failed" Then

                            ' Get Document Details
                            Try
                                lblProgress.Text = $"Getting Invalid Document reason..."
                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                Application.DoEvents()

                                ' If this call throws, the Catch appends to the existing buffer,
                                ' so the stored log is whatever the in-loop lookup or polling
                                ' left, followed by this error line.
                                Dim DocumentDetailsRes = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetDocumentDetails(SmartEInvoiceTransaction.EInvoiceValidationUUID)).GetAwaiter().GetResult()

                                If DocumentDetailsRes.IsSuccessStatusCode Then

                                    ' When the details call succeeds, the log is cleared again and
                                    ' the update below stores the reasons alone. When it fails or
                                    ' returns a non-success status, the full accumulated log is
                                    ' stored.
                                    logMessage.Clear()
                                    logMessage.AppendLine($"Invalid reasons:")

                                    Dim validationSteps = DocumentDetailsRes.Data.validationResults.validationSteps

                                    For Each validationStep In validationSteps
                                        logMessage.AppendLine($"Validation Name: {validationStep.name}")
                                        logMessage.AppendLine($"Validation Status: {validationStep.status}")
                                        If validationStep.error IsNot Nothing Then
                                            Dim innerErrors = validationStep.error.innerError

                                            For Each innerError In innerErrors
                                                If innerError IsNot Nothing Then
                                                    logMessage.AppendLine($"Validation Error Code: {innerError.errorCode}")
                                                    logMessage.AppendLine($"Validation Error Message: {innerError.error}")
                                                End If
                                            Next
                                        End If
                                    Next

                                End If
                            Catch ex As Exception
                                logMessage.AppendLine($"Get Document Details error: {ex.Message}")
                            Finally

                                ' Not trimmed, unlike the submit and poll updates, so the stored
                                ' text keeps the trailing line break of the last AppendLine.
                                SmartEInvoiceTransaction.EInvoiceProcessLog = logMessage.ToString()
                                ' Only the process log and process fields are passed, so flow and
                                ' status keep the values stored by the earlier updates.
                                SmartEInvoiceLib.DoAcEInvoiceTransactionM_GetDocumentDetails_Update(
                            SmartEInvoiceTransaction.AcEInvoiceTransactionMID,
                            SmartEInvoiceTransaction.EInvoiceProcessLog,
                            SmartEInvoiceTransaction.EInvoiceProcessBy,
                            SmartEInvoiceTransaction.EInvoiceProcessName,
                            SmartEInvoiceTransaction.EInvoiceProcessStartDate,
                            SmartEInvoiceTransaction.EInvoiceProcessEndDate,
                            myDBConnection)

                            End Try

                        End If
                    End If
                Next

                ' Shown whenever the loop ends, whether or not individual documents failed.
                lblProgress.Text = $"Submit Document process completed."
                DoAddLog_InvokeIfRequired(lblProgress.Text)
                Application.DoEvents()
            Else
                ' IsReadyToUse picks the message: a ready manager whose login failed gets the
                ' refusal text, and a manager that is not ready gets the configuration text
                ' whatever the login result.
                Throw New Exception(If(myEInvoiceApiManager.IsReadyToUse, "Login to LHDN portal was refused.", "Your e-Invoice configuration not ready for the process."))
            End If

        Catch ex As Exception
            ' The label below blames login for every exception that lands here, including a
            ' database error thrown in the loop, so the text after Message is what tells the
            ' causes apart.
            myLogIsSuccess = False

            lblProgress.Text = $"Failed to login to LHDN portal. Please ensure credential is correct or try again later.{vbCrLf}Store ID: {myEInvoiceApiManager.AcEInvoiceStoreID}{vbCrLf}{vbCrLf}Message: {ex.Message}"
            DoAddLog_InvokeIfRequired(lblProgress.Text)

            ' Only the exception message goes to SyncErrorLog; the longer label text with the
            ' store identifier goes to the progress log alone.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()

            myLogTimeEnd_Calc = Now
            Dim myTaskSpan As TimeSpan = myLogTimeEnd_Calc - myLogTimeStart_Calc
            ' The row's duration runs from the pass start, and its request and response fields are
            ' empty; myLogApiName still holds the log text of the last submitted document, or is
            ' empty when none was submitted, and the count is the running total at the moment of
            ' failure.
            AddToTaskLog(myLogTimeStartText, CountTotalNumberOfRecordCreated, myLogIsSuccess, myLogApiName, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, myLogTimeStart_Calc, myLogTimeEnd_Calc, Convert.ToInt64(myTaskSpan.TotalMilliseconds))
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as DoSubmitEInvoice, for consolidated invoices. Expired submissions are updated
    ''' first, records are found by number without a location, and no MatchDocumentAs table is
    ''' loaded.
    ''' </summary>
    Private Sub DoSubmitEInvoiceConsolidateInvoice()
        ' This pass keeps its own label messages, counters, manager and start time, so its task
        ' log rows carry a start text different from the documents pass.
        lblProgress.Text = $"Processing Submit E-Invoice Consolidate Invoices..."
        DoAddLog_InvokeIfRequired(lblProgress.Text)
        Application.DoEvents()

        Dim myConnection1 As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Dim myLogTimeStart As Date = Now
        Dim myLogTimeStartText As String = myLogTimeStart.ToString("yyyy-MM-dd HH:mm:ss.fff")

        ' Running total across the pass, passed unchanged into each task log row.
        Dim CountTotalNumberOfRecordCreated As Integer = 0

        Dim myLogIsSuccess As Boolean = False

        Dim myLogBatchNo As String = String.Empty
        Dim myLogApiName As String = String.Empty
        Dim myLogRequestUrl As String = String.Empty
        ' As in the documents pass, the request method is never assigned afterwards, so every task
        ' log row from this pass records it empty.
        Dim myLogRequestMethod As String = String.Empty
        Dim myLogRequestHeaders As String = String.Empty
        Dim myLogRequestContent As String = String.Empty
        Dim myLogResponseStatusCode As Integer = 0
        Dim myLogResponseHeaders As String = String.Empty
        Dim myLogResponseContent As String = String.Empty
        ' Set once per pass; the failure row in the outer handler measures from it, while each
        ' record row uses its own start time.
        Dim myLogTimeStart_Calc As Date = Now
        Dim myLogTimeEnd_Calc As Date = Now
        Dim myLogProcessBy As String = "Process Manager"

        Dim myTable_AcEInvoiceTransactionM As String = "AcEInvoiceTransactionM"
        Dim myTable_AcEInvoiceTransactionD As String = "AcEInvoiceTransactionD"

        Dim myDocumentType As String = ""
        Dim myDocumentNumber As String = ""

        ' Built from the same company and connection as the documents pass manager, but as a new
        ' instance it starts with no login state of its own.
        Dim myEInvoiceApiManager As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' One handler covers the expiry update, login and the whole record loop, so an exception
        ' from any of them ends the pass and writes a single failure row.
        Try
            lblProgress.Text = $"Performing Submission Expiry Process E-Invoice Consolidated Invoices..."
            DoAddLog_InvokeIfRequired(lblProgress.Text)
            Application.DoEvents()

            ' Runs before login, so the expiry update happens even when login fails. An exception
            ' here ends the pass before login and is reported with the login-failure text.
            SmartEInvoiceLib.GetEInvoiceTransaction_ConsolidatedInvoice_UpdateSubmissionExpired(AcCompanyID, myDBConnection)

            lblProgress.Text = $"Login to LHDN Portal..."
            DoAddLog_InvokeIfRequired(lblProgress.Text)
            Application.DoEvents()

            ' The certificate file written by the documents pass is deleted and written again
            ' here, before this pass logs in.
            DoExtractSoftCertFile(myEInvoiceApiManager)
            ' Login is repeated even when the documents pass has just logged in successfully,
            ' because that manager is not reused.
            Task.Run(Function() myEInvoiceApiManager.DoLogin()).GetAwaiter().GetResult()

            If myEInvoiceApiManager.IsReadyToUse AndAlso myEInvoiceApiManager.IsLoginSuccess Then

                ' The pending list is read after the expiry update has run and is held as a
                ' snapshot for the whole loop.
                Dim myDBT As DataTable = SmartEInvoiceLib.GetEInvoiceTransaction_ConsolidateInvoice_PendingSubmissionDocument(AcCompanyID, myDBConnection)

                ' Includes rows dropped by the skip check, so progress can finish below the total.
                Dim LoopTotalCount As Integer = myDBT.Rows.Count
                Dim LoopCurrentCount As Integer = 0

                ' Each row gets a new transaction and log buffer; only the counters and the myLog
                ' variables carry across rows, as in the documents pass.
                For Each myDBTr As DataRow In myDBT.Rows

                    ' DBNull values become empty strings through ToString, and in this pass the
                    ' document type feeds only the progress label.
                    myDocumentType = myDBTr("DocumentType").ToString
                    myDocumentNumber = myDBTr("DocumentNumber").ToString

                    Dim myTaskInfoPanelEnum As Integer = 0

                    ' The skip check keys only on the document number and company, not on type or
                    ' location.
                    Dim myDBT_CheckShouldSkip As DataTable = SmartEInvoiceLib.CheckEInvoiceConsolidateShouldSkip(myDocumentNumber, AcCompanyID, myDBConnection)
                    If myDBT_CheckShouldSkip IsNot Nothing AndAlso myDBT_CheckShouldSkip.Rows.Count > 0 Then
                    Else

                        ' Incremented only after the skip check, so the count in a failure row
                        ' covers only records that got this far.
                        CountTotalNumberOfRecordCreated = CountTotalNumberOfRecordCreated + 1
                        LoopCurrentCount = LoopCurrentCount + 1

                        lblProgress.Text = $"Submitting DocType: {myDocumentType} DocNo: {myDocumentNumber} ... [{LoopCurrentCount.ToString}/{LoopTotalCount.ToString}]"
                        DoAddLog_InvokeIfRequired(lblProgress.Text)
                        Application.DoEvents()

                        ' Both tables are reloaded per record at processing time, keyed on the
                        ' number from the pending row, rather than taken from the pending list
                        ' itself.
                        Dim myDBT_AcEInvoiceConsolidateM As DataTable = SmartEInvoiceLib.GetAcEInvoiceConsolidateMByRecordNumber(myDocumentNumber, myDBConnection)
                        Dim myDBT_AcEInvoiceConsolidateD As DataTable = SmartEInvoiceLib.GetAcEInvoiceConsolidateDByRecordNumber(myDocumentNumber, myDBConnection)

                        ' The consolidated tables take the transaction table names, so
                        ' InitializeTransaction sees the same names for both kinds of input.
                        myDBT_AcEInvoiceConsolidateM.TableName = myTable_AcEInvoiceTransactionM
                        myDBT_AcEInvoiceConsolidateD.TableName = myTable_AcEInvoiceTransactionD

                        ' Initialize logging
                        Dim SmartEInvoiceTransaction As MyInvoisTransactionM
                        ' The buffer's text flows into the submit update, this record's task log
                        ' row, each poll update and the details update, in that order.
                        Dim logMessage As New StringBuilder()

                        ' Initialize and prepare the transaction
                        SmartEInvoiceTransaction = MyInvoisUtil.InitializeTransaction(myDBT_AcEInvoiceConsolidateM, myDBT_AcEInvoiceConsolidateD)

                        ' True only when the column exists, there is a row, and the first row's
                        ' value is "Y" in any case.
                        Dim IsSVDP As Boolean = myDBT_AcEInvoiceConsolidateM.Columns.Contains("IsSVDP") AndAlso myDBT_AcEInvoiceConsolidateM.Rows.Count > 0 AndAlso myDBT_AcEInvoiceConsolidateM.Rows(0)("IsSVDP").ToString().Equals("Y", StringComparison.OrdinalIgnoreCase)

                        ' Set before the payload below is generated from this transaction.
                        SmartEInvoiceTransaction.EInvoiceVersion = SmartEInvoiceLib.GetSubmissionVersion(SmartEInvoiceTransaction.EInvoiceVersion, IsSVDP)

                        ' Fixed here for every update of this record; the end date is pushed
                        ' forward by the submit reply and again by each poll reply.
                        SmartEInvoiceTransaction.EInvoiceProcessStartDate = Now
                        SmartEInvoiceTransaction.EInvoiceProcessLog = String.Empty
                        SmartEInvoiceTransaction.EInvoiceProcessName = "DynaMod"
                        SmartEInvoiceTransaction.EInvoiceProcessBy = myLogProcessBy

                        ' Same rule as the documents pass: only empty, Invalid or Cancelled status
                        ' is submitted, and everything else goes straight to polling.
                        If String.IsNullOrEmpty(SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID) Or SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Invalid" Or SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Cancelled" Then

                            ' Document preparation
                            Dim documentCodeNumber As String = SmartEInvoiceTransaction.EInvoiceDocumentNumber
                            Dim documentPayload As String = String.Empty

                            Try
                                ' All three defaults are overwritten in both branches below, so
                                ' they matter only if a property read throws, and then the Catch
                                ' skips the record.
                                Dim isTps As Boolean = False
                                Dim certFileName As String = String.Empty
                                Dim filePassword As String = String.Empty

                                ' The pair chosen here names the file DoExtractSoftCertFile wrote
                                ' at the start of this pass; for a login option other than TPS or
                                ' IS no file was written, though the intermediary name is still
                                ' used.
                                If myEInvoiceApiManager.ClientLoginOptionEnum = SmartEInvoiceRestApiClientManager.ClientLoginOptions.TPS Then
                                    isTps = True
                                    certFileName = myEInvoiceApiManager.TaxpayerSoftCertFileName
                                    filePassword = myEInvoiceApiManager.TaxpayerSoftCertFilePassword
                                Else
                                    isTps = False
                                    certFileName = myEInvoiceApiManager.IntermediarySoftCertFileName
                                    filePassword = myEInvoiceApiManager.IntermediarySoftCertFilePassword
                                End If

                                ' Signing runs per record, after the EInvoiceVersion chosen above
                                ' is already on the transaction that the payload is built from.
                                documentPayload = MyInvoisUtil.GenerateDocumentWithDigitalSignature(SmartEInvoiceTransaction, isTps, certFileName, filePassword, Nothing)

                            Catch ex As Exception
                                ' Only this record is skipped; the remaining rows of the
                                ' consolidated pass are still processed.
                                lblProgress.Text = $"Failed to generate document.{vbCrLf}{vbCrLf}Error: {ex.Message}"
                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                SyncErrorLog.AppendLine(lblProgress.Text)
                                ' Once set to Failed here, SyncStatus is not set back anywhere in
                                ' this class, so the run stays Failed even if later records
                                ' succeed.
                                SyncStatus = SyncStatusEnum.Failed
                                ' Continue For also skips polling and the details lookup, so this
                                ' record's row receives no update at all in this run.
                                Continue For
                            End Try

                            ' Base64 and hash must come from the same payload string, or
                            ' documentHash will disagree with document.
                            Dim documentBase64 As String = MyInvoisUtil.ConvertToBase64(documentPayload)
                            Dim documentHash As String = MyInvoisUtil.ComputeSHA256Hash(documentPayload)

                            ' The hash and Base64 text come from the one payload above, and
                            ' codeNumber comes from the transaction built above rather than the
                            ' pending row's DocumentNumber.
                            Dim documentObject As New MyInvoisDocument() With {
                        .format = "XML",
                        .documentHash = documentHash,
                        .codeNumber = documentCodeNumber,
                        .document = documentBase64
                    }

                            ' The start time for this record's task log row is taken after
                            ' signing, so signing time is not part of the logged duration.
                            Dim myDocLogTimeStart_Calc As Date = Now
                            myLogRequestUrl = String.Empty
                            myLogRequestHeaders = String.Empty
                            myLogRequestContent = String.Empty
                            myLogResponseStatusCode = 0
                            myLogResponseHeaders = String.Empty
                            myLogResponseContent = String.Empty

                            ' One record per request, as in the documents pass, so the accepted
                            ' and rejected lists in the reply describe this record alone.
                            Dim docs As New MyInvoisSubmitDocumentRequest() With {
                        .documents = New List(Of MyInvoisDocument) From {documentObject}
                    }

                            Try
                                lblProgress.Text = $"Submitting document To MyInvois Portal..."
                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                Application.DoEvents()

                                ' Set before the call so a throwing submit still stores flow
                                ' "Submitted" with empty statuses, which skips polling.
                                SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = String.Empty
                                SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = String.Empty
                                ' The request and response authors are fixed before the call, so
                                ' even a call that throws stores them with the update in the
                                ' Finally.
                                SmartEInvoiceTransaction.EInvoiceSubmissionRequestDate = Now
                                SmartEInvoiceTransaction.EInvoiceSubmissionRequestBy = myLogProcessBy
                                SmartEInvoiceTransaction.EInvoiceSubmissionResponseBy = "MyInvois API"

                                ' If this call throws, the Finally stores flow Submitted with
                                ' empty statuses; the polling condition then sends nothing, yet
                                ' each of the three passes still takes its 3000 ms pause.
                                Dim mySubmissionResponse = Task.Run(Function() myEInvoiceApiManager.myAPIClient.SubmitDocument(docs)).GetAwaiter().GetResult()

                                SmartEInvoiceTransaction.EInvoiceProcessEndDate = Now
                                SmartEInvoiceTransaction.EInvoiceSubmissionResponseDate = Now
                                ' A missing body keeps whatever value the transaction already
                                ' held, and that value is what the task log row then records as
                                ' request or response content.
                                If mySubmissionResponse.RequestBody IsNot Nothing Then
                                    SmartEInvoiceTransaction.EInvoiceSubmissionRequestBody = mySubmissionResponse.RequestBody
                                End If
                                If mySubmissionResponse.Body IsNot Nothing Then
                                    SmartEInvoiceTransaction.EInvoiceSubmissionResponseBody = mySubmissionResponse.Body
                                End If

                                ' The URL and request headers are copied even when Nothing, while
                                ' the response headers are guarded and otherwise stay as the empty
                                ' string set before the call.
                                myLogRequestUrl = mySubmissionResponse.RequestUrl
                                myLogRequestHeaders = mySubmissionResponse.RequestHeaders
                                myLogRequestContent = SmartEInvoiceTransaction.EInvoiceSubmissionRequestBody
                                myLogResponseStatusCode = mySubmissionResponse.StatusCode
                                If mySubmissionResponse.Headers IsNot Nothing Then
                                    myLogResponseHeaders = mySubmissionResponse.Headers
                                End If
                                myLogResponseContent = SmartEInvoiceTransaction.EInvoiceSubmissionResponseBody

                                Dim documentStatusFlow As String = "Submitted"

                                ' A success code with rejected entries ends with flow Rejected; a
                                ' success code with neither list populated ends with flow
                                ' Submitted and empty statuses, and no poll is then sent.
                                If mySubmissionResponse.IsSuccessStatusCode Then
                                    SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                    SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = String.Empty
                                    SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = String.Empty
                                    ' Polling sends this UUID, and the first successful poll reply
                                    ' replaces it with the UUID the portal returns.
                                    SmartEInvoiceTransaction.EInvoiceSubmissionUUID = mySubmissionResponse.Data.submissionUID
                                    SmartEInvoiceTransaction.EInvoiceSubmissionDocumentIsRejected = "N"
                                    logMessage.AppendLine("Document submitted Get success response.")

                                    ' Each accepted entry overwrites the UUIDs and the code
                                    ' number, so with more than one entry the last entry's values
                                    ' are stored.
                                    For Each acceptedDoc In mySubmissionResponse.Data.acceptedDocuments
                                        SmartEInvoiceTransaction.EInvoiceValidationUUID = acceptedDoc.uuid
                                        SmartEInvoiceTransaction.EInvoiceSubmissionDocumentUUID = acceptedDoc.uuid
                                        SmartEInvoiceTransaction.EInvoiceSubmissionDocumentInvoiceCodeNumber = acceptedDoc.invoiceCodeNumber
                                        SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Accepted"
                                        ' These two values are what the polling condition below
                                        ' tests.
                                        SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Submitted"
                                        SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = "InProgress"
                                        logMessage.AppendLine("Document accepted.")

                                        lblProgress.Text = $"Document accepted..."
                                        DoAddLog_InvokeIfRequired(lblProgress.Text)
                                        Application.DoEvents()
                                    Next

                                    ' Runs after the accepted loop, so a rejection overrides an
                                    ' acceptance; Invalid skips polling, and the flow keeps the
                                    ' details lookup from running.
                                    For Each rejectedDoc In mySubmissionResponse.Data.rejectedDocuments
                                        ' IsRejected was set to N before the loops; any rejected
                                        ' entry turns it to Y for the update in the Finally.
                                        SmartEInvoiceTransaction.EInvoiceSubmissionDocumentIsRejected = "Y"
                                        SmartEInvoiceTransaction.EInvoiceSubmissionDocumentRejectedErrorCode = rejectedDoc.error.code
                                        SmartEInvoiceTransaction.EInvoiceSubmissionDocumentRejectedErrorMessage = rejectedDoc.error.message
                                        SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Rejected"
                                        SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Invalid"
                                        SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = "Invalid"
                                        logMessage.AppendLine("Document rejected.")

                                        ' Without details, only the top-level message is logged as
                                        ' the reason; with details, each adds a code, message,
                                        ' target and blank line.
                                        If rejectedDoc.error.details IsNot Nothing Then
                                            logMessage.AppendLine("Document rejected reason:")
                                            For Each rejectionDetail In rejectedDoc.error.details
                                                logMessage.AppendLine($"code: {rejectionDetail.code}")
                                                logMessage.AppendLine($"message: {rejectionDetail.message}")
                                                logMessage.AppendLine($"target: {rejectionDetail.target}")
                                                logMessage.AppendLine("")
                                            Next
                                        Else
                                            logMessage.AppendLine($"Document rejected reason: {rejectedDoc.error.message}")
                                        End If
                                        lblProgress.Text = $"Document rejected..."
                                        DoAddLog_InvokeIfRequired(lblProgress.Text)
                                        Application.DoEvents()
                                    Next

                                Else
                                    ' A non-success HTTP response keeps flow "Submitted" with
                                    ' status Invalid, unlike flow "Rejected" for a portal
                                    ' rejection.
                                    SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorHttpStatusCode = mySubmissionResponse.StatusCode.ToString()
                                    ' The HTTP status text is stored before this check, so it is
                                    ' recorded even when no error body was parsed.
                                    If mySubmissionResponse IsNot Nothing AndAlso mySubmissionResponse.ErrorResponse IsNot Nothing AndAlso mySubmissionResponse.ErrorResponse.error IsNot Nothing Then
                                        SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorCode = mySubmissionResponse.ErrorResponse.error.code
                                        SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorMessage = mySubmissionResponse.ErrorResponse.error.message
                                    End If

                                    ' Flow stays Submitted here, so the details lookup after
                                    ' polling, which needs flow Validated - Failed, does not run
                                    ' for this record.
                                    SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                    SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Invalid"
                                    SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = "Invalid"
                                    logMessage.AppendLine("Document submitted get failed response.")

                                    lblProgress.Text = $"Document submitted get failed response..."
                                    DoAddLog_InvokeIfRequired(lblProgress.Text)
                                    Application.DoEvents()

                                    ' Detail entries go only to the log text; the error details
                                    ' column is not filled in this stage.
                                    If mySubmissionResponse IsNot Nothing AndAlso mySubmissionResponse.ErrorResponse IsNot Nothing AndAlso mySubmissionResponse.ErrorResponse.error IsNot Nothing Then
                                        If mySubmissionResponse.ErrorResponse.error.details IsNot Nothing Then
                                            For Each errorDetail In mySubmissionResponse.ErrorResponse.error.details
                                                logMessage.AppendLine($"Detail Error Code: {errorDetail.code} with Message: {errorDetail.message}")
                                            Next
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                ' Logged and not rethrown, so the Finally update and the polling
                                ' loop still run for this record.
                                logMessage.AppendLine($"Submit Document error: {ex.Message}")
                            Finally
                                lblProgress.Text = $"Updating response..."
                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                Application.DoEvents()

                                ' Trimmed as in the documents pass, so an empty buffer stores an
                                ' empty log.
                                SmartEInvoiceTransaction.EInvoiceProcessLog = logMessage.ToString().Trim()

                                ' Keyed by AcEInvoiceTransactionMID as InitializeTransaction built
                                ' it from the consolidated tables. isSuccessTask reflects this
                                ' update, not the portal result.
                                Dim isSuccessTask As Boolean = SmartEInvoiceLib.DoAcEInvoiceConsolidateM_SubmitDocument_Update(
                            SmartEInvoiceTransaction.AcEInvoiceTransactionMID,
                            SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID,
                            SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID,
                            SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID,
                            SmartEInvoiceTransaction.EInvoiceSubmissionUUID,
                            SmartEInvoiceTransaction.EInvoiceValidationUUID,
                            SmartEInvoiceTransaction.EInvoiceSubmissionDocumentUUID,
                            SmartEInvoiceTransaction.EInvoiceSubmissionDocumentInvoiceCodeNumber,
                            SmartEInvoiceTransaction.EInvoiceSubmissionDocumentIsRejected,
                            SmartEInvoiceTransaction.EInvoiceSubmissionDocumentRejectedErrorCode,
                            SmartEInvoiceTransaction.EInvoiceSubmissionDocumentRejectedErrorMessage,
                            SmartEInvoiceTransaction.EInvoiceSubmissionDocumentRejectedErrorTarget,
                            SmartEInvoiceTransaction.EInvoiceSubmissionDocumentRejectedErrorDetails,
                            SmartEInvoiceTransaction.EInvoiceSubmissionRequestDate,
                            SmartEInvoiceTransaction.EInvoiceSubmissionRequestBy,
                            SmartEInvoiceTransaction.EInvoiceSubmissionRequestBody,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseDate,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseBy,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseBody,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseIsError,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorHttpStatusCode,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorCode,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorMessage,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorTarget,
                            SmartEInvoiceTransaction.EInvoiceSubmissionResponseErrorDetails,
                            SmartEInvoiceTransaction.EInvoiceProcessLog,
                            SmartEInvoiceTransaction.EInvoiceProcessBy,
                            SmartEInvoiceTransaction.EInvoiceProcessName,
                            SmartEInvoiceTransaction.EInvoiceProcessStartDate,
                            SmartEInvoiceTransaction.EInvoiceProcessEndDate,
                            myDBConnection)

                                ' This text stays in myLogApiName after the record, so a later
                                ' failure in this pass reports it in the failure row.
                                myLogApiName = logMessage.ToString()
                                ' The logged flag is the result of the consolidated-table update,
                                ' so it can be True for a submission the portal rejected.
                                myLogIsSuccess = isSuccessTask
                                myLogTimeEnd_Calc = Now
                                ' The logged duration covers the submit call and the update only;
                                ' for example, a 1.5 s call followed by a 0.2 s update logs about
                                ' 1700 ms.
                                Dim myTaskSpan As TimeSpan = myLogTimeEnd_Calc - myDocLogTimeStart_Calc
                                ' One task log row per submitted record, carrying the running
                                ' count and the time since this record started.
                                AddToTaskLog(myLogTimeStartText, CountTotalNumberOfRecordCreated, myLogIsSuccess, myLogApiName, myLogRequestUrl, myLogRequestMethod, myLogRequestHeaders, myLogRequestContent, myLogResponseStatusCode, myLogResponseHeaders, myLogResponseContent, myDocLogTimeStart_Calc, myLogTimeEnd_Calc, Convert.ToInt64(myTaskSpan.TotalMilliseconds))
                            End Try

                        End If

                        ' Get Status

                        Dim maxRetries As Integer = 3
                        ' Up to three status polls per record, with the same 3000 ms pause as the
                        ' documents pass.
                        For retryCount As Integer = 1 To maxRetries

                            ' The same condition as the documents pass, so a record loaded with
                            ' status Submitted from an earlier run polls here without having
                            ' submitted in this run.
                            If SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Submitted" Or
                                SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = "InProgress" Then
                                lblProgress.Text = $"Attempting to get submission status...[{retryCount.ToString}/{maxRetries.ToString}]"
                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                Application.DoEvents()

                                Try

                                    ' Check Submission Status
                                    SmartEInvoiceTransaction.EInvoiceGetSubmissionRequestDate = Now
                                    ' Restamped on each attempt, so the stored request date and
                                    ' authors belong to the last attempt made.
                                    SmartEInvoiceTransaction.EInvoiceGetSubmissionRequestBy = myLogProcessBy
                                    SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseBy = "MyInvois API"

                                    ' Sends the UUID from this run's submit reply, or the one
                                    ' loaded with the record when submission was skipped.
                                    Dim SubmissionRes = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetSubmission(SmartEInvoiceTransaction.EInvoiceSubmissionUUID)).GetAwaiter().GetResult()

                                    ' The end date advances with each reply, so after three polls
                                    ' it holds the time of the third reply.
                                    SmartEInvoiceTransaction.EInvoiceProcessEndDate = Now
                                    SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseDate = Now

                                    If SubmissionRes.RequestBody IsNot Nothing Then
                                        SmartEInvoiceTransaction.EInvoiceGetSubmissionRequestBody = SubmissionRes.RequestBody
                                    End If

                                    If SubmissionRes.Body IsNot Nothing Then
                                        SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseBody = SubmissionRes.Body
                                    End If

                                    If SubmissionRes.IsSuccessStatusCode Then
                                        SmartEInvoiceTransaction.EInvoiceSubmissionUUID = SubmissionRes.Data.submissionUid
                                        ' These submission-level outputs are kept even when the
                                        ' reply carries no summaries.
                                        SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentCount = SubmissionRes.Data.documentCount
                                        SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputOverallStatus = SubmissionRes.Data.overallStatus
                                        SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputSubmissionUUID = SubmissionRes.Data.submissionUid

                                        ' Overridden by a document summary only for Valid or
                                        ' Invalid.
                                        SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = SubmissionRes.Data.overallStatus

                                        ' With more than one summary, each one overwrites the same
                                        ' fields, so the last summary decides the flow, status and
                                        ' dates.
                                        For Each docSummary In SubmissionRes.Data.documentSummary
                                            ' Valid and Invalid move both the flow and the overall
                                            ' status, while Submitted and Cancelled move only the
                                            ' flow.
                                            If docSummary.status = "Valid" Then
                                                SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Validated - Success"
                                                SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = docSummary.status
                                                lblProgress.Text = $"Validated - Success"
                                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                                Application.DoEvents()
                                            ElseIf docSummary.status = "Invalid" Then
                                                SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Validated - Failed"
                                                SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID = docSummary.status
                                                lblProgress.Text = $"Validated - Failed"
                                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                                Application.DoEvents()
                                            ElseIf docSummary.status = "Submitted" Then
                                                ' Once the status Submitted is copied below, the
                                                ' next pass polls again.
                                                SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Accepted"
                                                lblProgress.Text = $"Accepted"
                                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                                Application.DoEvents()
                                            ElseIf docSummary.status = "Cancelled" Then
                                                ' Cancelled keeps polling going, since the exit test
                                                ' accepts only Valid or Invalid, so a cancelled
                                                ' record uses all three attempts and their pauses.
                                                SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Cancellation - Success"
                                                lblProgress.Text = $"Cancellation - Success"
                                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                                Application.DoEvents()
                                            End If

                                            ' The details lookup after the loop reads this field,
                                            ' so it ends up holding the last summary's UUID.
                                            SmartEInvoiceTransaction.EInvoiceValidationUUID = docSummary.uuid

                                            Dim validationDateTimeValidated = Now
                                            ' Current-culture parsing; a value ending in Z becomes
                                            ' local time, and an unparsable value leaves the local
                                            ' clock time of this poll.
                                            If IsDate(docSummary.dateTimeValidated) Then
                                                validationDateTimeValidated = Convert.ToDateTime(docSummary.dateTimeValidated)
                                            End If
                                            ' Both values are written for every summary; a record
                                            ' that is still Submitted gets the poll's own clock
                                            ' time until a parsable validation time arrives.
                                            SmartEInvoiceTransaction.EInvoiceValidationDateTime = validationDateTimeValidated
                                            SmartEInvoiceTransaction.EInvoiceValidationDate = validationDateTimeValidated.Date
                                            ' Built from the portal base URL, the summary UUID and
                                            ' longId on every poll, so an empty longId still gives
                                            ' a link that ends in /share/.
                                            SmartEInvoiceTransaction.EInvoiceValidationLink = $"{myEInvoiceApiManager.InvoicingPortalUrl}/{docSummary.uuid}/share/{docSummary.longId}"

                                            ' The received time goes to the submission-level field
                                            ' here and to the document-level field below, each
                                            ' only when the text parses.
                                            If IsDate(docSummary.dateTimeReceived) Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDateTimeReceived = Convert.ToDateTime(docSummary.dateTimeReceived)
                                            End If

                                            ' These are copied without Nothing checks, so a field
                                            ' missing from a later reply clears the value stored
                                            ' earlier.
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentUUID = docSummary.uuid
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = docSummary.submissionUid
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentLongID = docSummary.longId
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentInternalID = docSummary.internalId
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTypeName = docSummary.typeName
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTypeVersionName = docSummary.typeVersionName
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentIssuerTIN = docSummary.issuerTin
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentIssuerName = docSummary.issuerName
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentReceiverID = docSummary.receiverId
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentReceiverName = docSummary.receiverName

                                            ' Times that are missing or unparsable leave the
                                            ' previous values in place.
                                            If IsDate(docSummary.dateTimeIssued) Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Convert.ToDateTime(docSummary.dateTimeIssued)
                                            End If
                                            If IsDate(docSummary.dateTimeReceived) Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Convert.ToDateTime(docSummary.dateTimeReceived)
                                            End If
                                            If IsDate(docSummary.dateTimeValidated) Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Convert.ToDateTime(docSummary.dateTimeValidated)
                                            End If

                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTotalSales = docSummary.totalSales
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTotalDiscount = docSummary.totalDiscount
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentNetAmount = docSummary.netAmount
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTotal = docSummary.total
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentStatus = docSummary.status
                                            If IsDate(docSummary.cancelDateTime) Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputCancelDateTime = Convert.ToDateTime(docSummary.cancelDateTime)
                                            End If
                                            If IsDate(docSummary.rejectRequestDateTime) Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputRejectRequestDateTime = Convert.ToDateTime(docSummary.rejectRequestDateTime)
                                            End If
                                            ' A Nothing reason keeps the reason stored by an
                                            ' earlier poll.
                                            If docSummary.documentStatusReason IsNot Nothing Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentStatusReason = docSummary.documentStatusReason
                                            End If
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = docSummary.createdByUserId

                                            ' The exit test below reads only this field.
                                            SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = docSummary.status

                                            ' The immediate lookup sends the summary UUID and
                                            ' rewrites the log; the lookup after the loop asks
                                            ' again using EInvoiceValidationUUID.
                                            If docSummary.status = "Invalid" Then
                                                ' Get Document Details
                                                Try
                                                    Dim DocumentDetailsRes = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetDocumentDetails(docSummary.uuid)).GetAwaiter().GetResult()

                                                    If DocumentDetailsRes.IsSuccessStatusCode Then

                                                        ' Clearing drops the earlier messages for this
                                                        ' record; the submit stage has already stored them.
                                                        logMessage.Clear()
                                                        logMessage.AppendLine($"Invalid reasons:")

                                                        ' If the reply carries no validation results,
                                                        ' reading them throws and the log ends as the header
                                                        ' plus the caught error line.
                                                        Dim validationSteps = DocumentDetailsRes.Data.validationResults.validationSteps

                                                        For Each validationStep In validationSteps
                                                            logMessage.AppendLine($"Validation Name: {validationStep.name}")
                                                            logMessage.AppendLine($"Validation Status: {validationStep.status}")
                                                            If validationStep.error IsNot Nothing Then
                                                                Dim innerErrors = validationStep.error.innerError

                                                                For Each innerError In innerErrors
                                                                    If innerError IsNot Nothing Then
                                                                        logMessage.AppendLine($"Validation Error Code: {innerError.errorCode}")
                                                                        logMessage.AppendLine($"Validation Error Message: {innerError.error}")
                                                                    End If
                                                                Next
                                                            End If
                                                        Next
                                                    End If
                                                Catch ex As Exception
                                                    ' Appended to whatever the buffer holds: just the
                                                    ' header if Clear already ran, or the full log if
                                                    ' the call itself threw.
                                                    logMessage.AppendLine($"Get Document Details error: {ex.Message}")
                                                End Try
                                            End If
                                        Next

                                        ' An empty list leaves the status as it was, so the record
                                        ' stays pollable on the next attempt.
                                        If SubmissionRes.Data.documentSummary.Count = 0 Then
                                            logMessage.AppendLine("Get Submission get success response, but with empty document summary returned.")
                                            ' Still runs the Finally update; the 3000 ms pause is
                                            ' taken here before the next attempt.
                                            System.Threading.Tasks.Task.Delay(3000).Wait()
                                            Continue For
                                        Else
                                            logMessage.AppendLine("Get Submission get success response.")
                                            ' Records the statuses after all summaries were
                                            ' applied, the same values the exit test reads next.
                                            logMessage.AppendLine($"Get Submission get success response: Document Status: {SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID}; Document Overall Status: {SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID}")
                                        End If
                                    Else
                                        ' A failed reply leaves the status and flow untouched, so
                                        ' the next pass retries while attempts remain.
                                        logMessage.AppendLine("Get Submission get failed response.")
                                        If SubmissionRes.ErrorResponse IsNot Nothing AndAlso SubmissionRes.ErrorResponse.error IsNot Nothing Then
                                            logMessage.AppendLine($"Failed response with error code: {SubmissionRes.ErrorResponse.error.code}; error message: {SubmissionRes.ErrorResponse.error.message}")

                                            ' The code and message are stored only for a parsed
                                            ' error object; without one, only the log lines above
                                            ' record the failure.
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorCode = SubmissionRes.ErrorResponse.error.code
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorMessage = SubmissionRes.ErrorResponse.error.message
                                            If SubmissionRes.ErrorResponse.error.details IsNot Nothing Then
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                                                SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorDetails = JsonConvert.SerializeObject(SubmissionRes.ErrorResponse.error.details, Formatting.Indented)

                                                For Each errorDetail In SubmissionRes.ErrorResponse.error.details
                                                    logMessage.AppendLine($"Detail Error Code: {errorDetail.code} with Message: {errorDetail.message}")
                                                Next
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' The state is unchanged after a thrown poll, so the next pass
                                    ' tries again if attempts remain.
                                    logMessage.AppendLine($"Get Submission error: {ex.Message}")
                                Finally
                                    ' Stores the log of all attempts so far, up to three times per
                                    ' record.
                                    SmartEInvoiceTransaction.EInvoiceProcessLog = logMessage.ToString().Trim()
                                    SmartEInvoiceLib.DoAcEInvoiceConsolidateM_GetSubmission_Update(
                                            SmartEInvoiceTransaction.AcEInvoiceTransactionMID,
                                            SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID,
                                            SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID,
                                            SmartEInvoiceTransaction.AcEInvoiceDocumentOverallStatusID,
                                            SmartEInvoiceTransaction.EInvoiceSubmissionUUID,
                                            SmartEInvoiceTransaction.EInvoiceValidationUUID,
                                            SmartEInvoiceTransaction.EInvoiceValidationDateTime,
                                            SmartEInvoiceTransaction.EInvoiceValidationDate,
                                            SmartEInvoiceTransaction.EInvoiceValidationLink,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionRequestDate,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionRequestBy,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionRequestBody,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseDate,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseBy,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseBody,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseIsError,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorHttpStatusCode,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorCode,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorMessage,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorTarget,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionResponseErrorDetails,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputSubmissionUUID,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentCount,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDateTimeReceived,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputOverallStatus,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentUUID,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentSubmissionUUID,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentLongID,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentInternalID,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTypeName,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTypeVersionName,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentIssuerTIN,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentIssuerName,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentReceiverID,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentReceiverName,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeIssued,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeReceived,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeValidated,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTotalSales,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTotalDiscount,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentNetAmount,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentTotal,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentStatus,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputCancelDateTime,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputRejectRequestDateTime,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentStatusReason,
                                            SmartEInvoiceTransaction.EInvoiceGetSubmissionOutputDocumentCreatedByUserID,
                                            SmartEInvoiceTransaction.EInvoiceProcessLog,
                                            SmartEInvoiceTransaction.EInvoiceProcessBy,
                                            SmartEInvoiceTransaction.EInvoiceProcessName,
                                            SmartEInvoiceTransaction.EInvoiceProcessStartDate,
                                            SmartEInvoiceTransaction.EInvoiceProcessEndDate,
                                            myDBConnection)
                                End Try
                            End If

                            ' Valid or Invalid ends polling, while any other status, including
                            ' empty, Submitted or Cancelled, waits 3000 ms and goes round again;
                            ' Task.Delay(3000).Wait() blocks the UI thread, so the label does not
                            ' repaint during the pause.
                            If SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Valid" Or
                                           SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Invalid" Then
                                ' For example, a record whose first poll returns Valid makes one
                                ' request and leaves here with no pause at all.
                                Exit For
                            Else
                                ' Also runs when no request was sent, so a record that never
                                ' reaches Valid or Invalid waits 3 × 3000 = 9000 ms.
                                System.Threading.Tasks.Task.Delay(3000).Wait()
                            End If
                        Next


                        ' Reached after polling ends in Invalid; a rejected or failed submit has
                        ' no validated document, so its flow keeps this lookup from running.
                        If SmartEInvoiceTransaction.AcEInvoiceDocumentStatusID = "Invalid" AndAlso SmartEInvoiceTransaction.AcEInvoiceDocumentFlowID = "Validated - Failed" Then

                            ' Get Document Details
                            Try
                                lblProgress.Text = $"Getting Invalid Document reason..."
                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                Application.DoEvents()

                                ' Sends the validation UUID that the last summary set during
                                ' polling.
                                Dim DocumentDetailsRes = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetDocumentDetails(SmartEInvoiceTransaction.EInvoiceValidationUUID)).GetAwaiter().GetResult()

                                If DocumentDetailsRes.IsSuccessStatusCode Then

                                    ' On success the stored process log becomes the reasons alone;
                                    ' on failure the full accumulated log is stored.
                                    logMessage.Clear()
                                    logMessage.AppendLine($"Invalid reasons:")

                                    Dim validationSteps = DocumentDetailsRes.Data.validationResults.validationSteps

                                    For Each validationStep In validationSteps
                                        logMessage.AppendLine($"Validation Name: {validationStep.name}")
                                        logMessage.AppendLine($"Validation Status: {validationStep.status}")
                                        If validationStep.error IsNot Nothing Then
                                            Dim innerErrors = validationStep.error.innerError

                                            For Each innerError In innerErrors
                                                If innerError IsNot Nothing Then
                                                    logMessage.AppendLine($"Validation Error Code: {innerError.errorCode}")
                                                    logMessage.AppendLine($"Validation Error Message: {innerError.error}")
                                                End If
                                            Next
                                        End If
                                    Next

                                End If
                            Catch ex As Exception
                                ' Appends to the log left by polling, so on failure the stored
                                ' text includes the earlier poll messages.
                                logMessage.AppendLine($"Get Document Details error: {ex.Message}")
                            Finally

                                ' Not trimmed, unlike the submit and poll updates, so a trailing
                                ' line break is stored.
                                SmartEInvoiceTransaction.EInvoiceProcessLog = logMessage.ToString()
                                ' Only the log and the process fields are written, so the flow,
                                ' status and validation data stay as the last poll update stored
                                ' them.
                                SmartEInvoiceLib.DoAcEInvoiceConsolidateM_GetDocumentDetails_Update(
                            SmartEInvoiceTransaction.AcEInvoiceTransactionMID,
                            SmartEInvoiceTransaction.EInvoiceProcessLog,
                            SmartEInvoiceTransaction.EInvoiceProcessBy,
                            SmartEInvoiceTransaction.EInvoiceProcessName,
                            SmartEInvoiceTransaction.EInvoiceProcessStartDate,
                            SmartEInvoiceTransaction.EInvoiceProcessEndDate,
                            myDBConnection)

                            End Try

                        End If
                    End If
                Next

                ' Shown once the loop finishes, even when some records were skipped or failed
                ' signing.
                lblProgress.Text = $"Submit Document process completed."
                DoAddLog_InvokeIfRequired(lblProgress.Text)
                Application.DoEvents()
            Else
                ' The configuration message is chosen whenever IsReadyToUse is False, whatever the
                ' login result was.
                Throw New Exception(If(myEInvoiceApiManager.IsReadyToUse, "Login to LHDN portal was refused.", "Your e-Invoice configuration not ready for the process."))
            End If

        Catch ex As Exception
            ' Any exception escaping the per-record code lands here and marks the sync as Failed,
            ' with the login-failure text.
            myLogIsSuccess = False

            ' The store identifier comes from this pass's manager, which was built before the Try,
            ' so it is available even when login itself threw.
            lblProgress.Text = $"Failed to login to LHDN portal. Please ensure credential is correct or try again later.{vbCrLf}Store ID: {myEInvoiceApiManager.AcEInvoiceStoreID}{vbCrLf}{vbCrLf}Message: {ex.Message}"
            DoAddLog_InvokeIfRequired(lblProgress.Text)

            ' SyncErrorLog receives only the exception message; the store identifier and the login
            ' wording stay in the progress log.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()

            ' The duration is measured from the pass start, so it includes the expiry update,
            ' login and every record processed before the failure.
            myLogTimeEnd_Calc = Now
            Dim myTaskSpan As TimeSpan = myLogTimeEnd_Calc - myLogTimeStart_Calc
            AddToTaskLog(myLogTimeStartText, CountTotalNumberOfRecordCreated, myLogIsSuccess, myLogApiName, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, myLogTimeStart_Calc, myLogTimeEnd_Calc, Convert.ToInt64(myTaskSpan.TotalMilliseconds))
        End Try

    End Sub

End Class

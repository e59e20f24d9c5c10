' Signs pending e-invoices, submits them to the MyInvois API, polls each submission's status and
' stores every step in the transaction tables and the task log. DoSyncData runs the base sync and
' then two passes in a fixed order: ordinary invoice transactions first, then consolidated
' invoices. Each pass builds its own API manager, writes the configured soft certificate file next
' to the executable and logs in, blocking until done. Then, for each row, it signs and submits the
' document when its status allows, polls up to three times and fetches invalid reasons. Progress
' text, SyncErrorLog and SyncStatus, all held by the base class, are shared by both passes.
Imports System.IO
Imports SmartEInvoiceRestClient.SmartEInvoiceRestClient

''' <summary>
''' Binds the base task machinery to the get-submission task. All the real work sits in the
''' DoSyncData override and the two passes it calls.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_DOCUMENTS_GET_SUBMISSION
    Inherits SmartEInvoiceTaskBase

    Private myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Passes the trigger method straight to the base implementation and adds no work of its own.
    ''' </summary>
    Public Overloads Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()

        ' Tags this instance with the get-submission value of the base class's task enum. It is
        ' set after MyBase.New has run, so any base logic that reads AcEInvoiceTaskMID later sees
        ' this value.
        AcEInvoiceTaskMID = SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_DOCUMENTS_GET_SUBMISSION


    End Sub
    ''' <summary>
    ''' Each run waits for its service calls, so the consolidated run starts after the documents run
    ''' ends, and DoSyncData returns after both have finished. Both write to lblProgress and the sync
    ''' log.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base sync step runs before either pass, so whatever it prepares is in place before
        ' any login or database read here.
        MyBase.DoSyncData()

        ' The ordinary pass catches exceptions inside its own Try, so a refused login here still
        ' lets the consolidated pass below create a new manager and try to log in again.
        DoGetSubmissionEInvoice()
        ' The consolidated pass repeats the login and certificate extraction on its own, because
        ' it builds a separate API manager and does not reuse the one from the ordinary pass.
        DoGetSubmissionEInvoiceConsolidateInvoice()

    End Sub

    ''' <summary>
    ''' Writes the soft certificate bytes held by the manager to a file in the application base
    ''' directory, named by the manager's configured file name. The login option decides which
    ''' certificate is used. Both passes call this before login and signing, so a file with the name
    ''' later passed to GenerateDocumentWithDigitalSignature is recreated from the stored bytes on
    ''' every run.
    ''' </summary>
    Private Function DoExtractSoftCertFile(myEInvoiceApiManager As SmartEInvoiceRestApiClientManager) As Boolean
        Dim retBoolean As Boolean

        ' TPS uses the taxpayer certificate, and the ElseIf below uses the intermediary one for
        ' IS. Any other login option writes no file at all.
        If myEInvoiceApiManager.ClientLoginOptionEnum = SmartEInvoiceRestApiClientManager.ClientLoginOptions.TPS Then
            ' An empty configured name leaves the disk untouched, so no file is deleted or written
            ' for this option.
            If myEInvoiceApiManager.TaxpayerSoftCertFileName <> String.Empty Then
                ' Path.Combine joins the base directory and the configured name, so a plain name
                ' such as cert.p12 lands beside the executable. If the name is already a rooted
                ' path, Path.Combine returns that path unchanged.
                Dim filePath As String = Path.Combine(AppContext.BaseDirectory, myEInvoiceApiManager.TaxpayerSoftCertFileName)

                ' The old file is deleted before writing. If the attachment turns out to be
                ' Nothing, no certificate from an earlier run is left behind under this name.
                If System.IO.File.Exists(filePath) Then

                    Try
                        ' File.Delete can fail if another process holds the file. In that case the
                        ' exception is caught and the method goes on.
                        System.IO.File.Delete(filePath)
                    Catch ex As Exception
                        ' After a failed delete the file still exists, so the existence check
                        ' below is False and no new bytes are written. The old file stays in
                        ' place.
                        DoAddLog_InvokeIfRequired($"Failed to delete existing Taxpayer Soft Cert file.{vbCrLf}{vbCrLf}Error: {ex.Message}")
                    End Try
                End If

                ' This checks the disk again instead of trusting the delete above. The write
                ' happens only when the name is free.
                If Not System.IO.File.Exists(filePath) Then
                    Try
                        ' Write the byte array to the file
                        If myEInvoiceApiManager.TaxpayerSoftCertFileAttachment IsNot Nothing Then
                            ' WriteAllBytes creates the file and writes the whole array in one
                            ' call. A Nothing attachment is skipped by the guard above, which
                            ' leaves no file after a successful delete.
                            File.WriteAllBytes(filePath, myEInvoiceApiManager.TaxpayerSoftCertFileAttachment)
                        End If

                    Catch ex As Exception
                        DoAddLog_InvokeIfRequired($"Failed to write Taxpayer Soft Cert file.{vbCrLf}{vbCrLf}Error: {ex.Message}")
                    End Try
                End If
            End If
        ElseIf myEInvoiceApiManager.ClientLoginOptionEnum = SmartEInvoiceRestApiClientManager.ClientLoginOptions.IS Then
            ' As with the taxpayer option, an empty intermediary name means no file work is done.
            If myEInvoiceApiManager.IntermediarySoftCertFileName <> String.Empty Then
                ' The file goes to the same base directory as the taxpayer certificate, so both
                ' options share one location and differ only by file name.
                Dim filePath As String = Path.Combine(AppContext.BaseDirectory, myEInvoiceApiManager.IntermediarySoftCertFileName)

                ' The stale file is removed first for the same reason as in the taxpayer branch: a
                ' Nothing attachment then leaves no file behind.
                If System.IO.File.Exists(filePath) Then

                    Try
                        System.IO.File.Delete(filePath)
                    Catch ex As Exception
                        ' A failed delete is added to the log and the run continues.
                        DoAddLog_InvokeIfRequired($"Failed to delete existing Intermediary Soft Cert file.{vbCrLf}{vbCrLf}Error: {ex.Message}")
                    End Try
                End If

                ' The write is attempted only if the delete above left the name free.
                If Not System.IO.File.Exists(filePath) Then
                    Try
                        ' Write the byte array to the file
                        If myEInvoiceApiManager.IntermediarySoftCertFileAttachment IsNot Nothing Then
                            ' Overwrites nothing, because the existence check just above confirmed
                            ' the file is gone.
                            File.WriteAllBytes(filePath, myEInvoiceApiManager.IntermediarySoftCertFileAttachment)
                        End If

                    Catch ex As Exception

                    End Try
                End If
            End If
        End If

        Return retBoolean
    End Function

    ''' <summary>
    ''' Signs and submits eligible invoices, polls their status up to three times, fetches invalid
    ''' reasons, and saves each step. A signing failure skips only its row, and any other exception
    ''' that reaches the outer Catch ends the whole run.
    ''' </summary>
    Private Sub DoGetSubmissionEInvoice()
        ' The pass starts by showing and logging its name. DoEvents then lets the form repaint,
        ' since the rest of the method blocks on network calls and pauses.
        lblProgress.Text = $"Processing Get Submission E-Invoice..."
        DoAddLog_InvokeIfRequired(lblProgress.Text)
        System.Windows.Forms.Application.DoEvents()

        Dim dbSqlConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' The start time of the pass is taken once. Its text form, with milliseconds, is passed as
        ' the first argument of every AddToTaskLog call in this pass, so all entries from one run
        ' share this key.
        Dim logTransStartDate As DateTime = Now
        Dim logTransStartDateText As String = logTransStartDate.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Counts loaded rows, starting at zero. It goes up for every row, including rows that are
        ' not submitted and write no task log entry, so logged indexes can skip numbers, for
        ' example 1, 3, 4. The outer Catch logs the last index reached.
        Dim logTransIdx As Integer = 0
        Dim logTransStatus As Boolean = False
        Dim logTransDescr As String = String.Empty
        Dim logTransProcName As String = String.Empty
        Dim logTransProcDescr As String = String.Empty
        Dim logTransValue As String = String.Empty
        Dim logTransValueDescr As String = String.Empty
        Dim logTransInfo As String = String.Empty
        Dim logTransInfoDescr As String = String.Empty
        Dim logTransErrorCode As Integer = 0
        Dim logTransErrorDescr As String = String.Empty
        Dim logTransErrorDetailDescr As String = String.Empty
        ' Used only by the outer Catch, which measures the failure entry from the start of the
        ' whole pass rather than from a single row.
        Dim logTransStart As DateTime = Now
        Dim logTransEnd As DateTime = Now
        ' Recorded as the requester and processor of every submit, poll and details update made in
        ' this pass.
        Dim logActionBy As String = "Process Manager"
        Dim AcEInvoiceTransactionMTableName As String
        Dim AcEInvoiceTransactionDTableName As String

        Dim DocumentType As String = ""
        Dim DocumentNumber As String = ""

        Dim logSQL As String


        Dim myEInvoiceApiManager As SmartEInvoiceRestApiClientManager
        ' A new manager is created for every pass with the company and database connection. It
        ' supplies the login option, certificate names, passwords and bytes, the portal URL and
        ' the API client used by all calls below.
        myEInvoiceApiManager = New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            ' The progress text is set before the certificate extraction and the login, so a
            ' failure in either is shown after this text.
            lblProgress.Text = $"Login to LHDN Portal..."
            DoAddLog_InvokeIfRequired(lblProgress.Text)
            System.Windows.Forms.Application.DoEvents()

            ' Must run before DoLogin, and before signing, so the certificate file exists under
            ' the configured name.
            DoExtractSoftCertFile(myEInvoiceApiManager)

            ' Task.Run moves the async login to the thread pool, and GetAwaiter().GetResult()
            ' blocks until it completes. Any continuation therefore needs no return to the form's
            ' thread, which a direct wait could deadlock on. GetResult also rethrows the original
            ' exception rather than an AggregateException.
            Task.Run(Function() myEInvoiceApiManager.DoLogin()).GetAwaiter().GetResult()

            ' If the manager is not ready or login failed, the Else below throws, so the Catch
            ' writes the task log and the failure status.
            If myEInvoiceApiManager.IsReadyToUse AndAlso myEInvoiceApiManager.IsLoginSuccess Then


                ' Loads the company's candidate rows. Each row supplies only DocumentType and
                ' DocumentNumber, and the full records are fetched per row below. A row's stored
                ' status, not this query, decides whether the row is submitted, polled, both or
                ' neither.
                Dim dt As DataTable = SmartEInvoiceLib.GetEInvoiceTransaction_ForInProgressAccepted(AcCompanyID, myDBConnection)

                ' The total is fixed when the loop starts and feeds the progress counter. For
                ' example, the third of ten rows shows [3/10].
                Dim int_RecordMax As Integer = dt.Rows.Count
                Dim int_Processed As Integer = 0

                ' Each row runs through three stages in turn: submit if eligible, poll up to three
                ' times, then fetch invalid reasons. They share myTransaction, so each stage sees
                ' the status the one before it left.
                For Each row As DataRow In dt.Rows
                    ' DBNull.ToString returns an empty string, so a null column yields an empty
                    ' type or number instead of an exception.
                    DocumentType = row("DocumentType").ToString
                    DocumentNumber = row("DocumentNumber").ToString

                    logTransIdx += 1
                    int_Processed += 1

                    ' The counter is shown for every row, including rows that are then only polled
                    ' or skipped, so the text says Submitting even when no submit follows.
                    lblProgress.Text = $"Submitting DocType: {DocumentType} DocNo: {DocumentNumber} ... [{int_Processed.ToString}/{int_RecordMax.ToString}]"
                    DoAddLog_InvokeIfRequired(lblProgress.Text)
                    System.Windows.Forms.Application.DoEvents()

                    ' Loads the header, detail lines and match-document records for this document
                    ' by type and number. These loads sit outside any inner Try, so an error here
                    ' reaches the outer Catch and ends the pass.
                    Dim dtAcEInvoiceTransactionM As DataTable = SmartEInvoiceLib.GetAcEInvoiceTransactionMByDocumentNumber(DocumentType, DocumentNumber, myDBConnection)
                    Dim dtAcEInvoiceTransactionD As DataTable = SmartEInvoiceLib.GetAcEInvoiceTransactionDByDocumentNumber(DocumentType, DocumentNumber, myDBConnection)
                    Dim dtAcEInvoiceTransactionMatchDocumentAs As DataTable = SmartEInvoiceLib.GetAcEInvoiceTransactionMatchDocumentAsByDocumentNumber(DocumentType, DocumentNumber, myDBConnection)

                    AcEInvoiceTransactionMTableName = "AcEInvoiceTransactionM"
                    AcEInvoiceTransactionDTableName = "AcEInvoiceTransactionD"
                    Dim AcEInvoiceTransactionMatchDocumentAsTableName As String = "AcEInvoiceTransactionMatchDocumentAs"

                    ' The tables are given fixed names before they go to InitializeTransaction.
                    ' The consolidated pass gives its consolidate tables the same M and D names.
                    dtAcEInvoiceTransactionM.TableName = AcEInvoiceTransactionMTableName
                    dtAcEInvoiceTransactionD.TableName = AcEInvoiceTransactionDTableName
                    dtAcEInvoiceTransactionMatchDocumentAs.TableName = AcEInvoiceTransactionMatchDocumentAsTableName

                    ' One builder per row collects the messages of the submit, every poll attempt
                    ' and the reasons fetch. Each Finally copies its current text into
                    ' EInvoiceProcessLog, so later saves include earlier messages unless the
                    ' builder has been cleared.
                    Dim logTransMessage As New System.Text.StringBuilder
                    Dim myTransaction As MyInvoisTransactionM
                    ' The transaction built here holds every field written back by the update
                    ' calls, so fields that no stage sets keep the values loaded from the three
                    ' tables.
                    myTransaction = MyInvoisUtil.InitializeTransaction(dtAcEInvoiceTransactionM, dtAcEInvoiceTransactionD, dtAcEInvoiceTransactionMatchDocumentAs)

                    ' The process start is stamped per row, so each row's saved start date is when
                    ' its own processing began, not when the pass began.
                    myTransaction.EInvoiceProcessStartDate = Now
                    myTransaction.EInvoiceProcessLog = String.Empty
                    myTransaction.EInvoiceProcessName = "DynaMod" 'Please do not change - End point reference value.
                    myTransaction.EInvoiceProcessBy = logActionBy

                    ' Submits only a document with no status yet, or one whose last outcome was
                    ' Invalid or Cancelled. VB's = treats Nothing as an empty string, so these Or
                    ' comparisons cannot throw. A row loaded with status Submitted skips this
                    ' block and goes straight to polling with its stored submission UUID.
                    If String.IsNullOrEmpty(myTransaction.AcEInvoiceDocumentStatusID) Or
                            myTransaction.AcEInvoiceDocumentStatusID = "Invalid" Or
                            myTransaction.AcEInvoiceDocumentStatusID = "Cancelled" Then

                        ' The document number from the loaded header becomes the codeNumber of the
                        ' submitted document. It is taken before signing so it is available to
                        ' build the request.
                        Dim DocumentNumber_Internal As String = myTransaction.EInvoiceDocumentNumber
                        Dim TransactionDocumentString As String = String.Empty

                        Try

                            ' The defaults are replaced in both branches below, so they only
                            ' matter if the If itself throws.
                            Dim IsUseTaxpayerSoftcert As Boolean = False
                            Dim SoftCertFileName As String = String.Empty
                            Dim SoftCertFilePassword As String = String.Empty

                            ' TPS signs with the taxpayer certificate and flags it with True.
                            ' Every other option, IS included, takes the Else and signs with the
                            ' intermediary certificate.
                            If myEInvoiceApiManager.ClientLoginOptionEnum = SmartEInvoiceRestApiClientManager.ClientLoginOptions.TPS Then
                                IsUseTaxpayerSoftcert = True
                                SoftCertFileName = myEInvoiceApiManager.TaxpayerSoftCertFileName
                                SoftCertFilePassword = myEInvoiceApiManager.TaxpayerSoftCertFilePassword
                            Else
                                ' DoExtractSoftCertFile writes the intermediary file only for IS.
                                ' Any other non-TPS option reaches here with a name whose file
                                ' this run did not create.
                                IsUseTaxpayerSoftcert = False
                                SoftCertFileName = myEInvoiceApiManager.IntermediarySoftCertFileName
                                SoftCertFilePassword = myEInvoiceApiManager.IntermediarySoftCertFilePassword
                            End If

                            ' Produces the signed document text. Both the Base64 body and the
                            ' SHA256 hash below are computed from this one string, so the hash
                            ' describes exactly the text the portal decodes.
                            TransactionDocumentString = MyInvoisUtil.GenerateDocumentWithDigitalSignature(myTransaction, IsUseTaxpayerSoftcert, SoftCertFileName, SoftCertFilePassword)

                        Catch ex As Exception
                            ' A signing error is reported and only this row is skipped. The
                            ' remaining rows in this run are still processed.
                            lblProgress.Text = $"Failed to generate document.{vbCrLf}{vbCrLf}Error: {ex.Message}"
                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            ' One row that fails to sign marks the whole sync Failed, and nothing
                            ' in this class sets it back, even if every later row succeeds.
                            SyncStatus = SyncStatusEnum.Failed
                            ' Continue For also skips this row's polling, the reasons fetch, its
                            ' database update and its task log entry, so the stored record keeps
                            ' its previous status.
                            Continue For
                        End Try

                        ' Step 1: Convert document string to Base64
                        Dim base64Document As String = MyInvoisUtil.ConvertToBase64(TransactionDocumentString)

                        ' Step 2: Compute SHA256 hash
                        Dim sha256Hash As String = MyInvoisUtil.ComputeSHA256Hash(TransactionDocumentString)

                        ' Invoice format: XML, JSON or PDF
                        Dim myDocument As New MyInvoisDocument With {.format = "XML",
                            .documentHash = sha256Hash,
                            .codeNumber = DocumentNumber_Internal,
                            .document = base64Document}

                        ' The row clock starts after signing, so the logged duration covers the
                        ' submit call and the database update but not the signing.
                        Dim logTransRowStart As DateTime = Now
                        logTransInfo = String.Empty
                        logTransInfoDescr = String.Empty
                        logTransValue = String.Empty
                        logTransErrorCode = 0
                        logTransValueDescr = String.Empty
                        logTransErrorDetailDescr = String.Empty

                        ' Each request carries exactly one document, so one row is one submission.
                        Dim mySubmitDocumentRequest As New MyInvoisSubmitDocumentRequest With {.documents = New List(Of MyInvoisDocument) From {myDocument}}

                        Try
                            lblProgress.Text = $"Submitting document To MyInvois Portal..."
                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                            System.Windows.Forms.Application.DoEvents()

                            ' Flow and statuses are set before the call. If SubmitDocument throws,
                            ' the Finally still saves flow Submitted with empty statuses, and the
                            ' polling check then finds neither Submitted nor InProgress and skips
                            ' the row.
                            myTransaction.AcEInvoiceDocumentFlowID = "Submitted"

                            ' Clearing the old Invalid or Cancelled status here means a stale
                            ' final status cannot end polling early if the new submission is
                            ' accepted.
                            myTransaction.AcEInvoiceDocumentStatusID = String.Empty
                            myTransaction.AcEInvoiceDocumentOverallStatusID = String.Empty
                            myTransaction.EInvoiceSubmissionRequestDate = Now
                            myTransaction.EInvoiceSubmissionRequestBy = logActionBy
                            myTransaction.EInvoiceSubmissionResponseBy = "MyInvois API"

                            ' Blocks until the submit completes, using the same Task.Run and
                            ' GetResult pattern as the login. The lambda captures the request
                            ' built above.
                            Dim myResponse = Task.Run(Function() myEInvoiceApiManager.myAPIClient.SubmitDocument(mySubmitDocumentRequest)).GetAwaiter().GetResult()

                            ' The end date is stamped on every returned response, success or not,
                            ' and is overwritten again by each later poll.
                            myTransaction.EInvoiceProcessEndDate = Now
                            myTransaction.EInvoiceSubmissionResponseDate = Now

                            ' The bodies are copied only when present, so a response without them
                            ' leaves the values loaded from the database in place.
                            If myResponse.RequestBody IsNot Nothing Then
                                myTransaction.EInvoiceSubmissionRequestBody = myResponse.RequestBody
                            End If

                            If myResponse.Body IsNot Nothing Then
                                myTransaction.EInvoiceSubmissionResponseBody = myResponse.Body
                            End If

                            ' These fields describe the HTTP exchange of this submit only. They
                            ' are cleared before each submit, so a submit that throws logs them
                            ' empty.
                            logTransInfo = myResponse.RequestUrl
                            logTransInfoDescr = myResponse.RequestHeaders
                            logTransValue = myTransaction.EInvoiceSubmissionRequestBody
                            ' The status code is stored in the error-code field for successful
                            ' calls too, so a task log entry with a success status still carries
                            ' its HTTP code.
                            logTransErrorCode = myResponse.StatusCode

                            If myResponse.Headers IsNot Nothing Then
                                logTransValueDescr = myResponse.Headers
                            End If

                            ' The response body lands in the error-detail column whether or not
                            ' the call failed, giving every row's entry the full portal reply.
                            logTransErrorDetailDescr = myTransaction.EInvoiceSubmissionResponseBody

                            ' IsSuccessStatusCode covers only the HTTP layer. A successful reply
                            ' can still list the document as rejected, which the two loops below
                            ' tell apart.
                            If myResponse.IsSuccessStatusCode = True Then
                                ' Reset before the lists are read. If both lists come back empty,
                                ' the row is saved as Submitted with empty statuses and polling
                                ' then skips it.
                                myTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                myTransaction.AcEInvoiceDocumentStatusID = String.Empty
                                myTransaction.AcEInvoiceDocumentOverallStatusID = String.Empty

                                ' Polling sends this UID to GetSubmission, so a row whose submit
                                ' did not succeed has no new UID to poll with.
                                myTransaction.EInvoiceSubmissionUUID = myResponse.Data.submissionUID
                                ' Set to N up front. The rejected loop below overwrites it with Y
                                ' for any rejected entry.
                                myTransaction.EInvoiceSubmissionDocumentIsRejected = "N"
                                logTransMessage.AppendLine("Document submitted Get success response.")

                                ' Every accepted entry overwrites the same fields, so with more
                                ' than one the last entry's uuid and code number are kept.
                                For Each acceptedDocument In myResponse.Data.acceptedDocuments

                                    myTransaction.EInvoiceValidationUUID = acceptedDocument.uuid  'This will be use for get document status later
                                    myTransaction.EInvoiceSubmissionDocumentUUID = acceptedDocument.uuid
                                    myTransaction.EInvoiceSubmissionDocumentInvoiceCodeNumber = acceptedDocument.invoiceCodeNumber
                                    ' These values satisfy the polling condition, so an accepted
                                    ' row goes straight into the status loop below.
                                    myTransaction.AcEInvoiceDocumentFlowID = "Accepted"
                                    myTransaction.AcEInvoiceDocumentStatusID = "Submitted"
                                    myTransaction.AcEInvoiceDocumentOverallStatusID = "InProgress"
                                    logTransMessage.AppendLine("Document accepted.")

                                    lblProgress.Text = $"Document accepted..."
                                    DoAddLog_InvokeIfRequired(lblProgress.Text)
                                    System.Windows.Forms.Application.DoEvents()
                                Next

                                ' The rejected loop runs after the accepted loop, so if both lists
                                ' held entries, the Invalid/Rejected values set here would win.
                                ' Status Invalid stops polling, and the flow "Rejected" keeps the
                                ' details fetch after the loop from running.
                                For Each rejectedDocument In myResponse.Data.rejectedDocuments
                                    ' Only the code and message are kept. The rejected target and
                                    ' details fields sent by the update below keep their loaded
                                    ' values.
                                    myTransaction.EInvoiceSubmissionDocumentIsRejected = "Y"
                                    myTransaction.EInvoiceSubmissionDocumentRejectedErrorCode = rejectedDocument.error.code
                                    myTransaction.EInvoiceSubmissionDocumentRejectedErrorMessage = rejectedDocument.error.message
                                    myTransaction.AcEInvoiceDocumentFlowID = "Rejected"
                                    myTransaction.AcEInvoiceDocumentStatusID = "Invalid"
                                    myTransaction.AcEInvoiceDocumentOverallStatusID = "Invalid"
                                    logTransMessage.AppendLine("Document rejected.")
                                    logTransMessage.AppendLine($"Document rejected reason: {rejectedDocument.error.message}")

                                    lblProgress.Text = $"Document rejected..."
                                    DoAddLog_InvokeIfRequired(lblProgress.Text)
                                    System.Windows.Forms.Application.DoEvents()
                                Next

                            Else

                                ' The numeric HTTP status is saved as text in its own column,
                                ' separate from the integer sent to the task log.
                                myTransaction.EInvoiceSubmissionResponseErrorHttpStatusCode = myResponse.StatusCode.ToString
                                ' Both the error response and its error object are checked, since
                                ' either can be Nothing. When they are, the code and message
                                ' columns keep their loaded values.
                                If myResponse.ErrorResponse IsNot Nothing AndAlso myResponse.ErrorResponse.error IsNot Nothing Then
                                    myTransaction.EInvoiceSubmissionResponseErrorCode = myResponse.ErrorResponse.error.code
                                    myTransaction.EInvoiceSubmissionResponseErrorMessage = myResponse.ErrorResponse.error.message
                                End If

                                ' Flow Submitted with status Invalid: polling is skipped because
                                ' neither Submitted nor InProgress matches. The exit check then
                                ' stops the loop on the first attempt with no pause, and the
                                ' reasons fetch is skipped because the flow is not Validated -
                                ' Failed.
                                myTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                myTransaction.AcEInvoiceDocumentStatusID = "Invalid"
                                myTransaction.AcEInvoiceDocumentOverallStatusID = "Invalid"

                                logTransMessage.AppendLine("Document submitted get failed response.")
                                lblProgress.Text = $"Document submitted get failed response..."
                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                System.Windows.Forms.Application.DoEvents()

                                ' The detail lines go only into the process log text, not into
                                ' separate columns.
                                If myResponse.ErrorResponse IsNot Nothing AndAlso myResponse.ErrorResponse.error IsNot Nothing AndAlso myResponse.ErrorResponse.error.details IsNot Nothing Then

                                    For Each detail In myResponse.ErrorResponse.error.details
                                        logTransMessage.AppendLine($"Detail Error Code: {detail.code} with Message: {detail.message}")
                                    Next
                                End If

                            End If

                        Catch ex As Exception
                            ' Only the message is recorded. The status fields keep what was set
                            ' before the failing step, so an exception during the call leaves flow
                            ' Submitted with empty statuses.
                            logTransMessage.AppendLine($"Submit Document error: {ex.Message}")


                        Finally


                            ' This Finally runs after success, a failed response or an exception,
                            ' so every attempted submit is written back once.
                            lblProgress.Text = $"Updating response..."
                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                            System.Windows.Forms.Application.DoEvents()

                            ' Trim drops the trailing line break that AppendLine leaves, and gives
                            ' an empty log if nothing was appended.
                            myTransaction.EInvoiceProcessLog = logTransMessage.ToString.Trim

                            '------------------------------------------------------------------------------
                            With myTransaction
                                ' Writes the submission fields to the transaction header by its
                                ' ID. The Boolean it returns becomes the task log status, so the
                                ' entry reports whether the database write succeeded, not whether
                                ' the portal accepted the document.
                                Dim retCheckExist As Boolean = SmartEInvoiceLib.DoAcEInvoiceTransactionM_SubmitDocument_Update(.AcEInvoiceTransactionMID, .AcEInvoiceDocumentFlowID, .AcEInvoiceDocumentStatusID,
                                    .AcEInvoiceDocumentOverallStatusID,
                                    .EInvoiceSubmissionUUID,
                                    .EInvoiceValidationUUID,
                                    .EInvoiceSubmissionDocumentUUID,
                                    .EInvoiceSubmissionDocumentInvoiceCodeNumber,
                                    .EInvoiceSubmissionDocumentIsRejected,
                                    .EInvoiceSubmissionDocumentRejectedErrorCode,
                                    .EInvoiceSubmissionDocumentRejectedErrorMessage,
                                    .EInvoiceSubmissionDocumentRejectedErrorTarget,
                                    .EInvoiceSubmissionDocumentRejectedErrorDetails,
                                    .EInvoiceSubmissionRequestDate,
                                    .EInvoiceSubmissionRequestBy,
                                    .EInvoiceSubmissionRequestBody,
                                    .EInvoiceSubmissionResponseDate,
                                    .EInvoiceSubmissionResponseBy,
                                    .EInvoiceSubmissionResponseBody,
                                    .EInvoiceSubmissionResponseIsError,
                                    .EInvoiceSubmissionResponseErrorHttpStatusCode,
                                    .EInvoiceSubmissionResponseErrorCode,
                                    .EInvoiceSubmissionResponseErrorMessage,
                                    .EInvoiceSubmissionResponseErrorTarget,
                                    .EInvoiceSubmissionResponseErrorDetails,
                                    .EInvoiceProcessLog,
                                    .EInvoiceProcessName,
                                    .EInvoiceProcessBy,
                                    .EInvoiceProcessStartDate,
                                    .EInvoiceProcessEndDate,
                                    myDBConnection)

                                ' The task log description keeps the untrimmed text, while the
                                ' database column gets the trimmed copy.
                                logTransDescr = logTransMessage.ToString()

                                ' Also read by the outer Catch entry, which overwrites it with
                                ' False.
                                logTransStatus = retCheckExist

                                ' Milliseconds come from the row start, and Convert.ToInt64 rounds
                                ' the Double to the nearest whole number with ties to even. For
                                ' example, 1250.6 ms is logged as 1251 and 1250.5 as 1250.
                                logTransEnd = Now
                                ' One task log entry is written per submitted row, under the
                                ' running index logTransIdx. The duration runs from this row's own
                                ' start. Rows that are only polled add no entry here.
                                AddToTaskLog(logTransStartDateText, logTransIdx, logTransStatus, logTransDescr, logTransInfo, logTransProcDescr, logTransInfoDescr, logTransValue, logTransErrorCode, logTransValueDescr, logTransErrorDetailDescr, logTransRowStart, logTransEnd, Convert.ToInt64(((logTransEnd - logTransRowStart).TotalMilliseconds)))
                                '------------------------------------------------------------------------------
                            End With

                        End Try
                    End If


                    ' At most three GetSubmission calls per row. Each attempt reads and updates
                    ' the shared myTransaction, so a status found in one attempt drives the check
                    ' in the next.
                    Dim iMaxStep As Integer = 3
                    ' The counter is used only in the progress text, and each pass of the loop
                    ' re-tests the status before calling.
                    For iStep = 1 To iMaxStep


                        ' A row is polled if its status is Submitted or its overall status is
                        ' InProgress, whether that was set by this run's submit or loaded from the
                        ' database. A row that is already Valid with another overall status is
                        ' neither submitted nor polled.
                        If myTransaction.AcEInvoiceDocumentStatusID = "Submitted" Or
                           myTransaction.AcEInvoiceDocumentOverallStatusID = "InProgress" Then

                            ' The interpolated string is already complete, so String.Format has no
                            ' placeholders left to fill. The text reads, for example, [2/3].
                            lblProgress.Text = String.Format($"Attempting to get submission status...[{iStep.ToString}/{iMaxStep.ToString}]")
                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                            System.Windows.Forms.Application.DoEvents()

                            Try

                                ' Request metadata is stamped before the call, so an exception
                                ' still leaves this attempt's request date and requester in the
                                ' saved record.
                                myTransaction.EInvoiceGetSubmissionRequestDate = Now
                                myTransaction.EInvoiceGetSubmissionRequestBy = logActionBy
                                myTransaction.EInvoiceGetSubmissionResponseBy = "MyInvois API"

                                ' Polls by the stored submission UID. The lambda reads
                                ' myTransaction when the task runs, so it uses the UID saved by
                                ' this run's submit or the loaded one.
                                Dim myResponse = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetSubmission(myTransaction.EInvoiceSubmissionUUID)).GetAwaiter().GetResult()

                                ' Each successful poll moves the process end date forward, so the
                                ' saved value is the time of the last answer received.
                                myTransaction.EInvoiceProcessEndDate = Now
                                myTransaction.EInvoiceGetSubmissionResponseDate = Now

                                ' As with the submit, empty bodies do not erase earlier values, so
                                ' an attempt without a body keeps the previous attempt's body.
                                If myResponse.RequestBody IsNot Nothing Then
                                    myTransaction.EInvoiceGetSubmissionRequestBody = myResponse.RequestBody
                                End If

                                If myResponse.Body IsNot Nothing Then
                                    myTransaction.EInvoiceGetSubmissionResponseBody = myResponse.Body
                                End If

                                ' A failed HTTP response changes no status, so the next attempt
                                ' tries again as long as the row still matches the polling
                                ' condition.
                                If myResponse.IsSuccessStatusCode = True Then

                                    ' The UID is refreshed from the response and saved in two
                                    ' places: the working UID and the output column.
                                    myTransaction.EInvoiceSubmissionUUID = myResponse.Data.submissionUid

                                    ' The count, overall status and UID describe the whole
                                    ' submission. The fields set in the loop below come from the
                                    ' individual document summaries.
                                    myTransaction.EInvoiceGetSubmissionOutputDocumentCount = myResponse.Data.documentCount
                                    myTransaction.EInvoiceGetSubmissionOutputOverallStatus = myResponse.Data.overallStatus
                                    myTransaction.EInvoiceGetSubmissionOutputSubmissionUUID = myResponse.Data.submissionUid

                                    ' The submission's overall status is stored first. A Valid or
                                    ' Invalid summary below then overwrites it with the document's
                                    ' own status, while a Submitted summary leaves this value in
                                    ' place.
                                    myTransaction.AcEInvoiceDocumentOverallStatusID = myResponse.Data.overallStatus

                                    ' Each summary overwrites the same fields, so with several
                                    ' summaries the last one decides the stored values. A request
                                    ' here holds one document.
                                    For Each documentSummary In myResponse.Data.documentSummary

                                        ' Maps the document status to a flow. Valid and Invalid
                                        ' become the two Validated flows, Submitted becomes
                                        ' Accepted, and Cancelled becomes Cancellation - Success.
                                        ' Any other status leaves the flow as it was.
                                        If documentSummary.status = "Valid" Then
                                            myTransaction.AcEInvoiceDocumentFlowID = "Validated - Success"
                                            myTransaction.AcEInvoiceDocumentOverallStatusID = documentSummary.status

                                            lblProgress.Text = $"Validated - Success"
                                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            System.Windows.Forms.Application.DoEvents()

                                        ElseIf documentSummary.status = "Invalid" Then
                                            ' Sets the flow that the reasons fetch after the
                                            ' polling loop requires, together with status Invalid.
                                            myTransaction.AcEInvoiceDocumentFlowID = "Validated - Failed"
                                            myTransaction.AcEInvoiceDocumentOverallStatusID = documentSummary.status

                                            lblProgress.Text = $"Validated - Failed"
                                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            System.Windows.Forms.Application.DoEvents()

                                        ElseIf documentSummary.status = "Submitted" Then
                                            ' Only the flow changes here. Status Submitted keeps
                                            ' the polling condition true for the next attempt.
                                            myTransaction.AcEInvoiceDocumentFlowID = "Accepted"

                                            lblProgress.Text = $"Accepted"
                                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            System.Windows.Forms.Application.DoEvents()

                                        ElseIf documentSummary.status = "Cancelled" Then
                                            ' Unlike Valid and Invalid, this branch does not copy
                                            ' the status into the overall status, which stays as
                                            ' the submission reported it.
                                            myTransaction.AcEInvoiceDocumentFlowID = "Cancellation - Success"
                                            lblProgress.Text = $"Cancellation - Success"
                                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            System.Windows.Forms.Application.DoEvents()
                                        End If

                                        myTransaction.EInvoiceValidationUUID = documentSummary.uuid ' This will be use for get document details.
                                        ' Defaults to the current time, so a summary with no
                                        ' parsable validation time, such as one still Submitted,
                                        ' is stored with the time of this poll as its validation
                                        ' date.
                                        Dim ValidationDate As Date = Now
                                        ' IsDate and Convert.ToDateTime both parse with the
                                        ' current culture. If the text carries a UTC designator,
                                        ' the parsed value is converted to local time.
                                        If IsDate(documentSummary.dateTimeValidated) Then
                                            ValidationDate = Convert.ToDateTime(documentSummary.dateTimeValidated)
                                        End If

                                        ' The full timestamp and its date part are stored
                                        ' separately. For example, a value at 14:30 on some day
                                        ' yields that same day at midnight as the date.
                                        myTransaction.EInvoiceValidationDateTime = ValidationDate
                                        myTransaction.EInvoiceValidationDate = ValidationDate.Date
                                        ' The link is the portal URL, then the document uuid, then
                                        ' share, then the long ID. If longId is empty, the link
                                        ' ends in share/ with nothing after it.
                                        myTransaction.EInvoiceValidationLink = $"{myEInvoiceApiManager.InvoicingPortalUrl}/{documentSummary.uuid}/share/{documentSummary.longId}"


                                        ' Received time is stored twice, here at submission level
                                        ' and below at document level, both parsed from the same
                                        ' summary field.
                                        If IsDate(documentSummary.dateTimeReceived) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDateTimeReceived = Convert.ToDateTime(documentSummary.dateTimeReceived)
                                        End If

                                        ' These identity fields are copied without null checks, so
                                        ' a missing value in the summary overwrites the column
                                        ' with Nothing.
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentUUID = documentSummary.uuid
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = documentSummary.submissionUid
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentLongID = documentSummary.longId
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentInternalID = documentSummary.internalId
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTypeName = documentSummary.typeName
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTypeVersionName = documentSummary.typeVersionName
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentIssuerTIN = documentSummary.issuerTin
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentIssuerName = documentSummary.issuerName
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentReceiverID = documentSummary.receiverId
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentReceiverName = documentSummary.receiverName

                                        ' Each date is parsed only when IsDate accepts it.
                                        ' Otherwise the column keeps its earlier value rather than
                                        ' being cleared.
                                        If IsDate(documentSummary.dateTimeIssued) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Convert.ToDateTime(documentSummary.dateTimeIssued)
                                        End If

                                        ' This is the same text as the submission-level received
                                        ' time above, parsed a second time into the document-level
                                        ' column.
                                        If IsDate(documentSummary.dateTimeReceived) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Convert.ToDateTime(documentSummary.dateTimeReceived)
                                        End If

                                        If IsDate(documentSummary.dateTimeValidated) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Convert.ToDateTime(documentSummary.dateTimeValidated)
                                        End If


                                        ' The amounts are copied as the response gives them,
                                        ' without conversion.
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTotalSales = documentSummary.totalSales
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTotalDiscount = documentSummary.totalDiscount
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentNetAmount = documentSummary.netAmount
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTotal = documentSummary.total

                                        ' The raw portal status is kept in the output column,
                                        ' separate from the working status set below.
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentStatus = documentSummary.status


                                        ' Cancel and reject-request times are present only for
                                        ' documents in those states. When absent, the columns keep
                                        ' their loaded values.
                                        If IsDate(documentSummary.cancelDateTime) Then
                                            myTransaction.EInvoiceGetSubmissionOutputCancelDateTime = Convert.ToDateTime(documentSummary.cancelDateTime)
                                        End If

                                        If IsDate(documentSummary.rejectRequestDateTime) Then
                                            myTransaction.EInvoiceGetSubmissionOutputRejectRequestDateTime = Convert.ToDateTime(documentSummary.rejectRequestDateTime)
                                        End If

                                        ' The reason is copied only when present, so an earlier
                                        ' reason is not wiped by a summary that has none.
                                        If documentSummary.documentStatusReason IsNot Nothing Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentStatusReason = documentSummary.documentStatusReason
                                        End If

                                        ' The creator ID is copied without a check, like the other
                                        ' identity fields.
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = documentSummary.createdByUserId

                                        ' This assignment drives the loop. Valid or Invalid ends
                                        ' polling at the exit check, while Submitted keeps the row
                                        ' in the polling condition for the next attempt.
                                        myTransaction.AcEInvoiceDocumentStatusID = documentSummary.status

                                        ' Reasons are fetched inside the attempt so they are saved
                                        ' by this attempt's Finally. The block after the loop
                                        ' clears the builder and fetches the same details again by
                                        ' the same uuid.
                                        If documentSummary.status = "Invalid" Then

                                            ' A failure of the details call is caught here, so it
                                            ' does not abandon the rest of the summary or the
                                            ' attempt.
                                            Try

                                                ' Same blocking pattern as the other calls. The
                                                ' lambda captures the loop's summary and looks up
                                                ' details by its uuid.
                                                Dim myResponse2 = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetDocumentDetails(documentSummary.uuid)).GetAwaiter().GetResult()
                                                If myResponse2.IsSuccessStatusCode = True Then
                                                    ' Clearing drops the submit messages and earlier
                                                    ' attempt messages already in the builder, so the
                                                    ' saved log starts with the invalid reasons.
                                                    logTransMessage.Clear()
                                                    logTransMessage.AppendLine($"Invalid reasons:")

                                                    ' One block of lines is written per validation step.
                                                    ' The error code and message are added only for
                                                    ' steps whose error is set.
                                                    For Each validationStep In myResponse2.Data.validationResults.validationSteps
                                                        logTransMessage.AppendLine($"Validation Name: {validationStep.name}")
                                                        logTransMessage.AppendLine($"Validation Status: {validationStep.status}")
                                                        If validationStep.error IsNot Nothing Then
                                                            logTransMessage.AppendLine($"Validation Error Code: {validationStep.error.code}")
                                                            logTransMessage.AppendLine($"Validation Error Message: {validationStep.error.message}")
                                                        End If
                                                    Next
                                                End If

                                            Catch ex As Exception
                                                ' The error is appended without clearing, so earlier
                                                ' messages stay in the log next to it.
                                                logTransMessage.AppendLine($"Get Document Details error: {ex.Message}")

                                            End Try

                                        End If

                                    Next

                                    ' An empty summary leaves every document field as it was.
                                    ' Continue For skips both the Valid/Invalid exit check and the
                                    ' pause below, so the 3000 ms pause is taken here. The
                                    ' Finally below still runs and saves this attempt before the
                                    ' loop moves on.
                                    If myResponse.Data.documentSummary.Count = 0 Then
                                        logTransMessage.AppendLine("Get Submission get success response, but with empty document summary returned.")
                                        System.Threading.Tasks.Task.Delay(3000).Wait()
                                        Continue For
                                    End If
                                    ' Appended after any invalid reasons, so an Invalid document's
                                    ' saved log lists its reasons first and then this success
                                    ' line.
                                    logTransMessage.AppendLine("Get Submission get success response.")
                                    ' For example, a validated document logs Document Status:
                                    ' Valid; Document Overall Status: Valid.
                                    logTransMessage.AppendLine($"Get Submission get success response: Document Status: {myTransaction.AcEInvoiceDocumentStatusID}; Document Overall Status: {myTransaction.AcEInvoiceDocumentOverallStatusID}")

                                Else

                                    ' Only the log text and the error columns change. Status and
                                    ' flow stay the same, so polling continues if the row is still
                                    ' pending.
                                    logTransMessage.AppendLine("Get Submission get failed response.")
                                    ' Both objects are checked because the error body may be
                                    ' absent. When it is, only the generic failure line is logged.
                                    If myResponse.ErrorResponse IsNot Nothing AndAlso myResponse.ErrorResponse.error IsNot Nothing Then

                                        logTransMessage.AppendLine($"Failed response with error code: {myResponse.ErrorResponse.error.code}; error message: {myResponse.ErrorResponse.error.message}")

                                        ' The code and message overwrite those of any earlier
                                        ' failed attempt, so the saved values come from the most
                                        ' recent failure.
                                        myTransaction.EInvoiceGetSubmissionResponseErrorCode = myResponse.ErrorResponse.error.code
                                        myTransaction.EInvoiceGetSubmissionResponseErrorMessage = myResponse.ErrorResponse.error.message
                                        ' The error target is cleared and the detail list is
                                        ' stored as indented JSON, while each detail also goes
                                        ' into the log text.
                                        If myResponse.ErrorResponse.error.details IsNot Nothing Then

                                            myTransaction.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                                            ' Newtonsoft.Json serialises the details list as it
                                            ' arrived, so the column keeps every detail field and
                                            ' not only the code and message logged below.
                                            myTransaction.EInvoiceGetSubmissionResponseErrorDetails = Newtonsoft.Json.JsonConvert.SerializeObject(myResponse.ErrorResponse.error.details, Newtonsoft.Json.Formatting.Indented)

                                            For Each detail In myResponse.ErrorResponse.error.details
                                                logTransMessage.AppendLine($"Detail Error Code: {detail.code} with Message: {detail.message}")
                                            Next
                                        End If
                                    End If

                                End If

                            Catch ex As Exception
                                ' An exception leaves the statuses unchanged. The attempt is still
                                ' saved, and the loop pauses and tries again while attempts
                                ' remain.
                                logTransMessage.AppendLine($"Get Submission error: {ex.Message}")

                            Finally

                                ' Saved after every attempt, so a row polled three times gets
                                ' three database writes, each holding the accumulated log at that
                                ' point.
                                myTransaction.EInvoiceProcessLog = logTransMessage.ToString.Trim

                                '------------------------------------------------------------------------------

                                With myTransaction
                                    ' Writes all submission-status and summary fields to the
                                    ' transaction header. Its result is not used, and polling adds
                                    ' no task log entry.
                                    SmartEInvoiceLib.DoAcEInvoiceTransactionM_GetSubmission_Update(.AcEInvoiceTransactionMID, .AcEInvoiceDocumentFlowID, .AcEInvoiceDocumentStatusID, .AcEInvoiceDocumentOverallStatusID,
                                    .EInvoiceSubmissionUUID,
                                    .EInvoiceValidationUUID,
                                    .EInvoiceValidationDateTime,
                                    .EInvoiceValidationDate,
                                    .EInvoiceValidationLink,
                                    .EInvoiceGetSubmissionRequestDate,
                                    .EInvoiceGetSubmissionRequestBy,
                                    .EInvoiceGetSubmissionRequestBody,
                                    .EInvoiceGetSubmissionResponseDate,
                                    .EInvoiceGetSubmissionResponseBy,
                                    .EInvoiceGetSubmissionResponseBody,
                                    .EInvoiceGetSubmissionResponseIsError,
                                    .EInvoiceGetSubmissionResponseErrorHttpStatusCode,
                                    .EInvoiceGetSubmissionResponseErrorCode,
                                    .EInvoiceGetSubmissionResponseErrorMessage,
                                    .EInvoiceGetSubmissionResponseErrorTarget,
                                    .EInvoiceGetSubmissionResponseErrorDetails,
                                    .EInvoiceGetSubmissionOutputSubmissionUUID,
                                    .EInvoiceGetSubmissionOutputDocumentCount,
                                    .EInvoiceGetSubmissionOutputDateTimeReceived,
                                    .EInvoiceGetSubmissionOutputOverallStatus,
                                    .EInvoiceGetSubmissionOutputDocumentUUID,
                                    .EInvoiceGetSubmissionOutputDocumentSubmissionUUID,
                                    .EInvoiceGetSubmissionOutputDocumentLongID,
                                    .EInvoiceGetSubmissionOutputDocumentInternalID,
                                    .EInvoiceGetSubmissionOutputDocumentTypeName,
                                    .EInvoiceGetSubmissionOutputDocumentTypeVersionName,
                                    .EInvoiceGetSubmissionOutputDocumentIssuerTIN,
                                    .EInvoiceGetSubmissionOutputDocumentIssuerName,
                                    .EInvoiceGetSubmissionOutputDocumentReceiverID,
                                    .EInvoiceGetSubmissionOutputDocumentReceiverName,
                                    .EInvoiceGetSubmissionOutputDocumentDateTimeIssued,
                                    .EInvoiceGetSubmissionOutputDocumentDateTimeReceived,
                                    .EInvoiceGetSubmissionOutputDocumentDateTimeValidated,
                                    .EInvoiceGetSubmissionOutputDocumentTotalSales,
                                    .EInvoiceGetSubmissionOutputDocumentTotalDiscount,
                                    .EInvoiceGetSubmissionOutputDocumentNetAmount,
                                    .EInvoiceGetSubmissionOutputDocumentTotal,
                                    .EInvoiceGetSubmissionOutputDocumentStatus,
                                    .EInvoiceGetSubmissionOutputCancelDateTime,
                                    .EInvoiceGetSubmissionOutputRejectRequestDateTime,
                                    .EInvoiceGetSubmissionOutputDocumentStatusReason,
                                    .EInvoiceGetSubmissionOutputDocumentCreatedByUserID,
                                    .EInvoiceProcessLog,
                                    .EInvoiceProcessBy,
                                    .EInvoiceProcessName,
                                    .EInvoiceProcessStartDate,
                                    .EInvoiceProcessEndDate,
                                    myDBConnection)
                                End With

                            End Try
                        End If

                        ' The check runs even when polling was skipped, so a row whose status is
                        ' already Invalid, for example after a failed submit, leaves the loop at
                        ' once with no pause.
                        If myTransaction.AcEInvoiceDocumentStatusID = "Valid" Or
                           myTransaction.AcEInvoiceDocumentStatusID = "Invalid" Then

                            ' Ends polling for this row only. The reasons fetch below and the next
                            ' row follow.
                            Exit For
                        End If

                        ' Wait blocks the calling thread for the whole pause with no DoEvents, so
                        ' the form does not repaint meanwhile. A row that stays pending through
                        ' all three attempts pauses three times, 9000 ms in total, including after
                        ' the last attempt.
                        System.Threading.Tasks.Task.Delay(3000).Wait()

                    Next

                    ' This runs once after polling found the document Invalid. A failed or rejected
                    ' submission has no validated document, so its flow keeps this from running.
                    ' It looks up details by EInvoiceValidationUUID, the summary uuid.
                    If myTransaction.AcEInvoiceDocumentStatusID = "Invalid" AndAlso myTransaction.AcEInvoiceDocumentFlowID = "Validated - Failed" Then

                        ' The details call is caught here, so a failure only adds a line to the
                        ' log and does not reach the outer Catch.
                        Try

                            lblProgress.Text = String.Format($"Getting Invalid Document reason...")
                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                            System.Windows.Forms.Application.DoEvents()

                            ' Uses EInvoiceValidationUUID, which the last summary set, so this is
                            ' the same document whose details were already fetched inside the
                            ' polling loop.
                            Dim myResponse2 = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetDocumentDetails(myTransaction.EInvoiceValidationUUID)).GetAwaiter().GetResult()
                            If myResponse2.IsSuccessStatusCode = True Then
                                ' Clearing again replaces every earlier message, including the
                                ' reasons and success lines saved by the last poll, with a fresh
                                ' list of reasons.
                                logTransMessage.Clear()
                                logTransMessage.AppendLine($"Invalid reasons:")

                                For Each validationStep In myResponse2.Data.validationResults.validationSteps
                                    logTransMessage.AppendLine($"Validation Name: {validationStep.name}")
                                    logTransMessage.AppendLine($"Validation Status: {validationStep.status}")
                                    If validationStep.error IsNot Nothing Then
                                        logTransMessage.AppendLine($"Validation Error Code: {validationStep.error.code}")
                                        logTransMessage.AppendLine($"Validation Error Message: {validationStep.error.message}")
                                    End If
                                Next
                            End If

                        Catch ex As Exception
                            logTransMessage.AppendLine($"Get Document Details error: {ex.Message}")

                        Finally
                            ' Unlike the other saves, this copy is not trimmed, so the stored log
                            ' keeps its final line break.
                            myTransaction.EInvoiceProcessLog = logTransMessage.ToString
                            With myTransaction
                                ' Updates only the process log and process metadata, leaving the
                                ' status fields written by the last poll as they are.
                                SmartEInvoiceLib.DoAcEInvoiceTransactionM_GetDocumentDetails_Update(.AcEInvoiceTransactionMID,
                                    .EInvoiceProcessLog,
                                    .EInvoiceProcessBy,
                                    .EInvoiceProcessName,
                                    .EInvoiceProcessStartDate,
                                    .EInvoiceProcessEndDate,
                                    myDBConnection)
                            End With

                        End Try

                    End If

                Next

                ' Shown once the loop finishes, even if some rows failed to sign or to submit,
                ' since those failures do not leave the loop.
                lblProgress.Text = $"Submit Document process completed."
                DoAddLog_InvokeIfRequired(lblProgress.Text)
                System.Windows.Forms.Application.DoEvents()

            Else
                ' The message tells the two causes apart. A manager that is ready but not logged
                ' in gets the refusal text, and one that is not ready gets the configuration text.
                Throw New Exception(If(myEInvoiceApiManager.IsReadyToUse, "Login to LHDN portal was refused.", "Your e-Invoice configuration not ready for the process."))
            End If

        Catch ex As Exception
            ' The Catch receives both login failures and errors thrown by row work outside the
            ' inner Try blocks, such as the table loads, and treats them alike.
            logTransStatus = False
            ' Every failure shows the login-failure wording with the store ID, whatever its cause.
            ' The exception message follows on its own line.
            lblProgress.Text = $"Failed to login to LHDN portal. Please ensure credential is correct or try again later.{vbCrLf}Store ID: {myEInvoiceApiManager.AcEInvoiceStoreID}{vbCrLf}{vbCrLf}Message: {ex.Message}"
            DoAddLog_InvokeIfRequired(lblProgress.Text)
            ' Only the bare exception message goes into SyncErrorLog, without the login text shown
            ' on screen.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
            System.Windows.Forms.Application.DoEvents()
            ' The entry's duration runs from the start of the pass, so it includes the time of
            ' every row handled before the failure.
            logTransEnd = Now
            ' The description is whatever the last submitted row left in logTransDescr, or empty
            ' if none. The HTTP fields are passed empty and the code as 0.
            AddToTaskLog(logTransStartDateText, logTransIdx, logTransStatus, logTransDescr, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, logTransStart, logTransEnd, Convert.ToInt64(((logTransEnd - logTransStart).TotalMilliseconds)))
        End Try

    End Sub

    ''' <summary>
    ''' Handles consolidated invoice records with the same stages as the ordinary pass: log in, sign
    ''' and submit eligible records, poll up to three times, fetch invalid reasons. It reads
    ''' consolidate tables by record number, builds transactions without match-document data, and
    ''' writes through the consolidate update methods. Exceptions reaching the outer Catch end this
    ''' pass just as in the ordinary one.
    ''' </summary>
    Private Sub DoGetSubmissionEInvoiceConsolidateInvoice()
        ' The pass opens with its own progress and log line, after the ordinary pass has finished.
        lblProgress.Text = $"Processing Get Submission E-Invoice Consolidate Invoices..."
        DoAddLog_InvokeIfRequired(lblProgress.Text)
        System.Windows.Forms.Application.DoEvents()

        Dim dbSqlConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' A new batch key is taken here, so the task log entries of this pass are grouped apart
        ' from those of the ordinary pass.
        Dim logTransStartDate As DateTime = Now
        Dim logTransStartDateText As String = logTransStartDate.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' The row index restarts at zero for this pass. As in the ordinary pass it counts every
        ' loaded record, not just those submitted.
        Dim logTransIdx As Integer = 0
        Dim logTransStatus As Boolean = False
        Dim logTransDescr As String = String.Empty
        Dim logTransProcName As String = String.Empty
        Dim logTransProcDescr As String = String.Empty
        Dim logTransValue As String = String.Empty
        Dim logTransValueDescr As String = String.Empty
        Dim logTransInfo As String = String.Empty
        Dim logTransInfoDescr As String = String.Empty
        Dim logTransErrorCode As Integer = 0
        Dim logTransErrorDescr As String = String.Empty
        Dim logTransErrorDetailDescr As String = String.Empty
        Dim logTransStart As DateTime = Now
        Dim logTransEnd As DateTime = Now
        Dim logActionBy As String = "Process Manager"
        Dim AcEInvoiceTransactionMTableName As String
        Dim AcEInvoiceTransactionDTableName As String

        Dim DocumentType As String = ""
        Dim DocumentNumber As String = ""

        Dim logSQL As String


        Dim myEInvoiceApiManager As SmartEInvoiceRestApiClientManager
        ' A separate manager and login are used, so a login that worked in the ordinary pass is
        ' not reused.
        myEInvoiceApiManager = New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try

            ' This text and the query below run before the login message, so they are the first
            ' steps of the pass.
            lblProgress.Text = $"Performing Submission Expiry Process E-Invoice Consolidated Invoices..."
            DoAddLog_InvokeIfRequired(lblProgress.Text)
            System.Windows.Forms.Application.DoEvents()

            ' The query sits inside the Try but before login, so a failure here reaches the outer
            ' Catch without any login attempt and is reported with the login-failure wording.
            Dim dt As DataTable = SmartEInvoiceLib.GetEInvoiceTransaction_ConsolidateInvoice_ForInProgressAccepted(AcCompanyID, myDBConnection)


            ' From here on, the order matches the ordinary pass: extract the certificate, then log
            ' in.
            lblProgress.Text = $"Login to LHDN Portal..."
            DoAddLog_InvokeIfRequired(lblProgress.Text)
            System.Windows.Forms.Application.DoEvents()

            ' Recreates the certificate file for this pass's manager before login and signing.
            DoExtractSoftCertFile(myEInvoiceApiManager)

            ' Blocks until login completes, using the same thread-pool pattern as the ordinary
            ' pass.
            Task.Run(Function() myEInvoiceApiManager.DoLogin()).GetAwaiter().GetResult()

            ' A failed or unusable login throws from the Else below, so the Catch adds a task log
            ' entry and the failure status.
            If myEInvoiceApiManager.IsReadyToUse AndAlso myEInvoiceApiManager.IsLoginSuccess Then


                ' Loads the consolidated records to process. Each row's DocumentNumber is the
                ' record number used to load the consolidate tables below.
                Dim dt2 As DataTable = SmartEInvoiceLib.GetEInvoiceTransaction_ConsolidateInvoice_PendingSubmissionDocument(AcCompanyID, myDBConnection)

                ' The total feeds the [n/total] counter for this pass alone.
                Dim int_RecordMax As Integer = dt2.Rows.Count
                Dim int_Processed As Integer = 0

                ' Each record follows the same three stages as in the ordinary pass and shares one
                ' myTransaction across them.
                For Each row As DataRow In dt2.Rows

                    ' DocumentType is used only in the progress text, because the consolidate
                    ' loads below take the record number alone.
                    DocumentType = row("DocumentType").ToString
                    DocumentNumber = row("DocumentNumber").ToString

                    logTransIdx += 1
                    int_Processed += 1

                    lblProgress.Text = $"Submitting DocType: {DocumentType} DocNo: {DocumentNumber} ... [{int_Processed.ToString}/{int_RecordMax.ToString}]"
                    DoAddLog_InvokeIfRequired(lblProgress.Text)
                    System.Windows.Forms.Application.DoEvents()


                    ' Header and detail come from the consolidate tables by record number. These
                    ' loads are outside the inner Try blocks, so an error ends the pass through
                    ' the outer Catch.
                    Dim dtAcEInvoiceConsolidateM As DataTable = SmartEInvoiceLib.GetAcEInvoiceConsolidateMByRecordNumber(DocumentNumber, myDBConnection)
                    Dim dtAcEInvoiceConsolidateD As DataTable = SmartEInvoiceLib.GetAcEInvoiceConsolidateDByRecordNumber(DocumentNumber, myDBConnection)
                    ' No match-document table is loaded for consolidated records, and the
                    ' two-table InitializeTransaction call below takes none.
                    Dim dtAcEInvoiceTransactionMatchDocumentAs As DataTable = Nothing 'No need, get from Consolidate.

                    AcEInvoiceTransactionMTableName = "AcEInvoiceTransactionM"
                    AcEInvoiceTransactionDTableName = "AcEInvoiceTransactionD"

                    ' The consolidate tables are given the same names as the transaction tables in
                    ' the ordinary pass before InitializeTransaction reads them.
                    dtAcEInvoiceConsolidateM.TableName = AcEInvoiceTransactionMTableName
                    dtAcEInvoiceConsolidateD.TableName = AcEInvoiceTransactionDTableName

                    Dim logTransMessage As New System.Text.StringBuilder
                    Dim myTransaction As MyInvoisTransactionM
                    ' The returned object is the same MyInvoisTransactionM type, so every later
                    ' step can set the same fields as in the ordinary pass.
                    myTransaction = MyInvoisUtil.InitializeTransaction(dtAcEInvoiceConsolidateM, dtAcEInvoiceConsolidateD)

                    ' The process start is stamped per consolidated record.
                    myTransaction.EInvoiceProcessStartDate = Now
                    myTransaction.EInvoiceProcessLog = String.Empty
                    myTransaction.EInvoiceProcessName = "DynaMod" 'Please do not change - End point reference value.
                    myTransaction.EInvoiceProcessBy = logActionBy

                    ' Same eligibility as the ordinary pass: empty, Invalid or Cancelled status
                    ' leads to a new submission. VB string comparison treats Nothing as empty, so
                    ' no check throws.
                    If String.IsNullOrEmpty(myTransaction.AcEInvoiceDocumentStatusID) Or
                            myTransaction.AcEInvoiceDocumentStatusID = "Invalid" Or
                            myTransaction.AcEInvoiceDocumentStatusID = "Cancelled" Then

                        ' The consolidated header's document number becomes the submitted
                        ' codeNumber.
                        Dim DocumentNumber_Internal As String = myTransaction.EInvoiceDocumentNumber
                        Dim TransactionDocumentString As String = String.Empty

                        Try

                            Dim IsUseTaxpayerSoftcert As Boolean = False
                            Dim SoftCertFileName As String = String.Empty
                            Dim SoftCertFilePassword As String = String.Empty

                            ' Certificate choice matches the ordinary pass: TPS takes the taxpayer
                            ' certificate, and every other option takes the intermediary one.
                            If myEInvoiceApiManager.ClientLoginOptionEnum = SmartEInvoiceRestApiClientManager.ClientLoginOptions.TPS Then
                                IsUseTaxpayerSoftcert = True
                                SoftCertFileName = myEInvoiceApiManager.TaxpayerSoftCertFileName
                                SoftCertFilePassword = myEInvoiceApiManager.TaxpayerSoftCertFilePassword
                            Else
                                ' As in the ordinary pass, only IS has its intermediary file
                                ' written by DoExtractSoftCertFile.
                                IsUseTaxpayerSoftcert = False
                                SoftCertFileName = myEInvoiceApiManager.IntermediarySoftCertFileName
                                SoftCertFilePassword = myEInvoiceApiManager.IntermediarySoftCertFilePassword
                            End If

                            ' The signed text feeds both the Base64 body and the hash below, so
                            ' the two always match.
                            TransactionDocumentString = MyInvoisUtil.GenerateDocumentWithDigitalSignature(myTransaction, IsUseTaxpayerSoftcert, SoftCertFileName, SoftCertFilePassword)

                        Catch ex As Exception
                            ' A signing error is reported and only this row is skipped. The
                            ' remaining consolidated rows in this run are still processed.
                            lblProgress.Text = $"Failed to generate document.{vbCrLf}{vbCrLf}Error: {ex.Message}"
                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            ' A signing failure on one consolidated record marks the whole sync
                            ' Failed.
                            SyncStatus = SyncStatusEnum.Failed
                            ' The record is skipped entirely: no submit, polling, database update
                            ' or task log entry.
                            Continue For
                        End Try

                        ' Step 1: Convert document string to Base64
                        Dim base64Document As String = MyInvoisUtil.ConvertToBase64(TransactionDocumentString)

                        ' Step 2: Compute SHA256 hash
                        Dim sha256Hash As String = MyInvoisUtil.ComputeSHA256Hash(TransactionDocumentString)

                        ' Invoice format: XML, JSON or PDF
                        Dim myDocument As New MyInvoisDocument With {.format = "XML",
                            .documentHash = sha256Hash,
                            .codeNumber = DocumentNumber_Internal,
                            .document = base64Document}

                        ' Starts this record's duration clock after signing, as in the ordinary
                        ' pass.
                        Dim logTransRowStart As DateTime = Now
                        logTransInfo = String.Empty
                        logTransInfoDescr = String.Empty
                        logTransValue = String.Empty
                        logTransErrorCode = 0
                        logTransValueDescr = String.Empty
                        logTransErrorDetailDescr = String.Empty

                        ' One consolidated record is sent per request.
                        Dim mySubmitDocumentRequest As New MyInvoisSubmitDocumentRequest With {.documents = New List(Of MyInvoisDocument) From {myDocument}}

                        Try
                            lblProgress.Text = $"Submitting document To MyInvois Portal..."
                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                            System.Windows.Forms.Application.DoEvents()

                            ' Set before the call, so an exception during the submit saves flow
                            ' Submitted with empty statuses, and polling then skips the record.
                            myTransaction.AcEInvoiceDocumentFlowID = "Submitted"

                            myTransaction.AcEInvoiceDocumentStatusID = String.Empty
                            myTransaction.AcEInvoiceDocumentOverallStatusID = String.Empty
                            myTransaction.EInvoiceSubmissionRequestDate = Now
                            myTransaction.EInvoiceSubmissionRequestBy = logActionBy
                            myTransaction.EInvoiceSubmissionResponseBy = "MyInvois API"

                            ' Blocks until the consolidated document submit completes.
                            Dim myResponse = Task.Run(Function() myEInvoiceApiManager.myAPIClient.SubmitDocument(mySubmitDocumentRequest)).GetAwaiter().GetResult()

                            myTransaction.EInvoiceProcessEndDate = Now
                            myTransaction.EInvoiceSubmissionResponseDate = Now

                            ' Bodies are stored only when present, keeping earlier values
                            ' otherwise.
                            If myResponse.RequestBody IsNot Nothing Then
                                myTransaction.EInvoiceSubmissionRequestBody = myResponse.RequestBody
                            End If

                            If myResponse.Body IsNot Nothing Then
                                myTransaction.EInvoiceSubmissionResponseBody = myResponse.Body
                            End If

                            ' The task log fields are cleared before each submit and filled from
                            ' this submit's exchange.
                            logTransInfo = myResponse.RequestUrl
                            logTransInfoDescr = myResponse.RequestHeaders
                            logTransValue = myTransaction.EInvoiceSubmissionRequestBody
                            ' The HTTP status goes to the task log error-code field whether or not
                            ' the call failed.
                            logTransErrorCode = myResponse.StatusCode

                            If myResponse.Headers IsNot Nothing Then
                                logTransValueDescr = myResponse.Headers
                            End If

                            logTransErrorDetailDescr = myTransaction.EInvoiceSubmissionResponseBody

                            ' Success here means only that the HTTP call succeeded. Rejection is
                            ' still read from the lists below.
                            If myResponse.IsSuccessStatusCode = True Then
                                myTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                myTransaction.AcEInvoiceDocumentStatusID = String.Empty
                                myTransaction.AcEInvoiceDocumentOverallStatusID = String.Empty

                                ' This UID is what the polling loop sends to GetSubmission for
                                ' this record.
                                myTransaction.EInvoiceSubmissionUUID = myResponse.Data.submissionUID
                                myTransaction.EInvoiceSubmissionDocumentIsRejected = "N"
                                logTransMessage.AppendLine("Document submitted Get success response.")

                                ' The last accepted entry wins if several are listed.
                                For Each acceptedDocument In myResponse.Data.acceptedDocuments

                                    myTransaction.EInvoiceValidationUUID = acceptedDocument.uuid 'This will be use for get document status later
                                    myTransaction.EInvoiceSubmissionDocumentUUID = acceptedDocument.uuid
                                    myTransaction.EInvoiceSubmissionDocumentInvoiceCodeNumber = acceptedDocument.invoiceCodeNumber

                                    ' Accepted sets Submitted and InProgress, which the polling
                                    ' condition below picks up.
                                    myTransaction.AcEInvoiceDocumentFlowID = "Accepted"
                                    myTransaction.AcEInvoiceDocumentStatusID = "Submitted"
                                    myTransaction.AcEInvoiceDocumentOverallStatusID = "InProgress"

                                    logTransMessage.AppendLine("Document accepted.")

                                    lblProgress.Text = $"Document accepted..."
                                    DoAddLog_InvokeIfRequired(lblProgress.Text)
                                    System.Windows.Forms.Application.DoEvents()
                                Next

                                ' Running after the accepted loop, any rejected entry overrides
                                ' the accepted values, with status Invalid ending polling at once.
                                For Each rejectedDocument In myResponse.Data.rejectedDocuments
                                    myTransaction.EInvoiceSubmissionDocumentIsRejected = "Y"
                                    myTransaction.EInvoiceSubmissionDocumentRejectedErrorCode = rejectedDocument.error.code
                                    myTransaction.EInvoiceSubmissionDocumentRejectedErrorMessage = rejectedDocument.error.message
                                    ' Flow Rejected keeps the reasons fetch after polling from
                                    ' running for this record.
                                    myTransaction.AcEInvoiceDocumentFlowID = "Rejected"
                                    myTransaction.AcEInvoiceDocumentStatusID = "Invalid"
                                    myTransaction.AcEInvoiceDocumentOverallStatusID = "Invalid"

                                    logTransMessage.AppendLine("Document rejected.")
                                    logTransMessage.AppendLine($"Document rejected reason: {rejectedDocument.error.message}")

                                    lblProgress.Text = $"Document rejected..."
                                    DoAddLog_InvokeIfRequired(lblProgress.Text)
                                    System.Windows.Forms.Application.DoEvents()
                                Next

                            Else

                                ' The HTTP status is stored as text for failed submits.
                                myTransaction.EInvoiceSubmissionResponseErrorHttpStatusCode = myResponse.StatusCode.ToString
                                If myResponse.ErrorResponse IsNot Nothing AndAlso myResponse.ErrorResponse.error IsNot Nothing Then
                                    myTransaction.EInvoiceSubmissionResponseErrorCode = myResponse.ErrorResponse.error.code
                                    myTransaction.EInvoiceSubmissionResponseErrorMessage = myResponse.ErrorResponse.error.message
                                End If

                                ' Flow Submitted with status Invalid skips polling, and the exit
                                ' check ends the loop on its first pass with no pause.
                                myTransaction.AcEInvoiceDocumentFlowID = "Submitted"
                                myTransaction.AcEInvoiceDocumentStatusID = "Invalid"
                                myTransaction.AcEInvoiceDocumentOverallStatusID = "Invalid"

                                logTransMessage.AppendLine("Document submitted get failed response.")
                                lblProgress.Text = $"Document submitted get failed response..."
                                DoAddLog_InvokeIfRequired(lblProgress.Text)
                                System.Windows.Forms.Application.DoEvents()

                                ' Detail lines are added to the log text only when all three
                                ' nested objects exist.
                                If myResponse.ErrorResponse IsNot Nothing AndAlso myResponse.ErrorResponse.error IsNot Nothing AndAlso myResponse.ErrorResponse.error.details IsNot Nothing Then

                                    For Each detail In myResponse.ErrorResponse.error.details
                                        logTransMessage.AppendLine($"Detail Error Code: {detail.code} with Message: {detail.message}")
                                    Next

                                End If

                            End If

                        Catch ex As Exception
                            ' The error message is logged and statuses stay as set before the
                            ' call. The Finally still saves the record.
                            logTransMessage.AppendLine($"Submit Document error: {ex.Message}")

                        Finally

                            ' This Finally runs once per attempted submit, whatever the outcome.
                            lblProgress.Text = $"Updating response..."
                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                            System.Windows.Forms.Application.DoEvents()

                            ' The trimmed log goes to the database, and the untrimmed text goes to
                            ' the task log below.
                            myTransaction.EInvoiceProcessLog = logTransMessage.ToString.Trim

                            '------------------------------------------------------------------------------
                            With myTransaction
                                ' Writes the submission fields to the consolidate header, keyed by
                                ' the AcEInvoiceTransactionMID read from the consolidate tables.
                                ' Its Boolean result becomes the task log status.
                                Dim retCheckExist As Boolean = SmartEInvoiceLib.DoAcEInvoiceConsolidateM_SubmitDocument_Update(.AcEInvoiceTransactionMID, .AcEInvoiceDocumentFlowID, .AcEInvoiceDocumentStatusID,
                                    .AcEInvoiceDocumentOverallStatusID,
                                    .EInvoiceSubmissionUUID,
                                    .EInvoiceValidationUUID,
                                    .EInvoiceSubmissionDocumentUUID,
                                    .EInvoiceSubmissionDocumentInvoiceCodeNumber,
                                    .EInvoiceSubmissionDocumentIsRejected,
                                    .EInvoiceSubmissionDocumentRejectedErrorCode,
                                    .EInvoiceSubmissionDocumentRejectedErrorMessage,
                                    .EInvoiceSubmissionDocumentRejectedErrorTarget,
                                    .EInvoiceSubmissionDocumentRejectedErrorDetails,
                                    .EInvoiceSubmissionRequestDate,
                                    .EInvoiceSubmissionRequestBy,
                                    .EInvoiceSubmissionRequestBody,
                                    .EInvoiceSubmissionResponseDate,
                                    .EInvoiceSubmissionResponseBy,
                                    .EInvoiceSubmissionResponseBody,
                                    .EInvoiceSubmissionResponseIsError,
                                    .EInvoiceSubmissionResponseErrorHttpStatusCode,
                                    .EInvoiceSubmissionResponseErrorCode,
                                    .EInvoiceSubmissionResponseErrorMessage,
                                    .EInvoiceSubmissionResponseErrorTarget,
                                    .EInvoiceSubmissionResponseErrorDetails,
                                    .EInvoiceProcessLog,
                                    .EInvoiceProcessName,
                                    .EInvoiceProcessBy,
                                    .EInvoiceProcessStartDate,
                                    .EInvoiceProcessEndDate,
                                    myDBConnection)

                                ' The task log description receives the full, untrimmed message
                                ' text.
                                logTransDescr = logTransMessage.ToString()

                                ' Reports the outcome of the database write, not whether the
                                ' portal accepted the document.
                                logTransStatus = retCheckExist

                                ' Duration in milliseconds from the row start, rounded to the
                                ' nearest whole number by Convert.ToInt64.
                                logTransEnd = Now
                                ' One entry is written per submitted consolidated record. The
                                ' duration counts from this row's own start.
                                AddToTaskLog(logTransStartDateText, logTransIdx, logTransStatus, logTransDescr, logTransInfo, logTransProcDescr, logTransInfoDescr, logTransValue, logTransErrorCode, logTransValueDescr, logTransErrorDetailDescr, logTransRowStart, logTransEnd, Convert.ToInt64(((logTransEnd - logTransRowStart).TotalMilliseconds)))
                                '------------------------------------------------------------------------------
                            End With

                        End Try
                    End If


                    ' At most three status polls per consolidated record.
                    Dim iMaxStep As Integer = 3
                    For iStep = 1 To iMaxStep


                        ' Records loaded with status Submitted or overall InProgress are polled
                        ' even when this run did not submit them.
                        If myTransaction.AcEInvoiceDocumentStatusID = "Submitted" Or
                           myTransaction.AcEInvoiceDocumentOverallStatusID = "InProgress" Then

                            lblProgress.Text = String.Format($"Attempting to get submission status...[{iStep.ToString}/{iMaxStep.ToString}]")
                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                            System.Windows.Forms.Application.DoEvents()

                            Try

                                myTransaction.EInvoiceGetSubmissionRequestDate = Now
                                myTransaction.EInvoiceGetSubmissionRequestBy = logActionBy
                                myTransaction.EInvoiceGetSubmissionResponseBy = "MyInvois API"

                                ' Polls by the stored submission UID, read when the task runs.
                                Dim myResponse = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetSubmission(myTransaction.EInvoiceSubmissionUUID)).GetAwaiter().GetResult()

                                myTransaction.EInvoiceProcessEndDate = Now
                                myTransaction.EInvoiceGetSubmissionResponseDate = Now

                                If myResponse.RequestBody IsNot Nothing Then
                                    myTransaction.EInvoiceGetSubmissionRequestBody = myResponse.RequestBody
                                End If

                                If myResponse.Body IsNot Nothing Then
                                    myTransaction.EInvoiceGetSubmissionResponseBody = myResponse.Body
                                End If

                                ' A failed HTTP response leaves statuses unchanged, so the next
                                ' attempt polls again.
                                If myResponse.IsSuccessStatusCode = True Then

                                    ' The UID is refreshed from the response, as in the ordinary
                                    ' pass.
                                    myTransaction.EInvoiceSubmissionUUID = myResponse.Data.submissionUid

                                    myTransaction.EInvoiceGetSubmissionOutputDocumentCount = myResponse.Data.documentCount
                                    myTransaction.EInvoiceGetSubmissionOutputOverallStatus = myResponse.Data.overallStatus
                                    myTransaction.EInvoiceGetSubmissionOutputSubmissionUUID = myResponse.Data.submissionUid

                                    ' The overall status from the submission is stored first and
                                    ' then replaced by the document's own status when it is Valid
                                    ' or Invalid.
                                    myTransaction.AcEInvoiceDocumentOverallStatusID = myResponse.Data.overallStatus

                                    ' The last summary decides every stored field when several are
                                    ' returned.
                                    For Each documentSummary In myResponse.Data.documentSummary

                                        If documentSummary.status = "Valid" Then
                                            myTransaction.AcEInvoiceDocumentFlowID = "Validated - Success"
                                            myTransaction.AcEInvoiceDocumentOverallStatusID = documentSummary.status

                                            lblProgress.Text = $"Validated - Success"
                                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            System.Windows.Forms.Application.DoEvents()

                                        ElseIf documentSummary.status = "Invalid" Then
                                            myTransaction.AcEInvoiceDocumentFlowID = "Validated - Failed"
                                            myTransaction.AcEInvoiceDocumentOverallStatusID = documentSummary.status

                                            lblProgress.Text = $"Validated - Failed"
                                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            System.Windows.Forms.Application.DoEvents()

                                        ElseIf documentSummary.status = "Submitted" Then
                                            ' Only the flow changes for Submitted, so the record
                                            ' stays eligible for the next poll.
                                            myTransaction.AcEInvoiceDocumentFlowID = "Accepted"

                                            lblProgress.Text = $"Accepted"
                                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            System.Windows.Forms.Application.DoEvents()

                                        ElseIf documentSummary.status = "Cancelled" Then
                                            ' The overall status is not changed for Cancelled,
                                            ' which keeps the submission-level value.
                                            myTransaction.AcEInvoiceDocumentFlowID = "Cancellation - Success"

                                            lblProgress.Text = $"Cancellation - Success"
                                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                                            System.Windows.Forms.Application.DoEvents()
                                        End If

                                        myTransaction.EInvoiceValidationUUID = documentSummary.uuid ' This will be use for get document details.
                                        ' Falls back to the time of this poll when no parsable
                                        ' validation time is present.
                                        Dim ValidationDate As Date = Now
                                        If IsDate(documentSummary.dateTimeValidated) Then
                                            ValidationDate = Convert.ToDateTime(documentSummary.dateTimeValidated)
                                        End If

                                        myTransaction.EInvoiceValidationDateTime = ValidationDate
                                        myTransaction.EInvoiceValidationDate = ValidationDate.Date
                                        ' The share link is built from the portal URL, the uuid
                                        ' and the long ID, as in the ordinary pass.
                                        myTransaction.EInvoiceValidationLink = $"{myEInvoiceApiManager.InvoicingPortalUrl}/{documentSummary.uuid}/share/{documentSummary.longId}"


                                        If IsDate(documentSummary.dateTimeReceived) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDateTimeReceived = Convert.ToDateTime(documentSummary.dateTimeReceived)
                                        End If

                                        myTransaction.EInvoiceGetSubmissionOutputDocumentUUID = documentSummary.uuid
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = documentSummary.submissionUid
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentLongID = documentSummary.longId
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentInternalID = documentSummary.internalId
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTypeName = documentSummary.typeName
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTypeVersionName = documentSummary.typeVersionName
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentIssuerTIN = documentSummary.issuerTin
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentIssuerName = documentSummary.issuerName
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentReceiverID = documentSummary.receiverId
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentReceiverName = documentSummary.receiverName

                                        If IsDate(documentSummary.dateTimeIssued) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Convert.ToDateTime(documentSummary.dateTimeIssued)
                                        End If

                                        ' The received time is parsed again into the
                                        ' document-level column from the same summary field.
                                        If IsDate(documentSummary.dateTimeReceived) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Convert.ToDateTime(documentSummary.dateTimeReceived)
                                        End If

                                        If IsDate(documentSummary.dateTimeValidated) Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Convert.ToDateTime(documentSummary.dateTimeValidated)
                                        End If


                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTotalSales = documentSummary.totalSales
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTotalDiscount = documentSummary.totalDiscount
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentNetAmount = documentSummary.netAmount
                                        myTransaction.EInvoiceGetSubmissionOutputDocumentTotal = documentSummary.total

                                        myTransaction.EInvoiceGetSubmissionOutputDocumentStatus = documentSummary.status


                                        If IsDate(documentSummary.cancelDateTime) Then
                                            myTransaction.EInvoiceGetSubmissionOutputCancelDateTime = Convert.ToDateTime(documentSummary.cancelDateTime)
                                        End If

                                        If IsDate(documentSummary.rejectRequestDateTime) Then
                                            myTransaction.EInvoiceGetSubmissionOutputRejectRequestDateTime = Convert.ToDateTime(documentSummary.rejectRequestDateTime)
                                        End If

                                        If documentSummary.documentStatusReason IsNot Nothing Then
                                            myTransaction.EInvoiceGetSubmissionOutputDocumentStatusReason = documentSummary.documentStatusReason
                                        End If

                                        myTransaction.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = documentSummary.createdByUserId

                                        ' This status decides whether polling ends at the check
                                        ' below or goes on to the next attempt.
                                        myTransaction.AcEInvoiceDocumentStatusID = documentSummary.status

                                        ' Reasons are fetched inside the attempt and fetched again
                                        ' after the loop by the same uuid.
                                        If documentSummary.status = "Invalid" Then

                                            Try

                                                Dim myResponse2 = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetDocumentDetails(documentSummary.uuid)).GetAwaiter().GetResult()
                                                If myResponse2.IsSuccessStatusCode = True Then
                                                    ' Clearing removes the submit and earlier poll
                                                    ' messages from this record's log.
                                                    logTransMessage.Clear()
                                                    logTransMessage.AppendLine($"Invalid reasons:")

                                                    For Each validationStep In myResponse2.Data.validationResults.validationSteps
                                                        logTransMessage.AppendLine($"Validation Name: {validationStep.name}")
                                                        logTransMessage.AppendLine($"Validation Status: {validationStep.status}")
                                                        If validationStep.error IsNot Nothing Then
                                                            logTransMessage.AppendLine($"Validation Error Code: {validationStep.error.code}")
                                                            logTransMessage.AppendLine($"Validation Error Message: {validationStep.error.message}")
                                                        End If
                                                    Next
                                                End If

                                            Catch ex As Exception
                                                logTransMessage.AppendLine($"Get Document Details error: {ex.Message}")

                                            End Try

                                        End If

                                    Next

                                    ' An empty summary changes no document field. Continue For
                                    ' skips the exit check and the pause below, so the 3000 ms
                                    ' pause is taken here. The Finally still runs first and saves
                                    ' this attempt.
                                    If myResponse.Data.documentSummary.Count = 0 Then
                                        logTransMessage.AppendLine("Get Submission get success response, but with empty document summary returned.")
                                        System.Threading.Tasks.Task.Delay(3000).Wait()
                                        Continue For
                                    End If
                                    ' Added after any invalid reasons, so the log lists the
                                    ' reasons first.
                                    logTransMessage.AppendLine("Get Submission get success response.")
                                    logTransMessage.AppendLine($"Get Submission get success response: Document Status: {myTransaction.AcEInvoiceDocumentStatusID}; Document Overall Status: {myTransaction.AcEInvoiceDocumentOverallStatusID}")

                                Else

                                    ' Failure changes no status, so a pending record keeps
                                    ' polling.
                                    logTransMessage.AppendLine("Get Submission get failed response.")
                                    If myResponse.ErrorResponse IsNot Nothing AndAlso myResponse.ErrorResponse.error IsNot Nothing Then

                                        logTransMessage.AppendLine($"Failed response with error code: {myResponse.ErrorResponse.error.code}; error message: {myResponse.ErrorResponse.error.message}")

                                        myTransaction.EInvoiceGetSubmissionResponseErrorCode = myResponse.ErrorResponse.error.code
                                        myTransaction.EInvoiceGetSubmissionResponseErrorMessage = myResponse.ErrorResponse.error.message
                                        If myResponse.ErrorResponse.error.details IsNot Nothing Then

                                            myTransaction.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                                            ' The error details are serialised as indented JSON
                                            ' into their own column.
                                            myTransaction.EInvoiceGetSubmissionResponseErrorDetails = Newtonsoft.Json.JsonConvert.SerializeObject(myResponse.ErrorResponse.error.details, Newtonsoft.Json.Formatting.Indented)

                                            For Each detail In myResponse.ErrorResponse.error.details
                                                logTransMessage.AppendLine($"Detail Error Code: {detail.code} with Message: {detail.message}")
                                            Next
                                        End If
                                    End If

                                End If

                            Catch ex As Exception
                                ' An exception is logged, and the loop pauses before the next
                                ' attempt.
                                logTransMessage.AppendLine($"Get Submission error: {ex.Message}")

                            Finally

                                ' Each attempt saves the log accumulated so far.
                                myTransaction.EInvoiceProcessLog = logTransMessage.ToString.Trim

                                '------------------------------------------------------------------------------

                                With myTransaction
                                    ' Writes submission-status and summary fields to the
                                    ' consolidate header. The result is not used, and no task log
                                    ' entry is added.
                                    SmartEInvoiceLib.DoAcEInvoiceConsolidateM_GetSubmission_Update(.AcEInvoiceTransactionMID, .AcEInvoiceDocumentFlowID, .AcEInvoiceDocumentStatusID, .AcEInvoiceDocumentOverallStatusID,
                                    .EInvoiceSubmissionUUID,
                                    .EInvoiceValidationUUID,
                                    .EInvoiceValidationDateTime,
                                    .EInvoiceValidationDate,
                                    .EInvoiceValidationLink,
                                    .EInvoiceGetSubmissionRequestDate,
                                    .EInvoiceGetSubmissionRequestBy,
                                    .EInvoiceGetSubmissionRequestBody,
                                    .EInvoiceGetSubmissionResponseDate,
                                    .EInvoiceGetSubmissionResponseBy,
                                    .EInvoiceGetSubmissionResponseBody,
                                    .EInvoiceGetSubmissionResponseIsError,
                                    .EInvoiceGetSubmissionResponseErrorHttpStatusCode,
                                    .EInvoiceGetSubmissionResponseErrorCode,
                                    .EInvoiceGetSubmissionResponseErrorMessage,
                                    .EInvoiceGetSubmissionResponseErrorTarget,
                                    .EInvoiceGetSubmissionResponseErrorDetails,
                                    .EInvoiceGetSubmissionOutputSubmissionUUID,
                                    .EInvoiceGetSubmissionOutputDocumentCount,
                                    .EInvoiceGetSubmissionOutputDateTimeReceived,
                                    .EInvoiceGetSubmissionOutputOverallStatus,
                                    .EInvoiceGetSubmissionOutputDocumentUUID,
                                    .EInvoiceGetSubmissionOutputDocumentSubmissionUUID,
                                    .EInvoiceGetSubmissionOutputDocumentLongID,
                                    .EInvoiceGetSubmissionOutputDocumentInternalID,
                                    .EInvoiceGetSubmissionOutputDocumentTypeName,
                                    .EInvoiceGetSubmissionOutputDocumentTypeVersionName,
                                    .EInvoiceGetSubmissionOutputDocumentIssuerTIN,
                                    .EInvoiceGetSubmissionOutputDocumentIssuerName,
                                    .EInvoiceGetSubmissionOutputDocumentReceiverID,
                                    .EInvoiceGetSubmissionOutputDocumentReceiverName,
                                    .EInvoiceGetSubmissionOutputDocumentDateTimeIssued,
                                    .EInvoiceGetSubmissionOutputDocumentDateTimeReceived,
                                    .EInvoiceGetSubmissionOutputDocumentDateTimeValidated,
                                    .EInvoiceGetSubmissionOutputDocumentTotalSales,
                                    .EInvoiceGetSubmissionOutputDocumentTotalDiscount,
                                    .EInvoiceGetSubmissionOutputDocumentNetAmount,
                                    .EInvoiceGetSubmissionOutputDocumentTotal,
                                    .EInvoiceGetSubmissionOutputDocumentStatus,
                                    .EInvoiceGetSubmissionOutputCancelDateTime,
                                    .EInvoiceGetSubmissionOutputRejectRequestDateTime,
                                    .EInvoiceGetSubmissionOutputDocumentStatusReason,
                                    .EInvoiceGetSubmissionOutputDocumentCreatedByUserID,
                                    .EInvoiceProcessLog,
                                    .EInvoiceProcessBy,
                                    .EInvoiceProcessName,
                                    .EInvoiceProcessStartDate,
                                    .EInvoiceProcessEndDate,
                                    myDBConnection)
                                End With

                            End Try
                        End If

                        ' Valid or Invalid stops polling, including a status already Invalid from
                        ' a failed or rejected submit, with no pause.
                        If myTransaction.AcEInvoiceDocumentStatusID = "Valid" Or
                           myTransaction.AcEInvoiceDocumentStatusID = "Invalid" Then

                            Exit For
                        End If

                        ' A blocking 3000 ms pause with no repaint. Three pending attempts mean
                        ' 9000 ms of pauses for one record.
                        System.Threading.Tasks.Task.Delay(3000).Wait()

                    Next

                    ' This runs once after polling found the document Invalid; a failed or rejected
                    ' submission's flow keeps it from running. It uses the summary uuid.
                    If myTransaction.AcEInvoiceDocumentStatusID = "Invalid" AndAlso myTransaction.AcEInvoiceDocumentFlowID = "Validated - Failed" Then

                        Try

                            lblProgress.Text = String.Format($"Getting Invalid Document reason...")
                            DoAddLog_InvokeIfRequired(lblProgress.Text)
                            System.Windows.Forms.Application.DoEvents()

                            ' Fetches details by the uuid of the last summary, the same document
                            ' already looked up during polling.
                            Dim myResponse2 = Task.Run(Function() myEInvoiceApiManager.myAPIClient.GetDocumentDetails(myTransaction.EInvoiceValidationUUID)).GetAwaiter().GetResult()
                            If myResponse2.IsSuccessStatusCode = True Then
                                logTransMessage.Clear()
                                logTransMessage.AppendLine($"Invalid reasons:")

                                For Each validationStep In myResponse2.Data.validationResults.validationSteps
                                    logTransMessage.AppendLine($"Validation Name: {validationStep.name}")
                                    logTransMessage.AppendLine($"Validation Status: {validationStep.status}")
                                    If validationStep.error IsNot Nothing Then
                                        logTransMessage.AppendLine($"Validation Error Code: {validationStep.error.code}")
                                        logTransMessage.AppendLine($"Validation Error Message: {validationStep.error.message}")
                                    End If
                                Next
                            End If

                        Catch ex As Exception
                            logTransMessage.AppendLine($"Get Document Details error: {ex.Message}")

                        Finally
                            ' Stored without trimming, unlike the poll and submit saves.
                            myTransaction.EInvoiceProcessLog = logTransMessage.ToString
                            With myTransaction
                                ' Saves only the process log and metadata on the consolidate
                                ' header. The statuses saved by the last poll stay as they were.
                                SmartEInvoiceLib.DoAcEInvoiceConsolidateM_GetDocumentDetails_Update(.AcEInvoiceTransactionMID,
                                    .EInvoiceProcessLog,
                                    .EInvoiceProcessBy,
                                    .EInvoiceProcessName,
                                    .EInvoiceProcessStartDate,
                                    .EInvoiceProcessEndDate,
                                    myDBConnection)
                            End With

                        End Try

                    End If

                Next

                ' Reported once the loop ends, whatever the individual records' outcomes.
                lblProgress.Text = $"Submit Document process completed."
                DoAddLog_InvokeIfRequired(lblProgress.Text)
                System.Windows.Forms.Application.DoEvents()


            Else
                ' Separates a refused login from a configuration that is not ready.
                Throw New Exception(If(myEInvoiceApiManager.IsReadyToUse, "Login to LHDN portal was refused.", "Your e-Invoice configuration not ready for the process."))
            End If

        Catch ex As Exception
            logTransStatus = False
            ' Any error caught here is shown with the login-failure wording and the store ID,
            ' including errors from the queries or record work.
            lblProgress.Text = $"Failed to login to LHDN portal. Please ensure credential is correct or try again later.{vbCrLf}Store ID: {myEInvoiceApiManager.AcEInvoiceStoreID}{vbCrLf}{vbCrLf}Message: {ex.Message}"
            DoAddLog_InvokeIfRequired(lblProgress.Text)
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
            System.Windows.Forms.Application.DoEvents()
            logTransEnd = Now
            ' The failure entry's duration runs from the start of this pass. Its description holds
            ' the last submitted record's message, or is empty if none was submitted.
            AddToTaskLog(logTransStartDateText, logTransIdx, logTransStatus, logTransDescr, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, logTransStart, logTransEnd, Convert.ToInt64(((logTransEnd - logTransStart).TotalMilliseconds)))
        End Try

    End Sub

End Class

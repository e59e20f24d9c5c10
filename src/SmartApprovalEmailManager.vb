' Queues approval e-mails for Purchase Order documents, then sends the pending ones with the
' document's report rendered to PDF. ProcessApprovalEmail opens one SQL connection, runs
' scheduling before sending, and passes that connection to every step. Scheduling turns each
' task's documents into a header row, one detail row and a set of stored report queries, written
' in one transaction per document. Sending re-runs the stored queries into a DataSet, renders the
' report format to a temporary PDF, and delivers it by OAuth 2.0, a service API or plain SMTP
' according to the company email setting. It then records SUCCESS, FAILED or ABORT on the detail
' row, while errors collect in SyncErrorLog and progress goes to the optional UI controls.
Imports MailBee.Mime
Imports MailBee.SmtpMail
Imports MailBee.Security
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors

''' <summary>
''' A single instance keeps its cached email settings for its whole lifetime, so setting changes
''' made in the database after the first lookup are not seen by a reused instance.
''' </summary>
Public Class SmartApprovalEmailManager

  ' Approval e-mails are generated per document and rendered through the task's report format.
  ' Each e-mail is queued in AcApprovalEmailScheduleM / AcApprovalEmailScheduleD, and its report data
  ' source queries are kept in AcApprovalEmailScheduleDReportQuery.

  Private Const FProcessBy As String = "PROCESS MANAGER"
  ''' <summary>
  ''' Passed to the pending-email procedure and shown as the limit in failure logs; a row whose
  ''' EmailRetrySendCount is 1 before a failed send is logged as attempt 2 of 3.
  ''' </summary>
  Private Const FMaxRetrySendCount As Integer = 3

  ' Supported approval types (AcApprovalTypeID).
  Public Const ApprovalType_PurchaseOrder As String = "Purchase Order Approval"
  ' Report object used to resolve the report stored procedures.
  Private Const FReportObjectID_PurchaseOrder As String = "ims71250AcSupPurchaseOrderM"

  ' Report data source query (partially bound + raw).
  Private Class ReportQuery
    ''' <summary>
    ''' Becomes the DataTable name when the report is rendered, so it is the name the report format
    ''' binds its data to.
    ''' </summary>
    Public Property DataSourceName As String
    ''' <summary>
    ''' EXEC text with every argument embedded as a literal; this is the text executed when the
    ''' report is rendered.
    ''' </summary>
    Public Property DataSourceQuery As String
    ''' <summary>
    ''' The same EXEC with variable placeholders; it is stored with the schedule but this class
    ''' never executes it.
    ''' </summary>
    Public Property DataSourceQueryRaw As String
  End Class

  ' Progress and log controls, set by the Process Manager.
  Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
  ''' <summary>
  ''' Like pbarMaster and mmProcessLog, this may be left Nothing; every use checks for it, so the
  ''' manager can run with no UI attached.
  ''' </summary>
  Public Property lblProgress As DevExpress.XtraEditors.LabelControl
  Public Property mmProcessLog As DevExpress.XtraEditors.MemoEdit

  ' Error log
  Public Property SyncErrorLog As System.Text.StringBuilder

  ''' <summary>
  ''' Only its connection string is read; each run opens its own SqlConnection from it.
  ''' </summary>
  Private ReadOnly myDBConnection As AcDBConnection
  ' Cached per company/email-setting
  Private ReadOnly myEmailSettings As New Dictionary(Of String, AcCompanyEmailSetting)

  ' Constructor
  Public Sub New(paramAcDBConnection As AcDBConnection)
    myDBConnection = paramAcDBConnection
    ' Also recreated in ProcessApprovalEmail if a caller has set it to Nothing, so the appends
    ' made during a run always have a builder.
    SyncErrorLog = New System.Text.StringBuilder
  End Sub

  ''' <summary>
  ''' Entry point. Scheduling runs before sending on the same open connection, so documents
  ''' scheduled in this call can already be among the pending rows the send step reads. An exception
  ''' escaping either step stops the run and is only recorded in SyncErrorLog.
  ''' </summary>
  Public Sub ProcessApprovalEmail()
    If SyncErrorLog Is Nothing Then SyncErrorLog = New System.Text.StringBuilder
    Try
      Using oConnect As New SqlConnection(myDBConnection.DBConnectionString)
        oConnect.Open()
        ' Per-document errors are caught inside, so an exception reaching the outer Catch comes
        ' from reading the task list or from logging.
        DoScheduleApprovalEmail(oConnect)
        ' Each pending row is caught individually inside as well, so one bad e-mail does not stop
        ' the others.
        DoSendScheduledApprovalEmail(oConnect)
      End Using
    Catch ex As Exception
      SyncErrorLog.AppendLine(ex.Message)
    Finally
      ' Runs even after an error, so the bar always ends at 100 of 100 with "Process Completed",
      ' whatever the outcome.
      DoSetProgress(100, 100, "Process Completed")
    End Try
  End Sub

  ' Schedule Approval Email.
  ' Reads the Approval Email Tasks and schedules one e-mail for each document of each task.
  Private Sub DoScheduleApprovalEmail(oConnect As SqlConnection)
    ' Counts documents whose rows were committed, including those preset to ABORT for lacking a
    ' recipient.
    Dim intScheduled As Integer = 0
    ' Both filters are passed as empty strings. The returned rows must carry every task column
    ' read here and in DoScheduleDocument: IDs, type, user, email setting and message, CC/BCC,
    ' object, report format, subject and bodies.
    Dim oDT_Task As DataTable = DoExecSQL("EXEC pfSmartApprovalEmail_SelectTask @AcApprovalTypeID, @AcCompanyID", oConnect,
                                          New SqlParameter("@AcApprovalTypeID", String.Empty),
                                          New SqlParameter("@AcCompanyID", String.Empty))
    For Each oRow_Task As DataRow In oDT_Task.Rows
      Dim strTaskID As String = oRow_Task("AcApprovalEmailMID").ToString
      Dim strApprovalTypeID As String = oRow_Task("AcApprovalTypeID").ToString
      ' The outer Try isolates tasks: a failure reading one task's documents is logged and the
      ' next task still runs.
      Try
        ' Only Purchase Order approvals are supported.
        If Not strApprovalTypeID.Equals(ApprovalType_PurchaseOrder) Then
          ' The type text must match exactly and case-sensitively; any other type goes to the
          ' process log, not to SyncErrorLog.
          DoAddLog(String.Format("Approval Email Task {0}: approval type [{1}] is not supported, skipped.", strTaskID, strApprovalTypeID))
          Continue For
        End If
        ' Each document row supplies its own company, recipient and document fields, while the
        ' task row supplies the message, format and sender settings.
        Dim oDT_Document As DataTable = DoExecSQL("EXEC pfSmartApprovalEmail_SelectTaskDocument @AcApprovalEmailMID", oConnect,
                                                  New SqlParameter("@AcApprovalEmailMID", strTaskID))
        Dim intCounter As Integer = 0
        For Each oRow_Document As DataRow In oDT_Document.Rows
          intCounter += 1
          ' Position is the count finished before this one, so three documents show positions 0, 1
          ' and 2 while each is being written.
          DoSetProgress(intCounter - 1, oDT_Document.Rows.Count, String.Format("Schedule approval email {0}: {1} [{2}/{3}]", strTaskID, oRow_Document("DocumentNumber"), intCounter, oDT_Document.Rows.Count))
          ' A failure on one document leaves its rows unwritten, because its transaction is never
          ' committed, and the loop moves on to the next document.
          Try
            DoScheduleDocument(oRow_Task, oRow_Document, oConnect)
            intScheduled += 1
          Catch ex As Exception
            SyncErrorLog.AppendLine(String.Format("Approval Email Task {0}: {1} {2} could not be scheduled: {3}", strTaskID, oRow_Document("DocumentType"), oRow_Document("DocumentNumber"), ex.Message))
          End Try
        Next
      Catch ex As Exception
        SyncErrorLog.AppendLine(String.Format("Approval Email Task {0}: {1}", strTaskID, ex.Message))
      End Try
    Next
    DoAddLog(String.Format("Approval email: {0} document(s) scheduled", intScheduled))
  End Sub

  ' Write one document's schedule (AcApprovalEmailScheduleM/D and its report queries).
  Private Sub DoScheduleDocument(oRowTask As DataRow, oRowDocument As DataRow, paramConnection As SqlConnection)
    Dim strAcCompanyID As String = oRowDocument("AcCompanyID").ToString
    Dim strDocumentNumber As String = oRowDocument("DocumentNumber").ToString
    Dim strAcUserID As String = oRowTask("AcUserID").ToString
    ' The time part is dropped so the report date range built later covers the whole document day.
    Dim datDocumentDate As Date = Convert.ToDateTime(oRowDocument("DocumentDate")).Date
    ' One timestamp is shared by every row written for this document, so header, detail and
    ' queries carry the same CreateDate.
    Dim datNow As Date = Now
    ' Only trimmed entries containing "@" survive, so a recipient field with no such entry yields
    ' an empty array and the ABORT preset below.
    Dim strEmailTo() As String = DoSplitEmailAddresses(oRowDocument("Email_TO").ToString)
    ' Preset a Not sent (ABORT) status when the document has no valid recipient address.
    Dim strStatus As String = If(strEmailTo.Length = 0, "ABORT", "SCHEDULED")
    ' The log line names the card and echoes the raw Email_TO, so the rejected value can be seen
    ' on the row later.
    Dim strMessage As String = If(strEmailTo.Length = 0,
                                  String.Format("{0} Not sent: {1} has no valid email address ({2}).", datNow.ToString("yyyy-MM-dd HH:mm:ss"), oRowDocument("DocumentCardID"), oRowDocument("Email_TO")),
                                  String.Empty)
    ' Prepare the report data-source queries.
    Dim oListQuery As List(Of ReportQuery) = DoBuildReportQuery_PurchaseOrder(strDocumentNumber, datDocumentDate, strAcCompanyID, strAcUserID, paramConnection)
    ' New GUID text keys; the detail row and every query row point back to this header ID.
    Dim strScheduleMID As String = System.Guid.NewGuid.ToString
    Dim strScheduleDID As String = System.Guid.NewGuid.ToString

    ' The report queries are built before this point because DoExecSQL attaches no transaction,
    ' and SqlClient refuses such a command while a transaction is pending on the same connection.
    ' If any insert throws, Commit is never reached and disposing the transaction rolls back
    ' header, detail and queries together.
    Using oTransaction As SqlTransaction = paramConnection.BeginTransaction
      ' Header.
      Dim strSQL_M As New System.Text.StringBuilder
      ' The schedule window is today only, since ScheduleDateFrom and ScheduleDateTo both get
      ' @Today; IsActive is fixed to 'Y' and Stamp starts at 0.
      strSQL_M.AppendLine("INSERT INTO AcApprovalEmailScheduleM (AcApprovalEmailScheduleMID, AcApprovalEmailMID, AcApprovalTypeID, ApprovalDocumentNumber, AcLocationID, DocumentSource, DocumentType, DocumentDate, DocumentCardID, DocumentNumber, ReferenceNumber, IsActive, AcCompanyID,")
      strSQL_M.AppendLine("  AcCompanyEmailSettingID, AcCompanyEmailMessageID, Email_TO, Email_CC, Email_BCC, AcObjectID, AcReportFormatID, ScheduleDateFrom, ScheduleDateTo, AcUserID, CreateBy, CreateDate, EditBy, EditDate, Stamp)")
      strSQL_M.AppendLine("VALUES (@AcApprovalEmailScheduleMID, @AcApprovalEmailMID, @AcApprovalTypeID, @ApprovalDocumentNumber, @AcLocationID, @DocumentSource, @DocumentType, @DocumentDate, @DocumentCardID, @DocumentNumber, @ReferenceNumber, 'Y', @AcCompanyID,")
      strSQL_M.AppendLine("  @AcCompanyEmailSettingID, @AcCompanyEmailMessageID, @Email_TO, @Email_CC, @Email_BCC, @AcObjectID, @AcReportFormatID, @Today, @Today, @AcUserID, @ProcessBy, @Now, @ProcessBy, @Now, 0)")
      ' Email_TO is stored from the filtered list rejoined with ", ", so entries without "@" are
      ' dropped from the stored value too. CC and BCC are stored exactly as the task has them, and
      ' ReferenceNumber is cut to 100 characters.
      DoExecNonQuery(strSQL_M.ToString, paramConnection, oTransaction,
                     New SqlParameter("@AcApprovalEmailScheduleMID", strScheduleMID),
                     New SqlParameter("@AcApprovalEmailMID", oRowTask("AcApprovalEmailMID").ToString),
                     New SqlParameter("@AcApprovalTypeID", oRowTask("AcApprovalTypeID").ToString),
                     New SqlParameter("@ApprovalDocumentNumber", oRowDocument("ApprovalDocumentNumber").ToString),
                     New SqlParameter("@AcLocationID", oRowDocument("AcLocationID").ToString),
                     New SqlParameter("@DocumentSource", oRowDocument("DocumentSource").ToString),
                     New SqlParameter("@DocumentType", oRowDocument("DocumentType").ToString),
                     New SqlParameter("@DocumentDate", SqlDbType.DateTime) With {.Value = datDocumentDate},
                     New SqlParameter("@DocumentCardID", oRowDocument("DocumentCardID").ToString),
                     New SqlParameter("@DocumentNumber", strDocumentNumber),
                     New SqlParameter("@ReferenceNumber", DoLeft(oRowDocument("ReferenceNumber").ToString, 100)),
                     New SqlParameter("@AcCompanyID", strAcCompanyID),
                     New SqlParameter("@AcCompanyEmailSettingID", oRowTask("AcCompanyEmailSettingID").ToString),
                     New SqlParameter("@AcCompanyEmailMessageID", oRowTask("AcCompanyEmailMessageID").ToString),
                     New SqlParameter("@Email_TO", SqlDbType.NVarChar, -1) With {.Value = String.Join(", ", strEmailTo)},
                     New SqlParameter("@Email_CC", SqlDbType.NVarChar, -1) With {.Value = oRowTask("Email_CC").ToString},
                     New SqlParameter("@Email_BCC", SqlDbType.NVarChar, -1) With {.Value = oRowTask("Email_BCC").ToString},
                     New SqlParameter("@AcObjectID", oRowTask("AcObjectID").ToString),
                     New SqlParameter("@AcReportFormatID", oRowTask("AcReportFormatID").ToString),
                     New SqlParameter("@Today", SqlDbType.DateTime) With {.Value = datNow.Date},
                     New SqlParameter("@AcUserID", strAcUserID),
                     New SqlParameter("@ProcessBy", FProcessBy),
                     New SqlParameter("@Now", SqlDbType.DateTime) With {.Value = datNow})
      ' Detail: the document and one report (format).
      Dim strSQL_D As New System.Text.StringBuilder
      ' One detail per header: ItemNo and ItemDisplaySeq are both 1, and the send step later
      ' passes the row's ItemNo back to fetch the stored queries.
      strSQL_D.AppendLine("INSERT INTO AcApprovalEmailScheduleD (AcApprovalEmailScheduleDID, AcApprovalEmailScheduleMID, ItemNo, ItemDisplaySeq, AcCompanyID, ScheduleDate, ScheduleDateTime, Report_AsAtDate, Report_DateFrom, Report_DateTo,")
      strSQL_D.AppendLine("  FileNameAttachment, FileIsPasswordProtected, EmailSubject, EmailMessageBodyMode, EmailMessageBodyPlainText, EmailMessageBodyHTML, EmailProcessStatus, EmailProcessMethod, EmailProcessDate, EmailProcessDateTime, EmailProcessLog,")
      strSQL_D.AppendLine("  EmailRetrySendCount, CreateBy, CreateDate, EditBy, EditDate, Stamp, EnableEmailSendWithEmptyData)")
      ' The as-at date and both ends of the report date range are all the document date.
      strSQL_D.AppendLine("VALUES (@AcApprovalEmailScheduleDID, @AcApprovalEmailScheduleMID, 1, 1, @AcCompanyID, @Today, @Now, @DocumentDate, @DocumentDate, @DocumentDate,")
      ' Attachments are not password protected, the method is 'AUTO', and
      ' EnableEmailSendWithEmptyData is written as 'N', so an empty MasterData blocks the send of
      ' schedules created here.
      strSQL_D.AppendLine("  @FileNameAttachment, 'N', @EmailSubject, @EmailMessageBodyMode, @EmailMessageBodyPlainText, @EmailMessageBodyHTML, @EmailProcessStatus, 'AUTO', @EmailProcessDate, @EmailProcessDateTime, @EmailProcessLog,")
      strSQL_D.AppendLine("  0, @ProcessBy, @Now, @ProcessBy, @Now, 0, 'N')")
      ' Process date and time are filled only for the ABORT preset; a SCHEDULED row keeps them
      ' NULL until it is processed.
      Dim blnNotSent As Boolean = strStatus.Equals("ABORT")
      ' The subject is cut to 512 characters, and the attachment name, made from the sanitised
      ' document number plus ".pdf", is cut to 100.
      DoExecNonQuery(strSQL_D.ToString, paramConnection, oTransaction,
                     New SqlParameter("@AcApprovalEmailScheduleDID", strScheduleDID),
                     New SqlParameter("@AcApprovalEmailScheduleMID", strScheduleMID),
                     New SqlParameter("@AcCompanyID", strAcCompanyID),
                     New SqlParameter("@Today", SqlDbType.DateTime) With {.Value = datNow.Date},
                     New SqlParameter("@Now", SqlDbType.DateTime) With {.Value = datNow},
                     New SqlParameter("@DocumentDate", SqlDbType.DateTime) With {.Value = datDocumentDate},
                     New SqlParameter("@FileNameAttachment", DoLeft(DoFileName(strDocumentNumber) & ".pdf", 100)),
                     New SqlParameter("@EmailSubject", SqlDbType.NVarChar, 512) With {.Value = DoLeft(oRowTask("EmailSubject").ToString, 512)},
                     New SqlParameter("@EmailMessageBodyMode", oRowTask("EmailMessageBodyMode").ToString),
                     New SqlParameter("@EmailMessageBodyPlainText", SqlDbType.NVarChar, -1) With {.Value = oRowTask("EmailMessageBodyPlainText").ToString},
                     New SqlParameter("@EmailMessageBodyHTML", SqlDbType.NVarChar, -1) With {.Value = oRowTask("EmailMessageBodyHTML").ToString},
                     New SqlParameter("@EmailProcessStatus", strStatus),
                     New SqlParameter("@EmailProcessDate", SqlDbType.DateTime) With {.Value = If(blnNotSent, CType(datNow.Date, Object), DBNull.Value)},
                     New SqlParameter("@EmailProcessDateTime", SqlDbType.DateTime) With {.Value = If(blnNotSent, CType(datNow, Object), DBNull.Value)},
                     New SqlParameter("@EmailProcessLog", SqlDbType.NVarChar, -1) With {.Value = strMessage},
                     New SqlParameter("@ProcessBy", FProcessBy))
      ' Report data sources (AcApprovalEmailScheduleDReportQuery), 1-based ItemDisplaySeq.
      Dim intDisplaySeq As Integer = 0
      For Each oReportQuery As ReportQuery In oListQuery
        ' The sequence follows list order: ReportParams is 1, the seven fixed sources are 2 to 8,
        ' and any custom sources follow.
        intDisplaySeq += 1
        ' The same bound text fills both DataSourceQuery and DataSourceQueryPartialBinded; ItemNo
        ' stays 1 to match the single detail row.
        Dim strSQL_Q As String = "INSERT INTO AcApprovalEmailScheduleDReportQuery (AcApprovalEmailScheduleDReportQueryID, AcApprovalEmailScheduleMID, ItemNo, ItemDisplaySeq, DataSourceName, DataSourceQuery, DataSourceQueryPartialBinded, DataSourceQueryRaw, AcCompanyID, CreateBy, CreateDate, EditBy, EditDate, Stamp) " &
                                 "VALUES (@ID, @AcApprovalEmailScheduleMID, 1, @ItemDisplaySeq, @DataSourceName, @DataSourceQuery, @DataSourceQuery, @DataSourceQueryRaw, @AcCompanyID, @ProcessBy, @Now, @ProcessBy, @Now, 0)"
        DoExecNonQuery(strSQL_Q, paramConnection, oTransaction,
                       New SqlParameter("@ID", System.Guid.NewGuid.ToString),
                       New SqlParameter("@AcApprovalEmailScheduleMID", strScheduleMID),
                       New SqlParameter("@ItemDisplaySeq", CType(intDisplaySeq, Object)),
                       New SqlParameter("@DataSourceName", oReportQuery.DataSourceName),
                       New SqlParameter("@DataSourceQuery", SqlDbType.NVarChar, -1) With {.Value = oReportQuery.DataSourceQuery},
                       New SqlParameter("@DataSourceQueryRaw", SqlDbType.NVarChar, -1) With {.Value = oReportQuery.DataSourceQueryRaw},
                       New SqlParameter("@AcCompanyID", strAcCompanyID),
                       New SqlParameter("@ProcessBy", FProcessBy),
                       New SqlParameter("@Now", SqlDbType.DateTime) With {.Value = datNow})
      Next
      ' Header, detail and all query rows become visible together only here.
      oTransaction.Commit()
    End Using
  End Sub

  ' Build the report data-source queries for a Purchase Order (document number + date), one per data
  ' section, all carrying the same single-document filter. When the company uses custom report queries,
  ' the stored procedure per data source is resolved through [pfGetAcReportQuery] and the object's custom
  ' data sources are added.
  Private Function DoBuildReportQuery_PurchaseOrder(paramDocumentNumber As String, paramDocumentDate As Date, paramAcCompanyID As String, paramAcUserID As String, paramConnection As SqlConnection) As List(Of ReportQuery)
    ' The first entry is a plain SELECT rather than a procedure call, giving the report an empty
    ' filter string and a range whose two ends are the document date at midnight.
    Dim oListQuery As New List(Of ReportQuery)

    ' Report parameters data source (date range = the Purchase Order date).
    oListQuery.Add(New ReportQuery() With {
      .DataSourceName = "ReportParams",
      .DataSourceQuery = String.Format("SELECT CAST(N'' AS NVARCHAR(100)) AS FilterString, CAST({0} AS DATETIME) AS DateFrom, CAST({0} AS DATETIME) AS DateTo FROM AcUtilDual", DoSqlDate(paramDocumentDate)),
      .DataSourceQueryRaw = "SELECT CAST(N'' AS NVARCHAR(100)) AS FilterString, CAST(@DateFrom AS DATETIME) AS DateFrom, CAST(@DateTo AS DATETIME) AS DateTo FROM AcUtilDual"})

    ' Single-document filter shared by every data source below.
    Dim strFilterCriteria_Q As String = String.Format("AcSupPurchaseOrderMID BETWEEN {0} AND {0}", DoSqlString(paramDocumentNumber))

    ' Custom report queries enabled for this company?
    Dim blnIsEnableCustomQuery As Boolean = DoExecSQL("SELECT ISNULL(EnableReportCustomQuery, 'N') AS EnableReportCustomQuery FROM AcCompanySystemSetting WHERE AcCompanyID = @AcCompanyID", paramConnection,
                                                      New SqlParameter("@AcCompanyID", paramAcCompanyID)).Rows.Cast(Of DataRow).Any(Function(r) r(0).ToString.Equals("Y"))

    ' Data source name, default stored procedure, with @AcUserID (Y/N).
    For Each oQuery As String() In {
      New String() {"MasterData", "pfims71250AcSupPurchaseOrderM", "Y"},
      New String() {"DetailData", "pfims71250AcSupPurchaseOrderD", "Y"},
      New String() {"ArticleMasterData", "pfims71250AcSupPurchaseOrderDArticleMaster", "N"},
      New String() {"ArticleSummaryData", "pfims71250AcSupPurchaseOrderDArticle", "N"},
      New String() {"GSTSummaryData", "pfims71250AcSupPurchaseOrderMGSTSummary", "Y"},
      New String() {"OpticalLensData", "pfims71250AcSupPurchaseOrderDOpticalLens", "Y"},
      New String() {"OpticalContactLensData", "pfims71250AcSupPurchaseOrderDOpticalContactLens", "Y"}
    }
      ' Each entry holds the data source name, the default procedure name, and "Y" or "N" for
      ' whether @AcUserID and the purchase-group flag are appended.
      Dim strStoredProcName As String = oQuery(1)
      ' With custom queries off, the default names are used as they stand; with them on, each name
      ' is looked up per data source and may be replaced.
      If blnIsEnableCustomQuery Then strStoredProcName = GetReportStoredProcName(FReportObjectID_PurchaseOrder, oQuery(0), strStoredProcName, paramConnection)
      ' Every source gets the same single-document filter string built above, so all sections
      ' describe the same document.
      oListQuery.Add(DoReportQuery_ReportStoredProc(oQuery(0), strStoredProcName, oQuery(2).Equals("Y"), strFilterCriteria_Q, paramDocumentDate, paramAcCompanyID, paramAcUserID))
    Next

    ' Custom report data sources (only when custom report queries are enabled).
    If blnIsEnableCustomQuery Then
      ' Custom data sources always get the user arguments, because True is passed for the user
      ' flag.
      For Each oRow As DataRow In GetReportCustomDataSource(FReportObjectID_PurchaseOrder, paramConnection).Rows
        oListQuery.Add(DoReportQuery_ReportStoredProc(oRow("DataSourceName").ToString, oRow("CustomQueryName").ToString, True, strFilterCriteria_Q, paramDocumentDate, paramAcCompanyID, paramAcUserID))
      Next
    End If

    ' The list always holds at least eight entries: ReportParams and the seven fixed sources.
    Return oListQuery
  End Function

  ' Build one stored procedure query pair (partially bound + raw) bound to a single-document filter and the
  ' document date, always with @AcCompanyID and, when requested, @AcUserID.
  Private Shared Function DoReportQuery_ReportStoredProc(paramDataSourceName As String, paramStoredProcName As String, paramIsWithUser As Boolean,
                                                         paramFilterCriteria As String, paramDocumentDate As Date, paramAcCompanyID As String, paramAcUserID As String) As ReportQuery
    ' Doubling "]" keeps a name containing a bracket inside one quoted identifier; a name a]b
    ' becomes [a]]b].
    Dim strQueryHead As String = String.Format("EXEC [{0}] ", paramStoredProcName.Replace("]", "]]"))
    ' Raw (with variables).
    Dim strQueryRaw As String = strQueryHead & "@FilterCriteria, @IsFiltered, @SupplierFilter, @SupplierIsFiltered, @AccessibleLocationFilter, @AccessibleLocationIsFiltered, @DateFrom, @DateTo, @AcCompanyID"
    ' Partially binded.
    Dim strQueryBinded As String = strQueryHead & String.Join(", ", New String() {
      DoSqlString(paramFilterCriteria), "N'Y'", "N''", "N'N'", "N''", "N'N'",
      DoSqlDate(paramDocumentDate), DoSqlDate(paramDocumentDate.AddDays(1).AddSeconds(-1)), DoSqlString(paramAcCompanyID)})
    ' The literals line up by position with the raw names: the filter with IsFiltered 'Y', empty
    ' supplier and location filters each flagged 'N', then DateFrom, DateTo and company. DateTo is
    ' one second before the next midnight, so a date at 00:00:00 gives a range ending 23:59:59 the
    ' same day.
    If paramIsWithUser Then
      ' Both forms gain the user and a purchase-group flag fixed to 'N', keeping the raw and bound
      ' argument lists the same length.
      strQueryRaw &= ", @AcUserID, @IsFilteredPurchaseGroup"
      strQueryBinded &= ", " & DoSqlString(paramAcUserID) & ", N'N'"
    End If
    ' The filter is quoted twice. Document number PO1 first becomes AcSupPurchaseOrderMID BETWEEN
    ' N'PO1' AND N'PO1', which DoSqlString then wraps as N'AcSupPurchaseOrderMID BETWEEN N''PO1''
    ' AND N''PO1'''.
    Return New ReportQuery() With {.DataSourceName = paramDataSourceName, .DataSourceQuery = strQueryBinded, .DataSourceQueryRaw = strQueryRaw}
  End Function

  ' Resolve the data-source stored procedure name from the object's report queries; falls back to the
  ' name given if none is found.
  Private Function GetReportStoredProcName(paramAcObjectID As String, paramDataSourceName As String, paramDefaultStoredProcName As String, paramConnection As SqlConnection) As String
    Dim strStoredProcName As String = paramDefaultStoredProcName
    ' Only the first returned row is used; any further rows are ignored.
    Dim oDT As DataTable = DoExecSQL("EXEC pfGetAcReportQuery @AcObjectID, @DataSourceName", paramConnection,
                                     New SqlParameter("@AcObjectID", paramAcObjectID),
                                     New SqlParameter("@DataSourceName", paramDataSourceName))
    If oDT.Rows.Count > 0 Then
      ' IsCustom must be exactly 'Y' to pick the custom procedure name; any other value picks the
      ' system name.
      If oDT.Rows(0)("IsCustom").ToString.Equals("Y") Then
        strStoredProcName = oDT.Rows(0)("CustomQueryName").ToString
      Else
        strStoredProcName = oDT.Rows(0)("SystemQueryName").ToString
      End If
    End If
    ' An empty or NULL name in the chosen column also falls back, so the result is never empty
    ' when a default is given.
    If String.IsNullOrEmpty(strStoredProcName) Then strStoredProcName = paramDefaultStoredProcName
    Return strStoredProcName
  End Function

  ' Fetch the custom report data sources defined against the object.
  Private Function GetReportCustomDataSource(paramAcObjectID As String, paramConnection As SqlConnection) As DataTable
    ' The rows must have DataSourceName and CustomQueryName columns, which the Purchase Order
    ' builder reads.
    Return DoExecSQL("EXEC pfGetAcReportQueryByObjectID_CustomDataSource @AcObjectID", paramConnection,
                     New SqlParameter("@AcObjectID", paramAcObjectID))
  End Function

  ' Send Scheduled Approval Email: pick up the pending schedules, render the report PDF, send the e-mail
  ' and update the record.
  Private Sub DoSendScheduledApprovalEmail(oConnect As SqlConnection)
    ' Tallies for the summary line written after the loop.
    Dim intSent As Integer = 0
    Dim intFailed As Integer = 0
    Dim intNotSent As Integer = 0
    ' The procedure receives the process name and the retry limit, and it decides which rows come
    ' back. Each row must carry the schedule, task and document columns read here, in
    ' DoSendApprovalEmail and in DoRenderReportPdf, including IsTaskActive, IsDocumentExists,
    ' IsDocumentCancel and ReportFormat.
    Dim oDT_Pending As DataTable = DoExecSQL("EXEC pfGetPendingScheduledApprovalEmail @EmailProcessBy, @MaxRetrySendCount", oConnect,
                                             New SqlParameter("@EmailProcessBy", FProcessBy),
                                             New SqlParameter("@MaxRetrySendCount", CType(FMaxRetrySendCount, Object)))
    Dim intTotal As Integer = oDT_Pending.Rows.Count
    Dim intCounter As Integer = 0
    For Each oRow As DataRow In oDT_Pending.Rows
      intCounter += 1
      Dim strDocument As String = String.Format("{0} {1}", oRow("DocumentType"), oRow("DocumentNumber"))
      ' The position is the count of rows finished, so the bar trails the row being sent by one.
      DoSetProgress(intCounter - 1, intTotal, String.Format("Send approval email {0} / {1}: {2}", intCounter, intTotal, strDocument))
      Try
        ' This call also writes the SUCCESS update, so a row counts as sent only after its record
        ' has been updated.
        DoSendApprovalEmail(oRow, oConnect)
        intSent += 1
        DoAddLog(String.Format("{0} emailed to {1} ({2})", strDocument, oRow("DocumentCardID"), oRow("Email_TO")))
      Catch ex As ApprovalEmailAbortException
        ' Not sent (reason kept in the log).
        intNotSent += 1
        ' The retry count is left unchanged for an abort, and the reason is appended to the row's
        ' log with a "Not sent: " prefix.
        DoUpdateEmailSchedule_Status(oRow("AcApprovalEmailScheduleDID").ToString, "ABORT", False, "Not sent: " & ex.Message, oConnect)
        DoAddLog(String.Format("{0} not emailed: {1}", strDocument, ex.Message))
      Catch ex As Exception
        ' Send or setup error: retried next cycle up to the max retry count.
        intFailed += 1
        ' The value is read from the row before the update below, so one is added to show the
        ' attempt just made; a row at 0 is logged as attempt 1 of 3.
        Dim intRetry As Integer = Convert.ToInt32(oRow("EmailRetrySendCount")) + 1
        ' Any other exception, whether from rendering, settings or delivery, marks the row FAILED
        ' and adds one to EmailRetrySendCount.
        DoUpdateEmailSchedule_Status(oRow("AcApprovalEmailScheduleDID").ToString, "FAILED", True, ex.Message, oConnect)
        SyncErrorLog.AppendLine(String.Format("{0} email to {1} failed (attempt {2} of {3}): {4}", strDocument, oRow("DocumentCardID"), intRetry, FMaxRetrySendCount, ex.Message))
        DoAddLog(String.Format("{0} email failed (attempt {1} of {2}): {3}", strDocument, intRetry, FMaxRetrySendCount, ex.Message))
      End Try
    Next
    DoAddLog(String.Format("Approval email: {0} sent, {1} failed, {2} not sent", intSent, intFailed, intNotSent))
  End Sub

  ''' <summary>
  ''' Abort conditions are checked first and raise ApprovalEmailAbortException, which the caller
  ''' records as ABORT without a retry. Later setup problems raise plain exceptions and count as a
  ''' FAILED attempt. A successful send ends with the SUCCESS update, and the temporary folder is
  ''' removed in every case.
  ''' </summary>
  Private Sub DoSendApprovalEmail(oRow As DataRow, paramConnection As SqlConnection)
    Dim strAcCompanyID As String = oRow("AcCompanyID").ToString

    ' The task / document must still be active, otherwise skip the send.
    If Not oRow("IsTaskActive").ToString.Equals("Y") Then
      ' The three flags are compared with 'Y' exactly, so a NULL reads as inactive task, missing
      ' document and not cancelled.
      Throw New ApprovalEmailAbortException(String.Format("the Approval Email Task [{0}] is not active.", oRow("AcApprovalEmailMID")))
    End If
    If Not oRow("IsDocumentExists").ToString.Equals("Y") Then
      Throw New ApprovalEmailAbortException("the document no longer exists.")
    End If
    If oRow("IsDocumentCancel").ToString.Equals("Y") Then
      Throw New ApprovalEmailAbortException("the document has been cancelled.")
    End If

    ' The recipient must have a validly formed address.
    Dim strEmailTo() As String = DoSplitEmailAddresses(oRow("Email_TO").ToString)
    ' The check runs against the row's Email_TO at send time with the same rule as scheduling: at
    ' least one entry containing "@".
    If strEmailTo.Length = 0 Then
      Throw New ApprovalEmailAbortException(String.Format("{0} has no valid email address ({1}).", oRow("DocumentCardID"), oRow("Email_TO")))
    End If
    ' CC and BCC may come back as empty arrays; they never abort the send.
    Dim strEmailCc() As String = DoSplitEmailAddresses(oRow("Email_CC").ToString)
    Dim strEmailBcc() As String = DoSplitEmailAddresses(oRow("Email_BCC").ToString)

    ' The report format must exist to render the attached report.
    If IsDBNull(oRow("ReportFormat")) Then
      ' A NULL ReportFormat is a plain exception, so it is recorded as FAILED and retried, not as
      ' an abort.
      Throw New Exception(String.Format("the report format [{0}] was not found. Choose it again in the Approval Email Task [{1}].", oRow("AcReportFormatID"), oRow("AcApprovalEmailMID")))
    End If

    ' Get the configured company email setting.
    Dim oSetting As AcCompanyEmailSetting = GetCompanyEmailSetting(oRow("AcCompanyEmailSettingID").ToString, strAcCompanyID, paramConnection)
    ' The setting is cached per company and setting ID, so a missing setting is also cached, as
    ' built, for the rest of this instance's life.
    If String.IsNullOrEmpty(oSetting.AcCompanyEmailSettingID) OrElse String.IsNullOrEmpty(oSetting.CompanyEmailAddress) Then
      Throw New Exception(String.Format("the company email setting [{0}] was not found or has no email address.", oRow("AcCompanyEmailSettingID")))
    End If

    ' Render the report into a unique temp folder.
    Dim strFileName As String = oRow("FileNameAttachment").ToString
    ' Falls back to the same name scheduling builds when the stored name is empty.
    If strFileName = String.Empty Then strFileName = DoFileName(oRow("DocumentNumber").ToString) & ".pdf"
    ' The folder name joins local time to the second with six hex characters of a new GUID, so two
    ' sends in the same second still get separate folders under the startup path.
    Dim strFolder As String = IO.Path.Combine(Application.StartupPath, "Email", "Approval", String.Format("{0}_{1}", Now.ToString("yyyyMMdd_HHmmss"), System.Guid.NewGuid.ToString("N").Substring(0, 6)))
    Dim strFullFileName As String = IO.Path.Combine(strFolder, strFileName)
    ' The Finally below deletes this folder and the PDF in it after success or failure.
    Try
      IO.Directory.CreateDirectory(strFolder)
      ' Rendering finishes before the message is built; an empty report or missing stored queries
      ' throws here and the row is marked FAILED.
      DoRenderReportPdf(oRow, strFullFileName, paramConnection)

      ' Build the outgoing message with the attachment.
      Dim strEmailSubject As String = DoMailMerge(oRow("EmailSubject").ToString, oRow)
      ' The plain-text body is merged even in HTML mode, because the success update stores it
      ' either way.
      Dim strEmailMessageBodyPlainText As String = DoMailMerge(oRow("EmailMessageBodyPlainText").ToString, oRow)
      Dim strEmailMessageBodyHTML As String = String.Empty
      Dim blnIsHTML As Boolean = oRow("EmailMessageBodyMode").ToString.Equals("HTML")
      ' AuthMethod is compared exactly with "ServiceApi", "OAuth2" and "Basic"; any value other
      ' than the first two is sent by plain SMTP.
      Dim blnIsByApi As Boolean = oSetting.AuthMethod.Equals("ServiceApi")
      ' Inline images for the service Api path.
      Dim listEmailAttachment As List(Of SmartEmailAttachment) = Nothing

      ' The MailBee message is built on every path: plain SMTP sends it directly, OAuth 2.0 hands
      ' it over as MyMailMessage, and it is saved afterwards as the stored message file.
      Dim oSmtp As New Smtp
      ' Sender name: only with Basic authentication.
      If oSetting.AuthMethod.Equals("Basic") AndAlso oSetting.CompanyEmailName <> String.Empty Then
        oSmtp.From.AsString = String.Format("{0} <{1}>", oSetting.CompanyEmailName, oSetting.CompanyEmailAddress)
      Else
        oSmtp.From.AsString = oSetting.CompanyEmailAddress
      End If
      ' The addresses are rejoined from the filtered arrays, so entries without "@" never reach
      ' the message.
      oSmtp.Message.To.AsString = String.Join(", ", strEmailTo)
      oSmtp.Message.Cc.AsString = String.Join(", ", strEmailCc)
      oSmtp.Message.Bcc.AsString = String.Join(", ", strEmailBcc)
      oSmtp.Message.Subject = strEmailSubject

      If blnIsHTML Then
        ' Rich editor round-trip for the body HTML (embedded images).
        Dim oSmartAccDocumentNote As New SmartAccDocumentNote()
        ' Loading the stored HTML into the rich editor and exporting it yields a body whose
        ' embedded images are split out as separate attachments with content IDs.
        oSmartAccDocumentNote.txtDocumentNote.HtmlText = oRow("EmailMessageBodyHTML").ToString
        Dim oMailMessage As New System.Net.Mail.MailMessage With {.From = New System.Net.Mail.MailAddress(oSetting.CompanyEmailAddress), .Subject = strEmailSubject}
        Dim oExporter As New SmartRichEditMailMessageExporter(oSmartAccDocumentNote.txtDocumentNote, oMailMessage)
        oExporter.Export()
        ' The merge runs on the exported HTML, so placeholders are replaced after the editor's
        ' round-trip.
        strEmailMessageBodyHTML = DoMailMerge(oExporter.HtmlBody, oRow)
        oSmtp.Message.BodyHtmlText = strEmailMessageBodyHTML

        If blnIsByApi Then
          ' For the service API the images travel in the SmartEmailMessage's Attachments list
          ' instead of the MailBee message.
          listEmailAttachment = SmartEmailManager.ExportInlineImagesToSmartAttachments(oExporter.EmbeddedAttachments)
        Else
          ' Embedded images to the message's inline attachments.
          For Each oAttachment As SmartAttachementInfo In oExporter.EmbeddedAttachments
            Dim oHeaders As New HeaderCollection
            oHeaders.Add(oAttachment.MimeType, oAttachment.MimeType, True, 0)
            Dim oOptions As MailBee.Mime.NewAttachmentOptions = Nothing
            ' ContentId is passed as both the attachment name and its content ID, so the HTML body
            ' can refer to the image by that ID.
            oSmtp.Message.Attachments.Add(oAttachment.Stream, oAttachment.ContentId, oAttachment.ContentId, oAttachment.MimeType, oHeaders, oOptions)
          Next
        End If
      Else
        ' The plain-text body is the only body set here, and listEmailAttachment stays Nothing.
        oSmtp.Message.BodyPlainText = strEmailMessageBodyPlainText
      End If

      ' Attach the rendered report PDF.
      oSmtp.Message.Attachments.Add(strFullFileName)

      ' Message for the OAuth 2.0 and service Api senders.
      Dim oSmartEmailMessage As New SmartEmailManager.SmartEmailMessage() With {
        .FromAddress = oSetting.CompanyEmailAddress,
        .ToAddresses = strEmailTo,
        .CcAddresses = If(strEmailCc.Length > 0, strEmailCc, Nothing),
        .BccAddresses = If(strEmailBcc.Length > 0, strEmailBcc, Nothing),
        .Subject = strEmailSubject,
        .Body = If(blnIsHTML, strEmailMessageBodyHTML, strEmailMessageBodyPlainText),
        .IsHtml = blnIsHTML}

      ' Send via the path given by the company email setting's auth method.
      If oSetting.AuthMethod.Equals("OAuth2") Then
        ' OAuth 2.0: needs a token granted from the Company Email Setting.
        If oSetting.MyAcEmailOAuthClient Is Nothing OrElse oSetting.MyAcEmailOAuthToken Is Nothing OrElse String.IsNullOrEmpty(oSetting.MyAcEmailOAuthToken.RefreshTokenEnc) Then
          ' A missing client, token or encrypted refresh token stops before any send attempt and
          ' counts as a FAILED, retried error.
          Throw New Exception(String.Format("the company email [{0}] has not been signed in yet. Send a test email from that Company Email Setting first.", oSetting.AcCompanyEmailSettingID))
        End If
        oSmartEmailMessage.MyMailMessage = oSmtp.Message
        Dim oSmartEmailManager As New SmartEmailManager()
        ' The async sender runs on a thread-pool task and is waited on, so this thread blocks
        ' until the result returns.
        Dim oSendResult As SmartEmailManager.SendEmailResult = Task.Run(Function() oSmartEmailManager.SendEmailAsync(oSetting.MyAcEmailOAuthClient, oSetting.MyAcEmailOAuthToken, oSmartEmailMessage, "common", "offline_access https://outlook.office.com/SMTP.Send", Nothing, Nothing, Nothing, 3, 500, Nothing, paramConnection)).GetAwaiter.GetResult()
        ' A Nothing result and an unsuccessful one both become exceptions, so the caller marks the
        ' row FAILED.
        If oSendResult Is Nothing OrElse Not oSendResult.Success Then Throw New Exception(If(oSendResult Is Nothing, "no result from the email sender.", oSendResult.ErrorMessage))
      ElseIf blnIsByApi Then
        If oSetting.MyAcEmailServiceClient Is Nothing Then
          Throw New Exception(String.Format("the email service of company email [{0}] was not found.", oSetting.AcCompanyEmailSettingID))
        End If
        ' This list is Nothing unless the body is HTML.
        oSmartEmailMessage.Attachments = listEmailAttachment
        ' The report file is passed by path as well.
        oSmartEmailMessage.AttachmentFilePaths = New List(Of String) From {strFullFileName}
        Dim oSmartEmailManager As New SmartEmailManager()
        ' The same blocking wait as the OAuth 2.0 path.
        Dim oSendResult As SmartEmailManager.SendEmailResult = Task.Run(Function() oSmartEmailManager.SendEmailViaServiceAsync(oSetting.MyAcEmailServiceClient, oSmartEmailMessage, Nothing, 3, 500, Nothing, paramConnection)).GetAwaiter.GetResult()
        ' The failure handling matches the OAuth 2.0 path: no result or an unsuccessful one raises
        ' an exception.
        If oSendResult Is Nothing OrElse Not oSendResult.Success Then Throw New Exception(If(oSendResult Is Nothing, "no result from the email service.", oSendResult.ErrorMessage))
      Else
        Dim oServer As SmtpServer
        ' With authentication the port is set after adding the server; without it, the port goes
        ' into the Add call itself.
        If oSetting.EnableAuthentication Then
          oServer = oSmtp.SmtpServers.Add(oSetting.OutgoingMailServerSMTP, oSetting.LoginUserName, oSetting.LoginPassword_Decrypted)
          oServer.Port = oSetting.OutgoingMailServerPort
        Else
          oServer = oSmtp.SmtpServers.Add(oSetting.OutgoingMailServerSMTP, oSetting.OutgoingMailServerPort, 1)
        End If
        oServer.Timeout = oSetting.MailServerTimeout_Seconds
        ' When SSL is enabled, STARTTLS is required, and the send fails if the server does not offer it.
        If oSetting.EnableSSL Then oServer.SslMode = SslStartupMode.UseStartTls
        ' Send blocks until it is done and throws on failure, which marks the row FAILED.
        oSmtp.Send()
      End If

      ' Keep the sent message as bytes ([EmailMessageFile]). The email is already delivered, so any
      ' failure here is ignored and the SUCCESS update below still runs.
      Dim arrEmailMessageFile As Byte() = Nothing
      Try
        Using oMS As New System.IO.MemoryStream()
          ' Saved after the send from the MailBee message, which was built on every path.
          oSmtp.Message.SaveMessage(oMS)
          arrEmailMessageFile = oMS.ToArray
        End Using
      Catch
        ' Nothing becomes DBNull in the success update.
        arrEmailMessageFile = Nothing
      End Try

      ' Sent successfully: update the record.
      DoUpdateEmailSchedule_Success(oRow("AcApprovalEmailScheduleDID").ToString, oSetting, String.Join(", ", strEmailTo), strEmailSubject, strEmailMessageBodyPlainText, strEmailMessageBodyHTML, IO.File.ReadAllBytes(strFullFileName), strFileName, arrEmailMessageFile, paramConnection)
    Finally
      ' Delete the temp folder.
      Try
        ' This runs after the success update has read the PDF bytes, because that read sits inside
        ' the Try. Any delete error is swallowed, so it cannot change the row's outcome.
        If IO.Directory.Exists(strFolder) Then IO.Directory.Delete(strFolder, True)
      Catch
      End Try
    End Try
  End Sub

  ' Render the document's report from the schedule's stored data-source queries to PDF.
  Private Sub DoRenderReportPdf(oRow As DataRow, paramFullFileName As String, paramConnection As SqlConnection)
    Dim strAcCompanyID As String = oRow("AcCompanyID").ToString

    ' Rebuild the report data sources from the schedule's stored data-source queries.
    Dim oDS As New DataSet("DSReport")
    ' Queries are fetched by header ID and the row's ItemNo, so only those stored for this
    ' schedule are run again.
    Dim oDT As DataTable = DoExecSQL("EXEC pfGetPendingScheduledApprovalEmailReportDataSource @AcApprovalEmailScheduleMID, @ItemNo, @AcCompanyID", paramConnection,
                                     New SqlParameter("@AcApprovalEmailScheduleMID", oRow("AcApprovalEmailScheduleMID").ToString),
                                     New SqlParameter("@ItemNo", Convert.ToInt32(oRow("ItemNo"))),
                                     New SqlParameter("@AcCompanyID", strAcCompanyID))
    ' Having no stored query is a plain exception and therefore a FAILED, retried attempt.
    If oDT.Rows.Count = 0 Then
      Throw New Exception("the email has no report data source queries.")
    End If
    For Each oRow_ReportQuery As DataRow In oDT.Rows
      ' Each stored bound query runs as plain SQL text without parameters. Its result table takes
      ' the data source name, and a later source with the same name replaces an earlier one.
      DoRegisterData(oDS, DoExecSQL(oRow_ReportQuery("DataSourceQuery").ToString, paramConnection), oRow_ReportQuery("DataSourceName").ToString)
    Next

    ' An empty MasterData is not sent unless the schedule allows it.
    If oDS.Tables.Contains("MasterData") AndAlso oDS.Tables("MasterData").Rows.Count = 0 AndAlso Not oRow("EnableEmailSendWithEmptyData").ToString.Equals("Y") Then
      ' This is a plain exception, so an empty report is a FAILED, retried attempt; the check is
      ' skipped when there is no MasterData table or the schedule has 'Y'.
      Throw New Exception(String.Format("the report returned no data for {0} {1}.", oRow("DocumentType"), oRow("DocumentNumber")))
    End If

    ' Company / location / user profiles.
    DoRegisterData(oDS, DoExecSQL("SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID", paramConnection,
                                  New SqlParameter("@AcCompanyID", strAcCompanyID)), "Company Profile")
    ' Location profiles are filtered by company only, so every location of the company is
    ' supplied.
    DoRegisterData(oDS, DoExecSQL("SELECT a.* FROM Acvw_StdRptLocationProfile a WHERE a.AcCompanyID = @AcCompanyID", paramConnection,
                                  New SqlParameter("@AcCompanyID", strAcCompanyID)), "Location Profile")
    ' The profiles are registered after the stored sources, so these tables replace any stored
    ' source that used the same name.
    DoRegisterData(oDS, DoExecSQL("SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID", paramConnection,
                                  New SqlParameter("@AcUserID", oRow("AcUserID").ToString)), "User Profile")

    ' Render the stored report format.
    Dim oStiReport As New Stimulsoft.Report.StiReport() With {.EngineVersion = Stimulsoft.Report.Engine.StiEngineVersion.EngineV2, .ScriptLanguage = Stimulsoft.Report.StiReportLanguageType.VB, .ReportAlias = "Report", .ReportName = "Report"}
    ' The data is registered before the format is loaded and rendered.
    oStiReport.RegData(oDS, False)
    ' The stored format is compressed bytes holding serialised XML whose ReportFormat member is
    ' the report definition; a non-byte column value fails this cast.
    Dim objFormat As SerializeStiReportFormat = GenericXmlSerializer.DeserializeObject(Of SerializeStiReportFormat)(SmartLib.Decompress(CType(oRow("ReportFormat"), Byte())))
    oStiReport.Load(objFormat.ReportFormat)
    ' The adjustment sits after Load and before Render so it affects the rendered output.
    DoChangeReportProperties(oStiReport)
    ' Renders without showing progress, since this runs unattended.
    oStiReport.Render(False)
    ' Writes the PDF to the given path, which the caller reads back for the success update.
    oStiReport.ExportDocument(Stimulsoft.Report.StiExportFormat.Pdf, paramFullFileName, New Stimulsoft.Report.Export.StiPdfExportSettings)
  End Sub

  ''' <summary>
  ''' Any table with that name is removed first and the new one is renamed and added, so the last
  ''' registration wins. The tables come fresh from DoExecSQL, so none already belongs to another
  ''' DataSet.
  ''' </summary>
  Private Sub DoRegisterData(paramDataSet As DataSet, paramDataTable As DataTable, paramDataTableName As String)
    If paramDataSet.Tables.Contains(paramDataTableName) Then paramDataSet.Tables.Remove(paramDataTableName)
    paramDataTable.TableName = paramDataTableName
    paramDataSet.Tables.Add(paramDataTable)
  End Sub

  ' Report format adjustments: the company report header grows to its content.
  Private Sub DoChangeReportProperties(paramStiReport As Stimulsoft.Report.StiReport)
    ' Only rich-text components bound to Company_Profile.ReportHeader change; every other
    ' component stays as the format defines it.
    For Each oStiComponent As Stimulsoft.Report.Components.StiComponent In paramStiReport.GetComponents
      If TypeOf (oStiComponent) Is Stimulsoft.Report.Components.StiRichText Then
        Dim oStiRichText As Stimulsoft.Report.Components.StiRichText = DirectCast(oStiComponent, Stimulsoft.Report.Components.StiRichText)
        If oStiRichText.DataColumn = "Company_Profile.ReportHeader" Then
          oStiRichText.GrowToHeight = True
          oStiRichText.Wysiwyg = True
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' The cache key joins company and setting ID with "|". The first lookup builds the setting from
  ''' the database, and later lookups return that same object unchanged.
  ''' </summary>
  Private Function GetCompanyEmailSetting(paramAcCompanyEmailSettingID As String, paramAcCompanyID As String, paramConnection As SqlConnection) As AcCompanyEmailSetting
    Dim strKey As String = paramAcCompanyID & "|" & paramAcCompanyEmailSettingID
    If Not myEmailSettings.ContainsKey(strKey) Then myEmailSettings(strKey) = New AcCompanyEmailSetting(paramAcCompanyEmailSettingID, paramAcCompanyID, paramConnection)
    Return myEmailSettings(strKey)
  End Function

  ' Mail-merge placeholders for the subject and body.
  Private Shared Function DoMailMerge(paramContent As String, oRow As DataRow) As String
    ' Placeholder names must match exactly and case-sensitively; DocumentDate and today's local
    ' date are written as yyyy-MM-dd, and text without placeholders comes back unchanged.
    Return paramContent.Replace("{DocumentNumber}", oRow("DocumentNumber").ToString).Replace("{DocumentCardID}", oRow("DocumentCardID").ToString).Replace("{DocumentCardName}", oRow("DocumentCardName").ToString).Replace("{DocumentDate}", Convert.ToDateTime(oRow("DocumentDate")).ToString("yyyy-MM-dd")).Replace("{Report_Date_Today}", Date.Today.ToString("yyyy-MM-dd"))
  End Function

  ' Update the record after a successful send: log, what was sent and the generated file.
  Private Sub DoUpdateEmailSchedule_Success(paramAcApprovalEmailScheduleDID As String, paramSetting As AcCompanyEmailSetting, paramEmailTo As String, paramEmailSubject As String, paramEmailMessageBodyPlainText As String, paramEmailMessageBodyHTML As String, paramFileAttachment As Byte(), paramFileNameAttachment As String, paramEmailMessageFile As Byte(), paramConnection As SqlConnection)
    ' A single UPDATE keyed by the detail ID, run outside any transaction.
    Dim strSQL As New System.Text.StringBuilder
    strSQL.AppendLine("UPDATE AcApprovalEmailScheduleD")
    strSQL.AppendLine("SET    EmailProcessStatus = 'SUCCESS', EmailProcessBy = @ProcessBy, EmailProcessMethod = 'AUTO'")
    ' DATEADD/DATEDIFF from day 0 truncates GETDATE to midnight, so EmailProcessDate holds the
    ' server's date and EmailProcessDateTime holds the full time.
    strSQL.AppendLine("      ,EmailProcessDate = DATEADD(DD, DATEDIFF(DD, 0, GETDATE()), 0), EmailProcessDateTime = GETDATE(), EmailSendEndDate = GETDATE()")
    ' A new entry goes on a new line only when a log already exists. An empty or NULL log becomes
    ' NULL through NULLIF, NULL plus CRLF stays NULL, and ISNULL turns it into '', leaving just
    ' the new entry; a log "A" becomes "A", CRLF, then the entry.
    strSQL.AppendLine("      ,EmailProcessLog = ISNULL(NULLIF(EmailProcessLog, '') + CHAR(13) + CHAR(10), '') + @EmailProcessLog")
    ' The subject and bodies are overwritten with the merged values actually sent.
    strSQL.AppendLine("      ,EmailSubject = @EmailSubject, EmailMessageBodyPlainText = @EmailMessageBodyPlainText, EmailMessageBodyHTML = @EmailMessageBodyHTML")
    strSQL.AppendLine("      ,FileAttachment = @FileAttachment, FileNameAttachment = @FileNameAttachment, EmailMessageFile = @EmailMessageFile")
    ' Stamp goes up by one on each update.
    strSQL.AppendLine("      ,EditBy = @ProcessBy, EditDate = GETDATE(), Stamp = Stamp + 1")
    strSQL.AppendLine("WHERE  AcApprovalEmailScheduleDID = @AcApprovalEmailScheduleDID")
    ' The log text uses the client clock, while the date columns above use the server's GETDATE.
    DoExecNonQuery(strSQL.ToString, paramConnection, Nothing,
                   New SqlParameter("@ProcessBy", FProcessBy),
                   New SqlParameter("@EmailProcessLog", SqlDbType.NVarChar, -1) With {.Value = String.Format("{0} Sent by {1} ({2}) to {3}", Now.ToString("yyyy-MM-dd HH:mm:ss"), paramSetting.CompanyEmailAddress, paramSetting.AuthMethod, paramEmailTo)},
                   New SqlParameter("@EmailSubject", SqlDbType.NVarChar, 512) With {.Value = DoLeft(paramEmailSubject, 512)},
                   New SqlParameter("@EmailMessageBodyPlainText", SqlDbType.NVarChar, -1) With {.Value = paramEmailMessageBodyPlainText},
                   New SqlParameter("@EmailMessageBodyHTML", SqlDbType.NVarChar, -1) With {.Value = paramEmailMessageBodyHTML},
                   New SqlParameter("@FileAttachment", SqlDbType.VarBinary, -1) With {.Value = If(paramFileAttachment IsNot Nothing, CType(paramFileAttachment, [Object]), DBNull.Value)},
                   New SqlParameter("@FileNameAttachment", SqlDbType.NVarChar, 100) With {.Value = DoLeft(paramFileNameAttachment, 100)},
                   New SqlParameter("@EmailMessageFile", SqlDbType.VarBinary, -1) With {.Value = If(paramEmailMessageFile IsNot Nothing, CType(paramEmailMessageFile, [Object]), DBNull.Value)},
                   New SqlParameter("@AcApprovalEmailScheduleDID", paramAcApprovalEmailScheduleDID))
  End Sub

  ' Set the processing status (FAILED / ABORT).
  Private Sub DoUpdateEmailSchedule_Status(paramAcApprovalEmailScheduleDID As String, paramStatus As String, paramIsCountRetry As Boolean, paramMessage As String, paramConnection As SqlConnection)
    ' Errors are caught and logged, so one failed status write does not stop the loop over pending
    ' rows.
    Try
      Dim strSQL As New System.Text.StringBuilder
      strSQL.AppendLine("UPDATE AcApprovalEmailScheduleD")
      strSQL.AppendLine("SET    EmailProcessStatus = @EmailProcessStatus, EmailProcessBy = @ProcessBy")
      ' @RetryIncrement is 1 for FAILED and 0 for ABORT.
      strSQL.AppendLine("      ,EmailRetrySendCount = EmailRetrySendCount + @RetryIncrement")
      strSQL.AppendLine("      ,EmailProcessDate = DATEADD(DD, DATEDIFF(DD, 0, GETDATE()), 0), EmailProcessDateTime = GETDATE(), EmailSendEndDate = GETDATE()")
      strSQL.AppendLine("      ,EmailProcessLog = ISNULL(NULLIF(EmailProcessLog, '') + CHAR(13) + CHAR(10), '') + @EmailProcessLog")
      strSQL.AppendLine("      ,EditBy = @ProcessBy, EditDate = GETDATE(), Stamp = Stamp + 1")
      strSQL.AppendLine("WHERE  AcApprovalEmailScheduleDID = @AcApprovalEmailScheduleDID")
      DoExecNonQuery(strSQL.ToString, paramConnection, Nothing,
                     New SqlParameter("@EmailProcessStatus", paramStatus),
                     New SqlParameter("@ProcessBy", FProcessBy),
                     New SqlParameter("@RetryIncrement", CType(If(paramIsCountRetry, 1, 0), Object)),
                     New SqlParameter("@EmailProcessLog", SqlDbType.NVarChar, -1) With {.Value = String.Format("{0} {1}", Now.ToString("yyyy-MM-dd HH:mm:ss"), paramMessage)},
                     New SqlParameter("@AcApprovalEmailScheduleDID", paramAcApprovalEmailScheduleDID))
    Catch ex As Exception
      SyncErrorLog.AppendLine(String.Format("AcApprovalEmailScheduleD {0} could not be set to {1}: {2}", paramAcApprovalEmailScheduleDID, paramStatus, ex.Message))
    End Try
  End Sub

  ' Helper functions
  Private Shared Function DoExecSQL(paramSQL As String, paramConnection As SqlConnection, ParamArray paramParameters() As SqlParameter) As DataTable
    Dim oDT As New DataTable
    Using oCommand As New SqlCommand(paramSQL, paramConnection)
      ' 600 seconds applies to every query, including the report data sources.
      oCommand.CommandTimeout = 600
      ' The parameters are created new for each call; an SqlParameter can belong to only one
      ' command's collection.
      oCommand.Parameters.AddRange(paramParameters)
      Using oAdapter As New SqlDataAdapter(oCommand)
        ' The connection is already open, so Fill leaves it open for the next call.
        oAdapter.Fill(oDT)
      End Using
    End Using
    Return oDT
  End Function

  ''' <summary>
  ''' Passing Nothing runs the command outside any transaction, which the status updates do; the
  ''' schedule inserts pass their own transaction.
  ''' </summary>
  Private Shared Sub DoExecNonQuery(paramSQL As String, paramConnection As SqlConnection, paramTransaction As SqlTransaction, ParamArray paramParameters() As SqlParameter)
    Using oCommand As New SqlCommand(paramSQL, paramConnection, paramTransaction)
      oCommand.CommandTimeout = 600
      oCommand.Parameters.AddRange(paramParameters)
      oCommand.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' Splits on ";" and ",", trims each entry, and keeps those containing "@", preserving order and
  ''' duplicates. Three entries where one lacks "@" give two; empty input gives an empty array.
  ''' </summary>
  Private Shared Function DoSplitEmailAddresses(paramAddresses As String) As String()
    Dim strAddresses() As String = paramAddresses.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
    Return strAddresses.Select(Function(s) s.Trim).Where(Function(s) s.Contains("@")).ToArray
  End Function

  Private Shared Function DoSqlString(paramValue As String) As String
    ' Nothing is treated as empty, giving N''; the text it's becomes N'it''s'.
    Return "N'" & If(paramValue, String.Empty).Replace("'", "''") & "'"
  End Function

  Private Shared Function DoSqlDate(paramValue As Date) As String
    ' The invariant culture and fixed pattern keep the literal independent of machine settings;
    ' midnight gives a value ending T00:00:00 inside single quotes.
    Return "'" & paramValue.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
  End Function

  Private Shared Function DoFileName(paramName As String) As String
    ' Each character the platform rejects in file names becomes "_", so A/B becomes A_B.
    Dim strFileName As String = paramName
    For Each c As Char In IO.Path.GetInvalidFileNameChars
      strFileName = strFileName.Replace(c, "_"c)
    Next
    Return strFileName
  End Function

  Private Shared Function DoLeft(paramValue As String, paramLength As Integer) As String
    ' Nothing gives an empty string and shorter text comes back unchanged; 150 characters with a
    ' limit of 100 give the first 100.
    If paramValue Is Nothing Then Return String.Empty
    Return If(paramValue.Length > paramLength, paramValue.Substring(0, paramLength), paramValue)
  End Function

  ' Report progress to the UI controls.
  Private Sub DoSetProgress(paramPosition As Integer, paramMaximum As Integer, paramText As String)
    If pbarMaster IsNot Nothing Then
      ' The maximum is kept at least 1 and the position is clamped to it, so zero rows give a
      ' maximum of 1 and a position of 0.
      pbarMaster.Properties.Maximum = Math.Max(paramMaximum, 1)
      pbarMaster.Position = Math.Min(paramPosition, Math.Max(paramMaximum, 1))
    End If
    If lblProgress IsNot Nothing Then lblProgress.Text = paramText
    ' Processes pending window messages so the bar and label repaint during long loops.
    Application.DoEvents()
  End Sub

  ' Append a line to the process log (thread safe).
  Protected Sub DoAddLog(paramLog As String)
    If mmProcessLog IsNot Nothing Then
      ' Invoke moves the append to the control's thread when called from elsewhere; otherwise it
      ' appends directly.
      If mmProcessLog.InvokeRequired Then
        mmProcessLog.Invoke(New MethodInvoker(Sub() mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbNewLine))))
      Else
        mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbNewLine))
      End If
    End If
  End Sub

  ' The approval email must not be sent: the task is no longer active, the document was cancelled or no
  ' longer exists, or the recipient address is missing or invalid. Recorded as Not sent, without retry.
  Private Class ApprovalEmailAbortException
    Inherits Exception
    ''' <summary>
    ''' Only a message is carried; the caller tells an abort apart from other failures by this type
    ''' alone.
    ''' </summary>
    Public Sub New(paramMessage As String)
      MyBase.New(paramMessage)
    End Sub
  End Class

End Class

' Turns customer debit note documents into scheduled e-invoice emails, then sends the emails that
' are due. DoSyncData reads active tasks and each task's documents through stored procedures. For
' every document it builds one schedule header and one detail row, adds report-query rows through
' DoGenerate_AcEInvoiceEmailScheduleDReportQuery, and saves them with DoSaveToDatabase in one
' transaction. DoSyncData then calls DoSendScheduledEInvoiceEmail, which loads pending schedules,
' runs their stored queries into a report, sends the mail and writes the outcome back to the
' detail row. The base class supplies the company, connection settings, progress controls and
' error log shared by all stages.
Imports ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule

''' <summary>
''' The class reads AcCompanyID, AcEInvoiceProjectMID, myDBConnection, SyncTriggerMethod,
''' SyncErrorLog, SyncStatus, pbarMaster, lblProgress, DoAddLog and GetLastSyncDateByType from
''' SmartEInvoiceTaskBase. It defines only the scheduling and sending steps for this document type.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE
  Inherits SmartEInvoiceTaskBase

  ''' <summary>
  ''' DoSyncData replaces this connection and uses it only for the task and document selection
  ''' queries. DoSaveToDatabase and DoSendScheduledEInvoiceEmail each open their own connection from
  ''' myDBConnection, so closing this one does not affect them.
  ''' </summary>
  Private FmyConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection

  ''' <summary>
  ''' The same text serves as the DataTable name of the report parameters and as the DataSourceName
  ''' of the first report-query row. The send loop skips a data source named by the literal
  ''' "ReportParams", so this value and that literal must stay equal, or the parameter SELECT would
  ''' be run as a data source.
  ''' </summary>
  Private FTableReportParams As String = "ReportParams"
  ''' <summary>
  ''' Used only as the name of the DataTable that collects the registered report data sources before
  ''' serialization.
  ''' </summary>
  Private FTableReportDataSource As String = "ReportDataSource"
  ''' <summary>
  ''' The report object key serves three purposes: looking up replacement stored procedure names,
  ''' looking up extra custom data sources, and naming the folder under which the PDF attachment
  ''' directory is created.
  ''' </summary>
  Private FReportObjectID As String = "ims71990AcCusDebitNoteM"
  ''' <summary>
  ''' Written to CreateBy and EditBy of every new schedule, and to EmailProcessBy when the send loop
  ''' records an outcome.
  ''' </summary>
  Private FProcessBy As String = "PROCESS MANAGER"
  ''' <summary>
  ''' Passed as the DocumentType parameter to the task, task-document and pending-email procedures.
  ''' All three selections are therefore limited to this document type.
  ''' </summary>
  Private FDocumentType As String = "Customer Debit Note"

  ''' <summary>
  ''' Only forwards the trigger method to the base. The send loop later reads SyncTriggerMethod to
  ''' record AUTO or MANUAL as the process method.
  ''' </summary>
  Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
    MyBase.RunProcess(paramSyncTriggerMethod)

  End Sub

  Public Sub New()
    MyBase.New
    ' The task id's text form goes to every selection procedure, so this value decides which
    ' configured tasks and pending emails this class picks up.
    AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE
  End Sub

  ''' <summary>
  ''' Inserts one schedule header, its detail rows and its report-query rows, and returns True only
  ''' after the transaction commits. On any exception the message is placed in paramError and the
  ''' result is False. None of the ByRef arguments is reassigned. With empty lists, only the header
  ''' row is inserted.
  ''' </summary>
  Private Function DoSaveToDatabase(ByRef paramMyAcEInvoiceEmailScheduleM As AcEInvoiceEmailScheduleM,
                                    ByRef paramMyAcEInvoiceEmailScheduleD As List(Of AcEInvoiceEmailScheduleD),
                                    ByRef paramMyAcEInvoiceEmailScheduleDReportQuery As List(Of AcEInvoiceEmailScheduleDReportQuery),
                                    ByRef paramError As String) As Boolean
    Dim result As Boolean = False

    Try
      ' The condition 1 = 2 returns no rows but still brings back the table's column schema.
      ' NewRow therefore has every column, and the command builder can derive an INSERT from that
      ' schema.
      Dim vSQLSelectAcEInvoiceEmailScheduleM As String = "SELECT * FROM AcEInvoiceEmailScheduleM WHERE 1 = 2"
      Dim vSQLSelectAcEInvoiceEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE 1 = 2"
      Dim vSQLSelectAcEInvoiceEmailScheduleDReportQuery As String = "SELECT * FROM AcEInvoiceEmailScheduleDReportQuery WHERE 1 = 2"

      ' Disposing the connection while the transaction is uncommitted makes SQL Server roll it
      ' back. If any Update throws, none of the three tables keeps a partial insert.
      Using vConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        vConn.Open()
        Dim vTran As SqlClient.SqlTransaction = vConn.BeginTransaction()
        Dim vDaAcEInvoiceEmailScheduleM As SqlClient.SqlDataAdapter
        Dim vDaAcEInvoiceEmailScheduleD As SqlClient.SqlDataAdapter
        Dim vDaAcEInvoiceEmailScheduleDReportQuery As SqlClient.SqlDataAdapter

        vDaAcEInvoiceEmailScheduleM = New SqlClient.SqlDataAdapter(vSQLSelectAcEInvoiceEmailScheduleM, vConn)
        ' SqlClient rejects commands on a connection with an open transaction unless they are
        ' enlisted in it. The command builder also takes the select command's connection and
        ' transaction for the INSERT it generates, so this assignment covers the later Update too.
        vDaAcEInvoiceEmailScheduleM.SelectCommand.Transaction = vTran
        ' The builder is kept only for its side effect: it listens to the adapter and supplies the
        ' INSERT statement when Update finds rows in the Added state.
        Dim vCbAcEInvoiceEmailScheduleM = New SqlClient.SqlCommandBuilder(vDaAcEInvoiceEmailScheduleM)

        vDaAcEInvoiceEmailScheduleD = New SqlClient.SqlDataAdapter(vSQLSelectAcEInvoiceEmailScheduleD, vConn)
        vDaAcEInvoiceEmailScheduleD.SelectCommand.Transaction = vTran
        Dim vCbAcEInvoiceEmailScheduleD = New SqlClient.SqlCommandBuilder(vDaAcEInvoiceEmailScheduleD)

        vDaAcEInvoiceEmailScheduleDReportQuery = New SqlClient.SqlDataAdapter(vSQLSelectAcEInvoiceEmailScheduleDReportQuery, vConn)
        vDaAcEInvoiceEmailScheduleDReportQuery.SelectCommand.Transaction = vTran
        Dim vCbAcEInvoiceEmailScheduleDReportQuery = New SqlClient.SqlCommandBuilder(vDaAcEInvoiceEmailScheduleDReportQuery)

        Dim vDtAcEInvoiceEmailScheduleM As DataTable = New DataTable("AcEInvoiceEmailScheduleM")
        ' After Fill the table is empty but typed by the database columns. Assigning a value of
        ' the wrong kind to a column below throws and ends the save with False.
        vDaAcEInvoiceEmailScheduleM.Fill(vDtAcEInvoiceEmailScheduleM)

        Dim vDtAcEInvoiceEmailScheduleD As DataTable = New DataTable("AcEInvoiceEmailScheduleD")
        vDaAcEInvoiceEmailScheduleD.Fill(vDtAcEInvoiceEmailScheduleD)

        Dim vDtAcEInvoiceEmailScheduleDReportQuery As DataTable = New DataTable("AcEInvoiceEmailScheduleDReportQuery")
        vDaAcEInvoiceEmailScheduleDReportQuery.Fill(vDtAcEInvoiceEmailScheduleDReportQuery)

        ' Every header column is copied from the object by name. A column added to
        ' AcEInvoiceEmailScheduleM without a line here is left at its default in the new row.
        Dim vNewRowAcEInvoiceEmailScheduleM As DataRow = vDtAcEInvoiceEmailScheduleM.NewRow
        vNewRowAcEInvoiceEmailScheduleM("AcEInvoiceEmailScheduleMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
        vNewRowAcEInvoiceEmailScheduleM("AcEInvoiceEmailMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailMID
        vNewRowAcEInvoiceEmailScheduleM("AcEInvoiceTaskMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceTaskMID
        vNewRowAcEInvoiceEmailScheduleM("AcEInvoiceProjectMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceProjectMID
        vNewRowAcEInvoiceEmailScheduleM("AcLocationID") = paramMyAcEInvoiceEmailScheduleM.AcLocationID
        vNewRowAcEInvoiceEmailScheduleM("DocumentSource") = paramMyAcEInvoiceEmailScheduleM.DocumentSource
        vNewRowAcEInvoiceEmailScheduleM("DocumentType") = paramMyAcEInvoiceEmailScheduleM.DocumentType
        vNewRowAcEInvoiceEmailScheduleM("DocumentDate") = paramMyAcEInvoiceEmailScheduleM.DocumentDate
        vNewRowAcEInvoiceEmailScheduleM("DocumentCardID") = paramMyAcEInvoiceEmailScheduleM.DocumentCardID
        vNewRowAcEInvoiceEmailScheduleM("DocumentNumber") = paramMyAcEInvoiceEmailScheduleM.DocumentNumber
        vNewRowAcEInvoiceEmailScheduleM("ReferenceNumber") = paramMyAcEInvoiceEmailScheduleM.ReferenceNumber
        vNewRowAcEInvoiceEmailScheduleM("IsActive") = paramMyAcEInvoiceEmailScheduleM.IsActive
        vNewRowAcEInvoiceEmailScheduleM("AcCompanyID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyID
        vNewRowAcEInvoiceEmailScheduleM("AcCompanyEmailSettingID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailSettingID
        vNewRowAcEInvoiceEmailScheduleM("AcCompanyEmailMessageID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailMessageID
        vNewRowAcEInvoiceEmailScheduleM("Email_TO") = paramMyAcEInvoiceEmailScheduleM.Email_TO
        vNewRowAcEInvoiceEmailScheduleM("Email_CC") = paramMyAcEInvoiceEmailScheduleM.Email_CC
        vNewRowAcEInvoiceEmailScheduleM("Email_BCC") = paramMyAcEInvoiceEmailScheduleM.Email_BCC
        vNewRowAcEInvoiceEmailScheduleM("AcObjectID") = paramMyAcEInvoiceEmailScheduleM.AcObjectID
        vNewRowAcEInvoiceEmailScheduleM("AcReportFormatID") = paramMyAcEInvoiceEmailScheduleM.AcReportFormatID
        vNewRowAcEInvoiceEmailScheduleM("ScheduleDateFrom") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateFrom
        vNewRowAcEInvoiceEmailScheduleM("ScheduleDateTo") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateTo
        vNewRowAcEInvoiceEmailScheduleM("AcUserID") = paramMyAcEInvoiceEmailScheduleM.AcUserID
        vNewRowAcEInvoiceEmailScheduleM("CreateBy") = paramMyAcEInvoiceEmailScheduleM.CreateBy
        vNewRowAcEInvoiceEmailScheduleM("CreateDate") = paramMyAcEInvoiceEmailScheduleM.CreateDate
        vNewRowAcEInvoiceEmailScheduleM("EditBy") = paramMyAcEInvoiceEmailScheduleM.EditBy
        vNewRowAcEInvoiceEmailScheduleM("EditDate") = paramMyAcEInvoiceEmailScheduleM.EditDate
        vNewRowAcEInvoiceEmailScheduleM("Stamp") = paramMyAcEInvoiceEmailScheduleM.Stamp
        ' Rows.Add marks the row as Added, which is the state Update turns into an INSERT.
        vDtAcEInvoiceEmailScheduleM.Rows.Add(vNewRowAcEInvoiceEmailScheduleM)

        ' Each detail object becomes one new row. DoSyncData passes exactly one, with ItemNo 1.
        For Each vRowD As AcEInvoiceEmailScheduleD In paramMyAcEInvoiceEmailScheduleD
          Dim vNewRowDAcEInvoiceEmailScheduleD As DataRow = vDtAcEInvoiceEmailScheduleD.NewRow
          vNewRowDAcEInvoiceEmailScheduleD("AcEInvoiceEmailScheduleDID") = vRowD.AcEInvoiceEmailScheduleDID
          vNewRowDAcEInvoiceEmailScheduleD("AcEInvoiceEmailScheduleMID") = vRowD.AcEInvoiceEmailScheduleMID
          vNewRowDAcEInvoiceEmailScheduleD("ItemNo") = vRowD.ItemNo
          vNewRowDAcEInvoiceEmailScheduleD("ItemDisplaySeq") = vRowD.ItemDisplaySeq
          vNewRowDAcEInvoiceEmailScheduleD("AcCompanyID") = vRowD.AcCompanyID
          vNewRowDAcEInvoiceEmailScheduleD("ScheduleDate") = vRowD.ScheduleDate
          vNewRowDAcEInvoiceEmailScheduleD("ScheduleDateTime") = vRowD.ScheduleDateTime
          vNewRowDAcEInvoiceEmailScheduleD("Report_AsAtDate") = vRowD.Report_AsAtDate
          vNewRowDAcEInvoiceEmailScheduleD("Report_DateFrom") = vRowD.Report_DateFrom
          vNewRowDAcEInvoiceEmailScheduleD("Report_DateTo") = vRowD.Report_DateTo
          ' The attachment bytes, the four process timestamps and the message file are always
          ' stored as NULL, whatever the object holds. The send loop fills the process and send
          ' timestamps when it records the result.
          vNewRowDAcEInvoiceEmailScheduleD("FileAttachment") = DBNull.Value
          vNewRowDAcEInvoiceEmailScheduleD("FileNameAttachment") = vRowD.FileNameAttachment
          vNewRowDAcEInvoiceEmailScheduleD("FileIsPasswordProtected") = vRowD.FileIsPasswordProtected
          vNewRowDAcEInvoiceEmailScheduleD("FilePassword") = vRowD.FilePassword
          vNewRowDAcEInvoiceEmailScheduleD("EmailSubject") = vRowD.EmailSubject
          vNewRowDAcEInvoiceEmailScheduleD("EmailMessageBodyMode") = vRowD.EmailMessageBodyMode
          vNewRowDAcEInvoiceEmailScheduleD("EmailMessageBodyPlainText") = vRowD.EmailMessageBodyPlainText
          vNewRowDAcEInvoiceEmailScheduleD("EmailMessageBodyHTML") = vRowD.EmailMessageBodyHTML
          vNewRowDAcEInvoiceEmailScheduleD("EmailProcessStatus") = vRowD.EmailProcessStatus
          vNewRowDAcEInvoiceEmailScheduleD("EmailProcessBy") = vRowD.EmailProcessBy
          vNewRowDAcEInvoiceEmailScheduleD("EmailProcessMethod") = vRowD.EmailProcessMethod
          vNewRowDAcEInvoiceEmailScheduleD("EmailProcessDate") = DBNull.Value
          vNewRowDAcEInvoiceEmailScheduleD("EmailProcessDateTime") = DBNull.Value
          vNewRowDAcEInvoiceEmailScheduleD("EmailSendStartDate") = DBNull.Value
          vNewRowDAcEInvoiceEmailScheduleD("EmailSendEndDate") = DBNull.Value
          vNewRowDAcEInvoiceEmailScheduleD("EmailProcessLog") = vRowD.EmailProcessLog
          vNewRowDAcEInvoiceEmailScheduleD("EmailMessageFile") = DBNull.Value
          ' The retry count starts from the object's value, which DoSyncData sets to 0. The
          ' failure branch of the send loop adds one to the stored value on each failed attempt.
          vNewRowDAcEInvoiceEmailScheduleD("EmailRetrySendCount") = vRowD.EmailRetrySendCount
          vNewRowDAcEInvoiceEmailScheduleD("AcEmailBatchID") = vRowD.AcEmailBatchID
          vNewRowDAcEInvoiceEmailScheduleD("CreateBy") = vRowD.CreateBy
          vNewRowDAcEInvoiceEmailScheduleD("CreateDate") = vRowD.CreateDate
          vNewRowDAcEInvoiceEmailScheduleD("EditBy") = vRowD.EditBy
          vNewRowDAcEInvoiceEmailScheduleD("EditDate") = vRowD.EditDate
          vNewRowDAcEInvoiceEmailScheduleD("Stamp") = vRowD.Stamp
          vNewRowDAcEInvoiceEmailScheduleD("EnableEmailSendWithEmptyData") = vRowD.EnableEmailSendWithEmptyData
          vDtAcEInvoiceEmailScheduleD.Rows.Add(vNewRowDAcEInvoiceEmailScheduleD)
        Next

        ' The report-query rows carry the header's AcEInvoiceEmailScheduleMID and the detail's
        ' ItemNo. That is how the send loop finds them again.
        For Each vRowDReportQuery As AcEInvoiceEmailScheduleDReportQuery In paramMyAcEInvoiceEmailScheduleDReportQuery
          Dim vNewRowAcEInvoiceEmailScheduleDReportQuery As DataRow = vDtAcEInvoiceEmailScheduleDReportQuery.NewRow
          vNewRowAcEInvoiceEmailScheduleDReportQuery("AcEInvoiceEmailScheduleDReportQueryID") = vRowDReportQuery.AcEInvoiceEmailScheduleDReportQueryID
          vNewRowAcEInvoiceEmailScheduleDReportQuery("AcEInvoiceEmailScheduleMID") = vRowDReportQuery.AcEInvoiceEmailScheduleMID
          vNewRowAcEInvoiceEmailScheduleDReportQuery("ItemNo") = vRowDReportQuery.ItemNo
          vNewRowAcEInvoiceEmailScheduleDReportQuery("ItemDisplaySeq") = vRowDReportQuery.ItemDisplaySeq
          vNewRowAcEInvoiceEmailScheduleDReportQuery("DataSourceName") = vRowDReportQuery.DataSourceName
          vNewRowAcEInvoiceEmailScheduleDReportQuery("DataSourceQuery") = vRowDReportQuery.DataSourceQuery
          vNewRowAcEInvoiceEmailScheduleDReportQuery("DataSourceQueryPartialBinded") = vRowDReportQuery.DataSourceQueryPartialBinded
          vNewRowAcEInvoiceEmailScheduleDReportQuery("DataSourceQueryRaw") = vRowDReportQuery.DataSourceQueryRaw
          vNewRowAcEInvoiceEmailScheduleDReportQuery("DataSourceObject") = vRowDReportQuery.DataSourceObject
          vNewRowAcEInvoiceEmailScheduleDReportQuery("AcCompanyID") = vRowDReportQuery.AcCompanyID
          vNewRowAcEInvoiceEmailScheduleDReportQuery("CreateBy") = vRowDReportQuery.CreateBy
          vNewRowAcEInvoiceEmailScheduleDReportQuery("CreateDate") = vRowDReportQuery.CreateDate
          vNewRowAcEInvoiceEmailScheduleDReportQuery("EditBy") = vRowDReportQuery.EditBy
          vNewRowAcEInvoiceEmailScheduleDReportQuery("EditDate") = vRowDReportQuery.EditDate
          vNewRowAcEInvoiceEmailScheduleDReportQuery("Stamp") = vRowDReportQuery.Stamp
          vDtAcEInvoiceEmailScheduleDReportQuery.Rows.Add(vNewRowAcEInvoiceEmailScheduleDReportQuery)
        Next

        ' The header is written first, then the detail rows and report queries that carry its
        ' AcEInvoiceEmailScheduleMID. All three inserts run in one transaction that is committed
        ' only after the last Update.
        vDaAcEInvoiceEmailScheduleM.Update(vDtAcEInvoiceEmailScheduleM)
        vDaAcEInvoiceEmailScheduleD.Update(vDtAcEInvoiceEmailScheduleD)
        vDaAcEInvoiceEmailScheduleDReportQuery.Update(vDtAcEInvoiceEmailScheduleDReportQuery)
        ' Commit runs only after all three Update calls succeed. An exception from any of them
        ' skips it and goes to the Catch.
        vTran.Commit()
      End Using

      ' Set only once the Using block has ended, so a failure while disposing the connection also
      ' yields False.
      result = True
    Catch ex As Exception
      ' Only the message text survives. The caller wraps it in its own exception, which ends the
      ' whole scheduling run.
      paramError = ex.Message
      result = False
    End Try

    Return result
  End Function

  ''' <summary>
  ''' Builds the report-query rows for one detail row and appends them to the caller's list. First
  ''' comes a ReportParams row holding a literal SELECT plus the serialized report dataset. Then
  ''' comes one row per registered data source, in registration order. The caller saves the list,
  ''' and the send loop later runs each stored query.
  ''' </summary>
  Private Function DoGenerate_AcEInvoiceEmailScheduleDReportQuery(ByRef paramAcEInvoiceEmailScheduleDReportQueryList As List(Of AcEInvoiceEmailScheduleDReportQuery),
                                                                  paramAcEInvoiceEmailScheduleD As AcEInvoiceEmailScheduleD,
                                                                  paramAcEInvoiceEmailScheduleM As AcEInvoiceEmailScheduleM) As Boolean
    Dim result As Boolean = False

    'Register to Database as Script
    Dim vReportDS As DataSet = New DataSet("DSReport")

    ' One parameter row with four typed columns. FilterString is empty, the two dates come from
    ' the detail row, and IsDuplicatedCopy is "N".
    Dim vReportParams As DataTable = New DataTable(FTableReportParams)
    With vReportParams
      .Columns.Add("FilterString", GetType(String))
      .Columns.Add("DateFrom", GetType(Date))
      .Columns.Add("DateTo", GetType(Date))
      .Columns.Add("IsDuplicatedCopy", GetType(String))
    End With
    Dim vDr As DataRow = vReportParams.NewRow
    vDr("FilterString") = String.Empty
    vDr("DateFrom") = paramAcEInvoiceEmailScheduleD.Report_DateFrom
    vDr("DateTo") = paramAcEInvoiceEmailScheduleD.Report_DateTo
    vDr("IsDuplicatedCopy") = "N"
    vReportParams.Rows.Add(vDr)

    ' Builds a SELECT that returns the parameter row as constants. With the four columns here the
    ' result is: "SELECT", then CAST('' AS NVARCHAR(100)) AS FilterString, the two dates as
    ' CAST('yyyy-MM-dd' AS DATETIME) AS DateFrom/DateTo, CAST('N' AS NVARCHAR(100)) AS
    ' IsDuplicatedCopy, and finally FROM AcUtilDual.
    Dim vSQLReportParams As System.Text.StringBuilder = New System.Text.StringBuilder
    Dim I As Integer = 1
    If vDr.Table.Columns.Count > 0 Then
      vSQLReportParams.AppendLine("SELECT ")
      For Each vColumn As DataColumn In vDr.Table.Columns
        ' Date in VB is System.DateTime, so the two Date columns take this branch. The format
        ' keeps only the day, so any time part of the report dates is dropped.
        If vColumn.DataType Is GetType(DateTime) Then
          vSQLReportParams.AppendFormat("CAST('{0}' AS DATETIME)", Convert.ToDateTime(vDr(vColumn)).ToString("yyyy-MM-dd"))
        ElseIf vColumn.DataType Is GetType(Int32) Then
          vSQLReportParams.AppendFormat("CAST('{0}' AS INTEGER)", vDr(vColumn).ToString)
        ElseIf vColumn.DataType Is GetType(Decimal) Then
          vSQLReportParams.AppendFormat("CAST('{0}' AS NUMERIC(18,2))", vDr(vColumn).ToString)
        ElseIf vColumn.DataType Is GetType(String) Then
          ' String values are placed between single quotes as they are, and cast to NVARCHAR(100).
          vSQLReportParams.AppendFormat("CAST('{0}' AS NVARCHAR(100))", vDr(vColumn).ToString)
        Else
          vSQLReportParams.AppendFormat("'{0}'", vDr(vColumn).ToString)
        End If
        vSQLReportParams.Append(" AS ")
        vSQLReportParams.Append(vColumn.ColumnName)
        If I < vDr.Table.Columns.Count Then
          vSQLReportParams.Append(", ")
        End If
        ' Each column ends its own line; the separator is added before the line break.
        vSQLReportParams.AppendLine("")
        I += 1
      Next
      vSQLReportParams.AppendLine("FROM AcUtilDual")
    End If

    ' DataSourceQueryFullBind and DataSourceQueryRaw are read back later, when the per-source
    ' report-query rows are built. Filling the columns is left to RegisterReportDataSource.
    Dim vReportDataSources As DataTable = New DataTable(FTableReportDataSource)
    With vReportDataSources
      .Columns.Add("ItemNo", GetType(Integer))
      .Columns.Add("DataSourceName", GetType(String))
      .Columns.Add("DataSourceQuery", GetType(String))
      .Columns.Add("DateFrom", GetType(Date))
      .Columns.Add("DateTo", GetType(Date))
      .Columns.Add("AsAtDate", GetType(Date))
      .Columns.Add("DataSourceQueryFullBind", GetType(String))
      .Columns.Add("DataSourceQueryRaw", GetType(String))
    End With

    ' Each default data source pairs the name the report sees with a default stored procedure.
    ' "MasterData" matters beyond naming: the send loop treats a MasterData result with no rows as
    ' empty data.
    Dim vDataSourceNameHeader = "MasterData"
    Dim vDataSourceQueryHeader = "pfims71990AcCusDebitNoteM"
    Dim vDataSourceNameDetail = "DetailData"
    Dim vDataSourceQueryDetail = "pfims71990AcCusDebitNoteD"
    Dim vDataSourceNameArticleMaster = "ArticleMasterData"
    Dim vDataSourceQueryArticleMaster = "pfims71990AcCusDebitNoteDArticleMaster"
    Dim vDataSourceNameArticle = "ArticleSummaryData"
    Dim vDataSourceQueryArticle = "pfims71990AcCusDebitNoteDArticle"
    Dim vDataSourceNameGSTitle = "GSTSummaryData"
    Dim vDataSourceQueryGST = "pfims71990AcCusDebitNoteMGSTSummary"

    ' When custom queries are enabled for the company, each procedure name is looked up by report
    ' object and data source name, with the default name passed along. When they are disabled, the
    ' defaults above are used as they are.
    Dim vCustomReportName As Boolean = SmartEInvoiceEmailScheduleManager.EnableReportCustomQuery(AcCompanyID, myDBConnection)
    If vCustomReportName = True Then
      vDataSourceQueryHeader = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, vDataSourceNameHeader, vDataSourceQueryHeader, myDBConnection)
      vDataSourceQueryDetail = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, vDataSourceNameDetail, vDataSourceQueryDetail, myDBConnection)
      vDataSourceQueryArticleMaster = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, vDataSourceNameArticleMaster, vDataSourceQueryArticleMaster, myDBConnection)
      vDataSourceQueryArticle = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, vDataSourceNameArticle, vDataSourceQueryArticle, myDBConnection)
      vDataSourceQueryGST = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, vDataSourceNameGSTitle, vDataSourceQueryGST, myDBConnection)
    End If

    ' BETWEEN with the same value on both sides limits the result to the one document number of
    ' this schedule. The generated filter text is then handed to every procedure as its
    ' FilterCriteria value.
    Dim vFilterCriteria = New SymeTra("AcCusDebitNoteMID BETWEEN @DocumentNo#s AND @DocumentNo#s")
    vFilterCriteria.SetParameter("DocumentNo", paramAcEInvoiceEmailScheduleM.DocumentNumber, True)
    Dim vFilterString As String = vFilterCriteria.GenerateScript(False)

    ' Set to False and not changed afterwards, so every command below sends an empty
    ' AccessibleLocationFilter with AccessibleLocationIsFiltered "N".
    Dim vFilteredByLocation As Boolean = False
    ' All five default commands and every custom one use the same nine parameters in the same
    ' order. A replacement procedure from GetReportStoredProcName must therefore accept this
    ' signature. The procedure name is placed inside square brackets in the script.
    Dim vCmdHeader As SymeTra = New SymeTra($"exec [{vDataSourceQueryHeader}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
    vCmdHeader.SetParameter("FilterCriteria", vFilterString, True)
    vCmdHeader.SetParameter("IsFiltered", "Y", True)
    ' No customer filter is applied: the filter is empty and CustomerIsFiltered is "N". The
    ' document filter alone selects the rows.
    vCmdHeader.SetParameter("CustomerFilter", String.Empty, True)
    vCmdHeader.SetParameter("CustomerIsFiltered", "N", True)
    If vFilteredByLocation = True Then
      vCmdHeader.SetParameter("AccessibleLocationFilter", String.Empty, True)
      vCmdHeader.SetParameter("AccessibleLocationIsFiltered", "Y", True)
    Else
      vCmdHeader.SetParameter("AccessibleLocationFilter", String.Empty, True)
      vCmdHeader.SetParameter("AccessibleLocationIsFiltered", "N", True)
    End If
    ' Both dates come from the detail row, which DoSyncData fills with the document date. Each
    ' procedure therefore receives a range of one day.
    vCmdHeader.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
    vCmdHeader.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
    vCmdHeader.SetParameter("AcCompanyID", AcCompanyID, True)

    ' Same parameter set as the header command, aimed at the detail procedure.
    Dim vCmdDetail As SymeTra = New SymeTra($"exec [{vDataSourceQueryDetail}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
    vCmdDetail.SetParameter("FilterCriteria", vFilterString, True)
    vCmdDetail.SetParameter("IsFiltered", "Y", True)
    vCmdDetail.SetParameter("CustomerFilter", String.Empty, True)
    vCmdDetail.SetParameter("CustomerIsFiltered", "N", True)
    If vFilteredByLocation = True Then
      vCmdDetail.SetParameter("AccessibleLocationFilter", String.Empty, True)
      vCmdDetail.SetParameter("AccessibleLocationIsFiltered", "Y", True)
    Else
      vCmdDetail.SetParameter("AccessibleLocationFilter", String.Empty, True)
      vCmdDetail.SetParameter("AccessibleLocationIsFiltered", "N", True)
    End If
    vCmdDetail.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
    vCmdDetail.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
    vCmdDetail.SetParameter("AcCompanyID", AcCompanyID, True)

    ' Same parameter set, aimed at the article master procedure.
    Dim vCmdArticleMaster As SymeTra = New SymeTra($"exec [{vDataSourceQueryArticleMaster}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
    vCmdArticleMaster.SetParameter("FilterCriteria", vFilterString, True)
    vCmdArticleMaster.SetParameter("IsFiltered", "Y", True)
    vCmdArticleMaster.SetParameter("CustomerFilter", String.Empty, True)
    vCmdArticleMaster.SetParameter("CustomerIsFiltered", "N", True)
    If vFilteredByLocation = True Then
      vCmdArticleMaster.SetParameter("AccessibleLocationFilter", String.Empty, True)
      vCmdArticleMaster.SetParameter("AccessibleLocationIsFiltered", "Y", True)
    Else
      vCmdArticleMaster.SetParameter("AccessibleLocationFilter", String.Empty, True)
      vCmdArticleMaster.SetParameter("AccessibleLocationIsFiltered", "N", True)
    End If
    vCmdArticleMaster.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
    vCmdArticleMaster.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
    vCmdArticleMaster.SetParameter("AcCompanyID", AcCompanyID, True)

    ' Same parameter set, aimed at the article summary procedure.
    Dim vCmdArticle As SymeTra = New SymeTra($"exec [{vDataSourceQueryArticle}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
    vCmdArticle.SetParameter("FilterCriteria", vFilterString, True)
    vCmdArticle.SetParameter("IsFiltered", "Y", True)
    vCmdArticle.SetParameter("CustomerFilter", String.Empty, True)
    vCmdArticle.SetParameter("CustomerIsFiltered", "N", True)
    If vFilteredByLocation = True Then
      vCmdArticle.SetParameter("AccessibleLocationFilter", String.Empty, True)
      vCmdArticle.SetParameter("AccessibleLocationIsFiltered", "Y", True)
    Else
      vCmdArticle.SetParameter("AccessibleLocationFilter", String.Empty, True)
      vCmdArticle.SetParameter("AccessibleLocationIsFiltered", "N", True)
    End If
    vCmdArticle.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
    vCmdArticle.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
    vCmdArticle.SetParameter("AcCompanyID", AcCompanyID, True)

    ' Same parameter set, aimed at the GST summary procedure.
    Dim vCmdGST As SymeTra = New SymeTra($"exec [{vDataSourceQueryGST}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
    vCmdGST.SetParameter("FilterCriteria", vFilterString, True)
    vCmdGST.SetParameter("IsFiltered", "Y", True)
    vCmdGST.SetParameter("CustomerFilter", String.Empty, True)
    vCmdGST.SetParameter("CustomerIsFiltered", "N", True)
    If vFilteredByLocation = True Then
      vCmdGST.SetParameter("AccessibleLocationFilter", String.Empty, True)
      vCmdGST.SetParameter("AccessibleLocationIsFiltered", "Y", True)
    Else
      vCmdGST.SetParameter("AccessibleLocationFilter", String.Empty, True)
      vCmdGST.SetParameter("AccessibleLocationIsFiltered", "N", True)
    End If
    vCmdGST.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
    vCmdGST.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
    vCmdGST.SetParameter("AcCompanyID", AcCompanyID, True)

    ' Registers the header source as ItemNo 1 and passes three forms of the command: the script
    ' without date binding, the fully generated script, and the raw SQL template. The .Value reads
    ' throw if the detail's report dates are empty. The last two date arguments both take
    ' Report_DateTo, which DoSyncData sets to the same document date as Report_AsAtDate.
    SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(vReportDataSources, 1,
                                                               vDataSourceNameHeader, vCmdHeader.GenerateScriptWithoutDateBinding,
                                                               vCmdHeader.GenerateScript(False), vCmdHeader.SQL,
                                                               paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value,
                                                               paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)

    ' Detail source as ItemNo 2.
    SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(vReportDataSources, 2,
                                                               vDataSourceNameDetail, vCmdDetail.GenerateScriptWithoutDateBinding,
                                                               vCmdDetail.GenerateScript(False), vCmdDetail.SQL,
                                                               paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value,
                                                               paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)

    ' Article master source as ItemNo 3.
    SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(vReportDataSources, 3,
                                                           vDataSourceNameArticleMaster, vCmdArticleMaster.GenerateScriptWithoutDateBinding,
                                                           vCmdArticleMaster.GenerateScript(False), vCmdArticleMaster.SQL,
                                                           paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value,
                                                           paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)

    ' Article summary source as ItemNo 4.
    SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(vReportDataSources, 4,
                                                           vDataSourceNameArticle, vCmdArticle.GenerateScriptWithoutDateBinding,
                                                           vCmdArticle.GenerateScript(False), vCmdArticle.SQL,
                                                           paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value,
                                                           paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)

    ' GST summary source as ItemNo 5.
    SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(vReportDataSources, 5,
                                                           vDataSourceNameGSTitle, vCmdGST.GenerateScriptWithoutDateBinding,
                                                           vCmdGST.GenerateScript(False), vCmdGST.SQL,
                                                           paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value,
                                                           paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)

    'Register extra queries
    If vCustomReportName = True Then
      ' Each custom row supplies its own ItemNo, procedure name and data source name. These rows
      ' are registered after the five defaults, so their display sequence follows them.
      Dim vDtCustomerReportDataSource As DataTable = SmartEInvoiceEmailScheduleManager.GetReportCustomDataSource(FReportObjectID, myDBConnection)
      For Each vRow As DataRow In vDtCustomerReportDataSource.Rows
        Dim vItemNo As Integer = Convert.ToInt32(vRow("ItemNo"))
        Dim vCustomReportQueryName = vRow("CustomQueryName").ToString
        Dim vDataSourceName = vRow("DataSourceName").ToString

        ' The custom procedure receives the same filter, flags, dates and company as the defaults,
        ' so it must take the same nine parameters in order.
        Dim vCmdCustomReportDataSource = New SymeTra($"exec [{vCustomReportQueryName}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        With vCmdCustomReportDataSource
          .SetParameter("FilterCriteria", vFilterString, True)
          .SetParameter("IsFiltered", "Y", True)
          .SetParameter("CustomerFilter", String.Empty, True)
          .SetParameter("CustomerIsFiltered", "N", True)
          If vFilteredByLocation = True Then
            .SetParameter("AccessibleLocationFilter", String.Empty, True)
            .SetParameter("AccessibleLocationIsFiltered", "Y", True)
          Else
            .SetParameter("AccessibleLocationFilter", String.Empty, True)
            .SetParameter("AccessibleLocationIsFiltered", "N", True)
          End If
          .SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
          .SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
          .SetParameter("AcCompanyID", AcCompanyID, True)
        End With

        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(vReportDataSources, vItemNo,
                                                                   vDataSourceName, vCmdCustomReportDataSource.GenerateScriptWithoutDateBinding,
                                                                   vCmdCustomReportDataSource.GenerateScript(False), vCmdCustomReportDataSource.SQL,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
      Next
    End If

    ' Both tables must be in the dataset before it is serialized below. Changes made after this
    ' point would not reach DataSourceObject.
    vReportDS.Tables.Add(vReportParams)
    vReportDS.Tables.Add(vReportDataSources)

    ' The dataset is wrapped in SerializeReportDataset so the generic XML serializer can write it
    ' as a single object.
    Dim vSerializeReportDataset As SerializeReportDataset = New SerializeReportDataset
    vSerializeReportDataset.DsReport = vReportDS

    'ReportQuery (MasterData/Header)
    Dim vDocument As AcEInvoiceEmailScheduleDReportQuery = New AcEInvoiceEmailScheduleDReportQuery
    ' Display sequence counter, starting at 1 for the parameter row. With the five defaults and,
    ' say, two custom sources, the rows get sequences 1 to 8.
    Dim vItemNoDoc As Integer = 1
    With vDocument
      .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
      .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
      ' Every report-query row takes the detail's ItemNo. The send loop fetches them by schedule
      ' header id and that ItemNo.
      .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
      .ItemDisplaySeq = vItemNoDoc
      .DataSourceName = FTableReportParams
      ' All three query columns hold the same constant SELECT, since the parameter row has no
      ' binding stages.
      .DataSourceQuery = vSQLReportParams.ToString
      .DataSourceQueryPartialBinded = vSQLReportParams.ToString
      .DataSourceQueryRaw = vSQLReportParams.ToString
      ' The serialized XML is encoded as UTF-8, compressed, and stored only on this first row. The
      ' per-source rows below leave DataSourceObject unset.
      .DataSourceObject = SmartLib.Compress(System.Text.Encoding.UTF8.GetBytes(GenericXmlSerializer.SerializeObject(Of SerializeReportDataset)(vSerializeReportDataset)))
      .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
      .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
      .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
      .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
      .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
      .Stamp = 0
    End With
    paramAcEInvoiceEmailScheduleDReportQueryList.Add(vDocument)

    'ReportQuery (DetailData/Line)
    Dim vReportQueryDetailData As List(Of AcEInvoiceEmailScheduleDReportQuery) = New List(Of AcEInvoiceEmailScheduleDReportQuery)
    ' Rows are read back in registration order: the five defaults, then any custom sources.
    For Each vRowReportDataSource As DataRow In vReportDataSources.Rows
      Dim vItemNo As Integer = Convert.ToInt32(vRowReportDataSource("ItemNo"))
      Dim vDataSourceName = vRowReportDataSource("DataSourceName").ToString
      Dim vDataSourceQuery = vRowReportDataSource("DataSourceQuery").ToString
      Dim vDataSourceQueryFullBind = vRowReportDataSource("DataSourceQueryFullBind").ToString
      Dim vDataSourceQueryRaw = vRowReportDataSource("DataSourceQueryRaw").ToString

      vItemNoDoc += 1

      Dim vDocumentDetailData As AcEInvoiceEmailScheduleDReportQuery = New AcEInvoiceEmailScheduleDReportQuery
      With vDocumentDetailData
        .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
        .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
        .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
        .ItemDisplaySeq = vItemNoDoc
        .DataSourceName = vDataSourceName
        ' The fully bound script goes into DataSourceQuery. That is the column whose text the send
        ' loop runs as-is, without adding parameters. The script without date binding goes into
        ' DataSourceQueryPartialBinded.
        .DataSourceQuery = vDataSourceQueryFullBind
        .DataSourceQueryPartialBinded = vDataSourceQuery
        .DataSourceQueryRaw = vDataSourceQueryRaw
        .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
        .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
        .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
        .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
        .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
        .Stamp = 0
      End With
      vReportQueryDetailData.Add(vDocumentDetailData)
    Next
    ' Added after the parameter row, so the list always starts with ReportParams and then follows
    ' registration order.
    paramAcEInvoiceEmailScheduleDReportQueryList.AddRange(vReportQueryDetailData)

    Return result
  End Function

  ''' <summary>
  ''' Sends every pending schedule returned for this task, document type, project and company. Each
  ''' schedule passes through nine logged steps, and its detail row is updated to SUCCESS or FAILED.
  ''' A failure inside one schedule is recorded on that row and the loop moves on. A failure outside
  ''' the per-schedule Try marks the run Failed and stops the remaining schedules.
  ''' </summary>
  Private Function DoSendScheduledEInvoiceEmail() As Boolean
    Dim vDT As DataTable = New DataTable
    ' A separate connection, opened here and closed in Finally, whatever the outcome.
    Dim vConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

    Try
      vConn.Open()

      ' Now is passed as the cut-off time. Schedules created moments earlier by DoSyncData carry
      ' midnight of today as their ScheduleDateTime, which is before this value.
      Dim strSQL = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
      Using vDA As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(strSQL, vConn)
        vDA.SelectCommand.CommandType = CommandType.Text
        ' Each query in this method allows 600 seconds, far more than the default 30. Long report
        ' procedures can therefore run without timing out.
        vDA.SelectCommand.CommandTimeout = 600
        vDA.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now)
        vDA.SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
        vDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString)
        vDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", AcEInvoiceProjectMID)
        vDA.SelectCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)

        vDA.Fill(vDT)
      End Using

      Dim RowCount As Integer = 0
      Dim TotalCount As Integer = vDT.Rows.Count
      pbarMaster.Position = 0
      ' The bar's maximum is the pending count, and it advances by one per schedule before that
      ' schedule is processed.
      pbarMaster.Properties.Maximum = TotalCount
      For Each vRow As DataRow In vDT.Rows
        Dim vAcCompanyID = vRow("AcCompanyID").ToString
        Dim vAcEInvoiceEmailScheduleMID = vRow("AcEInvoiceEmailScheduleMID").ToString
        Dim vScheduleDateTime = Convert.ToDateTime(vRow("ScheduleDateTime"))
        Dim vReportTitle = vRow("ReportTitle").ToString

        Dim vDocumentNumber = vRow("DocumentNumber").ToString
        Dim vDocumentType = vRow("DocumentType").ToString
        ' Only the exact text "Y" enables sending with empty data. "N", lower case, an empty value
        ' or NULL all give False.
        Dim vEnableEmailSendWithEmptyData As Boolean = IIf(vRow("EnableEmailSendWithEmptyData").ToString = "Y", True, False)
        ' Becomes True only when the MasterData source returns at least one row.
        Dim vHasDataReported As Boolean = False

        ' Taken once per schedule before any work. It becomes the process date, process time and
        ' send start. The send end is the moment the outcome is written, so the two bracket the
        ' processing time.
        Dim vDtScheduleDateTime = Now

        RowCount += 1

        lblProgress.Text = $"Sending scheduled email: {vAcEInvoiceEmailScheduleMID} scheduled on {vScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss")} for report [{vReportTitle}]...[{RowCount.ToString}/{TotalCount.ToString}]"
        DoAddLog(lblProgress.Text)

        pbarMaster.Position += 1
        ' Lets the form repaint the label and progress bar between schedules, since the loop runs
        ' on the calling thread.
        Application.DoEvents()

        Dim vMySmartEInvoiceEmailScheduleManager As SmartEInvoiceEmailScheduleManager
        Dim vStep As Integer = 0

        Dim vDT_ReportParams As DataTable
        Dim vDS_ReportDataSource As DataTable

        ' The manager is built from the pending row, and its EmailHeader supplies the ids used by
        ' every later query. The constructor runs outside the inner Try, so an exception from it
        ' reaches the outer handler and ends the loop.
        vMySmartEInvoiceEmailScheduleManager = New SmartEInvoiceEmailScheduleManager(vRow)
        Try
          vStep = 1
          DoAddLog($"  Document Number: {vDocumentNumber} Document Type: {vDocumentType}")
          DoAddLog("  Preparing email data sources...[1/9]")
          ' Loads the report-query rows saved for this schedule by header id and ItemNo, then
          ' hands them to the manager as the email's data sources.
          Dim strSQLGetAcEInvoiceEmailScheduleDReportQuery = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"

          Dim MyDTAcEInvoiceEmailScheduleDReportQuery As DataTable = New DataTable
          Using MyDA As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(strSQLGetAcEInvoiceEmailScheduleDReportQuery, vConn)
            MyDA.SelectCommand.CommandType = CommandType.Text
            MyDA.SelectCommand.CommandTimeout = 600
            MyDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", vMySmartEInvoiceEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
            MyDA.SelectCommand.Parameters.AddWithValue("ItemNo", vMySmartEInvoiceEmailScheduleManager.EmailHeader.ItemNo)
            MyDA.SelectCommand.Parameters.AddWithValue("AcCompanyID", vMySmartEInvoiceEmailScheduleManager.EmailHeader.AcCompanyID)
            MyDA.Fill(MyDTAcEInvoiceEmailScheduleDReportQuery)
          End Using
          vMySmartEInvoiceEmailScheduleManager.DoAddEmailReportDataSources(MyDTAcEInvoiceEmailScheduleDReportQuery)

          DoAddLog("  Preparing report dataset (Company Profile)...[2/9]")
          ' Company profile rows for the header's company, added to the report under the name
          ' "Company Profile".
          Dim vSQLCompanyProfile = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"

          Dim vDtCompanyProfile As DataTable = New DataTable
          Using vDa As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(vSQLCompanyProfile, vConn)
            vDa.SelectCommand.CommandType = CommandType.Text
            vDa.SelectCommand.CommandTimeout = 600
            vDa.SelectCommand.Parameters.AddWithValue("AcCompanyID", vMySmartEInvoiceEmailScheduleManager.EmailHeader.AcCompanyID)
            vDa.Fill(vDtCompanyProfile)
          End Using

          DoAddLog("  Preparing report dataset (User Profile)...[3/9]")
          ' Only the id and name of the scheduling user are read, for the "User Profile" report
          ' data.
          Dim vSQLUserProfile = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"

          Dim vDtUser As DataTable = New DataTable
          Using vDa As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(vSQLUserProfile, vConn)
            vDa.SelectCommand.CommandType = CommandType.Text
            vDa.SelectCommand.CommandTimeout = 600
            vDa.SelectCommand.Parameters.AddWithValue("AcUserID", vMySmartEInvoiceEmailScheduleManager.EmailHeader.AcUserID)
            vDa.Fill(vDtUser)
          End Using

          vMySmartEInvoiceEmailScheduleManager.DoAddReportData_CompanyProfile(vDtCompanyProfile, "Company Profile")
          vMySmartEInvoiceEmailScheduleManager.DoAddReportData_UserProfile(vDtUser, "User Profile")

          DoAddLog("  Preparing report dataset (Report Parameters)...[4/9]")
          ' The parameter table is built from the stored ReportParams data source and is not run
          ' as a query below.
          vDT_ReportParams = vMySmartEInvoiceEmailScheduleManager.DoAddReportData_ReportParams()
          vStep = 2

          DoAddLog("  Preparing report dataset (Report Data Sources)...[5/9]")
          '3. Get all report data source
          For Each vDataSource In vMySmartEInvoiceEmailScheduleManager.EmailReportDataSource
            ' The parameter row stored by DoGenerate_AcEInvoiceEmailScheduleDReportQuery is
            ' skipped here. Its name matches FTableReportParams.
            If vDataSource.DataSourceName.Equals("ReportParams") = False Then
              vDS_ReportDataSource = New DataTable
              ' The stored query already has its values bound, so it runs as plain text with no
              ' command parameters.
              Dim vSQL = vDataSource.DataSourceQuery
              Using vDA = New SqlClient.SqlDataAdapter(vSQL, vConn)
                vDA.SelectCommand.CommandType = CommandType.Text
                vDA.SelectCommand.CommandTimeout = 600
                vDA.Fill(vDS_ReportDataSource)
              End Using
              ' Only the MasterData source decides whether the document produced data. Empty
              ' detail or summary sources do not count.
              If vDataSource.DataSourceName.Equals("MasterData") = True Then
                If vDS_ReportDataSource.Rows.Count > 0 Then
                  vHasDataReported = True
                End If
              End If
              ' Each result is added under its data source name, which the report uses to bind it.
              vMySmartEInvoiceEmailScheduleManager.DoAddReportData(vDS_ReportDataSource, vDataSource.DataSourceName)
            End If
          Next

          DoAddLog("  Preparing report...[6/9]")
          vMySmartEInvoiceEmailScheduleManager.DoReport_Build()
          vStep = 3

          DoAddLog("  Sending email...[7/9]")
          ' The manager receives both flags. The log text written below follows the same pair of
          ' flags.
          vMySmartEInvoiceEmailScheduleManager.DoReport_SendEmail(vEnableEmailSendWithEmptyData, vHasDataReported)
          vStep = 4

          DoAddLog("  Saving record state...[8/9]")
          Dim vDtEmailSchedule As DataTable = New DataTable
          ' The detail row is reloaded by header id and ItemNo so the command builder can generate
          ' an UPDATE. That UPDATE requires the table to expose a primary key.
          Dim vSQLSelectEmailSchedule = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
          Using vDa As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(vSQLSelectEmailSchedule, vConn)
            vDa.SelectCommand.CommandType = CommandType.Text
            vDa.SelectCommand.CommandTimeout = 600
            vDa.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", vMySmartEInvoiceEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
            vDa.SelectCommand.Parameters.AddWithValue("ItemNo", vMySmartEInvoiceEmailScheduleManager.EmailHeader.ItemNo)
            Dim vCB = New SqlClient.SqlCommandBuilder(vDa)
            vDa.Fill(vDtEmailSchedule)
            ' If the row is no longer there, nothing is written and no error is raised.
            If vDtEmailSchedule.Rows.Count > 0 Then
              Dim vDr As DataRow = vDtEmailSchedule.Rows(0)
              If vMySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment IsNot Nothing Then
                ' Attachment names are cut to 100 characters. A 130-character name keeps its first
                ' 100, which can drop the ".pdf" ending. A Nothing name leaves the stored value
                ' unchanged.
                If vMySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment.Length > 100 Then
                  vDr("FileNameAttachment") = vMySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment.Substring(0, 100)
                Else
                  vDr("FileNameAttachment") = vMySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment
                End If
              End If
              vDr("EmailSubject") = vMySmartEInvoiceEmailScheduleManager.EmailHeader.EmailSubject
              vDr("EmailMessageBodyMode") = vMySmartEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyMode
              vDr("EmailMessageBodyPlainText") = vMySmartEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyPlainText
              vDr("EmailMessageBodyHTML") = vMySmartEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyHTML
              ' The status is SUCCESS even when no email went out because of empty data. Only
              ' EmailProcessLog tells the two cases apart.
              vDr("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString 'SCHEDULED, PROCESSING, SUCCESS, FAILED
              vDr("EmailProcessBy") = FProcessBy
              ' The trigger method passed to RunProcess decides whether the row records AUTO or
              ' MANUAL.
              If SyncTriggerMethod = SmartEInvoiceEmailScheduleManager.SyncTriggerMethodEnum.AUTO Then
                vDr("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
              Else
                vDr("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
              End If
              vDr("EmailProcessDate") = vDtScheduleDateTime.Date
              vDr("EmailProcessDateTime") = vDtScheduleDateTime
              vDr("EmailSendStartDate") = vDtScheduleDateTime
              vDr("EmailSendEndDate") = Now
              ' With send-with-empty-data on, the log always reads "sent". With it off, the log
              ' reads "sent" only when MasterData had rows, and "No email sent due to empty data"
              ' otherwise.
              If vEnableEmailSendWithEmptyData = True Then
                vDr("EmailProcessLog") = "Email sent successfully."
              Else
                If vHasDataReported = True Then
                  vDr("EmailProcessLog") = "Email sent successfully."
                Else
                  vDr("EmailProcessLog") = "No email sent due to empty data."
                End If
              End If

              ' A success resets the retry count to 0, whatever earlier failures had added.
              vDr("EmailRetrySendCount") = 0
              ' The batch id comes from the manager's EmailHeader.FileBatchID after the send.
              vDr("AcEmailBatchID") = vMySmartEInvoiceEmailScheduleManager.EmailHeader.FileBatchID
              vDa.Update(vDtEmailSchedule)
            End If
          End Using
          vStep = 5
          DoAddLog("  Process completed.[9/9]")

        Catch ex As Exception
          ' The error goes to the screen log and to SyncErrorLog, but SyncStatus is not changed
          ' here. The loop goes on with the next schedule.
          DoAddLog(ex.Message)
          SyncErrorLog.AppendLine(ex.Message)

          ' Same reload and update as the success path, writing FAILED and the exception text. An
          ' exception thrown inside this handler reaches the outer handler and stops the loop.
          Dim vDtEmailSchedule As DataTable = New DataTable
          Dim vSQLSelectEmailSchedule = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
          Using vDa As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(vSQLSelectEmailSchedule, vConn)
            vDa.SelectCommand.CommandType = CommandType.Text
            vDa.SelectCommand.CommandTimeout = 600
            vDa.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", vMySmartEInvoiceEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
            vDa.SelectCommand.Parameters.AddWithValue("ItemNo", vMySmartEInvoiceEmailScheduleManager.EmailHeader.ItemNo)
            Dim vCB = New SqlClient.SqlCommandBuilder(vDa)
            vDa.Fill(vDtEmailSchedule)
            If vDtEmailSchedule.Rows.Count > 0 Then
              Dim vDr As DataRow = vDtEmailSchedule.Rows(0)
              If vMySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment IsNot Nothing Then
                If vMySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment.Length > 100 Then
                  vDr("FileNameAttachment") = vMySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment.Substring(0, 100)
                Else
                  vDr("FileNameAttachment") = vMySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment
                End If
              End If
              vDr("EmailSubject") = vMySmartEInvoiceEmailScheduleManager.EmailHeader.EmailSubject
              vDr("EmailMessageBodyMode") = vMySmartEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyMode
              vDr("EmailMessageBodyPlainText") = vMySmartEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyPlainText
              vDr("EmailMessageBodyHTML") = vMySmartEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyHTML
              vDr("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString 'SCHEDULED, PROCESSING, SUCCESS, FAILED
              vDr("EmailProcessBy") = FProcessBy
              If SyncTriggerMethod = SmartEInvoiceEmailScheduleManager.SyncTriggerMethodEnum.AUTO Then
                vDr("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
              Else
                vDr("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
              End If
              vDr("EmailProcessDate") = vDtScheduleDateTime.Date
              vDr("EmailProcessDateTime") = vDtScheduleDateTime
              vDr("EmailSendStartDate") = vDtScheduleDateTime
              vDr("EmailSendEndDate") = Now
              vDr("EmailProcessLog") = $"Process failed. {ex.Message}"

              ' Each failed attempt adds one to the stored count, for example 2 becomes 3. Only
              ' the success branch resets it.
              vDr("EmailRetrySendCount") = Convert.ToInt32(vDr("EmailRetrySendCount")) + 1
              vDr("AcEmailBatchID") = vMySmartEInvoiceEmailScheduleManager.EmailHeader.FileBatchID
              vDa.Update(vDtEmailSchedule)
            End If
          End Using

        End Try
      Next

    Catch ex As Exception
      ' Covers failures outside the per-schedule Try: opening the connection, the pending query,
      ' and the manager constructor.
      SyncErrorLog.AppendLine(ex.Message)
      SyncStatus = SyncStatusEnum.Failed
    Finally
      ' Runs after success or failure, closing the connection and clearing the progress label.
      vConn.Close()

      lblProgress.Text = "-"
    End Try
  End Function

  ''' <summary>
  ''' Schedules one email per document for each active task. Each schedule is saved in its own
  ''' transaction before the next document is read. After the scheduling Try and the connection
  ''' close, DoSendScheduledEInvoiceEmail runs whether scheduling succeeded or not.
  ''' </summary>
  Protected Overrides Async Sub DoSyncData()
    MyBase.DoSyncData()

    ' The connection is replaced on each run. An error from Open is logged here, and the queries
    ' below use this connection.
    FmyConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
    Try
      FmyConnection.Open()
    Catch ex As Exception
      SyncErrorLog.AppendLine(ex.Message)
    End Try

    ' A millisecond timestamp that serves as the task log key. It is used only when the run fails.
    Dim vTaskID As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
    Dim vMinAPILevel As Integer = 1
    Dim vHasError As Boolean = False
    Dim vErrorMessage As String = String.Empty
    ' Start time of the run. The failure log subtracts it from the catch time to get the duration.
    Dim vClockDateFrom As Date = Now
    Dim vClockDateTo As Date = Now
    Dim vDisplayDateFrom As String = String.Empty
    Dim vDisplayDateTo As String = String.Empty
    Dim vRowCount As Integer = 0
    Dim vExceptionCount As Integer = 0
    ' The maximum is reset to 0 until the first task's document count is known.
    pbarMaster.Properties.Maximum = 0
    pbarMaster.Position = 0

    Dim vSmartEInvoiceRestApiClientManager As SmartEInvoiceRestApiClientManager = New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

    Try
      ' Active tasks for this task id, document type and company. LastSyncDate comes from
      ' GetLastSyncDateByType, and the document query below repeats it.
      Dim MyCmd As SymeTra = New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTask @AcEInvoiceTaskMID#s, @DocumentType#s, @AcCompanyID#s, @LastSyncDate#t")
      With MyCmd
        .SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
        .SetParameter("DocumentType", FDocumentType, True)
        .SetParameter("AcCompanyID", AcCompanyID, True)
        .SetParameter("LastSyncDate", GetLastSyncDateByType)
      End With
      Dim dt As DataTable = MyCmd.ExecuteDataTable(FmyConnection)

      vRowCount = dt.Rows.Count
      For Each vRowTask As DataRow In dt.Rows
        ' A 1-based task counter used only in the progress text, for example [2/5].
        vExceptionCount += 1

        Dim vAcEInvoiceEmailMID As String = vRowTask("AcEInvoiceEmailMID").ToString
        Dim vAcEInvoiceTaskMID As String = vRowTask("AcEInvoiceTaskMID").ToString
        ' The project id comes from this instance, not from the task row.
        Dim vAcEInvoiceProjectMID As String = AcEInvoiceProjectMID
        Dim vAcCompanyEmailSettingID As String = vRowTask("AcCompanyEmailSettingID").ToString
        Dim vAcCompanyEmailMessageID As String = vRowTask("AcCompanyEmailMessageID").ToString
        ' Starts empty and is set for each document from its EInvoiceRegEmail_Buyer column. CC and
        ' BCC come from the task and are the same for all of its documents.
        Dim vEmail_TO As String = String.Empty
        Dim vEmail_CC As String = vRowTask("Email_CC").ToString
        Dim vEmail_BCC As String = vRowTask("Email_BCC").ToString
        Dim vAcObjectID As String = vRowTask("AcObjectID").ToString
        Dim vAcReportFormatID As String = vRowTask("AcReportFormatID").ToString
        Dim vReportTitle As String = vRowTask("ReportTitle").ToString
        ' Today is midnight. Every schedule created in this run therefore has a ScheduleDateTime
        ' earlier than the Now that DoSendScheduledEInvoiceEmail passes moments later.
        Dim vScheduleDateFrom As Date = Today
        Dim vScheduleDateTo As Date = Today
        Dim vAcUserID As String = vRowTask("AcUserID").ToString
        Dim vProcessBy As String = FProcessBy
        Dim vProcessAt As Date = Now
        Dim vEmailSubject As String = vRowTask("EmailSubject").ToString
        Dim vEmailMessageBodyMode As String = vRowTask("EmailMessageBodyMode").ToString
        Dim vEmailMessageBodyPlainText As String = vRowTask("EmailMessageBodyPlainText").ToString
        Dim vEmailMessageBodyHTML As String = vRowTask("EmailMessageBodyHTML").ToString

        lblProgress.Text = $"Process activate tasks:  {vAcEInvoiceTaskMID}...[{vExceptionCount.ToString}/{vRowCount.ToString}]"
        DoAddLog(lblProgress.Text)

        ' Documents of this task, selected by the same task id, type, company and last sync date,
        ' plus the task's email id.
        Dim MyCmdDocument As SymeTra = New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTaskDocument @AcEInvoiceTaskMID#s, @DocumentType#s, @AcEInvoiceEmailMID#s, @AcCompanyID#s, @LastSyncDate#t")
        With MyCmdDocument
          .SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
          .SetParameter("DocumentType", FDocumentType, True)
          .SetParameter("AcEInvoiceEmailMID", vAcEInvoiceEmailMID, True)
          .SetParameter("AcCompanyID", AcCompanyID, True)
          .SetParameter("LastSyncDate", GetLastSyncDateByType)
        End With
        Dim dtResult As DataTable = MyCmdDocument.ExecuteDataTable(FmyConnection)

        Dim X1 As Integer = 0
        Dim X1Total = dtResult.Rows.Count
        ' The progress bar is reset for each task to count that task's documents.
        pbarMaster.Properties.Maximum = X1Total
        pbarMaster.Position = 0
        Application.DoEvents()
        For Each row1 As DataRow In dtResult.Rows
          X1 += 1

          Dim vDocumentSource As String = row1("DocumentSource").ToString
          Dim vDocumentType As String = row1("DocumentType").ToString
          Dim vDocumentNumber As String = row1("DocumentNumber").ToString
          Dim vAcLocationID As String = row1("AcLocationID").ToString
          Dim vDocumentDate As Date = Convert.ToDateTime(row1("DocumentDate"))
          Dim vDocumentCardID As String = row1("DocumentCardID").ToString
          Dim vReferenceNumber As String = row1("ReferenceNumber").ToString
          ' The recipient is read for each document and overwrites the value from the previous
          ' one.
          vEmail_TO = row1("EInvoiceRegEmail_Buyer").ToString

          lblProgress.Text = $"  Generate scheduled email for Document: {vDocumentNumber}...[{X1.ToString}/{X1Total.ToString}]"
          DoAddLog(lblProgress.Text)

          pbarMaster.Position += 1
          Application.DoEvents()

          Dim vAcEInvoiceEmailScheduleM As AcEInvoiceEmailScheduleM = New AcEInvoiceEmailScheduleM
          With vAcEInvoiceEmailScheduleM
            ' Each document gets a new header id, so every document becomes a separate schedule
            ' with its own email.
            .AcEInvoiceEmailScheduleMID = Guid.NewGuid.ToString
            .AcEInvoiceEmailMID = vAcEInvoiceEmailMID
            .AcEInvoiceTaskMID = vAcEInvoiceTaskMID
            .AcEInvoiceProjectMID = vAcEInvoiceProjectMID
            .AcLocationID = vAcLocationID
            .DocumentSource = vDocumentSource
            .DocumentType = vDocumentType
            .DocumentDate = vDocumentDate
            .DocumentCardID = vDocumentCardID
            .DocumentNumber = vDocumentNumber
            .ReferenceNumber = vReferenceNumber
            .IsActive = "Y"
            .AcCompanyID = AcCompanyID
            .AcCompanyEmailSettingID = vAcCompanyEmailSettingID
            .AcCompanyEmailMessageID = vAcCompanyEmailMessageID
            .Email_TO = vEmail_TO
            .Email_CC = vEmail_CC
            .Email_BCC = vEmail_BCC
            .AcObjectID = vAcObjectID
            .AcReportFormatID = vAcReportFormatID
            .ScheduleDateFrom = vScheduleDateFrom
            .ScheduleDateTo = vScheduleDateTo
            .AcUserID = vAcUserID
            .CreateBy = vProcessBy
            .CreateDate = vProcessAt
            .EditBy = vProcessBy
            .EditDate = vProcessAt
            .Stamp = 0
          End With

          Dim vAcEInvoiceEmailScheduleD As List(Of AcEInvoiceEmailScheduleD) = New List(Of AcEInvoiceEmailScheduleD)
          Dim vDetailRow As AcEInvoiceEmailScheduleD = New AcEInvoiceEmailScheduleD
          ' The folder under the application directory is created if it is missing. The attachment
          ' name saved below holds only the file name, not this path.
          Dim vFilePath = $"{Application.StartupPath}\Email\Schedule\EInvoice\{FReportObjectID}"
          Dim vFileExtension = ".pdf"
          Dim vFileName As String = String.Empty
          ' The name comes from the task's report title. All documents of one task therefore share
          ' the same attachment file name.
          vFileName = SmartLib.DoFileNameAutoCorrection(vReportTitle)
          Dim vFullPathFileName = $"{vFilePath}\{vFileName}{vFileExtension}"
          If System.IO.Directory.Exists(vFilePath) = False Then
            System.IO.Directory.CreateDirectory(vFilePath)
          End If

          With vDetailRow
            .AcEInvoiceEmailScheduleDID = Guid.NewGuid.ToString
            .AcEInvoiceEmailScheduleMID = vAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
            ' Each header has a single detail row with ItemNo 1. The report-query rows copy this
            ' number, and the send loop queries by it.
            .ItemNo = 1
            .ItemDisplaySeq = 1
            .AcCompanyID = vAcEInvoiceEmailScheduleM.AcCompanyID
            .ScheduleDate = vAcEInvoiceEmailScheduleM.ScheduleDateFrom
            .ScheduleDateTime = vAcEInvoiceEmailScheduleM.ScheduleDateFrom
            ' All three report dates are the document date, giving the report procedures a one-day
            ' range that matches the document.
            .Report_AsAtDate = vDocumentDate
            .Report_DateFrom = vDocumentDate
            .Report_DateTo = vDocumentDate
            .FileAttachment = Nothing
            .FileNameAttachment = $"{vFileName}{vFileExtension}"
            .FileIsPasswordProtected = "N"
            .FilePassword = String.Empty
            .EmailSubject = vEmailSubject
            .EmailMessageBodyMode = vEmailMessageBodyMode
            .EmailMessageBodyPlainText = vEmailMessageBodyPlainText
            .EmailMessageBodyHTML = vEmailMessageBodyHTML
            ' The row starts as SCHEDULED with empty process fields. The send loop replaces them
            ' with SUCCESS or FAILED, the processing user, the method and the timestamps.
            .EmailProcessStatus = SmartEInvoiceEmailScheduleManager.SystemEmailProcessStatus.SCHEDULED.ToString
            .EmailProcessBy = String.Empty
            .EmailProcessMethod = String.Empty
            .EmailProcessDate = Nothing
            .EmailProcessDateTime = Nothing
            .EmailSendStartDate = Nothing
            .EmailSendEndDate = Nothing
            .EmailProcessLog = String.Empty
            .EmailMessageFile = Nothing
            .EmailRetrySendCount = 0
            .AcEmailBatchID = String.Empty
            .CreateBy = vAcEInvoiceEmailScheduleM.CreateBy
            .CreateDate = vAcEInvoiceEmailScheduleM.CreateDate
            .EditBy = vAcEInvoiceEmailScheduleM.EditBy
            .EditDate = vAcEInvoiceEmailScheduleM.EditDate
            .Stamp = vAcEInvoiceEmailScheduleM.Stamp
            ' "N" means an email whose MasterData is empty is not sent, and the log records that
            ' no email was sent.
            .EnableEmailSendWithEmptyData = "N"
          End With
          vAcEInvoiceEmailScheduleD.Add(vDetailRow)

          Dim vAcEInvoiceEmailScheduleDReportQuery As List(Of AcEInvoiceEmailScheduleDReportQuery) = New List(Of AcEInvoiceEmailScheduleDReportQuery)
          ' Must run before the save, because the report-query rows it appends are written in the
          ' same transaction. Its return value is not used.
          DoGenerate_AcEInvoiceEmailScheduleDReportQuery(vAcEInvoiceEmailScheduleDReportQuery, vDetailRow, vAcEInvoiceEmailScheduleM)

          'Save to Database
          Dim vErrorDuringSave As String = String.Empty
          ' A failed save throws. The outer handler then skips all remaining documents and tasks,
          ' while schedules already committed for earlier documents stay in the database.
          If DoSaveToDatabase(vAcEInvoiceEmailScheduleM,
                              vAcEInvoiceEmailScheduleD,
                              vAcEInvoiceEmailScheduleDReportQuery,
                              vErrorDuringSave) = False Then
            Throw New Exception("Failed to save to database. " & vErrorDuringSave)
          End If

          lblProgress.Text = $"    Generated scheduled email for Document saved to database."
          DoAddLog(lblProgress.Text)
        Next
      Next

      ' Reached only when every task and document was saved. The progress bar and label are
      ' cleared, and the run is marked Success.
      pbarMaster.Properties.Maximum = 0
      pbarMaster.Position = 0
      lblProgress.Text = "Process completed."
      Application.DoEvents()
      SyncStatus = SyncStatusEnum.Success

    Catch ex As Exception
      ' On failure the run is marked Failed and a task log entry is added. The duration is the
      ' catch time minus the start time, so a failure 1500 ms in records 1500 milliseconds.
      vHasError = False
      vErrorMessage = ex.Message
      lblProgress.Text = "Process completed with errors."
      SyncErrorLog.AppendLine(ex.Message)
      SyncStatus = SyncStatusEnum.Failed
      Application.DoEvents()

      'Add to log history
      vClockDateTo = Now
      Dim vExecutionDuration As TimeSpan = vClockDateTo - vClockDateFrom
      AddToTaskLog(vTaskID, vMinAPILevel, vHasError, vErrorMessage, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, vClockDateFrom, vClockDateTo, Convert.ToInt64(vExecutionDuration.TotalMilliseconds))
    End Try

    ' Errors on close are ignored, so a connection that never opened does not stop the sending
    ' step below.
    Try
      FmyConnection.Close()
    Catch ex As Exception

    End Try

    ' Runs after both a successful and a failed scheduling pass. It sends the schedules saved
    ' above together with any older pending ones.
    DoSendScheduledEInvoiceEmail()

  End Sub

End Class

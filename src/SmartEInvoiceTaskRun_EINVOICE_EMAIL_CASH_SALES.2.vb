' Turns cash-sales documents into scheduled e-invoice emails, then sends the emails that are due.
' DoSyncData reads the active email tasks for this task and document type. For each document it
' builds one schedule master, one detail and a set of report query rows.
' DoGenerate_AcEInvoiceEmailScheduleDReportQuery fills the query rows, and DoSaveToDatabase
' inserts all of them in one transaction. DoSyncData then always calls
' DoSendScheduledEInvoiceEmail, which loads pending schedules, runs their report queries, builds
' and mails each report and writes the outcome back to the detail row. The FReportObjectID,
' FDocumentType and FProcessBy fields and the ReportParams table name tie the generating and
' sending halves together.
Imports System.IO
Imports Newtonsoft.Json
Imports CsvHelper
Imports FlexCel.Core
Imports FlexCel.Report
Imports FlexCel.XlsAdapter
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.Export
Imports DevExpress.XtraSpreadsheet
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Text

''' <summary>
''' Relies on members not declared in this class, such as myDBConnection, AcCompanyID,
''' AcEInvoiceProjectMID, pbarMaster, lblProgress, SyncErrorLog, SyncStatus, DoAddLog and
''' AddToTaskLog.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_EMAIL_CASH_SALES
    Inherits SmartEInvoiceTaskBase
    ''' <summary>
    ''' Connection used only by DoSyncData for the task and document selection queries; it is
    ''' replaced there and closed before sending starts, while the save and send methods open their
    ''' own connections.
    ''' </summary>
    Private FmyConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Name of the parameters table and DataSourceName of the first report query row;
    ''' DoSendScheduledEInvoiceEmail compares names against the literal "ReportParams" to skip that
    ''' row, so the two must stay equal.
    ''' </summary>
    Private FTableReportParams As String = "ReportParams"
    ''' <summary>
    ''' Table name for the list of report data sources, one row per source, filled through
    ''' SmartEInvoiceEmailScheduleManager.RegisterReportDataSource.
    ''' </summary>
    Private FTableReportDataSource As String = "ReportDataSource"
    ''' <summary>
    ''' Report object key used to look up custom procedure names and custom data sources, and as the
    ''' last folder of the attachment directory.
    ''' </summary>
    Private FReportObjectID As String = "ims71430AcCSM"
    ''' <summary>
    ''' Written to CreateBy and EditBy of every generated schedule and to EmailProcessBy when a send
    ''' outcome is recorded.
    ''' </summary>
    Private FProcessBy As String = "PROCESS MANAGER"
    ''' <summary>
    ''' Passed to the task, document and pending-email procedures, so each of them is asked only for
    ''' this document type.
    ''' </summary>
    Private FDocumentType As String = "Cash Sales"
    ''' <summary>
    ''' Adds nothing of its own; the trigger method is forwarded unchanged to the base class.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    ''' <summary>
    ''' Binds this runner to its task; AcEInvoiceTaskMID.ToString() is the task key sent to the
    ''' selection and pending-email procedures.
    ''' </summary>
    Sub New()
        AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CASH_SALES
    End Sub
    ''' <summary>
    ''' Inserts one schedule master, its detail rows and its report query rows in a single
    ''' transaction and returns True only after Commit. Any exception puts its message into
    ''' paramError and returns False; because Commit has not run, disposing the connection at the
    ''' end of the Using leaves none of the three inserts in place. Empty detail or query lists
    ''' simply insert nothing into that table. The ByRef parameters are only read.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcEInvoiceEmailScheduleM As SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM, ByRef paramMyAcEInvoiceEmailScheduleD As List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD), ByRef paramMyAcEInvoiceEmailScheduleDReportQuery As List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery), ByRef paramError As String) As Boolean
        DoSaveToDatabase = False
        Try
            ' WHERE 1 = 2 returns no rows but full column metadata, giving empty tables with the
            ' right schema to add rows to and letting SqlCommandBuilder derive the INSERT
            ' statements.
            Dim sqlMaster As String = "SELECT * FROM AcEInvoiceEmailScheduleM WHERE 1 = 2"
            Dim sqlDetail As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE 1 = 2"
            Dim sqlDetail_ReportQuery As String = "SELECT * FROM AcEInvoiceEmailScheduleDReportQuery WHERE 1 = 2"
            Using MyNewConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                MyNewConnection.Open()
                ' While this transaction is open, SqlClient rejects any command on the connection
                ' that does not carry it, which is why every select and insert command below is
                ' given MyTransaction.
                Dim MyTransaction As SqlClient.SqlTransaction = MyNewConnection.BeginTransaction()
                Dim adapterMaster As New SqlClient.SqlDataAdapter(sqlMaster, MyNewConnection)
                Dim SqlCommandBuilderMaster As New SqlClient.SqlCommandBuilder(adapterMaster)
                Dim adapterDetail As New SqlClient.SqlDataAdapter(sqlDetail, MyNewConnection)
                Dim SqlCommandBuilderDetail As New SqlClient.SqlCommandBuilder(adapterDetail)
                Dim adapterDetail_dt_ReportQuery As New SqlClient.SqlDataAdapter(sqlDetail_ReportQuery, MyNewConnection)
                Dim SqlCommandBuilder_dt_ReportQuery As New SqlClient.SqlCommandBuilder(adapterDetail_dt_ReportQuery)
                ' Must be set before the Fill calls, because they run on the connection that
                ' already has a pending transaction.
                adapterMaster.SelectCommand.Transaction = MyTransaction
                adapterDetail.SelectCommand.Transaction = MyTransaction
                adapterDetail_dt_ReportQuery.SelectCommand.Transaction = MyTransaction
                Dim dt As New DataTable("AcEInvoiceEmailScheduleM")
                adapterMaster.Fill(dt)
                Dim dtDetail As New DataTable("AcEInvoiceEmailScheduleD")
                adapterDetail.Fill(dtDetail)
                Dim dtDetail_ReportQuery As New DataTable("AcEInvoiceEmailScheduleDReportQuery")
                adapterDetail_dt_ReportQuery.Fill(dtDetail_ReportQuery)
                ' Exactly one master row per call, copied field by field; a column name missing
                ' from the table makes the indexer throw, which fails the whole save.
                Dim dr As DataRow = dt.NewRow
                dr("AcEInvoiceEmailScheduleMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                dr("AcEInvoiceEmailMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailMID
                dr("AcEInvoiceTaskMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceTaskMID
                dr("AcEInvoiceProjectMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceProjectMID
                dr("AcLocationID") = paramMyAcEInvoiceEmailScheduleM.AcLocationID
                dr("DocumentSource") = paramMyAcEInvoiceEmailScheduleM.DocumentSource
                dr("DocumentType") = paramMyAcEInvoiceEmailScheduleM.DocumentType
                dr("DocumentDate") = paramMyAcEInvoiceEmailScheduleM.DocumentDate
                dr("DocumentCardID") = paramMyAcEInvoiceEmailScheduleM.DocumentCardID
                dr("DocumentNumber") = paramMyAcEInvoiceEmailScheduleM.DocumentNumber
                dr("ReferenceNumber") = paramMyAcEInvoiceEmailScheduleM.ReferenceNumber
                dr("IsActive") = paramMyAcEInvoiceEmailScheduleM.IsActive
                dr("AcCompanyID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyID
                dr("AcCompanyEmailSettingID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailSettingID
                dr("AcCompanyEmailMessageID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailMessageID
                dr("Email_TO") = paramMyAcEInvoiceEmailScheduleM.Email_TO
                dr("Email_CC") = paramMyAcEInvoiceEmailScheduleM.Email_CC
                dr("Email_BCC") = paramMyAcEInvoiceEmailScheduleM.Email_BCC
                dr("AcObjectID") = paramMyAcEInvoiceEmailScheduleM.AcObjectID
                dr("AcReportFormatID") = paramMyAcEInvoiceEmailScheduleM.AcReportFormatID
                dr("ScheduleDateFrom") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateFrom
                dr("ScheduleDateTo") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateTo
                dr("AcUserID") = paramMyAcEInvoiceEmailScheduleM.AcUserID
                dr("CreateBy") = paramMyAcEInvoiceEmailScheduleM.CreateBy
                dr("CreateDate") = paramMyAcEInvoiceEmailScheduleM.CreateDate
                dr("EditBy") = paramMyAcEInvoiceEmailScheduleM.EditBy
                dr("EditDate") = paramMyAcEInvoiceEmailScheduleM.EditDate
                dr("Stamp") = paramMyAcEInvoiceEmailScheduleM.Stamp
                dt.Rows.Add(dr)
                ' One table row per model in the list; each detail carries the master's ID as set
                ' by the caller.
                For Each itemDetail In paramMyAcEInvoiceEmailScheduleD
                    Dim drDetail As DataRow = dtDetail.NewRow
                    drDetail("AcEInvoiceEmailScheduleDID") = itemDetail.AcEInvoiceEmailScheduleDID
                    drDetail("AcEInvoiceEmailScheduleMID") = itemDetail.AcEInvoiceEmailScheduleMID
                    drDetail("ItemNo") = itemDetail.ItemNo
                    drDetail("ItemDisplaySeq") = itemDetail.ItemDisplaySeq
                    drDetail("AcCompanyID") = itemDetail.AcCompanyID
                    drDetail("ScheduleDate") = itemDetail.ScheduleDate
                    drDetail("ScheduleDateTime") = itemDetail.ScheduleDateTime
                    drDetail("Report_AsAtDate") = itemDetail.Report_AsAtDate
                    drDetail("Report_DateFrom") = itemDetail.Report_DateFrom
                    drDetail("Report_DateTo") = itemDetail.Report_DateTo
                    ' The attachment content is always stored as NULL here, whatever the model
                    ' holds.
                    drDetail("FileAttachment") = DBNull.Value
                    drDetail("FileNameAttachment") = itemDetail.FileNameAttachment
                    drDetail("FileIsPasswordProtected") = itemDetail.FileIsPasswordProtected
                    drDetail("FilePassword") = itemDetail.FilePassword
                    drDetail("EmailSubject") = itemDetail.EmailSubject
                    drDetail("EmailMessageBodyMode") = itemDetail.EmailMessageBodyMode
                    drDetail("EmailMessageBodyPlainText") = itemDetail.EmailMessageBodyPlainText
                    drDetail("EmailMessageBodyHTML") = itemDetail.EmailMessageBodyHTML
                    drDetail("EmailProcessStatus") = itemDetail.EmailProcessStatus
                    drDetail("EmailProcessBy") = itemDetail.EmailProcessBy
                    drDetail("EmailProcessMethod") = itemDetail.EmailProcessMethod
                    ' Process and send timestamps start as NULL; DoSendScheduledEInvoiceEmail
                    ' writes them when it records the outcome.
                    drDetail("EmailProcessDate") = DBNull.Value
                    drDetail("EmailProcessDateTime") = DBNull.Value
                    drDetail("EmailSendStartDate") = DBNull.Value
                    drDetail("EmailSendEndDate") = DBNull.Value
                    drDetail("EmailProcessLog") = itemDetail.EmailProcessLog
                    drDetail("EmailMessageFile") = DBNull.Value
                    drDetail("EmailRetrySendCount") = itemDetail.EmailRetrySendCount
                    drDetail("AcEmailBatchID") = itemDetail.AcEmailBatchID
                    drDetail("CreateBy") = itemDetail.CreateBy
                    drDetail("CreateDate") = itemDetail.CreateDate
                    drDetail("EditBy") = itemDetail.EditBy
                    drDetail("EditDate") = itemDetail.EditDate
                    drDetail("Stamp") = itemDetail.Stamp
                    drDetail("EnableEmailSendWithEmptyData") = itemDetail.EnableEmailSendWithEmptyData
                    dtDetail.Rows.Add(drDetail)
                Next
                ' Report query rows keep the caller's order; their ItemDisplaySeq values were
                ' assigned when they were generated.
                For Each itemDetail_ReportQuery In paramMyAcEInvoiceEmailScheduleDReportQuery
                    Dim dr3 As DataRow = dtDetail_ReportQuery.NewRow
                    dr3("AcEInvoiceEmailScheduleDReportQueryID") = itemDetail_ReportQuery.AcEInvoiceEmailScheduleDReportQueryID
                    dr3("AcEInvoiceEmailScheduleMID") = itemDetail_ReportQuery.AcEInvoiceEmailScheduleMID
                    dr3("ItemNo") = itemDetail_ReportQuery.ItemNo
                    dr3("ItemDisplaySeq") = itemDetail_ReportQuery.ItemDisplaySeq
                    dr3("DataSourceName") = itemDetail_ReportQuery.DataSourceName
                    dr3("DataSourceQuery") = itemDetail_ReportQuery.DataSourceQuery
                    dr3("DataSourceQueryPartialBinded") = itemDetail_ReportQuery.DataSourceQueryPartialBinded
                    dr3("DataSourceQueryRaw") = itemDetail_ReportQuery.DataSourceQueryRaw
                    dr3("DataSourceObject") = itemDetail_ReportQuery.DataSourceObject
                    dr3("AcCompanyID") = itemDetail_ReportQuery.AcCompanyID
                    dr3("CreateBy") = itemDetail_ReportQuery.CreateBy
                    dr3("CreateDate") = itemDetail_ReportQuery.CreateDate
                    dr3("EditBy") = itemDetail_ReportQuery.EditBy
                    dr3("EditDate") = itemDetail_ReportQuery.EditDate
                    dr3("Stamp") = itemDetail_ReportQuery.Stamp
                    dtDetail_ReportQuery.Rows.Add(dr3)
                Next
                ' Insert commands are built only now, from the schema the empty Fill loaded, and
                ' bound to the transaction for the same reason as the selects.
                adapterMaster.InsertCommand = SqlCommandBuilderMaster.GetInsertCommand()
                adapterMaster.InsertCommand.Transaction = MyTransaction
                adapterDetail.InsertCommand = SqlCommandBuilderDetail.GetInsertCommand()
                adapterDetail.InsertCommand.Transaction = MyTransaction
                adapterDetail_dt_ReportQuery.InsertCommand = SqlCommandBuilder_dt_ReportQuery.GetInsertCommand()
                adapterDetail_dt_ReportQuery.InsertCommand.Transaction = MyTransaction
                ' Master first, then details, then report queries, so the master row is inserted
                ' before any row that carries its AcEInvoiceEmailScheduleMID.
                adapterMaster.Update(dt)
                adapterDetail.Update(dtDetail)
                adapterDetail_dt_ReportQuery.Update(dtDetail_ReportQuery)
                ' Reached only if all three Update calls succeeded; the True result is set after
                ' the Using has closed the connection.
                MyTransaction.Commit()
            End Using
            DoSaveToDatabase = True
        Catch ex As Exception
            paramError = ex.Message
            DoSaveToDatabase = False
        End Try
    End Function
    ''' <summary>
    ''' Builds the report query rows for one schedule detail and appends them to the caller's list
    ''' for DoSaveToDatabase to insert. The first row holds a generated SELECT of the report
    ''' parameters plus the whole parameter and data source dataset, serialised and compressed. One
    ''' row follows for each registered data source: six built-in procedures plus any custom ones.
    ''' Every row shares the detail's master ID and ItemNo, and the rows differ by ItemDisplaySeq.
    ''' </summary>
    Private Function DoGenerate_AcEInvoiceEmailScheduleDReportQuery(ByRef paramAcEInvoiceEmailScheduleDReportQueryList As List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery), paramAcEInvoiceEmailScheduleD As SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD, paramAcEInvoiceEmailScheduleM As SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM) As Boolean
        DoGenerate_AcEInvoiceEmailScheduleDReportQuery = False
        Dim MyDataset As New DataSet("DSReport")
        ' Single-row parameter table; its columns also drive the generated SELECT below, so adding
        ' a column here adds it to that statement.
        Dim dt_ReportParams As New DataTable(FTableReportParams)
        With dt_ReportParams
            .Columns.Add("FilterString", GetType(String))
            .Columns.Add("DateFrom", GetType(Date))
            .Columns.Add("DateTo", GetType(Date))
            .Columns.Add("IsDuplicatedCopy", GetType(String))
        End With
        Dim drParams As DataRow = dt_ReportParams.NewRow()
        ' FilterString is empty and IsDuplicatedCopy is "N" for every email; both dates come from
        ' the detail, which DoSyncData sets to the document date.
        drParams("FilterString") = String.Empty
        drParams("DateFrom") = paramAcEInvoiceEmailScheduleD.Report_DateFrom
        drParams("DateTo") = paramAcEInvoiceEmailScheduleD.Report_DateTo
        drParams("IsDuplicatedCopy") = "N"
        dt_ReportParams.Rows.Add(drParams)
        Dim paramSB As New StringBuilder()
        ' One-based counter so a comma follows every column except the last: with four columns,
        ' commas are written after columns 1 to 3 only.
        Dim columnCount As Integer = 1
        ' Start the auto-generated SELECT statement
        If drParams.Table.Columns.Count > 0 Then
            paramSB.AppendLine("SELECT ")

            For Each column As DataColumn In drParams.Table.Columns
                ' Date columns match here because Date and DateTime are the same type in Visual
                ' Basic, and they are written as yyyy-MM-dd text, dropping any time part. Traced
                ' for the four columns: FilterString gives CAST('' AS NVARCHAR(100)) AS
                ' FilterString with a comma; DateFrom and DateTo each give CAST('<yyyy-MM-dd>' AS
                ' DATETIME) with a comma; IsDuplicatedCopy gives CAST('N' AS NVARCHAR(100)) with
                ' no comma. FROM AcUtilDual then ends the statement.
                If column.DataType Is GetType(DateTime) Then
                    paramSB.AppendFormat("CAST('{0}' AS DATETIME)", Convert.ToDateTime(drParams(column)).ToString("yyyy-MM-dd"))
                ElseIf column.DataType Is GetType(Integer) Then
                    paramSB.AppendFormat("CAST('{0}' AS INTEGER)", drParams(column).ToString())
                ElseIf column.DataType Is GetType(Decimal) Then
                    paramSB.AppendFormat("CAST('{0}' AS NUMERIC(18,2))", drParams(column).ToString())
                ElseIf column.DataType Is GetType(String) Then
                    paramSB.AppendFormat("CAST('{0}' AS NVARCHAR(100))", drParams(column).ToString())
                Else
                    ' Types other than the four checked ones are embedded as plain quoted text
                    ' without a CAST.
                    paramSB.AppendFormat("'{0}'", drParams(column).ToString())
                End If
                paramSB.Append(" AS ")
                paramSB.Append(column.ColumnName)
                If columnCount < drParams.Table.Columns.Count Then
                    paramSB.Append(", ")
                End If
                paramSB.AppendLine("")
                columnCount += 1
            Next
            ' Written only when the table has columns, which holds for the four columns added
            ' above.
            paramSB.AppendLine("FROM AcUtilDual")
        End If
        ' Filled by RegisterReportDataSource; the loop near the end of this method reads its
        ' ItemNo, name and three query forms back into model rows.
        Dim dt_ReportDataSource As New DataTable(FTableReportDataSource)
        With dt_ReportDataSource
            .Columns.Add("ItemNo", GetType(Integer))
            .Columns.Add("DataSourceName", GetType(String))
            .Columns.Add("DataSourceQuery", GetType(String))
            .Columns.Add("DateFrom", GetType(Date))
            .Columns.Add("DateTo", GetType(Date))
            .Columns.Add("AsAtDate", GetType(Date))
            .Columns.Add("DataSourceQueryFullBind", GetType(String))
            .Columns.Add("DataSourceQueryRaw", GetType(String))
        End With
        ' Default data source names and procedures; the names become DataSourceName of the query
        ' rows, and the send step checks MasterData for rows.
        Dim DataSourceName_MasterData As String = "MasterData"
        Dim ReportStoredProc_MasterData As String = "pfims71430AcCSM"
        Dim DataSourceName_DetailData As String = "DetailData"
        Dim ReportStoredProc_DetailData As String = "pfims71430AcCSD"
        Dim DataSourceName_ArticleMasterData As String = "ArticleMasterData"
        Dim ReportStoredProc_ArticleMasterData As String = "pfims71430AcCSDArticleMaster"
        Dim DataSourceName_ArticleSummaryData As String = "ArticleSummaryData"
        Dim ReportStoredProc_ArticleData As String = "pfims71430AcCSDArticle"
        Dim DataSourceName_PaymentData As String = "PaymentData"
        Dim ReportStoredProc_PaymentData As String = "pfims71430AcCSMPayment"
        Dim DataSourceName_GSTSummaryData As String = "GSTSummaryData"
        Dim ReportStoredProc_GSTSummaryData As String = "pfims71430AcCSMGSTSummary"
        ' When custom report queries are enabled for the company, each default procedure name is
        ' passed to GetReportStoredProcName together with the report object and data source name,
        ' and the returned name is executed instead.
        Dim IsCustomReportDataSource As Boolean = SmartEInvoiceEmailScheduleManager.EnableReportCustomQuery(AcCompanyID, myDBConnection)
        If IsCustomReportDataSource = True Then
            ReportStoredProc_MasterData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DataSourceName_MasterData, ReportStoredProc_MasterData, myDBConnection)
            ReportStoredProc_DetailData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DataSourceName_DetailData, ReportStoredProc_DetailData, myDBConnection)
            ReportStoredProc_ArticleMasterData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DataSourceName_ArticleMasterData, ReportStoredProc_ArticleMasterData, myDBConnection)
            ReportStoredProc_ArticleData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DataSourceName_ArticleSummaryData, ReportStoredProc_ArticleData, myDBConnection)
            ReportStoredProc_PaymentData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DataSourceName_PaymentData, ReportStoredProc_PaymentData, myDBConnection)
            ReportStoredProc_GSTSummaryData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DataSourceName_GSTSummaryData, ReportStoredProc_GSTSummaryData, myDBConnection)
        End If
        ' The same document number is bound to both ends of the BETWEEN, so the filter selects
        ' exactly that one number; its generated text becomes FilterCriteria for every procedure
        ' below.
        Dim paramDocumentNumber As New SymeTra("DocumentNo BETWEEN @DocumentNo#s AND @DocumentNo#s")
        paramDocumentNumber.SetParameter("DocumentNo", paramAcEInvoiceEmailScheduleM.DocumentNumber, True)

        Dim FilterCriteria As String = paramDocumentNumber.GenerateScript(False)
        ' Left False here, so every command below sends an empty location filter with
        ' AccessibleLocationIsFiltered = "N"; both branches pass the same empty filter text.
        Dim bolAccessibleLocation As Boolean = False

        ' Every data source procedure is executed with these nine positional arguments in this
        ' order, so any custom procedure that replaces one must accept the same list.
        Dim cmdMasterData As New SymeTra($"exec [{ReportStoredProc_MasterData}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        cmdMasterData.SetParameter("FilterCriteria", FilterCriteria, True)
        ' IsFiltered "Y" pairs with the single-document FilterCriteria; CustomerIsFiltered "N"
        ' pairs with the empty customer filter.
        cmdMasterData.SetParameter("IsFiltered", "Y", True)
        cmdMasterData.SetParameter("CustomerFilter", String.Empty, True)
        cmdMasterData.SetParameter("CustomerIsFiltered", "N", True)
        If bolAccessibleLocation = True Then
            cmdMasterData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdMasterData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            cmdMasterData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdMasterData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        ' DateFrom and DateTo are both the document date, so each procedure is asked for a
        ' single-day range.
        cmdMasterData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdMasterData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        cmdMasterData.SetParameter("AcCompanyID", AcCompanyID, True)

        ' Detail lines of the document, built with the same arguments as the master query.
        Dim cmdDetailData As New SymeTra($"exec [{ReportStoredProc_DetailData}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        cmdDetailData.SetParameter("FilterCriteria", FilterCriteria, True)
        cmdDetailData.SetParameter("IsFiltered", "Y", True)
        cmdDetailData.SetParameter("CustomerFilter", String.Empty, True)
        cmdDetailData.SetParameter("CustomerIsFiltered", "N", True)
        If bolAccessibleLocation = True Then
            cmdDetailData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdDetailData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            cmdDetailData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdDetailData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        cmdDetailData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdDetailData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        cmdDetailData.SetParameter("AcCompanyID", AcCompanyID, True)

        ' Article master data, again with the same nine arguments.
        Dim cmdArticleMasterData As New SymeTra($"exec [{ReportStoredProc_ArticleMasterData}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        cmdArticleMasterData.SetParameter("FilterCriteria", FilterCriteria, True)
        cmdArticleMasterData.SetParameter("IsFiltered", "Y", True)
        cmdArticleMasterData.SetParameter("CustomerFilter", String.Empty, True)
        cmdArticleMasterData.SetParameter("CustomerIsFiltered", "N", True)
        If bolAccessibleLocation = True Then
            cmdArticleMasterData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdArticleMasterData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            cmdArticleMasterData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdArticleMasterData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        cmdArticleMasterData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdArticleMasterData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        cmdArticleMasterData.SetParameter("AcCompanyID", AcCompanyID, True)

        ' This command is registered under DataSourceName_ArticleSummaryData below, even though it
        ' uses ReportStoredProc_ArticleData.
        Dim cmdArticleData As New SymeTra($"exec [{ReportStoredProc_ArticleData}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        cmdArticleData.SetParameter("FilterCriteria", FilterCriteria, True)
        cmdArticleData.SetParameter("IsFiltered", "Y", True)
        cmdArticleData.SetParameter("CustomerFilter", String.Empty, True)
        cmdArticleData.SetParameter("CustomerIsFiltered", "N", True)
        If bolAccessibleLocation = True Then
            cmdArticleData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdArticleData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            cmdArticleData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdArticleData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        cmdArticleData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdArticleData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        cmdArticleData.SetParameter("AcCompanyID", AcCompanyID, True)

        ' Payment data for the document.
        Dim cmdPaymentData As New SymeTra($"exec [{ReportStoredProc_PaymentData}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        cmdPaymentData.SetParameter("FilterCriteria", FilterCriteria, True)
        cmdPaymentData.SetParameter("IsFiltered", "Y", True)
        cmdPaymentData.SetParameter("CustomerFilter", String.Empty, True)
        cmdPaymentData.SetParameter("CustomerIsFiltered", "N", True)
        If bolAccessibleLocation = True Then
            cmdPaymentData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdPaymentData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            cmdPaymentData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdPaymentData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        cmdPaymentData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdPaymentData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        cmdPaymentData.SetParameter("AcCompanyID", AcCompanyID, True)

        ' GST summary for the document.
        Dim cmdGSTSummaryData As New SymeTra($"exec [{ReportStoredProc_GSTSummaryData}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        cmdGSTSummaryData.SetParameter("FilterCriteria", FilterCriteria, True)
        cmdGSTSummaryData.SetParameter("IsFiltered", "Y", True)
        cmdGSTSummaryData.SetParameter("CustomerFilter", String.Empty, True)
        cmdGSTSummaryData.SetParameter("CustomerIsFiltered", "N", True)
        If bolAccessibleLocation = True Then
            cmdGSTSummaryData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdGSTSummaryData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            cmdGSTSummaryData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdGSTSummaryData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        cmdGSTSummaryData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdGSTSummaryData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        cmdGSTSummaryData.SetParameter("AcCompanyID", AcCompanyID, True)

        ' ItemNo 1 to 6 fix the order of the built-in sources. Each registration passes the
        ' date-unbound script, the fully bound script and the raw template text, with DateTo also
        ' used as the as-at date.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dt_ReportDataSource, 1, DataSourceName_MasterData, cmdMasterData.GenerateScriptWithoutDateBinding(), cmdMasterData.GenerateScript(False), cmdMasterData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dt_ReportDataSource, 2, DataSourceName_DetailData, cmdDetailData.GenerateScriptWithoutDateBinding(), cmdDetailData.GenerateScript(False), cmdDetailData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dt_ReportDataSource, 3, DataSourceName_ArticleMasterData, cmdArticleMasterData.GenerateScriptWithoutDateBinding(), cmdArticleMasterData.GenerateScript(False), cmdArticleMasterData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dt_ReportDataSource, 4, DataSourceName_ArticleSummaryData, cmdArticleData.GenerateScriptWithoutDateBinding(), cmdArticleData.GenerateScript(False), cmdArticleData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dt_ReportDataSource, 5, DataSourceName_PaymentData, cmdPaymentData.GenerateScriptWithoutDateBinding(), cmdPaymentData.GenerateScript(False), cmdPaymentData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dt_ReportDataSource, 6, DataSourceName_GSTSummaryData, cmdGSTSummaryData.GenerateScriptWithoutDateBinding(), cmdGSTSummaryData.GenerateScript(False), cmdGSTSummaryData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        ' Custom data sources are registered after the six built-in ones, using the ItemNo,
        ' procedure name and data source name stored for this report object, and they get the same
        ' arguments.
        If IsCustomReportDataSource = True Then
            Dim MyCustomDataSource As DataTable = SmartEInvoiceEmailScheduleManager.GetReportCustomDataSource(FReportObjectID, myDBConnection)
            For Each drCustDS As DataRow In MyCustomDataSource.Rows
                Dim itemNo As Integer = Convert.ToInt32(drCustDS("ItemNo"))
                Dim queryName As String = drCustDS("CustomQueryName").ToString()
                Dim datasourceName As String = drCustDS("DataSourceName").ToString()
                Dim cmdCustDS As New SymeTra($"exec [{queryName}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
                With cmdCustDS
                    .SetParameter("FilterCriteria", FilterCriteria, True)
                    .SetParameter("IsFiltered", "Y", True)
                    .SetParameter("CustomerFilter", String.Empty, True)
                    .SetParameter("CustomerIsFiltered", "N", True)
                    If bolAccessibleLocation = True Then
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
                SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dt_ReportDataSource, itemNo, datasourceName, cmdCustDS.GenerateScriptWithoutDateBinding(), cmdCustDS.GenerateScript(False), cmdCustDS.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
            Next
        End If
        'RUN REPORT DATA SOURCE USING THIS
        MyDataset.Tables.Add(dt_ReportParams)
        ' The parameters table and the data source list travel together in one dataset named
        ' DSReport.
        MyDataset.Tables.Add(dt_ReportDataSource)
        'SAVE REPORT DATA SOURCE
        Dim serializer As New SerializeReportDataset
        serializer.DsReport = MyDataset
        'SAVE REPORT DATA SOURCE TO DATABASE TABLE [AcEInvoiceEmailScheduleDReportQuery]
        Dim myAcEInvoiceEmailScheduleDReportQuery As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery
        ' ItemDisplaySeq counter: 1 for the ReportParams row, then raised before each data source
        ' row, so six built-in sources and two custom ones give the sequence 1 to 9.
        Dim itemNoDataSource As Integer = 1
        With myAcEInvoiceEmailScheduleDReportQuery
            .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid().ToString()
            .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
            .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
            .ItemDisplaySeq = itemNoDataSource
            .DataSourceName = FTableReportParams
            ' All three query fields of this row hold the same generated SELECT, since its values
            ' are already embedded and nothing is left to bind.
            .DataSourceQuery = paramSB.ToString()
            .DataSourceQueryPartialBinded = paramSB.ToString()
            .DataSourceQueryRaw = paramSB.ToString()
            ' XML-serialised, UTF-8 encoded and compressed; only this ReportParams row carries the
            ' dataset, and the child rows leave DataSourceObject unset.
            .DataSourceObject = SmartLib.Compress(System.Text.Encoding.UTF8.GetBytes(GenericXmlSerializer.SerializeObject(serializer)))
            .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
            .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
            .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
            .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
            .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
            ' New query rows always start with Stamp 0.
            .Stamp = 0
        End With
        paramAcEInvoiceEmailScheduleDReportQueryList.Add(myAcEInvoiceEmailScheduleDReportQuery)
        ' Data source rows are collected separately and appended after the ReportParams row, so
        ' that row comes first in the caller's list.
        Dim childReportQuery As New List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)
        For Each row As DataRow In dt_ReportDataSource.Rows
            Dim itemNo As Integer = Convert.ToInt32(row("ItemNo"))
            Dim datasourceName As String = row("DataSourceName").ToString()
            Dim datasourceQuery As String = row("DataSourceQuery").ToString()
            Dim datasourceQueryBind As String = row("DataSourceQueryFullBind").ToString()
            Dim datasourceQueryRaw As String = row("DataSourceQueryRaw").ToString()
            itemNoDataSource += 1
            Dim myAcEInvoiceEmailScheduleDReportQueryChild As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery
            With myAcEInvoiceEmailScheduleDReportQueryChild
                .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid().ToString()
                .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
                .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
                .ItemDisplaySeq = itemNoDataSource
                .DataSourceName = datasourceName
                ' The names swap here: the fully bound script becomes DataSourceQuery, and the
                ' table's DataSourceQuery (the date-unbound script) becomes
                ' DataSourceQueryPartialBinded.
                .DataSourceQuery = datasourceQueryBind
                .DataSourceQueryPartialBinded = datasourceQuery
                .DataSourceQueryRaw = datasourceQueryRaw
                .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
                .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
                .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
                .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
                .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
                .Stamp = 0
            End With
            childReportQuery.Add(myAcEInvoiceEmailScheduleDReportQueryChild)
        Next
        paramAcEInvoiceEmailScheduleDReportQueryList.AddRange(childReportQuery)
    End Function
    ''' <summary>
    ''' Loads the schedules due at this moment for this document type, task, project and company,
    ''' then handles each one in nine logged steps. The steps load its stored data sources, add
    ''' company, user and parameter data, run each data source query, build the report, send the
    ''' email and record the result on the detail row. A failure inside one row is logged and
    ''' recorded as FAILED with a higher retry count, and the loop moves on. A failure in the
    ''' initial load, in creating the manager, or while recording a failure ends the run with
    ''' SyncStatus set to Failed. The connection is closed in every case.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail() As Boolean
        Dim myDataTable As New DataTable()
        Dim myNewConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            myNewConnection.Open()
            Dim estimatedQuery As String = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
            Using estimatedAdapter As New SqlClient.SqlDataAdapter(estimatedQuery, myNewConnection)
                estimatedAdapter.SelectCommand.CommandType = CommandType.Text
                ' 10 * 60 = 600 seconds, the same ten-minute timeout applied to every query in
                ' this method.
                estimatedAdapter.SelectCommand.CommandTimeout = 10 * 60
                ' Now() is the cut-off handed to the pending-email procedure together with this
                ' runner's document type, task, project and company.
                estimatedAdapter.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now())
                estimatedAdapter.SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                estimatedAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString())
                estimatedAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", AcEInvoiceProjectMID)
                estimatedAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
                estimatedAdapter.Fill(myDataTable)
            End Using
            Dim rowIndex As Integer = 0
            Dim totalcount As Integer = myDataTable.Rows.Count
            ' The bar counts schedules; it advances by one per row before that row is processed.
            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = totalcount
            For Each myRowMaster As DataRow In myDataTable.Rows
                ' This local hides the class member inside the loop; the queries below take the
                ' company from EmailHeader instead.
                Dim AcCompanyID As String = myRowMaster("AcCompanyID").ToString()
                Dim AcEInvoiceEmailScheduleMID As String = myRowMaster("AcEInvoiceEmailScheduleMID").ToString()
                Dim ScheduleDateTime As DateTime = Convert.ToDateTime(myRowMaster("ScheduleDateTime"))
                Dim ReportTitle As String = myRowMaster("ReportTitle").ToString()
                Dim DocumentNumber As String = myRowMaster("DocumentNumber").ToString()
                Dim DocumentType As String = myRowMaster("DocumentType").ToString()
                ' Only the exact text "Y" turns this on; any other value, including NULL, leaves
                ' it False.
                Dim EnableEmailSendWithEmptyData As Boolean = IIf(myRowMaster("EnableEmailSendWithEmptyData").ToString() = "Y", True, False)
                ' Starts False and becomes True only when the MasterData query returns at least
                ' one row; both flags go to DoReport_SendEmail and decide the log text stored
                ' later.
                Dim EnableWithEmptyData As Boolean = False
                ' Taken before any work, so the recorded process and send-start times mark the
                ' start of this row, while EmailSendEndDate is taken when the result is saved.
                Dim processDateTime As Date = Now()
                rowIndex += 1
                lblProgress.Text = $"Sending scheduled email: {AcEInvoiceEmailScheduleMID} scheduled on {ScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss")} for report [{ReportTitle}]...[{rowIndex.ToString()}/{totalcount.ToString()}]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Lets the window process pending messages so the label and progress bar refresh
                ' between rows.
                Application.DoEvents()
                ' Created from the pending row outside the inner Try, so a failure here ends the
                ' whole run. EmailHeader supplies the schedule ID, ItemNo, company, user,
                ' attachment name and batch ID used below.
                Dim processEmailSchedule As New SmartEInvoiceEmailScheduleManager(myRowMaster)
                Try
                    DoAddLog($"  Document Number: {DocumentNumber} Document Type: {DocumentType}")
                    DoAddLog("  Preparing email data sources...[1/9]")
                    ' Loads the report query rows stored for this schedule and ItemNo; they become
                    ' EmailReportDataSource, which step 5 walks.
                    Dim estimatedQuery_EmailDataSource As String = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim myDataTable_EmailDataSource As New DataTable()
                    Using estimatedAdapter As New SqlClient.SqlDataAdapter(estimatedQuery_EmailDataSource, myNewConnection)
                        estimatedAdapter.SelectCommand.CommandType = CommandType.Text
                        estimatedAdapter.SelectCommand.CommandTimeout = 10 * 60
                        estimatedAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", processEmailSchedule.EmailHeader.AcEInvoiceEmailScheduleMID)
                        estimatedAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", processEmailSchedule.EmailHeader.ItemNo)
                        estimatedAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", processEmailSchedule.EmailHeader.AcCompanyID)
                        estimatedAdapter.Fill(myDataTable_EmailDataSource)
                    End Using
                    processEmailSchedule.DoAddEmailReportDataSources(myDataTable_EmailDataSource)
                    DoAddLog("  Preparing report dataset (Company Profile)...[2/9]")
                    ' Company profile rows for the schedule's company, added to the report under
                    ' the name "Company Profile".
                    Dim estimatedQuery_CompProfile = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim myDataTable_CompProfile As New DataTable()
                    Using esAdapter_CompProf As New SqlClient.SqlDataAdapter(estimatedQuery_CompProfile, myNewConnection)
                        esAdapter_CompProf.SelectCommand.CommandType = CommandType.Text
                        esAdapter_CompProf.SelectCommand.CommandTimeout = 10 * 60
                        esAdapter_CompProf.SelectCommand.Parameters.AddWithValue("AcCompanyID", processEmailSchedule.EmailHeader.AcCompanyID)
                        esAdapter_CompProf.Fill(myDataTable_CompProfile)
                    End Using
                    DoAddLog("  Preparing report dataset (User Profile)...[3/9]")
                    ' Only the ID and name of the schedule's user are loaded, for the "User
                    ' Profile" report data.
                    Dim estimatedQuery_User = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim myDataTable_User As New DataTable()
                    Using esAdapter_User As New SqlClient.SqlDataAdapter(estimatedQuery_User, myNewConnection)
                        esAdapter_User.SelectCommand.CommandType = CommandType.Text
                        esAdapter_User.SelectCommand.CommandTimeout = 10 * 60
                        esAdapter_User.SelectCommand.Parameters.AddWithValue("AcUserID", processEmailSchedule.EmailHeader.AcUserID)
                        esAdapter_User.Fill(myDataTable_User)
                    End Using
                    processEmailSchedule.DoAddReportData_CompanyProfile(myDataTable_CompProfile, "Company Profile")
                    processEmailSchedule.DoAddReportData_UserProfile(myDataTable_User, "User Profile")
                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/9]")
                    processEmailSchedule.DoAddReportData_ReportParams()
                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/9]")
                    ' The ReportParams entry is skipped because its data was added by
                    ' DoAddReportData_ReportParams in step 4. Every other entry's DataSourceQuery
                    ' runs as plain text with no parameters and is handed over under its data
                    ' source name.
                    For Each repDS As SmartEInvoiceEmailScheduleReportDataSource In processEmailSchedule.EmailReportDataSource
                        If Not repDS.DataSourceName.Equals("ReportParams") Then
                            Dim DTDS As New DataTable
                            Dim estimatedQueryRepDS As String = repDS.DataSourceQuery
                            Using estimatedAdapter As New SqlClient.SqlDataAdapter(estimatedQueryRepDS, myNewConnection)
                                estimatedAdapter.SelectCommand.CommandType = CommandType.Text
                                estimatedAdapter.SelectCommand.CommandTimeout = 10 * 60
                                estimatedAdapter.Fill(DTDS)
                            End Using
                            ' Only MasterData decides emptiness: three MasterData rows set
                            ' EnableWithEmptyData to True, while zero rows leave it False whatever
                            ' the other sources return.
                            If repDS.DataSourceName.Equals("MasterData") Then
                                If DTDS.Rows.Count > 0 Then
                                    EnableWithEmptyData = True
                                End If
                            End If
                            processEmailSchedule.DoAddReportData(DTDS, repDS.DataSourceName)
                        End If
                    Next
                    DoAddLog("  Preparing report...[6/9]")
                    ' All report data must be added before this build, and the build comes before
                    ' sending.
                    processEmailSchedule.DoReport_Build()
                    DoAddLog("  Sending email...[7/9]")
                    processEmailSchedule.DoReport_SendEmail(EnableEmailSendWithEmptyData, EnableWithEmptyData)
                    DoAddLog("  Saving record state...[8/9]")
                    Dim DTDHs As New DataTable
                    ' Re-reads the detail row by master ID and ItemNo so SqlCommandBuilder can
                    ' give the adapter an UPDATE; if no row matches, nothing is written and the
                    ' outcome exists only in the log.
                    Dim estimatedQuery_SaveAcEInvoiceEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using esAdapter_SaveAcEInvoiceEmailScheduleD As New SqlClient.SqlDataAdapter(estimatedQuery_SaveAcEInvoiceEmailScheduleD, myNewConnection)
                        esAdapter_SaveAcEInvoiceEmailScheduleD.SelectCommand.CommandType = CommandType.Text
                        esAdapter_SaveAcEInvoiceEmailScheduleD.SelectCommand.CommandTimeout = 10 * 60
                        esAdapter_SaveAcEInvoiceEmailScheduleD.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", processEmailSchedule.EmailHeader.AcEInvoiceEmailScheduleMID)
                        esAdapter_SaveAcEInvoiceEmailScheduleD.SelectCommand.Parameters.AddWithValue("ItemNo", processEmailSchedule.EmailHeader.ItemNo)
                        Dim sqlCommandBuilderSaveAcEInvoiceEmailScheduleD As New SqlClient.SqlCommandBuilder(esAdapter_SaveAcEInvoiceEmailScheduleD)
                        esAdapter_SaveAcEInvoiceEmailScheduleD.Fill(DTDHs)
                        If DTDHs.Rows.Count > 0 Then
                            Dim drSaveAcEInvoiceEmailScheduleD As DataRow = DTDHs.Rows(0)
                            If Not processEmailSchedule.EmailHeader.FileNameAttachment Is Nothing Then
                                ' Long names are cut to their first 100 characters, so a
                                ' 130-character name keeps characters 1 to 100; a Nothing name
                                ' leaves the stored value unchanged.
                                If processEmailSchedule.EmailHeader.FileNameAttachment.Length > 100 Then
                                    drSaveAcEInvoiceEmailScheduleD("FileNameAttachment") = processEmailSchedule.EmailHeader.FileNameAttachment.Substring(0, 100)
                                Else
                                    drSaveAcEInvoiceEmailScheduleD("FileNameAttachment") = processEmailSchedule.EmailHeader.FileNameAttachment
                                End If
                            End If
                            ' Subject and bodies are copied back from the header as the manager
                            ' left them after building and sending.
                            drSaveAcEInvoiceEmailScheduleD("EmailSubject") = processEmailSchedule.EmailHeader.EmailSubject
                            drSaveAcEInvoiceEmailScheduleD("EmailMessageBodyMode") = processEmailSchedule.EmailHeader.EmailMessageBodyMode
                            drSaveAcEInvoiceEmailScheduleD("EmailMessageBodyPlainText") = processEmailSchedule.EmailHeader.EmailMessageBodyPlainText
                            drSaveAcEInvoiceEmailScheduleD("EmailMessageBodyHTML") = processEmailSchedule.EmailHeader.EmailMessageBodyHTML
                            ' Status is SUCCESS even when nothing was sent because of empty data;
                            ' only the log text below tells the two cases apart.
                            drSaveAcEInvoiceEmailScheduleD("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString()
                            drSaveAcEInvoiceEmailScheduleD("EmailProcessBy") = FProcessBy
                            ' AUTO only for an automatic trigger; any other trigger method is
                            ' recorded as MANUAL.
                            If SyncTriggerMethod = SyncTriggerMethodEnum.AUTO Then
                                drSaveAcEInvoiceEmailScheduleD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString()
                            Else
                                drSaveAcEInvoiceEmailScheduleD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString()
                            End If
                            drSaveAcEInvoiceEmailScheduleD("EmailProcessDate") = processDateTime.Date
                            drSaveAcEInvoiceEmailScheduleD("EmailProcessDateTime") = processDateTime
                            drSaveAcEInvoiceEmailScheduleD("EmailSendStartDate") = processDateTime
                            drSaveAcEInvoiceEmailScheduleD("EmailSendEndDate") = Now()
                            ' With the flag "Y" the log always says sent; with "N" it says sent
                            ' only when MasterData returned rows, otherwise it records the
                            ' empty-data skip.
                            If EnableEmailSendWithEmptyData = True Then
                                drSaveAcEInvoiceEmailScheduleD("EmailProcessLog") = "Email sent successfully."
                            Else
                                If EnableWithEmptyData Then
                                    drSaveAcEInvoiceEmailScheduleD("EmailProcessLog") = "Email sent successfully."
                                Else
                                    drSaveAcEInvoiceEmailScheduleD("EmailProcessLog") = "No email sent due to empty data."
                                End If
                            End If
                            ' A successful pass resets the retry count to 0 and stores the batch
                            ' ID taken from the header.
                            drSaveAcEInvoiceEmailScheduleD("EmailRetrySendCount") = 0
                            drSaveAcEInvoiceEmailScheduleD("AcEmailBatchID") = processEmailSchedule.EmailHeader.FileBatchID
                            esAdapter_SaveAcEInvoiceEmailScheduleD.Update(DTDHs)
                        End If
                    End Using
                    DoAddLog("  Process completed.[9/9]")
                Catch ex As Exception
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)
                    Dim DTDHs As New DataTable
                    Dim estimatedQuery_SaveAcEInvoiceEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using esAdapter_SaveAcEInvoiceEmailScheduleD As New SqlClient.SqlDataAdapter(estimatedQuery_SaveAcEInvoiceEmailScheduleD, myNewConnection)
                        esAdapter_SaveAcEInvoiceEmailScheduleD.SelectCommand.CommandType = CommandType.Text
                        esAdapter_SaveAcEInvoiceEmailScheduleD.SelectCommand.CommandTimeout = 10 * 60
                        esAdapter_SaveAcEInvoiceEmailScheduleD.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", processEmailSchedule.EmailHeader.AcEInvoiceEmailScheduleMID)
                        esAdapter_SaveAcEInvoiceEmailScheduleD.SelectCommand.Parameters.AddWithValue("ItemNo", processEmailSchedule.EmailHeader.ItemNo)
                        Dim sqlCommandBuilderSaveAcEInvoiceEmailScheduleD As New SqlClient.SqlCommandBuilder(esAdapter_SaveAcEInvoiceEmailScheduleD)
                        esAdapter_SaveAcEInvoiceEmailScheduleD.Fill(DTDHs)
                        If DTDHs.Rows.Count > 0 Then
                            Dim drSaveAcEInvoiceEmailScheduleD As DataRow = DTDHs.Rows(0)
                            If Not processEmailSchedule.EmailHeader.FileNameAttachment Is Nothing Then
                                If processEmailSchedule.EmailHeader.FileNameAttachment.Length > 100 Then
                                    drSaveAcEInvoiceEmailScheduleD("FileNameAttachment") = processEmailSchedule.EmailHeader.FileNameAttachment.Substring(0, 100)
                                Else
                                    drSaveAcEInvoiceEmailScheduleD("FileNameAttachment") = processEmailSchedule.EmailHeader.FileNameAttachment
                                End If
                            End If
                            drSaveAcEInvoiceEmailScheduleD("EmailSubject") = processEmailSchedule.EmailHeader.EmailSubject
                            drSaveAcEInvoiceEmailScheduleD("EmailMessageBodyMode") = processEmailSchedule.EmailHeader.EmailMessageBodyMode
                            drSaveAcEInvoiceEmailScheduleD("EmailMessageBodyPlainText") = processEmailSchedule.EmailHeader.EmailMessageBodyPlainText
                            drSaveAcEInvoiceEmailScheduleD("EmailMessageBodyHTML") = processEmailSchedule.EmailHeader.EmailMessageBodyHTML
                            drSaveAcEInvoiceEmailScheduleD("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString()
                            drSaveAcEInvoiceEmailScheduleD("EmailProcessBy") = FProcessBy
                            If SyncTriggerMethod = SyncTriggerMethodEnum.AUTO Then
                                drSaveAcEInvoiceEmailScheduleD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString()
                            Else
                                drSaveAcEInvoiceEmailScheduleD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString()
                            End If
                            drSaveAcEInvoiceEmailScheduleD("EmailProcessDate") = processDateTime.Date
                            drSaveAcEInvoiceEmailScheduleD("EmailProcessDateTime") = processDateTime
                            drSaveAcEInvoiceEmailScheduleD("EmailSendStartDate") = processDateTime
                            drSaveAcEInvoiceEmailScheduleD("EmailSendEndDate") = Now()
                            ' The exception text is stored after a fixed prefix so the failure
                            ' reason stays on the row.
                            drSaveAcEInvoiceEmailScheduleD("EmailProcessLog") = $"Process failed. {ex.Message}"
                            ' The retry count grows by one per failed pass, so a stored 2 becomes
                            ' 3.
                            drSaveAcEInvoiceEmailScheduleD("EmailRetrySendCount") = Convert.ToInt32(drSaveAcEInvoiceEmailScheduleD("EmailRetrySendCount")) + 1
                            drSaveAcEInvoiceEmailScheduleD("AcEmailBatchID") = processEmailSchedule.EmailHeader.FileBatchID
                            esAdapter_SaveAcEInvoiceEmailScheduleD.Update(DTDHs)
                        End If
                    End Using
                End Try
            Next
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            ' Runs on success and on failure; resetting the label marks the end of sending.
            myNewConnection.Close()
            lblProgress.Text = "-"
        End Try
    End Function
    ''' <summary>
    ''' Runs after the base sync step. It reads the active email tasks, then for each task the
    ''' documents to schedule, and saves one schedule per document. A failed open of FmyConnection
    ''' is only logged; any error from the selection that follows goes to the main Catch. Any
    ''' failure while building or saving a schedule is thrown out of both loops, so later documents
    ''' are skipped, the status becomes Failed and a task log entry is written. Sending always
    ''' follows, whatever generation produced.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()
        FmyConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            FmyConnection.Open()
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
        End Try
        ' Text key with milliseconds, used only by the task log entry written in the Catch; no
        ' task log entry is written here on success.
        Dim TaskProcessDate As String = Now().ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim TaskProcessTransNo As Integer = 1
        Dim TaskProcessResult As Boolean = False
        Dim TaskProcessMessage As String = String.Empty
        Dim TaskStartProcessDateTime As Date = Now()
        Dim TaskEndProcessDateTime As Date = Now()
        Dim strLastSyncDateTime As String = String.Empty
        Dim strNextSyncDateTime As String = String.Empty

        ' totalcount and rowIndex count tasks; the document loop uses its own counters.
        Dim totalcount As Integer = 0
        Dim rowIndex As Integer = 0

        pbarMaster.Properties.Maximum = 0
        pbarMaster.Position = 0

        Dim smartEInvoiceRestApiClientManager As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)
        Try
            'SYNC START HERE
            Dim cmdEInvoiceEmail As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTask @AcEInvoiceTaskMID#s, @DocumentType#s, @AcCompanyID#s, @LastSyncDate#t")
            cmdEInvoiceEmail.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString(), True)
            cmdEInvoiceEmail.SetParameter("DocumentType", FDocumentType, True)
            cmdEInvoiceEmail.SetParameter("AcCompanyID", AcCompanyID, True)
            ' The task query and the document query both receive the date from
            ' GetLastSyncDateByType.
            cmdEInvoiceEmail.SetParameter("LastSyncDate", GetLastSyncDateByType())
            Dim DTDs As DataTable = cmdEInvoiceEmail.ExecuteDataTable(FmyConnection)
            Dim totalLoop As Integer = DTDs.Rows.Count
            totalcount = totalLoop
            For Each DRs As DataRow In DTDs.Rows
                rowIndex += 1
                Dim AcEInvoiceEmailMID As String = DRs("AcEInvoiceEmailMID").ToString()
                ' This string hides the AcEInvoiceTaskMID member, which is why the document query
                ' uses Me. to reach the member; the schedule master stores the string read from
                ' the task row.
                Dim AcEInvoiceTaskMID As String = DRs("AcEInvoiceTaskMID").ToString()
                Dim AcEInvoiceProjectMID As String = Me.AcEInvoiceProjectMID
                Dim AcCompanyEmailSettingID As String = DRs("AcCompanyEmailSettingID").ToString()
                Dim AcCompanyEmailMessageID As String = DRs("AcCompanyEmailMessageID").ToString()
                ' Left empty at task level and replaced for each document by the buyer's
                ' registered e-invoice email; CC and BCC come from the task for every document.
                Dim Email_TO As String = String.Empty
                Dim Email_CC As String = DRs("Email_CC").ToString()
                Dim Email_BCC As String = DRs("Email_BCC").ToString()
                Dim AcObjectID As String = DRs("AcObjectID").ToString()
                Dim AcReportFormatID As String = DRs("AcReportFormatID").ToString()
                Dim ReportTitle As String = DRs("ReportTitle").ToString()
                ' Today() has no time part, so every generated detail is scheduled for midnight of
                ' the day it was created.
                Dim ScheduleDateFrom As Date = Today()
                Dim ScheduleDateTo As Date = Today()
                Dim AcUserID As String = DRs("AcUserID").ToString()
                Dim ProcessBy As String = Me.FProcessBy
                Dim ProcessDateTime As Date = Now()
                Dim AcTemplateFormatID As String = String.Empty
                Dim EmailSubject As String = DRs("EmailSubject").ToString()
                Dim EmailMessageBodyMode As String = DRs("EmailMessageBodyMode").ToString()
                Dim EmailMessageBodyPlainText As String = DRs("EmailMessageBodyPlainText").ToString()
                Dim EmailMessageBodyHTML As String = DRs("EmailMessageBodyHTML").ToString()
                lblProgress.Text = $"Process activate tasks:  {AcEInvoiceTaskMID}...[{rowIndex.ToString()}/{totalcount.ToString()}]"
                DoAddLog(lblProgress.Text)
                Dim cmdEInvoiceEmailDocument As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTaskDocument @AcEInvoiceTaskMID#s, @DocumentType#s, @AcEInvoiceEmailMID#s, @AcCompanyID#s, @LastSyncDate#t")
                cmdEInvoiceEmailDocument.SetParameter("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString(), True)
                cmdEInvoiceEmailDocument.SetParameter("DocumentType", FDocumentType, True)
                cmdEInvoiceEmailDocument.SetParameter("AcEInvoiceEmailMID", AcEInvoiceEmailMID, True)
                cmdEInvoiceEmailDocument.SetParameter("AcCompanyID", AcCompanyID, True)
                cmdEInvoiceEmailDocument.SetParameter("LastSyncDate", GetLastSyncDateByType())
                ' Documents to schedule for this task; an empty result just moves on to the next
                ' task.
                Dim DTDisHs As DataTable = cmdEInvoiceEmailDocument.ExecuteDataTable(FmyConnection)
                Dim TotalLoops As Integer = 0
                Dim TotalLoops_Loop As Integer = DTDisHs.Rows.Count
                ' The bar is reset for each task to that task's document count and advances once
                ' per document.
                pbarMaster.Properties.Maximum = TotalLoops_Loop
                pbarMaster.Position = 0
                Application.DoEvents()
                For Each DRisHs As DataRow In DTDisHs.Rows
                    TotalLoops += 1
                    Dim DocumentSource As String = DRisHs("DocumentSource").ToString()
                    Dim DocumentType As String = DRisHs("DocumentType").ToString()
                    Dim DocumentNumber As String = DRisHs("DocumentNumber").ToString()
                    Dim AcLocationID As String = DRisHs("AcLocationID").ToString()
                    Dim DocumentDate As Date = Convert.ToDateTime(DRisHs("DocumentDate"))
                    Dim DocumentCardID As String = DRisHs("DocumentCardID").ToString()
                    Dim ReferenceNumber As String = DRisHs("ReferenceNumber").ToString()
                    Email_TO = DRisHs("EInvoiceRegEmail_Buyer").ToString()
                    lblProgress.Text = $"  Generate scheduled email for Document: {DocumentNumber}...[{TotalLoops.ToString()}/{TotalLoops_Loop.ToString()}]"
                    DoAddLog(lblProgress.Text)
                    pbarMaster.Position += 1
                    Application.DoEvents()
                    ' Each document gets a fresh master GUID; IsActive is "Y", and the create and
                    ' edit fields share one timestamp taken per task.
                    Dim AcEInvoiceEmailScheduleM As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM
                    With AcEInvoiceEmailScheduleM
                        .AcEInvoiceEmailScheduleMID = Guid.NewGuid().ToString()
                        .AcEInvoiceEmailMID = AcEInvoiceEmailMID
                        .AcEInvoiceTaskMID = AcEInvoiceTaskMID
                        .AcEInvoiceProjectMID = AcEInvoiceProjectMID
                        .AcLocationID = AcLocationID
                        .DocumentSource = DocumentSource
                        .DocumentType = DocumentType
                        .DocumentDate = DocumentDate
                        .DocumentCardID = DocumentCardID
                        .DocumentNumber = DocumentNumber
                        .ReferenceNumber = ReferenceNumber
                        .IsActive = "Y"
                        .AcCompanyID = AcCompanyID
                        .AcCompanyEmailSettingID = AcCompanyEmailSettingID
                        .AcCompanyEmailMessageID = AcCompanyEmailMessageID
                        .Email_TO = Email_TO
                        .Email_CC = Email_CC
                        .Email_BCC = Email_BCC
                        .AcObjectID = AcObjectID
                        .AcReportFormatID = AcReportFormatID
                        .ScheduleDateFrom = ScheduleDateFrom
                        .ScheduleDateTo = ScheduleDateTo
                        .AcUserID = AcUserID
                        .CreateBy = ProcessBy
                        .CreateDate = ProcessDateTime
                        .EditBy = ProcessBy
                        .EditDate = ProcessDateTime
                        .Stamp = 0
                    End With
                    'GENERATE DETAILS
                    Dim AcEInvoiceEmailScheduleDs As New List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD)
                    ' Exactly one detail, ItemNo 1, is generated per document, and its report
                    ' range collapses to the document date.
                    Dim AcEInvoiceEmailScheduleD As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD

                    ' Per-report-object folder under the application folder, created if missing;
                    ' only the file name is stored on the detail.
                    Dim tmpDirectoryGenerate As String = $"{Application.StartupPath}\Email\Schedule\EInvoice\{Me.FReportObjectID}"
                    Dim tmpFileNameExt As String = ".pdf"
                    Dim tmpFileNameBody As String = String.Empty
                    Dim tmpFilenameConvert As String = String.Empty
                    ' The report title passes through SmartLib.DoFileNameAutoCorrection and gets
                    ' .pdf appended, so every document under one task gets the same attachment
                    ' name.
                    tmpFileNameBody = SmartLib.DoFileNameAutoCorrection(ReportTitle)
                    Dim tmpAttachmentFilename As String = $"{tmpDirectoryGenerate}\{tmpFileNameBody}{tmpFileNameExt}"
                    If Not Directory.Exists(tmpDirectoryGenerate) Then
                        Directory.CreateDirectory(tmpDirectoryGenerate)
                    End If

                    With AcEInvoiceEmailScheduleD
                        .AcEInvoiceEmailScheduleDID = Guid.NewGuid().ToString()
                        .AcEInvoiceEmailScheduleMID = AcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                        .ItemNo = 1
                        .ItemDisplaySeq = 1
                        .AcCompanyID = AcEInvoiceEmailScheduleM.AcCompanyID
                        .ScheduleDate = AcEInvoiceEmailScheduleM.ScheduleDateFrom
                        .ScheduleDateTime = AcEInvoiceEmailScheduleM.ScheduleDateFrom
                        .Report_AsAtDate = DocumentDate
                        .Report_DateFrom = DocumentDate
                        .Report_DateTo = DocumentDate
                        .FileAttachment = Nothing
                        .FileNameAttachment = $"{tmpFileNameBody}{tmpFileNameExt}"
                        .FileIsPasswordProtected = "N"
                        .FilePassword = String.Empty
                        .EmailSubject = EmailSubject
                        .EmailMessageBodyMode = EmailMessageBodyMode
                        .EmailMessageBodyPlainText = EmailMessageBodyPlainText
                        .EmailMessageBodyHTML = EmailMessageBodyHTML
                        ' Starts as SCHEDULED with no process data and a zero retry count;
                        ' DoSendScheduledEInvoiceEmail later replaces these with SUCCESS or
                        ' FAILED.
                        .EmailProcessStatus = SmartEInvoiceEmailScheduleManager.SystemEmailProcessStatus.SCHEDULED.ToString()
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
                        .CreateBy = AcEInvoiceEmailScheduleM.CreateBy
                        .CreateDate = AcEInvoiceEmailScheduleM.CreateDate
                        .EditBy = AcEInvoiceEmailScheduleM.EditBy
                        .EditDate = AcEInvoiceEmailScheduleM.EditDate
                        .Stamp = AcEInvoiceEmailScheduleM.Stamp
                        ' Always "N" here, so the send step's log text depends on MasterData
                        ' returning rows.
                        .EnableEmailSendWithEmptyData = "N"
                    End With
                    AcEInvoiceEmailScheduleDs.Add(AcEInvoiceEmailScheduleD)
                    'GENERATE REPORT QUERY
                    Dim AcEInvoiceEmailScheduleDReportQueryList As New List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)
                    ' The Boolean result is ignored; the query rows arrive through the list passed
                    ' by reference.
                    Call DoGenerate_AcEInvoiceEmailScheduleDReportQuery(AcEInvoiceEmailScheduleDReportQueryList, AcEInvoiceEmailScheduleD, AcEInvoiceEmailScheduleM)
                    Dim paramError As String = String.Empty
                    ' A failed save becomes an exception, which ends both loops through the Catch
                    ' below rather than skipping only this document.
                    If DoSaveToDatabase(AcEInvoiceEmailScheduleM, AcEInvoiceEmailScheduleDs, AcEInvoiceEmailScheduleDReportQueryList, paramError) = False Then
                        Throw New Exception("Failed to save to database. " & paramError)
                    End If
                    lblProgress.Text = $"    Generated scheduled email for Document saved to database."
                    DoAddLog(lblProgress.Text)
                Next
            Next
            ' Reached only when every task and document was saved; the bar and label are reset
            ' before Success is set.
            pbarMaster.Properties.Maximum = 0 : pbarMaster.Position = 0
            lblProgress.Text = "Process completed."
            Application.DoEvents()
            SyncStatus = SyncStatusEnum.Success
        Catch ex As Exception
            ' TaskProcessResult stays False and the exception text becomes the task log message.
            TaskProcessResult = False
            TaskProcessMessage = ex.Message
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()
            TaskEndProcessDateTime = Now()
            Dim timeExecuted As TimeSpan = TaskEndProcessDateTime - TaskStartProcessDateTime
            ' A task log entry is written here with the exception message. The duration is in
            ' milliseconds, so 2.5 seconds is logged as 2500.
            AddToTaskLog(TaskProcessDate, TaskProcessTransNo, TaskProcessResult, TaskProcessMessage, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, TaskStartProcessDateTime, TaskEndProcessDateTime, Convert.ToInt64(timeExecuted.TotalMilliseconds))
        End Try
        ' Errors on close are swallowed so that the sending step still runs.
        Try
            FmyConnection.Close()
        Catch ex As Exception
        End Try
        ' Sending runs after generation in every case, including after a failed pass; its own
        ' outer Catch can set SyncStatus to Failed even after Success was set above.
        Call DoSendScheduledEInvoiceEmail()
    End Sub

End Class

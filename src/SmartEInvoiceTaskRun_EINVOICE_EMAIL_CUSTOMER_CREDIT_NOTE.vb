' Queues customer credit note e-invoice emails and then sends them, in two phases. DoSyncData
' reads the active email tasks and their documents. For each document it builds a schedule header,
' one detail row and a set of report query rows; DoGenerate_AcEInvoiceEmailScheduleDReportQuery
' fills the query rows and DoSaveToDatabase inserts all of them in one transaction. After queuing,
' DoSyncData runs either the per-document send or the consolidated send, chosen by the
' ConsolidateEmail value in CustomScript. Both send paths read pending schedule rows back, run the
' stored report queries, build the report through SmartEInvoiceEmailScheduleManager and write a
' SUCCESS or FAILED state to the detail row.
Imports System.Data.SqlClient
Imports System.IO
Imports DevExpress.XtraRichEdit.UI
Imports DevExpress.XtraSpreadsheet.Import.OpenXml
Imports SmartAccLibrary
Imports ValbeRo.EldeNix.DynaMod.Models
Imports BoostApiSDK.Infrastructure.Models.Requests
Imports DevExpress.Spreadsheet
Imports System.CodeDom
Imports Newtonsoft.Json.Bson

''' <summary>
''' Each instance serves only the EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE task, which its constructor
''' sets. Its private fields are the names and keys shared by the queuing code and the two send
''' paths.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE
    Inherits SmartEInvoiceTaskBase

    ''' <summary>
    ''' DoSyncData replaces this with a connection of its own and opens it for the task and document
    ''' queries. Every SmartEInvoiceEmailScheduleManager built while sending receives it, so the
    ''' instance created here is never the one in use.
    ''' </summary>
    Private FmyConnection As New SqlConnection
    ''' <summary>
    ''' Serves as the name of the report parameters table and as the DataSourceName of the first
    ''' report query row. The send loops skip that row by comparing with the literal "ReportParams",
    ''' so this value and that literal must stay equal.
    ''' </summary>
    Private FTableReportParams As String = "ReportParams"
    ''' <summary>
    ''' Names the table in which RegisterReportDataSource collects one row per report data source,
    ''' before each row is turned into a report query row.
    ''' </summary>
    Private FTableReportDataSource As String = "ReportDataSource"
    ''' <summary>
    ''' Report object key. It is used to look up custom stored procedure names and custom data
    ''' sources, and it is also the last folder of the export path.
    ''' </summary>
    Private FReportObjectID As String = "ims71360AcCusCreditNoteM"
    ''' <summary>
    ''' Written as EmailProcessBy when a send result is saved, and as CreateBy and EditBy on every
    ''' queued header.
    ''' </summary>
    Private FProcessBy As String = "PROCESS MANAGER"
    ''' <summary>
    ''' Passed as the document type to the task, task-document and pending-email queries, so that
    ''' only credit note rows come back.
    ''' </summary>
    Private FDocumentType As String = "Customer Credit Note"

    ''' <summary>
    ''' Only forwards to the base run. The send methods later record AUTO when SyncTriggerMethod is
    ''' 0 and MANUAL for any other value.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartEInvoiceTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Through ToString, the name of this enum value is the AcEInvoiceTaskMID text sent to the
        ' task, task-document and pending-email queries.
        AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE
    End Sub

    ''' <summary>
    ''' Inserts one schedule header, its detail rows and their report query rows. It returns True
    ''' only after the commit. On any exception it returns False and puts the message in paramError,
    ''' which is left untouched on success. The ByRef lists are only read, never reassigned.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcEInvoiceEmailScheduleM As EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM, ByRef paramMyAcEInvoiceEmailScheduleD As List(Of EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD), ByRef paramMyAcEInvoiceEmailScheduleDReportQuery As List(Of EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery), ByRef paramError As String) As Boolean
        Dim Result As Boolean = False

        Try
            ' The WHERE 1 = 2 filter returns no rows but still gives each table its full column
            ' schema. That lets NewRow carry every column and lets SqlCommandBuilder derive the
            ' INSERT statements from the adapter.
            Dim sSelectCmd_AcEInvoiceEmailScheduleM As String = "SELECT * FROM AcEInvoiceEmailScheduleM WHERE 1 = 2"
            Dim sSelectCmd_AcEInvoiceEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE 1 = 2"
            Dim sSelectCmd_AcEInvoiceEmailScheduleDReportQuery As String = "SELECT * FROM AcEInvoiceEmailScheduleDReportQuery WHERE 1 = 2"

            ' All three adapters share this connection. While it is closed, Fill opens and closes
            ' it by itself, so the explicit Open is needed only for the transaction further down.
            Using cn As New SqlConnection(myDBConnection.DBConnectionString)
                Dim da_AcEInvoiceEmailScheduleM As New SqlDataAdapter(sSelectCmd_AcEInvoiceEmailScheduleM, cn)
                Dim dcb_AcEInvoiceEmailScheduleM As New SqlCommandBuilder(da_AcEInvoiceEmailScheduleM)

                Dim da_AcEInvoiceEmailScheduleD As New SqlDataAdapter(sSelectCmd_AcEInvoiceEmailScheduleD, cn)
                Dim dcb_AcEInvoiceEmailScheduleD As New SqlCommandBuilder(da_AcEInvoiceEmailScheduleD)

                Dim da_AcEInvoiceEmailScheduleDReportQuery As New SqlDataAdapter(sSelectCmd_AcEInvoiceEmailScheduleDReportQuery, cn)
                Dim dcb_AcEInvoiceEmailScheduleDReportQuery As New SqlCommandBuilder(da_AcEInvoiceEmailScheduleDReportQuery)

                Dim dt_AcEInvoiceEmailScheduleM As New DataTable("AcEInvoiceEmailScheduleM")
                da_AcEInvoiceEmailScheduleM.Fill(dt_AcEInvoiceEmailScheduleM)

                Dim dt_AcEInvoiceEmailScheduleD As New DataTable("AcEInvoiceEmailScheduleD")
                da_AcEInvoiceEmailScheduleD.Fill(dt_AcEInvoiceEmailScheduleD)

                Dim dt_AcEInvoiceEmailScheduleDReportQuery As New DataTable("AcEInvoiceEmailScheduleDReportQuery")
                da_AcEInvoiceEmailScheduleDReportQuery.Fill(dt_AcEInvoiceEmailScheduleDReportQuery)

                ' The new row is in the Added state, so Update issues an INSERT for it. A column
                ' name that does not exist in the table throws here, and the method then returns
                ' False before anything is written.
                Dim drNewRow_AcEInvoiceEmailScheduleM As DataRow = dt_AcEInvoiceEmailScheduleM.NewRow
                drNewRow_AcEInvoiceEmailScheduleM("AcEInvoiceEmailScheduleMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                drNewRow_AcEInvoiceEmailScheduleM("AcEInvoiceEmailMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailMID
                drNewRow_AcEInvoiceEmailScheduleM("AcEInvoiceTaskMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceTaskMID
                drNewRow_AcEInvoiceEmailScheduleM("AcEInvoiceProjectMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceProjectMID
                drNewRow_AcEInvoiceEmailScheduleM("AcLocationID") = paramMyAcEInvoiceEmailScheduleM.AcLocationID
                drNewRow_AcEInvoiceEmailScheduleM("DocumentSource") = paramMyAcEInvoiceEmailScheduleM.DocumentSource
                drNewRow_AcEInvoiceEmailScheduleM("DocumentType") = paramMyAcEInvoiceEmailScheduleM.DocumentType
                drNewRow_AcEInvoiceEmailScheduleM("DocumentDate") = paramMyAcEInvoiceEmailScheduleM.DocumentDate
                drNewRow_AcEInvoiceEmailScheduleM("DocumentCardID") = paramMyAcEInvoiceEmailScheduleM.DocumentCardID
                drNewRow_AcEInvoiceEmailScheduleM("DocumentNumber") = paramMyAcEInvoiceEmailScheduleM.DocumentNumber
                drNewRow_AcEInvoiceEmailScheduleM("ReferenceNumber") = paramMyAcEInvoiceEmailScheduleM.ReferenceNumber
                drNewRow_AcEInvoiceEmailScheduleM("IsActive") = paramMyAcEInvoiceEmailScheduleM.IsActive
                drNewRow_AcEInvoiceEmailScheduleM("AcCompanyID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyID
                drNewRow_AcEInvoiceEmailScheduleM("AcCompanyEmailSettingID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailSettingID
                drNewRow_AcEInvoiceEmailScheduleM("AcCompanyEmailMessageID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailMessageID
                drNewRow_AcEInvoiceEmailScheduleM("Email_TO") = paramMyAcEInvoiceEmailScheduleM.Email_TO
                drNewRow_AcEInvoiceEmailScheduleM("Email_CC") = paramMyAcEInvoiceEmailScheduleM.Email_CC
                drNewRow_AcEInvoiceEmailScheduleM("Email_BCC") = paramMyAcEInvoiceEmailScheduleM.Email_BCC
                drNewRow_AcEInvoiceEmailScheduleM("AcObjectID") = paramMyAcEInvoiceEmailScheduleM.AcObjectID
                drNewRow_AcEInvoiceEmailScheduleM("AcReportFormatID") = paramMyAcEInvoiceEmailScheduleM.AcReportFormatID
                drNewRow_AcEInvoiceEmailScheduleM("ScheduleDateFrom") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateFrom
                drNewRow_AcEInvoiceEmailScheduleM("ScheduleDateTo") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateTo
                drNewRow_AcEInvoiceEmailScheduleM("AcUserID") = paramMyAcEInvoiceEmailScheduleM.AcUserID
                drNewRow_AcEInvoiceEmailScheduleM("CreateBy") = paramMyAcEInvoiceEmailScheduleM.CreateBy
                drNewRow_AcEInvoiceEmailScheduleM("CreateDate") = paramMyAcEInvoiceEmailScheduleM.CreateDate
                drNewRow_AcEInvoiceEmailScheduleM("EditBy") = paramMyAcEInvoiceEmailScheduleM.EditBy
                drNewRow_AcEInvoiceEmailScheduleM("EditDate") = paramMyAcEInvoiceEmailScheduleM.EditDate
                drNewRow_AcEInvoiceEmailScheduleM("Stamp") = paramMyAcEInvoiceEmailScheduleM.Stamp
                dt_AcEInvoiceEmailScheduleM.Rows.Add(drNewRow_AcEInvoiceEmailScheduleM)

                ' With an empty detail list no detail rows are added, and the header is still
                ' inserted.
                For Each MyAcEInvoiceEmailScheduleD As EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD In paramMyAcEInvoiceEmailScheduleD
                    Dim drNewRow_AcEInvoiceEmailScheduleD As DataRow = dt_AcEInvoiceEmailScheduleD.NewRow
                    drNewRow_AcEInvoiceEmailScheduleD("AcEInvoiceEmailScheduleDID") = MyAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleDID
                    drNewRow_AcEInvoiceEmailScheduleD("AcEInvoiceEmailScheduleMID") = MyAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
                    drNewRow_AcEInvoiceEmailScheduleD("ItemNo") = MyAcEInvoiceEmailScheduleD.ItemNo
                    drNewRow_AcEInvoiceEmailScheduleD("ItemDisplaySeq") = MyAcEInvoiceEmailScheduleD.ItemDisplaySeq
                    drNewRow_AcEInvoiceEmailScheduleD("AcCompanyID") = MyAcEInvoiceEmailScheduleD.AcCompanyID
                    drNewRow_AcEInvoiceEmailScheduleD("ScheduleDate") = MyAcEInvoiceEmailScheduleD.ScheduleDate
                    drNewRow_AcEInvoiceEmailScheduleD("ScheduleDateTime") = MyAcEInvoiceEmailScheduleD.ScheduleDateTime
                    drNewRow_AcEInvoiceEmailScheduleD("Report_AsAtDate") = MyAcEInvoiceEmailScheduleD.Report_AsAtDate
                    drNewRow_AcEInvoiceEmailScheduleD("Report_DateFrom") = MyAcEInvoiceEmailScheduleD.Report_DateFrom
                    drNewRow_AcEInvoiceEmailScheduleD("Report_DateTo") = MyAcEInvoiceEmailScheduleD.Report_DateTo
                    ' The binary attachment, the message file and all process timestamps start as
                    ' database nulls whatever the object holds. The send step fills in the process
                    ' fields later.
                    drNewRow_AcEInvoiceEmailScheduleD("FileAttachment") = DBNull.Value
                    drNewRow_AcEInvoiceEmailScheduleD("FileNameAttachment") = MyAcEInvoiceEmailScheduleD.FileNameAttachment
                    drNewRow_AcEInvoiceEmailScheduleD("FileIsPasswordProtected") = MyAcEInvoiceEmailScheduleD.FileIsPasswordProtected
                    drNewRow_AcEInvoiceEmailScheduleD("FilePassword") = MyAcEInvoiceEmailScheduleD.FilePassword
                    drNewRow_AcEInvoiceEmailScheduleD("EmailSubject") = MyAcEInvoiceEmailScheduleD.EmailSubject
                    drNewRow_AcEInvoiceEmailScheduleD("EmailMessageBodyMode") = MyAcEInvoiceEmailScheduleD.EmailMessageBodyMode
                    drNewRow_AcEInvoiceEmailScheduleD("EmailMessageBodyPlainText") = MyAcEInvoiceEmailScheduleD.EmailMessageBodyPlainText
                    drNewRow_AcEInvoiceEmailScheduleD("EmailMessageBodyHTML") = MyAcEInvoiceEmailScheduleD.EmailMessageBodyHTML
                    drNewRow_AcEInvoiceEmailScheduleD("EmailProcessStatus") = MyAcEInvoiceEmailScheduleD.EmailProcessStatus
                    drNewRow_AcEInvoiceEmailScheduleD("EmailProcessBy") = MyAcEInvoiceEmailScheduleD.EmailProcessBy
                    drNewRow_AcEInvoiceEmailScheduleD("EmailProcessMethod") = MyAcEInvoiceEmailScheduleD.EmailProcessMethod
                    drNewRow_AcEInvoiceEmailScheduleD("EmailProcessDate") = DBNull.Value
                    drNewRow_AcEInvoiceEmailScheduleD("EmailProcessDateTime") = DBNull.Value
                    drNewRow_AcEInvoiceEmailScheduleD("EmailSendStartDate") = DBNull.Value
                    drNewRow_AcEInvoiceEmailScheduleD("EmailSendEndDate") = DBNull.Value
                    drNewRow_AcEInvoiceEmailScheduleD("EmailProcessLog") = MyAcEInvoiceEmailScheduleD.EmailProcessLog
                    drNewRow_AcEInvoiceEmailScheduleD("EmailMessageFile") = DBNull.Value
                    drNewRow_AcEInvoiceEmailScheduleD("EmailRetrySendCount") = MyAcEInvoiceEmailScheduleD.EmailRetrySendCount
                    drNewRow_AcEInvoiceEmailScheduleD("AcEmailBatchID") = MyAcEInvoiceEmailScheduleD.AcEmailBatchID
                    drNewRow_AcEInvoiceEmailScheduleD("CreateBy") = MyAcEInvoiceEmailScheduleD.CreateBy
                    drNewRow_AcEInvoiceEmailScheduleD("CreateDate") = MyAcEInvoiceEmailScheduleD.CreateDate
                    drNewRow_AcEInvoiceEmailScheduleD("EditBy") = MyAcEInvoiceEmailScheduleD.EditBy
                    drNewRow_AcEInvoiceEmailScheduleD("EditDate") = MyAcEInvoiceEmailScheduleD.EditDate
                    drNewRow_AcEInvoiceEmailScheduleD("Stamp") = MyAcEInvoiceEmailScheduleD.Stamp
                    drNewRow_AcEInvoiceEmailScheduleD("EnableEmailSendWithEmptyData") = MyAcEInvoiceEmailScheduleD.EnableEmailSendWithEmptyData
                    dt_AcEInvoiceEmailScheduleD.Rows.Add(drNewRow_AcEInvoiceEmailScheduleD)
                Next

                ' Each report query row keeps the header ID. The send step passes that ID and the
                ' detail ItemNo to pfGetPendingScheduledEInvoiceEmailReportDataSource.
                For Each MyAcEInvoiceEmailScheduleDReportQuery As EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery In paramMyAcEInvoiceEmailScheduleDReportQuery
                    Dim drNewRow_AcEInvoiceEmailScheduleDReportQuery As DataRow = dt_AcEInvoiceEmailScheduleDReportQuery.NewRow
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("AcEInvoiceEmailScheduleDReportQueryID") = MyAcEInvoiceEmailScheduleDReportQuery.AcEInvoiceEmailScheduleDReportQueryID
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("AcEInvoiceEmailScheduleMID") = MyAcEInvoiceEmailScheduleDReportQuery.AcEInvoiceEmailScheduleMID
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("ItemNo") = MyAcEInvoiceEmailScheduleDReportQuery.ItemNo
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("ItemDisplaySeq") = MyAcEInvoiceEmailScheduleDReportQuery.ItemDisplaySeq
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("DataSourceName") = MyAcEInvoiceEmailScheduleDReportQuery.DataSourceName
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("DataSourceQuery") = MyAcEInvoiceEmailScheduleDReportQuery.DataSourceQuery
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("DataSourceQueryPartialBinded") = MyAcEInvoiceEmailScheduleDReportQuery.DataSourceQueryPartialBinded
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("DataSourceQueryRaw") = MyAcEInvoiceEmailScheduleDReportQuery.DataSourceQueryRaw
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("DataSourceObject") = MyAcEInvoiceEmailScheduleDReportQuery.DataSourceObject
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("AcCompanyID") = MyAcEInvoiceEmailScheduleDReportQuery.AcCompanyID
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("CreateBy") = MyAcEInvoiceEmailScheduleDReportQuery.CreateBy
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("CreateDate") = MyAcEInvoiceEmailScheduleDReportQuery.CreateDate
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("EditBy") = MyAcEInvoiceEmailScheduleDReportQuery.EditBy
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("EditDate") = MyAcEInvoiceEmailScheduleDReportQuery.EditDate
                    drNewRow_AcEInvoiceEmailScheduleDReportQuery("Stamp") = MyAcEInvoiceEmailScheduleDReportQuery.Stamp
                    dt_AcEInvoiceEmailScheduleDReportQuery.Rows.Add(drNewRow_AcEInvoiceEmailScheduleDReportQuery)
                Next

                ' The header is inserted first, then the details, then the report queries.
                ' All three run in one transaction. If a later one throws, rows already written
                ' are rolled back and the method returns False with the message.
                cn.Open()
                Using tran As SqlTransaction = cn.BeginTransaction()
                    da_AcEInvoiceEmailScheduleM.SelectCommand.Transaction = tran
                    da_AcEInvoiceEmailScheduleD.SelectCommand.Transaction = tran
                    da_AcEInvoiceEmailScheduleDReportQuery.SelectCommand.Transaction = tran
                    da_AcEInvoiceEmailScheduleM.Update(dt_AcEInvoiceEmailScheduleM)
                    da_AcEInvoiceEmailScheduleD.Update(dt_AcEInvoiceEmailScheduleD)
                    da_AcEInvoiceEmailScheduleDReportQuery.Update(dt_AcEInvoiceEmailScheduleDReportQuery)
                    tran.Commit()
                End Using
            End Using

            ' Reached only after the commit has succeeded.
            Result = True
        Catch ex As Exception
            paramError = ex.Message
            Result = False
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Builds the report query rows for one detail row and appends them to the list passed in,
    ''' without clearing it. The first row holds the report parameters and gets ItemDisplaySeq 1.
    ''' After it comes one row per registered data source, numbered from 2. Six built-in sources are
    ''' registered: the credit note master, detail, payment, article master, article summary and GST
    ''' summary procedures. All are filtered to the header's DocumentNumber and the detail's report
    ''' dates. Any exception propagates to the caller.
    ''' </summary>
    Private Function DoGenerate_AcEInvoiceEmailScheduleDReportQuery(ByRef paramAcEInvoiceEmailScheduleDReportQueryList As List(Of EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery), paramAcEInvoiceEmailScheduleD As EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD, paramAcEInvoiceEmailScheduleM As EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM) As Boolean
        Dim Result As Boolean = False

        ' Holds the parameters table and the data source table. The whole dataset is serialized
        ' into the parameter row's DataSourceObject.
        Dim myDSReport As New DataSet("DSReport")

        'prepare report parameters
        Dim myDTReportParams As New DataTable(FTableReportParams)
        With myDTReportParams
            .Columns.Add("FilterString", GetType(String))
            .Columns.Add("DateFrom", GetType(DateTime))
            .Columns.Add("DateTo", GetType(DateTime))
            .Columns.Add("IsDuplicatedCopy", GetType(String))
        End With
        ' A single parameter row: an empty FilterString, the detail's report date range and
        ' IsDuplicatedCopy set to "N".
        Dim drNewRowReportParams As DataRow = myDTReportParams.NewRow
        drNewRowReportParams("FilterString") = String.Empty
        drNewRowReportParams("DateFrom") = paramAcEInvoiceEmailScheduleD.Report_DateFrom
        drNewRowReportParams("DateTo") = paramAcEInvoiceEmailScheduleD.Report_DateTo
        drNewRowReportParams("IsDuplicatedCopy") = "N"
        myDTReportParams.Rows.Add(drNewRowReportParams)


        ' Builds a SELECT that returns the parameter row as literals typed from each column's .NET
        ' type. For these four columns the text is SELECT, then CAST('' AS NVARCHAR(100)) AS
        ' FilterString, then each report date as CAST('yyyy-MM-dd' AS DATETIME) AS DateFrom and AS
        ' DateTo, then CAST('N' AS NVARCHAR(100)) AS IsDuplicatedCopy, and finally FROM
        ' AcUtilDual.
        Dim ReportParamsSQL As New System.Text.StringBuilder
        Dim ReportParamsSQLCounter As Integer = 1
        ' Always true here because four columns were just added. The check keeps a SELECT with no
        ' column list from being written.
        If drNewRowReportParams.Table.Columns.Count > 0 Then
            ReportParamsSQL.AppendLine("SELECT ")

            For Each column As DataColumn In drNewRowReportParams.Table.Columns
                ' In VB, Date is the same type as DateTime, so both DateTime columns take this
                ' branch. They are written in yyyy-MM-dd form, which drops any time of day.
                If column.DataType Is GetType(Date) Then
                    ReportParamsSQL.AppendFormat("CAST('{0}' AS DATETIME)", Convert.ToDateTime(drNewRowReportParams(column)).ToString("yyyy-MM-dd"))
                ElseIf column.DataType Is GetType(Integer) Then
                    ReportParamsSQL.AppendFormat("CAST('{0}' AS INTEGER)", drNewRowReportParams(column).ToString)
                ElseIf column.DataType Is GetType(Decimal) Then
                    ReportParamsSQL.AppendFormat("CAST('{0}' AS NUMERIC(18,2))", drNewRowReportParams(column).ToString)
                ElseIf column.DataType Is GetType(String) Then
                    ' String values are cast to NVARCHAR(100), so SQL Server keeps only the first
                    ' 100 characters of a longer value.
                    ReportParamsSQL.AppendFormat("CAST('{0}' AS NVARCHAR(100))", drNewRowReportParams(column).ToString)

                Else
                    ReportParamsSQL.AppendFormat("'{0}'", drNewRowReportParams(column).ToString)
                End If

                ReportParamsSQL.Append(" AS ")
                ReportParamsSQL.Append(column.ColumnName)

                ' The counter is 1-based, so a comma follows every column except the last. With
                ' four columns, commas follow columns 1 to 3.
                If ReportParamsSQLCounter < drNewRowReportParams.Table.Columns.Count Then
                    ReportParamsSQL.Append(", ")
                End If

                ReportParamsSQL.AppendLine("")
                ReportParamsSQLCounter += 1
            Next

            ReportParamsSQL.AppendLine("FROM AcUtilDual")
        End If

        'prepare report datasource
        Dim myDTReportDataSource As New DataTable(FTableReportDataSource)
        With myDTReportDataSource
            .Columns.Add("ItemNo", GetType(Integer))
            .Columns.Add("DataSourceName", GetType(String))
            .Columns.Add("DataSourceQuery", GetType(String))
            .Columns.Add("DateFrom", GetType(DateTime))
            .Columns.Add("DateTo", GetType(DateTime))
            .Columns.Add("AsAtDate", GetType(DateTime))

            .Columns.Add("DataSourceQueryFullBind", GetType(String))
            .Columns.Add("DataSourceQueryRaw", GetType(String))
        End With

        ' Each data source name is paired with its default stored procedure. The send step matches
        ' these same names, and MasterData decides whether an email counts as having data.
        Dim myDSMasterDataName As String = "MasterData"
        Dim mySPMasterDataName As String = "pfims71360AcCusCreditNoteM"
        Dim myDSDetailDataName As String = "DetailData"
        Dim mySPDetailDataName As String = "pfims71360AcCusCreditNoteD"
        Dim myDSPaymentDataName As String = "PaymentData"
        Dim mySPPaymentDataName As String = "pfims71360AcCusCreditNoteAs"
        Dim myDSArticleMasterDataName As String = "ArticleMasterData"
        Dim mySPArticleMasterDataName As String = "pfims71360AcCusCreditNoteDArticleMaster"
        Dim myDSArticleSummaryDataName As String = "ArticleSummaryData"
        Dim mySPArticleSummaryDataName As String = "pfims71360AcCusCreditNoteDArticle"
        Dim myDSGSTSummaryDataName As String = "GSTSummaryData"
        Dim mySPGSTSummaryDataName As String = "pfims71360AcCusCreditNoteMGSTSummary"

        'check custom stored procedure
        Dim IsEnableCustomReportQuery As Boolean = SmartEInvoiceEmailScheduleManager.EnableReportCustomQuery(AcCompanyID, myDBConnection)

        ' When custom report queries are enabled for the company, each procedure name goes through
        ' GetReportStoredProcName together with the report object key, the data source name and
        ' the default name. The name it returns is the one placed in the exec text.
        If IsEnableCustomReportQuery Then
            mySPMasterDataName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myDSMasterDataName, mySPMasterDataName, myDBConnection)
            mySPDetailDataName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myDSDetailDataName, mySPDetailDataName, myDBConnection)
            mySPPaymentDataName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myDSPaymentDataName, mySPPaymentDataName, myDBConnection)
            mySPArticleMasterDataName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myDSArticleMasterDataName, mySPArticleMasterDataName, myDBConnection)
            mySPArticleSummaryDataName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myDSArticleSummaryDataName, mySPArticleSummaryDataName, myDBConnection)
            mySPGSTSummaryDataName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myDSGSTSummaryDataName, mySPGSTSummaryDataName, myDBConnection)
        End If

        ' The filter puts the same document number at both ends of BETWEEN, so it selects that one
        ' credit note. Its generated script becomes the FilterCriteria argument of every procedure
        ' below, custom ones included.
        Dim myCmdFilter As New SymeTra("AcCusCreditNoteMID BETWEEN @DocumentNo#s AND @DocumentNo#s")
        myCmdFilter.SetParameter("DocumentNo", paramAcEInvoiceEmailScheduleM.DocumentNumber, True)
        Dim ReportFilterString As String = myCmdFilter.GenerateScript(False)
        ' Fixed at False, so every command below takes the Else branch, which passes an empty
        ' location filter with AccessibleLocationIsFiltered set to "N".
        Dim pbExternalAccessibleLocation As Boolean = False

        'save datasource

        Dim myCmdMasterData As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", mySPMasterDataName))
        myCmdMasterData.SetParameter("FilterCriteria", ReportFilterString, True)
        myCmdMasterData.SetParameter("IsFiltered", "Y", True)
        myCmdMasterData.SetParameter("CustomerFilter", String.Empty, True)
        myCmdMasterData.SetParameter("CustomerIsFiltered", "N", True)
        ' The date range is the detail's report range. DoSyncData sets it to the document date at
        ' both ends.
        myCmdMasterData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        myCmdMasterData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        If pbExternalAccessibleLocation = True Then
            myCmdMasterData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myCmdMasterData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            myCmdMasterData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myCmdMasterData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        myCmdMasterData.SetParameter("AcCompanyID", AcCompanyID, True)

        ' Takes the same arguments as the master command; only the procedure name differs.
        Dim myCmdDetailData As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", mySPDetailDataName))
        myCmdDetailData.SetParameter("FilterCriteria", ReportFilterString, True)
        myCmdDetailData.SetParameter("IsFiltered", "Y", True)
        myCmdDetailData.SetParameter("CustomerFilter", String.Empty, True)
        myCmdDetailData.SetParameter("CustomerIsFiltered", "N", True)
        myCmdDetailData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        myCmdDetailData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)

        If pbExternalAccessibleLocation = True Then
            myCmdDetailData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myCmdDetailData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            myCmdDetailData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myCmdDetailData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        myCmdDetailData.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim myCmdPaymentData As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", mySPPaymentDataName))
        myCmdPaymentData.SetParameter("FilterCriteria", ReportFilterString, True)
        myCmdPaymentData.SetParameter("IsFiltered", "Y", True)
        myCmdPaymentData.SetParameter("CustomerFilter", String.Empty, True)
        myCmdPaymentData.SetParameter("CustomerIsFiltered", "N", True)
        myCmdPaymentData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        myCmdPaymentData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        If pbExternalAccessibleLocation = True Then
            myCmdPaymentData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myCmdPaymentData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            myCmdPaymentData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myCmdPaymentData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        myCmdPaymentData.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim myCmdArticleMasterData As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", mySPArticleMasterDataName))
        myCmdArticleMasterData.SetParameter("FilterCriteria", ReportFilterString, True)
        myCmdArticleMasterData.SetParameter("IsFiltered", "Y", True)
        myCmdArticleMasterData.SetParameter("CustomerFilter", String.Empty, True)
        myCmdArticleMasterData.SetParameter("CustomerIsFiltered", "N", True)
        If pbExternalAccessibleLocation = True Then
            myCmdArticleMasterData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myCmdArticleMasterData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            myCmdArticleMasterData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myCmdArticleMasterData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        myCmdArticleMasterData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        myCmdArticleMasterData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        myCmdArticleMasterData.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim myCmdArticleSummaryData As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", mySPArticleSummaryDataName))
        myCmdArticleSummaryData.SetParameter("FilterCriteria", ReportFilterString, True)
        myCmdArticleSummaryData.SetParameter("IsFiltered", "Y", True)
        myCmdArticleSummaryData.SetParameter("CustomerFilter", String.Empty, True)
        myCmdArticleSummaryData.SetParameter("CustomerIsFiltered", "N", True)
        If pbExternalAccessibleLocation = True Then
            myCmdArticleSummaryData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myCmdArticleSummaryData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            myCmdArticleSummaryData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myCmdArticleSummaryData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        myCmdArticleSummaryData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        myCmdArticleSummaryData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        myCmdArticleSummaryData.SetParameter("AcCompanyID", AcCompanyID, True)


        Dim myCmdGSTSummaryData As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", mySPGSTSummaryDataName))
        myCmdGSTSummaryData.SetParameter("FilterCriteria", ReportFilterString, True)
        myCmdGSTSummaryData.SetParameter("IsFiltered", "Y", True)
        myCmdGSTSummaryData.SetParameter("CustomerFilter", String.Empty, True)
        myCmdGSTSummaryData.SetParameter("CustomerIsFiltered", "N", True)
        myCmdGSTSummaryData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        myCmdGSTSummaryData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        If pbExternalAccessibleLocation = True Then
            myCmdGSTSummaryData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myCmdGSTSummaryData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            myCmdGSTSummaryData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myCmdGSTSummaryData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        myCmdGSTSummaryData.SetParameter("AcCompanyID", AcCompanyID, True)

        ' Registers the six built-in sources with ItemNo 1 to 6. Each call passes the script
        ' without date binding, the fully generated script and the raw SQL, followed by DateFrom,
        ' DateTo and, as the as-at date, DateTo again.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(myDTReportDataSource, 1, myDSMasterDataName, myCmdMasterData.GenerateScriptWithoutDateBinding, myCmdMasterData.GenerateScript(False), myCmdMasterData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(myDTReportDataSource, 2, myDSDetailDataName, myCmdDetailData.GenerateScriptWithoutDateBinding, myCmdDetailData.GenerateScript(False), myCmdDetailData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(myDTReportDataSource, 3, myDSPaymentDataName, myCmdPaymentData.GenerateScriptWithoutDateBinding, myCmdPaymentData.GenerateScript(False), myCmdPaymentData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(myDTReportDataSource, 4, myDSArticleMasterDataName, myCmdArticleMasterData.GenerateScriptWithoutDateBinding, myCmdArticleMasterData.GenerateScript(False), myCmdArticleMasterData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(myDTReportDataSource, 5, myDSArticleSummaryDataName, myCmdArticleSummaryData.GenerateScriptWithoutDateBinding, myCmdArticleSummaryData.GenerateScript(False), myCmdArticleSummaryData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(myDTReportDataSource, 6, myDSGSTSummaryDataName, myCmdGSTSummaryData.GenerateScriptWithoutDateBinding, myCmdGSTSummaryData.GenerateScript(False), myCmdGSTSummaryData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)

        'check custom stored procedure
        If IsEnableCustomReportQuery Then
            ' Custom data sources for this report object come from GetReportCustomDataSource. Each
            ' row supplies an ItemNo, a procedure name in CustomQueryName and a DataSourceName,
            ' and is registered after the six built-ins with the same arguments.
            Dim myCustomReportDataSource As DataTable = SmartEInvoiceEmailScheduleManager.GetReportCustomDataSource(FReportObjectID, myDBConnection)
            For Each myrow As DataRow In myCustomReportDataSource.Rows
                ' ItemNo must convert to an integer. A null or non-numeric value throws out of
                ' this method, and that ends queuing in DoSyncData.
                Dim CustomItemNo As Integer = Convert.ToInt32(myrow("ItemNo"))
                Dim CustomQueryName As String = myrow("CustomQueryName").ToString
                Dim DataSourceName As String = myrow("DataSourceName").ToString
                Dim myCmdDS As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", CustomQueryName))
                With myCmdDS
                    .SetParameter("FilterCriteria", ReportFilterString, True)
                    .SetParameter("IsFiltered", "Y", True)
                    .SetParameter("CustomerFilter", String.Empty, True)
                    .SetParameter("CustomerIsFiltered", "N", True)
                    .SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
                    .SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
                    If pbExternalAccessibleLocation = True Then
                        .SetParameter("AccessibleLocationFilter", String.Empty, True)
                        .SetParameter("AccessibleLocationIsFiltered", "Y", True)
                    Else
                        .SetParameter("AccessibleLocationFilter", String.Empty, True)
                        .SetParameter("AccessibleLocationIsFiltered", "N", True)
                    End If
                    .SetParameter("AcCompanyID", AcCompanyID, True)
                End With

                SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(myDTReportDataSource, CustomItemNo, DataSourceName, myCmdDS.GenerateScriptWithoutDateBinding, myCmdDS.GenerateScript(False), myCmdDS.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
            Next
        End If

        ' Both tables are added only after every registration, so the serialized dataset includes
        ' all data source rows, custom ones too.
        myDSReport.Tables.Add(myDTReportParams)
        myDSReport.Tables.Add(myDTReportDataSource)

        ' SerializeReportDataset wraps the dataset for GenericXmlSerializer. The XML is encoded as
        ' UTF-8 and compressed with SmartLib.Compress into the parameter row's DataSourceObject.
        Dim mySerializeReportDataset As New SerializeReportDataset
        mySerializeReportDataset.DsReport = myDSReport

        'add report parameters to data source
        Dim myAcEInvoiceEmailScheduleDReportQuery As New EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery
        ' Counts display positions. The parameter row takes 1, and the count rises before each
        ' data source row, so the six built-ins take 2 to 7 and a first custom source takes 8.
        Dim ItemNo As Integer = 1
        With myAcEInvoiceEmailScheduleDReportQuery
            .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString()
            .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
            ' Every report query row takes the detail row's ItemNo, which DoSyncData sets to 1.
            .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
            .ItemDisplaySeq = ItemNo
            .DataSourceName = FTableReportParams
            ' All three query fields hold the same parameter SELECT, since it contains only
            ' literals.
            .DataSourceQuery = ReportParamsSQL.ToString
            .DataSourceQueryPartialBinded = ReportParamsSQL.ToString
            .DataSourceQueryRaw = ReportParamsSQL.ToString
            .DataSourceObject = SmartLib.Compress(System.Text.Encoding.UTF8.GetBytes(GenericXmlSerializer.SerializeObject(Of SerializeReportDataset)(mySerializeReportDataset)))
            .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
            .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
            .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
            .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
            .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
            .Stamp = 0
        End With
        paramAcEInvoiceEmailScheduleDReportQueryList.Add(myAcEInvoiceEmailScheduleDReportQuery)

        'add report datasource to data source
        Dim AcEInvoiceEmailScheduleDReportQueryList As New List(Of EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)
        ' Rows are read in table order, which is the order they were registered, so the display
        ' sequence follows that order.
        For Each drRow As DataRow In myDTReportDataSource.Rows
            Dim DocumentItemNo_ds As Integer = Convert.ToInt32(drRow("ItemNo"))
            Dim DataSourceName_ds As String = drRow("DataSourceName").ToString
            Dim DataSourceQuery_ds As String = drRow("DataSourceQuery").ToString
            Dim DataSourceQueryFullBind_ds As String = drRow("DataSourceQueryFullBind").ToString
            Dim DataSourceQueryRaw_ds As String = drRow("DataSourceQueryRaw").ToString
            ItemNo += 1

            Dim AcEInvoiceEmailScheduleDReportQuery_ds As New EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery
            With AcEInvoiceEmailScheduleDReportQuery_ds
                .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString()
                .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
                .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
                .ItemDisplaySeq = ItemNo
                .DataSourceName = DataSourceName_ds
                ' The fully bound script is stored as DataSourceQuery. The script without date
                ' binding goes to DataSourceQueryPartialBinded and the raw SQL to
                ' DataSourceQueryRaw. Data source rows get no DataSourceObject.
                .DataSourceQuery = DataSourceQueryFullBind_ds
                .DataSourceQueryPartialBinded = DataSourceQuery_ds
                .DataSourceQueryRaw = DataSourceQueryRaw_ds
                .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
                .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
                .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
                .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
                .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
                .Stamp = 0
            End With
            AcEInvoiceEmailScheduleDReportQueryList.Add(AcEInvoiceEmailScheduleDReportQuery_ds)
        Next

        'add report datasource to data source
        paramAcEInvoiceEmailScheduleDReportQueryList.AddRange(AcEInvoiceEmailScheduleDReportQueryList)

        Return Result
    End Function

    ''' <summary>
    ''' Sends each pending credit note email on its own. It fetches the due schedule rows and runs
    ''' nine logged steps for each on a new SmartEInvoiceEmailScheduleManager: load its report query
    ''' rows, add company, user and parameter data, run the other data source queries, build the
    ''' report, send, and save the result to the matching AcEInvoiceEmailScheduleD row. A failure in
    ''' one row is logged and marked FAILED with one more retry, and the loop moves on to the next
    ''' row.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail() As Boolean
        Dim Result As Boolean

        Dim myDataTable As New DataTable
        ' This connection is separate from FmyConnection. It serves every read and status write in
        ' this method and is closed in Finally.
        Dim myConnection As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            myConnection.Open()

            ' Parameters are bound by name through AddWithValue. ScheduleDateTime is the current
            ' time, and the task key is passed as its enum name.
            Dim SqlCommandText As String = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
            Using myDataAdapter As New SqlDataAdapter(SqlCommandText, myConnection)
                myDataAdapter.SelectCommand.CommandType = CommandType.Text
                ' Every query in this method uses a 600-second timeout.
                myDataAdapter.SelectCommand.CommandTimeout = 600
                myDataAdapter.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now())
                myDataAdapter.SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                myDataAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString)
                myDataAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", AcEInvoiceProjectMID)
                myDataAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
                myDataAdapter.Fill(myDataTable)
            End Using

            Dim RowCounter As Integer = 0
            Dim RowCount As Integer = myDataTable.Rows.Count
            ' The bar's maximum is the number of pending rows, and it advances once per row before
            ' that row's work begins.
            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = RowCount

            For Each dataRow As DataRow In myDataTable.Rows
                ' This local is read only for the row; the queries below take their IDs from the
                ' manager's EmailHeader.
                Dim AcCompanyID As String = dataRow("AcCompanyID").ToString
                Dim AcEInvoiceEmailScheduleMID As String = dataRow("AcEInvoiceEmailScheduleMID").ToString
                Dim ScheduleDateTime As Date = Convert.ToDateTime(dataRow("ScheduleDateTime"))
                Dim ReportTitle As String = dataRow("ReportTitle").ToString
                Dim DocumentNumber As String = dataRow("DocumentNumber").ToString
                Dim DocumentType As String = dataRow("DocumentType").ToString
                ' Only the exact text "Y" allows sending with empty data; "y", a null or anything
                ' else gives False.
                Dim EnableEmailSendWithEmptyData As Boolean = IIf(dataRow("EnableEmailSendWithEmptyData").ToString = "Y", True, False)

                ' Set to True only when the MasterData query returns at least one row.
                Dim IsSendWithData As Boolean = False

                ' Taken before the steps run and saved as the process and send start time.
                ' EmailSendEndDate takes a fresh Now when the state is saved.
                Dim EmailProcessDateTime As Date = Now
                RowCounter += 1
                lblProgress.Text = String.Format("Sending scheduled email: {0} scheduled on {1} for report [{2}]...[{3}/{4}]", AcEInvoiceEmailScheduleMID, ScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"), ReportTitle, RowCounter.ToString, RowCount.ToString)
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Lets the form repaint the label and the bar during the long loop.
                Application.DoEvents()

                ' Built from the pending row. The manager holds this email's header, data sources
                ' and report, and the failure handler reads its EmailHeader as well.
                Dim mySmartEInvoiceEmailScheduleManager As New SmartEInvoiceEmailScheduleManager(dataRow, FmyConnection)

                ' Errors from any step below are caught for this row only, so the remaining rows
                ' still run.
                Try
                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", DocumentNumber, DocumentType))

                    DoAddLog("  Preparing email data sources...[1/9]")
                    Dim SqlCommandText_EmailReportDataSource As String = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim DataTable_EmailReportDataSource As New DataTable
                    Using myDataAdapter_EmailReportDataSource As New SqlDataAdapter(SqlCommandText_EmailReportDataSource, myConnection)
                        myDataAdapter_EmailReportDataSource.SelectCommand.CommandType = CommandType.Text
                        myDataAdapter_EmailReportDataSource.SelectCommand.CommandTimeout = 600
                        myDataAdapter_EmailReportDataSource.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", mySmartEInvoiceEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        myDataAdapter_EmailReportDataSource.SelectCommand.Parameters.AddWithValue("ItemNo", mySmartEInvoiceEmailScheduleManager.EmailHeader.ItemNo)
                        myDataAdapter_EmailReportDataSource.SelectCommand.Parameters.AddWithValue("AcCompanyID", mySmartEInvoiceEmailScheduleManager.EmailHeader.AcCompanyID)
                        myDataAdapter_EmailReportDataSource.Fill(DataTable_EmailReportDataSource)
                    End Using
                    ' Hands the fetched rows to the manager. Its EmailReportDataSource collection
                    ' is what step 5 iterates.
                    mySmartEInvoiceEmailScheduleManager.DoAddEmailReportDataSources(DataTable_EmailReportDataSource)

                    DoAddLog("  Preparing report dataset (Company Profile)...[2/9]")
                    Dim SqlCommandText_Company As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim DataTable_Company As New DataTable
                    Using myDataAdapter_Company As New SqlDataAdapter(SqlCommandText_Company, myConnection)
                        myDataAdapter_Company.SelectCommand.CommandType = CommandType.Text
                        myDataAdapter_Company.SelectCommand.CommandTimeout = 600
                        myDataAdapter_Company.SelectCommand.Parameters.AddWithValue("AcCompanyID", mySmartEInvoiceEmailScheduleManager.EmailHeader.AcCompanyID)
                        myDataAdapter_Company.Fill(DataTable_Company)
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[3/9]")
                    Dim SqlCommandText_User As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim DataTable_User As New DataTable
                    Using myDataAdapter_User As New SqlDataAdapter(SqlCommandText_User, myConnection)
                        myDataAdapter_User.SelectCommand.CommandType = CommandType.Text
                        myDataAdapter_User.SelectCommand.CommandTimeout = 600
                        myDataAdapter_User.SelectCommand.Parameters.AddWithValue("AcUserID", mySmartEInvoiceEmailScheduleManager.EmailHeader.AcUserID)
                        myDataAdapter_User.Fill(DataTable_User)
                    End Using

                    ' Company and user tables are added only after both have been fetched. Fill
                    ' gives an empty table when no user matches, and nothing here checks for that.
                    mySmartEInvoiceEmailScheduleManager.DoAddReportData_CompanyProfile(DataTable_Company, "Company Profile")
                    mySmartEInvoiceEmailScheduleManager.DoAddReportData_UserProfile(DataTable_User, "User Profile")

                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/9]")
                    ' The parameters come from the manager, which is why the ReportParams source
                    ' is skipped in the loop below.
                    mySmartEInvoiceEmailScheduleManager.DoAddReportData_ReportParams()

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/9]")
                    For Each myEmailReportDataSource As SmartEInvoiceEmailScheduleReportDataSource In mySmartEInvoiceEmailScheduleManager.EmailReportDataSource
                        ' This literal must match FTableReportParams, the name given to the
                        ' parameter row when it was queued. String.Equals compares ordinally and
                        ' is case-sensitive.
                        If Not myEmailReportDataSource.DataSourceName.Equals("ReportParams") Then
                            Dim myDataTable_ReportData As New DataTable
                            ' The stored query text runs as plain SQL text with no parameters.
                            Dim SQLCommandText_ReportData As String = myEmailReportDataSource.DataSourceQuery
                            Using myDataAdapter_ReportData As New SqlDataAdapter(SQLCommandText_ReportData, myConnection)
                                myDataAdapter_ReportData.SelectCommand.CommandType = CommandType.Text
                                myDataAdapter_ReportData.SelectCommand.CommandTimeout = 600
                                myDataAdapter_ReportData.Fill(myDataTable_ReportData)
                            End Using

                            ' Only MasterData decides IsSendWithData; empty detail or summary
                            ' tables do not affect it. For example, MasterData with one row and
                            ' PaymentData with none gives True.
                            If myEmailReportDataSource.DataSourceName.Equals("MasterData") Then
                                If myDataTable_ReportData.Rows.Count > 0 Then
                                    IsSendWithData = True
                                End If
                            End If

                            mySmartEInvoiceEmailScheduleManager.DoAddReportData(myDataTable_ReportData, myEmailReportDataSource.DataSourceName)
                        End If
                    Next

                    DoAddLog("  Preparing report...[6/9]")
                    mySmartEInvoiceEmailScheduleManager.DoReport_Build(Nothing, Nothing)

                    DoAddLog("  Sending email...[7/9]")
                    ' The last two arguments are the consolidated-mode flag and the zip path. The
                    ' consolidated method passes True and the zip path there instead.
                    mySmartEInvoiceEmailScheduleManager.DoReport_SendEmail(EnableEmailSendWithEmptyData, IsSendWithData, False, Nothing)

                    DoAddLog("  Saving record state...[8/9]")
                    Dim dtSchedule As New DataTable
                    ' Reloads the detail row by header ID and ItemNo. SqlCommandBuilder can only
                    ' build the UPDATE if the selected table has a primary key.
                    Dim SqlCommandText_EmailSchedule As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using dmySqlAdaptertxt As New SqlDataAdapter(SqlCommandText_EmailSchedule, myConnection)
                        dmySqlAdaptertxt.SelectCommand.CommandType = CommandType.Text
                        dmySqlAdaptertxt.SelectCommand.CommandTimeout = 600
                        dmySqlAdaptertxt.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", mySmartEInvoiceEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        dmySqlAdaptertxt.SelectCommand.Parameters.AddWithValue("ItemNo", mySmartEInvoiceEmailScheduleManager.EmailHeader.ItemNo)
                        Dim mySqlCmdBuilder As New SqlCommandBuilder(dmySqlAdaptertxt)
                        dmySqlAdaptertxt.Fill(dtSchedule)

                        ' If no detail row matches, nothing is written for this email.
                        If dtSchedule.Rows.Count > 0 Then
                            Dim drUpdate As DataRow = dtSchedule.Rows(0)

                            ' The attachment name is cut to its first 100 characters, so a
                            ' 130-character name keeps characters 1 to 100. A null name leaves the
                            ' stored column as it was.
                            If Not mySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment Is Nothing Then
                                If mySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment.Length > 100 Then
                                    drUpdate("FileNameAttachment") = mySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment.Substring(0, 100)
                                Else
                                    drUpdate("FileNameAttachment") = mySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment
                                End If
                            End If

                            drUpdate("EmailSubject") = mySmartEInvoiceEmailScheduleManager.EmailHeader.EmailSubject
                            drUpdate("EmailMessageBodyMode") = mySmartEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyMode
                            drUpdate("EmailMessageBodyPlainText") = mySmartEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyPlainText
                            drUpdate("EmailMessageBodyHTML") = mySmartEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyHTML
                            ' SUCCESS is written whenever every step ran without throwing, even
                            ' when the log reports that no email went out for empty data.
                            drUpdate("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                            drUpdate("EmailProcessBy") = FProcessBy
                            ' A SyncTriggerMethod of 0 is recorded as AUTO, and any other value as
                            ' MANUAL.
                            If SyncTriggerMethod = 0 Then
                                drUpdate("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                            Else
                                drUpdate("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                            End If
                            drUpdate("EmailProcessDate") = EmailProcessDateTime.Date
                            drUpdate("EmailProcessDateTime") = EmailProcessDateTime
                            drUpdate("EmailSendStartDate") = EmailProcessDateTime
                            drUpdate("EmailSendEndDate") = Now()

                            ' When EnableEmailSendWithEmptyData is True, the log always says the
                            ' email was sent. Otherwise it says so only if MasterData had rows.
                            ' For example, flag "N" with an empty MasterData writes "No email sent
                            ' due to empty data."
                            If EnableEmailSendWithEmptyData Then
                                drUpdate("EmailProcessLog") = "Email sent successfully."
                            Else
                                If IsSendWithData Then
                                    drUpdate("EmailProcessLog") = "Email sent successfully."
                                Else
                                    drUpdate("EmailProcessLog") = "No email sent due to empty data."
                                End If
                            End If


                            ' A success resets the retry counter to 0.
                            drUpdate("EmailRetrySendCount") = 0
                            ' The batch ID saved here is the header's FileBatchID as it stands
                            ' after the send.
                            drUpdate("AcEmailBatchID") = mySmartEInvoiceEmailScheduleManager.EmailHeader.FileBatchID

                            dmySqlAdaptertxt.Update(dtSchedule)
                        End If
                    End Using
                    DoAddLog("  Process completed.[9/9]")
                Catch ex As Exception
                    ' The row's steps stop at the first exception. Its message goes to the task
                    ' log and to SyncErrorLog before the FAILED state is saved.
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)

                    'update failed status
                    Dim dtSchedule As New DataTable
                    ' Uses the same reload and field writes as the success path, except that the
                    ' status is FAILED, the log carries the exception text and the retry count
                    ' rises.
                    Dim SqlCommandText_EmailSchedule As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using dmySqlAdaptertxt As New SqlDataAdapter(SqlCommandText_EmailSchedule, myConnection)
                        dmySqlAdaptertxt.SelectCommand.CommandType = CommandType.Text
                        dmySqlAdaptertxt.SelectCommand.CommandTimeout = 600
                        dmySqlAdaptertxt.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", mySmartEInvoiceEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        dmySqlAdaptertxt.SelectCommand.Parameters.AddWithValue("ItemNo", mySmartEInvoiceEmailScheduleManager.EmailHeader.ItemNo)
                        Dim mySqlCmdBuilder As New SqlCommandBuilder(dmySqlAdaptertxt)
                        dmySqlAdaptertxt.Fill(dtSchedule)

                        If dtSchedule.Rows.Count > 0 Then
                            Dim drUpdate As DataRow = dtSchedule.Rows(0)

                            If Not mySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment Is Nothing Then
                                If mySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment.Length > 100 Then
                                    drUpdate("FileNameAttachment") = mySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment.Substring(0, 100)
                                Else
                                    drUpdate("FileNameAttachment") = mySmartEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment
                                End If
                            End If

                            drUpdate("EmailSubject") = mySmartEInvoiceEmailScheduleManager.EmailHeader.EmailSubject
                            drUpdate("EmailMessageBodyMode") = mySmartEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyMode
                            drUpdate("EmailMessageBodyPlainText") = mySmartEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyPlainText
                            drUpdate("EmailMessageBodyHTML") = mySmartEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyHTML
                            drUpdate("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                            drUpdate("EmailProcessBy") = FProcessBy
                            If SyncTriggerMethod = 0 Then
                                drUpdate("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                            Else
                                drUpdate("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                            End If
                            drUpdate("EmailProcessDate") = EmailProcessDateTime.Date
                            drUpdate("EmailProcessDateTime") = EmailProcessDateTime
                            drUpdate("EmailSendStartDate") = EmailProcessDateTime
                            drUpdate("EmailSendEndDate") = Now()
                            drUpdate("EmailProcessLog") = String.Format("Process failed. {0}", ex.Message)
                            ' Adds one to the stored count, so 2 becomes 3. A null count throws
                            ' here, out of this handler and into the outer one, which ends the
                            ' loop.
                            drUpdate("EmailRetrySendCount") = Convert.ToInt32(drUpdate("EmailRetrySendCount")) + 1
                            drUpdate("AcEmailBatchID") = mySmartEInvoiceEmailScheduleManager.EmailHeader.FileBatchID

                            dmySqlAdaptertxt.Update(dtSchedule)
                        End If
                    End Using
                End Try
            Next
        Catch ex As Exception
            ' Reached when the pending query or the connection fails, or when an exception escapes
            ' a row's handlers. The remaining rows are skipped and SyncStatus becomes Failed.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            ' Closes this method's connection and resets the progress label, whether or not the
            ' loop finished.
            myConnection.Close()
            lblProgress.Text = "-"
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Builds every pending credit note into paramCustomFilePath first. It then groups the files
    ''' into zips with CreateZipBySize and sends one email per zip. A document whose build fails is
    ''' only logged, so it joins no zip and gets no status update here. After a zip's email goes
    ''' out, each document in it is marked SUCCESS. If a zip fails before its email is sent, its
    ''' documents are marked FAILED.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail_Consolidated(paramCustomFilePath As String) As Boolean
        Dim Result As Boolean

        Dim myDataTable As New DataTable
        Dim myConnection As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            myConnection.Open()

            Dim SqlCommandText As String = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
            Using myDataAdapter As New SqlDataAdapter(SqlCommandText, myConnection)
                myDataAdapter.SelectCommand.CommandType = CommandType.Text
                myDataAdapter.SelectCommand.CommandTimeout = 600
                myDataAdapter.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now())
                myDataAdapter.SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                myDataAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString)
                myDataAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", AcEInvoiceProjectMID)
                myDataAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
                myDataAdapter.Fill(myDataTable)
            End Using

            Dim RowCounter As Integer = 0
            Dim RowCount As Integer = myDataTable.Rows.Count
            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = RowCount

            ' Holds the headers of the documents whose report was built, in row order. This list
            ' is what gets zipped and later matched against the zip paths.
            Dim myList_SmartEInvoiceEmailScheduleHeader As New List(Of SmartEInvoiceEmailScheduleHeader)
            ' Both dictionaries use the same keys as the list, one entry per built header.
            Dim myDictionary_EnableEmailSendWithEmptyData As New Dictionary(Of SmartEInvoiceEmailScheduleHeader, Boolean)
            Dim myDictionary_IsSendWithData As New Dictionary(Of SmartEInvoiceEmailScheduleHeader, Boolean)
            ' These two flags sit outside the loop and are overwritten by every row. Each
            ' built document's values are kept, and each zip sets the flags again from its
            ' own documents before its email is sent and its log text saved.
            Dim EnableEmailSendWithEmptyData As Boolean = True
            Dim IsSendWithData As Boolean = False
            ' A single timestamp for the whole run. Every status row this method writes gets the
            ' same process and start time.
            Dim EmailProcessDateTime As Date = Now

            For Each dataRow As DataRow In myDataTable.Rows
                ' As in the per-email method, each row gets a new manager built on FmyConnection.
                Dim mySmartEInvoiceEmailScheduleManager As New SmartEInvoiceEmailScheduleManager(dataRow, FmyConnection)

                Dim AcCompanyID As String = dataRow("AcCompanyID").ToString
                Dim AcEInvoiceEmailScheduleMID As String = dataRow("AcEInvoiceEmailScheduleMID").ToString
                Dim ScheduleDateTime As Date = Convert.ToDateTime(dataRow("ScheduleDateTime"))
                Dim ReportTitle As String = dataRow("ReportTitle").ToString
                Dim DocumentNumber As String = dataRow("DocumentNumber").ToString
                Dim DocumentType As String = dataRow("DocumentType").ToString
                ' The stored attachment name for this document, passed to DoReport_Build together
                ' with the run folder.
                Dim AttachmentFileName As String = dataRow("FileNameAttachment").ToString
                EnableEmailSendWithEmptyData = IIf(dataRow("EnableEmailSendWithEmptyData").ToString = "Y", True, False)

                ' Reset for each row so that one document's data result does not carry into the
                ' next.
                IsSendWithData = False

                RowCounter += 1
                lblProgress.Text = String.Format("Preparing scheduled email attachment: {0} scheduled on {1} for report [{2}]...[{3}/{4}]", AcEInvoiceEmailScheduleMID, ScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"), ReportTitle, RowCounter.ToString, RowCount.ToString)
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                Application.DoEvents()

                ' Only six steps run here; sending and saving happen later, once per zip.
                Try
                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", DocumentNumber, DocumentType))

                    DoAddLog("  Preparing email data sources...[1/6]")
                    Dim SqlCommandText_EmailReportDataSource As String = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim DataTable_EmailReportDataSource As New DataTable
                    Using myDataAdapter_EmailReportDataSource As New SqlDataAdapter(SqlCommandText_EmailReportDataSource, myConnection)
                        myDataAdapter_EmailReportDataSource.SelectCommand.CommandType = CommandType.Text
                        myDataAdapter_EmailReportDataSource.SelectCommand.CommandTimeout = 600
                        myDataAdapter_EmailReportDataSource.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", mySmartEInvoiceEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        myDataAdapter_EmailReportDataSource.SelectCommand.Parameters.AddWithValue("ItemNo", mySmartEInvoiceEmailScheduleManager.EmailHeader.ItemNo)
                        myDataAdapter_EmailReportDataSource.SelectCommand.Parameters.AddWithValue("AcCompanyID", mySmartEInvoiceEmailScheduleManager.EmailHeader.AcCompanyID)
                        myDataAdapter_EmailReportDataSource.Fill(DataTable_EmailReportDataSource)
                    End Using
                    mySmartEInvoiceEmailScheduleManager.DoAddEmailReportDataSources(DataTable_EmailReportDataSource)

                    DoAddLog("  Preparing report dataset (Company Profile)...[2/6]")
                    Dim SqlCommandText_Company As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim DataTable_Company As New DataTable
                    Using myDataAdapter_Company As New SqlDataAdapter(SqlCommandText_Company, myConnection)
                        myDataAdapter_Company.SelectCommand.CommandType = CommandType.Text
                        myDataAdapter_Company.SelectCommand.CommandTimeout = 600
                        myDataAdapter_Company.SelectCommand.Parameters.AddWithValue("AcCompanyID", mySmartEInvoiceEmailScheduleManager.EmailHeader.AcCompanyID)
                        myDataAdapter_Company.Fill(DataTable_Company)
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[3/6]")
                    Dim SqlCommandText_User As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim DataTable_User As New DataTable
                    Using myDataAdapter_User As New SqlDataAdapter(SqlCommandText_User, myConnection)
                        myDataAdapter_User.SelectCommand.CommandType = CommandType.Text
                        myDataAdapter_User.SelectCommand.CommandTimeout = 600
                        myDataAdapter_User.SelectCommand.Parameters.AddWithValue("AcUserID", mySmartEInvoiceEmailScheduleManager.EmailHeader.AcUserID)
                        myDataAdapter_User.Fill(DataTable_User)
                    End Using

                    mySmartEInvoiceEmailScheduleManager.DoAddReportData_CompanyProfile(DataTable_Company, "Company Profile")
                    mySmartEInvoiceEmailScheduleManager.DoAddReportData_UserProfile(DataTable_User, "User Profile")

                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/6]")
                    mySmartEInvoiceEmailScheduleManager.DoAddReportData_ReportParams()

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/6]")
                    For Each myEmailReportDataSource As SmartEInvoiceEmailScheduleReportDataSource In mySmartEInvoiceEmailScheduleManager.EmailReportDataSource
                        If Not myEmailReportDataSource.DataSourceName.Equals("ReportParams") Then
                            Dim myDataTable_ReportData As New DataTable
                            Dim SQLCommandText_ReportData As String = myEmailReportDataSource.DataSourceQuery
                            Using myDataAdapter_ReportData As New SqlDataAdapter(SQLCommandText_ReportData, myConnection)
                                myDataAdapter_ReportData.SelectCommand.CommandType = CommandType.Text
                                myDataAdapter_ReportData.SelectCommand.CommandTimeout = 600
                                myDataAdapter_ReportData.Fill(myDataTable_ReportData)
                            End Using

                            If myEmailReportDataSource.DataSourceName.Equals("MasterData") Then
                                If myDataTable_ReportData.Rows.Count > 0 Then
                                    IsSendWithData = True
                                End If
                            End If

                            mySmartEInvoiceEmailScheduleManager.DoAddReportData(myDataTable_ReportData, myEmailReportDataSource.DataSourceName)
                        End If
                    Next

                    DoAddLog("  Preparing report...[6/6]")
                    ' Unlike the per-email method, the report is built into paramCustomFilePath
                    ' under the stored attachment name. That same folder is later handed to
                    ' CreateZipBySize.
                    mySmartEInvoiceEmailScheduleManager.DoReport_Build(paramCustomFilePath, AttachmentFileName)

                    ' A header is added only after its build succeeded, and the flags stored with
                    ' it are the ones computed for this row.
                    myList_SmartEInvoiceEmailScheduleHeader.Add(mySmartEInvoiceEmailScheduleManager.EmailHeader)
                    myDictionary_EnableEmailSendWithEmptyData(mySmartEInvoiceEmailScheduleManager.EmailHeader) = EnableEmailSendWithEmptyData
                    myDictionary_IsSendWithData(mySmartEInvoiceEmailScheduleManager.EmailHeader) = IsSendWithData
                Catch ex As Exception
                    ' A failed build is logged and skipped, and this method writes no status for
                    ' that document.
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)
                End Try
            Next

            ' Both values are passed to CreateZipBySize. The code continues only when
            ' MaxDocNoPerZipFile is above 0 after the call, and it then looks for zips whose names
            ' start with AttachmentZipFilePrefix.
            Dim MaxDocNoPerZipFile As Integer = 0
            Dim AttachmentZipFilePrefix As String = ""
            ' When no document was built, no zip is made and nothing is sent.
            If myList_SmartEInvoiceEmailScheduleHeader.Count > 0 Then
                CreateZipBySize(paramCustomFilePath, AttachmentZipFilePrefix, MaxDocNoPerZipFile, myList_SmartEInvoiceEmailScheduleHeader)

                If MaxDocNoPerZipFile > 0 Then
                    Dim AttachmentZipFileName As String = ""

                        Dim ZipFileCounter As Integer = 1
                        ' Zips are ordered by the number after the prefix, not by name. With
                        ' prefix P, files P1, P10 and P2 go out in the order 1, 2, 10. A suffix
                        ' that does not parse counts as 0 and comes first.
                        Dim files = Directory.GetFiles(paramCustomFilePath, AttachmentZipFilePrefix & "*.zip") _
                                            .OrderBy(Function(f)
                                                         Dim ZipFileNameWithoutExtension As String = Path.GetFileNameWithoutExtension(f)
                                                         Dim ZipFileNo As Integer = 0
                                                         Integer.TryParse(ZipFileNameWithoutExtension.Replace(AttachmentZipFilePrefix, ""), ZipFileNo)
                                                         Return ZipFileNo
                                                     End Function)

                        Dim TotalZipFile As Integer = files.Count
                        For Each f As String In files
                            ' Kept in a variable declared outside the Try so that the handler
                            ' below can still find the documents of the zip that failed.
                            AttachmentZipFileName = f
                            ' Set to True once this zip's email has gone out. The handler below
                            ' reads it to decide which documents to mark FAILED.
                            Dim IsZipEmailSent As Boolean = False
                            Try

                            ' A document belongs to a zip only when its AttachmentZipFileName
                            ' equals the listed path exactly, so both must use the same full-path
                            ' form.
                            Dim currentDocs = myList_SmartEInvoiceEmailScheduleHeader _
                                .Where(Function(x) x.AttachmentZipFileName = f) _
                                .ToList()

                            ' Joins the distinct document dates, each as yyyyMMdd, sorted and
                            ' separated by underscores. Three documents from two days give two
                            ' eight-digit dates with one underscore between them. The text goes to
                            ' the manager as strEInvoiceDateConcat.
                            Dim InvoiceNumbersText As String = String.Join("_", currentDocs.Select(Function(x) x.EInvoiceDate.ToString("yyyyMMdd")).Distinct.OrderBy(Function(x) x))
                            DoAddLog(String.Format("  Sending email [{0}/{1}...", ZipFileCounter, TotalZipFile))
                            ' Each zip gets a new manager in custom-script, consolidated-email
                            ' mode, and that manager sends the zip. The per-document managers from
                            ' the build loop are not reused.
                            Dim mySmartEInvoiceEmailScheduleManager As New SmartEInvoiceEmailScheduleManager(myList_SmartEInvoiceEmailScheduleHeader.Item(0), myConnection) With {
                                .IsCustomScript = True,
                                .IsCustomScriptEnableConsoEmail = True,
                                .strEInvoiceDateConcat = InvoiceNumbersText
                            }
                            ' A zip allows empty data if any of its documents does, and counts as
                            ' having data if any document's MasterData had rows. For example,
                            ' documents with flags N and N and data False and True send as having
                            ' data.
                            EnableEmailSendWithEmptyData = currentDocs.Any(Function(x) myDictionary_EnableEmailSendWithEmptyData(x))
                            IsSendWithData = currentDocs.Any(Function(x) myDictionary_IsSendWithData(x))
                            ' True and f mark a consolidated send, with the zip at path f as the
                            ' attachment.
                            mySmartEInvoiceEmailScheduleManager.DoReport_SendEmail(EnableEmailSendWithEmptyData, IsSendWithData, True, f)
                            IsZipEmailSent = True
                            ZipFileCounter += 1

                            DoAddLog("  Saving record state...")
                            ' Every document in the zip gets the same SUCCESS status and log text.
                            ' Its attachment name, subject and body come from its own header.
                            For Each MyRowsItem As SmartEInvoiceEmailScheduleHeader In currentDocs
                                Dim dtSchedule As New DataTable
                                Dim SqlCommandText_EmailSchedule As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"

                                Using dmySqlAdaptertxt As New SqlDataAdapter(SqlCommandText_EmailSchedule, myConnection)
                                    dmySqlAdaptertxt.SelectCommand.CommandType = CommandType.Text
                                    dmySqlAdaptertxt.SelectCommand.CommandTimeout = 600
                                    ' Each document is looked up by its own header ID and ItemNo,
                                    ' not by the zip.
                                    dmySqlAdaptertxt.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", MyRowsItem.AcEInvoiceEmailScheduleMID)
                                    dmySqlAdaptertxt.SelectCommand.Parameters.AddWithValue("ItemNo", MyRowsItem.ItemNo)
                                    Dim mySqlCmdBuilder As New SqlCommandBuilder(dmySqlAdaptertxt)
                                    dmySqlAdaptertxt.Fill(dtSchedule)

                                    If dtSchedule.Rows.Count > 0 Then
                                        Dim drUpdate As DataRow = dtSchedule.Rows(0)

                                        If Not MyRowsItem.FileNameAttachment Is Nothing Then
                                            If MyRowsItem.FileNameAttachment.Length > 100 Then
                                                drUpdate("FileNameAttachment") = MyRowsItem.FileNameAttachment.Substring(0, 100)
                                            Else
                                                drUpdate("FileNameAttachment") = MyRowsItem.FileNameAttachment
                                            End If
                                        End If
                                        drUpdate("EmailSubject") = MyRowsItem.EmailSubject
                                        drUpdate("EmailMessageBodyMode") = MyRowsItem.EmailMessageBodyMode
                                        drUpdate("EmailMessageBodyPlainText") = MyRowsItem.EmailMessageBodyPlainText
                                        drUpdate("EmailMessageBodyHTML") = MyRowsItem.EmailMessageBodyHTML
                                        drUpdate("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                                        drUpdate("EmailProcessBy") = FProcessBy
                                        If SyncTriggerMethod = 0 Then
                                            drUpdate("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                        Else
                                            drUpdate("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                        End If
                                        drUpdate("EmailProcessDate") = EmailProcessDateTime.Date
                                        drUpdate("EmailProcessDateTime") = EmailProcessDateTime
                                        drUpdate("EmailSendStartDate") = EmailProcessDateTime
                                        drUpdate("EmailSendEndDate") = Now()

                                        ' Uses the flags taken from this zip's documents,
                                        ' which decided the send.
                                        If EnableEmailSendWithEmptyData Then
                                            drUpdate("EmailProcessLog") = "Email sent successfully."
                                        Else
                                            If IsSendWithData Then
                                                drUpdate("EmailProcessLog") = "Email sent successfully."
                                            Else
                                                drUpdate("EmailProcessLog") = "No email sent due to empty data."
                                            End If
                                        End If

                                        drUpdate("EmailRetrySendCount") = 0
                                        drUpdate("AcEmailBatchID") = MyRowsItem.FileBatchID

                                        dmySqlAdaptertxt.Update(dtSchedule)
                                    End If
                                End Using
                            Next
                    Catch ex As Exception
                        ' A failure for one zip is logged, and the loop goes on with the next zip.
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine(ex.Message)

                        'update failed status
                        Dim failedDocs = myList_SmartEInvoiceEmailScheduleHeader _
                            .Where(Function(x) Not IsZipEmailSent AndAlso x.AttachmentZipFileName = AttachmentZipFileName) _
                            .ToList()

                        ' failedDocs is empty when the email had already gone out before the
                        ' error, so documents that were sent are never marked FAILED. Otherwise
                        ' every document of this zip is marked FAILED, and its retry count rises
                        ' by one.
                        For Each MyRowsItem As SmartEInvoiceEmailScheduleHeader In failedDocs
                            Dim dtSchedule As New DataTable
                            Dim SqlCommandText_EmailSchedule As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"

                            Using dmySqlAdaptertxt As New SqlDataAdapter(SqlCommandText_EmailSchedule, myConnection)
                                dmySqlAdaptertxt.SelectCommand.CommandType = CommandType.Text
                                dmySqlAdaptertxt.SelectCommand.CommandTimeout = 600
                                dmySqlAdaptertxt.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", MyRowsItem.AcEInvoiceEmailScheduleMID)
                                dmySqlAdaptertxt.SelectCommand.Parameters.AddWithValue("ItemNo", MyRowsItem.ItemNo)
                                Dim mySqlCmdBuilder As New SqlCommandBuilder(dmySqlAdaptertxt)
                                dmySqlAdaptertxt.Fill(dtSchedule)

                                If dtSchedule.Rows.Count > 0 Then
                                    Dim drUpdate As DataRow = dtSchedule.Rows(0)

                                    If Not MyRowsItem.FileNameAttachment Is Nothing Then
                                        If MyRowsItem.FileNameAttachment.Length > 100 Then
                                            drUpdate("FileNameAttachment") = MyRowsItem.FileNameAttachment.Substring(0, 100)
                                        Else
                                            drUpdate("FileNameAttachment") = MyRowsItem.FileNameAttachment
                                        End If
                                    End If
                                    drUpdate("EmailSubject") = MyRowsItem.EmailSubject
                                    drUpdate("EmailMessageBodyMode") = MyRowsItem.EmailMessageBodyMode
                                    drUpdate("EmailMessageBodyPlainText") = MyRowsItem.EmailMessageBodyPlainText
                                    drUpdate("EmailMessageBodyHTML") = MyRowsItem.EmailMessageBodyHTML
                                    drUpdate("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                                    drUpdate("EmailProcessBy") = FProcessBy
                                    If SyncTriggerMethod = 0 Then
                                        drUpdate("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                    Else
                                        drUpdate("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                    End If
                                    drUpdate("EmailProcessDate") = EmailProcessDateTime.Date
                                    drUpdate("EmailProcessDateTime") = EmailProcessDateTime
                                    drUpdate("EmailSendStartDate") = EmailProcessDateTime
                                    drUpdate("EmailSendEndDate") = Now()
                                    drUpdate("EmailProcessLog") = String.Format("Process failed. {0}", ex.Message)
                                    drUpdate("EmailRetrySendCount") = Convert.ToInt32(drUpdate("EmailRetrySendCount")) + 1
                                    drUpdate("AcEmailBatchID") = MyRowsItem.FileBatchID

                                    dmySqlAdaptertxt.Update(dtSchedule)
                                End If
                            End Using
                        Next
                    End Try
                        Next
                        ' Logged once after all zips, whatever their outcome.
                        DoAddLog("  Process completed.")
                End If
            End If
        Catch ex As Exception
            ' Reached when the pending query, the zip step or the file listing fails. SyncStatus
            ' becomes Failed and no further zips are sent.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            ' Closes this method's connection and resets the progress label on every path.
            myConnection.Close()
            lblProgress.Text = "-"
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Queues one schedule for each credit note document of each active email task, then sends.
    ''' Each document's header, detail and report query rows are built in memory and saved in one
    ''' transaction before the next document is read. The first failure anywhere in queuing stops
    ''' all further queuing, sets SyncStatus to Failed and writes a task log entry. Documents saved
    ''' before that point stay queued, and the send step runs in either case.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()

        ' FmyConnection is replaced and opened here, and it is closed once queuing ends. A failure
        ' to open it is only logged.
        FmyConnection = New SqlConnection(myDBConnection.DBConnectionString)
        Try
            FmyConnection.Open()
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
        End Try

        ' A start timestamp with milliseconds, passed first to AddToTaskLog.
        Dim SyncStartDateTimeString As String = Now().ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim ReportCount As Integer = 1
        Dim Success As Boolean = False
        Dim ErrorText As String = String.Empty
        Dim ProcessStartDateTime As DateTime = Now
        Dim ProcessEndDateTime As DateTime = Now
        Dim TimeDiff As System.TimeSpan
        Dim ProcessAllStartTime As String = String.Empty
        Dim ProcessAllEndTime As String = String.Empty

        Dim ServerTotalRow As Integer = 0
        Dim RowCounter As Integer = 0
        Dim IsCustomScript As Boolean = False
        Dim IsConsolidateEmail As Boolean = False
        Dim IsCustomerEmail As Boolean = False
        Dim IsCustomerEmailAddress As String = String.Empty
        Dim CustomFileName As String = String.Empty
        ' Stays Nothing when there is no CustomScript. It is set only when CustomScript is
        ' present, which is also the only case in which IsConsolidateEmail can become True, so the
        ' consolidated send always receives a folder.
        Dim CustomFilePath As String = Nothing

        pbarMaster.Properties.Maximum = 0
        pbarMaster.Position = 0

        Dim mySmartEInvoiceRestApiClientManager As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            ' CustomScript is read through GetXmlValue. Boolean.TryParse leaves a flag False when
            ' its value is missing or is not True or False in some letter case.
            If String.IsNullOrEmpty(CustomScript) = False Then
                Boolean.TryParse(GetXmlValue(CustomScript, "ConsolidateEmail"), IsConsolidateEmail)
                Boolean.TryParse(GetXmlValue(CustomScript, "IsCustomize_MailTo"), IsCustomerEmail)
                IsCustomerEmailAddress = GetXmlValue(CustomScript, "Customize_MailTo")
                CustomFileName = GetXmlValue(CustomScript, "CustomFileName")
                Dim CustomExportFilePath As String = $"{Application.StartupPath}\Email\Schedule\EInvoice\{FReportObjectID}"

                ' Each run gets its own folder, named by the current time to the second, under
                ' Email\Schedule\EInvoice\ims71360AcCusCreditNoteM in the startup path. Two runs
                ' in the same second share a folder.
                CustomFilePath = String.Format("{0}\{1}", CustomExportFilePath, Now.ToString("yyyyMMddHHmmss"))

                IsCustomScript = True
            End If

            ' Tasks are selected by task key, document type and company, together with the last
            ' sync date from GetLastSyncDateByType.
            Dim mySymeTra_SmartEInvoiceEmail As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTask @AcEInvoiceTaskMID#s, @DocumentType#s, @AcCompanyID#s, @LastSyncDate#t")
            mySymeTra_SmartEInvoiceEmail.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
            mySymeTra_SmartEInvoiceEmail.SetParameter("DocumentType", FDocumentType, True)
            mySymeTra_SmartEInvoiceEmail.SetParameter("AcCompanyID", AcCompanyID, True)
            mySymeTra_SmartEInvoiceEmail.SetParameter("LastSyncDate", GetLastSyncDateByType())
            Dim myDataTable_SmartEInvoiceEmail As DataTable = mySymeTra_SmartEInvoiceEmail.ExecuteDataTable(FmyConnection)
            ServerTotalRow = myDataTable_SmartEInvoiceEmail.Rows.Count

            ' For each task, the sender settings, message IDs, CC and BCC, report object and
            ' format, report title, user and email texts come from the task row. The TO address is
            ' chosen per document below.
            For Each mydr_SmartEInvoiceEmail As DataRow In myDataTable_SmartEInvoiceEmail.Rows
                RowCounter += 1

                Dim AcEInvoiceEmailMID As String = mydr_SmartEInvoiceEmail("AcEInvoiceEmailMID").ToString
                Dim myAcEInvoiceTaskMID As String = mydr_SmartEInvoiceEmail("AcEInvoiceTaskMID").ToString
                ' The project comes from the instance, not from the task row.
                Dim myAcEInvoiceProjectMID As String = AcEInvoiceProjectMID
                Dim AcCompanyEmailSettingID As String = mydr_SmartEInvoiceEmail("AcCompanyEmailSettingID").ToString
                Dim AcCompanyEmailMessageID As String = mydr_SmartEInvoiceEmail("AcCompanyEmailMessageID").ToString
                Dim Email_TO As String = String.Empty
                Dim Email_CC As String = mydr_SmartEInvoiceEmail("Email_CC").ToString
                Dim Email_BCC As String = mydr_SmartEInvoiceEmail("Email_BCC").ToString
                Dim AcObjectID As String = mydr_SmartEInvoiceEmail("AcObjectID").ToString
                Dim AcReportFormatID As String = mydr_SmartEInvoiceEmail("AcReportFormatID").ToString
                Dim ReportTitle As String = mydr_SmartEInvoiceEmail("ReportTitle").ToString
                ' Both schedule dates are today's date at midnight. The detail row's ScheduleDate
                ' and ScheduleDateTime copy ScheduleDateFrom.
                Dim ScheduleDateFrom As Date = Today
                Dim ScheduleDateTo As Date = Today
                Dim AcUserID As String = mydr_SmartEInvoiceEmail("AcUserID").ToString
                Dim ProcessBy As String = FProcessBy
                Dim ProcessOn As DateTime = Now
                Dim EmailSubject As String = mydr_SmartEInvoiceEmail("EmailSubject").ToString
                Dim EmailMessageBodyMode As String = mydr_SmartEInvoiceEmail("EmailMessageBodyMode").ToString
                Dim EmailMessageBodyPlainText As String = mydr_SmartEInvoiceEmail("EmailMessageBodyPlainText").ToString
                Dim EmailMessageBodyHTML As String = mydr_SmartEInvoiceEmail("EmailMessageBodyHTML").ToString

                lblProgress.Text = String.Format("Process activate tasks:  {0}...[{1}/{2}]", myAcEInvoiceTaskMID, RowCounter.ToString, ServerTotalRow.ToString)
                DoAddLog(lblProgress.Text)

                ' Documents are selected per task with the same filters plus the task's
                ' AcEInvoiceEmailMID. IsCustomEmailTask is "Y" whenever a CustomScript was given.
                Dim mySymeTra_SmartEInvoiceEmailDocument As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTaskDocument @AcEInvoiceTaskMID#s, @DocumentType#s, @AcEInvoiceEmailMID#s, @AcCompanyID#s, @LastSyncDate#t, @IsCustomEmailTask#s")
                mySymeTra_SmartEInvoiceEmailDocument.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
                mySymeTra_SmartEInvoiceEmailDocument.SetParameter("DocumentType", FDocumentType, True)
                mySymeTra_SmartEInvoiceEmailDocument.SetParameter("AcEInvoiceEmailMID", AcEInvoiceEmailMID, True)
                mySymeTra_SmartEInvoiceEmailDocument.SetParameter("AcCompanyID", AcCompanyID, True)
                mySymeTra_SmartEInvoiceEmailDocument.SetParameter("LastSyncDate", GetLastSyncDateByType())
                mySymeTra_SmartEInvoiceEmailDocument.SetParameter("IsCustomEmailTask", IIf(IsCustomScript, "Y", "N"))
                Dim myDataTable_SmartEInvoiceEmailDocument As DataTable = mySymeTra_SmartEInvoiceEmailDocument.ExecuteDataTable(FmyConnection)

                Dim myRowCounter As Integer = 0
                Dim myRowCount As Integer = myDataTable_SmartEInvoiceEmailDocument.Rows.Count
                ' The bar is reset for each task and follows that task's documents.
                pbarMaster.Properties.Maximum = myRowCount
                pbarMaster.Position = 0
                Application.DoEvents()

                For Each mydr_SmartEInvoiceEmailDocument As DataRow In myDataTable_SmartEInvoiceEmailDocument.Rows
                    myRowCounter += 1

                    Dim DocumentSource As String = mydr_SmartEInvoiceEmailDocument("DocumentSource").ToString
                    Dim DocumentType As String = mydr_SmartEInvoiceEmailDocument("DocumentType").ToString
                    Dim DocumentNumber As String = mydr_SmartEInvoiceEmailDocument("DocumentNumber").ToString
                    Dim AcLocationID As String = mydr_SmartEInvoiceEmailDocument("AcLocationID").ToString
                    ' DocumentDate must convert to a date; a null value throws and ends queuing.
                    Dim DocumentDate As Date = Convert.ToDateTime(mydr_SmartEInvoiceEmailDocument("DocumentDate"))
                    Dim DocumentCardID As String = mydr_SmartEInvoiceEmailDocument("DocumentCardID").ToString
                    Dim ReferenceNumber As String = mydr_SmartEInvoiceEmailDocument("ReferenceNumber").ToString
                    Dim myAcEInvoiceEmailScheduleM As New EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM

                    ' When IsCustomize_MailTo is set, every document goes to the single
                    ' Customize_MailTo value from CustomScript. Otherwise each document goes to
                    ' its own buyer addresses.
                    If IsCustomerEmail Then
                        Email_TO = IsCustomerEmailAddress
                    Else
                        ' Buyer addresses may be separated by commas or semicolons. Each part is
                        ' trimmed, blanks are dropped and the rest are joined with commas. For
                        ' example, "A; ;B," becomes "A,B", and an empty value gives an empty TO.
                        Dim EmailToArray As String() = mydr_SmartEInvoiceEmailDocument("EInvoiceRegEmail_Buyer").ToString.Split({","c, ";"c}).Select(Function(s) s.Trim).Where(Function(s) s.Length > 0).ToArray
                        Email_TO = String.Join(",", EmailToArray)
                    End If


                    lblProgress.Text = String.Format("  Generate scheduled email for Document: {0}...[{1}/{2}]", DocumentNumber, myRowCounter.ToString, myRowCount.ToString)
                    DoAddLog(lblProgress.Text)
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    ' Header fields come from the task row and the document row. IsActive is "Y",
                    ' Stamp is 0, and ProcessBy with the current time fills the create and edit
                    ' fields.
                    With myAcEInvoiceEmailScheduleM
                        ' Each document gets a new header ID and the AcEInvoiceEmailMID read
                        ' from the task row.
                        .AcEInvoiceEmailScheduleMID = Guid.NewGuid.ToString()
                        .AcEInvoiceEmailMID = AcEInvoiceEmailMID
                        .AcEInvoiceTaskMID = myAcEInvoiceTaskMID
                        .AcEInvoiceProjectMID = myAcEInvoiceProjectMID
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
                        .CreateDate = ProcessOn
                        .EditBy = ProcessBy
                        .EditDate = ProcessOn
                        .Stamp = 0
                    End With

                    Dim myDocumentDetail_AcEInvoiceEmailScheduleD As New List(Of EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD)
                    Dim myAcEInvoiceEmailScheduleD As New EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD

                    ' The default export folder, used for single sends. A consolidated run
                    ' replaces it with the run folder so that every PDF for the zips sits in one
                    ' place.
                    Dim ReportExportPath As String = String.Format("{0}\Email\Schedule\EInvoice\{1}", Application.StartupPath, FReportObjectID)
                    Dim DefaultExtension As String = ".pdf"
                    Dim AutoFileName As String = String.Empty
                    ' Without CustomFileName, the name is taken from ReportTitle. In a
                    ' consolidated run the document number is appended, so each document
                    ' keeps its own path in the run folder. With CustomFileName, the document
                    ' type and number are merged in, which gives each document its own name.
                    If String.IsNullOrEmpty(CustomFileName) Then
                        AutoFileName = SmartLib.DoFileNameAutoCorrection(If(IsConsolidateEmail, String.Format("{0}_{1}", ReportTitle, DocumentNumber), ReportTitle))
                    Else
                        AutoFileName = SmartLib.DoFileNameAutoCorrection(DoFileNameByMergeToken(DocumentType, DocumentNumber, CustomFileName))
                    End If

                    If IsConsolidateEmail Then
                        ReportExportPath = CustomFilePath
                    End If

                    Dim FullPath As String = String.Format("{0}\{1}{2}", ReportExportPath, AutoFileName, DefaultExtension)
                    ' The folder is created, if it does not exist, before any report is built into
                    ' it.
                    If Directory.Exists(ReportExportPath) = False Then
                        Directory.CreateDirectory(ReportExportPath)
                    End If

                    With myAcEInvoiceEmailScheduleD
                        .AcEInvoiceEmailScheduleDID = Guid.NewGuid.ToString()
                        .AcEInvoiceEmailScheduleMID = myAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                        ' Each header gets exactly one detail row, with ItemNo 1. The report query
                        ' rows and the later status updates rely on this ItemNo.
                        .ItemNo = 1
                        .ItemDisplaySeq = 1
                        .AcCompanyID = myAcEInvoiceEmailScheduleM.AcCompanyID
                        .ScheduleDate = myAcEInvoiceEmailScheduleM.ScheduleDateFrom
                        .ScheduleDateTime = myAcEInvoiceEmailScheduleM.ScheduleDateFrom
                        ' All three report dates are the document date, so the data source
                        ' procedures receive a single-day range.
                        .Report_AsAtDate = DocumentDate
                        .Report_DateFrom = DocumentDate
                        .Report_DateTo = DocumentDate
                        .FileAttachment = Nothing
                        ' The stored file name is the corrected name plus .pdf. The consolidated
                        ' send passes it to DoReport_Build.
                        .FileNameAttachment = String.Format("{0}{1}", AutoFileName, DefaultExtension)
                        .FileIsPasswordProtected = "N"
                        .FilePassword = String.Empty
                        .EmailSubject = EmailSubject
                        .EmailMessageBodyMode = EmailMessageBodyMode
                        .EmailMessageBodyPlainText = EmailMessageBodyPlainText
                        .EmailMessageBodyHTML = EmailMessageBodyHTML
                        ' The row starts as SCHEDULED with empty process fields and batch ID, and
                        ' the send step overwrites these.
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
                        .CreateBy = myAcEInvoiceEmailScheduleM.CreateBy
                        .CreateDate = myAcEInvoiceEmailScheduleM.CreateDate
                        .EditBy = myAcEInvoiceEmailScheduleM.EditBy
                        .EditDate = myAcEInvoiceEmailScheduleM.EditDate
                        .Stamp = myAcEInvoiceEmailScheduleM.Stamp
                        ' Every queued row disallows sending with empty data. When MasterData is
                        ' empty, the send step therefore logs "No email sent due to empty data."
                        .EnableEmailSendWithEmptyData = "N"
                    End With
                    myDocumentDetail_AcEInvoiceEmailScheduleD.Add(myAcEInvoiceEmailScheduleD)

                    Dim myDocumentDetail_AcEInvoiceEmailScheduleDReportQuery As New List(Of EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)
                    ' Fills the report query list for this detail row. An exception from it ends
                    ' queuing through the outer handler.
                    DoGenerate_AcEInvoiceEmailScheduleDReportQuery(myDocumentDetail_AcEInvoiceEmailScheduleDReportQuery, myAcEInvoiceEmailScheduleD, myAcEInvoiceEmailScheduleM)

                    Dim ErrorMessage As String = String.Empty
                    ' A save failure is rethrown as an exception, which ends queuing. Documents
                    ' saved before it stay in the database.
                    If DoSaveToDatabase(myAcEInvoiceEmailScheduleM, myDocumentDetail_AcEInvoiceEmailScheduleD, myDocumentDetail_AcEInvoiceEmailScheduleDReportQuery, ErrorMessage) = False Then
                        Throw New Exception("Failed to save to database. " & ErrorMessage)
                    End If
                    lblProgress.Text = String.Format("    Generated scheduled email for Document saved to database.")
                    DoAddLog(lblProgress.Text)

                Next
            Next

            ' Clears the bar once every task has been queued.
            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0

            lblProgress.Text = "Process completed."
            Application.DoEvents()
            ' Success is set only when every task and document was queued. A failure of the
            ' send step that follows outside its per-email handlers sets it to Failed.
            SyncStatus = SyncStatusEnum.Success
        Catch ex As Exception
            ' Only this handler writes a task log entry, with the milliseconds elapsed since the
            ' run began.
            Success = False
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            ErrorText = ex.Message
            SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()

            ProcessEndDateTime = Now()
            TimeDiff = ProcessEndDateTime - ProcessStartDateTime

            AddToTaskLog(SyncStartDateTimeString, ReportCount, Success, ErrorText, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, ProcessStartDateTime, ProcessEndDateTime, Convert.ToInt64(TimeDiff.TotalMilliseconds))
        End Try

        Try
            ' Close errors are ignored so that the send step below still runs.
            FmyConnection.Close()
        Catch ex As Exception

        End Try

        ' The send runs after queuing whether queuing succeeded or failed. The consolidated path
        ' needs CustomFilePath, which is always set when IsConsolidateEmail is True.
        If IsConsolidateEmail Then
            DoSendScheduledEInvoiceEmail_Consolidated(CustomFilePath)
        Else
            DoSendScheduledEInvoiceEmail()
        End If
    End Sub

End Class

' Generates and sends scheduled customer-invoice e-invoice emails in two passes. DoSyncData reads
' the active tasks and their documents. For each document it writes a schedule header, one
' schedule detail and a set of report-query rows to the AcEInvoiceEmailSchedule tables, building
' the queries with DoGenerate_AcEInvoiceEmailScheduleDReportQuery and inserting all of them with
' DoSaveToDatabase in one transaction. The send pass runs after generation whether or not
' generation succeeded: DoSendScheduledEInvoiceEmail builds and mails one report per pending row,
' while DoSendScheduledEInvoiceEmail_Consolidated builds every report into one folder, zips the
' files and mails each zip. Both send methods write SUCCESS or FAILED back to the matching
' AcEInvoiceEmailScheduleD row, and every step reports through lblProgress, pbarMaster, DoAddLog
' and SyncErrorLog.
Imports System.Data.SqlClient
Imports System.IO
Imports ValbeRo.EldeNix.DynaMod.Models

''' <summary>
''' Task class for the EINVOICE_EMAIL_CUSTOMER_INVOICE enum member. The company, project, database
''' connection, custom script and trigger method it works with all come from base-class members
''' (AcCompanyID, AcEInvoiceProjectMID, myDBConnection, CustomScript, SyncTriggerMethod), and its
''' work starts in the DoSyncData override.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_INVOICE
    Inherits SmartEInvoiceTaskBase

    ''' <summary>
    ''' Class-level connection. DoSyncData replaces and opens it at the start of each run and uses
    ''' it for the task and document queries. The send passes hand it to each
    ''' SmartEInvoiceEmailScheduleManager built from a pending row, while their own queries go
    ''' through a separate local connection.
    ''' </summary>
    Dim FmyConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' Name of the parameters table inside the serialized report DataSet, also stored as the
    ''' DataSourceName of the first report-query row. The send passes skip a data source by the
    ''' literal text ReportParams, so this value and that literal must stay equal.
    ''' </summary>
    Private FTableReportParams As String = "ReportParams"
    ''' <summary>
    ''' Name of the table that collects the registered data sources before they are serialized and
    ''' turned into report-query rows.
    ''' </summary>
    Private FTableReportDataSource As String = "ReportDataSource"

    ''' <summary>
    ''' Report object key. It selects stored-procedure overrides and custom data sources in
    ''' DoGenerate_AcEInvoiceEmailScheduleDReportQuery, and it names the folder under
    ''' Email\Schedule\EInvoice where PDF files are written.
    ''' </summary>
    Private FReportObjectID As String = "ims71350AcCusInvoiceM"
    ''' <summary>
    ''' Written as CreateBy and EditBy on every generated schedule row, and as EmailProcessBy
    ''' whenever a send result is saved.
    ''' </summary>
    Private FProcessBy As String = "PROCESS MANAGER"
    ''' <summary>
    ''' Sent as the DocumentType argument to the task, document and pending-email stored procedures,
    ''' so they return rows for this document type.
    ''' </summary>
    Private FDocumentType As String = "Customer Invoice"

    ''' <summary>
    ''' Only forwards to the base implementation with the same trigger method; this task adds its
    ''' own work in the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Sets the task ID that DoSyncData and the send passes pass, as text, to the stored procedures
    ''' to pick this task's rows.
    ''' </summary>
    Sub New()
        Me.AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_INVOICE


    End Sub

#Region "Helper Method"

    ''' <summary>
    ''' Inserts one schedule header, its detail rows and its report-query rows. It returns True on
    ''' success, or False with the exception message in paramError. Each table is filled from a
    ''' query that matches no rows, so the DataTables get the real column schema with zero rows, and
    ''' SqlCommandBuilder can derive INSERT commands from it. Every row added afterwards is new, so
    ''' Update inserts it. Empty detail or report-query lists insert only the header.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcEInvoiceEmailScheduleM As SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM,
                                      ByRef paramMyAcEInvoiceEmailScheduleD As List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD),
                                      ByRef paramMyAcEInvoiceEmailScheduleDReportQuery As List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery),
                                      ByRef paramError As String) As Boolean
        Dim result As Boolean = False

        Try
            Dim SQL As String = String.Empty

            ' 1 = 2 is never true, so each Fill returns column definitions and no data.
            SQL = "SELECT * FROM AcEInvoiceEmailScheduleM WHERE 1 = 2"
            Dim SQLDetail As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE 1 = 2"
            Dim SQLDetailSub As String = "SELECT * FROM AcEInvoiceEmailScheduleDReportQuery WHERE 1 = 2"

            ' A connection opened only for this call keeps the insert transaction apart from
            ' FmyConnection, which DoSyncData is still using for its document loop while this
            ' runs.
            Using FSqlConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                Dim daHeader As New SqlClient.SqlDataAdapter(SQL, FSqlConnection)
                Dim cmdBuilderHeader = New SqlClient.SqlCommandBuilder(daHeader)
                Dim daDetail As New SqlClient.SqlDataAdapter(SQLDetail, FSqlConnection)
                Dim cmdBuilderDetail = New SqlClient.SqlCommandBuilder(daDetail)
                Dim daDetailSub As New SqlClient.SqlDataAdapter(SQLDetailSub, FSqlConnection)
                Dim cmdBuilderDetailSub = New SqlClient.SqlCommandBuilder(daDetailSub)

                Dim DT As New DataTable("AcEInvoiceEmailScheduleM")
                ' Fill opens and closes the still-closed connection by itself, so all three schema
                ' loads finish before the explicit Open further down.
                daHeader.Fill(DT)

                Dim DTDetail As New DataTable("AcEInvoiceEmailScheduleD")
                daDetail.Fill(DTDetail)

                Dim DTDetailSub As New DataTable("AcEInvoiceEmailScheduleDReportQuery")
                daDetailSub.Fill(DTDetailSub)

                ' The header row copies each model field by column name. A column missing from
                ' AcEInvoiceEmailScheduleM makes the DataRow indexer throw, which the Catch turns
                ' into a False result with the message.
                Dim DR As DataRow = DT.NewRow
                DR("AcEInvoiceEmailScheduleMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                DR("AcEInvoiceEmailMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailMID
                DR("AcEInvoiceTaskMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceTaskMID
                DR("AcEInvoiceProjectMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceProjectMID
                DR("AcLocationID") = paramMyAcEInvoiceEmailScheduleM.AcLocationID
                DR("DocumentSource") = paramMyAcEInvoiceEmailScheduleM.DocumentSource
                DR("DocumentType") = paramMyAcEInvoiceEmailScheduleM.DocumentType
                DR("DocumentDate") = paramMyAcEInvoiceEmailScheduleM.DocumentDate
                DR("DocumentCardID") = paramMyAcEInvoiceEmailScheduleM.DocumentCardID
                DR("DocumentNumber") = paramMyAcEInvoiceEmailScheduleM.DocumentNumber
                DR("ReferenceNumber") = paramMyAcEInvoiceEmailScheduleM.ReferenceNumber
                DR("IsActive") = paramMyAcEInvoiceEmailScheduleM.IsActive
                DR("AcCompanyID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyID
                DR("AcCompanyEmailSettingID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailSettingID
                DR("AcCompanyEmailMessageID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailMessageID
                DR("Email_TO") = paramMyAcEInvoiceEmailScheduleM.Email_TO
                DR("Email_CC") = paramMyAcEInvoiceEmailScheduleM.Email_CC
                DR("Email_BCC") = paramMyAcEInvoiceEmailScheduleM.Email_BCC
                DR("AcObjectID") = paramMyAcEInvoiceEmailScheduleM.AcObjectID
                DR("AcReportFormatID") = paramMyAcEInvoiceEmailScheduleM.AcReportFormatID
                DR("ScheduleDateFrom") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateFrom
                DR("ScheduleDateTo") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateTo
                DR("AcUserID") = paramMyAcEInvoiceEmailScheduleM.AcUserID
                DR("CreateBy") = paramMyAcEInvoiceEmailScheduleM.CreateBy
                DR("CreateDate") = paramMyAcEInvoiceEmailScheduleM.CreateDate
                DR("EditBy") = paramMyAcEInvoiceEmailScheduleM.EditBy
                DR("EditDate") = paramMyAcEInvoiceEmailScheduleM.EditDate
                DR("Stamp") = paramMyAcEInvoiceEmailScheduleM.Stamp
                DT.Rows.Add(DR)


                ' One DataRow per detail model. DoSyncData always passes a list holding a single
                ' detail with ItemNo 1.
                For Each itemD In paramMyAcEInvoiceEmailScheduleD
                    Dim DRDetail As DataRow = DTDetail.NewRow
                    DRDetail("AcEInvoiceEmailScheduleDID") = itemD.AcEInvoiceEmailScheduleDID
                    DRDetail("AcEInvoiceEmailScheduleMID") = itemD.AcEInvoiceEmailScheduleMID
                    DRDetail("ItemNo") = itemD.ItemNo
                    DRDetail("ItemDisplaySeq") = itemD.ItemDisplaySeq
                    DRDetail("AcCompanyID") = itemD.AcCompanyID
                    DRDetail("ScheduleDate") = itemD.ScheduleDate
                    DRDetail("ScheduleDateTime") = itemD.ScheduleDateTime
                    DRDetail("Report_AsAtDate") = itemD.Report_AsAtDate
                    DRDetail("Report_DateFrom") = itemD.Report_DateFrom
                    DRDetail("Report_DateTo") = itemD.Report_DateTo
                    ' The attachment bytes, the four process timestamps and the message file are
                    ' written as DBNull here whatever the model holds. A new detail therefore
                    ' starts with no stored file and no send times, and the send passes fill the
                    ' timestamps when they save a result.
                    DRDetail("FileAttachment") = DBNull.Value
                    DRDetail("FileNameAttachment") = itemD.FileNameAttachment
                    DRDetail("FileIsPasswordProtected") = itemD.FileIsPasswordProtected
                    DRDetail("FilePassword") = itemD.FilePassword
                    DRDetail("EmailSubject") = itemD.EmailSubject
                    DRDetail("EmailMessageBodyMode") = itemD.EmailMessageBodyMode
                    DRDetail("EmailMessageBodyPlainText") = itemD.EmailMessageBodyPlainText
                    DRDetail("EmailMessageBodyHTML") = itemD.EmailMessageBodyHTML
                    DRDetail("EmailProcessStatus") = itemD.EmailProcessStatus
                    DRDetail("EmailProcessBy") = itemD.EmailProcessBy
                    DRDetail("EmailProcessMethod") = itemD.EmailProcessMethod
                    DRDetail("EmailProcessDate") = DBNull.Value
                    DRDetail("EmailProcessDateTime") = DBNull.Value
                    DRDetail("EmailSendStartDate") = DBNull.Value
                    DRDetail("EmailSendEndDate") = DBNull.Value
                    DRDetail("EmailProcessLog") = itemD.EmailProcessLog
                    DRDetail("EmailMessageFile") = DBNull.Value
                    DRDetail("EmailRetrySendCount") = itemD.EmailRetrySendCount
                    DRDetail("AcEmailBatchID") = itemD.AcEmailBatchID
                    DRDetail("CreateBy") = itemD.CreateBy
                    DRDetail("CreateDate") = itemD.CreateDate
                    DRDetail("EditBy") = itemD.EditBy
                    DRDetail("EditDate") = itemD.EditDate
                    DRDetail("Stamp") = itemD.Stamp
                    DRDetail("EnableEmailSendWithEmptyData") = itemD.EnableEmailSendWithEmptyData
                    DTDetail.Rows.Add(DRDetail)
                Next

                ' Report-query rows carry the header's MID and the detail's ItemNo, both set in
                ' DoGenerate_AcEInvoiceEmailScheduleDReportQuery, and these two values tie them
                ' back to the detail they feed.
                For Each itemD In paramMyAcEInvoiceEmailScheduleDReportQuery
                    Dim DRDetailSub As DataRow = DTDetailSub.NewRow
                    DRDetailSub("AcEInvoiceEmailScheduleDReportQueryID") = itemD.AcEInvoiceEmailScheduleDReportQueryID
                    DRDetailSub("AcEInvoiceEmailScheduleMID") = itemD.AcEInvoiceEmailScheduleMID
                    DRDetailSub("ItemNo") = itemD.ItemNo
                    DRDetailSub("ItemDisplaySeq") = itemD.ItemDisplaySeq
                    DRDetailSub("DataSourceName") = itemD.DataSourceName
                    DRDetailSub("DataSourceQuery") = itemD.DataSourceQuery
                    DRDetailSub("DataSourceQueryPartialBinded") = itemD.DataSourceQueryPartialBinded
                    DRDetailSub("DataSourceQueryRaw") = itemD.DataSourceQueryRaw
                    DRDetailSub("DataSourceObject") = itemD.DataSourceObject
                    DRDetailSub("AcCompanyID") = itemD.AcCompanyID
                    DRDetailSub("CreateBy") = itemD.CreateBy
                    DRDetailSub("CreateDate") = itemD.CreateDate
                    DRDetailSub("EditBy") = itemD.EditBy
                    DRDetailSub("EditDate") = itemD.EditDate
                    DRDetailSub("Stamp") = itemD.Stamp
                    DTDetailSub.Rows.Add(DRDetailSub)
                Next

                ' Rows are inserted header first, then detail, then report queries, so the
                ' header's MID exists before the rows that carry it. All three share one
                ' transaction, so a failure in a later step leaves no earlier insert in place.
                FSqlConnection.Open()
                ' Once a local transaction is open, each command run on this connection must carry
                ' it. The select command and the generated insert command of every adapter are
                ' therefore given the same transaction before any Update runs.
                Dim FSqlTransaction As SqlClient.SqlTransaction = FSqlConnection.BeginTransaction()
                daHeader.SelectCommand.Transaction = FSqlTransaction
                daHeader.InsertCommand = cmdBuilderHeader.GetInsertCommand()
                daHeader.InsertCommand.Transaction = FSqlTransaction
                daDetail.SelectCommand.Transaction = FSqlTransaction
                daDetail.InsertCommand = cmdBuilderDetail.GetInsertCommand()
                daDetail.InsertCommand.Transaction = FSqlTransaction
                daDetailSub.SelectCommand.Transaction = FSqlTransaction
                daDetailSub.InsertCommand = cmdBuilderDetailSub.GetInsertCommand()
                daDetailSub.InsertCommand.Transaction = FSqlTransaction
                daHeader.Update(DT)
                daDetail.Update(DTDetail)
                daDetailSub.Update(DTDetailSub)
                ' Commit is the last step inside the Using block; an exception from any Update
                ' skips it and goes straight to the Catch.
                FSqlTransaction.Commit()

            End Using

            ' Reached only after all three Updates and the commit have finished.
            result = True


        Catch ex As Exception
            ' Only the message is kept. DoSyncData wraps it in its own exception, and that
            ' exception ends the whole generation run.
            paramError = ex.Message
            result = False
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Builds the report-query rows for one scheduled document and appends them to
    ''' paramAcEInvoiceEmailScheduleDReportQueryList. The first appended row holds a SELECT of the
    ''' report parameters plus the compressed XML of a DataSet containing the parameter and
    ''' data-source tables. Each following row holds one data-source procedure call: the five
    ''' standard ones first, then any custom ones. All rows share the detail's MID and ItemNo and
    ''' are numbered by ItemDisplaySeq from 1.
    ''' </summary>
    Private Function DoGenerate_AcEInvoiceEmailScheduleDReportQuery(ByRef paramAcEInvoiceEmailScheduleDReportQueryList As List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery),
                                                      paramAcEInvoiceEmailScheduleD As SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD,
                                                      paramAcEInvoiceEmailScheduleM As SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM) As Boolean
        Dim result As Boolean = False

        Dim DSReport As New DataSet("DSReport")
        ' One-row parameter table. The filter is empty, the date range is the detail's report
        ' range, and the duplicate-copy flag is N.
        Dim DTReportParams = New DataTable(FTableReportParams)
        With DTReportParams
            .Columns.Add("FilterString", GetType(String))
            .Columns.Add("DateFrom", GetType(Date))
            .Columns.Add("DateTo", GetType(Date))
            .Columns.Add("IsDuplicatedCopy", GetType(String))
        End With

        Dim DRParams As DataRow = DTReportParams.NewRow
        DRParams("FilterString") = String.Empty
        DRParams("DateFrom") = paramAcEInvoiceEmailScheduleD.Report_DateFrom
        DRParams("DateTo") = paramAcEInvoiceEmailScheduleD.Report_DateTo
        DRParams("IsDuplicatedCopy") = "N"
        DTReportParams.Rows.Add(DRParams)

        Dim sqlReportParams As New System.Text.StringBuilder
        Dim i As Integer = 1

        ' Turns the parameter row into a single-row SELECT over AcUtilDual, with one cast per
        ' column chosen by the column's DataType. For the four columns here it yields CAST('' AS
        ' NVARCHAR(100)) AS FilterString, then DateFrom and DateTo as CAST('yyyy-MM-dd' AS
        ' DATETIME) with only the date part kept (GetType(Date) is System.DateTime), then CAST('N'
        ' AS NVARCHAR(100)) AS IsDuplicatedCopy. Each column goes on its own line.
        If DRParams.Table.Columns.Count > 0 Then
            sqlReportParams.AppendLine("SELECT ")
            For Each dataColumn As DataColumn In DRParams.Table.Columns
                If dataColumn.DataType Is GetType(System.DateTime) Then
                    sqlReportParams.AppendFormat("CAST('{0}' AS DATETIME)", Convert.ToDateTime(DRParams(dataColumn)).ToString("yyyy-MM-dd"))
                ElseIf dataColumn.DataType Is GetType(System.Int32) Then
                    sqlReportParams.AppendFormat("CAST('{0}' AS INTEGER)", DRParams(dataColumn).ToString)
                ElseIf dataColumn.DataType Is GetType(System.Decimal) Then
                    sqlReportParams.AppendFormat("CAST('{0}' AS NUMERIC(18,2))", DRParams(dataColumn).ToString)
                ElseIf dataColumn.DataType Is GetType(System.String) Then
                    sqlReportParams.AppendFormat("CAST('{0}' AS NVARCHAR(100))", DRParams(dataColumn).ToString)
                Else
                    sqlReportParams.AppendFormat("'{0}'", DRParams(dataColumn).ToString)
                End If
                sqlReportParams.Append(" AS ")
                sqlReportParams.Append(dataColumn.ColumnName)

                ' i counts columns from 1, so a comma follows every column but the last. With four
                ' columns, commas follow items 1 to 3 only.
                If i < DRParams.Table.Columns.Count Then
                    sqlReportParams.Append(", ")
                End If
                sqlReportParams.AppendLine("")
                i += 1
            Next
            sqlReportParams.AppendLine("FROM AcUtilDual")
        End If

        ' RegisterReportDataSource receives this table with each source. The loop further down
        ' reads ItemNo, DataSourceName, DataSourceQuery, DataSourceQueryFullBind and
        ' DataSourceQueryRaw from its rows, so those column names must stay as they are.
        Dim DTReportDataSource = New DataTable(FTableReportDataSource)
        With DTReportDataSource
            .Columns.Add("ItemNo", GetType(Integer))
            .Columns.Add("DataSourceName", GetType(String))
            .Columns.Add("DataSourceQuery", GetType(String))
            .Columns.Add("DateFrom", GetType(Date))
            .Columns.Add("DateTo", GetType(Date))
            .Columns.Add("AsAtDate", GetType(Date))

            .Columns.Add("DataSourceQueryFullBind", GetType(String))
            .Columns.Add("DataSourceQueryRaw", GetType(String))
        End With

        ' Each report section pairs a data-source name with a default stored procedure. Only the
        ' procedure may be replaced below; the names stay fixed. MasterData is also the name the
        ' send passes test to decide whether the report has any data.
        Dim strMasterDataDS As String = "MasterData"
        Dim strMasterDataSP As String = "pfims71350AcCusInvoiceM"

        Dim strDetailDataDS As String = "DetailData"
        Dim strDetailDataSP As String = "pfims71350AcCusInvoiceD"

        Dim strArticleMasterDataDS As String = "ArticleMasterData"
        Dim strArticleMasterDataSP As String = "pfims71350AcCusInvoiceDArticleMaster"

        Dim strArticleSummaryDataDS As String = "ArticleSummaryData"
        Dim strArticleSummaryDataSP As String = "pfims71350AcCusInvoiceDArticle"

        Dim strGSTSummaryDataDS As String = "GSTSummaryData"
        Dim strGSTSummaryDataSP As String = "pfims71350AcCusInvoiceMGSTSummary"

        Dim reportCustomQueryFound As Boolean
        ' When the company has custom report queries enabled, each default procedure name is
        ' passed as the fallback to GetReportStoredProcName, which returns the procedure to call
        ' for this report object and source name.
        reportCustomQueryFound = SmartEInvoiceEmailScheduleManager.EnableReportCustomQuery(Me.AcCompanyID, myDBConnection)

        If reportCustomQueryFound Then
            strMasterDataSP = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(Me.FReportObjectID, strMasterDataDS, strMasterDataSP, myDBConnection)
            strDetailDataSP = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(Me.FReportObjectID, strDetailDataDS, strDetailDataSP, myDBConnection)

            strArticleMasterDataSP = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(Me.FReportObjectID, strArticleMasterDataDS, strArticleMasterDataSP, myDBConnection)
            strArticleSummaryDataSP = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(Me.FReportObjectID, strArticleSummaryDataDS, strArticleSummaryDataSP, myDBConnection)

            strGSTSummaryDataSP = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(Me.FReportObjectID, strGSTSummaryDataDS, strGSTSummaryDataSP, myDBConnection)
        End If

        ' Both ends of BETWEEN get the same document number. The filter therefore matches
        ' AcCusInvoiceMID equal to that number, which is the one document of this schedule.
        Dim parameterFilter As SymeTra = New SymeTra("AcCusInvoiceMID BETWEEN @DocumentNo#s AND @DocumentNo#s")
        parameterFilter.SetParameter("DocumentNo", paramAcEInvoiceEmailScheduleM.DocumentNumber, True)
        ' The filter is rendered to text once and then passed as the FilterCriteria argument of
        ' every procedure call below, standard or custom.
        Dim strFilterCriteria = parameterFilter.GenerateScript(False)

        ' Filter  
        Dim command As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", strMasterDataSP))
        command.SetParameter("FilterCriteria", strFilterCriteria, True)
        command.SetParameter("IsFiltered", "Y", True)
        command.SetParameter("CustomerFilter", String.Empty, True)
        command.SetParameter("CustomerIsFiltered", "N", True)
        ' The flag is set to False right here, so the Else branches below are the ones taken and
        ' AccessibleLocationIsFiltered is sent as N. Both branches send an empty location filter.
        Dim accessLocationList As Boolean = False
        If accessLocationList Then
            command.SetParameter("AccessibleLocationFilter", String.Empty, True)
            command.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            command.SetParameter("AccessibleLocationFilter", String.Empty, True)
            command.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        ' Report_DateFrom and Report_DateTo both hold the document date set in DoSyncData, so
        ' every procedure receives a one-day range.
        command.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        command.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        command.SetParameter("AcCompanyID", Me.AcCompanyID, True)

        ' Detail section call. Its arguments are identical to the master call; only the procedure
        ' name differs.
        Dim command_dtl As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", strDetailDataSP))
        command_dtl.SetParameter("FilterCriteria", strFilterCriteria, True)
        command_dtl.SetParameter("IsFiltered", "Y", True)
        command_dtl.SetParameter("CustomerFilter", String.Empty, True)
        command_dtl.SetParameter("CustomerIsFiltered", "N", True)
        If accessLocationList Then
            command_dtl.SetParameter("AccessibleLocationFilter", String.Empty, True)
            command_dtl.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            command_dtl.SetParameter("AccessibleLocationFilter", String.Empty, True)
            command_dtl.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        command_dtl.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        command_dtl.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        command_dtl.SetParameter("AcCompanyID", Me.AcCompanyID, True)

        ' Article-master section call, with the same nine arguments as the master call.
        Dim command_dtl_ArticleMaster As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", strArticleMasterDataSP))
        command_dtl_ArticleMaster.SetParameter("FilterCriteria", strFilterCriteria, True)
        command_dtl_ArticleMaster.SetParameter("IsFiltered", "Y", True)
        command_dtl_ArticleMaster.SetParameter("CustomerFilter", String.Empty, True)
        command_dtl_ArticleMaster.SetParameter("CustomerIsFiltered", "N", True)
        If accessLocationList Then
            command_dtl_ArticleMaster.SetParameter("AccessibleLocationFilter", "", True)
            command_dtl_ArticleMaster.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            command_dtl_ArticleMaster.SetParameter("AccessibleLocationFilter", String.Empty, True)
            command_dtl_ArticleMaster.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        command_dtl_ArticleMaster.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        command_dtl_ArticleMaster.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        command_dtl_ArticleMaster.SetParameter("AcCompanyID", Me.AcCompanyID, True)

        ' Article-summary section call, with the same nine arguments as the master call.
        Dim command_dtl_ArticleSummary As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", strArticleSummaryDataSP))
        command_dtl_ArticleSummary.SetParameter("FilterCriteria", strFilterCriteria, True)
        command_dtl_ArticleSummary.SetParameter("IsFiltered", "Y", True)
        command_dtl_ArticleSummary.SetParameter("CustomerFilter", String.Empty, True)
        command_dtl_ArticleSummary.SetParameter("CustomerIsFiltered", "N", True)
        If accessLocationList Then
            command_dtl_ArticleSummary.SetParameter("AccessibleLocationFilter", String.Empty, True)
            command_dtl_ArticleSummary.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            command_dtl_ArticleSummary.SetParameter("AccessibleLocationFilter", String.Empty, True)
            command_dtl_ArticleSummary.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        command_dtl_ArticleSummary.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        command_dtl_ArticleSummary.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        command_dtl_ArticleSummary.SetParameter("AcCompanyID", Me.AcCompanyID, True)

        ' GST-summary section call, with the same nine arguments as the master call.
        Dim command_dtl_GSTSummaryDataSP As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", strGSTSummaryDataSP))
        command_dtl_GSTSummaryDataSP.SetParameter("FilterCriteria", strFilterCriteria, True)
        command_dtl_GSTSummaryDataSP.SetParameter("IsFiltered", "Y", True)
        command_dtl_GSTSummaryDataSP.SetParameter("CustomerFilter", String.Empty, True)
        command_dtl_GSTSummaryDataSP.SetParameter("CustomerIsFiltered", "N", True)
        If accessLocationList Then
            command_dtl_GSTSummaryDataSP.SetParameter("AccessibleLocationFilter", String.Empty, True)
            command_dtl_GSTSummaryDataSP.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            command_dtl_GSTSummaryDataSP.SetParameter("AccessibleLocationFilter", String.Empty, True)
            command_dtl_GSTSummaryDataSP.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        command_dtl_GSTSummaryDataSP.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        command_dtl_GSTSummaryDataSP.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        command_dtl_GSTSummaryDataSP.SetParameter("AcCompanyID", Me.AcCompanyID, True)


        ' Standard sources are registered with item numbers 1 to 5 in a fixed order: MasterData,
        ' DetailData, ArticleMasterData, ArticleSummaryData, GSTSummaryData. Each registration
        ' receives three forms of the query (with dates left unbound, the fully generated script
        ' and the raw SQL template) plus the date range, with Report_DateTo also used as the as-at
        ' date.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(DTReportDataSource,
                                                                   1,
                                                                   strMasterDataDS,
                                                                   command.GenerateScriptWithoutDateBinding,
                                                                   command.GenerateScript(False),
                                                                   command.SQL,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateFrom,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateTo,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateTo)

        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(DTReportDataSource,
                                                                   2,
                                                                   strDetailDataDS,
                                                                   command_dtl.GenerateScriptWithoutDateBinding,
                                                                   command_dtl.GenerateScript(False),
                                                                   command_dtl.SQL,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateFrom,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateTo,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateTo)

        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(DTReportDataSource,
                                                                   3,
                                                                   strArticleMasterDataDS,
                                                                   command_dtl_ArticleMaster.GenerateScriptWithoutDateBinding,
                                                                   command_dtl_ArticleMaster.GenerateScript(False),
                                                                   command_dtl_ArticleMaster.SQL,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateFrom,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateTo,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateTo)

        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(DTReportDataSource,
                                                                   4,
                                                                   strArticleSummaryDataDS,
                                                                   command_dtl_ArticleSummary.GenerateScriptWithoutDateBinding,
                                                                   command_dtl_ArticleSummary.GenerateScript(False),
                                                                   command_dtl_ArticleSummary.SQL,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateFrom,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateTo,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateTo)

        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(DTReportDataSource,
                                                                   5,
                                                                   strGSTSummaryDataDS,
                                                                   command_dtl_GSTSummaryDataSP.GenerateScriptWithoutDateBinding,
                                                                   command_dtl_GSTSummaryDataSP.GenerateScript(False),
                                                                   command_dtl_GSTSummaryDataSP.SQL,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateFrom,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateTo,
                                                                   paramAcEInvoiceEmailScheduleD.Report_DateTo)

        'Post Registrations
        If reportCustomQueryFound Then
            ' Get extended data source queries
            Dim dtReportCustomDataSource As DataTable
            ' Custom sources come from rows holding ItemNo, CustomQueryName and DataSourceName.
            ' CustomQueryName is used as the procedure name and gets the same nine arguments as
            ' the standard calls. A DBNull ItemNo makes Convert.ToInt32 throw, and nothing in this
            ' method catches it, so the exception reaches DoSyncData's Catch and ends generation.
            dtReportCustomDataSource = SmartEInvoiceEmailScheduleManager.GetReportCustomDataSource(Me.FReportObjectID, myDBConnection)
            For Each dr As DataRow In dtReportCustomDataSource.Rows
                Dim intItemNo As Integer = Convert.ToInt32(dr("ItemNo"))
                Dim strQueryName As String = dr("CustomQueryName").ToString
                Dim strDataSourceName As String = dr("DataSourceName").ToString

                Dim commandCustomDetail As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", strQueryName))
                With commandCustomDetail
                    .SetParameter("FilterCriteria", strFilterCriteria, True)
                    .SetParameter("IsFiltered", "Y", True)
                    .SetParameter("CustomerFilter", String.Empty, True)
                    .SetParameter("CustomerIsFiltered", "N", True)
                    If accessLocationList Then
                        .SetParameter("AccessibleLocationFilter", String.Empty, True)
                        .SetParameter("AccessibleLocationIsFiltered", "Y", True)
                    Else
                        .SetParameter("AccessibleLocationFilter", String.Empty, True)
                        .SetParameter("AccessibleLocationIsFiltered", "N", True)
                    End If
                    .SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
                    .SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
                    .SetParameter("AcCompanyID", Me.AcCompanyID, True)

                End With

                SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(DTReportDataSource,
                                       intItemNo,
                                       strDataSourceName,
                                       commandCustomDetail.GenerateScriptWithoutDateBinding,
                                       commandCustomDetail.GenerateScript(False),
                                       commandCustomDetail.SQL,
                                       paramAcEInvoiceEmailScheduleD.Report_DateFrom,
                                       paramAcEInvoiceEmailScheduleD.Report_DateTo,
                                       paramAcEInvoiceEmailScheduleD.Report_DateTo)

            Next
        End If


        ' Both tables go into DSReport. It is wrapped in SerializeReportDataset, serialized to
        ' XML, encoded as UTF-8 and compressed into DataSourceObject, which is set on the first
        ' row only.
        DSReport.Tables.Add(DTReportParams)
        DSReport.Tables.Add(DTReportDataSource)
        Dim serializeData As SerializeReportDataset = New SerializeReportDataset()
        serializeData.DsReport = DSReport

        Dim MyAcEInvoiceEmailScheduleDReportQueryAdd As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery
        ' itemData numbers ItemDisplaySeq across every row of this call: 1 for the parameter row,
        ' then 2 onward for each data-source row in table order. With the five standard sources
        ' and two custom ones, the sequence runs from 1 to 8.
        Dim itemData As Integer = 1

        With MyAcEInvoiceEmailScheduleDReportQueryAdd
            .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
            .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
            .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
            .ItemDisplaySeq = itemData
            .DataSourceName = FTableReportParams 'Report Params TableName = ReportParams
            ' The parameter SELECT has nothing left to bind, so the same text fills all three
            ' query fields.
            .DataSourceQuery = sqlReportParams.ToString
            .DataSourceQueryPartialBinded = sqlReportParams.ToString
            .DataSourceQueryRaw = sqlReportParams.ToString
            .DataSourceObject = SmartLib.Compress(System.Text.Encoding.UTF8.GetBytes(GenericXmlSerializer.SerializeObject(serializeData)))
            .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
            .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
            .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
            .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
            .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
            .Stamp = 0
        End With

        paramAcEInvoiceEmailScheduleDReportQueryList.Add(MyAcEInvoiceEmailScheduleDReportQueryAdd)

        Dim AcEmailTaskSubList As New List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)
        ' Each registered source becomes one report-query row. The model's DataSourceQuery takes
        ' the DataSourceQueryFullBind column, while the DataSourceQuery column and the raw
        ' template go into the partially bound and raw fields.
        For Each dr As DataRow In DTReportDataSource.Rows
            Dim intItemNo As Integer = Convert.ToInt32(dr("ItemNo"))
            Dim strDataSourceName As String = dr("DataSourceName").ToString
            Dim strDataSourceQuery As String = dr("DataSourceQuery").ToString
            Dim strDataSourceQueryFullyBind As String = dr("DataSourceQueryFullBind").ToString
            Dim strDataSourceQueryRaw As String = dr("DataSourceQueryRaw").ToString

            itemData += 1

            Dim MyAcEInvoiceEmailScheduleDReportQuery As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery
            With MyAcEInvoiceEmailScheduleDReportQuery

                .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
                .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
                ' ItemNo is the detail's, not the registration number, so all rows for this
                ' document share ItemNo 1 and differ only in ItemDisplaySeq.
                .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
                .ItemDisplaySeq = itemData
                .DataSourceName = strDataSourceName
                .DataSourceQuery = strDataSourceQueryFullyBind
                .DataSourceQueryPartialBinded = strDataSourceQuery
                .DataSourceQueryRaw = strDataSourceQueryRaw
                .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
                .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
                .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
                .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
                .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
                .Stamp = 0
            End With

            AcEmailTaskSubList.Add(MyAcEInvoiceEmailScheduleDReportQuery)
        Next

        ' Added after the parameter row, so the list order matches ItemDisplaySeq.
        paramAcEInvoiceEmailScheduleDReportQueryList.AddRange(AcEmailTaskSubList)

        Return result

    End Function

    ''' <summary>
    ''' Mails each pending schedule on its own. For every row from
    ''' pfGetPendingScheduledEInvoiceEmail, it loads the row's data sources and fills company, user,
    ''' parameter and data-source datasets into a SmartEInvoiceEmailScheduleManager. It then builds
    ''' the report, sends it and saves the outcome on the matching AcEInvoiceEmailScheduleD row. A
    ''' failure on one row marks that row FAILED, adds one to its retry count and moves to the next
    ''' row. Only failures outside the per-row Try mark the whole run Failed.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail() As Boolean
        Dim result As Boolean

        Dim DTSourceList As New DataTable

        ' A separate connection from FmyConnection, opened for the whole pass and closed in
        ' Finally, even when loading the list fails.
        Dim myConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try

            myConnection.Open()

            Dim stringSQL_SourceList As String
            stringSQL_SourceList = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
            Using FmyDataAdapter = New SqlClient.SqlDataAdapter(stringSQL_SourceList, myConnection)
                FmyDataAdapter.SelectCommand.CommandType = CommandType.Text
                ' A timeout of 600 seconds gives each query up to ten minutes, against the
                ' 30-second default of SqlCommand; every query in both send passes uses the same
                ' value.
                FmyDataAdapter.SelectCommand.CommandTimeout = 600
                ' Now is sent as the cut-off time, together with the document type, task, project
                ' and company.
                FmyDataAdapter.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now)
                FmyDataAdapter.SelectCommand.Parameters.AddWithValue("DocumentType", Me.FDocumentType)
                FmyDataAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString)
                FmyDataAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", Me.AcEInvoiceProjectMID)
                FmyDataAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", Me.AcCompanyID)
                FmyDataAdapter.Fill(DTSourceList)
            End Using

            Dim ProgressCounter As Integer = 0
            Dim ProgressMaximum As Integer = DTSourceList.Rows.Count

            ' The progress bar is sized to the number of pending rows and moves one step per row,
            ' whether the row succeeds or fails.
            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = ProgressMaximum

            For Each R As DataRow In DTSourceList.Rows
                Dim documentCompanyID As String = R("AcCompanyID").ToString
                Dim scheduleMID As String = R("AcEInvoiceEmailScheduleMID").ToString
                Dim scheduleDateTime As Date = Convert.ToDateTime(R("ScheduleDateTime"))
                Dim reportTitle As String = R("ReportTitle").ToString
                Dim documentNumber As String = R("DocumentNumber").ToString
                Dim documentType As String = R("DocumentType").ToString
                ' Only the exact text Y enables sending with empty data. Any other value,
                ' including DBNull (whose text is empty), gives False.
                Dim enableSendEmptyDataEmail As Boolean = IIf(R("EnableEmailSendWithEmptyData").ToString = "Y", True, False)
                Dim emailReportContainData As Boolean = False
                ' processDate is taken when the row starts, so EmailProcessDate,
                ' EmailProcessDateTime and EmailSendStartDate record the start. EmailSendEndDate
                ' is read again with Now when the status is saved.
                Dim processDate As DateTime = Now

                ProgressCounter += 1
                lblProgress.Text = String.Format("Sending scheduled email: {0} scheduled on {1} for report [{2}]...[{3}/{4}]",
                                                 scheduleMID,
                                                 scheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"),
                                                 reportTitle,
                                                 ProgressCounter.ToString,
                                                 ProgressMaximum.ToString)

                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                ' DoEvents lets pending window messages, such as the label and progress-bar
                ' repaint, be handled before the row's long queries start.
                Application.DoEvents()

                ' The manager is built from the source row. Its EmailHeader, read below for the
                ' MID, ItemNo, company, user and mail texts, comes from it.
                Dim myEmailScheduleManager As New SmartEInvoiceEmailScheduleManager(R, FmyConnection)

                Try
                    'Load email data source
                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", documentNumber, documentType))
                    DoAddLog("  Preparing email data sources...[1/9]")

                    Dim stringSQL_ReportDataSource As String
                    stringSQL_ReportDataSource = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim DTReportDataSource As New DataTable

                    Using FmyDataAdapter = New SqlClient.SqlDataAdapter(stringSQL_ReportDataSource, myConnection)
                        FmyDataAdapter.SelectCommand.CommandType = CommandType.Text
                        FmyDataAdapter.SelectCommand.CommandTimeout = 600
                        FmyDataAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        FmyDataAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", myEmailScheduleManager.EmailHeader.ItemNo)
                        FmyDataAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", myEmailScheduleManager.EmailHeader.AcCompanyID)

                        FmyDataAdapter.Fill(DTReportDataSource)
                    End Using

                    ' The returned data-source rows become the manager's EmailReportDataSource
                    ' list, which the data-source loop below walks.
                    myEmailScheduleManager.DoAddEmailReportDataSources(DTReportDataSource)

                    'Fill email report datasource
                    ''SQL: ReportData Dataset - Company Profile
                    DoAddLog("  Preparing report dataset (Company Profile)...[2/9]")
                    Dim stringSQL_DS_CompanyProfile As String
                    ' The company profile is read from a view filtered by the header's company.
                    stringSQL_DS_CompanyProfile = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim DT_DS_CompanyProfile As New DataTable
                    Using FmyDataAdapter = New SqlClient.SqlDataAdapter(stringSQL_DS_CompanyProfile, myConnection)
                        FmyDataAdapter.SelectCommand.CommandType = CommandType.Text
                        FmyDataAdapter.SelectCommand.CommandTimeout = 600
                        FmyDataAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", myEmailScheduleManager.EmailHeader.AcCompanyID)
                        FmyDataAdapter.Fill(DT_DS_CompanyProfile)
                    End Using

                    ''SQL: ReportData Dataset - User Profile
                    DoAddLog("  Preparing report dataset (User Profile)...[3/9]")
                    Dim stringSQL_DS_UserProfile As String
                    ' Only the user ID and user name of the header's user are loaded for the
                    ' user-profile dataset.
                    stringSQL_DS_UserProfile = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim DT_DS_UserProfile As New DataTable
                    Using FmyDataAdapter = New SqlClient.SqlDataAdapter(stringSQL_DS_UserProfile, myConnection)
                        FmyDataAdapter.SelectCommand.CommandType = CommandType.Text
                        FmyDataAdapter.SelectCommand.CommandTimeout = 600
                        FmyDataAdapter.SelectCommand.Parameters.AddWithValue("AcUserID", myEmailScheduleManager.EmailHeader.AcUserID)
                        FmyDataAdapter.Fill(DT_DS_UserProfile)
                    End Using

                    'Load standard report datasource (Company Profile)
                    myEmailScheduleManager.DoAddReportData_CompanyProfile(DT_DS_CompanyProfile, "Company Profile")

                    'Load standard report datasource (User Profile)
                    myEmailScheduleManager.DoAddReportData_UserProfile(DT_DS_UserProfile, "User Profile")

                    'Load standard report datasource (Report Parameters)
                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/9]")
                    ' The parameter dataset comes from this call, not from running the stored
                    ' ReportParams SELECT; the data-source loop below skips any source with that
                    ' name.
                    myEmailScheduleManager.DoAddReportData_ReportParams()

                    'Load email report datasource
                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/9]")
                    For Each emailDataSource As SmartEInvoiceEmailScheduleReportDataSource In myEmailScheduleManager.EmailReportDataSource
                        ' Each other source runs its stored query text as plain SQL on this
                        ' connection. Only a MasterData result with at least one row sets
                        ' emailReportContainData; rows in any other source never do.
                        If Not emailDataSource.DataSourceName.Equals("ReportParams") Then
                            Dim DTReportDataSourceResult As New DataTable
                            Dim SqlCustomReportDataSource As String = emailDataSource.DataSourceQuery
                            Using FmyDataAdapter = New SqlClient.SqlDataAdapter(SqlCustomReportDataSource, myConnection)
                                FmyDataAdapter.SelectCommand.CommandType = CommandType.Text
                                FmyDataAdapter.SelectCommand.CommandTimeout = 600
                                FmyDataAdapter.Fill(DTReportDataSourceResult)
                            End Using

                            If emailDataSource.DataSourceName.Equals("MasterData") Then
                                If DTReportDataSourceResult.Rows.Count > 0 Then
                                    emailReportContainData = True
                                End If
                            End If

                            ' Added under the source name even when the result is empty, so an
                            ' empty MasterData table still reaches the manager.
                            myEmailScheduleManager.DoAddReportData(DTReportDataSourceResult, emailDataSource.DataSourceName)
                        End If

                    Next

                    'Build report
                    DoAddLog("  Preparing report...[6/9]")
                    ' No custom path or file name is passed in this mode; the consolidated pass
                    ' passes both.
                    myEmailScheduleManager.DoReport_Build(Nothing, Nothing)

                    'Send Email
                    DoAddLog("  Sending email...[7/9]")
                    ' The two flags go to DoReport_SendEmail together with False for the
                    ' consolidated-mode argument. Empty-report handling is decided inside that
                    ' call, while this method uses the same flags only to choose the log text.
                    myEmailScheduleManager.DoReport_SendEmail(enableSendEmptyDataEmail, emailReportContainData, False, Nothing)

                    'Update record status
                    DoAddLog("  Saving record state...[8/9]")
                    Dim DTScheduleDetail As New DataTable
                    ' Status is saved by reading the detail row by MID and ItemNo and updating it
                    ' through a command builder, so AcEInvoiceEmailScheduleD needs a primary key
                    ' for the generated UPDATE. If no row is found, nothing is saved.
                    Dim SQL_EmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using MyDataAdapter As New SqlClient.SqlDataAdapter(SQL_EmailScheduleD, myConnection)
                        MyDataAdapter.SelectCommand.CommandType = CommandType.Text
                        MyDataAdapter.SelectCommand.CommandTimeout = 600
                        MyDataAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        MyDataAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", myEmailScheduleManager.EmailHeader.ItemNo)
                        Dim cmb As New SqlCommandBuilder(MyDataAdapter)
                        MyDataAdapter.Fill(DTScheduleDetail)
                        If DTScheduleDetail.Rows.Count > 0 Then
                            With DTScheduleDetail.Rows(0)
                                ' Attachment names longer than 100 characters are cut to their
                                ' first 100, so a 130-character name keeps characters 1 to 100. A
                                ' Nothing name leaves the stored value unchanged.
                                If Not myEmailScheduleManager.EmailHeader.FileNameAttachment Is Nothing Then
                                    If myEmailScheduleManager.EmailHeader.FileNameAttachment.Length > 100 Then
                                        .Item("FileNameAttachment") = myEmailScheduleManager.EmailHeader.FileNameAttachment.Substring(0, 100)
                                    Else
                                        .Item("FileNameAttachment") = myEmailScheduleManager.EmailHeader.FileNameAttachment
                                    End If
                                End If
                                .Item("EmailSubject") = myEmailScheduleManager.EmailHeader.EmailSubject
                                .Item("EmailMessageBodyMode") = myEmailScheduleManager.EmailHeader.EmailMessageBodyMode
                                .Item("EmailMessageBodyPlainText") = myEmailScheduleManager.EmailHeader.EmailMessageBodyPlainText
                                .Item("EmailMessageBodyHTML") = myEmailScheduleManager.EmailHeader.EmailMessageBodyHTML
                                ' SUCCESS is written whether or not a mail went out; the
                                ' empty-data case shows only in EmailProcessLog.
                                .Item("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                                .Item("EmailProcessBy") = Me.FProcessBy

                                ' SyncTriggerMethod from the base class records whether this run
                                ' was automatic or manual.
                                If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                    .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                Else
                                    .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                End If

                                .Item("EmailProcessDate") = processDate.Date
                                .Item("EmailProcessDateTime") = processDate
                                .Item("EmailSendStartDate") = processDate
                                .Item("EmailSendEndDate") = Now()
                                ' With empty-data sending enabled, or with MasterData rows, the
                                ' log reads Email sent successfully.; otherwise it reads No email
                                ' sent due to empty data. For example, flag N with zero MasterData
                                ' rows gives the second text.
                                If enableSendEmptyDataEmail Then
                                    .Item("EmailProcessLog") = "Email sent successfully."
                                Else
                                    If emailReportContainData Then
                                        .Item("EmailProcessLog") = "Email sent successfully."
                                    Else
                                        .Item("EmailProcessLog") = "No email sent due to empty data."
                                    End If
                                End If

                                ' A success resets the retry count to 0; the failure path adds one
                                ' to it instead.
                                .Item("EmailRetrySendCount") = 0
                                .Item("AcEmailBatchID") = myEmailScheduleManager.EmailHeader.FileBatchID
                            End With
                            MyDataAdapter.Update(DTScheduleDetail)
                        End If
                    End Using

                    'Email Sent
                    DoAddLog("  Process completed.[9/9]")

                Catch ex As Exception
                    ' The error is logged, then the same detail row is updated to FAILED. If that
                    ' update itself throws, the exception leaves this Catch and reaches the outer
                    ' Catch, which stops all remaining rows.
                    DoAddLog(ex.Message)

                    SyncErrorLog.AppendLine(ex.Message)

                    'Update record status[failed]
                    Dim DTScheduleDetail As New DataTable
                    Dim SQL_EmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using MyDataAdapter As New SqlClient.SqlDataAdapter(SQL_EmailScheduleD, myConnection)
                        MyDataAdapter.SelectCommand.CommandType = CommandType.Text
                        MyDataAdapter.SelectCommand.CommandTimeout = 600
                        MyDataAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        MyDataAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", myEmailScheduleManager.EmailHeader.ItemNo)
                        Dim cmb As New SqlCommandBuilder(MyDataAdapter)
                        MyDataAdapter.Fill(DTScheduleDetail)
                        If DTScheduleDetail.Rows.Count > 0 Then
                            With DTScheduleDetail.Rows(0)
                                If Not myEmailScheduleManager.EmailHeader.FileNameAttachment Is Nothing Then
                                    If myEmailScheduleManager.EmailHeader.FileNameAttachment.Length > 100 Then
                                        .Item("FileNameAttachment") = myEmailScheduleManager.EmailHeader.FileNameAttachment.Substring(0, 100)
                                    Else
                                        .Item("FileNameAttachment") = myEmailScheduleManager.EmailHeader.FileNameAttachment
                                    End If
                                End If
                                .Item("EmailSubject") = myEmailScheduleManager.EmailHeader.EmailSubject
                                .Item("EmailMessageBodyMode") = myEmailScheduleManager.EmailHeader.EmailMessageBodyMode
                                .Item("EmailMessageBodyPlainText") = myEmailScheduleManager.EmailHeader.EmailMessageBodyPlainText
                                .Item("EmailMessageBodyHTML") = myEmailScheduleManager.EmailHeader.EmailMessageBodyHTML
                                .Item("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                                .Item("EmailProcessBy") = Me.FProcessBy

                                If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                    .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                Else
                                    .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                End If

                                .Item("EmailProcessDate") = processDate.Date
                                .Item("EmailProcessDateTime") = processDate
                                .Item("EmailSendStartDate") = processDate
                                .Item("EmailSendEndDate") = Now()
                                .Item("EmailProcessLog") = String.Format("Process failed. {0}", ex.Message)
                                ' The retry count becomes the stored value plus one, so a row that
                                ' had failed twice now holds 3. A DBNull stored count makes
                                ' Convert.ToInt32 throw.
                                .Item("EmailRetrySendCount") = Convert.ToInt32(.Item("EmailRetrySendCount")) + 1
                                .Item("AcEmailBatchID") = myEmailScheduleManager.EmailHeader.FileBatchID

                            End With
                            MyDataAdapter.Update(DTScheduleDetail)
                        End If
                    End Using

                    Continue For

                End Try


            Next

        Catch ex As Exception
            ' Failures in loading the pending list or the connection land here and mark the run
            ' Failed. The rows not yet reached keep their current status.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            ' The connection is closed and the label reset whether the pass finished or stopped
            ' early.
            myConnection.Close()
            Me.lblProgress.Text = "-"
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Mails all pending schedules as zip attachments. The first loop builds each pending row's
    ''' report file under paramCustomFilePath and collects its header plus its two empty-data flags;
    ''' a row that fails is logged and left out, with its status unchanged. CreateZipBySize then
    ''' packs the files into zips. Each zip is sent once, after which every header whose
    ''' AttachmentZipFileName equals that zip is marked SUCCESS, or FAILED if sending threw.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail_Consolidated(paramCustomFilePath As String) As Boolean
        Dim result As Boolean

        Dim DTSourceList As New DataTable

        Dim myConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try

            myConnection.Open()

            Dim stringSQL_SourceList As String
            stringSQL_SourceList = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
            Using FmyDataAdapter = New SqlClient.SqlDataAdapter(stringSQL_SourceList, myConnection)

                FmyDataAdapter.SelectCommand.CommandType = CommandType.Text
                FmyDataAdapter.SelectCommand.CommandTimeout = 600
                FmyDataAdapter.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now)
                FmyDataAdapter.SelectCommand.Parameters.AddWithValue("DocumentType", Me.FDocumentType)
                FmyDataAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString)
                FmyDataAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", Me.AcEInvoiceProjectMID)
                FmyDataAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", Me.AcCompanyID)
                FmyDataAdapter.Fill(DTSourceList)
            End Using

            Dim ProgressCounter As Integer = 0
            Dim ProgressMaximum As Integer = DTSourceList.Rows.Count

            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = ProgressMaximum

            ' Headers whose reports built, in source order; a row that failed before reaching Add
            ' is absent from every zip.
            Dim MyAcEInvoiceEmailScheduleMList As New List(Of SmartEInvoiceEmailScheduleHeader)
            ' These two flags are overwritten on each source row and kept per built header.
            ' Before each zip is sent, both are set from that zip's rows (True if any row has
            ' it), and they decide that zip's send and its status log lines.
            Dim enableSendEmptyDataEmail As Boolean = True
            Dim emailReportContainData As Boolean = False
            Dim dictEnableSendEmptyData As New Dictionary(Of SmartEInvoiceEmailScheduleHeader, Boolean)
            Dim dictReportContainData As New Dictionary(Of SmartEInvoiceEmailScheduleHeader, Boolean)
            ' One processDate for the whole pass, so every row saved here shares the same process
            ' and send-start time.
            Dim processDate As DateTime = Now()



            For Each R As DataRow In DTSourceList.Rows
                ' The manager is created before the row's Try, so an exception from its
                ' constructor reaches the outer Catch and ends the whole pass instead of skipping
                ' the row.
                Dim myEmailScheduleManager As New SmartEInvoiceEmailScheduleManager(R, FmyConnection)
                Dim documentCompanyID As String = R("AcCompanyID").ToString
                Dim scheduleMID As String = R("AcEInvoiceEmailScheduleMID").ToString
                Dim scheduleDateTime As Date = Convert.ToDateTime(R("ScheduleDateTime"))
                Dim reportTitle As String = R("ReportTitle").ToString
                Dim documentNumber As String = R("DocumentNumber").ToString
                Dim documentType As String = R("DocumentType").ToString
                ' The attachment name stored at generation time is reused as the name of the built
                ' file.
                Dim fileAttachmentName_ As String = R("FileNameAttachment").ToString
                enableSendEmptyDataEmail = IIf(R("EnableEmailSendWithEmptyData").ToString = "Y", True, False)

                emailReportContainData = False

                ProgressCounter += 1

                lblProgress.Text = String.Format("Preparing scheduled email attachment: {0} scheduled on {1} for report [{2}]...[{3}/{4}]",
                                                 scheduleMID,
                                                 scheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"),
                                                 reportTitle,
                                                 ProgressCounter.ToString,
                                                 ProgressMaximum.ToString)

                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                Application.DoEvents()

                Try
                    'Load email data source
                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", documentNumber, documentType))
                    DoAddLog("  Preparing email data sources...[1/6]")

                    Dim stringSQL_ReportDataSource As String
                    stringSQL_ReportDataSource = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim DTReportDataSource As New DataTable

                    Using FmyDataAdapter = New SqlClient.SqlDataAdapter(stringSQL_ReportDataSource, myConnection)
                        FmyDataAdapter.SelectCommand.CommandType = CommandType.Text
                        FmyDataAdapter.SelectCommand.CommandTimeout = 600
                        FmyDataAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        FmyDataAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", myEmailScheduleManager.EmailHeader.ItemNo)
                        FmyDataAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", myEmailScheduleManager.EmailHeader.AcCompanyID)

                        FmyDataAdapter.Fill(DTReportDataSource)
                    End Using

                    myEmailScheduleManager.DoAddEmailReportDataSources(DTReportDataSource)

                    'Fill email report datasource
                    ''SQL: ReportData Dataset - Company Profile
                    DoAddLog("  Preparing report dataset (Company Profile)...[2/6]")
                    Dim stringSQL_DS_CompanyProfile As String
                    stringSQL_DS_CompanyProfile = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim DT_DS_CompanyProfile As New DataTable
                    Using FmyDataAdapter = New SqlClient.SqlDataAdapter(stringSQL_DS_CompanyProfile, myConnection)
                        FmyDataAdapter.SelectCommand.CommandType = CommandType.Text
                        FmyDataAdapter.SelectCommand.CommandTimeout = 600
                        FmyDataAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", myEmailScheduleManager.EmailHeader.AcCompanyID)
                        FmyDataAdapter.Fill(DT_DS_CompanyProfile)
                    End Using

                    ''SQL: ReportData Dataset - User Profile
                    DoAddLog("  Preparing report dataset (User Profile)...[3/6]")
                    Dim stringSQL_DS_UserProfile As String
                    stringSQL_DS_UserProfile = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim DT_DS_UserProfile As New DataTable
                    Using FmyDataAdapter = New SqlClient.SqlDataAdapter(stringSQL_DS_UserProfile, myConnection)
                        FmyDataAdapter.SelectCommand.CommandType = CommandType.Text
                        FmyDataAdapter.SelectCommand.CommandTimeout = 600
                        FmyDataAdapter.SelectCommand.Parameters.AddWithValue("AcUserID", myEmailScheduleManager.EmailHeader.AcUserID)
                        FmyDataAdapter.Fill(DT_DS_UserProfile)
                    End Using

                    'Load standard report datasource (Company Profile)
                    myEmailScheduleManager.DoAddReportData_CompanyProfile(DT_DS_CompanyProfile, "Company Profile")

                    'Load standard report datasource (User Profile)
                    myEmailScheduleManager.DoAddReportData_UserProfile(DT_DS_UserProfile, "User Profile")

                    'Load standard report datasource (Report Parameters)
                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/6]")
                    myEmailScheduleManager.DoAddReportData_ReportParams()

                    'Load email report datasource
                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/6]")
                    For Each emailDataSource As SmartEInvoiceEmailScheduleReportDataSource In myEmailScheduleManager.EmailReportDataSource
                        If Not emailDataSource.DataSourceName.Equals("ReportParams") Then
                            Dim DTReportDataSourceResult As New DataTable
                            Dim SqlCustomReportDataSource As String = emailDataSource.DataSourceQuery
                            Using FmyDataAdapter = New SqlClient.SqlDataAdapter(SqlCustomReportDataSource, myConnection)
                                FmyDataAdapter.SelectCommand.CommandType = CommandType.Text
                                FmyDataAdapter.SelectCommand.CommandTimeout = 600
                                FmyDataAdapter.Fill(DTReportDataSourceResult)
                            End Using

                            If emailDataSource.DataSourceName.Equals("MasterData") Then
                                If DTReportDataSourceResult.Rows.Count > 0 Then
                                    emailReportContainData = True
                                End If
                            End If

                            myEmailScheduleManager.DoAddReportData(DTReportDataSourceResult, emailDataSource.DataSourceName)
                        End If

                    Next

                    'Build report
                    DoAddLog("  Preparing report...[6/6]")
                    ' The report is written under paramCustomFilePath with the stored attachment
                    ' name, in the same folder the zips are later listed from.
                    myEmailScheduleManager.DoReport_Build(paramCustomFilePath, fileAttachmentName_)

                    ' The header object goes into the list and serves as the key of both flag
                    ' dictionaries. The send loop looks the flags up with items of a list filtered
                    ' from this one, which are the same objects.
                    MyAcEInvoiceEmailScheduleMList.Add(myEmailScheduleManager.EmailHeader)
                    dictEnableSendEmptyData(myEmailScheduleManager.EmailHeader) = enableSendEmptyDataEmail
                    dictReportContainData(myEmailScheduleManager.EmailHeader) = emailReportContainData

                Catch ex As Exception
                    DoAddLog(ex.Message)

                    SyncErrorLog.AppendLine(ex.Message)

                    ' A skipped row is only logged here; its detail status is not written in this
                    ' pass.
                    Continue For

                End Try
            Next

            Dim zipCount As Integer = 0
            Dim zipBaseName As String = ""

            ' No zips are made or sent when no report built.
            If MyAcEInvoiceEmailScheduleMList.Count > 0 Then
                ' zipBaseName and zipCount are read after this call; only a count above zero leads
                ' into the send loop.
                CreateZipBySize(paramCustomFilePath, zipBaseName, zipCount, MyAcEInvoiceEmailScheduleMList)
                If zipCount > 0 Then
                    Dim zipLastFile As String = ""

                        Dim zipIndex As Integer = 1
                        Dim zipMaxFile As Integer

                        ' Zips are taken from the folder by base-name prefix and sorted by the
                        ' number after the base name. With base INV, the files INV1.zip, INV10.zip
                        ' and INV2.zip come out in the order 1, 2, 10. A suffix that is not a
                        ' number parses to 0 and sorts first.
                        Dim zipList = Directory.GetFiles(paramCustomFilePath, zipBaseName & "*.zip").OrderBy(Function(f)
                                                                                                                 Dim nameArr = Path.GetFileNameWithoutExtension(f)
                                                                                                                 Dim x = 0
                                                                                                                 Int32.TryParse(nameArr.Replace(zipBaseName, ""), x)
                                                                                                                 Return x
                                                                                                             End Function)
                        zipMaxFile = zipList.Count

                        For Each zipFile In zipList
                            ' zipLastFile and zipEmailSent are set before the Try, so the Catch
                            ' knows which zip failed and whether its mail had already gone out.
                            zipLastFile = zipFile
                            Dim zipEmailSent As Boolean = False
                            Try

                            ' Headers are matched to the zip by exact string comparison with the
                            ' full path that Directory.GetFiles returned, so AttachmentZipFileName
                            ' must hold the path in that same form.
                            Dim myAcEInvoiceEmailScheduleM_ZipFileList = MyAcEInvoiceEmailScheduleMList.Where(Function(x) x.AttachmentZipFileName = zipFile).ToList

                            ' Distinct document dates in yyyyMMdd form are sorted and joined by
                            ' underscores. Fixed-width year-month-day text sorts in date order, so
                            ' three headers dated D2, D1, D2 give D1_D2.
                            Dim strEInvoiceDateConcat As String = String.Join("_",
                                                                              myAcEInvoiceEmailScheduleM_ZipFileList.Select(Function(x) x.EInvoiceDate.ToString("yyyyMMdd")).Distinct().OrderBy(Function(x) x))

                            DoAddLog(String.Format("  Sending email [{0}/{1}...", zipIndex, zipMaxFile))
                            ' The sending manager is always built from the first header of the
                            ' whole list and switched to consolidated custom-script mode; only the
                            ' zip path and the date string change from one zip to the next.
                            Dim myEmailScheduleManager As New SmartEInvoiceEmailScheduleManager(MyAcEInvoiceEmailScheduleMList(0), myConnection)
                            myEmailScheduleManager.IsCustomScript = True
                            myEmailScheduleManager.IsCustomScriptEnableConsoEmail = True
                            myEmailScheduleManager.strEInvoiceDateConcat = strEInvoiceDateConcat

                            If myAcEInvoiceEmailScheduleM_ZipFileList.Count > 0 Then
                                enableSendEmptyDataEmail = myAcEInvoiceEmailScheduleM_ZipFileList.Any(Function(x) dictEnableSendEmptyData(x))
                                emailReportContainData = myAcEInvoiceEmailScheduleM_ZipFileList.Any(Function(x) dictReportContainData(x))
                            End If
                            ' True selects consolidated sending, with zipFile as the attachment.
                            myEmailScheduleManager.DoReport_SendEmail(enableSendEmptyDataEmail, emailReportContainData, True, zipFile)
                            ' Set as soon as the send returns. From here on, a failure while
                            ' saving statuses no longer marks this zip's headers FAILED, because
                            ' the Catch filter checks this flag.
                            zipEmailSent = True

                            zipIndex += 1


                            'Update record status
                            DoAddLog("  Saving record state...")

                            ' Each header in the zip gets its own detail row updated to SUCCESS.
                            ' All of them get the zip's combined log text, since the two flags now
                            ' hold the zip-level values.
                            For Each masterEmailScheduleHeader As SmartEInvoiceEmailScheduleHeader In myAcEInvoiceEmailScheduleM_ZipFileList
                                Dim DTScheduleDetail As New DataTable
                                Dim SQL_EmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                                Using MyDataAdapter As New SqlClient.SqlDataAdapter(SQL_EmailScheduleD, myConnection)
                                    MyDataAdapter.SelectCommand.CommandType = CommandType.Text
                                    MyDataAdapter.SelectCommand.CommandTimeout = 600
                                    MyDataAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", masterEmailScheduleHeader.AcEInvoiceEmailScheduleMID)
                                    MyDataAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", masterEmailScheduleHeader.ItemNo)
                                    Dim cmb As New SqlCommandBuilder(MyDataAdapter)
                                    MyDataAdapter.Fill(DTScheduleDetail)
                                    If DTScheduleDetail.Rows.Count > 0 Then
                                        With DTScheduleDetail.Rows(0)
                                            If Not masterEmailScheduleHeader.FileNameAttachment Is Nothing Then
                                                If masterEmailScheduleHeader.FileNameAttachment.Length > 100 Then
                                                    .Item("FileNameAttachment") = masterEmailScheduleHeader.FileNameAttachment.Substring(0, 100)
                                                Else
                                                    .Item("FileNameAttachment") = masterEmailScheduleHeader.FileNameAttachment
                                                End If
                                            End If
                                            .Item("EmailSubject") = masterEmailScheduleHeader.EmailSubject
                                            .Item("EmailMessageBodyMode") = masterEmailScheduleHeader.EmailMessageBodyMode
                                            .Item("EmailMessageBodyPlainText") = masterEmailScheduleHeader.EmailMessageBodyPlainText
                                            .Item("EmailMessageBodyHTML") = masterEmailScheduleHeader.EmailMessageBodyHTML
                                            .Item("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                                            .Item("EmailProcessBy") = Me.FProcessBy

                                            If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                                .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                            Else
                                                .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                            End If

                                            .Item("EmailProcessDate") = processDate.Date
                                            .Item("EmailProcessDateTime") = processDate
                                            .Item("EmailSendStartDate") = processDate
                                            .Item("EmailSendEndDate") = Now()
                                            If enableSendEmptyDataEmail Then
                                                .Item("EmailProcessLog") = "Email sent successfully."
                                            Else
                                                If emailReportContainData Then
                                                    .Item("EmailProcessLog") = "Email sent successfully."
                                                Else
                                                    .Item("EmailProcessLog") = "No email sent due to empty data."
                                                End If
                                            End If

                                            .Item("EmailRetrySendCount") = 0
                                            .Item("AcEmailBatchID") = masterEmailScheduleHeader.FileBatchID
                                        End With
                                        MyDataAdapter.Update(DTScheduleDetail)
                                    End If
                                End Using

                            Next

                    Catch ex As Exception
                        ' A failure here is logged and affects only the current zip; the loop goes
                        ' on with the next file.
                        DoAddLog(ex.Message)

                        SyncErrorLog.AppendLine(ex.Message)

                        'Update record status[failed]
                        Dim myAcEInvoiceEmailScheduleM_ZipFileList = MyAcEInvoiceEmailScheduleMList.Where(Function(x) Not zipEmailSent AndAlso x.AttachmentZipFileName = zipLastFile).ToList

                        For Each itemHeader In myAcEInvoiceEmailScheduleM_ZipFileList
                            Dim DTScheduleDetail As New DataTable
                            Dim SQL_EmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                            Using MyDataAdapter As New SqlClient.SqlDataAdapter(SQL_EmailScheduleD, myConnection)
                                MyDataAdapter.SelectCommand.CommandType = CommandType.Text
                                MyDataAdapter.SelectCommand.CommandTimeout = 600
                                MyDataAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", itemHeader.AcEInvoiceEmailScheduleMID)
                                MyDataAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", itemHeader.ItemNo)
                                Dim cmb As New SqlCommandBuilder(MyDataAdapter)
                                MyDataAdapter.Fill(DTScheduleDetail)
                                If DTScheduleDetail.Rows.Count > 0 Then
                                    With DTScheduleDetail.Rows(0)
                                        If Not itemHeader.FileNameAttachment Is Nothing Then
                                            If itemHeader.FileNameAttachment.Length > 100 Then
                                                .Item("FileNameAttachment") = itemHeader.FileNameAttachment.Substring(0, 100)
                                            Else
                                                .Item("FileNameAttachment") = itemHeader.FileNameAttachment
                                            End If
                                        End If
                                        .Item("EmailSubject") = itemHeader.EmailSubject
                                        .Item("EmailMessageBodyMode") = itemHeader.EmailMessageBodyMode
                                        .Item("EmailMessageBodyPlainText") = itemHeader.EmailMessageBodyPlainText
                                        .Item("EmailMessageBodyHTML") = itemHeader.EmailMessageBodyHTML
                                        .Item("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                                        .Item("EmailProcessBy") = Me.FProcessBy

                                        If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                            .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                        Else
                                            .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                        End If

                                        .Item("EmailProcessDate") = processDate.Date
                                        .Item("EmailProcessDateTime") = processDate
                                        .Item("EmailSendStartDate") = processDate
                                        .Item("EmailSendEndDate") = Now()
                                        .Item("EmailProcessLog") = String.Format("Process failed. {0}", ex.Message)
                                        ' Same retry rule as the single-mail pass: the stored
                                        ' count plus one.
                                        .Item("EmailRetrySendCount") = Convert.ToInt32(.Item("EmailRetrySendCount")) + 1
                                        .Item("AcEmailBatchID") = itemHeader.FileBatchID

                                    End With
                                    MyDataAdapter.Update(DTScheduleDetail)
                                End If
                            End Using
                        Next
                    End Try
                        Next
                        'Email Sent
                        DoAddLog("  Process completed.")
                End If

            End If

        Catch ex As Exception
            ' Reached for failures in loading the list, in a manager constructor, in
            ' CreateZipBySize, in listing the folder, or in a status update inside a Catch; the
            ' run is then marked Failed.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            myConnection.Close()
            Me.lblProgress.Text = "-"
        End Try

        Return result

    End Function

#End Region

    ''' <summary>
    ''' Generation pass. After the base work, it reads the active tasks for this task ID, lists each
    ''' task's documents and saves one schedule per document, then runs a send pass. Any exception,
    ''' including a failed save, stops all remaining documents and tasks, marks the run Failed and
    ''' writes a task-log entry; schedules already saved stay in place. The send pass runs
    ''' afterwards either way.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()

        ' A new connection replaces the class field on each run. The task and document queries use
        ' it, while saves open their own.
        FmyConnection = New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)

        Try
            ' An open failure is logged here. The commands below still run against this
            ' connection, and any resulting error surfaces in the outer Catch.
            FmyConnection.Open()
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
        End Try

        ' The run start time with milliseconds, passed as the first task-log argument when the run
        ' fails.
        Dim logID As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim logCallMID As Integer = 1
        Dim logNotCompleted As Boolean = False
        Dim logException As String = String.Empty
        Dim logProcessStart As DateTime = Now
        Dim logProcessEnd As DateTime = Now
        Dim logAcClientTaskMID As String = String.Empty
        Dim logAcClientTaskDID As String = String.Empty
        Dim logTotalSent As Integer = 0
        Dim logTotalFailed As Integer = 0

        Dim IsCustomScriptEnableConsoEmail As Boolean = False
        Dim ConsoCustomMailTo As Boolean = False
        Dim EnableCustomMailTo As Boolean = False

        Dim strCustomMailTo As String = String.Empty
        Dim strCustomFileName As String = String.Empty
        ' Stays Nothing unless a custom script is present. It is read only in consolidated mode,
        ' which also depends on the script.
        Dim strCustomFilePath As String = Nothing

        pbarMaster.Properties.Maximum = 0
        pbarMaster.Position = 0

        ' new protocol methodology
        Dim MyEInvoiceRestApiManager As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try

            ' Script settings are read as XML values. Boolean.TryParse accepts only True or False,
            ' in any letter case, so a value such as Y or 1 leaves a flag False. Any non-empty
            ' script turns on EnableCustomMailTo, which is sent as IsCustomEmailTask Y.
            If Not String.IsNullOrEmpty(CustomScript) Then
                Boolean.TryParse(GetXmlValue(CustomScript, "ConsolidateEmail"), IsCustomScriptEnableConsoEmail)
                Boolean.TryParse(GetXmlValue(CustomScript, "IsCustomize_MailTo"), ConsoCustomMailTo)
                strCustomMailTo = GetXmlValue(CustomScript, "Customize_MailTo")
                strCustomFileName = GetXmlValue(CustomScript, "CustomFileName")
                ' The per-run folder sits under Email\Schedule\EInvoice\<report object> and is
                ' named after the start time in yyyyMMddHHmmss form, so each consolidated run
                ' writes its PDFs and zips into a folder of its own.
                strCustomFilePath = $"{String.Format("{0}\Email\Schedule\EInvoice\{1}", Application.StartupPath, FReportObjectID)}\{Now.ToString("yyyyMMddHHmmss")}"
                EnableCustomMailTo = True
            End If

            Dim MyCommand As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTask @AcEInvoiceTaskMID#s, @DocumentType#s, @AcCompanyID#s, @LastSyncDate#t")

            MyCommand.SetParameter("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString, True)
            MyCommand.SetParameter("DocumentType", Me.FDocumentType, True)
            MyCommand.SetParameter("AcCompanyID", Me.AcCompanyID, True)
            ' GetLastSyncDateByType supplies the last-sync date to both the task query and the
            ' document query.
            MyCommand.SetParameter("LastSyncDate", GetLastSyncDateByType())

            Dim DT_Master_4_09_Ext As DataTable = MyCommand.ExecuteDataTable(Me.FmyConnection)

            Dim masterProcessCount As Integer = DT_Master_4_09_Ext.Rows.Count
            Dim masterCurrentCount As Integer = 0

            ' For each task row, the email settings, CC and BCC, report format, user and message
            ' texts are read once and reused for all of its documents.
            For Each DR As DataRow In DT_Master_4_09_Ext.Rows
                masterCurrentCount += 1

                Dim AcEInvoiceEmailMID As String = DR("AcEInvoiceEmailMID").ToString
                Dim AcEInvoiceTaskMID As String = DR("AcEInvoiceTaskMID").ToString
                ' The project comes from this task object, not from the task row.
                Dim AcEInvoiceProjectMID As String = Me.AcEInvoiceProjectMID
                Dim AcCompanyEmailSettingID As String = DR("AcCompanyEmailSettingID").ToString
                Dim AcCompanyEmailMessageID As String = DR("AcCompanyEmailMessageID").ToString
                Dim Email_TO As String = String.Empty 'parsed per document below
                Dim Email_CC As String = DR("Email_CC").ToString
                Dim Email_BCC As String = DR("Email_BCC").ToString
                Dim AcObjectID As String = DR("AcObjectID").ToString
                Dim AcReportFormatID As String = DR("AcReportFormatID").ToString
                Dim ReportTitle As String = DR("ReportTitle").ToString
                ' Schedule dates are today's date with no time part, so the generated detail is
                ' scheduled at midnight of the run day.
                Dim ScheduleDateFrom As Date = Today
                Dim ScheduleDateTo As Date = Today
                Dim AcUserID As String = DR("AcUserID").ToString
                Dim CurrentProcessBy As String = Me.FProcessBy
                Dim CurrentDateTime As DateTime = Now
                Dim EmailSubject As String = DR("EmailSubject").ToString
                Dim EmailMessageBodyMode As String = DR("EmailMessageBodyMode").ToString
                Dim EmailMessageBodyPlainText As String = DR("EmailMessageBodyPlainText").ToString
                Dim EmailMessageBodyHTML As String = DR("EmailMessageBodyHTML").ToString

                lblProgress.Text = String.Format("Process activate tasks: {0}...[{1}/{2}]", AcEInvoiceTaskMID, masterCurrentCount.ToString, masterProcessCount.ToString)
                DoAddLog(lblProgress.Text)

                Dim MyCommand2 As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTaskDocument @AcEInvoiceTaskMID#s, @DocumentType#s, @AcEInvoiceEmailMID#s, @AcCompanyID#s, @LastSyncDate#t, @IsCustomEmailTask#s")

                MyCommand2.SetParameter("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString, True)
                MyCommand2.SetParameter("DocumentType", Me.FDocumentType, True)
                MyCommand2.SetParameter("AcEInvoiceEmailMID", AcEInvoiceEmailMID, True)
                MyCommand2.SetParameter("AcCompanyID", Me.AcCompanyID, True)
                MyCommand2.SetParameter("LastSyncDate", GetLastSyncDateByType())
                MyCommand2.SetParameter("IsCustomEmailTask", IIf(EnableCustomMailTo, "Y", "N"))

                Dim DTDocumentList As DataTable = MyCommand2.ExecuteDataTable(Me.FmyConnection)

                Dim ProgressCounter As Integer = 0
                Dim ProgressMaximum As Integer = DTDocumentList.Rows.Count

                ' The progress bar is reset for each task and counts that task's documents.
                pbarMaster.Properties.Maximum = ProgressMaximum
                pbarMaster.Position = 0
                Application.DoEvents()

                For Each R As DataRow In DTDocumentList.Rows
                    ProgressCounter += 1
                    Dim DocumentSource As String = R("DocumentSource").ToString
                    Dim DocumentType As String = R("DocumentType").ToString
                    Dim DocumentNumber As String = R("DocumentNumber").ToString
                    Dim AcLocationID As String = R("AcLocationID").ToString
                    Dim DocumentDate As DateTime = Convert.ToDateTime(R("DocumentDate"))
                    Dim DocumentCardID As String = R("DocumentCardID").ToString
                    Dim ReferenceNumber As String = R("ReferenceNumber").ToString

                    ' With IsCustomize_MailTo true in the script, every document goes to the
                    ' script's Customize_MailTo list. Otherwise the buyer's registered e-invoice
                    ' emails are split on commas and semicolons, trimmed, stripped of empty
                    ' entries and joined with commas, so the text ' a; b,,c ' becomes 'a,b,c'. A
                    ' blank buyer value yields an empty TO list.
                    If ConsoCustomMailTo Then
                        Email_TO = strCustomMailTo
                    Else
                        Dim Email_TO_Arr = R("EInvoiceRegEmail_Buyer").ToString.Split(New Char() {","c, ";"c})
                        Email_TO = String.Join(",", Email_TO_Arr.Select(Function(s) s.Trim).Where(Function(s) s.Length > 0).ToArray)
                    End If

                    lblProgress.Text = String.Format("  Generate scheduled email for Document: {0}...[{1}/{2}]", DocumentNumber, ProgressCounter.ToString, ProgressMaximum.ToString)
                    DoAddLog(lblProgress.Text)

                    pbarMaster.Position += 1
                    Application.DoEvents()

                    'Compose master and detail for email schedule
                    Dim MyAcEInvoiceEmailScheduleM As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM
                    With MyAcEInvoiceEmailScheduleM
                        ' Each document gets a new GUID as header ID, which the detail and every
                        ' report-query row then carry.
                        .AcEInvoiceEmailScheduleMID = Guid.NewGuid.ToString
                        ' The task row's AcEInvoiceEmailMID links the schedule header to its
                        ' email setup.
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
                        .AcCompanyID = Me.AcCompanyID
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
                        ' Create and edit fields use FProcessBy and the time this document's loop
                        ' step started.
                        .CreateBy = CurrentProcessBy
                        .CreateDate = CurrentDateTime
                        .EditBy = CurrentProcessBy
                        .EditDate = CurrentDateTime
                        .Stamp = 0
                    End With

                    Dim MyAcEInvoiceEmailScheduleDList As New List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD)
                    Dim MyAcEInvoiceEmailScheduleD As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD

                    ' The default output folder is Email\Schedule\EInvoice\<report object> under
                    ' the application's startup folder. Consolidated mode swaps in the timestamped
                    ' per-run folder, so all of the run's files sit together for zipping.
                    Dim strFilePath As String = String.Format("{0}\Email\Schedule\EInvoice\{1}", Application.StartupPath, FReportObjectID)
                    Dim strFileExt As String = ".pdf"
                    Dim strFileName As String = String.Empty

                    ' Without CustomFileName, the file name is ReportTitle, with the document number
                    ' added in consolidated mode. With a CustomFileName, the document
                    ' type and number are merged into the template.
                    If String.IsNullOrEmpty(strCustomFileName) Then
                        strFileName = SmartLib.DoFileNameAutoCorrection(If(IsCustomScriptEnableConsoEmail, String.Format("{0}_{1}", ReportTitle, DocumentNumber), ReportTitle))
                    Else
                        strFileName = SmartLib.DoFileNameAutoCorrection(DoFileNameByMergeToken(DocumentType, DocumentNumber, strCustomFileName))
                    End If

                    If IsCustomScriptEnableConsoEmail Then
                        strFilePath = strCustomFilePath
                    End If

                    Dim FileLoc As String = String.Format("{0}\{1}{2}", strFilePath, strFileName, strFileExt)

                    ' Created if missing; CreateDirectory also creates any missing parent folders
                    ' of the path.
                    If Not Directory.Exists(strFilePath) Then
                        Directory.CreateDirectory(strFilePath)
                    End If

                    With MyAcEInvoiceEmailScheduleD
                        .AcEInvoiceEmailScheduleDID = Guid.NewGuid.ToString
                        .AcEInvoiceEmailScheduleMID = MyAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                        ' Each document gets exactly one detail, with ItemNo 1.
                        ' DoGenerate_AcEInvoiceEmailScheduleDReportQuery copies this ItemNo onto
                        ' every report-query row, and the send passes look detail rows up by MID
                        ' and ItemNo.
                        .ItemNo = 1
                        .ItemDisplaySeq = 1
                        .AcCompanyID = MyAcEInvoiceEmailScheduleM.AcCompanyID
                        .ScheduleDate = MyAcEInvoiceEmailScheduleM.ScheduleDateFrom
                        .ScheduleDateTime = MyAcEInvoiceEmailScheduleM.ScheduleDateFrom

                        ' All three report dates are the document date, which the procedures
                        ' receive as DateFrom and DateTo.
                        .Report_AsAtDate = DocumentDate
                        .Report_DateFrom = DocumentDate
                        .Report_DateTo = DocumentDate

                        .FileAttachment = Nothing
                        ' Only the name is stored here; the consolidated pass later builds the
                        ' file under this name.
                        .FileNameAttachment = $"{strFileName}{strFileExt}"
                        .FileIsPasswordProtected = "N"
                        .FilePassword = String.Empty

                        .EmailSubject = EmailSubject
                        .EmailMessageBodyMode = EmailMessageBodyMode
                        .EmailMessageBodyPlainText = EmailMessageBodyPlainText
                        .EmailMessageBodyHTML = EmailMessageBodyHTML

                        ' New details start as SCHEDULED, with empty process fields and a retry
                        ' count of zero.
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
                        .CreateBy = MyAcEInvoiceEmailScheduleM.CreateBy
                        .CreateDate = MyAcEInvoiceEmailScheduleM.CreateDate
                        .EditBy = MyAcEInvoiceEmailScheduleM.EditBy
                        .EditDate = MyAcEInvoiceEmailScheduleM.EditDate
                        .Stamp = MyAcEInvoiceEmailScheduleM.Stamp
                        ' Saved as N; the send passes read this column back from the pending rows
                        ' to choose their empty-data log text.
                        .EnableEmailSendWithEmptyData = "N"
                    End With
                    MyAcEInvoiceEmailScheduleDList.Add(MyAcEInvoiceEmailScheduleD)

                    'Compose sub table for schedule email
                    Dim MyAcEInvoiceEmailScheduleDReportQueryList As New List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)
                    ' Report queries are built after the detail is composed, because they take its
                    ' MID, ItemNo and report dates.
                    DoGenerate_AcEInvoiceEmailScheduleDReportQuery(MyAcEInvoiceEmailScheduleDReportQueryList, MyAcEInvoiceEmailScheduleD, MyAcEInvoiceEmailScheduleM)
                    Dim resultError As String = String.Empty
                    ' A failed save is turned into an exception. It jumps to the Catch below and
                    ' ends generation for every remaining document and task.
                    If Not DoSaveToDatabase(MyAcEInvoiceEmailScheduleM, MyAcEInvoiceEmailScheduleDList, MyAcEInvoiceEmailScheduleDReportQueryList, resultError) Then
                        Throw New Exception("Failed to save to database. " + resultError)
                    End If

                    lblProgress.Text = String.Format("    Generated scheduled email for Document saved to database.")
                    DoAddLog(lblProgress.Text)

                Next
            Next

            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0
            lblProgress.Text = "Process completed."
            Application.DoEvents()
            ' Success is set only when every task and document finished without an exception.
            SyncStatus = SyncStatusEnum.Success
        Catch ex As Exception
            logNotCompleted = False
            logException = ex.Message

            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()

            'Save fail log to task log
            logProcessEnd = Now
            ' The elapsed time from run start to failure, rounded to whole milliseconds, goes into
            ' the task log with the error message; a run that finishes without an exception writes
            ' no task-log entry here.
            Dim result As TimeSpan = logProcessEnd - logProcessStart
            Me.AddToTaskLog(logID,
                            logCallMID,
                            logNotCompleted,
                            logException,
                            String.Empty,
                            String.Empty,
                            String.Empty,
                            String.Empty,
                            0,
                            String.Empty,
                            String.Empty,
                            logProcessStart,
                            logProcessEnd,
                            Convert.ToInt64(result.TotalMilliseconds)
                            )
        End Try

        ' Closing errors are ignored, so the send pass below still runs.
        Try
            FmyConnection.Close()
        Catch ex As Exception

        End Try

        ' The send pass runs after generation even when generation failed, so schedules already
        ' saved are still offered to the pending query. Consolidated mode comes from the script's
        ' ConsolidateEmail value and uses strCustomFilePath, which is set only when a script was
        ' read.
        If IsCustomScriptEnableConsoEmail Then
            DoSendScheduledEInvoiceEmail_Consolidated(strCustomFilePath)
        Else
            DoSendScheduledEInvoiceEmail()
        End If

    End Sub

End Class

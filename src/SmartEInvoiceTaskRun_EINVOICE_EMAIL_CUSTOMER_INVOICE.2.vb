' Generates scheduled e-invoice emails for customer invoices and then sends the ones that are
' pending. DoSyncData runs the base sync and reads the active email tasks for this task ID and
' document type. For each matching invoice it builds one schedule header, one detail row and a set
' of report query rows, which DoGenerate_AcEInvoiceEmailScheduleDReportQuery fills and
' DoSaveToDatabase inserts. After generation ends, whether it succeeded or failed,
' DoSendScheduledEInvoiceEmail reloads the pending schedules, reruns their stored queries, builds
' and mails each report and writes the outcome back to the detail row. Both stages report through
' the same progress bar, label and SyncErrorLog.
Imports DevExpress.Data.Helpers
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSpreadsheet.Services
Imports ValbeRo.SmartAssemblyManager
Imports ValbeRo.SmartLib
Imports ValbeRo.SmartStockLib
Imports ValbeRo.SmartStockLib.SmartStockProfile
Imports ValbeRo.SmartStockLib.SmartStockProfile.SmartStockBalanceManager
Imports ValbeRo.SmartTaskRun
Imports ValbeRo.StimulsoftLib.SerializeMasterDetailDataContainer
Imports FlexCel.Core
Imports Newtonsoft.Json
Imports Stimulsoft.System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Http
Imports System.Text

''' <summary>
''' Overrides DoSyncData so the base sync runs first, then schedule generation, then sending.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_INVOICE
    Inherits SmartEInvoiceTaskBase

    ''' <summary>
    ''' Connection for the generation queries in DoSyncData. Each run replaces it with a new
    ''' connection and closes it at the end, so the instance created here is never opened.
    ''' </summary>
    Private FmyConnection As New SqlConnection

    ''' <summary>
    ''' Name of the report parameter table. DoSendScheduledEInvoiceEmail skips the data source named
    ''' by the literal "ReportParams", so the two must stay equal; otherwise the sender would treat
    ''' the parameter row as an ordinary data source.
    ''' </summary>
    Private FTableReportParams As String = "ReportParams"
    ''' <summary>
    ''' Name of the table that lists each report data source. The table only lives inside the
    ''' DataSet that is serialized into the ReportParams record.
    ''' </summary>
    Private FTableReportDataSource As String = "ReportDataSource"
    ''' <summary>
    ''' Report object key. It is used to look up overridden stored procedure names and custom data
    ''' sources, and it is the last folder of the attachment path.
    ''' </summary>
    Private FReportObjectID As String = "ims71350AcCusInvoiceM"
    ''' <summary>
    ''' Written as CreateBy and EditBy on generated schedules, and as EmailProcessBy when an email
    ''' is processed.
    ''' </summary>
    Private FProcessBy As String = "PROCESS MANAGER"
    ''' <summary>
    ''' Document type filter passed to the task query, the document query and the pending-email
    ''' query of this runner.
    ''' </summary>
    Private FDocumentType As String = "Customer Invoice"

    Public Overloads Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Sub New()

        ' Task ID for this runner. Its enum name, through ToString, is the key sent to the task,
        ' document and pending-email procedures.
        AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_INVOICE

    End Sub

    ''' <summary>
    ''' Inserts one schedule header, its detail rows and their report query rows. Returns True when
    ''' all three Update calls finish. On any exception it returns False and puts the message in
    ''' paramError. The ByRef parameters are only read here, never reassigned.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcEInvoiceEmailScheduleM As SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM, ByRef paramMyAcEInvoiceEmailScheduleD As List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD), ByRef paramMyAcEInvoiceEmailScheduleDReportQuery As List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery), ByRef paramError As String) As Boolean
        Dim bolRet As Boolean = False
        Dim strSQLM As String = String.Empty
        Dim strSQLD As String = String.Empty
        Dim strSQLQ As String = String.Empty

        Try
            ' WHERE 1 = 2 returns no rows but still gives each adapter the table schema. Fill then
            ' creates matching columns, and the command builder can derive INSERT statements from
            ' that schema.
            strSQLM = "SELECT * FROM AcEInvoiceEmailScheduleM WHERE 1 = 2"
            strSQLD = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE 1 = 2"
            strSQLQ = "SELECT * FROM AcEInvoiceEmailScheduleDReportQuery WHERE 1 = 2"

            ' All three adapters share this connection. Fill and Update open and close it
            ' themselves when it is closed.
            Using MyConnectionM As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                Dim MyAdapterM As New SqlClient.SqlDataAdapter(strSQLM, MyConnectionM)
                ' The builder is never called directly. Attaching it to the adapter lets Update
                ' generate the INSERT command for rows in the Added state.
                Dim MyCommandBuilderM = New SqlClient.SqlCommandBuilder(MyAdapterM)

                Dim MyAdapterD As New SqlClient.SqlDataAdapter(strSQLD, MyConnectionM)
                Dim MyCommandBuilderD = New SqlClient.SqlCommandBuilder(MyAdapterD)

                Dim MyAdapterQ As New SqlClient.SqlDataAdapter(strSQLQ, MyConnectionM)
                Dim MyCommandBuilderQ = New SqlClient.SqlCommandBuilder(MyAdapterQ)

                Dim MyTableM As New DataTable("AcEInvoiceEmailScheduleM")
                MyAdapterM.Fill(MyTableM)

                Dim MyTableD As New DataTable("AcEInvoiceEmailScheduleD")
                MyAdapterD.Fill(MyTableD)

                Dim MyTableQ As New DataTable("AcEInvoiceEmailScheduleDReportQuery")
                MyAdapterQ.Fill(MyTableQ)

                Dim MyRowM As DataRow
                MyRowM = MyTableM.NewRow
                ' Column names must match the table exactly. An unknown name throws, and the whole
                ' save then fails through the Catch.
                MyRowM("AcEInvoiceEmailScheduleMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                MyRowM("AcEInvoiceEmailMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailMID
                MyRowM("AcEInvoiceTaskMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceTaskMID
                MyRowM("AcEInvoiceProjectMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceProjectMID
                MyRowM("AcLocationID") = paramMyAcEInvoiceEmailScheduleM.AcLocationID
                MyRowM("DocumentSource") = paramMyAcEInvoiceEmailScheduleM.DocumentSource
                MyRowM("DocumentType") = paramMyAcEInvoiceEmailScheduleM.DocumentType
                MyRowM("DocumentDate") = paramMyAcEInvoiceEmailScheduleM.DocumentDate
                MyRowM("DocumentCardID") = paramMyAcEInvoiceEmailScheduleM.DocumentCardID
                MyRowM("DocumentNumber") = paramMyAcEInvoiceEmailScheduleM.DocumentNumber
                MyRowM("ReferenceNumber") = paramMyAcEInvoiceEmailScheduleM.ReferenceNumber
                MyRowM("IsActive") = paramMyAcEInvoiceEmailScheduleM.IsActive
                MyRowM("AcCompanyID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyID
                MyRowM("AcCompanyEmailSettingID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailSettingID
                MyRowM("AcCompanyEmailMessageID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailMessageID
                MyRowM("Email_TO") = paramMyAcEInvoiceEmailScheduleM.Email_TO
                MyRowM("Email_CC") = paramMyAcEInvoiceEmailScheduleM.Email_CC
                MyRowM("Email_BCC") = paramMyAcEInvoiceEmailScheduleM.Email_BCC
                MyRowM("AcObjectID") = paramMyAcEInvoiceEmailScheduleM.AcObjectID
                MyRowM("AcReportFormatID") = paramMyAcEInvoiceEmailScheduleM.AcReportFormatID
                MyRowM("ScheduleDateFrom") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateFrom
                MyRowM("ScheduleDateTo") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateTo
                MyRowM("AcUserID") = paramMyAcEInvoiceEmailScheduleM.AcUserID

                MyRowM("CreateBy") = paramMyAcEInvoiceEmailScheduleM.CreateBy
                MyRowM("CreateDate") = paramMyAcEInvoiceEmailScheduleM.CreateDate
                MyRowM("EditBy") = paramMyAcEInvoiceEmailScheduleM.EditBy
                MyRowM("EditDate") = paramMyAcEInvoiceEmailScheduleM.EditDate
                MyRowM("Stamp") = paramMyAcEInvoiceEmailScheduleM.Stamp
                MyTableM.Rows.Add(MyRowM)

                ' Each detail row keeps the AcEInvoiceEmailScheduleMID the caller set on the
                ' model. This method does not link details to the header itself.
                For Each MydtM In paramMyAcEInvoiceEmailScheduleD
                    Dim MyRowD As DataRow
                    MyRowD = MyTableD.NewRow

                    MyRowD("AcEInvoiceEmailScheduleDID") = MydtM.AcEInvoiceEmailScheduleDID
                    MyRowD("AcEInvoiceEmailScheduleMID") = MydtM.AcEInvoiceEmailScheduleMID
                    MyRowD("ItemNo") = MydtM.ItemNo
                    MyRowD("ItemDisplaySeq") = MydtM.ItemDisplaySeq
                    MyRowD("AcCompanyID") = MydtM.AcCompanyID
                    MyRowD("ScheduleDate") = MydtM.ScheduleDate
                    MyRowD("ScheduleDateTime") = MydtM.ScheduleDateTime
                    MyRowD("Report_AsAtDate") = MydtM.Report_AsAtDate
                    MyRowD("Report_DateFrom") = MydtM.Report_DateFrom
                    MyRowD("Report_DateTo") = MydtM.Report_DateTo
                    ' Attachment, message file and every processing timestamp are stored as DBNull
                    ' at creation, whatever the model holds. The sender fills the timestamps
                    ' later.
                    MyRowD("FileAttachment") = DBNull.Value
                    MyRowD("FileNameAttachment") = MydtM.FileNameAttachment
                    MyRowD("FileIsPasswordProtected") = MydtM.FileIsPasswordProtected
                    MyRowD("FilePassword") = MydtM.FilePassword
                    MyRowD("EmailSubject") = MydtM.EmailSubject
                    MyRowD("EmailMessageBodyMode") = MydtM.EmailMessageBodyMode
                    MyRowD("EmailMessageBodyPlainText") = MydtM.EmailMessageBodyPlainText
                    MyRowD("EmailMessageBodyHTML") = MydtM.EmailMessageBodyHTML
                    MyRowD("EmailProcessStatus") = MydtM.EmailProcessStatus
                    MyRowD("EmailProcessBy") = MydtM.EmailProcessBy
                    MyRowD("EmailProcessMethod") = MydtM.EmailProcessMethod
                    MyRowD("EmailProcessDate") = DBNull.Value
                    MyRowD("EmailProcessDateTime") = DBNull.Value
                    MyRowD("EmailSendStartDate") = DBNull.Value
                    MyRowD("EmailSendEndDate") = DBNull.Value
                    MyRowD("EmailProcessLog") = MydtM.EmailProcessLog
                    MyRowD("EmailMessageFile") = DBNull.Value
                    MyRowD("EmailRetrySendCount") = MydtM.EmailRetrySendCount
                    MyRowD("AcEmailBatchID") = MydtM.AcEmailBatchID
                    MyRowD("CreateBy") = MydtM.CreateBy
                    MyRowD("CreateDate") = MydtM.CreateDate
                    MyRowD("EditBy") = MydtM.EditBy
                    MyRowD("EditDate") = MydtM.EditDate
                    MyRowD("Stamp") = MydtM.Stamp
                    MyRowD("EnableEmailSendWithEmptyData") = MydtM.EnableEmailSendWithEmptyData
                    MyTableD.Rows.Add(MyRowD)
                Next

                ' Query rows are linked to their schedule only by the AcEInvoiceEmailScheduleMID
                ' and ItemNo the generator set on them.
                For Each MydtM In paramMyAcEInvoiceEmailScheduleDReportQuery
                    Dim MyRowQ As DataRow
                    MyRowQ = MyTableQ.NewRow

                    MyRowQ("AcEInvoiceEmailScheduleDReportQueryID") = MydtM.AcEInvoiceEmailScheduleDReportQueryID
                    MyRowQ("AcEInvoiceEmailScheduleMID") = MydtM.AcEInvoiceEmailScheduleMID
                    MyRowQ("ItemNo") = MydtM.ItemNo
                    MyRowQ("ItemDisplaySeq") = MydtM.ItemDisplaySeq
                    MyRowQ("DataSourceName") = MydtM.DataSourceName
                    MyRowQ("DataSourceQuery") = MydtM.DataSourceQuery
                    MyRowQ("DataSourceQueryPartialBinded") = MydtM.DataSourceQueryPartialBinded
                    MyRowQ("DataSourceQueryRaw") = MydtM.DataSourceQueryRaw
                    MyRowQ("DataSourceObject") = MydtM.DataSourceObject
                    MyRowQ("AcCompanyID") = MydtM.AcCompanyID
                    MyRowQ("CreateBy") = MydtM.CreateBy
                    MyRowQ("CreateDate") = MydtM.CreateDate
                    MyRowQ("EditBy") = MydtM.EditBy
                    MyRowQ("EditDate") = MydtM.EditDate
                    MyRowQ("Stamp") = MydtM.Stamp
                    MyTableQ.Rows.Add(MyRowQ)
                Next

                ' The header is written before the detail and query rows. The three Updates are
                ' separate calls, so if the second or third throws, rows inserted by the earlier
                ' ones remain.
                MyAdapterM.Update(MyTableM)
                MyAdapterD.Update(MyTableD)
                MyAdapterQ.Update(MyTableQ)
            End Using

            bolRet = True
        Catch ex As Exception
            paramError = ex.Message
            bolRet = False
        End Try

        Return bolRet
    End Function

    ''' <summary>
    ''' Builds the report query records for one schedule detail and appends them to the list passed
    ''' in. The first record is ReportParams, whose DataSourceObject holds the compressed,
    ''' serialized DataSet. One record follows for each registered data source. Every record takes
    ''' the detail's schedule ID and ItemNo and the header's company and audit fields.
    ''' </summary>
    Private Function DoGenerate_AcEInvoiceEmailScheduleDReportQuery(ByRef paramAcEInvoiceEmailScheduleDReportQueryList As List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery), paramAcEInvoiceEmailScheduleD As SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD, paramAcEInvoiceEmailScheduleM As SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM) As Boolean
        Dim bolRet As Boolean = False

        ' DataSet that is serialized into the ReportParams record. It holds the parameter table
        ' and the data source list.
        Dim MyReportDataSet As New DataSet("DSReport")
        Dim MyTableReportParams As New DataTable(FTableReportParams)
        With MyTableReportParams
            ' These four columns define the parameter row. Through the loop below they also define
            ' the output columns of the generated SELECT, so a column added here becomes a new
            ' output column.
            .Columns.Add("FilterString", GetType(String))
            .Columns.Add("DateFrom", GetType(DateTime))
            .Columns.Add("DateTo", GetType(DateTime))
            .Columns.Add("IsDuplicatedCopy", GetType(String))
        End With

        Dim MyTableRowReportParams As DataRow = MyTableReportParams.NewRow

        MyTableRowReportParams("FilterString") = String.Empty
        MyTableRowReportParams("DateFrom") = paramAcEInvoiceEmailScheduleD.Report_DateFrom
        MyTableRowReportParams("DateTo") = paramAcEInvoiceEmailScheduleD.Report_DateTo
        ' IsDuplicatedCopy is fixed to N for emailed invoices.
        MyTableRowReportParams("IsDuplicatedCopy") = "N"
        MyTableReportParams.Rows.Add(MyTableRowReportParams)

        Dim strReportParams As New StringBuilder

        '' Example of the generated query perform below:
        '' -----------------------------------------------------------
        'SELECT CAST('Y' AS VARCHAR(1)) AS IsFiltered, 
        'CAST('N' AS VARCHAR(1)) AS IsReportFiltered, 
        'CAST('D0602' AS VARCHAR(5)) AS AcRptHdrTitleID, 
        'CAST('' AS VARCHAR(50)) AS FilterString, 
        'CAST('2020-04-01' AS DATETIME) AS DateFrom, 
        'CAST('2020-04-02' AS DATETIME) AS DateTo 

        'FROM AcUtilDual
        '-------------------------------------------------

        Dim intReportParams As Integer = 1

        ' Builds a one-row SELECT over AcUtilDual from the parameter row. For the four columns it
        ' yields CAST('' AS NVARCHAR(100)) AS FilterString, then CAST('<day>' AS DATETIME) AS
        ' DateFrom and likewise DateTo, then CAST('N' AS NVARCHAR(100)) AS IsDuplicatedCopy. The
        ' counter starts at 1 and adds a comma only while it is below the column count, so the
        ' fourth column ends without one.
        If MyTableRowReportParams.Table.Columns.Count > 0 Then
            strReportParams.AppendLine("SELECT ")

            For Each cRP As DataColumn In MyTableRowReportParams.Table.Columns
                If cRP.DataType Is GetType(DateTime) Then
                    ' Dates keep only the day in yyyy-MM-dd form, so any time of day in
                    ' Report_DateFrom or Report_DateTo is dropped. A DBNull value here makes
                    ' Convert.ToDateTime throw. Nothing in this method catches that, so the
                    ' exception goes to the caller.
                    strReportParams.AppendFormat("CAST('{0}' AS DATETIME)", Convert.ToDateTime(MyTableRowReportParams(cRP)).ToString("yyyy-MM-dd"))

                ElseIf cRP.DataType Is GetType(Integer) Then
                    strReportParams.AppendFormat("CAST('{0}' AS INTEGER)", MyTableRowReportParams(cRP).ToString)

                ElseIf cRP.DataType Is GetType(Decimal) Then
                    strReportParams.AppendFormat("CAST('{0}' AS NUMERIC(18,2))", MyTableRowReportParams(cRP).ToString)

                ElseIf cRP.DataType Is GetType(String) Then
                    ' String values are cast to NVARCHAR(100), so SQL Server cuts any longer value
                    ' to 100 characters.
                    strReportParams.AppendFormat("CAST('{0}' AS NVARCHAR(100))", MyTableRowReportParams(cRP).ToString)

                Else
                    ' Column types not listed above are emitted as a plain quoted literal without
                    ' a cast.
                    strReportParams.AppendFormat("'{0}'", MyTableRowReportParams(cRP).ToString)

                End If

                strReportParams.Append(" AS ")
                strReportParams.Append(cRP.ColumnName)

                If intReportParams < MyTableRowReportParams.Table.Columns.Count Then
                    strReportParams.Append(", ")
                End If

                strReportParams.AppendLine("")
                intReportParams += 1
            Next

            strReportParams.AppendLine("FROM AcUtilDual")
        End If

        ' RegisterReportDataSource fills this table. Its rows are read back below, in order, to
        ' create one query record each.
        Dim MyTableReportDataSource As New DataTable(FTableReportDataSource)
        With MyTableReportDataSource
            .Columns.Add("ItemNo", GetType(Integer))
            .Columns.Add("DataSourceName", GetType(String))
            .Columns.Add("DataSourceQuery", GetType(String))
            .Columns.Add("DateFrom", GetType(DateTime))
            .Columns.Add("DateTo", GetType(DateTime))
            .Columns.Add("AsAtDate", GetType(DateTime))
            .Columns.Add("DataSourceQueryFullBind", GetType(String))
            .Columns.Add("DataSourceQueryRaw", GetType(String))
        End With

        ' Each pair is a report table name and the stored procedure that feeds it. The table names
        ' become the DataSourceName of each saved query. The sender checks for the exact name
        ' MasterData to decide whether the report has data.
        Dim strTBMasterData As String = "MasterData"
        Dim strSPMasterData As String = "pfims71350AcCusInvoiceM"
        Dim strTBDetailData As String = "DetailData"
        Dim strSPDetailData As String = "pfims71350AcCusInvoiceD"
        Dim strTBArticleMasterData As String = "ArticleMasterData"
        Dim strSPArticleMasterData As String = "pfims71350AcCusInvoiceDArticleMaster"
        Dim strTBArticleSummaryData As String = "ArticleSummaryData"
        Dim strSPArticleSummaryData As String = "pfims71350AcCusInvoiceDArticle"
        Dim strTBGSTSummaryData As String = "GSTSummaryData"
        Dim strSPGSTSummaryData As String = "pfims71350AcCusInvoiceMGSTSummary"

        ' When the company has custom queries enabled, each procedure name is looked up by report
        ' object and table name, with the default name above passed along. Extra custom data
        ' sources are then registered after the five built-in ones.
        Dim blnEnableCustomQuery As Boolean = SmartEInvoiceEmailScheduleManager.EnableReportCustomQuery(AcCompanyID, myDBConnection)

        If blnEnableCustomQuery = True Then
            strSPMasterData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, strTBMasterData, strSPMasterData, myDBConnection)
            strSPDetailData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, strTBDetailData, strSPDetailData, myDBConnection)
            strSPArticleMasterData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, strTBArticleMasterData, strSPArticleMasterData, myDBConnection)
            strSPArticleSummaryData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, strTBArticleSummaryData, strSPArticleSummaryData, myDBConnection)
            strSPGSTSummaryData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, strTBGSTSummaryData, strSPGSTSummaryData, myDBConnection)
        End If

        ' The same document number fills both ends of BETWEEN, so the filter targets the single
        ' invoice of this schedule. GenerateScript(False) renders the filter to text, and each
        ' procedure receives that text as @FilterCriteria.
        Dim MyCommandMasterData As New SymeTra("AcCusInvoiceMID BETWEEN @DocumentNo#s AND @DocumentNo#s")
        MyCommandMasterData.SetParameter("DocumentNo", paramAcEInvoiceEmailScheduleM.DocumentNumber, True)

        Dim strFilterCriteria As String = MyCommandMasterData.GenerateScript(False)
        ' blnLocationIsMandatory is fixed to False here. Every command below therefore sets
        ' AccessibleLocationIsFiltered to N with an empty location filter.
        Dim blnLocationIsMandatory As Boolean = False
        Dim blnIsFiltered As Boolean = True
        Dim blnAccessibleLocationIsFiltered As Boolean = True
        Dim strAccessibleLocationFilter As String = String.Empty

        ' The procedure name is wrapped in brackets with each ] doubled, which is the T-SQL escape
        ' inside a bracketed identifier: a name such as a]b becomes [a]]b]. The built-in commands
        ' and every custom one share this nine-parameter call, so a replacement procedure must
        ' accept these parameters in this order.
        Dim MySPCommandMasterData As New SymeTra("exec [" & Replace(strSPMasterData, "]", "]]") & "] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        MySPCommandMasterData.SetParameter("FilterCriteria", strFilterCriteria, True)
        MySPCommandMasterData.SetParameter("IsFiltered", "Y", True)
        MySPCommandMasterData.SetParameter("CustomerFilter", String.Empty, True)
        MySPCommandMasterData.SetParameter("CustomerIsFiltered", "N", True)

        If blnLocationIsMandatory = True Then
            MySPCommandMasterData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            MySPCommandMasterData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            MySPCommandMasterData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            MySPCommandMasterData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If

        ' In this runner the caller sets both report dates to the document date, so each procedure
        ' gets a one-day range.
        MySPCommandMasterData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        MySPCommandMasterData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        MySPCommandMasterData.SetParameter("AcCompanyID", AcCompanyID, True)

        ' The detail, article master, article summary and GST summary commands below take the same
        ' parameter values as the master command. Only the procedure name differs.
        Dim MySPCommandDetailData As New SymeTra("exec [" & Replace(strSPDetailData, "]", "]]") & "] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        MySPCommandDetailData.SetParameter("FilterCriteria", strFilterCriteria, True)
        MySPCommandDetailData.SetParameter("IsFiltered", "Y", True)
        MySPCommandDetailData.SetParameter("CustomerFilter", String.Empty, True)
        MySPCommandDetailData.SetParameter("CustomerIsFiltered", "N", True)

        If blnLocationIsMandatory = True Then
            MySPCommandDetailData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            MySPCommandDetailData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            MySPCommandDetailData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            MySPCommandDetailData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If

        MySPCommandDetailData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        MySPCommandDetailData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        MySPCommandDetailData.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim MySPCommandArticleMasterData As New SymeTra("exec [" & Replace(strSPArticleMasterData, "]", "]]") & "] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        MySPCommandArticleMasterData.SetParameter("FilterCriteria", strFilterCriteria, True)
        MySPCommandArticleMasterData.SetParameter("IsFiltered", "Y", True)
        MySPCommandArticleMasterData.SetParameter("CustomerFilter", String.Empty, True)
        MySPCommandArticleMasterData.SetParameter("CustomerIsFiltered", "N", True)

        If blnLocationIsMandatory = True Then
            MySPCommandArticleMasterData.SetParameter("AccessibleLocationFilter", "", True)
            MySPCommandArticleMasterData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            MySPCommandArticleMasterData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            MySPCommandArticleMasterData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If

        MySPCommandArticleMasterData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        MySPCommandArticleMasterData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        MySPCommandArticleMasterData.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim MySPCommandArticleSummaryData As New SymeTra("exec [" & Replace(strSPArticleSummaryData, "]", "]]") & "] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        MySPCommandArticleSummaryData.SetParameter("FilterCriteria", strFilterCriteria, True)
        MySPCommandArticleSummaryData.SetParameter("IsFiltered", "Y", True)
        MySPCommandArticleSummaryData.SetParameter("CustomerFilter", String.Empty, True)
        MySPCommandArticleSummaryData.SetParameter("CustomerIsFiltered", "N", True)

        If blnLocationIsMandatory = True Then
            MySPCommandArticleSummaryData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            MySPCommandArticleSummaryData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            MySPCommandArticleSummaryData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            MySPCommandArticleSummaryData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If

        MySPCommandArticleSummaryData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        MySPCommandArticleSummaryData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        MySPCommandArticleSummaryData.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim MySPCommandGSTSummaryData As New SymeTra("exec [" & Replace(strSPGSTSummaryData, "]", "]]") & "] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        MySPCommandGSTSummaryData.SetParameter("FilterCriteria", strFilterCriteria, True)
        MySPCommandGSTSummaryData.SetParameter("IsFiltered", "Y", True)
        MySPCommandGSTSummaryData.SetParameter("CustomerFilter", String.Empty, True)
        MySPCommandGSTSummaryData.SetParameter("CustomerIsFiltered", "N", True)

        If blnLocationIsMandatory = True Then
            MySPCommandGSTSummaryData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            MySPCommandGSTSummaryData.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            MySPCommandGSTSummaryData.SetParameter("AccessibleLocationFilter", String.Empty, True)
            MySPCommandGSTSummaryData.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If

        MySPCommandGSTSummaryData.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        MySPCommandGSTSummaryData.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        MySPCommandGSTSummaryData.SetParameter("AcCompanyID", AcCompanyID, True)

        ' Registration order fixes ItemNo 1 to 5: MasterData, DetailData, ArticleMasterData,
        ' ArticleSummaryData and GSTSummaryData. Each call passes three forms of the command (the
        ' script without date binding, the full script and the SQL property) with the report
        ' dates. Report_DateTo is passed a second time in the last position.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(MyTableReportDataSource, 1, strTBMasterData, MySPCommandMasterData.GenerateScriptWithoutDateBinding, MySPCommandMasterData.GenerateScript(False), MySPCommandMasterData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(MyTableReportDataSource, 2, strTBDetailData, MySPCommandDetailData.GenerateScriptWithoutDateBinding, MySPCommandDetailData.GenerateScript(False), MySPCommandDetailData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(MyTableReportDataSource, 3, strTBArticleMasterData, MySPCommandArticleMasterData.GenerateScriptWithoutDateBinding, MySPCommandArticleMasterData.GenerateScript(False), MySPCommandArticleMasterData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(MyTableReportDataSource, 4, strTBArticleSummaryData, MySPCommandArticleSummaryData.GenerateScriptWithoutDateBinding, MySPCommandArticleSummaryData.GenerateScript(False), MySPCommandArticleSummaryData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(MyTableReportDataSource, 5, strTBGSTSummaryData, MySPCommandGSTSummaryData.GenerateScriptWithoutDateBinding, MySPCommandGSTSummaryData.GenerateScript(False), MySPCommandGSTSummaryData.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)

        If blnEnableCustomQuery = True Then
            ' Each custom row supplies its own ItemNo, procedure name and data source name. A
            ' DBNull ItemNo makes Convert.ToInt32 throw and stops this method.
            Dim MyCustomDataSource As DataTable = SmartEInvoiceEmailScheduleManager.GetReportCustomDataSource(FReportObjectID, myDBConnection)

            For Each MydR As DataRow In MyCustomDataSource.Rows
                Dim intItemNo As Integer = Convert.ToInt32(MydR("ItemNo"))
                Dim strCustomQueryName As String = MydR("CustomQueryName").ToString
                Dim strDataSourceName As String = MydR("DataSourceName").ToString
                Dim MySPCommandCustomSource As New SymeTra("exec [" & Replace(strCustomQueryName, "]", "]]") & "] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
                With MySPCommandCustomSource
                    .SetParameter("FilterCriteria", strFilterCriteria, True)
                    .SetParameter("IsFiltered", "Y", True)
                    .SetParameter("CustomerFilter", String.Empty, True)
                    .SetParameter("CustomerIsFiltered", "N", True)

                    If blnLocationIsMandatory = True Then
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

                SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(MyTableReportDataSource, intItemNo, strDataSourceName, MySPCommandCustomSource.GenerateScriptWithoutDateBinding, MySPCommandCustomSource.GenerateScript(False), MySPCommandCustomSource.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
            Next
        End If

        MyReportDataSet.Tables.Add(MyTableReportParams)
        MyReportDataSet.Tables.Add(MyTableReportDataSource)

        Dim MyDataSerialization As New SerializeReportDataset
        MyDataSerialization.DsReport = MyReportDataSet

        Dim MyAcEInvoiceEmailScheduleDReportQuery As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery

        ' Display sequence counter. The ReportParams record takes 1 and each data source record
        ' takes the next number, so the five built-in sources give 1 to 6, and two custom sources
        ' extend the range to 8.
        Dim intAcEInvoiceEmailScheduleDReportQueryItemNo As Integer = 1

        With MyAcEInvoiceEmailScheduleDReportQuery
            .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
            .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
            .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
            .ItemDisplaySeq = intAcEInvoiceEmailScheduleDReportQueryItemNo
            .DataSourceName = FTableReportParams
            ' The parameter SELECT contains no placeholders, so the same text is stored in all
            ' three query columns.
            .DataSourceQuery = strReportParams.ToString
            .DataSourceQueryPartialBinded = strReportParams.ToString
            .DataSourceQueryRaw = strReportParams.ToString
            ' By this point the DataSet holds the finished data source list, custom sources
            ' included. It is XML-serialized, encoded as UTF-8 and compressed with
            ' SmartLib.Compress. Only the ReportParams record carries an object.
            .DataSourceObject = SmartLib.Compress(Encoding.UTF8.GetBytes(GenericXmlSerializer.SerializeObject(Of SerializeReportDataset)(MyDataSerialization)))
            .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
            .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
            .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
            .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
            .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
            .Stamp = 0
        End With

        paramAcEInvoiceEmailScheduleDReportQueryList.Add(MyAcEInvoiceEmailScheduleDReportQuery)

        Dim MyAcEInvoiceEmailScheduleDReportDataSourceQuery As New List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)
        ' The column mapping does not follow the names. The record's DataSourceQuery takes the
        ' FullBind column, DataSourceQueryPartialBinded takes the table's DataSourceQuery column,
        ' and Raw maps to Raw.
        For Each MyDR As DataRow In MyTableReportDataSource.Rows
            Dim intItemNo As Integer = Convert.ToInt32(MyDR("ItemNo"))
            Dim strDataSourceName As String = MyDR("DataSourceName").ToString
            Dim strDataSourceQuery As String = MyDR("DataSourceQuery").ToString
            Dim strDataSourceQueryFullBind As String = MyDR("DataSourceQueryFullBind").ToString
            Dim strDataSourceQueryRaw As String = MyDR("DataSourceQueryRaw").ToString

            intAcEInvoiceEmailScheduleDReportQueryItemNo += 1

            Dim MyAcEInvoiceEmailScheduleDReportDataSourceQueryItem As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery
            With MyAcEInvoiceEmailScheduleDReportDataSourceQueryItem
                .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
                .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
                .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
                .ItemDisplaySeq = intAcEInvoiceEmailScheduleDReportQueryItemNo
                .DataSourceName = strDataSourceName
                .DataSourceQuery = strDataSourceQueryFullBind
                .DataSourceQueryPartialBinded = strDataSourceQuery
                .DataSourceQueryRaw = strDataSourceQueryRaw
                .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
                .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
                .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
                .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
                .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
                .Stamp = 0
            End With

            MyAcEInvoiceEmailScheduleDReportDataSourceQuery.Add(MyAcEInvoiceEmailScheduleDReportDataSourceQueryItem)
        Next

        ' Data source records are appended after the ReportParams record, so the list reaches
        ' DoSaveToDatabase in display sequence order.
        paramAcEInvoiceEmailScheduleDReportQueryList.AddRange(MyAcEInvoiceEmailScheduleDReportDataSourceQuery)


        Return bolRet
    End Function

    ''' <summary>
    ''' Sends each pending scheduled email returned for this task, project, company and document
    ''' type. Each email goes through nine logged steps. An error inside those steps is caught per
    ''' email, recorded on the detail row as FAILED with its retry count raised, and the loop moves
    ''' on. Errors outside that inner block end the loop for all remaining emails. One connection
    ''' serves the whole run and is closed in Finally.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail() As Boolean
        Dim bolRet As Boolean
        Dim MyTable As New DataTable()

        Dim MyConnection As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            MyConnection.Open()

            ' The current time is passed as ScheduleDateTime, together with this runner's document
            ' type, the task enum name, the project and the company.
            Dim strSelectCommand As String = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
            Using SqlAdapter As New SqlDataAdapter(strSelectCommand, MyConnection)
                SqlAdapter.SelectCommand.CommandType = CommandType.Text
                ' Every command in this method uses the same 600-second timeout.
                SqlAdapter.SelectCommand.CommandTimeout = 600
                SqlAdapter.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now)
                SqlAdapter.SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                SqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString)
                SqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", AcEInvoiceProjectMID)
                SqlAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
                SqlAdapter.Fill(MyTable)
            End Using

            Dim intSyncRowCount As Integer = 0
            Dim intTotalSyncRowCount As Integer = MyTable.Rows.Count
            ' The bar's maximum is the number of pending emails. It advances by one per email,
            ' before that email is processed.
            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = intTotalSyncRowCount

            For Each MyEmailDataRow As DataRow In MyTable.Rows
                Dim strCompanyID As String = MyEmailDataRow("AcCompanyID").ToString
                Dim strAcEInvoiceEmailScheduleMID As String = MyEmailDataRow("AcEInvoiceEmailScheduleMID").ToString
                Dim dtScheduleDateTime As DateTime = Convert.ToDateTime(MyEmailDataRow("ScheduleDateTime"))
                Dim strReportTitle As String = MyEmailDataRow("ReportTitle").ToString
                Dim strDocumentNumber As String = MyEmailDataRow("DocumentNumber").ToString
                Dim strDocumentType As String = MyEmailDataRow("DocumentType").ToString
                ' Only the exact text Y enables sending with empty data. Any other value, DBNull
                ' included, gives False.
                Dim strEnableEmailSendWithEmptyData As Boolean = IIf(MyEmailDataRow("EnableEmailSendWithEmptyData").ToString = "Y", True, False)
                Dim blnIsRecordExist As Boolean = False
                ' Captured before processing. EmailProcessDate, EmailProcessDateTime and
                ' EmailSendStartDate record when this email started, while EmailSendEndDate takes
                ' the time of the status update.
                Dim dtProcessDateTime As DateTime = Now

                intSyncRowCount += 1

                lblProgress.Text = String.Format("Sending scheduled email: {0} scheduled on {1} for report [{2}]...[{3}/{4}]", strAcEInvoiceEmailScheduleMID, dtScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"), strReportTitle, intSyncRowCount.ToString, intTotalSyncRowCount.ToString)
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1

                ' DoEvents lets the form repaint the label and bar while this loop runs.
                Application.DoEvents()

                ' The manager is built from the pending row and holds the EmailHeader and data
                ' that every later step uses. It is created outside the inner Try, so a failure
                ' here goes to the outer Catch and stops the run.
                Dim myEmailScheduleManager As New SmartEInvoiceEmailScheduleManager(MyEmailDataRow)

                Try
                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", strDocumentNumber, strDocumentType))

                    DoAddLog("  Preparing email data sources...[1/9]")
                    'Build report data sources for the scheduled email
                    '-------------------------------------------------
                    Dim MyEmailDataSourceTable As New DataTable
                    ' Loads the query records saved at generation time for this schedule and
                    ' ItemNo.
                    Dim strSelectCommandEmailDataSource As String = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Using SqlAdapterEmailDataSource As New SqlDataAdapter(strSelectCommandEmailDataSource, MyConnection)
                        SqlAdapterEmailDataSource.SelectCommand.CommandType = CommandType.Text
                        SqlAdapterEmailDataSource.SelectCommand.CommandTimeout = 600
                        SqlAdapterEmailDataSource.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        SqlAdapterEmailDataSource.SelectCommand.Parameters.AddWithValue("ItemNo", myEmailScheduleManager.EmailHeader.ItemNo)
                        SqlAdapterEmailDataSource.SelectCommand.Parameters.AddWithValue("AcCompanyID", myEmailScheduleManager.EmailHeader.AcCompanyID)
                        SqlAdapterEmailDataSource.Fill(MyEmailDataSourceTable)
                    End Using

                    myEmailScheduleManager.DoAddEmailReportDataSources(MyEmailDataSourceTable)

                    DoAddLog("  Preparing report dataset (Company Profile)...[2/9]")
                    '[Dataset]: Company Profile
                    '--------------------------
                    Dim strSelectCmdCompanyProfile = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim MyTableCompanyProfile As New DataTable()
                    Using MyAdapter As New Data.SqlClient.SqlDataAdapter(strSelectCmdCompanyProfile, MyConnection)
                        MyAdapter.SelectCommand.CommandType = CommandType.Text
                        MyAdapter.SelectCommand.CommandTimeout = 600
                        MyAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", myEmailScheduleManager.EmailHeader.AcCompanyID)
                        MyAdapter.Fill(MyTableCompanyProfile)
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[3/9]")
                    '[Dataset]: User Profile
                    '-----------------------
                    Dim strSelectCmdUserProfile = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim MyTableUserProfile As New DataTable()
                    Using MyAdapter As New Data.SqlClient.SqlDataAdapter(strSelectCmdUserProfile, MyConnection)
                        MyAdapter.SelectCommand.CommandType = CommandType.Text
                        MyAdapter.SelectCommand.CommandTimeout = 600
                        MyAdapter.SelectCommand.Parameters.AddWithValue("AcUserID", myEmailScheduleManager.EmailHeader.AcUserID)
                        MyAdapter.Fill(MyTableUserProfile)
                    End Using

                    ' The profiles are added only after both queries finish, under the names
                    ' Company Profile and User Profile.
                    myEmailScheduleManager.DoAddReportData_CompanyProfile(MyTableCompanyProfile, "Company Profile")
                    myEmailScheduleManager.DoAddReportData_UserProfile(MyTableUserProfile, "User Profile")

                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/9]")
                    '[Dataset]: ReportParams
                    '-----------------------
                    myEmailScheduleManager.DoAddReportData_ReportParams()

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/9]")

                    ' Becomes True only when the MasterData source returns at least one row. Other
                    ' sources never change it, so an invoice with empty MasterData counts as
                    ' having no data even if the detail sources return rows.
                    Dim blnIsReportData As Boolean = False

                    Dim idx As Integer = 1
                    For Each RptDS As SmartEInvoiceEmailScheduleReportDataSource In myEmailScheduleManager.EmailReportDataSource
                        ' The ReportParams record is skipped here; report parameters were already
                        ' added in step 4.
                        If RptDS.DataSourceName.Equals("ReportParams") = False Then
                            Dim MyTableReportDataSource As New DataTable
                            Dim strRptDSSelectCommand As String = RptDS.DataSourceQuery

                            ' The stored query text runs as is, without parameters, on the shared
                            ' connection. Any SQL error goes to the per-email Catch.
                            Using SqlAdapterRptDS As New SqlDataAdapter(strRptDSSelectCommand, MyConnection)
                                SqlAdapterRptDS.SelectCommand.CommandType = CommandType.Text
                                SqlAdapterRptDS.SelectCommand.CommandTimeout = 600
                                SqlAdapterRptDS.Fill(MyTableReportDataSource)
                            End Using

                            If RptDS.DataSourceName.Equals("MasterData") = True Then
                                If MyTableReportDataSource.Rows.Count > 0 Then
                                    blnIsReportData = True
                                End If
                            End If

                            ' Each result table is added under its data source name.
                            myEmailScheduleManager.DoAddReportData(MyTableReportDataSource, RptDS.DataSourceName)
                        End If
                    Next

                    DoAddLog("  Preparing report...[6/9]")
                    ' The report is built from everything added in steps 2 to 5, before the email
                    ' step.
                    myEmailScheduleManager.DoReport_Build()

                    DoAddLog("  Sending email...[7/9]")
                    ' The manager receives both flags. The status update below uses the same two
                    ' flags to choose its log text.
                    myEmailScheduleManager.DoReport_SendEmail(strEnableEmailSendWithEmptyData, blnIsReportData)

                    DoAddLog("  Saving record state...[8/9]")
                    'Update the EmailProcessStatus of AcEInvoiceEmailScheduleD
                    '---------------------------------------------------------
                    Dim MyTableD As New DataTable
                    ' Reloads the detail row by schedule ID and ItemNo. SqlCommandBuilder derives
                    ' the UPDATE from this SELECT, which requires the table's primary key to be
                    ' among the returned columns.
                    Dim strSelectCommandD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using SqlAdapter As New SqlDataAdapter(strSelectCommandD, MyConnection)
                        SqlAdapter.SelectCommand.CommandType = CommandType.Text
                        SqlAdapter.SelectCommand.CommandTimeout = 600
                        SqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        SqlAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", myEmailScheduleManager.EmailHeader.ItemNo)

                        Dim cmdBuilder = New SqlCommandBuilder(SqlAdapter)
                        SqlAdapter.Fill(MyTableD)

                        ' If no detail row is found, nothing is written and the loop continues
                        ' with the next email.
                        If MyTableD.Rows.Count > 0 Then
                            With MyTableD.Rows(0)
                                If Not myEmailScheduleManager.EmailHeader.FileNameAttachment Is Nothing Then
                                    ' Names longer than 100 characters are cut to their first 100;
                                    ' for example, a 130-character name keeps characters 1 to 100.
                                    ' A Nothing name leaves the column as it was.
                                    If myEmailScheduleManager.EmailHeader.FileNameAttachment.Length() > 100 Then
                                        .Item("FileNameAttachment") = myEmailScheduleManager.EmailHeader.FileNameAttachment.Substring(0, 100)
                                    Else
                                        .Item("FileNameAttachment") = myEmailScheduleManager.EmailHeader.FileNameAttachment
                                    End If
                                End If

                                .Item("EmailSubject") = myEmailScheduleManager.EmailHeader.EmailSubject
                                .Item("EmailMessageBodyMode") = myEmailScheduleManager.EmailHeader.EmailMessageBodyMode
                                .Item("EmailMessageBodyPlainText") = myEmailScheduleManager.EmailHeader.EmailMessageBodyPlainText
                                .Item("EmailMessageBodyHTML") = myEmailScheduleManager.EmailHeader.EmailMessageBodyHTML
                                ' Status is SUCCESS even when nothing was sent because of empty
                                ' data. Only EmailProcessLog tells the two cases apart.
                                .Item("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                                .Item("EmailProcessBy") = FProcessBy
                                ' An Auto trigger records AUTO. Any other trigger method records
                                ' MANUAL.
                                If Me.SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                    .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                Else
                                    .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                End If
                                .Item("EmailProcessDate") = dtProcessDateTime.Date
                                .Item("EmailProcessDateTime") = dtProcessDateTime
                                .Item("EmailSendStartDate") = dtProcessDateTime
                                .Item("EmailSendEndDate") = Now
                                ' If MasterData returned rows, the success text is logged whatever
                                ' the flag says. If MasterData is empty and
                                ' EnableEmailSendWithEmptyData is not Y, the log reads "No email
                                ' sent due to empty data."
                                If blnIsReportData = True Then
                                    .Item("EmailProcessLog") = "Email sent successfully."
                                ElseIf strEnableEmailSendWithEmptyData = True Then
                                    .Item("EmailProcessLog") = "Email sent successfully."
                                Else
                                    .Item("EmailProcessLog") = "No email sent due to empty data."
                                End If
                                ' A successful pass resets the retry count to 0.
                                .Item("EmailRetrySendCount") = 0
                                ' The batch ID is read from the manager's FileBatchID after
                                ' DoReport_SendEmail has run.
                                .Item("AcEmailBatchID") = myEmailScheduleManager.EmailHeader.FileBatchID
                            End With

                            SqlAdapter.Update(MyTableD)
                        End If
                    End Using

                    DoAddLog("  Process completed.[9/9]")
                Catch ex As Exception
                    ' The message goes to the log and to SyncErrorLog. SyncStatus is not changed
                    ' by a single email's failure.
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)

                    'Update the EmailProcessStatus of AcEInvoiceEmailScheduleD
                    '---------------------------------------------------------
                    Dim MyTableD As New DataTable
                    ' Same reload as on the success path. If this update throws, the exception
                    ' leaves the inner Catch and the outer Catch ends the run.
                    Dim strSelectCommandD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using SqlAdapter As New SqlDataAdapter(strSelectCommandD, MyConnection)
                        SqlAdapter.SelectCommand.CommandType = CommandType.Text
                        SqlAdapter.SelectCommand.CommandTimeout = 600
                        SqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        SqlAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", myEmailScheduleManager.EmailHeader.ItemNo)

                        Dim cmdBuilder = New SqlCommandBuilder(SqlAdapter)
                        SqlAdapter.Fill(MyTableD)

                        If MyTableD.Rows.Count > 0 Then
                            With MyTableD.Rows(0)
                                If Not myEmailScheduleManager.EmailHeader.FileNameAttachment Is Nothing Then
                                    If myEmailScheduleManager.EmailHeader.FileNameAttachment.Length() > 100 Then
                                        .Item("FileNameAttachment") = myEmailScheduleManager.EmailHeader.FileNameAttachment.Substring(0, 100)
                                    Else
                                        .Item("FileNameAttachment") = myEmailScheduleManager.EmailHeader.FileNameAttachment
                                    End If
                                End If

                                .Item("EmailSubject") = myEmailScheduleManager.EmailHeader.EmailSubject
                                .Item("EmailMessageBodyMode") = myEmailScheduleManager.EmailHeader.EmailMessageBodyMode
                                .Item("EmailMessageBodyPlainText") = myEmailScheduleManager.EmailHeader.EmailMessageBodyPlainText
                                .Item("EmailMessageBodyHTML") = myEmailScheduleManager.EmailHeader.EmailMessageBodyHTML
                                ' Subject, body and attachment name are whatever the manager held
                                ' when the error occurred.
                                .Item("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                                .Item("EmailProcessBy") = FProcessBy
                                If Me.SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                    .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                Else
                                    .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                End If
                                .Item("EmailProcessDate") = dtProcessDateTime.Date
                                .Item("EmailProcessDateTime") = dtProcessDateTime
                                .Item("EmailSendStartDate") = dtProcessDateTime
                                .Item("EmailSendEndDate") = Now
                                .Item("EmailProcessLog") = String.Format("Process failed. {0}", ex.Message)
                                ' Each failure adds one to the stored retry count, so 2 becomes 3.
                                ' A DBNull count makes Convert.ToInt32 throw, and the outer Catch
                                ' then ends the run.
                                .Item("EmailRetrySendCount") = Convert.ToInt32(.Item("EmailRetrySendCount")) + 1
                                .Item("AcEmailBatchID") = myEmailScheduleManager.EmailHeader.FileBatchID
                            End With

                            SqlAdapter.Update(MyTableD)
                        End If
                    End Using
                End Try
            Next
        Catch ex As Exception
            ' Errors that reach here end the run for all remaining emails, are kept in
            ' SyncErrorLog and mark the run Failed.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            ' Runs on every path, so the connection is closed even after an outer error, and the
            ' label is reset to a dash.
            MyConnection.Close()
            lblProgress.Text = "-"
        End Try

        Return bolRet
    End Function

    ''' <summary>
    ''' Calls the base DoSyncData. Because DoSyncData is overridden in this class, the base work
    ''' runs only through this call.
    ''' </summary>
    Private Sub ASyncData()

        MyBase.DoSyncData()

    End Sub

    ''' <summary>
    ''' Runs the base sync, then schedule generation for each task and document, then
    ''' DoSendScheduledEInvoiceEmail. Sending runs whether generation succeeded or failed, so
    ''' schedules still pending from earlier runs are also sent. The body contains no Await, so
    ''' everything runs in sequence on the calling thread.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()

        ASyncData()

        ' A new connection replaces the field's instance on each run, and every generation query
        ' below uses it.
        FmyConnection = New SqlConnection(myDBConnection.DBConnectionString)
        ' A failure to open is logged here; the queries below still run on this connection.
        Try
            FmyConnection.Open()
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
        End Try

        '#General Information
        Dim strLogAutoID As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' strLogAutoID (a millisecond timestamp), intVersion and dtStartDateTime are passed to
        ' AddToTaskLog from the failure path.
        Dim intVersion As Integer = 1
        Dim bolIsSyncError As Boolean = False
        Dim strSyncErrorMessage As String = String.Empty
        Dim dtStartDateTime As DateTime = Now
        Dim dtEndDateTime As DateTime = Now

        '#Data Information
        Dim strDataIdentifier As String = String.Empty
        Dim strSyncEventType As String = String.Empty

        '#Progress Information
        Dim intTotalSyncRowCount As Integer = 0
        Dim intSyncRowCount As Integer = 0

        ' The bar is reset here, and each task later resizes it to that task's document count.
        pbarMaster.Properties.Maximum = 0
        pbarMaster.Position = 0
        Dim myRESTApi As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            'Sync Email Header Data
            '=================================
            Dim MyCommand As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTask @AcEInvoiceTaskMID#s, @DocumentType#s, @AcCompanyID#s, @LastSyncDate#t")
            ' The LastSyncDate from GetLastSyncDateByType is passed to both the task query and the
            ' document query.
            MyCommand.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
            MyCommand.SetParameter("DocumentType", FDocumentType, True)
            MyCommand.SetParameter("AcCompanyID", AcCompanyID, True)
            MyCommand.SetParameter("LastSyncDate", GetLastSyncDateByType())
            ' Each returned row is one active email task with its recipients, message texts,
            ' report format and report title.
            Dim MyTable As DataTable = MyCommand.ExecuteDataTable(FmyConnection)

            intTotalSyncRowCount = MyTable.Rows.Count
            For Each MyDataRow As DataRow In MyTable.Rows
                intSyncRowCount += 1
                Dim strAcEInvoiceEmailMID As String = MyDataRow("AcEInvoiceEmailMID").ToString
                Dim strAcEInvoiceTaskMID As String = MyDataRow("AcEInvoiceTaskMID").ToString
                ' The project ID comes from this runner, not from the task row.
                Dim strAcEInvoiceProjectMID As String = AcEInvoiceProjectMID
                Dim strAcCompanyEmailSettingID As String = MyDataRow("AcCompanyEmailSettingID").ToString
                Dim strAcCompanyEmailMessageID As String = MyDataRow("AcCompanyEmailMessageID").ToString
                ' Email_TO is filled for each document from EInvoiceRegEmail_Buyer. CC and BCC
                ' come from the task and are shared by all of its documents.
                Dim strEmail_TO As String = String.Empty
                Dim strEmail_CC As String = MyDataRow("Email_CC").ToString
                Dim strEmail_BCC As String = MyDataRow("Email_BCC").ToString
                Dim strAcObjectID As String = MyDataRow("AcObjectID").ToString
                Dim strAcReportFormatID As String = MyDataRow("AcReportFormatID").ToString
                Dim strReportTitle As String = MyDataRow("ReportTitle").ToString
                ' Both schedule dates are today's date at midnight. The detail's ScheduleDate and
                ' ScheduleDateTime copy ScheduleDateFrom.
                Dim dtScheduleDateFrom As Date = Today()
                Dim dtScheduleDateTo As Date = Today()
                Dim strAcUserID As String = MyDataRow("AcUserID").ToString
                Dim strProcessBy As String = FProcessBy
                Dim dtProcessDateTime As DateTime = Now
                Dim strEmailSubject As String = MyDataRow("EmailSubject").ToString
                Dim strEmailMessageBodyMode As String = MyDataRow("EmailMessageBodyMode").ToString
                Dim strEmailMessageBodyPlainText As String = MyDataRow("EmailMessageBodyPlainText").ToString
                Dim strEmailMessageBodyHTML As String = MyDataRow("EmailMessageBodyHTML").ToString

                lblProgress.Text = String.Format("Process activate tasks: {0}...[{1}/{2}]", strAcEInvoiceTaskMID, intSyncRowCount.ToString, intTotalSyncRowCount.ToString)
                DoAddLog(lblProgress.Text)

                '----------------------------------------------------------------------------
                'Sync EInvoiceEmailSchedule Criteria
                'ScheduleDate, AsAtDate, DateFrom, DateTo, DocumentSource, DocumentType, DocumentDate, etc.
                '----------------------------------------------------------------------------
                Dim MyCommandDocument As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTaskDocument @AcEInvoiceTaskMID#s, @DocumentType#s, @AcEInvoiceEmailMID#s, @AcCompanyID#s, @LastSyncDate#t")
                MyCommandDocument.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
                MyCommandDocument.SetParameter("DocumentType", FDocumentType, True)
                MyCommandDocument.SetParameter("AcEInvoiceEmailMID", strAcEInvoiceEmailMID, True)
                MyCommandDocument.SetParameter("AcCompanyID", AcCompanyID, True)
                MyCommandDocument.SetParameter("LastSyncDate", GetLastSyncDateByType())
                Dim MyTableDocument As DataTable = MyCommandDocument.ExecuteDataTable(FmyConnection)

                Dim intSyncDocumentRowCount As Integer = 0
                Dim intTotalSyncDocumentRowCount As Integer = MyTableDocument.Rows.Count
                ' The bar restarts for each task, so it shows progress within the current task
                ' only.
                pbarMaster.Properties.Maximum = intTotalSyncDocumentRowCount
                pbarMaster.Position = 0

                Application.DoEvents()

                For Each MyDocumentDataRow As DataRow In MyTableDocument.Rows
                    intSyncDocumentRowCount += 1
                    Dim strDocumentSource As String = MyDocumentDataRow("DocumentSource").ToString
                    Dim strDocumentType As String = MyDocumentDataRow("DocumentType").ToString
                    Dim strDocumentNumber As String = MyDocumentDataRow("DocumentNumber").ToString
                    Dim strAcLocationID As String = MyDocumentDataRow("AcLocationID").ToString
                    ' A DBNull DocumentDate makes Convert.ToDateTime throw. The outer Catch then
                    ' ends generation for all remaining documents and tasks.
                    Dim dtDocumentDate As DateTime = Convert.ToDateTime(MyDocumentDataRow("DocumentDate"))
                    Dim strDocumentCardID As String = MyDocumentDataRow("DocumentCardID").ToString
                    Dim strReferenceNumber As String = MyDocumentDataRow("ReferenceNumber").ToString
                    strEmail_TO = MyDocumentDataRow("EInvoiceRegEmail_Buyer").ToString

                    lblProgress.Text = String.Format("  Generate scheduled email for Document: {0}...[{1}/{2}]", strDocumentNumber, intSyncDocumentRowCount.ToString, intTotalSyncDocumentRowCount.ToString)
                    DoAddLog(lblProgress.Text)

                    pbarMaster.Position += 1
                    Application.DoEvents()

                    '[Email Schedule Header]
                    '-----------------------
                    Dim MyAcEInvoiceEmailScheduleMParam As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM
                    With MyAcEInvoiceEmailScheduleMParam
                        ' Each document gets a new header GUID. Nothing in this method checks
                        ' whether a schedule already exists for the same invoice.
                        .AcEInvoiceEmailScheduleMID = Guid.NewGuid.ToString
                        .AcEInvoiceEmailMID = strAcEInvoiceEmailMID
                        .AcEInvoiceTaskMID = strAcEInvoiceTaskMID
                        .AcEInvoiceProjectMID = strAcEInvoiceProjectMID
                        .AcLocationID = strAcLocationID
                        .DocumentSource = strDocumentSource
                        .DocumentType = strDocumentType
                        .DocumentDate = dtDocumentDate
                        .DocumentCardID = strDocumentCardID
                        .DocumentNumber = strDocumentNumber
                        .ReferenceNumber = strReferenceNumber
                        .IsActive = "Y"
                        .AcCompanyID = AcCompanyID
                        .AcCompanyEmailSettingID = strAcCompanyEmailSettingID
                        .AcCompanyEmailMessageID = strAcCompanyEmailMessageID
                        .Email_TO = strEmail_TO
                        .Email_CC = strEmail_CC
                        .Email_BCC = strEmail_BCC
                        .AcObjectID = strAcObjectID
                        .AcReportFormatID = strAcReportFormatID
                        .ScheduleDateFrom = dtScheduleDateFrom
                        .ScheduleDateTo = dtScheduleDateTo
                        .AcUserID = strAcUserID
                        .CreateBy = strProcessBy
                        .CreateDate = dtProcessDateTime
                        .EditBy = strProcessBy
                        .EditDate = dtProcessDateTime
                        .Stamp = 0
                    End With

                    Dim MyAcEInvoiceEmailScheduleDList As New List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD)
                    Dim MyAcEInvoiceEmailScheduleD As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD

                    ' The attachment folder is the application folder plus
                    ' Email\Schedule\EInvoice\ and the report object ID, and it is created if
                    ' missing. The stored FileNameAttachment is only the file name: the task's
                    ' report title passed through DoFileNameAutoCorrection, plus .pdf. All
                    ' documents of one task therefore share that name.
                    Dim strRootPath As String = String.Format("{0}\Email\Schedule\EInvoice\{1}", Application.StartupPath, FReportObjectID)
                    Dim strFileNameFormat As String = ".pdf"
                    Dim strFileNameActual As String = String.Empty
                    strFileNameActual = DoFileNameAutoCorrection(strReportTitle)
                    Dim strFileNameAttachment As String = String.Format("{0}\{1}{2}", strRootPath, strFileNameActual, strFileNameFormat)

                    If Directory.Exists(strRootPath) = False Then
                        Directory.CreateDirectory(strRootPath)
                    End If

                    '[Email Schedule Detail]
                    '-----------------------
                    With MyAcEInvoiceEmailScheduleD
                        .AcEInvoiceEmailScheduleDID = Guid.NewGuid.ToString
                        .AcEInvoiceEmailScheduleMID = MyAcEInvoiceEmailScheduleMParam.AcEInvoiceEmailScheduleMID
                        ' Each header gets exactly one detail, with ItemNo 1. The sender loads the
                        ' report queries by this ItemNo.
                        .ItemNo = 1
                        .ItemDisplaySeq = 1
                        .AcCompanyID = MyAcEInvoiceEmailScheduleMParam.AcCompanyID
                        .ScheduleDate = MyAcEInvoiceEmailScheduleMParam.ScheduleDateFrom
                        .ScheduleDateTime = MyAcEInvoiceEmailScheduleMParam.ScheduleDateFrom
                        ' All three report dates are set to the document date, which gives the
                        ' report procedures a one-day range.
                        .Report_AsAtDate = dtDocumentDate
                        .Report_DateFrom = dtDocumentDate
                        .Report_DateTo = dtDocumentDate
                        .FileAttachment = Nothing
                        .FileNameAttachment = String.Format("{0}{1}", strFileNameActual, strFileNameFormat) 'pdf file name
                        .FileIsPasswordProtected = "N"
                        .FilePassword = String.Empty
                        .EmailSubject = strEmailSubject
                        .EmailMessageBodyMode = strEmailMessageBodyMode 'to match the Setup:AcCompanyEmailMessage
                        .EmailMessageBodyPlainText = strEmailMessageBodyPlainText
                        .EmailMessageBodyHTML = strEmailMessageBodyHTML
                        ' SCHEDULED is the starting state. The sender later writes SUCCESS or
                        ' FAILED.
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
                        .CreateBy = MyAcEInvoiceEmailScheduleMParam.CreateBy
                        .CreateDate = MyAcEInvoiceEmailScheduleMParam.CreateDate
                        .EditBy = MyAcEInvoiceEmailScheduleMParam.EditBy
                        .EditDate = MyAcEInvoiceEmailScheduleMParam.EditDate
                        .Stamp = MyAcEInvoiceEmailScheduleMParam.Stamp
                        ' Schedules generated here start with N. When their MasterData is empty,
                        ' the sender logs "No email sent due to empty data."
                        .EnableEmailSendWithEmptyData = "N"
                    End With

                    MyAcEInvoiceEmailScheduleDList.Add(MyAcEInvoiceEmailScheduleD)

                    'Generate data source query of report
                    '------------------------------------
                    Dim MyAcEInvoiceEmailScheduleDReportQueryList As New List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)
                    ' Must run before saving, because it fills the query list that
                    ' DoSaveToDatabase inserts along with the header and detail.
                    DoGenerate_AcEInvoiceEmailScheduleDReportQuery(MyAcEInvoiceEmailScheduleDReportQueryList, MyAcEInvoiceEmailScheduleD, MyAcEInvoiceEmailScheduleMParam)

                    'Save Email Header Data
                    '----------------------
                    Dim strError As String = String.Empty
                    ' A save failure throws out of both loops, so generation stops for all later
                    ' documents and tasks.
                    If DoSaveToDatabase(MyAcEInvoiceEmailScheduleMParam, MyAcEInvoiceEmailScheduleDList, MyAcEInvoiceEmailScheduleDReportQueryList, strError) = False Then
                        Throw New Exception("Failed to save to database. " & strError)
                    End If

                    lblProgress.Text = String.Format("    Generated scheduled email for Document saved to database.")
                    DoAddLog(lblProgress.Text)
                Next
            Next

            ' Reached only when every task and document has been processed. The bar and label are
            ' reset and the run is marked Success, though DoSendScheduledEInvoiceEmail can still
            ' set Failed afterwards.
            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0
            lblProgress.Text = String.Format("Process completed.")
            Application.DoEvents()
            SyncStatus = SyncStatusEnum.Success
        Catch ex As Exception
            bolIsSyncError = False
            strSyncErrorMessage = ex.Message
            lblProgress.Text = String.Format("Process completed with errors.")
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()

            ' The task log entry, with start, end and duration in milliseconds, is written from
            ' this Catch after the error has been recorded.
            dtEndDateTime = Now
            Dim duration As TimeSpan = dtEndDateTime - dtStartDateTime
            AddToTaskLog(strLogAutoID, intVersion, bolIsSyncError, strSyncErrorMessage, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, dtStartDateTime, dtEndDateTime, Convert.ToInt64(duration.TotalMilliseconds))
        End Try

        Try
            ' Errors on close are swallowed so the send step below still runs.
            FmyConnection.Close()
        Catch ex As Exception

        End Try

        ' Sending opens its own connection, so it runs even if FmyConnection failed to open.
        DoSendScheduledEInvoiceEmail()

    End Sub

End Class

Imports System.Text
Imports DevExpress.XtraBars.Docking2010.Views
Imports DevExpress.XtraGrid.Views.Base.ViewInfo
Imports ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule
Imports Stimulsoft.Report.Export
Imports System.IO
Imports System.IO.Compression
''' <summary>
''' Schedules and sends customer debit note e-invoice emails in two phases driven by DoSyncData.
''' Scheduling reads active tasks and their documents. For each document,
''' DoGenerate_AcEInvoiceEmailScheduleDReportQuery builds the report query rows and DoSaveToDatabase
''' stores the header, detail and queries. Sending then reads pending schedules and either mails
''' each document alone through DoSendScheduledEInvoiceEmail, or builds all PDFs into one run folder
''' and mails them as zips through DoSendScheduledEInvoiceEmail_Consolidated.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE
    Inherits SmartEInvoiceTaskBase

    ''' <summary>
    ''' Opened at the start of DoSyncData and closed once scheduling ends, before either send method
    ''' runs.
    ''' </summary>
    Dim FmyConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' The send loops skip the data source named "ReportParams" by literal text, so a rename here
    ''' needs the same change there.
    ''' </summary>
    Dim FTableReportParams As String = "ReportParams"
    ''' <summary>
    ''' Names the table that collects the registered report data sources inside the serialized
    ''' dataset. It is the second table added to DSReport, after the ReportParams table, and its
    ''' rows become the data source query rows stored after the params row.
    ''' </summary>
    Dim FTableReportDataSource As String = "ReportDataSource"

    'Constanta
    Dim FReportObjectID As String = "ims71990AcCusDebitNoteM"
    ''' <summary>
    ''' Stored as CreateBy and EditBy on new schedules and as EmailProcessBy on every recorded send.
    ''' </summary>
    Dim FProcessBy As String = "PROCESS MANAGER"
    ''' <summary>
    ''' Passed to both the document and pending-email procedures to keep this task to customer debit
    ''' notes.
    ''' </summary>
    Dim FDocumentType As String = "Customer Debit Note"


#Region "Implement Task Process"
    ''' <summary>
    ''' The override adds nothing to the base behaviour and passes the trigger method through
    ''' unchanged. The send methods later compare SyncTriggerMethod with AUTO to record AUTO or
    ''' MANUAL on each row.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

#End Region


    ''' <summary>
    ''' The task ID set here is passed to every task and pending-email query.
    ''' </summary>
    Sub New()
        ' Queries pass this value through ToString, so its text form is what the task, document
        ' and pending-email procedures are given.
        AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE
    End Sub

    ''' <summary>
    ''' This inserts one header, its details and its report queries, and reports failure through the
    ''' return value and paramError instead of throwing. The three Update calls run without a shared
    ''' transaction, so rows already written stay if a later insert fails.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcEInvoiceEmailScheduleM As AcEInvoiceEmailScheduleM,
                                      ByRef paramMyAcEInvoiceEmailScheduleD As List(Of AcEInvoiceEmailScheduleD),
                                      ByRef paramMyAcEInvoiceEmailScheduleDReportQuery As List(Of AcEInvoiceEmailScheduleDReportQuery),
                                      ByRef paramError As String
                          ) As Boolean

        ' Stays False unless every step up to and including the Commit completes, so a True result
        ' means all three tables were written.
        Dim mResult As Boolean = False
        Dim mSQL_Header As String
        Dim mSQL_Details As String
        Dim mSQL_DetailsReportQuery As String

        ' Every failure lands in the Catch below, from the schema reads through the row
        ' assignments to the Updates. Callers must check the return value; DoSyncData turns a
        ' False into an exception.
        Try

            ' WHERE 1 = 2 returns no rows but gives Fill the table schema, which the command
            ' builder needs to generate the INSERT.
            mSQL_Header = "SELECT * FROM AcEInvoiceEmailScheduleM WHERE 1 = 2"
            mSQL_Details = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE 1 = 2"
            mSQL_DetailsReportQuery = "SELECT * FROM AcEInvoiceEmailScheduleDReportQuery WHERE 1 = 2"
            ' The connection is left closed for the three Fill calls, which open and close it
            ' themselves. It is opened explicitly only for the insert phase further down.
            Using Conn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                'Header
                Dim mSDA_Header As New SqlClient.SqlDataAdapter(mSQL_Header, Conn)
                ' Only new rows are added, so only the generated INSERT command is used.
                Dim mSCB_Header As New SqlClient.SqlCommandBuilder(mSDA_Header)

                'Details
                Dim mSDA_Details As New SqlClient.SqlDataAdapter(mSQL_Details, Conn)
                Dim mSCB_Details As New SqlClient.SqlCommandBuilder(mSDA_Details)

                'DetailsReportQuery
                Dim mSDA_DetailsReportQuery As New SqlClient.SqlDataAdapter(mSQL_DetailsReportQuery, Conn)
                Dim mSCB_DetailsReportQuery As New SqlClient.SqlCommandBuilder(mSDA_DetailsReportQuery)

                Dim myDT_Header As New DataTable("AcEInvoiceEmailScheduleM")
                ' Fill on a closed connection opens it, reads the zero-row result and closes it
                ' again. This leaves an empty table whose columns match the database table, ready
                ' for new rows.
                mSDA_Header.Fill(myDT_Header)

                Dim myDT_Details As New DataTable("AcEInvoiceEmailScheduleD")
                mSDA_Details.Fill(myDT_Details)

                Dim myDT_DetailsReportQuery As New DataTable("AcEInvoiceEmailScheduleDReportQuery")
                mSDA_DetailsReportQuery.Fill(myDT_DetailsReportQuery)

                'For Header
                Dim myDR_Header As DataRow = myDT_Header.NewRow
                ' Each assignment targets a column by name, so a column missing from the table, or
                ' a value its type cannot take, throws before anything is written. The header
                ' takes its ID from the model as given, so the caller must supply a new key.
                myDR_Header("AcEInvoiceEmailScheduleMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                myDR_Header("AcEInvoiceEmailMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailMID
                myDR_Header("AcEInvoiceTaskMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceTaskMID
                myDR_Header("AcEInvoiceProjectMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceProjectMID
                myDR_Header("AcLocationID") = paramMyAcEInvoiceEmailScheduleM.AcLocationID
                myDR_Header("DocumentSource") = paramMyAcEInvoiceEmailScheduleM.DocumentSource
                myDR_Header("DocumentType") = paramMyAcEInvoiceEmailScheduleM.DocumentType
                myDR_Header("DocumentDate") = paramMyAcEInvoiceEmailScheduleM.DocumentDate
                myDR_Header("DocumentCardID") = paramMyAcEInvoiceEmailScheduleM.DocumentCardID
                myDR_Header("DocumentNumber") = paramMyAcEInvoiceEmailScheduleM.DocumentNumber
                myDR_Header("ReferenceNumber") = paramMyAcEInvoiceEmailScheduleM.ReferenceNumber
                myDR_Header("IsActive") = paramMyAcEInvoiceEmailScheduleM.IsActive
                myDR_Header("AcCompanyID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyID
                myDR_Header("AcCompanyEmailSettingID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailSettingID
                myDR_Header("AcCompanyEmailMessageID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailMessageID
                myDR_Header("Email_TO") = paramMyAcEInvoiceEmailScheduleM.Email_TO
                myDR_Header("Email_CC") = paramMyAcEInvoiceEmailScheduleM.Email_CC
                myDR_Header("Email_BCC") = paramMyAcEInvoiceEmailScheduleM.Email_BCC
                myDR_Header("AcObjectID") = paramMyAcEInvoiceEmailScheduleM.AcObjectID
                myDR_Header("AcReportFormatID") = paramMyAcEInvoiceEmailScheduleM.AcReportFormatID
                myDR_Header("ScheduleDateFrom") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateFrom
                myDR_Header("ScheduleDateTo") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateTo
                myDR_Header("AcUserID") = paramMyAcEInvoiceEmailScheduleM.AcUserID
                myDR_Header("CreateBy") = paramMyAcEInvoiceEmailScheduleM.CreateBy
                myDR_Header("CreateDate") = paramMyAcEInvoiceEmailScheduleM.CreateDate
                myDR_Header("EditBy") = paramMyAcEInvoiceEmailScheduleM.EditBy
                myDR_Header("EditDate") = paramMyAcEInvoiceEmailScheduleM.EditDate
                myDR_Header("Stamp") = paramMyAcEInvoiceEmailScheduleM.Stamp
                ' Adding the row marks it as Added, which is what makes the adapter's Update issue
                ' the generated INSERT for it.
                myDT_Header.Rows.Add(myDR_Header)

                'For Details
                For Each myModelDetails In paramMyAcEInvoiceEmailScheduleD
                    ' One data row is built per detail model. An empty details list leaves the
                    ' table without new rows, and its Update then writes nothing.
                    Dim myDR_Details As DataRow = myDT_Details.NewRow
                    myDR_Details("AcEInvoiceEmailScheduleDID") = myModelDetails.AcEInvoiceEmailScheduleDID
                    myDR_Details("AcEInvoiceEmailScheduleMID") = myModelDetails.AcEInvoiceEmailScheduleMID
                    myDR_Details("ItemNo") = myModelDetails.ItemNo
                    myDR_Details("ItemDisplaySeq") = myModelDetails.ItemDisplaySeq
                    myDR_Details("AcCompanyID") = myModelDetails.AcCompanyID
                    myDR_Details("ScheduleDate") = myModelDetails.ScheduleDate
                    myDR_Details("ScheduleDateTime") = myModelDetails.ScheduleDateTime
                    myDR_Details("Report_AsAtDate") = myModelDetails.Report_AsAtDate
                    myDR_Details("Report_DateFrom") = myModelDetails.Report_DateFrom
                    myDR_Details("Report_DateTo") = myModelDetails.Report_DateTo
                    ' The attachment and processing fields start null and are filled only when the
                    ' email is sent.
                    myDR_Details("FileAttachment") = DBNull.Value
                    ' The attachment name is stored at scheduling time while the file bytes stay
                    ' null. The send methods later write the name again, cut to 100 characters.
                    myDR_Details("FileNameAttachment") = myModelDetails.FileNameAttachment
                    myDR_Details("FileIsPasswordProtected") = myModelDetails.FileIsPasswordProtected
                    myDR_Details("FilePassword") = myModelDetails.FilePassword
                    myDR_Details("EmailSubject") = myModelDetails.EmailSubject
                    myDR_Details("EmailMessageBodyMode") = myModelDetails.EmailMessageBodyMode
                    myDR_Details("EmailMessageBodyPlainText") = myModelDetails.EmailMessageBodyPlainText
                    myDR_Details("EmailMessageBodyHTML") = myModelDetails.EmailMessageBodyHTML
                    myDR_Details("EmailProcessStatus") = myModelDetails.EmailProcessStatus
                    myDR_Details("EmailProcessBy") = myModelDetails.EmailProcessBy
                    myDR_Details("EmailProcessMethod") = myModelDetails.EmailProcessMethod
                    myDR_Details("EmailProcessDate") = DBNull.Value
                    myDR_Details("EmailProcessDateTime") = DBNull.Value
                    myDR_Details("EmailSendStartDate") = DBNull.Value
                    myDR_Details("EmailSendEndDate") = DBNull.Value
                    myDR_Details("EmailProcessLog") = myModelDetails.EmailProcessLog
                    myDR_Details("EmailMessageFile") = DBNull.Value
                    myDR_Details("EmailRetrySendCount") = myModelDetails.EmailRetrySendCount
                    myDR_Details("AcEmailBatchID") = myModelDetails.AcEmailBatchID
                    myDR_Details("CreateBy") = myModelDetails.CreateBy
                    myDR_Details("CreateDate") = myModelDetails.CreateDate
                    myDR_Details("EditBy") = myModelDetails.EditBy
                    myDR_Details("EditDate") = myModelDetails.EditDate
                    myDR_Details("Stamp") = myModelDetails.Stamp
                    myDR_Details("EnableEmailSendWithEmptyData") = myModelDetails.EnableEmailSendWithEmptyData
                    myDT_Details.Rows.Add(myDR_Details)

                Next

                'For DetailsReportQuery
                For Each myModelDetailsReportQuery In paramMyAcEInvoiceEmailScheduleDReportQuery
                    ' One row is built per report query model, all carrying the same schedule ID.
                    ' Rows belonging to different details are told apart by ItemNo and
                    ' ItemDisplaySeq.
                    Dim myDR_DetailsReportQuery As DataRow = myDT_DetailsReportQuery.NewRow
                    myDR_DetailsReportQuery("AcEInvoiceEmailScheduleDReportQueryID") = myModelDetailsReportQuery.AcEInvoiceEmailScheduleDReportQueryID
                    myDR_DetailsReportQuery("AcEInvoiceEmailScheduleMID") = myModelDetailsReportQuery.AcEInvoiceEmailScheduleMID
                    myDR_DetailsReportQuery("ItemNo") = myModelDetailsReportQuery.ItemNo
                    myDR_DetailsReportQuery("ItemDisplaySeq") = myModelDetailsReportQuery.ItemDisplaySeq
                    myDR_DetailsReportQuery("DataSourceName") = myModelDetailsReportQuery.DataSourceName
                    myDR_DetailsReportQuery("DataSourceQuery") = myModelDetailsReportQuery.DataSourceQuery
                    myDR_DetailsReportQuery("DataSourceQueryPartialBinded") = myModelDetailsReportQuery.DataSourceQueryPartialBinded
                    myDR_DetailsReportQuery("DataSourceQueryRaw") = myModelDetailsReportQuery.DataSourceQueryRaw
                    myDR_DetailsReportQuery("DataSourceObject") = myModelDetailsReportQuery.DataSourceObject
                    myDR_DetailsReportQuery("AcCompanyID") = myModelDetailsReportQuery.AcCompanyID
                    myDR_DetailsReportQuery("CreateBy") = myModelDetailsReportQuery.CreateBy
                    myDR_DetailsReportQuery("CreateDate") = myModelDetailsReportQuery.CreateDate
                    myDR_DetailsReportQuery("EditBy") = myModelDetailsReportQuery.EditBy
                    myDR_DetailsReportQuery("EditDate") = myModelDetailsReportQuery.EditDate
                    myDR_DetailsReportQuery("Stamp") = myModelDetailsReportQuery.Stamp
                    myDT_DetailsReportQuery.Rows.Add(myDR_DetailsReportQuery)
                Next

                'Update
                Conn.Open()
                ' While this local transaction is pending, every command run on the connection
                ' must carry it. The select commands get it first because GetInsertCommand reads
                ' the table schema through them, and each insert command gets it right after it is
                ' generated.
                Dim mTransaction As SqlClient.SqlTransaction = Conn.BeginTransaction()
                mSDA_Header.SelectCommand.Transaction = mTransaction
                mSDA_Header.InsertCommand = mSCB_Header.GetInsertCommand()
                mSDA_Header.InsertCommand.Transaction = mTransaction
                mSDA_Details.SelectCommand.Transaction = mTransaction
                mSDA_Details.InsertCommand = mSCB_Details.GetInsertCommand()
                mSDA_Details.InsertCommand.Transaction = mTransaction
                mSDA_DetailsReportQuery.SelectCommand.Transaction = mTransaction
                mSDA_DetailsReportQuery.InsertCommand = mSCB_DetailsReportQuery.GetInsertCommand()
                mSDA_DetailsReportQuery.InsertCommand.Transaction = mTransaction
                ' Header, details and report queries are inserted in that order inside the one
                ' transaction. If any Update throws, Commit is skipped, and disposing the
                ' connection at End Using rolls the pending transaction back, so no part of the
                ' schedule is left behind.
                mSDA_Header.Update(myDT_Header)
                mSDA_Details.Update(myDT_Details)
                mSDA_DetailsReportQuery.Update(myDT_DetailsReportQuery)
                mTransaction.Commit()

            End Using

            ' Reached only after the Using block has committed and closed the connection.
            mResult = True

        Catch ex As Exception
            ' paramError is written only on failure; on success it keeps whatever the caller
            ' passed in.
            paramError = ex.Message
            mResult = False
        End Try

        Return mResult

    End Function

    ''' <summary>
    ''' This appends to the list passed in: first one ReportParams row, then one row per registered
    ''' data source. All rows are tied to the given detail's schedule and ItemNo.
    ''' </summary>
    Private Function DoGenerate_AcEInvoiceEmailScheduleDReportQuery(ByRef paramAcEInvoiceEmailScheduleDReportQueryList As List(Of AcEInvoiceEmailScheduleDReportQuery),
                                                                    paramAcEInvoiceEmailScheduleD As AcEInvoiceEmailScheduleD,
                                                                    paramAcEInvoiceEmailScheduleM As AcEInvoiceEmailScheduleM
                                      ) As Boolean

        Dim mResult As Boolean = False

        'Constructuing DataSource
        Dim ds As New DataSet("DSReport")
        ' The params table holds exactly one row. Its four columns, in this order, become the four
        ' columns of the generated SELECT below.
        Dim tables_Params As New DataTable(FTableReportParams)
        With tables_Params
            .Columns.Add("FilterString", GetType(String))
            .Columns.Add("DateFrom", GetType(DateTime))
            .Columns.Add("DateTo", GetType(DateTime))
            .Columns.Add("IsDuplicatedCopy", GetType(String))
        End With
        Dim row_Params As DataRow = tables_Params.NewRow
        ' FilterString is empty and IsDuplicatedCopy is N for every schedule, while both dates
        ' come from the detail. From DoSyncData, both dates equal the document date.
        row_Params("FilterString") = String.Empty
        row_Params("DateFrom") = paramAcEInvoiceEmailScheduleD.Report_DateFrom
        row_Params("DateTo") = paramAcEInvoiceEmailScheduleD.Report_DateTo
        row_Params("IsDuplicatedCopy") = "N"
        tables_Params.Rows.Add(row_Params)

        Dim sql As New StringBuilder


        ' One-based position of the current column. It is compared with the column count to decide
        ' whether a comma follows.
        Dim mCount As Integer = 1
        ' This builds a one-row SELECT of the parameter values as typed literals. DateFrom becomes
        ' CAST('yyyy-MM-dd' AS DATETIME) AS DateFrom, so the time of day is dropped.
        If row_Params.Table.Columns.Count > 0 Then

            sql.AppendLine("SELECT ")

            For Each col As DataColumn In row_Params.Table.Columns
                If col.DataType Is GetType(DateTime) Then
                    ' Only the date part survives the format string, so a value carrying a time of
                    ' day becomes midnight of the same day in the generated cast.
                    sql.AppendFormat("CAST('{0}' AS DATETIME)", Convert.ToDateTime(row_Params(col)).ToString("yyyy-MM-dd"))
                ElseIf col.DataType Is GetType(Integer) Then
                    ' The Integer and Decimal branches serve columns of those types. With the
                    ' current two DateTime and two String columns, only the DateTime and String
                    ' branches run.
                    sql.AppendFormat("CAST('{0}' AS INTEGER)", row_Params(col).ToString)
                ElseIf col.DataType Is GetType(Decimal) Then
                    sql.AppendFormat("CAST('{0}' AS NUMERIC(18,2))", row_Params(col).ToString)
                ElseIf col.DataType Is GetType(String) Then
                    ' SQL Server cuts string values longer than 100 characters to 100 during this
                    ' cast.
                    sql.AppendFormat("CAST('{0}' AS NVARCHAR(100))", row_Params(col).ToString)
                Else
                    ' Any other column type is written as a plain quoted literal with no cast,
                    ' which leaves its SQL type to the server.
                    sql.AppendFormat("'{0}'", row_Params(col).ToString)
                End If
                sql.Append(" AS ")
                sql.Append(col.ColumnName)

                ' A comma follows every column but the last; four columns give three commas.
                If mCount < row_Params.Table.Columns.Count Then
                    sql.Append(", ")
                End If
                sql.AppendLine("")
                mCount = mCount + 1
            Next
            ' Every selected value is a constant, so the result carries the parameter values in
            ' the shape the report expects for ReportParams.
            sql.AppendLine("FROM AcUtilDual")
        End If

        ' RegisterReportDataSource adds rows to this table. The loop further down reads back
        ' ItemNo, DataSourceName, DataSourceQuery, DataSourceQueryFullBind and DataSourceQueryRaw
        ' from each row, while the date columns travel only inside the serialized dataset.
        Dim tables_DataSource As New DataTable(FTableReportDataSource)
        With tables_DataSource
            .Columns.Add("ItemNo", GetType(Integer))
            .Columns.Add("DataSourceName", GetType(String))
            .Columns.Add("DataSourceQuery", GetType(String))
            .Columns.Add("DateFrom", GetType(DateTime))
            .Columns.Add("DateTo", GetType(DateTime))
            .Columns.Add("AsAtDate", GetType(DateTime))
            .Columns.Add("DataSourceQueryFullBind", GetType(String))
            .Columns.Add("DataSourceQueryRaw", GetType(String))
        End With

        ' Each pair is a report data source name and its default stored procedure. The names are
        ' what the stored query rows carry. The send methods test the name MasterData exactly, so
        ' renaming it changes which source decides whether an email has data.
        Dim PFDataSourceName_Master As String = "MasterData"
        Dim PFDataSourceName_MasterValue As String = "pfims71990AcCusDebitNoteM"
        Dim PFDataSourceName_Detail As String = "DetailData"
        Dim PFDataSourceName_DetailValue As String = "pfims71990AcCusDebitNoteD"
        Dim PFDataSourceName_ArticleMaster As String = "ArticleMasterData"
        Dim PFDataSourceName_ArticleMasterValue As String = "pfims71990AcCusDebitNoteDArticleMaster"
        Dim PFDataSourceName_ArticleSummary As String = "ArticleSummaryData"
        Dim PFDataSourceName_ArticleSummaryValue As String = "pfims71990AcCusDebitNoteDArticle"
        Dim PFDataSourceName_GSTSummary As String = "GSTSummaryData"
        Dim PFDataSourceName_GSTSummaryValue As String = "pfims71990AcCusDebitNoteMGSTSummary"

        ' When custom queries are enabled for the company, each procedure name is looked up by
        ' report object and data source name, with the current default passed along.
        Dim IsCustomCSQL As Boolean = SmartEInvoiceEmailScheduleManager.EnableReportCustomQuery(AcCompanyID, myDBConnection)
        ' Only the procedure names are replaced and the data source names stay fixed. A custom
        ' procedure must therefore accept the same nine arguments as the default it stands in for.
        If IsCustomCSQL = True Then
            PFDataSourceName_MasterValue = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, PFDataSourceName_Master, PFDataSourceName_MasterValue, myDBConnection)
            PFDataSourceName_DetailValue = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, PFDataSourceName_Detail, PFDataSourceName_DetailValue, myDBConnection)
            PFDataSourceName_ArticleMasterValue = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, PFDataSourceName_ArticleMaster, PFDataSourceName_ArticleMasterValue, myDBConnection)
            PFDataSourceName_ArticleSummaryValue = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, PFDataSourceName_ArticleSummary, PFDataSourceName_ArticleSummaryValue, myDBConnection)
            PFDataSourceName_GSTSummaryValue = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, PFDataSourceName_GSTSummary, PFDataSourceName_GSTSummaryValue, myDBConnection)
        End If

        'For Ds1
        Dim criteria_DocumentNo As New SymeTra("AcCusDebitNoteMID BETWEEN @DocumentNo#s AND @DocumentNo#s")
        ' Both bounds of the BETWEEN use the same DocumentNo value, so the range holds one value.
        ' The filter selects the debit note whose AcCusDebitNoteMID equals the schedule's
        ' DocumentNumber.
        criteria_DocumentNo.SetParameter("DocumentNo", paramAcEInvoiceEmailScheduleM.DocumentNumber, True)
        ' The filter is turned into script text once. It is then passed as the FilterCriteria
        ' argument to all five procedures and to every custom one, so each data source is limited
        ' to the same document.
        Dim criteria_DocumentNoScript As String = criteria_DocumentNo.GenerateScript(False)

        ' This is never set True here, so every command passes an empty location filter with
        ' AccessibleLocationIsFiltered "N".
        Dim IS_AccessLimitedByLocation As Boolean = False
        '###############################################################################################
        Dim pf_Ds1 As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", PFDataSourceName_MasterValue))
        ' The exec text passes its arguments by position, so the order written in the command text
        ' is what the procedure receives. A new or removed argument must match the procedure's
        ' parameter order.
        pf_Ds1.SetParameter("FilterCriteria", criteria_DocumentNoScript, True)
        ' IsFiltered Y goes with the non-empty FilterCriteria, while CustomerIsFiltered N goes
        ' with the empty CustomerFilter. Each filter value is passed together with its own flag.
        pf_Ds1.SetParameter("IsFiltered", "Y", True)
        pf_Ds1.SetParameter("CustomerFilter", String.Empty, True)
        pf_Ds1.SetParameter("CustomerIsFiltered", "N", True)
        If IS_AccessLimitedByLocation Then
            pf_Ds1.SetParameter("AccessibleLocationFilter", String.Empty, True)
            pf_Ds1.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            pf_Ds1.SetParameter("AccessibleLocationFilter", String.Empty, True)
            pf_Ds1.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        ' Both dates are the detail's report dates, so every data source covers the same range as
        ' the params row.
        pf_Ds1.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        pf_Ds1.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        ' AcCompanyID here is the task's company. DoSyncData builds the header with the same
        ' value, so the data sources and the schedule agree on company.
        pf_Ds1.SetParameter("AcCompanyID", AcCompanyID, True)

        'For Ds2
        Dim pf_Ds2 As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", PFDataSourceName_DetailValue))
        ' Same nine arguments as the master call; only the procedure differs. The five default
        ' calls and the custom loop each repeat this list, so a change to one argument has to be
        ' made in all of them.
        pf_Ds2.SetParameter("FilterCriteria", criteria_DocumentNoScript, True)
        pf_Ds2.SetParameter("IsFiltered", "Y", True)
        pf_Ds2.SetParameter("CustomerFilter", String.Empty, True)
        pf_Ds2.SetParameter("CustomerIsFiltered", "N", True)
        If IS_AccessLimitedByLocation Then
            pf_Ds2.SetParameter("AccessibleLocationFilter", String.Empty, True)
            pf_Ds2.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            pf_Ds2.SetParameter("AccessibleLocationFilter", String.Empty, True)
            pf_Ds2.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        pf_Ds2.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        pf_Ds2.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        pf_Ds2.SetParameter("AcCompanyID", AcCompanyID, True)

        'For Ds3
        Dim pf_Ds3 As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", PFDataSourceName_ArticleMasterValue))
        ' The article master source repeats the master arguments unchanged, filtering by the same
        ' document and the same dates.
        pf_Ds3.SetParameter("FilterCriteria", criteria_DocumentNoScript, True)
        pf_Ds3.SetParameter("IsFiltered", "Y", True)
        pf_Ds3.SetParameter("CustomerFilter", String.Empty, True)
        pf_Ds3.SetParameter("CustomerIsFiltered", "N", True)
        If IS_AccessLimitedByLocation Then
            pf_Ds3.SetParameter("AccessibleLocationFilter", String.Empty, True)
            pf_Ds3.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            pf_Ds3.SetParameter("AccessibleLocationFilter", String.Empty, True)
            pf_Ds3.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        pf_Ds3.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        pf_Ds3.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        pf_Ds3.SetParameter("AcCompanyID", AcCompanyID, True)

        'For Ds4
        Dim pf_Ds4 As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", PFDataSourceName_ArticleSummaryValue))
        pf_Ds4.SetParameter("FilterCriteria", criteria_DocumentNoScript, True)
        pf_Ds4.SetParameter("IsFiltered", "Y", True)
        pf_Ds4.SetParameter("CustomerFilter", String.Empty, True)
        pf_Ds4.SetParameter("CustomerIsFiltered", "N", True)
        If IS_AccessLimitedByLocation Then
            pf_Ds4.SetParameter("AccessibleLocationFilter", String.Empty, True)
            pf_Ds4.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            pf_Ds4.SetParameter("AccessibleLocationFilter", String.Empty, True)
            pf_Ds4.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        pf_Ds4.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        pf_Ds4.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        pf_Ds4.SetParameter("AcCompanyID", AcCompanyID, True)

        'For Ds5
        Dim pf_Ds5 As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", PFDataSourceName_GSTSummaryValue))
        ' The GST summary source is the last of the defaults and is registered fifth below.
        pf_Ds5.SetParameter("FilterCriteria", criteria_DocumentNoScript, True)
        pf_Ds5.SetParameter("IsFiltered", "Y", True)
        pf_Ds5.SetParameter("CustomerFilter", String.Empty, True)
        pf_Ds5.SetParameter("CustomerIsFiltered", "N", True)
        If IS_AccessLimitedByLocation Then
            pf_Ds5.SetParameter("AccessibleLocationFilter", String.Empty, True)
            pf_Ds5.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            pf_Ds5.SetParameter("AccessibleLocationFilter", String.Empty, True)
            pf_Ds5.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        pf_Ds5.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        pf_Ds5.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        pf_Ds5.SetParameter("AcCompanyID", AcCompanyID, True)


        ' In every call the last three arguments are Report_DateFrom, Report_DateTo and
        ' Report_DateTo again. From DoSyncData all three equal DocumentDate.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(tables_DataSource, 1, PFDataSourceName_Master, pf_Ds1.GenerateScriptWithoutDateBinding, pf_Ds1.GenerateScript(False), pf_Ds1.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        ' The second argument numbers the defaults 1 to 5 in registration order. The stored query
        ' rows take their ItemDisplaySeq from the order in which rows are read back from the
        ' table, not from this number.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(tables_DataSource, 2, PFDataSourceName_Detail, pf_Ds2.GenerateScriptWithoutDateBinding, pf_Ds2.GenerateScript(False), pf_Ds2.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(tables_DataSource, 3, PFDataSourceName_ArticleMaster, pf_Ds3.GenerateScriptWithoutDateBinding, pf_Ds3.GenerateScript(False), pf_Ds3.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(tables_DataSource, 4, PFDataSourceName_ArticleSummary, pf_Ds4.GenerateScriptWithoutDateBinding, pf_Ds4.GenerateScript(False), pf_Ds4.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(tables_DataSource, 5, PFDataSourceName_GSTSummary, pf_Ds5.GenerateScriptWithoutDateBinding, pf_Ds5.GenerateScript(False), pf_Ds5.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)

        'Get Query From Custom SQL
        If IsCustomCSQL = True Then
            ' Each custom row is registered after the five defaults, under the ItemNo and
            ' DataSourceName it carries.
            Dim dtReportCSQL As DataTable = SmartEInvoiceEmailScheduleManager.GetReportCustomDataSource(FReportObjectID, myDBConnection)
            ' Convert.ToInt32 throws on a null ItemNo. Any exception here leaves this method and
            ' ends the scheduling phase in DoSyncData, not just this document.
            For Each r As DataRow In dtReportCSQL.Rows
                Dim ItemNo As Integer = Convert.ToInt32(r("ItemNo"))
                Dim CustomQueryName As String = r("CustomQueryName").ToString
                Dim CustomDsName As String = r("DataSourceName").ToString

                'Update the MainQuery
                Dim queryCSQL As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", CustomQueryName))
                With queryCSQL
                    .SetParameter("FilterCriteria", criteria_DocumentNoScript, True)
                    .SetParameter("IsFiltered", "Y", True)
                    .SetParameter("CustomerFilter", String.Empty, True)
                    .SetParameter("CustomerIsFiltered", "N", True)
                    If IS_AccessLimitedByLocation Then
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
                ' The custom row's own DataSourceName is used. A custom row named MasterData would
                ' therefore also take part in the send methods' empty-data check.
                SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(tables_DataSource, ItemNo, CustomDsName, queryCSQL.GenerateScriptWithoutDateBinding, queryCSQL.GenerateScript(False), queryCSQL.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)

            Next
        End If

        ' The params table goes in before the data source table, and both travel together in
        ' DataSourceObject.
        ds.Tables.Add(tables_Params)
        ds.Tables.Add(tables_DataSource)

        'Serialize
        Dim myDS As New SerializeReportDataset
        ' SerializeReportDataset wraps the dataset so the generic XML serializer can write both
        ' tables as one object.
        myDS.DsReport = ds

        ' This first row holds the ReportParams select in all three query fields and is the only
        ' row that carries DataSourceObject.
        Dim myModelDetailsReportQuery As New AcEInvoiceEmailScheduleDReportQuery
        ' Counter for ItemDisplaySeq: 1 for the params row, then raised by one before each data
        ' source row, so the first data source gets 2.
        Dim myItemNo As Integer = 1
        With myModelDetailsReportQuery
            ' Every query row gets a fresh GUID as its key, so generating queries again for the
            ' same detail would add rows rather than replace them.
            .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
            .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
            ' All query rows of a detail share its ItemNo and are told apart by ItemDisplaySeq.
            ' With the five default sources the params row is 1 and the data sources are 2 to 6.
            .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
            .ItemDisplaySeq = New Decimal(myItemNo)
            .DataSourceName = FTableReportParams
            ' The params SELECT has nothing left to bind, so the full, partly bound and raw forms
            ' are the same text.
            .DataSourceQuery = sql.ToString
            .DataSourceQueryPartialBinded = sql.ToString
            .DataSourceQueryRaw = sql.ToString
            ' The dataset is XML-serialized, UTF-8 encoded and then compressed, so a reader must
            ' decompress, decode and deserialize in that order.
            .DataSourceObject = SmartLib.Compress(Encoding.UTF8.GetBytes(GenericXmlSerializer.SerializeObject(Of SerializeReportDataset)(myDS)))
            ' Company and audit fields come from the header rather than the detail, so every query
            ' row of a schedule shares the header's creator and dates.
            .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
            .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
            .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
            .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
            .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
            .Stamp = 0
        End With
        paramAcEInvoiceEmailScheduleDReportQueryList.Add(myModelDetailsReportQuery)

        ' Data source rows are gathered in a separate list first. They are appended in one step
        ' after the params row has been added.
        Dim myModelDetailsReportQueryList As New List(Of AcEInvoiceEmailScheduleDReportQuery)
        For Each row As DataRow In tables_DataSource.Rows
            Dim myDS_ItemNo As Integer = Convert.ToInt32(row("ItemNo"))
            Dim myDS_DataSourceName As String = row("DataSourceName").ToString
            Dim myDS_DataSourceQuery As String = row("DataSourceQuery").ToString
            Dim myDS_DataSourceQueryFullBind As String = row("DataSourceQueryFullBind").ToString
            Dim myDS_DataSourceQueryRaw As String = row("DataSourceQueryRaw").ToString

            ' Raised before each row is built, so the sequence has no gaps, whatever mix of
            ' default and custom sources the table holds.
            myItemNo = myItemNo + 1
            Dim mymyModelDetailsReportQuery As New AcEInvoiceEmailScheduleDReportQuery
            With mymyModelDetailsReportQuery

                .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
                .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
                ' Every data source row carries the detail's ItemNo. This matches the schedule ID
                ' and ItemNo pair the send methods pass when they ask for a schedule's stored data
                ' sources.
                .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
                .ItemDisplaySeq = New Decimal(myItemNo)
                ' DataSourceName carries the registered name, such as MasterData. The send methods
                ' use it both to skip ReportParams and to decide whether an email has data.
                .DataSourceName = myDS_DataSourceName
                ' The fields cross over here. The model's DataSourceQuery takes the fully bound
                ' script, while DataSourceQueryPartialBinded takes the table's DataSourceQuery
                ' column.
                .DataSourceQuery = myDS_DataSourceQueryFullBind
                .DataSourceQueryPartialBinded = myDS_DataSourceQuery
                .DataSourceQueryRaw = myDS_DataSourceQueryRaw
                .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
                .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
                .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
                .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
                .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
                .Stamp = 0

            End With
            myModelDetailsReportQueryList.Add(mymyModelDetailsReportQuery)

        Next
        ' The data source rows are appended after the params row, so the params row always comes
        ' first in the list.
        paramAcEInvoiceEmailScheduleDReportQueryList.AddRange(myModelDetailsReportQueryList)

        Return mResult
    End Function

    ''' <summary>
    ''' Each pending email gets its own Try, so one failure marks only that row FAILED and the loop
    ''' moves on. Only an error outside the per-email block ends the run early.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail() As Boolean

        Dim myResult As Boolean

        ' Receives one row per pending email. Its columns feed the log text and the manager built
        ' for each email.
        Dim myDT_EInvoiceEmailList As New DataTable

        ' This connection is owned by this method and closed in Finally. Every adapter below
        ' reuses it while it is open.
        Dim myDBConnection_Final As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try

            ' If this open fails, the outer Catch records the error and marks the run Failed, and
            ' no pending email is touched.
            myDBConnection_Final.Open()

            ' Each result row is passed whole to the manager. It is also read here for
            ' AcEInvoiceEmailScheduleMID, ScheduleDateTime, ReportTitle, DocumentNumber,
            ' DocumentType and EnableEmailSendWithEmptyData, so the procedure must return those
            ' columns.
            Dim mySQL1 As String = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
            Using mySDA As New SqlClient.SqlDataAdapter(mySQL1, myDBConnection_Final)
                mySDA.SelectCommand.CommandType = CommandType.Text
                ' 600 seconds lets long report procedures finish before the command times out.
                mySDA.SelectCommand.CommandTimeout = 600
                ' The current time goes in as the schedule cut-off, together with this task's
                ' document type, task, project and company.
                mySDA.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now())
                mySDA.SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                ' The task ID is sent as text, matching how DoSyncData passes it to the task and
                ' document procedures.
                mySDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString)
                mySDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", AcEInvoiceProjectMID)
                mySDA.SelectCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
                mySDA.Fill(myDT_EInvoiceEmailList)
            End Using

            ' myItemNo counts emails from 1 for the progress text; with ten pending rows, the
            ' third reads [3/10].
            Dim myItemNo As Integer = 0
            Dim myTotalItem As Integer = myDT_EInvoiceEmailList.Rows.Count
            pbarMaster.Position = 0
            ' The bar's maximum is the pending count. It advances once per email, before that
            ' email is processed, so it reaches the maximum even when emails fail.
            pbarMaster.Properties.Maximum = myTotalItem

            For Each row As DataRow In myDT_EInvoiceEmailList.Rows

                Dim myAcCompanyID As String = row("AcCompanyID").ToString
                Dim myAcEInvoiceEmailScheduleMID As String = row("AcEInvoiceEmailScheduleMID").ToString
                ' These reads and the manager construction below sit outside the per-email Try. A
                ' null ScheduleDateTime or a failing constructor therefore ends the whole loop
                ' through the outer Catch instead of marking one row FAILED.
                Dim myScheduleDateTime As DateTime = Convert.ToDateTime(row("ScheduleDateTime"))
                Dim myReportTitle As String = row("ReportTitle").ToString
                Dim myDocumentNumber As String = row("DocumentNumber").ToString
                Dim myDocumentType As String = row("DocumentType").ToString
                ' Only the exact text "Y" enables sending with empty data; any other value,
                ' including null, counts as "N".
                Dim myEnableEmailSendWithEmptyData As Boolean = IIf(row("EnableEmailSendWithEmptyData").ToString = "Y", True, False)
                ' Set True only when the MasterData source returns at least one row. It is passed
                ' to DoReport_SendEmail and also chooses the log text stored for this email.
                Dim IS_EmailRecordCount As Boolean = False
                ' Captured once per email for the process and start dates. EmailSendEndDate takes
                ' Now() at save time instead.
                Dim myDatetimeNow As DateTime = Now()

                myItemNo = myItemNo + 1
                lblProgress.Text = String.Format("Sending scheduled email: {0} scheduled on {1} for report [{2}]...[{3}/{4}]", myAcEInvoiceEmailScheduleMID, myScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"), myReportTitle, myItemNo.ToString, myTotalItem.ToString)
                ' The same text goes to the task log, so each email's progress line is kept after
                ' the label is reset.
                DoAddLog(lblProgress.Text)

                Me.pbarMaster.Position += 1
                ' Lets the form repaint the label and progress bar between emails.
                Application.DoEvents()

                ' The manager is given FmyConnection, which DoSyncData closes before calling this
                ' method. Every query in this method uses myDBConnection_Final instead.
                Dim myManagerProcessor As New SmartEInvoiceEmailScheduleManager(row, FmyConnection)
                Try

                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", myDocumentNumber, myDocumentType))

                    'Email data source preparation ------------------------------------------------
                    DoAddLog("  Preparing email data sources...[1/9]")

                    ' Reads back the query rows DoSyncData stored for this schedule and ItemNo,
                    ' including the ReportParams row, and hands them to the manager. Step 5 then
                    ' walks the manager's EmailReportDataSource list.
                    Dim mySQL_EmailReportDataSource As String = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim myDT_EmailReportDataSource As New DataTable
                    Using mySDA As New SqlClient.SqlDataAdapter(mySQL_EmailReportDataSource, myDBConnection_Final)
                        mySDA.SelectCommand.CommandType = CommandType.Text
                        mySDA.SelectCommand.CommandTimeout = 600
                        ' All three arguments come from the manager's EmailHeader, built from the
                        ' pending row, rather than from the local copies read above.
                        mySDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myManagerProcessor.EmailHeader.AcEInvoiceEmailScheduleMID)
                        mySDA.SelectCommand.Parameters.AddWithValue("ItemNo", myManagerProcessor.EmailHeader.ItemNo)
                        mySDA.SelectCommand.Parameters.AddWithValue("AcCompanyID", myManagerProcessor.EmailHeader.AcCompanyID)
                        mySDA.Fill(myDT_EmailReportDataSource)
                    End Using
                    myManagerProcessor.DoAddEmailReportDataSources(myDT_EmailReportDataSource)

                    'Report profile setting and data source---------------------------------------
                    DoAddLog("  Preparing report dataset (Company Profile)...[2/9]")

                    ' Read again for each email, even though all emails of a run share the task's
                    ' company. An empty result is still handed to the manager.
                    Dim mySQL_CompanyProfile As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim myDT_CompanyProfile As New DataTable
                    Using mySDA As New SqlClient.SqlDataAdapter(mySQL_CompanyProfile, myDBConnection_Final)
                        mySDA.SelectCommand.CommandType = CommandType.Text
                        mySDA.SelectCommand.CommandTimeout = 600
                        mySDA.SelectCommand.Parameters.AddWithValue("AcCompanyID", myManagerProcessor.EmailHeader.AcCompanyID)
                        mySDA.Fill(myDT_CompanyProfile)
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[3/9]")
                    ' AcUserID is the user saved on the schedule from the task row, so each
                    ' email's report carries that user's name.
                    Dim mySQL_UserProfile As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim myDT_UserProfile As New DataTable
                    Using mySDA As New SqlClient.SqlDataAdapter(mySQL_UserProfile, myDBConnection_Final)
                        mySDA.SelectCommand.CommandType = CommandType.Text
                        mySDA.SelectCommand.CommandTimeout = 600
                        mySDA.SelectCommand.Parameters.AddWithValue("AcUserID", myManagerProcessor.EmailHeader.AcUserID)
                        mySDA.Fill(myDT_UserProfile)
                    End Using

                    ' The quoted names are the data source names the manager is given for these
                    ' two tables.
                    myManagerProcessor.DoAddReportData_CompanyProfile(myDT_CompanyProfile, "Company Profile")
                    myManagerProcessor.DoAddReportData_UserProfile(myDT_UserProfile, "User Profile")

                    'Report param and data source generation--------------------------------------
                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/9]")
                    ' Step 4 runs before the data source loop, which is why the ReportParams row
                    ' is skipped there.
                    myManagerProcessor.DoAddReportData_ReportParams()

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/9]")

                    'Add data source
                    For Each myDataSource In myManagerProcessor.EmailReportDataSource
                        ' The ReportParams row is skipped because step 4 has already added the
                        ' report parameters. Its stored query is never run here.
                        If myDataSource.DataSourceName.Equals("ReportParams") = False Then
                            ' A fresh table is used per data source, so rows from one stored query
                            ' never mix with another's.
                            Dim myDT_DataSource As New DataTable
                            ' The stored query text is executed as-is with no parameters, so it
                            ' must already carry every value it needs.
                            Dim mySQL_DataSource As String = myDataSource.DataSourceQuery
                            Using mySDA As New SqlClient.SqlDataAdapter(mySQL_DataSource, myDBConnection_Final)
                                mySDA.SelectCommand.CommandType = CommandType.Text
                                mySDA.SelectCommand.CommandTimeout = 600
                                ' Each stored query runs on this method's own open connection with
                                ' the same 600-second limit. A failure here is caught by the
                                ' per-email Catch and marks this email FAILED.
                                mySDA.Fill(myDT_DataSource)
                            End Using

                            ' Only the data source named exactly "MasterData" decides whether the
                            ' email has data. Detail sources may be empty, and the comparison is
                            ' case-sensitive.
                            If myDataSource.DataSourceName.Equals("MasterData") Then
                                ' Zero rows leaves the flag False; any positive count sets it, so
                                ' one MasterData row is enough.
                                If myDT_DataSource.Rows.Count > 0 Then
                                    IS_EmailRecordCount = True
                                End If
                            End If

                            'Put data set into report
                            myManagerProcessor.DoAddReportData(myDT_DataSource, myDataSource.DataSourceName)
                        End If
                    Next

                    'Report build and send email mails--------------------------------------------
                    DoAddLog("  Preparing report...[6/9]")
                    ' Passing Nothing for both arguments builds the report without a target folder
                    ' or file name. The consolidated path instead writes each PDF into the run
                    ' folder under its scheduled name.
                    myManagerProcessor.DoReport_Build(Nothing, Nothing)
                    DoAddLog("  Sending email...[7/9]")

                    ' Kept as one value so the send call and the log text below agree.
                    Dim IS_SendWhenDatasetIsZero As Boolean = myEnableEmailSendWithEmptyData
                    ' False marks a single, non-consolidated send with no zip path. The
                    ' consolidated method passes True and the zip file.
                    myManagerProcessor.DoReport_SendEmail(IS_SendWhenDatasetIsZero, IS_EmailRecordCount, False, Nothing)

                    DoAddLog("  Saving record state...[8/9]")

                    Dim myDT_AcEInvoiceEmailScheduleD As New DataTable
                    ' The detail row is reloaded by schedule ID and ItemNo. If it is not found, no
                    ' state is recorded.
                    Dim mySQL_AcEInvoiceEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    ' Updating needs a table filled by this adapter, since the command builder's
                    ' UPDATE works from the rows this adapter read.
                    Using mySDA As New SqlClient.SqlDataAdapter(mySQL_AcEInvoiceEmailScheduleD, myDBConnection_Final)
                        mySDA.SelectCommand.CommandType = CommandType.Text
                        mySDA.SelectCommand.CommandTimeout = 600
                        mySDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myManagerProcessor.EmailHeader.AcEInvoiceEmailScheduleMID)
                        mySDA.SelectCommand.Parameters.AddWithValue("ItemNo", myManagerProcessor.EmailHeader.ItemNo)
                        ' The builder derives the UPDATE from SELECT *, which needs the table's
                        ' key among the returned columns.
                        Dim myCommandBuilder As New SqlClient.SqlCommandBuilder(mySDA)
                        mySDA.Fill(myDT_AcEInvoiceEmailScheduleD)
                        If myDT_AcEInvoiceEmailScheduleD.Rows.Count > 0 Then
                            With myDT_AcEInvoiceEmailScheduleD.Rows(0)

                                'Record file attachment
                                If myManagerProcessor.EmailHeader.FileNameAttachment IsNot Nothing Then
                                    ' The stored name is cut to 100 characters; a 130-character
                                    ' name keeps its first 100.
                                    If myManagerProcessor.EmailHeader.FileNameAttachment.Length > 100 Then
                                        .Item("FileNameAttachment") = myManagerProcessor.EmailHeader.FileNameAttachment.Substring(0, 100)
                                    Else
                                        .Item("FileNameAttachment") = myManagerProcessor.EmailHeader.FileNameAttachment
                                    End If
                                End If

                                ' Subject and body are read back from the manager's header after
                                ' the send. The row stores whatever that header holds at this
                                ' point rather than the values set at scheduling.
                                .Item("EmailSubject") = myManagerProcessor.EmailHeader.EmailSubject
                                .Item("EmailMessageBodyMode") = myManagerProcessor.EmailHeader.EmailMessageBodyMode
                                .Item("EmailMessageBodyPlainText") = myManagerProcessor.EmailHeader.EmailMessageBodyPlainText
                                .Item("EmailMessageBodyHTML") = myManagerProcessor.EmailHeader.EmailMessageBodyHTML
                                ' SUCCESS is recorded even when nothing was sent because the data
                                ' was empty. Only EmailProcessLog tells the two cases apart.
                                .Item("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                                .Item("EmailProcessBy") = FProcessBy
                                ' Any trigger other than AUTO is recorded as MANUAL.
                                If SyncTriggerMethod = SyncTriggerMethodEnum.AUTO Then
                                    .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                Else
                                    .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                End If
                                ' The process date keeps only the day part of the time captured
                                ' before this email started, while the date-time keeps the full
                                ' value.
                                .Item("EmailProcessDate") = myDatetimeNow.Date
                                .Item("EmailProcessDateTime") = myDatetimeNow
                                .Item("EmailSendStartDate") = myDatetimeNow
                                .Item("EmailSendEndDate") = Now()
                                ' With the send-when-empty flag on, the log always says sent.
                                ' Otherwise it depends on whether MasterData returned rows.
                                If IS_SendWhenDatasetIsZero = True Then
                                    .Item("EmailProcessLog") = "Email sent successfully."
                                Else
                                    If IS_EmailRecordCount = True Then
                                        .Item("EmailProcessLog") = "Email sent successfully."
                                    Else
                                        .Item("EmailProcessLog") = "No email sent due to empty data."
                                    End If
                                End If
                                ' A successful send resets the retry count to 0.
                                .Item("EmailRetrySendCount") = 0
                                ' FileBatchID is whatever the manager's header holds after the
                                ' send. It replaces the empty AcEmailBatchID stored at scheduling.
                                .Item("AcEmailBatchID") = myManagerProcessor.EmailHeader.FileBatchID
                                ' The generated UPDATE matches the row by its original values. If
                                ' the row changed after the Fill above, Update throws, and the
                                ' per-email Catch records this email as FAILED.
                                mySDA.Update(myDT_AcEInvoiceEmailScheduleD)
                            End With
                        End If
                    End Using
                    DoAddLog("  Process completed.[9/9]")

                Catch ex As Exception
                    DoAddLog(ex.Message)
                    ' The message is added to SyncErrorLog, but SyncStatus is left unchanged; only
                    ' the outer Catch marks the run Failed.
                    Me.SyncErrorLog.AppendLine(ex.Message)
                    ' This failure recording is not wrapped in its own Try. If it throws, the
                    ' outer Catch ends the loop and the remaining emails wait for a later run.
                    Dim myDT_AcEInvoiceEmailScheduleD As New DataTable
                    Dim mySQL_AcEInvoiceEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using mySDA As New SqlClient.SqlDataAdapter(mySQL_AcEInvoiceEmailScheduleD, myDBConnection_Final)
                        mySDA.SelectCommand.CommandType = CommandType.Text
                        mySDA.SelectCommand.CommandTimeout = 600
                        ' The header was built before this Try, so its schedule ID and ItemNo are
                        ' available here even when the failure came from the first step.
                        mySDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myManagerProcessor.EmailHeader.AcEInvoiceEmailScheduleMID)
                        mySDA.SelectCommand.Parameters.AddWithValue("ItemNo", myManagerProcessor.EmailHeader.ItemNo)
                        Dim myCommandBuilder As New SqlClient.SqlCommandBuilder(mySDA)
                        mySDA.Fill(myDT_AcEInvoiceEmailScheduleD)
                        If myDT_AcEInvoiceEmailScheduleD.Rows.Count > 0 Then
                            With myDT_AcEInvoiceEmailScheduleD.Rows(0)

                                'Record file attachment
                                If myManagerProcessor.EmailHeader.FileNameAttachment IsNot Nothing Then
                                    If myManagerProcessor.EmailHeader.FileNameAttachment.Length > 100 Then
                                        .Item("FileNameAttachment") = myManagerProcessor.EmailHeader.FileNameAttachment.Substring(0, 100)
                                    Else
                                        .Item("FileNameAttachment") = myManagerProcessor.EmailHeader.FileNameAttachment
                                    End If
                                End If

                                .Item("EmailSubject") = myManagerProcessor.EmailHeader.EmailSubject
                                .Item("EmailMessageBodyMode") = myManagerProcessor.EmailHeader.EmailMessageBodyMode
                                .Item("EmailMessageBodyPlainText") = myManagerProcessor.EmailHeader.EmailMessageBodyPlainText
                                .Item("EmailMessageBodyHTML") = myManagerProcessor.EmailHeader.EmailMessageBodyHTML
                                ' Apart from status, log text and retry count, the fields written
                                ' here match the success path.
                                .Item("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                                .Item("EmailProcessBy") = FProcessBy
                                If SyncTriggerMethod = SyncTriggerMethodEnum.AUTO Then
                                    .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                Else
                                    .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                End If
                                .Item("EmailProcessDate") = myDatetimeNow.Date
                                .Item("EmailProcessDateTime") = myDatetimeNow
                                .Item("EmailSendStartDate") = myDatetimeNow
                                .Item("EmailSendEndDate") = Now()
                                ' The log keeps the exception's message after the fixed prefix, so
                                ' the cause is stored with the row as well as in SyncErrorLog.
                                .Item("EmailProcessLog") = String.Format("Process failed. {0}", ex.Message)
                                ' Each failure adds one to the stored retry count, for example 2
                                ' becomes 3. A later success resets it to 0.
                                .Item("EmailRetrySendCount") = Convert.ToInt32(.Item("EmailRetrySendCount")) + 1
                                .Item("AcEmailBatchID") = myManagerProcessor.EmailHeader.FileBatchID
                                mySDA.Update(myDT_AcEInvoiceEmailScheduleD)

                            End With
                        End If
                    End Using
                End Try
            Next

        Catch ex As Exception
            ' Rows not yet reached keep their current state and wait for a later run. SyncStatus
            ' becomes Failed even if some emails were already sent.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            ' Runs on success and failure alike; Close does nothing on a connection that never
            ' opened.
            myDBConnection_Final.Close()
            ' The dash replaces the last progress text once the method ends.
            lblProgress.Text = "-"
        End Try
    End Function


    ''' <summary>
    ''' All PDFs are built into paramCustomFilePath first. They are then zipped by size, one email
    ''' is sent per zip, and every document in a sent zip is recorded.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail_Consolidated(paramCustomFilePath As String) As Boolean
        Dim myResult As Boolean

        Dim myDT_EInvoiceEmailList As New DataTable

        ' Owned by this method as in the single-email path. All reads, the send and the state
        ' updates use it, and Finally closes it.
        Dim myDBConnection_Final As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try

            myDBConnection_Final.Open()

            ' Same pending query and arguments as the single-email path, so switching modes does
            ' not change which schedules are picked up.
            Dim mySQL1 As String = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
            Using mySDA As New SqlClient.SqlDataAdapter(mySQL1, myDBConnection_Final)
                mySDA.SelectCommand.CommandType = CommandType.Text
                mySDA.SelectCommand.CommandTimeout = 600
                mySDA.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now())
                mySDA.SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                mySDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString)
                mySDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", AcEInvoiceProjectMID)
                mySDA.SelectCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
                mySDA.Fill(myDT_EInvoiceEmailList)
            End Using

            Dim myItemNo As Integer = 0
            Dim myTotalItem As Integer = myDT_EInvoiceEmailList.Rows.Count
            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = myTotalItem

            ' Holds the header of each document whose report built without error, in build order.
            ' Its first entry later supplies the email settings for every zip.
            Dim myManagerProcessorList As New List(Of SmartEInvoiceEmailScheduleHeader)
            ' Both dictionaries are keyed by the header objects themselves. They remember each
            ' document's empty-data flag and MasterData result for the per-zip decision.
            Dim myDict_SendWhenDatasetIsZero As New Dictionary(Of SmartEInvoiceEmailScheduleHeader, Boolean)
            Dim myDict_EmailRecordCount As New Dictionary(Of SmartEInvoiceEmailScheduleHeader, Boolean)

            ' These two flags are shared across the build loop and reset per row. Each built
            ' document's values are kept, and each zip sets the flags again from its own
            ' documents before its email is sent and its log text saved.
            Dim IS_SendWhenDatasetIsZero As Boolean = True
            Dim IS_EmailRecordCount As Boolean = False

            ' One timestamp covers the whole batch, so every recorded row shares the same process
            ' date.
            Dim myDatetimeNow As DateTime = Now()

            For Each row As DataRow In myDT_EInvoiceEmailList.Rows

                ' Built before the per-row Try. An exception here, or in the row reads below,
                ' jumps to the outer Catch, which skips zipping and sending entirely, even for
                ' documents already built.
                Dim myManagerProcessor As New SmartEInvoiceEmailScheduleManager(row, FmyConnection)
                Dim myAcCompanyID As String = row("AcCompanyID").ToString
                Dim myAcEInvoiceEmailScheduleMID As String = row("AcEInvoiceEmailScheduleMID").ToString
                Dim myScheduleDateTime As DateTime = Convert.ToDateTime(row("ScheduleDateTime"))
                Dim myReportTitle As String = row("ReportTitle").ToString
                Dim myDocumentNumber As String = row("DocumentNumber").ToString
                Dim myDocumentType As String = row("DocumentType").ToString
                ' The scheduled attachment name is passed to the build so the PDF in the folder
                ' matches the name recorded for the document.
                Dim myFileNameAttachment As String = row("FileNameAttachment").ToString
                ' Same rule as the single path: only the text Y allows sending with empty data.
                IS_SendWhenDatasetIsZero = IIf(row("EnableEmailSendWithEmptyData").ToString = "Y", True, False)
                IS_EmailRecordCount = False

                myItemNo = myItemNo + 1
                lblProgress.Text = String.Format("Preparing scheduled email attachment: {0} scheduled on {1} for report [{2}]...[{3}/{4}]", myAcEInvoiceEmailScheduleMID, myScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"), myReportTitle, myItemNo.ToString, myTotalItem.ToString)
                DoAddLog(lblProgress.Text)

                ' The bar counts build steps here; the zip and send phase below does not move it.
                Me.pbarMaster.Position += 1
                Application.DoEvents()

                Try

                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", myDocumentNumber, myDocumentType))

                    'Email data source preparation ------------------------------------------------
                    DoAddLog("  Preparing email data sources...[1/6]")

                    Dim mySQL_EmailReportDataSource As String = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim myDT_EmailReportDataSource As New DataTable
                    Using mySDA As New SqlClient.SqlDataAdapter(mySQL_EmailReportDataSource, myDBConnection_Final)
                        mySDA.SelectCommand.CommandType = CommandType.Text
                        mySDA.SelectCommand.CommandTimeout = 600
                        mySDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myManagerProcessor.EmailHeader.AcEInvoiceEmailScheduleMID)
                        mySDA.SelectCommand.Parameters.AddWithValue("ItemNo", myManagerProcessor.EmailHeader.ItemNo)
                        mySDA.SelectCommand.Parameters.AddWithValue("AcCompanyID", myManagerProcessor.EmailHeader.AcCompanyID)
                        mySDA.Fill(myDT_EmailReportDataSource)
                    End Using
                    ' Steps 1 to 5 match the single-email path. Only step 6 differs, building a
                    ' file instead of sending.
                    myManagerProcessor.DoAddEmailReportDataSources(myDT_EmailReportDataSource)

                    'Report profile setting and data source---------------------------------------
                    DoAddLog("  Preparing report dataset (Company Profile)...[2/6]")

                    Dim mySQL_CompanyProfile As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim myDT_CompanyProfile As New DataTable
                    Using mySDA As New SqlClient.SqlDataAdapter(mySQL_CompanyProfile, myDBConnection_Final)
                        mySDA.SelectCommand.CommandType = CommandType.Text
                        mySDA.SelectCommand.CommandTimeout = 600
                        mySDA.SelectCommand.Parameters.AddWithValue("AcCompanyID", myManagerProcessor.EmailHeader.AcCompanyID)
                        mySDA.Fill(myDT_CompanyProfile)
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[3/6]")
                    Dim mySQL_UserProfile As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim myDT_UserProfile As New DataTable
                    Using mySDA As New SqlClient.SqlDataAdapter(mySQL_UserProfile, myDBConnection_Final)
                        mySDA.SelectCommand.CommandType = CommandType.Text
                        mySDA.SelectCommand.CommandTimeout = 600
                        mySDA.SelectCommand.Parameters.AddWithValue("AcUserID", myManagerProcessor.EmailHeader.AcUserID)
                        mySDA.Fill(myDT_UserProfile)
                    End Using

                    myManagerProcessor.DoAddReportData_CompanyProfile(myDT_CompanyProfile, "Company Profile")
                    myManagerProcessor.DoAddReportData_UserProfile(myDT_UserProfile, "User Profile")

                    'Report param and data source generation--------------------------------------
                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/6]")
                    myManagerProcessor.DoAddReportData_ReportParams()

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/6]")

                    'Add data source
                    For Each myDataSource In myManagerProcessor.EmailReportDataSource
                        ' ReportParams is skipped for the same reason as in the single path: step
                        ' 4 has already added it.
                        If myDataSource.DataSourceName.Equals("ReportParams") = False Then
                            Dim myDT_DataSource As New DataTable
                            Dim mySQL_DataSource As String = myDataSource.DataSourceQuery
                            Using mySDA As New SqlClient.SqlDataAdapter(mySQL_DataSource, myDBConnection_Final)
                                mySDA.SelectCommand.CommandType = CommandType.Text
                                mySDA.SelectCommand.CommandTimeout = 600
                                mySDA.Fill(myDT_DataSource)
                            End Using

                            ' MasterData alone decides IS_EmailRecordCount for this document, as
                            ' in the single path.
                            If myDataSource.DataSourceName.Equals("MasterData") Then
                                If myDT_DataSource.Rows.Count > 0 Then
                                    IS_EmailRecordCount = True
                                End If
                            End If

                            'Put data set into report
                            myManagerProcessor.DoAddReportData(myDT_DataSource, myDataSource.DataSourceName)
                        End If
                    Next

                    'Report build --------------------------------------------
                    DoAddLog("  Preparing report...[6/6]")
                    ' The build writes the PDF into the run folder under the scheduled attachment
                    ' name; no email is sent per document.
                    myManagerProcessor.DoReport_Build(paramCustomFilePath, myFileNameAttachment)

                    ' Only documents whose report built without error are added here. A failed
                    ' build is logged but its schedule row is left unchanged, and it is not part
                    ' of any zip.
                    myManagerProcessorList.Add(myManagerProcessor.EmailHeader)
                    ' The flags are stored per header after a successful build, so the zip loop
                    ' can combine them for the documents each zip holds.
                    myDict_SendWhenDatasetIsZero(myManagerProcessor.EmailHeader) = IS_SendWhenDatasetIsZero
                    myDict_EmailRecordCount(myManagerProcessor.EmailHeader) = IS_EmailRecordCount

                Catch ex As Exception
                    ' A failed build is logged and the loop moves on; SyncStatus is not changed
                    ' for it.
                    DoAddLog(ex.Message)
                    Me.SyncErrorLog.AppendLine(ex.Message)
                End Try
            Next

            'Trigger Zip
            Dim myTotalMergeFiles As Integer = 0
            Dim myFileZipName As String = ""
            ' With no successfully built document, no zip is made and no email is sent.
            If myManagerProcessorList.Count > 0 Then
                ' The zip loop compares each header's AttachmentZipFileName with the zip paths. A
                ' built document whose header holds no matching path is never recorded and keeps
                ' its scheduled status.
                CreateZipBySize(paramCustomFilePath, myFileZipName, myTotalMergeFiles, myManagerProcessorList)

                'Send Consolidated Email
                If myTotalMergeFiles > 0 Then

                    ' Declared outside the zip loop and set before each Try, so the Catch knows
                    ' which zip was in hand when an error hit.
                    Dim myAttachmentZipFileName As String = ""

                        ' Raised only after a successful send, so a failed zip does not advance
                        ' it. With three zips and the second failing, the logs read 1/3, 2/3, 2/3.
                        Dim mySendNo As Integer = 1
                        ' Zip files are matched by the name prefix and ordered by the number after
                        ' it, not by text. Parts 1, 2 and 10 go out as 1, 2, 10 rather than 1, 10,
                        ' 2. A name whose remainder does not parse as a number gets 0 and sorts
                        ' first.
                        Dim myZipFiles = Directory.GetFiles(paramCustomFilePath, myFileZipName & "*.zip").OrderBy(Function(f)
                                                                                                                     ' The sort key starts from the file name without
                                                                                                                     ' .zip; the shared prefix is removed and the rest
                                                                                                                     ' parsed as a number.
                                                                                                                     Dim FileName As String = Path.GetFileNameWithoutExtension(f)
                                                                                                                     Dim number As Integer = 0
                                                                                                                     ' Replace removes every occurrence of the prefix,
                                                                                                                     ' not only the leading one. TryParse leaves 0 when
                                                                                                                     ' the rest is not a number.
                                                                                                                     Integer.TryParse(FileName.Replace(myFileZipName, ""), number)
                                                                                                                     Return number
                                                                                                                 End Function)
                        ' GetFiles has already read the folder, so the count and the loop below
                        ' see the same set of zips.
                        Dim myTotalZipFiles As Integer = myZipFiles.Count()

                        For Each _FileFullName As String In myZipFiles
                            myAttachmentZipFileName = _FileFullName
                            ' Set True right after the send returns. A failure while recording
                            ' SUCCESS rows for a sent zip therefore does not mark its documents
                            ' FAILED.
                            Dim myIsZipEmailSent As Boolean = False
                            Try
                            ' The match is an exact string comparison against the full zip path,
                            ' so a header must hold the same path text.
                            Dim ConSoList As List(Of SmartEInvoiceEmailScheduleHeader) = myManagerProcessorList.Where(Function(x) x.AttachmentZipFileName = _FileFullName).ToList()
                            ' Distinct document dates in yyyyMMdd form are sorted and joined with
                            ' underscores. A zip with documents from two days gives two parts,
                            ' earlier first.
                            Dim myreportName As String = String.Join("_",
                                                                    ConSoList.Select(Function(x) x.EInvoiceDate.ToString("yyyyMMdd")).Distinct().OrderBy(Function(x) x)
                                                                    )

                            DoAddLog($"  Sending email [{mySendNo}/{myTotalZipFiles}...")
                            ' Every zip is sent through a manager built from the first header in
                            ' the whole list, not the first header of this zip. The first
                            ' successfully built document therefore supplies the email settings
                            ' for every zip.
                            Dim myManagerProcessorMerging As New SmartEInvoiceEmailScheduleManager(myManagerProcessorList(0), myDBConnection_Final)
                            ' These two settings and the date string are set on the merging
                            ' manager before its only call, DoReport_SendEmail.
                            myManagerProcessorMerging.IsCustomScript = True
                            myManagerProcessorMerging.IsCustomScriptEnableConsoEmail = True
                            myManagerProcessorMerging.strEInvoiceDateConcat = myreportName
                            ' A zip allows empty data if any of its documents does, and has data
                            ' if any document's MasterData had rows. With two documents, one empty
                            ' and one with rows, both end up logged as sent.
                            IS_SendWhenDatasetIsZero = ConSoList.Any(Function(x) myDict_SendWhenDatasetIsZero(x))
                            IS_EmailRecordCount = ConSoList.Any(Function(x) myDict_EmailRecordCount(x))
                            ' True marks a consolidated send, and the zip path is the attachment;
                            ' the flags are the zip-wide values just computed.
                            myManagerProcessorMerging.DoReport_SendEmail(IS_SendWhenDatasetIsZero, IS_EmailRecordCount, True, _FileFullName)
                            myIsZipEmailSent = True
                            mySendNo += 1

                            DoAddLog("  Saving record state...")

                            ' Each document of this zip is marked SUCCESS only after its zip has
                            ' been sent.
                            For Each item In ConSoList

                                Dim myDT_AcEInvoiceEmailScheduleD As New DataTable
                                Dim mySQL_AcEInvoiceEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                                Using mySDA As New SqlClient.SqlDataAdapter(mySQL_AcEInvoiceEmailScheduleD, myDBConnection_Final)
                                    mySDA.SelectCommand.CommandType = CommandType.Text
                                    mySDA.SelectCommand.CommandTimeout = 600
                                    ' Each document is reloaded by its own schedule ID and ItemNo,
                                    ' so every row in the zip is updated separately.
                                    mySDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", item.AcEInvoiceEmailScheduleMID)
                                    mySDA.SelectCommand.Parameters.AddWithValue("ItemNo", item.ItemNo)
                                    Dim myCommandBuilder As New SqlClient.SqlCommandBuilder(mySDA)
                                    mySDA.Fill(myDT_AcEInvoiceEmailScheduleD)
                                    If myDT_AcEInvoiceEmailScheduleD.Rows.Count > 0 Then
                                        With myDT_AcEInvoiceEmailScheduleD.Rows(0)

                                            'Record file attachment
                                            If item.FileNameAttachment IsNot Nothing Then
                                                If item.FileNameAttachment.Length > 100 Then
                                                    .Item("FileNameAttachment") = item.FileNameAttachment.Substring(0, 100)
                                                Else
                                                    .Item("FileNameAttachment") = item.FileNameAttachment
                                                End If
                                            End If

                                            ' Subject and body come from each document's own
                                            ' header, while the email actually sent used the
                                            ' settings of the first header in the list.
                                            .Item("EmailSubject") = item.EmailSubject
                                            .Item("EmailMessageBodyMode") = item.EmailMessageBodyMode
                                            .Item("EmailMessageBodyPlainText") = item.EmailMessageBodyPlainText
                                            .Item("EmailMessageBodyHTML") = item.EmailMessageBodyHTML
                                            .Item("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                                            .Item("EmailProcessBy") = FProcessBy
                                            If SyncTriggerMethod = SyncTriggerMethodEnum.AUTO Then
                                                .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                            Else
                                                .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                            End If
                                            ' All rows share the batch-wide myDatetimeNow, while
                                            ' EmailSendEndDate takes the time of each row's own
                                            ' update.
                                            .Item("EmailProcessDate") = myDatetimeNow.Date
                                            .Item("EmailProcessDateTime") = myDatetimeNow
                                            .Item("EmailSendStartDate") = myDatetimeNow
                                            .Item("EmailSendEndDate") = Now()
                                            ' The log text uses the zip-wide flags, so every
                                            ' document in one zip gets the same message regardless
                                            ' of its own MasterData result.
                                            If IS_SendWhenDatasetIsZero = True Then
                                                .Item("EmailProcessLog") = "Email sent successfully."
                                            Else
                                                If IS_EmailRecordCount = True Then
                                                    .Item("EmailProcessLog") = "Email sent successfully."
                                                Else
                                                    .Item("EmailProcessLog") = "No email sent due to empty data."
                                                End If
                                            End If
                                            .Item("EmailRetrySendCount") = 0
                                            .Item("AcEmailBatchID") = item.FileBatchID
                                            ' Each document's update is a separate statement. A
                                            ' throw here reaches the Catch with the zip already
                                            ' sent, so the documents of this zip not yet updated
                                            ' stay unrecorded.
                                            mySDA.Update(myDT_AcEInvoiceEmailScheduleD)
                                        End With
                                    End If
                                End Using
                            Next

                    Catch ex As Exception
                        ' Only documents in the zip being handled when the error hit are marked
                        ' FAILED, and only if that zip was not sent yet. Zips already sent keep
                        ' their SUCCESS rows, and the later zips are still sent.
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine(ex.Message)
                        ' The condition depends on an item only through its zip path. The list is
                        ' therefore every document matching the current zip, or empty once that
                        ' zip was sent.
                        Dim myFailedList As List(Of SmartEInvoiceEmailScheduleHeader) = myManagerProcessorList.Where(Function(x) Not myIsZipEmailSent AndAlso x.AttachmentZipFileName = myAttachmentZipFileName).ToList()
                        For Each item In myFailedList

                            Dim myDT_AcEInvoiceEmailScheduleD As New DataTable
                            Dim mySQL_AcEInvoiceEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                            Using mySDA As New SqlClient.SqlDataAdapter(mySQL_AcEInvoiceEmailScheduleD, myDBConnection_Final)
                                mySDA.SelectCommand.CommandType = CommandType.Text
                                mySDA.SelectCommand.CommandTimeout = 600
                                mySDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", item.AcEInvoiceEmailScheduleMID)
                                mySDA.SelectCommand.Parameters.AddWithValue("ItemNo", item.ItemNo)
                                Dim myCommandBuilder As New SqlClient.SqlCommandBuilder(mySDA)
                                mySDA.Fill(myDT_AcEInvoiceEmailScheduleD)
                                If myDT_AcEInvoiceEmailScheduleD.Rows.Count > 0 Then
                                    With myDT_AcEInvoiceEmailScheduleD.Rows(0)

                                        'Record file attachment
                                        If item.FileNameAttachment IsNot Nothing Then
                                            If item.FileNameAttachment.Length > 100 Then
                                                .Item("FileNameAttachment") = item.FileNameAttachment.Substring(0, 100)
                                            Else
                                                .Item("FileNameAttachment") = item.FileNameAttachment
                                            End If
                                        End If

                                        .Item("EmailSubject") = item.EmailSubject
                                        .Item("EmailMessageBodyMode") = item.EmailMessageBodyMode
                                        .Item("EmailMessageBodyPlainText") = item.EmailMessageBodyPlainText
                                        .Item("EmailMessageBodyHTML") = item.EmailMessageBodyHTML
                                        ' Only documents whose zip failed before sending reach
                                        ' this FAILED record.
                                        .Item("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                                        .Item("EmailProcessBy") = FProcessBy
                                        If SyncTriggerMethod = SyncTriggerMethodEnum.AUTO Then
                                            .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                        Else
                                            .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                        End If
                                        .Item("EmailProcessDate") = myDatetimeNow.Date
                                        .Item("EmailProcessDateTime") = myDatetimeNow
                                        .Item("EmailSendStartDate") = myDatetimeNow
                                        .Item("EmailSendEndDate") = Now()
                                        ' The same exception message is stored on every document
                                        ' of the failed zip.
                                        .Item("EmailProcessLog") = String.Format("Process failed. {0}", ex.Message)
                                        .Item("EmailRetrySendCount") = Convert.ToInt32(.Item("EmailRetrySendCount")) + 1
                                        .Item("AcEmailBatchID") = item.FileBatchID
                                        mySDA.Update(myDT_AcEInvoiceEmailScheduleD)
                                    End With
                                End If
                            End Using
                        Next
                    End Try
                        Next
                        ' Logged once after all zips, whether or not any of them failed.
                        DoAddLog("  Process completed.")
                End If
            End If

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            ' An error outside the per-zip Try, for example from CreateZipBySize or the folder
            ' read, lands here and marks the run Failed.
            SyncStatus = SyncStatusEnum.Failed
        Finally
            ' Closed in every case, including when zipping or sending failed.
            myDBConnection_Final.Close()
            lblProgress.Text = "-"
        End Try

    End Function

    ''' <summary>
    ''' The first phase creates an email schedule for each document of each active task. The second
    ''' phase builds and sends the pending emails, either singly or as zips.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        'Call this base function to implement logging features
        MyBase.DoSyncData()

        ' This connection serves the scheduling phase only and is closed before sending starts.
        FmyConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        ' An open failure is only logged. The scheduling Try below still runs, and its first query
        ' uses this connection.
        Try
            FmyConnection.Open()
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
        End Try
        ' Millisecond-precision start time, passed as the first argument to AddToTaskLog on the
        ' failure path.
        Dim myLogDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim logTimeRun As Integer = 1
        Dim logHasRunError As Boolean = False
        Dim logErrorMessage As String = String.Empty
        ' Start and finish times are compared only on the failure path, where their difference
        ' becomes the run's duration.
        Dim logStartRunDate As DateTime = Now()
        Dim logFinishRunDate As DateTime = Now()
        Dim logWarningMessage As String = String.Empty
        Dim logDetailInfo As String = String.Empty
        ' Counters for the task progress text; the second of five active tasks shows [2/5].
        Dim TotalRecord_Activate As Integer = 0
        Dim Counter_Activate As Integer = 0
        Dim IS_BatchAuto As Boolean = False
        ' Chooses between the two send methods at the end. During scheduling it also switches the
        ' file naming and the output folder.
        Dim IS_EnabledBatchEmailZipfile As Boolean = False
        ' When True, Customize_EmailToFromReportProfile replaces each document's buyer address.
        Dim IS_CustomizedEmail_MailToFromReportProfile As Boolean = False
        Dim Customize_EmailToFromReportProfile As String = String.Empty
        Dim CustomFileName As String = String.Empty
        ' Stays Nothing without a custom script. Both of its readers, the batch folder choice and
        ' the consolidated send, run only when IS_EnabledBatchEmailZipfile is True, which can be
        ' set only in the branch that also fills this path.
        Dim CustomFilePath As String = Nothing

        ' Reset so the bar starts empty; each task later sets its own maximum to its document
        ' count.
        pbarMaster.Properties.Maximum = 0
        pbarMaster.Position = 0

        Dim myPM As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try

            ' The presence of a custom script switches on batch mode and the consolidate,
            ' recipient and file name options read from it.
            If Not String.IsNullOrEmpty(CustomScript) Then
                ' A missing or unparsable value leaves the flag False, because TryParse writes
                ' False on failure.
                Boolean.TryParse(GetXmlValue(CustomScript, "ConsolidateEmail"), IS_EnabledBatchEmailZipfile)
                ' Same TryParse rule as above: a missing or unparsable value leaves the custom
                ' recipient off.
                Boolean.TryParse(GetXmlValue(CustomScript, "IsCustomize_MailTo"), IS_CustomizedEmail_MailToFromReportProfile)
                ' Taken as read from the script, with no trimming or splitting. It becomes the To
                ' address of every document when the flag above is True.
                Customize_EmailToFromReportProfile = GetXmlValue(CustomScript, "Customize_MailTo")
                ' When not empty, this template replaces the report title as the file name, with
                ' the document type and number merged in.
                CustomFileName = GetXmlValue(CustomScript, "CustomFileName")

                ' The folder name has one-second resolution, so two runs started in the same
                ' second share one folder.
                CustomFilePath = $"{Application.StartupPath}\Email\Schedule\EInvoice\{FReportObjectID}\{Now().ToString("yyyyMMddHHmmss")}"


                ' IS_BatchAuto follows only whether CustomScript is present, not the
                ' ConsolidateEmail value. A script with ConsolidateEmail false still passes
                ' IsCustomEmailTask "Y".
                IS_BatchAuto = True
            End If

            ' Returns the active email tasks for this task type, document type and company. Each
            ' row supplies the email setting, recipients, report format and message text for its
            ' documents.
            Dim cmdGetActiveEInvoiceTask As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTask @AcEInvoiceTaskMID#s, @DocumentType#s, @AcCompanyID#s, @LastSyncDate#t")
            cmdGetActiveEInvoiceTask.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
            cmdGetActiveEInvoiceTask.SetParameter("DocumentType", FDocumentType, True)
            cmdGetActiveEInvoiceTask.SetParameter("AcCompanyID", AcCompanyID, True)
            ' The same last-sync date is passed to both the task query and the document query.
            cmdGetActiveEInvoiceTask.SetParameter("LastSyncDate", GetLastSyncDateByType())
            ' Runs on FmyConnection, the connection opened at the start of this method.
            Dim tblActiveEInvoiceTask As DataTable = cmdGetActiveEInvoiceTask.ExecuteDataTable(FmyConnection)

            'progress bar Max value has to reset
            TotalRecord_Activate = tblActiveEInvoiceTask.Rows.Count
            For Each rowActiveEInvoiceTask As DataRow In tblActiveEInvoiceTask.Rows

                Counter_Activate = Counter_Activate + 1
                ' Each task row's AcEInvoiceEmailMID is passed to the document query, so documents
                ' are fetched per task.
                Dim AcEInvoiceEmailMID As String = rowActiveEInvoiceTask("AcEInvoiceEmailMID").ToString
                ' This local hides the member of the same name. The document query reaches the
                ' member as Me.AcEInvoiceTaskMID, while the schedule header stores this row value.
                Dim AcEInvoiceTaskMID As String = rowActiveEInvoiceTask("AcEInvoiceTaskMID").ToString
                ' The project comes from the member, not the task row, so every schedule of the
                ' run carries the same project.
                Dim AcEInvoiceProjectMID As String = Me.AcEInvoiceProjectMID
                Dim AcCompanyEmailSettingID As String = rowActiveEInvoiceTask("AcCompanyEmailSettingID").ToString
                Dim AcCompanyEmailMessageID As String = rowActiveEInvoiceTask("AcCompanyEmailMessageID").ToString
                ' Starts empty and is set for each document below, from either the custom address
                ' or the buyer's addresses.
                Dim Email_TO As String = String.Empty
                Dim Email_CC As String = rowActiveEInvoiceTask("Email_CC").ToString
                Dim Email_BCC As String = rowActiveEInvoiceTask("Email_BCC").ToString
                Dim AcObjectID As String = rowActiveEInvoiceTask("AcObjectID").ToString
                Dim AcReportFormatID As String = rowActiveEInvoiceTask("AcReportFormatID").ToString
                Dim ReportTitle As String = rowActiveEInvoiceTask("ReportTitle").ToString
                ' Both schedule dates are Today(), which is midnight of the run day, so
                ' ScheduleDateTime is earlier than the Now() value the send methods pass.
                Dim ScheduleDateFrom As DateTime = Today()
                Dim ScheduleDateTo As DateTime = Today()
                Dim AcUserID As String = rowActiveEInvoiceTask("AcUserID").ToString
                Dim CreateBy As String = FProcessBy
                ' One timestamp per task, so all schedules created for a task share CreateDate and
                ' EditDate.
                Dim CreateDate As DateTime = Now()

                ' The task's subject and body are copied onto every detail as scheduled. The send
                ' methods later overwrite them with the manager's header values.
                Dim rowActiveEInvoiceEmailSubject As String = rowActiveEInvoiceTask("EmailSubject").ToString
                Dim rowActiveEInvoiceEmailMessageBodyMode As String = rowActiveEInvoiceTask("EmailMessageBodyMode").ToString
                Dim rowActiveEInvoiceEmailMessageBodyPlainText As String = rowActiveEInvoiceTask("EmailMessageBodyPlainText").ToString
                Dim rowActiveEInvoiceEmailMessageBodyHTML As String = rowActiveEInvoiceTask("EmailMessageBodyHTML").ToString
                lblProgress.Text = String.Format("Process activate tasks:  {0}...[{1}/{2}]", AcEInvoiceTaskMID, Counter_Activate.ToString, TotalRecord_Activate.ToString)
                DoAddLog(lblProgress.Text)

                ' Fetches the documents of this task to schedule; IsCustomEmailTask is Y whenever
                ' a custom script is present.
                Dim cmdGetActiveEInvoiceTaskDocument As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTaskDocument @AcEInvoiceTaskMID#s, @DocumentType#s, @AcEInvoiceEmailMID#s, @AcCompanyID#s, @LastSyncDate#t, @IsCustomEmailTask#s")
                cmdGetActiveEInvoiceTaskDocument.SetParameter("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString, True)
                cmdGetActiveEInvoiceTaskDocument.SetParameter("DocumentType", FDocumentType, True)
                cmdGetActiveEInvoiceTaskDocument.SetParameter("AcEInvoiceEmailMID", AcEInvoiceEmailMID, True)
                cmdGetActiveEInvoiceTaskDocument.SetParameter("AcCompanyID", AcCompanyID, True)
                cmdGetActiveEInvoiceTaskDocument.SetParameter("LastSyncDate", GetLastSyncDateByType())
                cmdGetActiveEInvoiceTaskDocument.SetParameter("IsCustomEmailTask", IIf(IS_BatchAuto, "Y", "N"))
                ' An empty result schedules nothing for this task, but the progress bar is still
                ' reset for it.
                Dim tblActiveEInvoiceTaskDoc As DataTable = cmdGetActiveEInvoiceTaskDocument.ExecuteDataTable(FmyConnection)

                Dim CounterDoc As Integer = 0
                Dim TotalRecordDoc As Integer = tblActiveEInvoiceTaskDoc.Rows.Count
                'progress bar Max value has to reset
                pbarMaster.Properties.Maximum = TotalRecordDoc
                ' The bar restarts for each task, so it shows progress within the current task
                ' only.
                pbarMaster.Position = 0
                Application.DoEvents()
                For Each row As DataRow In tblActiveEInvoiceTaskDoc.Rows
                    CounterDoc = CounterDoc + 1
                    Dim DocumentSource As String = row("DocumentSource").ToString
                    Dim DocumentType As String = row("DocumentType").ToString
                    Dim DocumentNumber As String = row("DocumentNumber").ToString
                    Dim AcLocationID As String = row("AcLocationID").ToString
                    ' A null DocumentDate makes Convert.ToDateTime throw, which ends scheduling
                    ' for all remaining documents and tasks.
                    Dim DocumentDate As DateTime = Convert.ToDateTime(row("DocumentDate"))
                    Dim DocumentCardID As String = row("DocumentCardID").ToString
                    Dim ReferenceNumber As String = row("ReferenceNumber").ToString

                    ' When the custom recipient is on, it replaces the buyer address on every
                    ' document of every task.
                    If IS_CustomizedEmail_MailToFromReportProfile Then
                        ' The same custom address goes to every document, whoever its buyer is.
                        Email_TO = Customize_EmailToFromReportProfile
                    Else
                        ' Buyer addresses may be separated by commas or semicolons; each part is
                        ' trimmed and blanks are dropped before rejoining with commas. "A; B,,"
                        ' becomes "A,B".
                        Email_TO = String.Join(",", row("EInvoiceRegEmail_Buyer").ToString.Split({","c, ";"c}).Select(Function(s) s.Trim).Where(Function(s) s.Length > 0).ToArray)
                    End If

                    lblProgress.Text = String.Format("  Generate scheduled email for Document: {0}...[{1}/{2}]", DocumentNumber, CounterDoc.ToString, TotalRecordDoc.ToString)
                    DoAddLog(lblProgress.Text)

                    Me.pbarMaster.Position += 1
                    Application.DoEvents()

                    ' One header model per document; its GUID becomes the key that links the
                    ' detail and report query rows.
                    Dim myModel As New AcEInvoiceEmailScheduleM
                    With myModel
                        .AcEInvoiceEmailScheduleMID = Guid.NewGuid.ToString
                        ' AcEInvoiceEmailMID is the value read from the task row.
                        .AcEInvoiceEmailMID = AcEInvoiceEmailMID
                        ' This is the task row value held in the local of the same name, not the
                        ' member passed to the document query.
                        .AcEInvoiceTaskMID = AcEInvoiceTaskMID
                        .AcEInvoiceProjectMID = AcEInvoiceProjectMID
                        .AcLocationID = AcLocationID
                        .DocumentSource = DocumentSource
                        .DocumentType = DocumentType
                        .DocumentDate = DocumentDate
                        .DocumentCardID = DocumentCardID
                        .DocumentNumber = DocumentNumber
                        .ReferenceNumber = ReferenceNumber
                        ' Every schedule created here is active.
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
                        .CreateBy = CreateBy
                        .CreateDate = CreateDate
                        ' EditBy and EditDate start equal to the creation values.
                        .EditBy = CreateBy
                        .EditDate = CreateDate
                        .Stamp = 0
                    End With

                    ' A list with a single detail, because DoSaveToDatabase takes a list.
                    Dim myModelDetailsList As New List(Of AcEInvoiceEmailScheduleD)
                    Dim myModelDetails As New AcEInvoiceEmailScheduleD

                    ' The default folder is shared by all runs. In batch mode every document of
                    ' this run goes into the run's own timestamped folder instead.
                    Dim myFilePath As String = String.Format("{0}\Email\Schedule\EInvoice\{1}", Application.StartupPath, FReportObjectID)
                    ' Every attachment is a PDF; the extension is added to both the full path and
                    ' the stored attachment name.
                    Dim myFileExtension As String = ".pdf"
                    Dim myFileName As String = String.Empty
                    ' Without a custom name, a document takes the report title as its file name,
                    ' with its document number added when consolidating.
                    If String.IsNullOrEmpty(CustomFileName) Then
                        ' ReportTitle Debit Note with DocumentNumber DN001 gives Debit Note_DN001
                        ' when consolidating, before auto-correction. Without consolidation, every
                        ' document of a task takes the bare title, so their files share one name
                        ' in the shared folder.
                        myFileName = SmartLib.DoFileNameAutoCorrection(If(IS_EnabledBatchEmailZipfile, String.Format("{0}_{1}", ReportTitle, DocumentNumber), ReportTitle))
                    Else
                        ' The custom template receives the document type and number for its
                        ' tokens, and the result passes through the same auto-correction.
                        myFileName = SmartLib.DoFileNameAutoCorrection(DoFileNameByMergeToken(DocumentType, DocumentNumber, CustomFileName))
                    End If
                    If IS_EnabledBatchEmailZipfile Then
                        ' CustomFilePath is always set when this flag is True, since both come
                        ' from the same custom script branch.
                        myFilePath = CustomFilePath
                    End If
                    Dim myFileFullName As String = String.Format("{0}\{1}{2}", myFilePath, myFileName, myFileExtension)
                    ' Created only when absent; CreateDirectory also makes any missing parent
                    ' folders along the path.
                    If Not Directory.Exists(myFilePath) Then
                        Directory.CreateDirectory(myFilePath)
                    End If

                    With myModelDetails
                        .AcEInvoiceEmailScheduleDID = Guid.NewGuid.ToString
                        .AcEInvoiceEmailScheduleMID = myModel.AcEInvoiceEmailScheduleMID
                        ' Each schedule has exactly one detail with ItemNo 1. The send methods
                        ' look detail rows up by schedule ID together with ItemNo.
                        .ItemNo = 1
                        .ItemDisplaySeq = New Decimal(1)
                        .AcCompanyID = myModel.AcCompanyID
                        ' ScheduleDate and ScheduleDateTime are both the run day's midnight, taken
                        ' from the header.
                        .ScheduleDate = myModel.ScheduleDateFrom
                        .ScheduleDateTime = myModel.ScheduleDateFrom
                        ' All three report dates are DocumentDate, so the report range covers the
                        ' document's own day.
                        .Report_AsAtDate = DocumentDate
                        .Report_DateFrom = DocumentDate
                        .Report_DateTo = DocumentDate
                        .FileAttachment = Nothing
                        ' Only the file name with its extension is stored, without the folder. The
                        ' consolidated send reads this name back to name the built PDF.
                        .FileNameAttachment = String.Format("{0}{1}", myFileName, myFileExtension)
                        ' Schedules created here are not password protected.
                        .FileIsPasswordProtected = "N"
                        .FilePassword = String.Empty
                        .EmailSubject = rowActiveEInvoiceEmailSubject
                        .EmailMessageBodyMode = rowActiveEInvoiceEmailMessageBodyMode
                        .EmailMessageBodyPlainText = rowActiveEInvoiceEmailMessageBodyPlainText
                        .EmailMessageBodyHTML = rowActiveEInvoiceEmailMessageBodyHTML
                        ' Each new detail starts as SCHEDULED with empty processing fields. The
                        ' send methods replace these with SUCCESS or FAILED.
                        .EmailProcessStatus = SmartEInvoiceEmailScheduleManager.SystemEmailProcessStatus.SCHEDULED.ToString
                        .EmailProcessBy = String.Empty
                        .EmailProcessMethod = String.Empty
                        .EmailProcessDate = Nothing
                        .EmailProcessDateTime = Nothing
                        .EmailSendStartDate = Nothing
                        .EmailSendEndDate = Nothing
                        .EmailProcessLog = String.Empty
                        .EmailMessageFile = Nothing
                        ' The retry count starts at 0 and is raised by one on each recorded
                        ' failure.
                        .EmailRetrySendCount = 0
                        .AcEmailBatchID = String.Empty
                        .CreateBy = myModel.CreateBy
                        .CreateDate = myModel.CreateDate
                        .EditBy = myModel.EditBy
                        .EditDate = myModel.EditDate
                        .Stamp = myModel.Stamp
                        ' Every schedule created here stores "N", so only "Y" rows created
                        ' elsewhere send with empty data.
                        .EnableEmailSendWithEmptyData = "N"
                    End With
                    'Add File 
                    myModelDetailsList.Add(myModelDetails)
                    '------

                    Dim myModelDetailsReportQueryList As New List(Of AcEInvoiceEmailScheduleDReportQuery)
                    ' The return value is not checked; the list is filled by reference and saved
                    ' below.
                    DoGenerate_AcEInvoiceEmailScheduleDReportQuery(myModelDetailsReportQueryList, myModelDetails, myModel)

                    ' Filled by DoSaveToDatabase only when the save fails.
                    Dim ErrorMessage As String = String.Empty
                    ' A failed save throws and stops scheduling of the remaining documents and
                    ' tasks. Schedules saved before that stay in the table and are still picked up
                    ' by the send phase below.
                    If DoSaveToDatabase(myModel, myModelDetailsList, myModelDetailsReportQueryList, ErrorMessage) = False Then
                        ' The thrown message joins the fixed text with the save error. The Catch
                        ' below stores it in SyncErrorLog and passes it to the task log.
                        Throw New Exception("Failed to save to database. " & ErrorMessage)
                    End If

                    ' Logged after each document's schedule has been written.
                    lblProgress.Text = String.Format("    Generated scheduled email for Document saved to database.")
                    DoAddLog(lblProgress.Text)

                Next

            Next

            ' The bar is cleared after all tasks, before the send phase sets its own maximum.
            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0

            lblProgress.Text = "Process completed."
            Application.DoEvents()

            ' Success here covers scheduling only; the send methods can still set Failed later in
            ' the same call.
            SyncStatus = SyncStatusEnum.Success

        Catch ex As Exception
            logHasRunError = False
            ' The exception message becomes the error text passed to AddToTaskLog.
            logErrorMessage = ex.Message

            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed

            Application.DoEvents()
            logFinishRunDate = Now()
            ' The difference between finish and start is converted to whole milliseconds for the
            ' task log.
            Dim timeDiff = logFinishRunDate - logStartRunDate
            ' The task log entry is written only on this failure path.
            AddToTaskLog(myLogDateTime, logTimeRun, logHasRunError,
                         logErrorMessage,
                         String.Empty,
                         String.Empty,
                         String.Empty,
                         String.Empty,
                         0,
                         String.Empty,
                         String.Empty,
                         logStartRunDate,
                         logFinishRunDate,
                         Convert.ToInt64(timeDiff.TotalMilliseconds)
                         )

        End Try
        Try
            ' The send methods open their own connection from the same connection string.
            FmyConnection.Close()
        Catch ex As Exception
            'pass
        End Try
        ' Sending runs whether or not scheduling succeeded, so emails already pending from earlier
        ' runs are still sent after a scheduling failure.
        If IS_EnabledBatchEmailZipfile Then
            ' Builds every pending document into CustomFilePath and mails them as zips.
            DoSendScheduledEInvoiceEmail_Consolidated(CustomFilePath)
        Else
            ' Otherwise, each pending email is built and sent on its own.
            DoSendScheduledEInvoiceEmail()
        End If

    End Sub

End Class

' Creates e-invoice email schedules for cash sales documents, then emails them. DoSyncData reads
' task options from CustomScript, selects the active tasks and their documents, and for each
' document builds a schedule header and one detail row.
' DoGenerate_AcEInvoiceEmailScheduleDReportQuery fills the report query records for that detail,
' and DoSaveToDatabase inserts all of them in one transaction. After generation, whether it
' succeeded or failed, one of the two send methods fetches the pending schedules, runs their
' stored report queries, builds and emails the reports, and writes the result onto each detail
' row. The class connection field and base members such as SyncErrorLog, SyncStatus and the
' progress controls carry state between the phases.
Imports System.IO
Imports System.Text
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports ValbeRo.EldeNix.DynaMod.Models
Imports ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule
Imports Newtonsoft.Json
Imports SmartEInOneAPIRest

''' <summary>
''' Progress goes to pbarMaster and lblProgress, and Application.DoEvents follows each update so the
''' form repaints while these loops run on the calling thread. Every failure message is appended to
''' SyncErrorLog, but only the outer handlers set SyncStatus to Failed.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_EMAIL_CASH_SALES
    Inherits SmartEInvoiceTaskBase
    ''' <summary>
    ''' DoSyncData replaces this with a new connection and opens it at the start of each run. The
    ''' task and document selection commands run on it, and both send methods pass it to each
    ''' per-document SmartEInvoiceEmailScheduleManager. DoSyncData closes it once document
    ''' generation is over.
    ''' </summary>
    Private FmyConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' Used as the name of the parameters table in the serialized report dataset and as the
    ''' DataSourceName of the first report query record. Both send methods skip a data source whose
    ''' name is the literal "ReportParams", so this value and that literal must stay equal.
    ''' </summary>
    Private FTableReportParams As String = "ReportParams"
    ''' <summary>
    ''' Name of the table that lists the registered data sources inside the serialized report
    ''' dataset stored with the first report query record.
    ''' </summary>
    Private FTableReportDataSource As String = "ReportDataSource"
    ''' <summary>
    ''' Passed as the report object key to the custom stored procedure lookups and to
    ''' GetReportCustomDataSource. It also names the folder under Email\Schedule\EInvoice where
    ''' exported files go.
    ''' </summary>
    Private FReportObjectID As String = "ims71430AcCSM"
    ''' <summary>
    ''' Written as CreateBy and EditBy on every new header and detail, and as EmailProcessBy
    ''' whenever a send result is saved.
    ''' </summary>
    Private FProcessBy As String = "PROCESS MANAGER"

    ''' <summary>
    ''' Sent as DocumentType to the task selection, the document selection and the pending email
    ''' procedures, so all three return rows for cash sales only.
    ''' </summary>
    Private FDocumentType As String = "Cash Sales"

    ''' <summary>
    ''' Adds nothing to the base run. This class does its work in the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' The task ID set here is sent as a string to every task, document and pending email procedure
    ''' call, so the database rows must carry the same task value to be picked up.
    ''' </summary>
    Sub New()
        Me.AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CASH_SALES
    End Sub


#Region "Database"
    ''' <summary>
    ''' Inserts one schedule header, its detail rows and their report query records as new rows, all
    ''' or nothing. Each table's schema is loaded by filling from a query that returns no rows, the
    ''' model values are copied into new DataRows, and the three adapters then run their generated
    ''' INSERTs in one transaction. It returns True after the commit. On any exception it returns
    ''' False with only the message in paramError, which DoSyncData turns into an exception. The
    ''' ByRef model arguments are only read.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcEInvoiceEmailScheduleM As AcEInvoiceEmailScheduleM, ByRef paramMyAcEInvoiceEmailScheduleD As List(Of AcEInvoiceEmailScheduleD), ByRef paramMyAcEInvoiceEmailScheduleDReportQuery As List(Of AcEInvoiceEmailScheduleDReportQuery), ByRef paramError As String) As Boolean
        Dim nResult = False
        Try
            Dim mySQL = String.Empty
            ' WHERE 1 = 2 matches no rows but still returns full column metadata, so Fill gives an
            ' empty table whose columns and types match the database table and NewRow produces
            ' correctly typed rows.
            mySQL = "SELECT * FROM AcEInvoiceEmailScheduleM WHERE 1 = 2"
            Dim mySQL_Detail = String.Empty
            mySQL_Detail = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE 1 = 2"
            Dim mySQL_DetailReportQuery = String.Empty
            mySQL_DetailReportQuery = "SELECT * FROM AcEInvoiceEmailScheduleDReportQuery WHERE 1 = 2"
            ' A separate connection is used and disposed here. The adapters open and close it
            ' themselves around each Fill; the three Updates share one transaction.
            Using myDBConnectionLocal = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                Dim myDataAdapter = New SqlClient.SqlDataAdapter(mySQL, myDBConnectionLocal)
                ' The builder generates INSERT commands from this SELECT. The INSERT is requested
                ' later through GetInsertCommand, after the transaction exists, so the generated
                ' command can be enlisted in it.
                Dim myCommandBuilder As New SqlClient.SqlCommandBuilder(myDataAdapter)

                Dim myDataAdapter_Detail = New SqlClient.SqlDataAdapter(mySQL_Detail, myDBConnectionLocal)
                Dim myCommandBuilder_Detail As New SqlClient.SqlCommandBuilder(myDataAdapter_Detail)

                Dim myDataAdapter_DetailReportQuery = New SqlClient.SqlDataAdapter(mySQL_DetailReportQuery, myDBConnectionLocal)
                Dim myCommandBuilder_DetailReportQuery As New SqlClient.SqlCommandBuilder(myDataAdapter_DetailReportQuery)

                Dim myDataTable = New DataTable("AcEInvoiceEmailScheduleM")
                myDataAdapter.Fill(myDataTable)

                Dim myDataTable_Detail = New DataTable("AcEInvoiceEmailScheduleD")
                myDataAdapter_Detail.Fill(myDataTable_Detail)

                Dim myDataTable_DetailReportQuery = New DataTable("AcEInvoiceEmailScheduleDReportQuery")
                myDataAdapter_DetailReportQuery.Fill(myDataTable_DetailReportQuery)

                ' Every column name set below must exist in the schema loaded by SELECT *. A name
                ' the table lacks throws an ArgumentException, and the save fails with that
                ' message before anything is written.
                Dim myDataRow = myDataTable.NewRow
                myDataRow("AcEInvoiceEmailScheduleMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                myDataRow("AcEInvoiceEmailMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailMID
                myDataRow("AcEInvoiceTaskMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceTaskMID
                myDataRow("AcEInvoiceProjectMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceProjectMID
                myDataRow("AcLocationID") = paramMyAcEInvoiceEmailScheduleM.AcLocationID
                myDataRow("DocumentSource") = paramMyAcEInvoiceEmailScheduleM.DocumentSource
                myDataRow("DocumentType") = paramMyAcEInvoiceEmailScheduleM.DocumentType
                myDataRow("DocumentDate") = paramMyAcEInvoiceEmailScheduleM.DocumentDate
                myDataRow("DocumentCardID") = paramMyAcEInvoiceEmailScheduleM.DocumentCardID
                myDataRow("DocumentNumber") = paramMyAcEInvoiceEmailScheduleM.DocumentNumber
                myDataRow("ReferenceNumber") = paramMyAcEInvoiceEmailScheduleM.ReferenceNumber
                myDataRow("IsActive") = paramMyAcEInvoiceEmailScheduleM.IsActive
                myDataRow("AcCompanyID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyID
                myDataRow("AcCompanyEmailSettingID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailSettingID
                myDataRow("AcCompanyEmailMessageID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailMessageID
                myDataRow("Email_TO") = paramMyAcEInvoiceEmailScheduleM.Email_TO
                myDataRow("Email_CC") = paramMyAcEInvoiceEmailScheduleM.Email_CC
                myDataRow("Email_BCC") = paramMyAcEInvoiceEmailScheduleM.Email_BCC
                myDataRow("AcObjectID") = paramMyAcEInvoiceEmailScheduleM.AcObjectID
                myDataRow("AcReportFormatID") = paramMyAcEInvoiceEmailScheduleM.AcReportFormatID
                myDataRow("ScheduleDateFrom") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateFrom
                myDataRow("ScheduleDateTo") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateTo
                myDataRow("AcUserID") = paramMyAcEInvoiceEmailScheduleM.AcUserID
                myDataRow("CreateBy") = paramMyAcEInvoiceEmailScheduleM.CreateBy
                myDataRow("CreateDate") = paramMyAcEInvoiceEmailScheduleM.CreateDate
                myDataRow("EditBy") = paramMyAcEInvoiceEmailScheduleM.EditBy
                myDataRow("EditDate") = paramMyAcEInvoiceEmailScheduleM.EditDate
                myDataRow("Stamp") = paramMyAcEInvoiceEmailScheduleM.Stamp
                ' Rows added through Rows.Add have RowState Added, which is what makes Update
                ' issue an INSERT for each of them.
                myDataTable.Rows.Add(myDataRow)

                ' An empty detail list writes only the header. The link to the header comes from
                ' each item's own AcEInvoiceEmailScheduleMID, which the caller sets to the
                ' header's ID.
                For Each itemData In paramMyAcEInvoiceEmailScheduleD
                    Dim myDataRow_Detail = myDataTable_Detail.NewRow
                    myDataRow_Detail("AcEInvoiceEmailScheduleDID") = itemData.AcEInvoiceEmailScheduleDID
                    myDataRow_Detail("AcEInvoiceEmailScheduleMID") = itemData.AcEInvoiceEmailScheduleMID
                    myDataRow_Detail("ItemNo") = itemData.ItemNo
                    myDataRow_Detail("ItemDisplaySeq") = itemData.ItemDisplaySeq
                    myDataRow_Detail("AcCompanyID") = itemData.AcCompanyID
                    myDataRow_Detail("ScheduleDate") = itemData.ScheduleDate
                    myDataRow_Detail("ScheduleDateTime") = itemData.ScheduleDateTime
                    myDataRow_Detail("Report_AsAtDate") = itemData.Report_AsAtDate
                    myDataRow_Detail("Report_DateFrom") = itemData.Report_DateFrom
                    myDataRow_Detail("Report_DateTo") = itemData.Report_DateTo
                    ' FileAttachment, the four process and send dates and EmailMessageFile are
                    ' always written as DBNull, whatever the model holds. The send methods fill
                    ' the dates later, when they save the result.
                    myDataRow_Detail("FileAttachment") = DBNull.Value
                    myDataRow_Detail("FileNameAttachment") = itemData.FileNameAttachment
                    myDataRow_Detail("FileIsPasswordProtected") = itemData.FileIsPasswordProtected
                    myDataRow_Detail("FilePassword") = itemData.FilePassword
                    myDataRow_Detail("EmailSubject") = itemData.EmailSubject
                    myDataRow_Detail("EmailMessageBodyMode") = itemData.EmailMessageBodyMode
                    myDataRow_Detail("EmailMessageBodyPlainText") = itemData.EmailMessageBodyPlainText
                    myDataRow_Detail("EmailMessageBodyHTML") = itemData.EmailMessageBodyHTML
                    myDataRow_Detail("EmailProcessStatus") = itemData.EmailProcessStatus
                    myDataRow_Detail("EmailProcessBy") = itemData.EmailProcessBy
                    myDataRow_Detail("EmailProcessMethod") = itemData.EmailProcessMethod
                    myDataRow_Detail("EmailProcessDate") = DBNull.Value
                    myDataRow_Detail("EmailProcessDateTime") = DBNull.Value
                    myDataRow_Detail("EmailSendStartDate") = DBNull.Value
                    myDataRow_Detail("EmailSendEndDate") = DBNull.Value
                    myDataRow_Detail("EmailProcessLog") = itemData.EmailProcessLog
                    myDataRow_Detail("EmailMessageFile") = DBNull.Value
                    myDataRow_Detail("EmailRetrySendCount") = itemData.EmailRetrySendCount
                    myDataRow_Detail("AcEmailBatchID") = itemData.AcEmailBatchID
                    myDataRow_Detail("CreateBy") = itemData.CreateBy
                    myDataRow_Detail("CreateDate") = itemData.CreateDate
                    myDataRow_Detail("EditBy") = itemData.EditBy
                    myDataRow_Detail("EditDate") = itemData.EditDate
                    myDataRow_Detail("Stamp") = itemData.Stamp
                    myDataRow_Detail("EnableEmailSendWithEmptyData") = itemData.EnableEmailSendWithEmptyData
                    myDataTable_Detail.Rows.Add(myDataRow_Detail)
                Next

                ' Report query rows are copied as they are, including the compressed
                ' DataSourceObject of the first record and the three query text variants of every
                ' record.
                For Each itemData In paramMyAcEInvoiceEmailScheduleDReportQuery
                    Dim myDataRow_DetailReportQuery = myDataTable_DetailReportQuery.NewRow
                    myDataRow_DetailReportQuery("AcEInvoiceEmailScheduleDReportQueryID") = itemData.AcEInvoiceEmailScheduleDReportQueryID
                    myDataRow_DetailReportQuery("AcEInvoiceEmailScheduleMID") = itemData.AcEInvoiceEmailScheduleMID
                    myDataRow_DetailReportQuery("ItemNo") = itemData.ItemNo
                    myDataRow_DetailReportQuery("ItemDisplaySeq") = itemData.ItemDisplaySeq
                    myDataRow_DetailReportQuery("DataSourceName") = itemData.DataSourceName
                    myDataRow_DetailReportQuery("DataSourceQuery") = itemData.DataSourceQuery
                    myDataRow_DetailReportQuery("DataSourceQueryPartialBinded") = itemData.DataSourceQueryPartialBinded
                    myDataRow_DetailReportQuery("DataSourceQueryRaw") = itemData.DataSourceQueryRaw
                    myDataRow_DetailReportQuery("DataSourceObject") = itemData.DataSourceObject
                    myDataRow_DetailReportQuery("AcCompanyID") = itemData.AcCompanyID
                    myDataRow_DetailReportQuery("CreateBy") = itemData.CreateBy
                    myDataRow_DetailReportQuery("CreateDate") = itemData.CreateDate
                    myDataRow_DetailReportQuery("EditBy") = itemData.EditBy
                    myDataRow_DetailReportQuery("EditDate") = itemData.EditDate
                    myDataRow_DetailReportQuery("Stamp") = itemData.Stamp
                    myDataTable_DetailReportQuery.Rows.Add(myDataRow_DetailReportQuery)
                Next

                ' The Fills ran with the connection closed. It is opened here because
                ' BeginTransaction needs an open connection, and it stays open until the Using
                ' ends.
                myDBConnectionLocal.Open()
                Dim myTransaction As SqlClient.SqlTransaction = myDBConnectionLocal.BeginTransaction()
                ' SqlClient requires every command that runs on a connection with a pending
                ' transaction to carry that transaction. The builder reads schema through the
                ' select command when it produces the INSERT, so each select command is enlisted
                ' before GetInsertCommand is called.
                myDataAdapter.SelectCommand.Transaction = myTransaction
                myDataAdapter.InsertCommand = myCommandBuilder.GetInsertCommand()
                myDataAdapter.InsertCommand.Transaction = myTransaction
                myDataAdapter_Detail.SelectCommand.Transaction = myTransaction
                myDataAdapter_Detail.InsertCommand = myCommandBuilder_Detail.GetInsertCommand()
                myDataAdapter_Detail.InsertCommand.Transaction = myTransaction
                myDataAdapter_DetailReportQuery.SelectCommand.Transaction = myTransaction
                myDataAdapter_DetailReportQuery.InsertCommand = myCommandBuilder_DetailReportQuery.GetInsertCommand()
                myDataAdapter_DetailReportQuery.InsertCommand.Transaction = myTransaction
                ' Order matters: the header is inserted first, then the details and then the
                ' report queries, so rows that carry the header's ID are written after it. If any
                ' Update throws, Commit is skipped and the exception leaves the Using. Closing the
                ' connection rolls back the pending transaction, so none of the three tables keeps
                ' a partial set of rows.
                myDataAdapter.Update(myDataTable)
                myDataAdapter_Detail.Update(myDataTable_Detail)
                myDataAdapter_DetailReportQuery.Update(myDataTable_DetailReportQuery)
                myTransaction.Commit()
            End Using
            nResult = True
        Catch ex As Exception
            ' Only the message is passed back. The stack trace and any inner exception are dropped
            ' here.
            paramError = ex.Message
            nResult = False
        End Try
        Return nResult
    End Function
#End Region

#Region "Query Builder"
    ''' <summary>
    ''' Builds the report query records for one schedule detail and appends them to the list passed
    ''' in. The first record, ReportParams, holds a SELECT that returns the report parameters as one
    ''' row. It also holds the whole parameter and data source definition, XML serialized, UTF-8
    ''' encoded and compressed. One more record follows for each data source registered in
    ''' dtDataSource: six built-in ones and any custom ones. The send methods later run the
    ''' DataSourceQuery of every record except ReportParams to fill the report.
    ''' </summary>
    Private Function DoGenerate_AcEInvoiceEmailScheduleDReportQuery(ByRef paramAcEInvoiceEmailScheduleDReportQueryList As List(Of AcEInvoiceEmailScheduleDReportQuery), paramAcEInvoiceEmailScheduleD As AcEInvoiceEmailScheduleD, paramAcEInvoiceEmailScheduleM As AcEInvoiceEmailScheduleM) As Boolean
        Dim nResult = False

        'REPORT DEFINATION HERE
        '=====================================================================================================================================
        Dim ds As DataSet = New DataSet("DSReport")
        ' One row holds the report parameters. The same row is turned into the SQL text below and
        ' is also serialized with the dataset, so both carry the same values.
        Dim dtCriteriaList As DataTable = New DataTable(FTableReportParams)
        With dtCriteriaList
            .Columns.Add("FilterString", GetType(String))
            .Columns.Add("DateFrom", GetType(Date))
            .Columns.Add("DateTo", GetType(Date))
            .Columns.Add("IsDuplicatedCopy", GetType(String))
        End With
        Dim drCriteriaList As DataRow = dtCriteriaList.NewRow
        drCriteriaList("FilterString") = String.Empty
        ' DoSyncData sets Report_DateFrom and Report_DateTo to the document date, so on that path
        ' both parameters hold the same day.
        drCriteriaList("DateFrom") = paramAcEInvoiceEmailScheduleD.Report_DateFrom
        drCriteriaList("DateTo") = paramAcEInvoiceEmailScheduleD.Report_DateTo
        drCriteriaList("IsDuplicatedCopy") = "N"
        dtCriteriaList.Rows.Add(drCriteriaList)

        Dim mySB_SQL = New StringBuilder

        ' Builds one SELECT column for each criteria column, cast by its .NET type and aliased
        ' with the column name. index counts columns from 1, so a comma follows every column but
        ' the last. With the four columns here, commas follow FilterString, DateFrom and DateTo,
        ' and the last line is CAST('N' AS NVARCHAR(100)) AS IsDuplicatedCopy, followed by FROM
        ' AcUtilDual.
        Dim index = 1
        If drCriteriaList.Table.Columns.Count > 0 Then
            mySB_SQL.AppendLine("SELECT ")
            For Each col As DataColumn In drCriteriaList.Table.Columns
                If col.DataType Is GetType(Date) Then
                    ' Dates are written as yyyy-MM-dd text, so any time part is dropped and the
                    ' cast yields midnight of that day. Convert.ToDateTime throws if the cell
                    ' holds DBNull.
                    mySB_SQL.AppendFormat("CAST('{0}' AS DATETIME)", Convert.ToDateTime(drCriteriaList(col)).ToString("yyyy-MM-dd"))
                ElseIf col.DataType Is GetType(Integer) Then
                    mySB_SQL.AppendFormat("CAST('{0}' AS INTEGER)", drCriteriaList(col).ToString())
                ElseIf col.DataType Is GetType(Decimal) Then
                    mySB_SQL.AppendFormat("CAST('{0}' AS NUMERIC(18,2))", drCriteriaList(col).ToString())
                ElseIf col.DataType Is GetType(String) Then
                    ' The value is placed between single quotes exactly as it is. A CAST to
                    ' NVARCHAR(100) in SQL Server cuts longer text to 100 characters without an
                    ' error.
                    mySB_SQL.AppendFormat("CAST('{0}' AS NVARCHAR(100))", drCriteriaList(col).ToString())
                Else
                    mySB_SQL.AppendFormat("'{0}'", drCriteriaList(col).ToString())
                End If
                mySB_SQL.Append(" AS ")
                mySB_SQL.Append(col.ColumnName)
                If index < drCriteriaList.Table.Columns.Count Then mySB_SQL.Append(", ")
                mySB_SQL.AppendLine("")
                index += 1
            Next
            mySB_SQL.AppendLine("FROM AcUtilDual")
        End If

        ' Each registered data source becomes one row here. The loop at the end reads ItemNo,
        ' DataSourceName, DataSourceQuery, DataSourceQueryFullBind and DataSourceQueryRaw back
        ' from these rows, and the whole table is also serialized into the ReportParams record.
        Dim dtDataSource As DataTable = New DataTable(FTableReportDataSource)
        With dtDataSource
            .Columns.Add("ItemNo", GetType(Integer))
            .Columns.Add("DataSourceName", GetType(String))
            .Columns.Add("DataSourceQuery", GetType(String))
            .Columns.Add("DateFrom", GetType(Date))
            .Columns.Add("DateTo", GetType(Date))
            .Columns.Add("AsAtDate", GetType(Date))
            .Columns.Add("DataSourceQueryFullBind", GetType(String))
            .Columns.Add("DataSourceQueryRaw", GetType(String))
        End With

        ' Each pair gives a data source name, which the report and the send step match on, and the
        ' default stored procedure for it. MasterData matters outside the report too: the send
        ' methods set HasNumericValue only when the MasterData query returns rows.
        Dim DSMasterData = "MasterData"
        Dim DSMasterDataCustomQuery = "pfims71430AcCSM"
        Dim DSDetailData = "DetailData"
        Dim DSDetailDataCustomQuery = "pfims71430AcCSD"
        Dim DSArticleMasterData = "ArticleMasterData"
        Dim DSArticleMasterDataCustomQuery = "pfims71430AcCSDArticleMaster"
        Dim DSArticleSummaryData = "ArticleSummaryData"
        Dim DSArticleSummaryDataCustomQuery = "pfims71430AcCSDArticle"
        Dim DSPaymentData = "PaymentData"
        Dim DSPaymentDataCustomQuery = "pfims71430AcCSMPayment"
        Dim DSGSTSummaryData = "GSTSummaryData"
        Dim DSGSTSummaryDataCustomQuery = "pfims71430AcCSMGSTSummary"
        '//check if there is custom query or stored proc
        Dim EnableReportCustomQuery As Boolean = SmartEInvoiceEmailScheduleManager.EnableReportCustomQuery(AcCompanyID, myDBConnection)
        ' When custom queries are enabled for the company, each procedure name is looked up by
        ' report object ID and data source name, with the default name passed in as well.
        ' Otherwise the defaults above are used as they are.
        If EnableReportCustomQuery = True Then
            'get from stored proc
            DSMasterDataCustomQuery = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DSMasterData, DSMasterDataCustomQuery, myDBConnection)
            DSDetailDataCustomQuery = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DSDetailData, DSDetailDataCustomQuery, myDBConnection)
            DSArticleMasterDataCustomQuery = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DSArticleMasterData, DSArticleMasterDataCustomQuery, myDBConnection)
            DSArticleSummaryDataCustomQuery = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DSArticleSummaryData, DSArticleSummaryDataCustomQuery, myDBConnection)
            DSPaymentDataCustomQuery = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DSPaymentData, DSPaymentDataCustomQuery, myDBConnection)
            DSGSTSummaryDataCustomQuery = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DSGSTSummaryData, DSGSTSummaryDataCustomQuery, myDBConnection)
        End If

        ' Both ends of the BETWEEN use the same DocumentNo parameter, bound to this header's
        ' document number, so the filter covers that one document. Each procedure receives the
        ' generated script text as its FilterCriteria string argument.
        Dim FilterCriteria = New SymeTra("DocumentNo BETWEEN @DocumentNo#s AND @DocumentNo#s")
        FilterCriteria.SetParameter("DocumentNo", paramAcEInvoiceEmailScheduleM.DocumentNumber, True)
        Dim FilterCriteria_SQL = FilterCriteria.GenerateScript(False)

        ' Fixed for this task: the document filter is on and customer filtering is off. Because
        ' IsAccessibleLocationFiltered is False, every command below takes its Else branch and
        ' passes AccessibleLocationIsFiltered as N. Both branches pass an empty location filter,
        ' so only that flag would differ.
        Dim IsFiltered = "Y"
        Dim CustomerFilter = String.Empty
        Dim CustomerIsFiltered = "N"
        Dim IsAccessibleLocationFiltered = False

        '//Master Data
        Dim Cmd1 = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", DSMasterDataCustomQuery))
        Cmd1.SetParameter("FilterCriteria", FilterCriteria_SQL, True)
        Cmd1.SetParameter("IsFiltered", IsFiltered, True)
        Cmd1.SetParameter("CustomerFilter", CustomerFilter, True)
        Cmd1.SetParameter("CustomerIsFiltered", CustomerIsFiltered, True)
        If IsAccessibleLocationFiltered = True Then
            Cmd1.SetParameter("AccessibleLocationFilter", String.Empty, True)
            Cmd1.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            Cmd1.SetParameter("AccessibleLocationFilter", String.Empty, True)
            Cmd1.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        Cmd1.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        Cmd1.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        Cmd1.SetParameter("AcCompanyID", AcCompanyID, True)
        '//Detail Data
        Dim Cmd2 = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", DSDetailDataCustomQuery))
        Cmd2.SetParameter("FilterCriteria", FilterCriteria_SQL, True)
        Cmd2.SetParameter("IsFiltered", IsFiltered, True)
        Cmd2.SetParameter("CustomerFilter", CustomerFilter, True)
        Cmd2.SetParameter("CustomerIsFiltered", CustomerIsFiltered, True)
        If IsAccessibleLocationFiltered = True Then
            Cmd2.SetParameter("AccessibleLocationFilter", String.Empty, True)
            Cmd2.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            Cmd2.SetParameter("AccessibleLocationFilter", String.Empty, True)
            Cmd2.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        Cmd2.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        Cmd2.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        Cmd2.SetParameter("AcCompanyID", AcCompanyID, True)
        '//Article Master Data
        Dim Cmd2_1 = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", DSArticleMasterDataCustomQuery))
        Cmd2_1.SetParameter("FilterCriteria", FilterCriteria_SQL, True)
        Cmd2_1.SetParameter("IsFiltered", IsFiltered, True)
        Cmd2_1.SetParameter("CustomerFilter", CustomerFilter, True)
        Cmd2_1.SetParameter("CustomerIsFiltered", CustomerIsFiltered, True)
        If IsAccessibleLocationFiltered = True Then
            Cmd2_1.SetParameter("AccessibleLocationFilter", String.Empty, True)
            Cmd2_1.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            Cmd2_1.SetParameter("AccessibleLocationFilter", String.Empty, True)
            Cmd2_1.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        Cmd2_1.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        Cmd2_1.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        Cmd2_1.SetParameter("AcCompanyID", AcCompanyID, True)
        '//Article Summary Data
        Dim Cmd2_2 = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", DSArticleSummaryDataCustomQuery))
        Cmd2_2.SetParameter("FilterCriteria", FilterCriteria_SQL, True)
        Cmd2_2.SetParameter("IsFiltered", IsFiltered, True)
        Cmd2_2.SetParameter("CustomerFilter", CustomerFilter, True)
        Cmd2_2.SetParameter("CustomerIsFiltered", CustomerIsFiltered, True)
        If IsAccessibleLocationFiltered = True Then
            Cmd2_2.SetParameter("AccessibleLocationFilter", String.Empty, True)
            Cmd2_2.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            Cmd2_2.SetParameter("AccessibleLocationFilter", String.Empty, True)
            Cmd2_2.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        Cmd2_2.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        Cmd2_2.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        Cmd2_2.SetParameter("AcCompanyID", AcCompanyID, True)
        '//Payment Summary Data
        Dim Cmd2_3 = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", DSPaymentDataCustomQuery))
        Cmd2_3.SetParameter("FilterCriteria", FilterCriteria_SQL, True)
        Cmd2_3.SetParameter("IsFiltered", IsFiltered, True)
        Cmd2_3.SetParameter("CustomerFilter", CustomerFilter, True)
        Cmd2_3.SetParameter("CustomerIsFiltered", CustomerIsFiltered, True)
        If IsAccessibleLocationFiltered = True Then
            Cmd2_3.SetParameter("AccessibleLocationFilter", String.Empty, True)
            Cmd2_3.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            Cmd2_3.SetParameter("AccessibleLocationFilter", String.Empty, True)
            Cmd2_3.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        Cmd2_3.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        Cmd2_3.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        Cmd2_3.SetParameter("AcCompanyID", AcCompanyID, True)
        '//GST Summary Data
        Dim Cmd2_4 = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", DSGSTSummaryDataCustomQuery))
        Cmd2_4.SetParameter("FilterCriteria", FilterCriteria_SQL, True)
        Cmd2_4.SetParameter("IsFiltered", IsFiltered, True)
        Cmd2_4.SetParameter("CustomerFilter", CustomerFilter, True)
        Cmd2_4.SetParameter("CustomerIsFiltered", CustomerIsFiltered, True)
        If IsAccessibleLocationFiltered = True Then
            Cmd2_4.SetParameter("AccessibleLocationFilter", String.Empty, True)
            Cmd2_4.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            Cmd2_4.SetParameter("AccessibleLocationFilter", String.Empty, True)
            Cmd2_4.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        Cmd2_4.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        Cmd2_4.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        Cmd2_4.SetParameter("AcCompanyID", AcCompanyID, True)

        ' Registers the built-in sources with ItemNo 1 to 6 in this order. Each call passes the
        ' output of GenerateScriptWithoutDateBinding and of GenerateScript(False), the command's
        ' SQL property, and the report date from, date to and, as the as-at date, the date to
        ' again. .Value throws InvalidOperationException if either nullable report date is empty.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource( _
            dtDataSource,
            1,
            DSMasterData,
            Cmd1.GenerateScriptWithoutDateBinding,
            Cmd1.GenerateScript(False),
            Cmd1.SQL,
            paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value,
            paramAcEInvoiceEmailScheduleD.Report_DateTo.Value,
            paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        ' ItemNo 2, detail data. The arguments follow the same pattern as the master data
        ' registration.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource( _
            dtDataSource,
            2,
            DSDetailData,
            Cmd2.GenerateScriptWithoutDateBinding,
            Cmd2.GenerateScript(False),
            Cmd2.SQL,
            paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value,
            paramAcEInvoiceEmailScheduleD.Report_DateTo.Value,
            paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        ' ItemNo 3, article master data.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource( _
            dtDataSource,
            3,
            DSArticleMasterData,
            Cmd2_1.GenerateScriptWithoutDateBinding,
            Cmd2_1.GenerateScript(False),
            Cmd2_1.SQL,
            paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value,
            paramAcEInvoiceEmailScheduleD.Report_DateTo.Value,
            paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        ' ItemNo 4, article summary data.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource( _
            dtDataSource,
            4,
            DSArticleSummaryData,
            Cmd2_2.GenerateScriptWithoutDateBinding,
            Cmd2_2.GenerateScript(False),
            Cmd2_2.SQL,
            paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value,
            paramAcEInvoiceEmailScheduleD.Report_DateTo.Value,
            paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        ' ItemNo 5, payment data.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource( _
            dtDataSource,
            5,
            DSPaymentData,
            Cmd2_3.GenerateScriptWithoutDateBinding,
            Cmd2_3.GenerateScript(False),
            Cmd2_3.SQL,
            paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value,
            paramAcEInvoiceEmailScheduleD.Report_DateTo.Value,
            paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        ' ItemNo 6, GST summary data, the last built-in source. Custom sources, if any, are
        ' appended after it.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource( _
            dtDataSource,
            6,
            DSGSTSummaryData,
            Cmd2_4.GenerateScriptWithoutDateBinding,
            Cmd2_4.GenerateScript(False),
            Cmd2_4.SQL,
            paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value,
            paramAcEInvoiceEmailScheduleD.Report_DateTo.Value,
            paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        '//Check if there any Report DataSource based on Custom Query
        If EnableReportCustomQuery = True Then
            ' Each custom row supplies its own ItemNo, procedure name and data source name, and
            ' receives the same nine arguments as the built-in sources. The ItemNo comes from the
            ' row as it is, and Convert.ToInt32 throws if the row's ItemNo is DBNull.
            Dim CustomDataSource As DataTable = SmartEInvoiceEmailScheduleManager.GetReportCustomDataSource(FReportObjectID, myDBConnection)
            For Each itemDataRow As DataRow In CustomDataSource.Rows
                Dim ItemNo = Convert.ToInt32(itemDataRow("ItemNo"))
                Dim CustomQueryName = itemDataRow("CustomQueryName").ToString
                Dim CustomDataSourceName = itemDataRow("DataSourceName").ToString
                '//Generate SQL command here...
                Dim Cmd As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", CustomQueryName))
                With Cmd
                    .SetParameter("FilterCriteria", FilterCriteria_SQL, True)
                    .SetParameter("IsFiltered", IsFiltered, True)
                    .SetParameter("CustomerFilter", CustomerFilter, True)
                    .SetParameter("CustomerIsFiltered", CustomerIsFiltered, True)
                    If IsAccessibleLocationFiltered = True Then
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

                SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtDataSource,
                                                                           ItemNo,
                                                                           CustomDataSourceName,
                                                                           Cmd.GenerateScriptWithoutDateBinding,
                                                                           Cmd.GenerateScript(False),
                                                                           Cmd.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value,
                                                                           paramAcEInvoiceEmailScheduleD.Report_DateTo.Value,
                                                                           paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
            Next
        End If

        ' Both tables join the DataSet only after all their rows are in, so the serialized copy
        ' below holds the full parameters and the full data source list.
        ds.Tables.Add(dtCriteriaList)
        ds.Tables.Add(dtDataSource)

        ' The dataset is wrapped, XML serialized, UTF-8 encoded and compressed into the
        ' DataSourceObject of the first record only. The records added later leave
        ' DataSourceObject unset.
        Dim mySerialize As SerializeReportDataset = New SerializeReportDataset()
        mySerialize.DsReport = ds

        ' ItemDisplaySeq 1 always goes to ReportParams. All three of its query fields hold the
        ' same parameter SELECT, because that query has no bound and unbound forms.
        Dim mySelectedRecord As AcEInvoiceEmailScheduleDReportQuery = New AcEInvoiceEmailScheduleDReportQuery()
        Dim itemSeq = 1
        With mySelectedRecord
            .AcEInvoiceEmailScheduleDReportQueryID = System.Guid.NewGuid.ToString()
            .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
            ' ItemNo on every record is the schedule detail's ItemNo, not the data source's
            ' ItemNo. The send methods fetch report queries by schedule ID and that same detail
            ' ItemNo.
            .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
            .ItemDisplaySeq = itemSeq
            .DataSourceName = FTableReportParams
            .DataSourceQuery = mySB_SQL.ToString
            .DataSourceQueryPartialBinded = mySB_SQL.ToString
            .DataSourceQueryRaw = mySB_SQL.ToString
            .DataSourceObject = SmartLib.Compress((Encoding.UTF8.GetBytes(GenericXmlSerializer.SerializeObject(mySerialize))))
            .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
            .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
            .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
            .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
            .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
            .Stamp = 0
        End With
        paramAcEInvoiceEmailScheduleDReportQueryList.Add(mySelectedRecord)

        ' Adds one record per registered data source in the table's row order, with ItemDisplaySeq
        ' continuing from 2. With only the six built-in sources the list gains seven records with
        ' display sequence 1 to 7, and two custom sources would make nine. IsItemSelectedChecked
        ' is always True, so every row is kept.
        Dim myData As List(Of AcEInvoiceEmailScheduleDReportQuery) = New List(Of AcEInvoiceEmailScheduleDReportQuery)
        For Each dr As DataRow In dtDataSource.Rows
            Dim IsItemSelectedChecked As Boolean = True
            Dim ItemNo As Integer = Convert.ToInt32(dr("ItemNo"))
            Dim DataSourceName As String = dr("DataSourceName").ToString
            Dim DataSourceQuery As String = dr("DataSourceQuery").ToString
            Dim DataSourceQueryFullBind As String = dr("DataSourceQueryFullBind").ToString
            Dim DataSourceQueryRaw As String = dr("DataSourceQueryRaw").ToString
            If IsItemSelectedChecked = True Then
                itemSeq += 1
                Dim SelectedRecord As AcEInvoiceEmailScheduleDReportQuery = New AcEInvoiceEmailScheduleDReportQuery()
                With SelectedRecord
                    .AcEInvoiceEmailScheduleDReportQueryID = System.Guid.NewGuid.ToString()
                    .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
                    .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
                    .ItemDisplaySeq = itemSeq
                    .DataSourceName = DataSourceName
                    ' The columns cross over here. The record's DataSourceQuery takes the table's
                    ' DataSourceQueryFullBind, and DataSourceQueryPartialBinded takes the table's
                    ' DataSourceQuery. The send methods run the record's DataSourceQuery, so the
                    ' fully bound text is what executes.
                    .DataSourceQuery = DataSourceQueryFullBind
                    .DataSourceQueryPartialBinded = DataSourceQuery
                    .DataSourceQueryRaw = DataSourceQueryRaw
                    .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
                    .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
                    .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
                    .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
                    .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
                    .Stamp = 0
                End With
                myData.Add(SelectedRecord)
            End If
        Next
        paramAcEInvoiceEmailScheduleDReportQueryList.AddRange(myData)
        '=====================================================================================================================================
        Return nResult
    End Function

#End Region


    ''' <summary>
    ''' Sends one email per pending schedule. It fetches the pending schedules for this task,
    ''' document type, project and company as of now. For each one it loads the stored report
    ''' queries and the company and user profiles, runs every data source query, builds the report
    ''' and sends it through a manager created from the pending row. It then writes SUCCESS or
    ''' FAILED, timings and log text onto the matching AcEInvoiceEmailScheduleD row. A failure for
    ''' one schedule is logged and saved on its row, and the loop moves on.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail() As Boolean
        Dim myDataTable As New DataTable
        Dim mySqlConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            mySqlConnection.Open()
            ' Now is passed as ScheduleDateTime, so which schedules count as due is decided by the
            ' procedure against the current time.
            Dim SQL As String = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
            Using da As New SqlClient.SqlDataAdapter(SQL, mySqlConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    ' Each query in this method may run for up to 600 seconds, that is ten
                    ' minutes, before SqlClient raises a timeout.
                    .SelectCommand.CommandTimeout = 600
                    .SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now)
                    .SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                    .SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString)
                    .SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", Me.AcEInvoiceProjectMID)
                    .SelectCommand.Parameters.AddWithValue("AcCompanyID", Me.AcCompanyID)
                    .Fill(myDataTable)
                End With
            End Using

            Dim DocumentCount As Integer = 0
            Dim DocumentTotalCount As Integer = myDataTable.Rows.Count
            ' The bar runs from 0 to the number of pending schedules, and Position advances once
            ' per schedule before that schedule's work starts.
            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = DocumentTotalCount
            For Each myDataRow As DataRow In myDataTable.Rows
                Dim EmailCompanyID = myDataRow("AcCompanyID").ToString
                Dim EmailScheduleMID = myDataRow("AcEInvoiceEmailScheduleMID").ToString
                ' These reads run before the inner Try. A missing column or a null
                ' ScheduleDateTime therefore ends the whole run through the outer handler instead
                ' of marking just this row.
                Dim EmailScheduleDateTime = Convert.ToDateTime(myDataRow("ScheduleDateTime"))
                Dim EmailReportTitle = myDataRow("ReportTitle").ToString
                Dim EmailDocumentNumber = myDataRow("DocumentNumber").ToString
                Dim EmailDocumentType = myDataRow("DocumentType").ToString
                ' Only the exact text Y enables sending with empty data. Any other value, DBNull
                ' included, gives False.
                Dim EnableEmailSendWithEmptyData As Boolean = IIf(myDataRow("EnableEmailSendWithEmptyData").ToString = "Y", True, False)
                ' Reset for each schedule, and set only by the MasterData query further down.
                Dim HasNumericValue As Boolean = False
                ' Taken before any preparation, so the saved start and end times cover data
                ' loading, report building and sending. For example, if preparation and sending
                ' take 40 seconds, EmailSendEndDate is about 40 seconds after EmailSendStartDate.
                Dim ProcessDate As DateTime = Now
                DocumentCount += 1
                lblProgress.Text = $"Sending scheduled email: {EmailScheduleMID} scheduled on {EmailScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss")} for report [{EmailReportTitle}]...[{DocumentCount.ToString}/{DocumentTotalCount.ToString}]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                Application.DoEvents()
                ' Created outside the inner Try, so a failure while building the manager from the
                ' row goes to the outer handler and stops all remaining schedules.
                Dim myEmailScheduleManager = New SmartEInvoiceEmailScheduleManager(myDataRow, FmyConnection)
                Try
                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", EmailDocumentNumber, EmailDocumentType))
                    '//Add Data Source
                    DoAddLog("  Preparing email data sources...[1/9]")
                    ' Fetches the report query records saved during generation for this schedule
                    ' and its ItemNo. All three parameter values come from the manager's
                    ' EmailHeader, which was built from the pending row.
                    Dim mySqlDS As String = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim myDataSource As New DataTable
                    Using daDS As New SqlClient.SqlDataAdapter(mySqlDS, mySqlConnection)
                        With daDS
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                            .SelectCommand.Parameters.AddWithValue("ItemNo", myEmailScheduleManager.EmailHeader.ItemNo)
                            .SelectCommand.Parameters.AddWithValue("AcCompanyID", myEmailScheduleManager.EmailHeader.AcCompanyID)
                            .Fill(myDataSource)
                        End With
                    End Using
                    myEmailScheduleManager.DoAddEmailReportDataSources(myDataSource)

                    DoAddLog("  Preparing report dataset (Company Profile)...[2/9]")
                    ' Company profile rows for the header's company, later handed to the manager
                    ' under the name Company Profile.
                    Dim sqlStmt As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim dtCompanyProfile = New DataTable
                    Using da = New SqlClient.SqlDataAdapter(sqlStmt, mySqlConnection)
                        With da
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcCompanyID", myEmailScheduleManager.EmailHeader.AcCompanyID)
                            .Fill(dtCompanyProfile)
                        End With
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[3/9]")
                    ' User name for the header's AcUserID. No match gives an empty table, which is
                    ' still added.
                    Dim sqlStmt3 As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim dtUserProfile = New DataTable
                    Using da As New SqlClient.SqlDataAdapter(sqlStmt3, mySqlConnection)
                        With da
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcUserID", myEmailScheduleManager.EmailHeader.AcUserID)
                            .Fill(dtUserProfile)
                        End With
                    End Using
                    myEmailScheduleManager.DoAddReportData_CompanyProfile(dtCompanyProfile, "Company Profile")
                    myEmailScheduleManager.DoAddReportData_UserProfile(dtUserProfile, "User Profile")

                    '//Add Report Parameters
                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/9]")
                    ' Parameter data for the report comes from this call, which is why the loop
                    ' below skips the ReportParams query.
                    myEmailScheduleManager.DoAddReportData_ReportParams()

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/9]")
                    ' Every other source's stored DataSourceQuery, which is the fully bound text,
                    ' runs as plain SQL text on this connection. Its result is added to the report
                    ' under its DataSourceName.
                    For Each itemData In myEmailScheduleManager.EmailReportDataSource
                        If itemData.DataSourceName.Equals("ReportParams") Then Continue For
                        Dim myDataTableReportDataSource = New DataTable
                        Dim SQL_Data As String = itemData.DataSourceQuery
                        Using da As New SqlClient.SqlDataAdapter(SQL_Data, mySqlConnection)
                            With da
                                .SelectCommand.CommandType = CommandType.Text
                                .SelectCommand.CommandTimeout = 600
                                .Fill(myDataTableReportDataSource)
                            End With
                        End Using

                        ' Only MasterData decides whether the document has data. For example,
                        ' MasterData with zero rows and DetailData with five rows leaves
                        ' HasNumericValue False.
                        If itemData.DataSourceName.Equals("MasterData") = True AndAlso myDataTableReportDataSource.Rows.Count > 0 Then
                            HasNumericValue = True
                        End If

                        myEmailScheduleManager.DoAddReportData(myDataTableReportDataSource, itemData.DataSourceName)
                    Next
                    'Generate the Report PDF File in MemoryStream 

                    DoAddLog("  Preparing report...[6/9]")
                    ' No path or file name is given here, unlike the consolidated method, which
                    ' builds into a folder with a named file.
                    myEmailScheduleManager.DoReport_Build(Nothing, Nothing)

                    DoAddLog("  Sending email...[7/9]")
                    ' The third argument is False and no zip path is given, so this sends a single
                    ' email. Both empty-data flags go to the manager, and the saved log text below
                    ' uses the same two flags.
                    myEmailScheduleManager.DoReport_SendEmail(EnableEmailSendWithEmptyData, HasNumericValue, False, Nothing)

                    '// Save Email record's status
                    DoAddLog("  Saving record state...[8/9]")
                    Dim myDataTable_AcEInvoiceEmailScheduleD = New DataTable
                    ' The detail row is read again by schedule ID and ItemNo and updated through a
                    ' command builder. The generated UPDATE depends on this SELECT * returning the
                    ' table's key columns. When no row matches, nothing is written.
                    Dim mySqlStmt_AcEInvoiceEmailScheduleD = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using da As New SqlClient.SqlDataAdapter(mySqlStmt_AcEInvoiceEmailScheduleD, mySqlConnection)
                        With da
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                            .SelectCommand.Parameters.AddWithValue("ItemNo", myEmailScheduleManager.EmailHeader.ItemNo)
                            Dim myCommandBuilder As New SqlClient.SqlCommandBuilder(da)
                            da.Fill(myDataTable_AcEInvoiceEmailScheduleD)
                            If myDataTable_AcEInvoiceEmailScheduleD.Rows.Count > 0 Then
                                Dim myRowData = myDataTable_AcEInvoiceEmailScheduleD.Rows(0)
                                If myEmailScheduleManager.EmailHeader.FileNameAttachment IsNot Nothing Then
                                    ' Stored names are cut to the first 100 characters; a
                                    ' 130-character name keeps characters 1 to 100. When the
                                    ' header's name is Nothing the column keeps its current value.
                                    If myEmailScheduleManager.EmailHeader.FileNameAttachment.Length > 100 Then
                                        myRowData("FileNameAttachment") = myEmailScheduleManager.EmailHeader.FileNameAttachment.Substring(0, 100)
                                    Else
                                        myRowData("FileNameAttachment") = myEmailScheduleManager.EmailHeader.FileNameAttachment
                                    End If
                                End If
                                myRowData("EmailSubject") = myEmailScheduleManager.EmailHeader.EmailSubject
                                myRowData("EmailMessageBodyMode") = myEmailScheduleManager.EmailHeader.EmailMessageBodyMode
                                myRowData("EmailMessageBodyPlainText") = myEmailScheduleManager.EmailHeader.EmailMessageBodyPlainText
                                myRowData("EmailMessageBodyHTML") = myEmailScheduleManager.EmailHeader.EmailMessageBodyHTML
                                ' Status is SUCCESS whenever the send step returned, including the
                                ' case below where the log says no email was sent.
                                myRowData("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString()
                                myRowData("EmailProcessBy") = FProcessBy
                                ' The trigger method of the run decides whether the result is
                                ' recorded as AUTO or MANUAL.
                                If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                    myRowData("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                Else
                                    myRowData("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                End If
                                ' EmailProcessDate keeps only the day of ProcessDate, while the
                                ' DateTime columns keep the full time.
                                myRowData("EmailProcessDate") = ProcessDate.Date
                                myRowData("EmailProcessDateTime") = ProcessDate
                                myRowData("EmailSendStartDate") = ProcessDate
                                myRowData("EmailSendEndDate") = Now
                                ' Y flag: sent successfully. N flag with MasterData rows: sent
                                ' successfully. N flag and no MasterData rows: "No email sent due
                                ' to empty data".
                                If EnableEmailSendWithEmptyData = True Then
                                    myRowData("EmailProcessLog") = "Email sent successfully."
                                Else
                                    If HasNumericValue = True Then
                                        myRowData("EmailProcessLog") = "Email sent successfully."
                                    Else
                                        myRowData("EmailProcessLog") = "No email sent due to empty data."
                                    End If
                                End If
                                ' A successful run resets the retry count to 0, even after earlier
                                ' failures.
                                myRowData("EmailRetrySendCount") = 0
                                ' The manager's FileBatchID is stored as the email batch ID for
                                ' this row.
                                myRowData("AcEmailBatchID") = myEmailScheduleManager.EmailHeader.FileBatchID
                                da.Update(myDataTable_AcEInvoiceEmailScheduleD)
                            End If
                        End With
                    End Using
                    DoAddLog("  Process completed.[9/9]")
                Catch ex As Exception
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)
                    Dim myDataTable_AcEInvoiceEmailScheduleD = New DataTable
                    Dim mySqlStmt_AcEInvoiceEmailScheduleD = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using da As New SqlClient.SqlDataAdapter(mySqlStmt_AcEInvoiceEmailScheduleD, mySqlConnection)
                        With da
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                            .SelectCommand.Parameters.AddWithValue("ItemNo", myEmailScheduleManager.EmailHeader.ItemNo)
                            Dim myCommandBuilder As New SqlClient.SqlCommandBuilder(da)
                            da.Fill(myDataTable_AcEInvoiceEmailScheduleD)
                            If myDataTable_AcEInvoiceEmailScheduleD.Rows.Count > 0 Then
                                Dim myRowData = myDataTable_AcEInvoiceEmailScheduleD.Rows(0)
                                If myEmailScheduleManager.EmailHeader.FileNameAttachment IsNot Nothing Then
                                    If myEmailScheduleManager.EmailHeader.FileNameAttachment.Length > 100 Then
                                        myRowData("FileNameAttachment") = myEmailScheduleManager.EmailHeader.FileNameAttachment.Substring(0, 100)
                                    Else
                                        myRowData("FileNameAttachment") = myEmailScheduleManager.EmailHeader.FileNameAttachment
                                    End If
                                End If
                                myRowData("EmailSubject") = myEmailScheduleManager.EmailHeader.EmailSubject
                                myRowData("EmailMessageBodyMode") = myEmailScheduleManager.EmailHeader.EmailMessageBodyMode
                                myRowData("EmailMessageBodyPlainText") = myEmailScheduleManager.EmailHeader.EmailMessageBodyPlainText
                                myRowData("EmailMessageBodyHTML") = myEmailScheduleManager.EmailHeader.EmailMessageBodyHTML
                                myRowData("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString()
                                myRowData("EmailProcessBy") = FProcessBy
                                If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                    myRowData("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                Else
                                    myRowData("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                End If
                                myRowData("EmailProcessDate") = ProcessDate.Date
                                myRowData("EmailProcessDateTime") = ProcessDate
                                myRowData("EmailSendStartDate") = ProcessDate
                                myRowData("EmailSendEndDate") = Now
                                ' The saved log keeps the exception message after a fixed prefix.
                                myRowData("EmailProcessLog") = $"Process failed. {ex.Message}"
                                ' The stored count goes up by one, so 2 becomes 3. If the column
                                ' holds DBNull, Convert.ToInt32 throws, and that exception leaves
                                ' this handler for the outer one, ending the run.
                                myRowData("EmailRetrySendCount") = Convert.ToInt32(myRowData("EmailRetrySendCount")) + 1
                                myRowData("AcEmailBatchID") = myEmailScheduleManager.EmailHeader.FileBatchID
                                da.Update(myDataTable_AcEInvoiceEmailScheduleD)
                            End If
                        End With
                    End Using
                End Try
            Next
        Catch ex As Exception
            ' Failures outside the per-document Try, such as the pending fetch, are appended to
            ' SyncErrorLog and mark the run Failed.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            ' Runs after both normal and failed runs. The label is reset so the form no longer
            ' shows the last schedule.
            mySqlConnection.Close()
            lblProgress.Text = "-"
        End Try
    End Function

    ''' <summary>
    ''' Sends pending schedules grouped into zip attachments instead of one email each. A first pass
    ''' prepares each pending document like the single-send method, but only builds its report file
    ''' into paramCustomFilePath and remembers its header and two empty-data flags. CreateZipBySize
    ''' then packs those headers' files into numbered zips. A second pass sends one email per zip
    ''' and writes SUCCESS or FAILED onto the detail row of each document in that zip. A document
    ''' whose preparation fails is logged but gets no status write.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail_Consolidated(paramCustomFilePath As String) As Boolean
        Dim myDataTable As New DataTable
        Dim mySqlConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            mySqlConnection.Open()
            Dim SQL As String = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
            Using da As New SqlClient.SqlDataAdapter(SQL, mySqlConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.CommandTimeout = 600
                    .SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now)
                    .SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                    .SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString)
                    .SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", Me.AcEInvoiceProjectMID)
                    .SelectCommand.Parameters.AddWithValue("AcCompanyID", Me.AcCompanyID)
                    .Fill(myDataTable)
                End With
            End Using

            Dim DocumentCount As Integer = 0
            Dim DocumentTotalCount As Integer = myDataTable.Rows.Count
            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = DocumentTotalCount
            ' Collects only the headers whose report was built, so each later zip holds only
            ' documents that were prepared without error.
            Dim SmartEInvoiceEmailScheduleHeaderList As New List(Of SmartEInvoiceEmailScheduleHeader)
            '//Default the email SendWithEmptyData flag as True
            Dim EnableEmailSendWithEmptyData = True
            Dim HasNumericValue As Boolean = False
            ' One ProcessDate for the whole run: every document saved later gets the same process
            ' date and send start, taken before any preparation.
            Dim ProcessDate As DateTime = Now
            ' Maps each prepared header to its pair of EnableEmailSendWithEmptyData and
            ' HasNumericValue. The second pass uses these same header objects both to rebuild the
            ' flags for a zip and to pick the log text for each document.
            Dim DocumentEmptyDataFlags As New Dictionary(Of SmartEInvoiceEmailScheduleHeader, Tuple(Of Boolean, Boolean))

            For Each myDataRow As DataRow In myDataTable.Rows
                ' Built outside the per-document Try, so a failure here goes to the outer handler
                ' and stops the whole run.
                Dim myEmailScheduleManager = New SmartEInvoiceEmailScheduleManager(myDataRow, FmyConnection)
                Dim EmailCompanyID = myDataRow("AcCompanyID").ToString
                Dim EmailScheduleMID = myDataRow("AcEInvoiceEmailScheduleMID").ToString
                Dim EmailScheduleDateTime = Convert.ToDateTime(myDataRow("ScheduleDateTime"))
                Dim EmailReportTitle = myDataRow("ReportTitle").ToString
                Dim EmailDocumentNumber = myDataRow("DocumentNumber").ToString
                Dim EmailDocumentType = myDataRow("DocumentType").ToString
                ' The attachment file name stored on the pending row is passed to DoReport_Build
                ' along with the folder.
                Dim EmailAttachmentFilename = myDataRow("FileNameAttachment").ToString
                ' Both flags are reset for each document. After the loop they hold the last
                ' prepared document's values, and they are only recomputed for a zip whose header
                ' list is not empty.
                EnableEmailSendWithEmptyData = IIf(myDataRow("EnableEmailSendWithEmptyData").ToString = "Y", True, False)
                HasNumericValue = False

                DocumentCount += 1
                lblProgress.Text = $"Preparing scheduled email attachment: {EmailScheduleMID} scheduled on {EmailScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss")} for report [{EmailReportTitle}]...[{DocumentCount.ToString}/{DocumentTotalCount.ToString}]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                Application.DoEvents()

                Try
                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", EmailDocumentNumber, EmailDocumentType))
                    '//Add Data Source
                    DoAddLog("  Preparing email data sources...[1/6]")

                    Dim mySqlDS As String = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim myDataSource As New DataTable
                    Using daDS As New SqlClient.SqlDataAdapter(mySqlDS, mySqlConnection)
                        With daDS
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                            .SelectCommand.Parameters.AddWithValue("ItemNo", myEmailScheduleManager.EmailHeader.ItemNo)
                            .SelectCommand.Parameters.AddWithValue("AcCompanyID", myEmailScheduleManager.EmailHeader.AcCompanyID)
                            .Fill(myDataSource)
                        End With
                    End Using
                    myEmailScheduleManager.DoAddEmailReportDataSources(myDataSource)

                    DoAddLog("  Preparing report dataset (Company Profile)...[2/6]")
                    Dim sqlStmt As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim dtCompanyProfile = New DataTable
                    Using da = New SqlClient.SqlDataAdapter(sqlStmt, mySqlConnection)
                        With da
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcCompanyID", myEmailScheduleManager.EmailHeader.AcCompanyID)
                            .Fill(dtCompanyProfile)
                        End With
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[3/6]")
                    Dim sqlStmt3 As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim dtUserProfile = New DataTable
                    Using daUserProfile As New SqlClient.SqlDataAdapter(sqlStmt3, mySqlConnection)
                        With daUserProfile
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcUserID", myEmailScheduleManager.EmailHeader.AcUserID)
                            .Fill(dtUserProfile)
                        End With
                    End Using

                    myEmailScheduleManager.DoAddReportData_CompanyProfile(dtCompanyProfile, "Company Profile")
                    myEmailScheduleManager.DoAddReportData_UserProfile(dtUserProfile, "User Profile")
                    '//Add Report Parameters
                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/6]")
                    myEmailScheduleManager.DoAddReportData_ReportParams()

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/6]")
                    For Each itemData In myEmailScheduleManager.EmailReportDataSource
                        If itemData.DataSourceName.Equals("ReportParams") Then Continue For
                        Dim myDataTableReportDataSource = New DataTable
                        Dim SQL_Data As String = itemData.DataSourceQuery
                        Using da As New SqlClient.SqlDataAdapter(SQL_Data, mySqlConnection)
                            With da
                                .SelectCommand.CommandType = CommandType.Text
                                .SelectCommand.CommandTimeout = 600
                                .Fill(myDataTableReportDataSource)
                            End With
                        End Using
                        If itemData.DataSourceName.Equals("MasterData") = True AndAlso myDataTableReportDataSource.Rows.Count > 0 Then
                            HasNumericValue = True
                        End If
                        myEmailScheduleManager.DoAddReportData(myDataTableReportDataSource, itemData.DataSourceName)
                    Next

                    'Generate the Report PDF File in MemoryStream 
                    DoAddLog("  Preparing report...[6/6]")
                    ' The header and its flags are recorded only after the report builds, so a
                    ' failure anywhere up to this point keeps the document out of every zip.
                    myEmailScheduleManager.DoReport_Build(paramCustomFilePath, EmailAttachmentFilename)
                    SmartEInvoiceEmailScheduleHeaderList.Add(myEmailScheduleManager.EmailHeader)
                    DocumentEmptyDataFlags(myEmailScheduleManager.EmailHeader) = Tuple.Create(EnableEmailSendWithEmptyData, HasNumericValue)

                Catch ex As Exception
                    ' Only logged: no detail row is written for this document, so it keeps
                    ' whatever status it had before the run.
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)
                End Try
            Next

            Dim FileBatchID As Integer = 0
            Dim AttachmentZip As String = String.Empty
            If SmartEInvoiceEmailScheduleHeaderList.Count > 0 Then
                ' Runs only when at least one document was prepared. Sending goes ahead only if
                ' FileBatchID is above zero after CreateZipBySize, and AttachmentZip then serves
                ' as the prefix of the zip files to find in the folder.
                CreateZipBySize(paramCustomFilePath, AttachmentZip, FileBatchID, SmartEInvoiceEmailScheduleHeaderList)
                '//Send the consolidated/grouped email
                If FileBatchID > 0 Then
                    ' Holds the zip being sent, so the handler below can find that zip's documents
                    ' after an exception.
                    Dim AttachmentZipPath As String = String.Empty

                        ' Counts sent zips for the progress log only.
                        Dim SendEmailBatchID As Integer = 1
                        '//Let's get all zip file-name belonged to current document-source,...
                        Dim AttachmentZipFiles = Directory.GetFiles(paramCustomFilePath, AttachmentZip & "*.zip") _
                            .OrderBy(Function(f)
                                         ' Sorts zips by the number left after removing the
                                         ' prefix, so Batch_1, Batch_2 and Batch_10 are sent in
                                         ' order 1, 2, 10 rather than text order. A name that does
                                         ' not parse gets 0 and is sent first.
                                         Dim ZipFileName As String = Path.GetFileNameWithoutExtension(f)
                                         Dim ZipFileNo As Integer = 0
                                         Integer.TryParse(ZipFileName.Replace(AttachmentZip, ""), ZipFileNo)
                                         Return ZipFileNo
                                     End Function)
                        ' The total is used only in the log text. Count() runs the ordered
                        ' enumeration once, and the loop runs it again.
                        Dim TotalZipSendEmail As Integer = AttachmentZipFiles.Count()
                        For Each FileZipPath In AttachmentZipFiles
                            AttachmentZipPath = FileZipPath
                            Dim IsZipEmailSent As Boolean = False
                            Try
                            ' A document belongs to this zip when its AttachmentZipFileName equals
                            ' the full path returned by Directory.GetFiles.
                            Dim myInternal_SmartEInvoiceEmailScheduleHeaderList = SmartEInvoiceEmailScheduleHeaderList.Where(Function(x) x.AttachmentZipFileName = FileZipPath).ToList()
                            ' Collects the distinct invoice days of this zip's documents as
                            ' yyyyMMdd and joins them in ascending order with underscores. Three
                            ' documents on two different days give two parts, for example
                            ' yyyyMMdd_yyyyMMdd.
                            Dim SendEmailEInvoiceDateConcat As String = String.Join("_", myInternal_SmartEInvoiceEmailScheduleHeaderList.Select(Function(x) x.EInvoiceDate.ToString("yyyyMMdd")).Distinct().OrderBy(Function(x) x))
                            DoAddLog($"  Sending email [{SendEmailBatchID}/{TotalZipSendEmail}...")
                            ' The sending manager is built from the first header of the whole
                            ' list, not the first header of this zip, and it uses this method's
                            ' connection.
                            Dim myZipSmartEInvoiceEmailScheduleManager = New SmartEInvoiceEmailScheduleManager(SmartEInvoiceEmailScheduleHeaderList(0), mySqlConnection)
                            ' Both custom flags and the joined dates are set before
                            ' DoReport_SendEmail, which receives this state through the manager
                            ' object.
                            myZipSmartEInvoiceEmailScheduleManager.IsCustomScript = True
                            myZipSmartEInvoiceEmailScheduleManager.IsCustomScriptEnableConsoEmail = True
                            myZipSmartEInvoiceEmailScheduleManager.strEInvoiceDateConcat = SendEmailEInvoiceDateConcat
                            ' The empty-data flags used here are worked out from the documents in
                            ' this zip.
                            If myInternal_SmartEInvoiceEmailScheduleHeaderList.Count > 0 Then
                                ' Any, applied to each flag: a zip of three documents flagged (N,
                                ' no data), (N, data), (N, no data) sends with
                                ' EnableEmailSendWithEmptyData False and HasNumericValue True.
                                EnableEmailSendWithEmptyData = myInternal_SmartEInvoiceEmailScheduleHeaderList.Any(Function(x) DocumentEmptyDataFlags(x).Item1)
                                HasNumericValue = myInternal_SmartEInvoiceEmailScheduleHeaderList.Any(Function(x) DocumentEmptyDataFlags(x).Item2)
                            End If
                            ' True and the zip path select the zip-attachment form of the send.
                            myZipSmartEInvoiceEmailScheduleManager.DoReport_SendEmail(EnableEmailSendWithEmptyData, HasNumericValue, True, FileZipPath)
                            ' Set right after the send returns, so a later failure while saving
                            ' state does not mark this zip's documents FAILED.
                            IsZipEmailSent = True
                            SendEmailBatchID += 1
                            '//Record down these sending emails
                            DoAddLog($"  Saving record state...")
                            ' Each document's log text is decided by its own flags. Each document
                            ' keeps its own FileBatchID as AcEmailBatchID.
                            For Each item In myInternal_SmartEInvoiceEmailScheduleHeaderList
                                ' Each document in the zip gets its own SUCCESS write, through the
                                ' same reread and command builder update used by the single-send
                                ' method.
                                Dim myDataTable_AcEInvoiceEmailScheduleD = New DataTable
                                Dim mySqlStmt_AcEInvoiceEmailScheduleD = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                                Using da As New SqlClient.SqlDataAdapter(mySqlStmt_AcEInvoiceEmailScheduleD, mySqlConnection)
                                    With da
                                        .SelectCommand.CommandType = CommandType.Text
                                        .SelectCommand.CommandTimeout = 600
                                        .SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", item.AcEInvoiceEmailScheduleMID)
                                        .SelectCommand.Parameters.AddWithValue("ItemNo", item.ItemNo)
                                        Dim myCommandBuilder As New SqlClient.SqlCommandBuilder(da)
                                        da.Fill(myDataTable_AcEInvoiceEmailScheduleD)
                                        If myDataTable_AcEInvoiceEmailScheduleD.Rows.Count > 0 Then
                                            Dim myRowData = myDataTable_AcEInvoiceEmailScheduleD.Rows(0)
                                            If item.FileNameAttachment IsNot Nothing Then
                                                If item.FileNameAttachment.Length > 100 Then
                                                    myRowData("FileNameAttachment") = item.FileNameAttachment.Substring(0, 100)
                                                Else
                                                    myRowData("FileNameAttachment") = item.FileNameAttachment
                                                End If
                                            End If
                                            myRowData("EmailSubject") = item.EmailSubject
                                            myRowData("EmailMessageBodyMode") = item.EmailMessageBodyMode
                                            myRowData("EmailMessageBodyPlainText") = item.EmailMessageBodyPlainText
                                            myRowData("EmailMessageBodyHTML") = item.EmailMessageBodyHTML
                                            myRowData("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString()
                                            myRowData("EmailProcessBy") = FProcessBy
                                            If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                                myRowData("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                            Else
                                                myRowData("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                            End If
                                            myRowData("EmailProcessDate") = ProcessDate.Date
                                            myRowData("EmailProcessDateTime") = ProcessDate
                                            myRowData("EmailSendStartDate") = ProcessDate
                                            myRowData("EmailSendEndDate") = Now
                                            ' Same rule as the single-send method, but with the
                                            ' document's own flags rather than the zip-level
                                            ' values: for example, a document with N and no
                                            ' MasterData rows is logged as not sent, even if
                                            ' another document made the zip send.
                                            If DocumentEmptyDataFlags(item).Item1 = True Then
                                                myRowData("EmailProcessLog") = "Email sent successfully."
                                            Else
                                                If DocumentEmptyDataFlags(item).Item2 = True Then
                                                    myRowData("EmailProcessLog") = "Email sent successfully."
                                                Else
                                                    myRowData("EmailProcessLog") = "No email sent due to empty data."
                                                End If
                                            End If
                                            ' A successful send resets the retry count to 0 for
                                            ' each document of the zip.
                                            myRowData("EmailRetrySendCount") = 0
                                            myRowData("AcEmailBatchID") = item.FileBatchID
                                            da.Update(myDataTable_AcEInvoiceEmailScheduleD)
                                        End If
                                    End With
                                End Using

                            Next
                    Catch ex As Exception
                        ' Covers a failed send and a failed state save for the current zip. The
                        ' message is logged and the loop goes on to the next zip.
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine(ex.Message)
                        ' If the send itself failed, IsZipEmailSent is still False and every
                        ' document of this zip is marked FAILED. If the failure came after the
                        ' send, the filter matches nothing, and rows already saved as SUCCESS stay
                        ' that way.
                        Dim myInternal_SmartEInvoiceEmailScheduleHeaderList = SmartEInvoiceEmailScheduleHeaderList.Where(Function(x) Not IsZipEmailSent AndAlso x.AttachmentZipFileName = AttachmentZipPath).ToList()
                        For Each item In myInternal_SmartEInvoiceEmailScheduleHeaderList
                            Dim myDataTable_AcEInvoiceEmailScheduleD = New DataTable
                            Dim mySqlStmt_AcEInvoiceEmailScheduleD = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                            Using da As New SqlClient.SqlDataAdapter(mySqlStmt_AcEInvoiceEmailScheduleD, mySqlConnection)
                                With da
                                    .SelectCommand.CommandType = CommandType.Text
                                    .SelectCommand.CommandTimeout = 600
                                    .SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", item.AcEInvoiceEmailScheduleMID)
                                    .SelectCommand.Parameters.AddWithValue("ItemNo", item.ItemNo)
                                    Dim myCommandBuilder As New SqlClient.SqlCommandBuilder(da)
                                    da.Fill(myDataTable_AcEInvoiceEmailScheduleD)
                                    If myDataTable_AcEInvoiceEmailScheduleD.Rows.Count > 0 Then
                                        Dim myRowData = myDataTable_AcEInvoiceEmailScheduleD.Rows(0)
                                        If item.FileNameAttachment IsNot Nothing Then
                                            If item.FileNameAttachment.Length > 100 Then
                                                myRowData("FileNameAttachment") = item.FileNameAttachment.Substring(0, 100)
                                            Else
                                                myRowData("FileNameAttachment") = item.FileNameAttachment
                                            End If
                                        End If
                                        myRowData("EmailSubject") = item.EmailSubject
                                        myRowData("EmailMessageBodyMode") = item.EmailMessageBodyMode
                                        myRowData("EmailMessageBodyPlainText") = item.EmailMessageBodyPlainText
                                        myRowData("EmailMessageBodyHTML") = item.EmailMessageBodyHTML
                                        myRowData("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString()
                                        myRowData("EmailProcessBy") = FProcessBy
                                        If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                            myRowData("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                        Else
                                            myRowData("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                        End If
                                        myRowData("EmailProcessDate") = ProcessDate.Date
                                        myRowData("EmailProcessDateTime") = ProcessDate
                                        myRowData("EmailSendStartDate") = ProcessDate
                                        myRowData("EmailSendEndDate") = Now
                                        myRowData("EmailProcessLog") = $"Process failed. {ex.Message}"
                                        ' As in the single-send method, the retry count goes up by
                                        ' one per failed attempt.
                                        myRowData("EmailRetrySendCount") = Convert.ToInt32(myRowData("EmailRetrySendCount")) + 1
                                        myRowData("AcEmailBatchID") = item.FileBatchID
                                        da.Update(myDataTable_AcEInvoiceEmailScheduleD)
                                    End If
                                End With
                            End Using
                        Next
                    End Try
                        Next

                        ' Logged after the last zip, whether or not any zip failed.
                        DoAddLog("  Process completed.")
                End If
            End If

        Catch ex As Exception
            ' Outer failures, such as the pending fetch, are appended to SyncErrorLog and mark the
            ' run Failed.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            mySqlConnection.Close()
            lblProgress.Text = "-"
        End Try
    End Function

#Region "Run Sync"
    ''' <summary>
    ''' Runs the generation phase and then the send phase. It reads options from CustomScript,
    ''' selects the active tasks and, for each task, the documents to schedule, saving a header, one
    ''' detail and its report queries per document. An exception during generation stops the
    ''' remaining tasks and documents, marks the run Failed and writes a task log. Documents already
    ''' saved stay saved, because each save has its own transaction. The send phase runs afterwards
    ''' in either case.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        Call MyBase.DoSyncData()

        ' A failed open is only logged, and generation still starts.
        FmyConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            FmyConnection.Open()
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
        End Try

        ' Start of the run as text with milliseconds, passed to AddToTaskLog as the workflow
        ' start.
        Dim WorkFlowStart As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim ProcessLogMID As Integer = 1
        Dim ProcessLogStatus As Boolean = False

        Dim ProcessLogError As String = String.Empty

        Dim ProcessStartTime As DateTime = Now
        Dim ProcessEndTime As DateTime = Now

        Dim ScheduleTriggerLogError As String = String.Empty
        Dim ScheduleTriggerLogMessage As String = String.Empty


        Dim CountTotal As Integer = 0
        Dim CountProcess As Integer = 0

        ' All custom options stay off unless CustomScript is present, so a task without one sends
        ' one email per document to the buyer's own address.
        Dim EnableCustomizeEmailScheduleTextFormat As Boolean = False
        Dim EnableConsolidateEmail As Boolean = False
        Dim EnableCustomizeEmailTo As Boolean = False
        Dim CustomizeEmailTo As String = String.Empty
        Dim CustomizeFileName As String = String.Empty
        Dim CustomizeFileDirectory As String = Nothing

        pbarMaster.Properties.Maximum = 0
        pbarMaster.Position = 0
        Dim myRestApiClientManager As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            ' Any non-empty CustomScript turns on the custom-task flag sent to the document query,
            ' even when none of the elements shown is present. Boolean.TryParse leaves False for a
            ' missing or non-boolean value.
            If Not String.IsNullOrEmpty(Me.CustomScript) Then
                '<CustomScript>
                '  <ConsolidateEmail>true</ConsolidateEmail>
                '  <IsCustomize_MailTo>true</IsCustomize_MailTo>
                '  <Customize_MailTo></Customize_MailTo>
                '  <CustomFileName>Customize_EInvoice_{DocumentNo}_{DocumentType}</CustomFileName>
                '</CustomScript>
                Boolean.TryParse(GetXmlValue(Me.CustomScript, "ConsolidateEmail"), EnableConsolidateEmail)
                Boolean.TryParse(GetXmlValue(Me.CustomScript, "IsCustomize_MailTo"), EnableCustomizeEmailTo)
                ' Used as the only recipient list for every document when IsCustomize_MailTo is
                ' true.
                CustomizeEmailTo = GetXmlValue(Me.CustomScript, "Customize_MailTo")
                CustomizeFileName = GetXmlValue(Me.CustomScript, "CustomFileName")
                ' A new folder per run, named down to the second, under the report object folder.
                ' In consolidated mode every PDF of this run goes here, and the same path is later
                ' passed to the consolidated sender, which looks for zips in it. It is set only
                ' with a CustomScript, which is also the only way consolidated mode gets turned
                ' on.
                CustomizeFileDirectory = $"{String.Format("{0}\Email\Schedule\EInvoice\{1}", Application.StartupPath, FReportObjectID)}\{DateTime.Now.ToString("yyyyMMddHHmmss")}"
                EnableCustomizeEmailScheduleTextFormat = True
            End If

            ' Selects the active tasks for this task type, document type and company, using the
            ' last sync date returned by GetLastSyncDateByType.
            Dim myEInvoiceScheduleScript As String = "EXEC pfSmartEInvoiceEmail_SelectTask @AcEInvoiceTaskMID#s, @DocumentType#s, @AcCompanyID#s, @LastSyncDate#t"
            Dim myTaskCommand As New SymeTra(myEInvoiceScheduleScript)
            With myTaskCommand
                .SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
                .SetParameter("DocumentType", FDocumentType, True)
                .SetParameter("AcCompanyID", AcCompanyID, True)
                .SetParameter("LastSyncDate", GetLastSyncDateByType())
            End With
            Dim dtTriggerHeader As DataTable = myTaskCommand.ExecuteDataTable(FmyConnection)

            ' The number of tasks is used only for the progress text.
            CountTotal = dtTriggerHeader.Rows.Count

            For Each drHeader As DataRow In dtTriggerHeader.Rows
                CountProcess += 1

                ' The task's AcEInvoiceEmailMID, kept on each new header to link it to its task.
                Dim ScheduleMID As String = drHeader("AcEInvoiceEmailMID").ToString
                Dim nTaskMID = drHeader("AcEInvoiceTaskMID").ToString
                ' The project comes from this instance, not from the task row.
                Dim nProjectMID = AcEInvoiceProjectMID
                Dim nCompanyEmailSettingID = drHeader("AcCompanyEmailSettingID").ToString
                Dim nCompanyEmailMessageID = drHeader("AcCompanyEmailMessageID").ToString
                ' Starts empty and is filled for each document, either with the custom list or
                ' with the buyer's addresses.
                Dim nEmail_TO As String = String.Empty
                Dim nEmail_CC As String = drHeader("Email_CC").ToString
                Dim nEmail_BCC As String = drHeader("Email_BCC").ToString

                Dim nAcObjectID = drHeader("AcObjectID").ToString
                Dim nAcReportFormatID = drHeader("AcReportFormatID").ToString
                Dim nReportTitle = drHeader("ReportTitle").ToString

                ' Both dates are today's date at midnight. They become the header's schedule range
                ' and the detail's schedule date and time.
                Dim nReportDateFrom As Date = Today
                Dim nReportDateTo As Date = Today
                Dim nAcUserID = drHeader("AcUserID").ToString
                Dim nProcessBy = FProcessBy
                Dim nProcessDate As DateTime = Now

                Dim nEmailSubject = drHeader("EmailSubject").ToString
                Dim nEmailMessageBodyMode = drHeader("EmailMessageBodyMode").ToString
                Dim nEmailMessageBodyPlainText = drHeader("EmailMessageBodyPlainText").ToString
                Dim nEmailMessageBodyHTML = drHeader("EmailMessageBodyHTML").ToString

                lblProgress.Text = String.Format("Process activate tasks:  {0}...[{1}/{2}]", nTaskMID, CountProcess.ToString, CountTotal.ToString)
                DoAddLog(lblProgress.Text)

                ' Selects the documents of this task. Both selections use the same last sync date.
                Dim FilterCriteria = New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTaskDocument @AcEInvoiceTaskMID#s, @DocumentType#s, @AcEInvoiceEmailMID#s, @AcCompanyID#s, @LastSyncDate#t, @IsCustomEmailTask#s")
                FilterCriteria.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
                FilterCriteria.SetParameter("DocumentType", FDocumentType, True)
                FilterCriteria.SetParameter("AcEInvoiceEmailMID", ScheduleMID, True)
                FilterCriteria.SetParameter("AcCompanyID", AcCompanyID, True)
                FilterCriteria.SetParameter("LastSyncDate", GetLastSyncDateByType())
                FilterCriteria.SetParameter("IsCustomEmailTask", IIf(EnableCustomizeEmailScheduleTextFormat = True, "Y", "N"))


                Dim FillterDocumentDS As DataTable = FilterCriteria.ExecuteDataTable(FmyConnection)

                Dim CountDSTotal As Integer = 0
                Dim CountDSProcess As Integer = 0

                CountDSTotal = FillterDocumentDS.Rows.Count
                ' The progress bar is reset for each task and counts that task's documents.
                pbarMaster.Properties.Maximum = CountDSTotal
                pbarMaster.Position = 0
                Application.DoEvents()
                For Each drDS As DataRow In FillterDocumentDS.Rows
                    CountDSProcess += 1

                    Dim DocumentSource As String = drDS("DocumentSource").ToString
                    Dim DocumentType As String = drDS("DocumentType").ToString
                    Dim DocumentNumber As String = drDS("DocumentNumber").ToString
                    Dim LocationID As String = drDS("AcLocationID").ToString
                    Dim DocumentDate As DateTime = Convert.ToDateTime(drDS("DocumentDate"))
                    Dim DocumentCardID As String = drDS("DocumentCardID").ToString
                    Dim ReferenceNumber As String = drDS("ReferenceNumber").ToString

                    If EnableCustomizeEmailTo = True Then
                        nEmail_TO = CustomizeEmailTo
                    Else
                        ' Splits the buyer address field on commas and semicolons, trims each part
                        ' and drops empty parts, then joins with commas. For example, the text A;
                        ' ;B, becomes A,B.
                        Dim myRecipientList = drDS("EInvoiceRegEmail_Buyer").ToString.Split({","c, ";"c}).Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0).ToArray
                        nEmail_TO = String.Join(",", myRecipientList)
                    End If

                    lblProgress.Text = String.Format("  Generate scheduled email for Document: {0}...[{1}/{2}]", DocumentNumber, CountDSProcess.ToString, CountDSTotal.ToString)
                    DoAddLog(lblProgress.Text)
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    Dim myAcEInvoiceEmailScheduleM As New AcEInvoiceEmailScheduleM()
                    With myAcEInvoiceEmailScheduleM
                        ' The header ID is a new GUID for each document. The task's
                        ' AcEInvoiceEmailMID, held in ScheduleMID, is stored on the header.
                        .AcEInvoiceEmailScheduleMID = System.Guid.NewGuid.ToString
                        .AcEInvoiceEmailMID = ScheduleMID
                        .AcEInvoiceTaskMID = nTaskMID
                        .AcEInvoiceProjectMID = nProjectMID
                        .AcLocationID = LocationID
                        .DocumentSource = DocumentSource
                        .DocumentType = DocumentType
                        .DocumentDate = DocumentDate
                        .DocumentCardID = DocumentCardID
                        .DocumentNumber = DocumentNumber
                        .ReferenceNumber = ReferenceNumber
                        ' Every new header is saved as active with Y.
                        .IsActive = "Y"
                        .AcCompanyID = AcCompanyID
                        .AcCompanyEmailSettingID = nCompanyEmailSettingID
                        .AcCompanyEmailMessageID = nCompanyEmailMessageID
                        .Email_TO = nEmail_TO
                        .Email_CC = nEmail_CC
                        .Email_BCC = nEmail_BCC
                        .AcObjectID = nAcObjectID
                        .AcReportFormatID = nAcReportFormatID
                        .ScheduleDateFrom = nReportDateFrom
                        .ScheduleDateTo = nReportDateTo
                        .AcUserID = nAcUserID
                        .CreateBy = nProcessBy
                        .CreateDate = nProcessDate
                        .EditBy = nProcessBy
                        .EditDate = nProcessDate
                        .Stamp = 0
                    End With

                    Dim myAcEInvoiceEmailScheduleDList As New List(Of AcEInvoiceEmailScheduleD)
                    Dim myAcEInvoiceEmailScheduleD = New AcEInvoiceEmailScheduleD

                    ' Default folder for exported PDFs. Consolidated mode replaces it with the
                    ' run's timestamped folder.
                    Dim ExportPath As String = String.Format("{0}\Email\Schedule\EInvoice\{1}", Application.StartupPath, FReportObjectID)
                    Dim ExportExtension As String = ".pdf"
                    Dim ExportFileName As String = String.Empty
                    ' Without a custom name, the report title becomes the file name. In consolidated
                    ' mode the document number is appended so each PDF keeps its own name.
                    If String.IsNullOrEmpty(CustomizeFileName) Then
                        ' The report title is made fit for use as a file name. Documents of a task
                        ' without a custom name get the same file name when emails are sent one by
                        ' one.
                        ExportFileName = SmartLib.DoFileNameAutoCorrection(nReportTitle)
                        If EnableConsolidateEmail = True Then
                            ExportFileName = SmartLib.DoFileNameAutoCorrection($"{nReportTitle}_{DocumentNumber}")
                        End If
                    Else
                        ' A custom name pattern is filled with the document type and number, then
                        ' made fit for use as a file name.
                        ExportFileName = SmartLib.DoFileNameAutoCorrection(DoFileNameByMergeToken(DocumentType, DocumentNumber, CustomizeFileName))
                    End If
                    If EnableConsolidateEmail = True Then
                        ExportPath = CustomizeFileDirectory
                    End If
                    Dim ExportFullFileName As String = String.Format("{0}\{1}{2}", ExportPath, ExportFileName, ExportExtension)
                    ' The folder is created before any report is built into it. CreateDirectory
                    ' also creates missing parent folders.
                    If Not Directory.Exists(ExportPath) Then
                        Directory.CreateDirectory(ExportPath)
                    End If

                    With myAcEInvoiceEmailScheduleD
                        .AcEInvoiceEmailScheduleDID = Guid.NewGuid.ToString()
                        .AcEInvoiceEmailScheduleMID = myAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                        ' Each header gets exactly one detail with ItemNo 1. The report queries
                        ' and the send methods look rows up by this ItemNo.
                        .ItemNo = 1
                        .ItemDisplaySeq = 1
                        .AcCompanyID = myAcEInvoiceEmailScheduleM.AcCompanyID
                        .ScheduleDate = myAcEInvoiceEmailScheduleM.ScheduleDateFrom
                        ' ScheduleDateTime is today's date at midnight, taken from the header's
                        ' schedule start, so the schedule's time of day is always 00:00.
                        .ScheduleDateTime = myAcEInvoiceEmailScheduleM.ScheduleDateFrom
                        .Report_AsAtDate = DocumentDate
                        ' All three report dates are the document date, so the generated report
                        ' parameters and data source calls cover that single day.
                        .Report_DateFrom = DocumentDate
                        .Report_DateTo = DocumentDate
                        .FileAttachment = Nothing
                        ' The stored attachment name is the cleaned file name plus .pdf, for
                        ' example a title and number joined by an underscore followed by .pdf in
                        ' consolidated mode.
                        .FileNameAttachment = $"{ExportFileName}{ExportExtension}"
                        .FileIsPasswordProtected = "N"
                        .FilePassword = String.Empty
                        .EmailSubject = nEmailSubject
                        .EmailMessageBodyMode = nEmailMessageBodyMode
                        .EmailMessageBodyPlainText = nEmailMessageBodyPlainText
                        .EmailMessageBodyHTML = nEmailMessageBodyHTML
                        ' New details start as SCHEDULED, with every process field empty until a
                        ' send method saves a result.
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
                        .CreateBy = myAcEInvoiceEmailScheduleM.CreateBy
                        .CreateDate = myAcEInvoiceEmailScheduleM.CreateDate
                        .EditBy = myAcEInvoiceEmailScheduleM.EditBy
                        .EditDate = myAcEInvoiceEmailScheduleM.EditDate
                        .Stamp = myAcEInvoiceEmailScheduleM.Stamp
                        ' Saved as N, and the send methods treat only Y as enabled, so for a
                        ' generated schedule with no MasterData rows the saved log reads as not
                        ' sent.
                        .EnableEmailSendWithEmptyData = "N"
                    End With
                    myAcEInvoiceEmailScheduleDList.Add(myAcEInvoiceEmailScheduleD)

                    Dim myAcEInvoiceEmailScheduleDReportQueryList As New List(Of AcEInvoiceEmailScheduleDReportQuery)
                    ' Fills the report query list for this header and detail. The list it fills is
                    ' what gets saved next.
                    DoGenerate_AcEInvoiceEmailScheduleDReportQuery(myAcEInvoiceEmailScheduleDReportQueryList, myAcEInvoiceEmailScheduleD, myAcEInvoiceEmailScheduleM)

                    Dim myAcEInvoiceEmailScheduleList As String = String.Empty
                    ' A failed save becomes an exception carrying the database message. That
                    ' exception ends generation for all remaining documents and tasks through the
                    ' handler below.
                    If DoSaveToDatabase(myAcEInvoiceEmailScheduleM, myAcEInvoiceEmailScheduleDList, myAcEInvoiceEmailScheduleDReportQueryList, myAcEInvoiceEmailScheduleList) = False Then
                        Throw New Exception($"Failed to save to database. {myAcEInvoiceEmailScheduleList}")
                    End If
                    lblProgress.Text = $"    Generated scheduled email for Document saved to database."
                    DoAddLog(lblProgress.Text)
                Next
            Next

            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0
            lblProgress.Text = "Process completed."
            Application.DoEvents()
            ' Success is set before any email is sent. A send-step failure outside its per-email
            ' handlers, such as the pending fetch, sets it to Failed.
            Me.SyncStatus = SyncStatusEnum.Success
        Catch ex As Exception
            ProcessLogStatus = False
            ProcessLogError = ex.Message
            lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()
            ProcessEndTime = Now
            ' Time from the start of the run to the failure, passed to the task log in
            ' milliseconds.
            Dim tsAPIDocument = ProcessEndTime - ProcessStartTime
            ' The task log is written only on this failure path, and ProcessLogError holds the
            ' exception message, which also goes to SyncErrorLog.
            AddToTaskLog(WorkFlowStart, ProcessLogMID, ProcessLogStatus, ProcessLogError, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, ProcessStartTime, ProcessEndTime, Convert.ToInt64(tsAPIDocument.TotalMilliseconds))
        End Try

        Try
            ' Errors while closing are ignored so the send phase still runs.
            FmyConnection.Close()
        Catch ex As Exception
        End Try

        '//Generate the Email HTML body, Send out email and save the status here
        If EnableConsolidateEmail = True Then
            ' The consolidated sender gets the run's timestamped folder, where this run's PDFs
            ' were written.
            DoSendScheduledEInvoiceEmail_Consolidated(CustomizeFileDirectory)
        Else
            ' One email per pending schedule, each with its own report.
            DoSendScheduledEInvoiceEmail()
        End If
    End Sub


#End Region


End Class

' Turns customer refund notes into e-invoice email schedules and then sends the emails that are
' due. DoSyncData reads the active email tasks and, for each task, the documents it selects. For
' each document it builds one schedule header, one detail item and a set of report-query records,
' and DoSaveToDatabase writes them in a single transaction.
' DoGenerate_AcEInvoiceEmailScheduleDReportQuery builds the report-query records, which hold the
' stored-procedure calls that fill the report. After that, DoSendScheduledEInvoiceEmail loads the
' pending schedules, runs each stored query, builds and emails the report, and marks the detail
' row as SUCCESS or FAILED.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule
Imports SmartAccLibrary

Public Class SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE
    Inherits SmartEInvoiceTaskBase
    ''' <summary>
    ''' DoSyncData replaces this with a new connection on every run and opens it. Both task queries
    ''' in that method run on it, and it is closed before the sending phase, which opens its own
    ''' connection.
    ''' </summary>
    Private FmyConnection As New SqlConnection
    ''' <summary>
    ''' Used as the name of the parameter DataTable and as the DataSourceName of the first
    ''' report-query record. DoSendScheduledEInvoiceEmail compares against the literal
    ''' "ReportParams" to skip that record, so renaming only this field would make the sender try to
    ''' run the parameter SELECT as an ordinary data source.
    ''' </summary>
    Private FTableReportParams As String = "ReportParams"
    ''' <summary>
    ''' Name given to the DataTable that RegisterReportDataSource fills. It is serialized inside the
    ''' report DataSet.
    ''' </summary>
    Private FTableReportDataSource As String = "ReportDataSource"
    ''' <summary>
    ''' Passed to SmartEInvoiceEmailScheduleManager to look up stored-procedure overrides and custom
    ''' data sources for this report. It is also the last folder in the attachment directory path.
    ''' </summary>
    Private FReportObjectID As String = "ims73220AcCusRefundNoteM"
    ''' <summary>
    ''' Written into CreateBy and EditBy of new schedules and into EmailProcessBy when a send is
    ''' recorded.
    ''' </summary>
    Private FProcessBy As String = "PROCESS MANAGER"
    ''' <summary>
    ''' Passed as the DocumentType filter to the task, document and pending-schedule procedures, so
    ''' every run of this class only handles rows of this type.
    ''' </summary>
    Private FDocumentType As String = "Customer Refund Note"

    ''' <summary>
    ''' The task id set here goes to the stored procedures as the enum member's name through
    ''' ToString, so renaming the enum member changes the value the database receives.
    ''' </summary>
    Public Sub New()
        AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE
    End Sub

    ''' <summary>
    ''' Inserts one header row, its detail rows and its report-query rows. Returns True only if all
    ''' three inserts commit; otherwise it rolls back, puts the exception message in paramError and
    ''' returns False. The ByRef parameters are only read, never reassigned. Empty detail or query
    ''' lists still insert the header on its own.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcEInvoiceEmailScheduleM As AcEInvoiceEmailScheduleM,
                                      ByRef paramMyAcEInvoiceEmailScheduleD As List(Of AcEInvoiceEmailScheduleD),
                                      ByRef paramMyAcEInvoiceEmailScheduleDReportQuery As List(Of AcEInvoiceEmailScheduleDReportQuery),
                                      ByRef paramError As String) As Boolean
        Dim mybooL As Boolean = False
        Try
            Dim strSQL1 As String
            Dim strSQL2 As String
            Dim strSQL3 As String
            ' The always-false condition returns zero rows but the full column schema. This gives
            ' empty tables with the right columns, to which new rows are added.
            strSQL1 = "SELECT * FROM AcEInvoiceEmailScheduleM WHERE 1 = 2"
            strSQL2 = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE 1 = 2"
            strSQL3 = "SELECT * FROM AcEInvoiceEmailScheduleDReportQuery WHERE 1 = 2"

            Using myConnection As New SqlConnection(myDBConnection.DBConnectionString)
                Dim daAcEInvoiceEmailScheduleM As New SqlDataAdapter(strSQL1, myConnection)
                ' Each builder makes its INSERT command from its adapter's SELECT schema, so the
                ' column names set on the rows below must match the table columns exactly, or
                ' NewRow indexing throws.
                Dim cmAcEInvoiceEmailScheduleM As New SqlCommandBuilder(daAcEInvoiceEmailScheduleM)
                Dim daAcEInvoiceEmailScheduleD As New SqlDataAdapter(strSQL2, myConnection)
                Dim cmAcEInvoiceEmailScheduleD As New SqlCommandBuilder(daAcEInvoiceEmailScheduleD)
                Dim daAcEInvoiceEmailScheduleDReportQuery As New SqlDataAdapter(strSQL3, myConnection)
                Dim cmAcEInvoiceEmailScheduleDReportQuery As New SqlCommandBuilder(daAcEInvoiceEmailScheduleDReportQuery)

                Dim dtAcEInvoiceEmailScheduleM As New DataTable("AcEInvoiceEmailScheduleM")
                ' Fill opens the closed connection and closes it again. The connection is
                ' therefore still closed when the explicit Open runs before the transaction.
                daAcEInvoiceEmailScheduleM.Fill(dtAcEInvoiceEmailScheduleM)
                Dim dtAcEInvoiceEmailScheduleD As New DataTable("AcEInvoiceEmailScheduleD")
                daAcEInvoiceEmailScheduleD.Fill(dtAcEInvoiceEmailScheduleD)
                Dim dtAcEInvoiceEmailScheduleDReportQuery As New DataTable("AcEInvoiceEmailScheduleDReportQuery")
                daAcEInvoiceEmailScheduleDReportQuery.Fill(dtAcEInvoiceEmailScheduleDReportQuery)

                Dim drAcEInvoiceEmailScheduleM As DataRow
                Dim drAcEInvoiceEmailScheduleD As DataRow

                drAcEInvoiceEmailScheduleM = dtAcEInvoiceEmailScheduleM.NewRow
                ' Each header column is copied straight from the model. No value is defaulted
                ' here, so null reference properties go to the row as they are.
                drAcEInvoiceEmailScheduleM("AcEInvoiceEmailScheduleMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                drAcEInvoiceEmailScheduleM("AcEInvoiceEmailMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailMID
                drAcEInvoiceEmailScheduleM("AcEInvoiceTaskMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceTaskMID
                drAcEInvoiceEmailScheduleM("AcEInvoiceProjectMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceProjectMID
                drAcEInvoiceEmailScheduleM("AcLocationID") = paramMyAcEInvoiceEmailScheduleM.AcLocationID
                drAcEInvoiceEmailScheduleM("DocumentSource") = paramMyAcEInvoiceEmailScheduleM.DocumentSource
                drAcEInvoiceEmailScheduleM("DocumentType") = paramMyAcEInvoiceEmailScheduleM.DocumentType
                drAcEInvoiceEmailScheduleM("DocumentDate") = paramMyAcEInvoiceEmailScheduleM.DocumentDate
                drAcEInvoiceEmailScheduleM("DocumentCardID") = paramMyAcEInvoiceEmailScheduleM.DocumentCardID
                drAcEInvoiceEmailScheduleM("DocumentNumber") = paramMyAcEInvoiceEmailScheduleM.DocumentNumber
                drAcEInvoiceEmailScheduleM("ReferenceNumber") = paramMyAcEInvoiceEmailScheduleM.ReferenceNumber
                drAcEInvoiceEmailScheduleM("IsActive") = paramMyAcEInvoiceEmailScheduleM.IsActive
                drAcEInvoiceEmailScheduleM("AcCompanyID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyID
                drAcEInvoiceEmailScheduleM("AcCompanyEmailSettingID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailSettingID
                drAcEInvoiceEmailScheduleM("AcCompanyEmailMessageID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailMessageID
                drAcEInvoiceEmailScheduleM("Email_TO") = paramMyAcEInvoiceEmailScheduleM.Email_TO
                drAcEInvoiceEmailScheduleM("Email_CC") = paramMyAcEInvoiceEmailScheduleM.Email_CC
                drAcEInvoiceEmailScheduleM("Email_BCC") = paramMyAcEInvoiceEmailScheduleM.Email_BCC
                drAcEInvoiceEmailScheduleM("AcObjectID") = paramMyAcEInvoiceEmailScheduleM.AcObjectID
                drAcEInvoiceEmailScheduleM("AcReportFormatID") = paramMyAcEInvoiceEmailScheduleM.AcReportFormatID
                drAcEInvoiceEmailScheduleM("ScheduleDateFrom") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateFrom
                drAcEInvoiceEmailScheduleM("ScheduleDateTo") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateTo
                drAcEInvoiceEmailScheduleM("AcUserID") = paramMyAcEInvoiceEmailScheduleM.AcUserID
                drAcEInvoiceEmailScheduleM("CreateBy") = paramMyAcEInvoiceEmailScheduleM.CreateBy
                drAcEInvoiceEmailScheduleM("CreateDate") = paramMyAcEInvoiceEmailScheduleM.CreateDate
                drAcEInvoiceEmailScheduleM("EditBy") = paramMyAcEInvoiceEmailScheduleM.EditBy
                drAcEInvoiceEmailScheduleM("EditDate") = paramMyAcEInvoiceEmailScheduleM.EditDate
                drAcEInvoiceEmailScheduleM("Stamp") = paramMyAcEInvoiceEmailScheduleM.Stamp
                ' A row added this way has the Added state, which is what makes the later Update
                ' call issue an INSERT for it.
                dtAcEInvoiceEmailScheduleM.Rows.Add(drAcEInvoiceEmailScheduleM)

                ' One detail row per model item. Each carries the header's
                ' AcEInvoiceEmailScheduleMID as set by the caller; nothing here checks that it
                ' matches the header.
                For Each myAcEInvoiceEmailScheduleD As AcEInvoiceEmailScheduleD In paramMyAcEInvoiceEmailScheduleD
                    drAcEInvoiceEmailScheduleD = dtAcEInvoiceEmailScheduleD.NewRow
                    drAcEInvoiceEmailScheduleD("AcEInvoiceEmailScheduleDID") = myAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleDID
                    drAcEInvoiceEmailScheduleD("AcEInvoiceEmailScheduleMID") = myAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
                    drAcEInvoiceEmailScheduleD("ItemNo") = myAcEInvoiceEmailScheduleD.ItemNo
                    drAcEInvoiceEmailScheduleD("ItemDisplaySeq") = myAcEInvoiceEmailScheduleD.ItemDisplaySeq
                    drAcEInvoiceEmailScheduleD("AcCompanyID") = myAcEInvoiceEmailScheduleD.AcCompanyID
                    drAcEInvoiceEmailScheduleD("ScheduleDate") = myAcEInvoiceEmailScheduleD.ScheduleDate
                    drAcEInvoiceEmailScheduleD("ScheduleDateTime") = myAcEInvoiceEmailScheduleD.ScheduleDateTime
                    drAcEInvoiceEmailScheduleD("Report_AsAtDate") = myAcEInvoiceEmailScheduleD.Report_AsAtDate
                    drAcEInvoiceEmailScheduleD("Report_DateFrom") = myAcEInvoiceEmailScheduleD.Report_DateFrom
                    drAcEInvoiceEmailScheduleD("Report_DateTo") = myAcEInvoiceEmailScheduleD.Report_DateTo
                    ' The attachment bytes, processing timestamps and message file are always
                    ' inserted as DBNull, whatever the model holds. They are filled in later by
                    ' the sending phase when it updates the row.
                    drAcEInvoiceEmailScheduleD("FileAttachment") = DBNull.Value
                    drAcEInvoiceEmailScheduleD("FileNameAttachment") = myAcEInvoiceEmailScheduleD.FileNameAttachment
                    drAcEInvoiceEmailScheduleD("FileIsPasswordProtected") = myAcEInvoiceEmailScheduleD.FileIsPasswordProtected
                    drAcEInvoiceEmailScheduleD("FilePassword") = myAcEInvoiceEmailScheduleD.FilePassword
                    drAcEInvoiceEmailScheduleD("EmailSubject") = myAcEInvoiceEmailScheduleD.EmailSubject
                    drAcEInvoiceEmailScheduleD("EmailMessageBodyMode") = myAcEInvoiceEmailScheduleD.EmailMessageBodyMode
                    drAcEInvoiceEmailScheduleD("EmailMessageBodyPlainText") = myAcEInvoiceEmailScheduleD.EmailMessageBodyPlainText
                    drAcEInvoiceEmailScheduleD("EmailMessageBodyHTML") = myAcEInvoiceEmailScheduleD.EmailMessageBodyHTML
                    drAcEInvoiceEmailScheduleD("EmailProcessStatus") = myAcEInvoiceEmailScheduleD.EmailProcessStatus
                    drAcEInvoiceEmailScheduleD("EmailProcessBy") = myAcEInvoiceEmailScheduleD.EmailProcessBy
                    drAcEInvoiceEmailScheduleD("EmailProcessMethod") = myAcEInvoiceEmailScheduleD.EmailProcessMethod
                    drAcEInvoiceEmailScheduleD("EmailProcessDate") = DBNull.Value
                    drAcEInvoiceEmailScheduleD("EmailProcessDateTime") = DBNull.Value
                    drAcEInvoiceEmailScheduleD("EmailSendStartDate") = DBNull.Value
                    drAcEInvoiceEmailScheduleD("EmailSendEndDate") = DBNull.Value
                    drAcEInvoiceEmailScheduleD("EmailProcessLog") = myAcEInvoiceEmailScheduleD.EmailProcessLog
                    drAcEInvoiceEmailScheduleD("EmailMessageFile") = DBNull.Value
                    drAcEInvoiceEmailScheduleD("EmailRetrySendCount") = myAcEInvoiceEmailScheduleD.EmailRetrySendCount
                    drAcEInvoiceEmailScheduleD("AcEmailBatchID") = myAcEInvoiceEmailScheduleD.AcEmailBatchID
                    drAcEInvoiceEmailScheduleD("CreateBy") = myAcEInvoiceEmailScheduleD.CreateBy
                    drAcEInvoiceEmailScheduleD("CreateDate") = myAcEInvoiceEmailScheduleD.CreateDate
                    drAcEInvoiceEmailScheduleD("EditBy") = myAcEInvoiceEmailScheduleD.EditBy
                    drAcEInvoiceEmailScheduleD("EditDate") = myAcEInvoiceEmailScheduleD.EditDate
                    drAcEInvoiceEmailScheduleD("Stamp") = myAcEInvoiceEmailScheduleD.Stamp
                    drAcEInvoiceEmailScheduleD("EnableEmailSendWithEmptyData") = myAcEInvoiceEmailScheduleD.EnableEmailSendWithEmptyData
                    dtAcEInvoiceEmailScheduleD.Rows.Add(drAcEInvoiceEmailScheduleD)
                Next

                Dim drAcEInvoiceEmailScheduleDReportQuery As DataRow
                ' The report-query rows include DataSourceObject, the compressed serialized
                ' DataSet, which is only set on the first record that
                ' DoGenerate_AcEInvoiceEmailScheduleDReportQuery produces.
                For Each myAcEInvoiceEmailScheduleDReportQuery As AcEInvoiceEmailScheduleDReportQuery In paramMyAcEInvoiceEmailScheduleDReportQuery
                    drAcEInvoiceEmailScheduleDReportQuery = dtAcEInvoiceEmailScheduleDReportQuery.NewRow
                    drAcEInvoiceEmailScheduleDReportQuery("AcEInvoiceEmailScheduleDReportQueryID") = myAcEInvoiceEmailScheduleDReportQuery.AcEInvoiceEmailScheduleDReportQueryID
                    drAcEInvoiceEmailScheduleDReportQuery("AcEInvoiceEmailScheduleMID") = myAcEInvoiceEmailScheduleDReportQuery.AcEInvoiceEmailScheduleMID
                    drAcEInvoiceEmailScheduleDReportQuery("ItemNo") = myAcEInvoiceEmailScheduleDReportQuery.ItemNo
                    drAcEInvoiceEmailScheduleDReportQuery("ItemDisplaySeq") = myAcEInvoiceEmailScheduleDReportQuery.ItemDisplaySeq
                    drAcEInvoiceEmailScheduleDReportQuery("DataSourceName") = myAcEInvoiceEmailScheduleDReportQuery.DataSourceName
                    drAcEInvoiceEmailScheduleDReportQuery("DataSourceQuery") = myAcEInvoiceEmailScheduleDReportQuery.DataSourceQuery
                    drAcEInvoiceEmailScheduleDReportQuery("DataSourceQueryPartialBinded") = myAcEInvoiceEmailScheduleDReportQuery.DataSourceQueryPartialBinded
                    drAcEInvoiceEmailScheduleDReportQuery("DataSourceQueryRaw") = myAcEInvoiceEmailScheduleDReportQuery.DataSourceQueryRaw
                    drAcEInvoiceEmailScheduleDReportQuery("DataSourceObject") = myAcEInvoiceEmailScheduleDReportQuery.DataSourceObject
                    drAcEInvoiceEmailScheduleDReportQuery("AcCompanyID") = myAcEInvoiceEmailScheduleDReportQuery.AcCompanyID
                    drAcEInvoiceEmailScheduleDReportQuery("CreateBy") = myAcEInvoiceEmailScheduleDReportQuery.CreateBy
                    drAcEInvoiceEmailScheduleDReportQuery("CreateDate") = myAcEInvoiceEmailScheduleDReportQuery.CreateDate
                    drAcEInvoiceEmailScheduleDReportQuery("EditBy") = myAcEInvoiceEmailScheduleDReportQuery.EditBy
                    drAcEInvoiceEmailScheduleDReportQuery("EditDate") = myAcEInvoiceEmailScheduleDReportQuery.EditDate
                    drAcEInvoiceEmailScheduleDReportQuery("Stamp") = myAcEInvoiceEmailScheduleDReportQuery.Stamp
                    dtAcEInvoiceEmailScheduleDReportQuery.Rows.Add(drAcEInvoiceEmailScheduleDReportQuery)
                Next

                ' The header is written before the detail and query rows that carry its
                ' AcEInvoiceEmailScheduleMID. All three Updates run in one transaction.
                myConnection.Open()
                ' The transaction needs an open connection, which is why the explicit Open comes
                ' first. All three adapters share this one connection.
                Dim myTransaction As SqlTransaction = myConnection.BeginTransaction()
                Try
                    ' SqlClient refuses to run a command on a connection with a pending local
                    ' transaction unless the command is enlisted in it, so every select and insert
                    ' command is given the transaction.
                    daAcEInvoiceEmailScheduleM.SelectCommand.Transaction = myTransaction
                    daAcEInvoiceEmailScheduleD.SelectCommand.Transaction = myTransaction
                    daAcEInvoiceEmailScheduleDReportQuery.SelectCommand.Transaction = myTransaction
                    ' The insert commands are fetched here, inside the transaction block, so they
                    ' can be enlisted before Update runs them.
                    daAcEInvoiceEmailScheduleM.InsertCommand = cmAcEInvoiceEmailScheduleM.GetInsertCommand()
                    daAcEInvoiceEmailScheduleM.InsertCommand.Transaction = myTransaction
                    daAcEInvoiceEmailScheduleD.InsertCommand = cmAcEInvoiceEmailScheduleD.GetInsertCommand()
                    daAcEInvoiceEmailScheduleD.InsertCommand.Transaction = myTransaction
                    daAcEInvoiceEmailScheduleDReportQuery.InsertCommand = cmAcEInvoiceEmailScheduleDReportQuery.GetInsertCommand()
                    daAcEInvoiceEmailScheduleDReportQuery.InsertCommand.Transaction = myTransaction
                    daAcEInvoiceEmailScheduleM.Update(dtAcEInvoiceEmailScheduleM)
                    daAcEInvoiceEmailScheduleD.Update(dtAcEInvoiceEmailScheduleD)
                    daAcEInvoiceEmailScheduleDReportQuery.Update(dtAcEInvoiceEmailScheduleDReportQuery)
                    ' Only after all three tables are written is the work committed. A failure in
                    ' any Update skips this line.
                    myTransaction.Commit()
                Catch
                    ' The rollback undoes partial inserts, for example a header already written
                    ' when a detail insert fails. The rethrow sends the error to the outer catch,
                    ' which turns it into a False result.
                    myTransaction.Rollback()
                    Throw
                End Try
            End Using

            mybooL = True
        Catch ex As Exception
            ' Only the message is kept. The stack trace and inner exception are dropped before the
            ' caller sees the error.
            paramError = ex.Message
            mybooL = False
        End Try

        Return mybooL
    End Function

    ''' <summary>
    ''' Builds the report-query records for one detail item and appends them to the caller's list.
    ''' The first record holds a SELECT of the report parameters and the compressed DataSet. Then
    ''' come one record per standard data source (six) and one per custom data source when custom
    ''' queries are enabled. Every record is linked to the detail by AcEInvoiceEmailScheduleMID and
    ''' ItemNo.
    ''' </summary>
    Private Function DoGenerate_AcEInvoiceEmailScheduleDReportQuery(
                        ByRef paramAcEInvoiceEmailScheduleDReportQueryList As List(Of AcEInvoiceEmailScheduleDReportQuery),
                        paramAcEInvoiceEmailScheduleD As AcEInvoiceEmailScheduleD,
                        paramAcEInvoiceEmailScheduleM As AcEInvoiceEmailScheduleM) As Boolean
        Dim myBool As Boolean = False
        Dim MyDataSet As New DataSet("DSReport")
        ' Parameter table with exactly one row. Its columns drive both the generated SELECT below
        ' and the serialized DataSet.
        Dim dtParams As New DataTable(FTableReportParams)
        With dtParams
            .Columns.Add("FilterString", GetType(String))
            .Columns.Add("DateFrom", GetType(DateTime))
            .Columns.Add("DateTo", GetType(DateTime))
            .Columns.Add("IsDuplicatedCopy", GetType(String))
        End With

        Dim drParam As DataRow = dtParams.NewRow
        ' FilterString is empty and IsDuplicatedCopy is "N". The date range comes from the detail
        ' item, which DoSyncData sets to the document date at both ends.
        drParam("FilterString") = String.Empty
        drParam("DateFrom") = paramAcEInvoiceEmailScheduleD.Report_DateFrom
        drParam("DateTo") = paramAcEInvoiceEmailScheduleD.Report_DateTo
        drParam("IsDuplicatedCopy") = "N"
        dtParams.Rows.Add(drParam)

        Dim ReportQuery As New StringBuilder()
        Dim hdr_Counter As Integer = 1
        ' Turns the single parameter row into a one-row SELECT with one aliased column per
        ' DataTable column, in column order. With the four columns defined above, this condition
        ' is always true.
        If drParam.Table.Columns.Count > 0 Then
            ReportQuery.AppendLine("SELECT ")

            For Each mySelechdr_Index As DataColumn In drParam.Table.Columns
                ' The CAST chosen depends on the column's .NET type. The current columns only
                ' reach the DateTime and String branches. A new Integer, Decimal or other column
                ' would use the other branches, and Decimal values become NUMERIC(18,2).
                If mySelechdr_Index.DataType Is GetType(DateTime) Then
                    ' Only the date part survives, because of the yyyy-MM-dd format, so a time of
                    ' day in Report_DateFrom or Report_DateTo is dropped from this SELECT.
                    ReportQuery.AppendFormat("CAST('{0}' AS DATETIME)", Convert.ToDateTime(drParam(mySelechdr_Index)).ToString("yyyy-MM-dd"))
                ElseIf mySelechdr_Index.DataType Is GetType(Integer) Then
                    ReportQuery.AppendFormat("CAST('{0}' AS INTEGER)", drParam(mySelechdr_Index).ToString)
                ElseIf mySelechdr_Index.DataType Is GetType(Decimal) Then
                    ReportQuery.AppendFormat("CAST('{0}' AS NUMERIC(18,2))", drParam(mySelechdr_Index).ToString)
                ElseIf mySelechdr_Index.DataType Is GetType(String) Then
                    ' String values are placed inside the quotes as they are and cast to
                    ' NVARCHAR(100). The empty FilterString becomes CAST('' AS NVARCHAR(100)).
                    ReportQuery.AppendFormat("CAST('{0}' AS NVARCHAR(100))", drParam(mySelechdr_Index).ToString)
                Else
                    ReportQuery.AppendFormat("'{0}'", drParam(mySelechdr_Index).ToString)
                End If
                ReportQuery.Append(" AS ")
                ReportQuery.Append(mySelechdr_Index.ColumnName)
                ' The comma goes after every column but the last. With four columns the counter is
                ' 1, 2 and 3 for the first three, which are less than 4, so they get a comma. The
                ' fourth has counter 4 and gets none.
                If hdr_Counter < drParam.Table.Columns.Count Then
                    ReportQuery.Append(", ")
                End If
                ReportQuery.AppendLine("")
                hdr_Counter += 1
            Next
            ' The SELECT needs a FROM clause, and AcUtilDual serves as the source of the single
            ' row.
            ReportQuery.AppendLine("FROM AcUtilDual")
        End If

        ' RegisterReportDataSource adds one row to this table per data source. The loop near the
        ' end reads the ItemNo, DataSourceName and the three query variants back from it.
        Dim dtDataSource As New DataTable(FTableReportDataSource)
        With dtDataSource
            .Columns.Add("ItemNo", GetType(Integer))
            .Columns.Add("DataSourceName", GetType(String))
            .Columns.Add("DataSourceQuery", GetType(String))
            .Columns.Add("DateFrom", GetType(DateTime))
            .Columns.Add("DateTo", GetType(DateTime))
            .Columns.Add("AsAtDate", GetType(DateTime))
            .Columns.Add("DataSourceQueryFullBind", GetType(String))
            .Columns.Add("DataSourceQueryRaw", GetType(String))
        End With

        ' Six default data-source names and stored-procedure names. The names are what the report
        ' refers to, and the procedures can be replaced per company below.
        Dim myDataSourceName_MasterData As String = "MasterData"
        Dim myDataSourceQuery_MasterData As String = "pfims73220AcCusRefundNoteM"

        Dim myDataSourceName_DetailData As String = "DetailData"
        Dim myDataSourceQuery_DetailData As String = "pfims73220AcCusRefundNoteD"

        Dim myDataSourceName_PaymentData As String = "PaymentData"
        Dim myDataSourceQuery_PaymentData As String = "pfims73220AcCusRefundNotePayment"

        Dim myDataSourceName_ArticleMasterData As String = "ArticleMasterData"
        Dim myDataSourceQuery_ArticleMasterData As String = "pfims73220AcCusRefundNoteDArticleMaster"

        Dim myDataSourceName_ArticleSummaryData As String = "ArticleSummaryData"
        Dim myDataSourceQuery_ArticleSummaryData As String = "pfims73220AcCusRefundNoteDArticle"

        Dim myDataSourceName_GSTSummaryData As String = "GSTSummaryData"
        Dim myDataSourceQuery_GSTSummaryData As String = "pfims73220AcCusRefundNoteMGSTSummary"

        ' When the company has custom queries enabled, each default procedure name is passed to
        ' GetReportStoredProcName and replaced with its result, and the custom data sources are
        ' added later.
        Dim myEnableReportCustomQuery As Boolean = SmartEInvoiceEmailScheduleManager.EnableReportCustomQuery(AcCompanyID, myDBConnection)
        If myEnableReportCustomQuery = True Then
            ' The lookup key is the report object id plus the data-source name. The default
            ' procedure name is passed along with it.
            myDataSourceQuery_MasterData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myDataSourceName_MasterData, myDataSourceQuery_MasterData, myDBConnection)
            myDataSourceQuery_DetailData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myDataSourceName_DetailData, myDataSourceQuery_DetailData, myDBConnection)
            myDataSourceQuery_PaymentData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myDataSourceName_PaymentData, myDataSourceQuery_PaymentData, myDBConnection)
            myDataSourceQuery_ArticleMasterData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myDataSourceName_ArticleMasterData, myDataSourceQuery_ArticleMasterData, myDBConnection)
            myDataSourceQuery_ArticleSummaryData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myDataSourceName_ArticleSummaryData, myDataSourceQuery_ArticleSummaryData, myDBConnection)
            myDataSourceQuery_GSTSummaryData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myDataSourceName_GSTSummaryData, myDataSourceQuery_GSTSummaryData, myDBConnection)
        End If

        Dim FilterCriteria As String
        ' The same document number is used at both ends of the BETWEEN, so the filter selects
        ' exactly the refund note whose AcCusRefundNoteMID equals the schedule's DocumentNumber.
        ' The generated text is then passed as a single string parameter to every procedure.
        Dim mySC0 As New SymeTra("AcCusRefundNoteMID BETWEEN @DocumentNo#s AND @DocumentNo#s")
        mySC0.SetParameter("DocumentNo", paramAcEInvoiceEmailScheduleM.DocumentNumber, True)
        FilterCriteria = mySC0.GenerateScript(False)

        ' Fixed to False, so every call below takes the Else branch and sends
        ' AccessibleLocationIsFiltered as "N". Both branches pass an empty
        ' AccessibleLocationFilter; only the flag differs.
        Dim IsUseAccessibleLocation As Boolean = False

        ' The procedure name is joined into the script inside square brackets, while every value
        ' goes through a SetParameter placeholder. All six scripts and the custom ones share this
        ' parameter list and order.
        Dim mySC1 As New SymeTra("exec [" & myDataSourceQuery_MasterData & "] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        mySC1.SetParameter("FilterCriteria", FilterCriteria, True)
        mySC1.SetParameter("IsFiltered", "Y", True)
        mySC1.SetParameter("CustomerFilter", String.Empty, True)
        mySC1.SetParameter("CustomerIsFiltered", "N", True)
        If IsUseAccessibleLocation = True Then
            mySC1.SetParameter("AccessibleLocationFilter", String.Empty, True)
            mySC1.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            mySC1.SetParameter("AccessibleLocationFilter", String.Empty, True)
            mySC1.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        ' The date parameters use the two-argument SetParameter overload, unlike the string
        ' parameters, which pass True as a third argument.
        mySC1.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        mySC1.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        mySC1.SetParameter("AcCompanyID", AcCompanyID, True)

        ' Same call as mySC1 with the DetailData procedure. The PaymentData, ArticleMasterData,
        ' ArticleSummaryData and GSTSummaryData blocks below repeat it with their own procedures.
        Dim mySC2 As New SymeTra("exec [" & myDataSourceQuery_DetailData & "] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        mySC2.SetParameter("FilterCriteria", FilterCriteria, True)
        mySC2.SetParameter("IsFiltered", "Y", True)
        mySC2.SetParameter("CustomerFilter", String.Empty, True)
        mySC2.SetParameter("CustomerIsFiltered", "N", True)
        If IsUseAccessibleLocation = True Then
            mySC2.SetParameter("AccessibleLocationFilter", String.Empty, True)
            mySC2.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            mySC2.SetParameter("AccessibleLocationFilter", String.Empty, True)
            mySC2.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        mySC2.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        mySC2.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        mySC2.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim mySC3 As New SymeTra("exec [" & myDataSourceQuery_PaymentData & "] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        mySC3.SetParameter("FilterCriteria", FilterCriteria, True)
        mySC3.SetParameter("IsFiltered", "Y", True)
        mySC3.SetParameter("CustomerFilter", String.Empty, True)
        mySC3.SetParameter("CustomerIsFiltered", "N", True)
        If IsUseAccessibleLocation = True Then
            mySC3.SetParameter("AccessibleLocationFilter", String.Empty, True)
            mySC3.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            mySC3.SetParameter("AccessibleLocationFilter", String.Empty, True)
            mySC3.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        mySC3.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        mySC3.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        mySC3.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim mySC4 As New SymeTra("exec [" & myDataSourceQuery_ArticleMasterData & "] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        mySC4.SetParameter("FilterCriteria", FilterCriteria, True)
        mySC4.SetParameter("IsFiltered", "Y", True)
        mySC4.SetParameter("CustomerFilter", String.Empty, True)
        mySC4.SetParameter("CustomerIsFiltered", "N", True)
        If IsUseAccessibleLocation = True Then
            mySC4.SetParameter("AccessibleLocationFilter", String.Empty, True)
            mySC4.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            mySC4.SetParameter("AccessibleLocationFilter", String.Empty, True)
            mySC4.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        mySC4.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        mySC4.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        mySC4.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim mySC5 As New SymeTra("exec [" & myDataSourceQuery_ArticleSummaryData & "] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        mySC5.SetParameter("FilterCriteria", FilterCriteria, True)
        mySC5.SetParameter("IsFiltered", "Y", True)
        mySC5.SetParameter("CustomerFilter", String.Empty, True)
        mySC5.SetParameter("CustomerIsFiltered", "N", True)
        If IsUseAccessibleLocation = True Then
            mySC5.SetParameter("AccessibleLocationFilter", String.Empty, True)
            mySC5.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            mySC5.SetParameter("AccessibleLocationFilter", String.Empty, True)
            mySC5.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        mySC5.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        mySC5.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        mySC5.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim mySC6 As New SymeTra("exec [" & myDataSourceQuery_GSTSummaryData & "] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
        mySC6.SetParameter("FilterCriteria", FilterCriteria, True)
        mySC6.SetParameter("IsFiltered", "Y", True)
        mySC6.SetParameter("CustomerFilter", String.Empty, True)
        mySC6.SetParameter("CustomerIsFiltered", "N", True)
        If IsUseAccessibleLocation = True Then
            mySC6.SetParameter("AccessibleLocationFilter", String.Empty, True)
            mySC6.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            mySC6.SetParameter("AccessibleLocationFilter", String.Empty, True)
            mySC6.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        mySC6.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        mySC6.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        mySC6.SetParameter("AcCompanyID", AcCompanyID, True)

        ' Each standard source gets a fixed ItemNo from 1 to 6. The three script forms taken from
        ' SymeTra (without date binding, fully generated, and the raw SQL) are stored together.
        ' Report_DateTo is passed both as the end date and as the as-at date.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtDataSource, 1, myDataSourceName_MasterData, mySC1.GenerateScriptWithoutDateBinding, mySC1.GenerateScript(False), mySC1.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtDataSource, 2, myDataSourceName_DetailData, mySC2.GenerateScriptWithoutDateBinding, mySC2.GenerateScript(False), mySC2.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtDataSource, 3, myDataSourceName_PaymentData, mySC3.GenerateScriptWithoutDateBinding, mySC3.GenerateScript(False), mySC3.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtDataSource, 4, myDataSourceName_ArticleMasterData, mySC4.GenerateScriptWithoutDateBinding, mySC4.GenerateScript(False), mySC4.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtDataSource, 5, myDataSourceName_ArticleSummaryData, mySC5.GenerateScriptWithoutDateBinding, mySC5.GenerateScript(False), mySC5.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtDataSource, 6, myDataSourceName_GSTSummaryData, mySC6.GenerateScriptWithoutDateBinding, mySC6.GenerateScript(False), mySC6.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)

        ' Custom data sources are only added when the company flag is on. Each one uses the same
        ' filter, flags and dates as the standard sources.
        If myEnableReportCustomQuery = True Then
            Dim dtReportCustomQuery As DataTable = SmartEInvoiceEmailScheduleManager.GetReportCustomDataSource(FReportObjectID, myDBConnection)

            For Each drReportCustomQuery As DataRow In dtReportCustomQuery.Rows
                ' The ItemNo of a custom source comes from its configuration row, not from a
                ' counter, so it is whatever that row holds.
                Dim myItemNo As Integer = Convert.ToInt32(drReportCustomQuery("ItemNo"))
                Dim myCustomQueryName As String = drReportCustomQuery("CustomQueryName").ToString
                Dim myDataSourceName As String = drReportCustomQuery("DataSourceName").ToString
                Dim myMySC As SymeTra
                myMySC = New SymeTra("exec [" & myCustomQueryName & "] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ")
                With myMySC
                    .SetParameter("FilterCriteria", FilterCriteria, True)
                    .SetParameter("IsFiltered", "Y", True)
                    .SetParameter("CustomerFilter", String.Empty, True)
                    .SetParameter("CustomerIsFiltered", "N", True)
                    If IsUseAccessibleLocation = True Then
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

                SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtDataSource, myItemNo, myDataSourceName, myMySC.GenerateScriptWithoutDateBinding, myMySC.GenerateScript(False), myMySC.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
            Next
        End If

        ' The DataSet carries both the parameter table and the data-source table, so the
        ' serialized object describes the whole report input.
        MyDataSet.Tables.Add(dtParams)
        MyDataSet.Tables.Add(dtDataSource)
        ' The DataSet is wrapped, XML-serialized, encoded as UTF-8 and compressed with
        ' SmartLib.Compress. The result is stored only on the ReportParams record.
        Dim mySerializeReportDataset As New SerializeReportDataset With {.DsReport = MyDataSet}
        Dim myAcEInvoiceEmailScheduleDReportQuery As AcEInvoiceEmailScheduleDReportQuery

        myAcEInvoiceEmailScheduleDReportQuery = New AcEInvoiceEmailScheduleDReportQuery
        ' ItemDisplaySeq numbering starts at 1 for the ReportParams record. Each data-source
        ' record then adds one.
        Dim myItemNo_dtParams As Integer = 1
        With myAcEInvoiceEmailScheduleDReportQuery
            .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
            .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
            ' Every record takes the detail's ItemNo, not the data source's own ItemNo. The
            ' pending-data-source query in the sending phase looks records up by schedule MID and
            ' this ItemNo.
            .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
            .ItemDisplaySeq = myItemNo_dtParams
            .DataSourceName = FTableReportParams
            ' All three query fields of the parameter record hold the same generated SELECT,
            ' because it needs no further binding.
            .DataSourceQuery = ReportQuery.ToString
            .DataSourceQueryPartialBinded = ReportQuery.ToString
            .DataSourceQueryRaw = ReportQuery.ToString
            ' Only this first record gets the serialized DataSet; the data-source records below
            ' leave DataSourceObject unset.
            .DataSourceObject = SmartLib.Compress(Encoding.UTF8.GetBytes(GenericXmlSerializer.SerializeObject(mySerializeReportDataset)))
            .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
            .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
            .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
            .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
            .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
            .Stamp = 0
        End With
        ' The parameter record is added first, so in the caller's list it comes before every
        ' data-source record.
        paramAcEInvoiceEmailScheduleDReportQueryList.Add(myAcEInvoiceEmailScheduleDReportQuery)


        Dim myAcEInvoiceEmailScheduleDReportQueryList As New List(Of AcEInvoiceEmailScheduleDReportQuery)
        ' One record per registered data source, taken in the order of the table's rows.
        For Each drDataSource As DataRow In dtDataSource.Rows
            Dim myItemNo As Integer = Convert.ToInt32(drDataSource("ItemNo"))
            Dim myDataSourceName As String = drDataSource("DataSourceName").ToString
            Dim myDataSourceQuery As String = drDataSource("DataSourceQuery").ToString
            Dim myDataSourceQueryFullBind As String = drDataSource("DataSourceQueryFullBind").ToString
            Dim myDataSourceQueryRaw As String = drDataSource("DataSourceQueryRaw").ToString
            ' The counter increments before use, so the data sources get 2 to 7. With two custom
            ' sources enabled, these would take 8 and 9.
            myItemNo_dtParams += 1

            Dim myAcEInvoiceEmailScheduleDReportQuery1 As New AcEInvoiceEmailScheduleDReportQuery
            With myAcEInvoiceEmailScheduleDReportQuery1
                .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
                .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
                .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
                .ItemDisplaySeq = myItemNo_dtParams
                .DataSourceName = myDataSourceName
                ' DataSourceQuery takes the fully bound form, PartialBinded takes the table's
                ' DataSourceQuery column, and Raw takes the raw form. Swapping these changes what
                ' the sender later runs.
                .DataSourceQuery = myDataSourceQueryFullBind
                .DataSourceQueryPartialBinded = myDataSourceQuery
                .DataSourceQueryRaw = myDataSourceQueryRaw
                .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
                .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
                .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
                .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
                .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
                .Stamp = 0
            End With
            myAcEInvoiceEmailScheduleDReportQueryList.Add(myAcEInvoiceEmailScheduleDReportQuery1)
        Next

        ' The data-source records are appended after the parameter record already in the caller's
        ' list.
        paramAcEInvoiceEmailScheduleDReportQueryList.AddRange(myAcEInvoiceEmailScheduleDReportQueryList)
        Return myBool
    End Function

    ''' <summary>
    ''' Sends every pending e-invoice email of this task, project, company and document type. For
    ''' each schedule it loads the stored data sources, runs them, builds and sends the report, then
    ''' updates the detail row with the outcome. A failure in one schedule is recorded on that row
    ''' and the loop moves on. A failure outside that per-schedule block marks the whole sync as
    ''' Failed.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail() As Boolean
        Dim myBool As Boolean
        Dim dt As New DataTable
        Dim myCN As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            myCN.Open()
            Dim strSQL As String = String.Empty
            ' The procedure receives the current time, so it decides which schedules are due as of
            ' the moment of this call.
            strSQL = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
            Using da As New SqlDataAdapter(strSQL, myCN)
                da.SelectCommand.CommandType = CommandType.Text
                ' All queries in this method allow 600 seconds before timing out, instead of the
                ' SqlCommand default of 30.
                da.SelectCommand.CommandTimeout = 600
                da.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now)
                da.SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                ' The task id is sent as the enum member's name, the same form DoSyncData stores
                ' in the schedule header through the task row.
                da.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString)
                da.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", AcEInvoiceProjectMID)
                da.SelectCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
                da.Fill(dt)
            End Using

            Dim mI As Integer = 0
            Dim mC As Integer = dt.Rows.Count
            ' The progress bar is sized to the number of pending schedules and moved by one per
            ' schedule.
            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = mC

            For Each dr As DataRow In dt.Rows
                Dim myAcCompanyID As String = dr("AcCompanyID").ToString
                Dim myAcEInvoiceEmailScheduleMID As String = dr("AcEInvoiceEmailScheduleMID").ToString
                Dim myScheduleDateTime As DateTime = Convert.ToDateTime(dr("ScheduleDateTime"))
                Dim myReportTitle As String = dr("ReportTitle").ToString
                Dim myDocumentNumber As String = dr("DocumentNumber").ToString
                Dim myDocumentType As String = dr("DocumentType").ToString
                ' A row value of exactly "Y" turns the flag on. Any other value, including DBNull,
                ' which becomes an empty string, leaves it off.
                Dim AcCompanyID_EnableEmailSendWithEmptyData As Boolean = IIf(dr("EnableEmailSendWithEmptyData").ToString = "Y", True, False)
                Dim myScheduleData_HasRows As Boolean = False
                ' Taken before any work on the schedule. It becomes the process date, process time
                ' and send start time written to the detail row.
                Dim myStartDate As DateTime = Now
                mI += 1
                lblProgress.Text = $"Sending scheduled email: {myAcEInvoiceEmailScheduleMID} scheduled on {myScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss")} for report [{myReportTitle}]...[{mI.ToString}/{mC.ToString}]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' DoEvents processes pending window messages, so the label and progress bar
                ' repaint during this long loop on the UI thread.
                Application.DoEvents()

                ' The manager is created from the pending row and the shared connection, outside
                ' the per-schedule Try. An exception here reaches the outer catch and stops all
                ' remaining schedules.
                Dim myCmd As New SmartEInvoiceEmailScheduleManager(dr, myCN)

                ' Steps 1 to 9 are logged in order. Any exception in them lands in the catch
                ' below, which saves the row as FAILED.
                Try
                    DoAddLog($"  Document Number: {myDocumentNumber} Document Type: {myDocumentType}")
                    DoAddLog("  Preparing email data sources...[1/9]")
                    ' Loads the report-query records stored for this schedule and detail item. The
                    ' manager keeps them as its EmailReportDataSource list.
                    Dim strSQL1 As String = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim dtEmailReportDataSource As New DataTable
                    Using da1 As New SqlDataAdapter(strSQL1, myCN)
                        da1.SelectCommand.CommandType = CommandType.Text
                        da1.SelectCommand.CommandTimeout = 600
                        da1.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myCmd.EmailHeader.AcEInvoiceEmailScheduleMID)
                        da1.SelectCommand.Parameters.AddWithValue("ItemNo", myCmd.EmailHeader.ItemNo)
                        da1.SelectCommand.Parameters.AddWithValue("AcCompanyID", myCmd.EmailHeader.AcCompanyID)
                        da1.Fill(dtEmailReportDataSource)
                    End Using
                    myCmd.DoAddEmailReportDataSources(dtEmailReportDataSource)

                    DoAddLog("  Preparing report dataset (Company Profile)...[2/9]")
                    ' Company profile and user profile are loaded as separate tables and added
                    ' under the names "Company Profile" and "User Profile".
                    Dim strSQL2 As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim dtReportCompanyProfile As New DataTable
                    Using da2 As New SqlDataAdapter(strSQL2, myCN)
                        da2.SelectCommand.CommandType = CommandType.Text
                        da2.SelectCommand.CommandTimeout = 600
                        da2.SelectCommand.Parameters.AddWithValue("AcCompanyID", myCmd.EmailHeader.AcCompanyID)
                        da2.Fill(dtReportCompanyProfile)
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[3/9]")
                    Dim strSQL3 As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim dtReportUserProfile As New DataTable
                    Using da3 As New SqlDataAdapter(strSQL3, myCN)
                        da3.SelectCommand.CommandType = CommandType.Text
                        da3.SelectCommand.CommandTimeout = 600
                        da3.SelectCommand.Parameters.AddWithValue("AcUserID", myCmd.EmailHeader.AcUserID)
                        da3.Fill(dtReportUserProfile)
                    End Using
                    myCmd.DoAddReportData_CompanyProfile(dtReportCompanyProfile, "Company Profile")
                    myCmd.DoAddReportData_UserProfile(dtReportUserProfile, "User Profile")

                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/9]")
                    ' The parameter data is added through this dedicated call, which is why the
                    ' data-source loop below skips the ReportParams entry.
                    myCmd.DoAddReportData_ReportParams()

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/9]")
                    For Each myEmailReportDataSource As SmartEInvoiceEmailScheduleReportDataSource In myCmd.EmailReportDataSource
                        ' Every other stored query is run as plain text on the shared connection,
                        ' and the rows it returns are added under the data source's name.
                        If myEmailReportDataSource.DataSourceName.Equals("ReportParams") = False Then
                            Dim dtData As New DataTable
                            Dim strSQLDataSource As String = myEmailReportDataSource.DataSourceQuery
                            Using da As New SqlDataAdapter(strSQLDataSource, myCN)
                                da.SelectCommand.CommandType = CommandType.Text
                                da.SelectCommand.CommandTimeout = 600
                                da.Fill(dtData)
                            End Using
                            ' Only the MasterData source decides whether the schedule has data.
                            ' Rows in other sources do not count.
                            If myEmailReportDataSource.DataSourceName.Equals("MasterData") Then
                                If dtData.Rows.Count > 0 Then
                                    myScheduleData_HasRows = True
                                End If
                            End If
                            myCmd.DoAddReportData(dtData, myEmailReportDataSource.DataSourceName)
                        End If
                    Next

                    DoAddLog("  Preparing report...[6/9]")
                    ' The report is built only after every data-source table has been added to the
                    ' manager.
                    myCmd.DoReport_Build()

                    DoAddLog("  Sending email...[7/9]")
                    ' Both flags are passed in. The same pair later picks the text written to
                    ' EmailProcessLog.
                    myCmd.DoReport_SendEmail(AcCompanyID_EnableEmailSendWithEmptyData, myScheduleData_HasRows)

                    DoAddLog("  Saving record state...[8/9]")
                    Dim dtD As New DataTable
                    ' The detail row is read again by schedule MID and ItemNo so that the outcome
                    ' can be written through a command builder.
                    Dim strSQL4 As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using da4 As New SqlDataAdapter(strSQL4, myCN)
                        da4.SelectCommand.CommandType = CommandType.Text
                        da4.SelectCommand.CommandTimeout = 600
                        da4.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myCmd.EmailHeader.AcEInvoiceEmailScheduleMID)
                        da4.SelectCommand.Parameters.AddWithValue("ItemNo", myCmd.EmailHeader.ItemNo)
                        ' The builder makes the UPDATE command that da4.Update uses.
                        ' SqlCommandBuilder can only do that when the selected table has a primary
                        ' key or unique column.
                        Dim cb4 As New SqlCommandBuilder(da4)
                        da4.Fill(dtD)

                        If dtD.Rows.Count > 0 Then
                            Dim drD As DataRow = dtD.Rows(0)
                            ' A null attachment name leaves the column as it is. A longer name is
                            ' cut to its first 100 characters; for example, a 130-character name
                            ' is saved as its first 100 characters.
                            If Not (myCmd.EmailHeader.FileNameAttachment Is Nothing) Then
                                If myCmd.EmailHeader.FileNameAttachment.Length > 100 Then
                                    drD("FileNameAttachment") = myCmd.EmailHeader.FileNameAttachment.Substring(0, 100)
                                Else
                                    drD("FileNameAttachment") = myCmd.EmailHeader.FileNameAttachment
                                End If
                            End If
                            drD("EmailSubject") = myCmd.EmailHeader.EmailSubject
                            drD("EmailMessageBodyMode") = myCmd.EmailHeader.EmailMessageBodyMode
                            drD("EmailMessageBodyPlainText") = myCmd.EmailHeader.EmailMessageBodyPlainText
                            drD("EmailMessageBodyHTML") = myCmd.EmailHeader.EmailMessageBodyHTML
                            ' SUCCESS is written whenever the steps above finish, including when
                            ' the email was skipped for empty data; only the log text tells those
                            ' cases apart.
                            drD("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                            drD("EmailProcessBy") = FProcessBy
                            ' Records whether this run was triggered automatically or manually.
                            ' Any trigger method other than AUTO is saved as MANUAL.
                            If SyncTriggerMethod = SyncTriggerMethodEnum.AUTO Then
                                drD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                            Else
                                drD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                            End If
                            ' All three start values come from the time taken before the schedule
                            ' began, and the end value is the time of this update.
                            drD("EmailProcessDate") = myStartDate.Date
                            drD("EmailProcessDateTime") = myStartDate
                            drD("EmailSendStartDate") = myStartDate
                            drD("EmailSendEndDate") = Now
                            ' With the flag on the log always says sent. With it off it says sent
                            ' only when MasterData returned rows, and otherwise records that
                            ' nothing was sent.
                            If AcCompanyID_EnableEmailSendWithEmptyData Then
                                drD("EmailProcessLog") = "Email sent successfully."
                            Else
                                If myScheduleData_HasRows Then
                                    drD("EmailProcessLog") = "Email sent successfully."
                                Else
                                    drD("EmailProcessLog") = "No email sent due to empty data."
                                End If
                            End If
                            ' A successful run resets the retry count to 0.
                            drD("EmailRetrySendCount") = 0
                            drD("AcEmailBatchID") = myCmd.EmailHeader.FileBatchID
                            da4.Update(dtD)
                        End If
                    End Using
                    DoAddLog("  Process completed.[9/9]")

                Catch ex As Exception
                    ' The message is written to the task log and to the sync error log. Processing
                    ' then saves the failure and continues with the next schedule.
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)

                    'Save as failed
                    Dim dtD As New DataTable
                    ' Same reread and builder as the success path. If this block throws, the
                    ' exception leaves the loop and reaches the outer catch.
                    Dim strSQL4 As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using da4 As New SqlDataAdapter(strSQL4, myCN)
                        da4.SelectCommand.CommandType = CommandType.Text
                        da4.SelectCommand.CommandTimeout = 600
                        da4.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myCmd.EmailHeader.AcEInvoiceEmailScheduleMID)
                        da4.SelectCommand.Parameters.AddWithValue("ItemNo", myCmd.EmailHeader.ItemNo)
                        Dim cb4 As New SqlCommandBuilder(da4)
                        da4.Fill(dtD)

                        If dtD.Rows.Count > 0 Then
                            Dim drD As DataRow = dtD.Rows(0)
                            If Not (myCmd.EmailHeader.FileNameAttachment Is Nothing) Then
                                If myCmd.EmailHeader.FileNameAttachment.Length > 100 Then
                                    drD("FileNameAttachment") = myCmd.EmailHeader.FileNameAttachment.Substring(0, 100)
                                Else
                                    drD("FileNameAttachment") = myCmd.EmailHeader.FileNameAttachment
                                End If
                            End If
                            drD("EmailSubject") = myCmd.EmailHeader.EmailSubject
                            drD("EmailMessageBodyMode") = myCmd.EmailHeader.EmailMessageBodyMode
                            drD("EmailMessageBodyPlainText") = myCmd.EmailHeader.EmailMessageBodyPlainText
                            drD("EmailMessageBodyHTML") = myCmd.EmailHeader.EmailMessageBodyHTML
                            ' Apart from the status, log and retry count, the failure path writes
                            ' the same columns as the success path.
                            drD("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                            drD("EmailProcessBy") = FProcessBy
                            If SyncTriggerMethod = SyncTriggerMethodEnum.AUTO Then
                                drD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                            Else
                                drD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                            End If
                            drD("EmailProcessDate") = myStartDate.Date
                            drD("EmailProcessDateTime") = myStartDate
                            drD("EmailSendStartDate") = myStartDate
                            drD("EmailSendEndDate") = Now
                            ' The log keeps the exception message after a fixed prefix.
                            drD("EmailProcessLog") = $"Process failed. {ex.Message}"
                            ' Adds one to the stored count; for example, a row that failed twice
                            ' before now holds 3. A DBNull count here makes Convert throw.
                            drD("EmailRetrySendCount") = Convert.ToInt32(drD("EmailRetrySendCount")) + 1
                            drD("AcEmailBatchID") = myCmd.EmailHeader.FileBatchID
                            da4.Update(dtD)
                        End If
                    End Using
                End Try
            Next
        Catch ex As Exception
            ' Reached when the connection, the pending query, the manager constructor or a
            ' failure-save throws. Any remaining schedules are not processed.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            ' The shared connection is closed on every path, and the progress label goes back to
            ' "-".
            myCN.Close()
            lblProgress.Text = "-"
        End Try
        Return myBool
    End Function

    ''' <summary>
    ''' Adds nothing of its own; the trigger method goes straight to the base implementation.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Runs one sync. It creates and saves a schedule for every document of every active task,
    ''' closes its connection, then calls DoSendScheduledEInvoiceEmail. The send phase runs after
    ''' both Try blocks, so it runs even when schedule creation failed.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()

        ' If Open fails, the error is only logged. The task query below then runs on this same
        ' connection and its failure is handled by the main catch.
        FmyConnection = New SqlConnection(myDBConnection.DBConnectionString)
        Try
            FmyConnection.Open()
        Catch ex As Exception
            Me.SyncErrorLog.AppendLine(ex.Message)
        End Try
        ' The start time in milliseconds serves as the id of the task-log entry written on
        ' failure.
        Dim myLogID As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myItemNo As Integer = 1
        Dim myHasError As Boolean = False
        Dim myErrorLog As String = String.Empty
        Dim myStartDateTime As DateTime = Now
        Dim myEndDateTime As DateTime = Now
        Dim myAcCreditNoteMID As String = String.Empty
        Dim myAcCreditNoteDebtorID As String = String.Empty
        Dim mC As Integer = 0
        Dim i As Integer = 0
        pbarMaster.Properties.Maximum = 0
        pbarMaster.Position = 0
        Dim myEInvoiceRestApiClientManager As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)
        Try
            ' Returns the active email tasks for this task id, document type and company, with the
            ' last sync date passed in as a parameter.
            Dim myCmd As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTask @AcEInvoiceTaskMID#s, @DocumentType#s, @AcCompanyID#s, @LastSyncDate#t")
            myCmd.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
            myCmd.SetParameter("DocumentType", FDocumentType, True)
            myCmd.SetParameter("AcCompanyID", AcCompanyID, True)
            myCmd.SetParameter("LastSyncDate", GetLastSyncDateByType)
            Dim dt As DataTable = myCmd.ExecuteDataTable(FmyConnection)

            mC = dt.Rows.Count
            ' Each task row supplies the email settings, recipients CC and BCC, report format,
            ' report title and message bodies shared by all of its documents.
            For Each dr As DataRow In dt.Rows
                i += 1
                Dim myAcEInvoiceEmailMID As String = dr("AcEInvoiceEmailMID").ToString
                Dim myAcEInvoiceTaskMID As String = dr("AcEInvoiceTaskMID").ToString
                ' The project id comes from this task object, not from the task row.
                Dim myAcEInvoiceProjectMID As String = AcEInvoiceProjectMID
                Dim myAcCompanyEmailSettingID As String = dr("AcCompanyEmailSettingID").ToString
                Dim myAcCompanyEmailMessageID As String = dr("AcCompanyEmailMessageID").ToString
                ' Left empty here. Each document row sets it from EInvoiceRegEmail_Buyer, so the
                ' TO address is set per document.
                Dim myEmail_TO As String = String.Empty
                Dim myEmail_CC As String = dr("Email_CC").ToString
                Dim myEmail_BCC As String = dr("Email_BCC").ToString
                Dim myAcObjectID As String = dr("AcObjectID").ToString
                Dim myAcReportFormatID As String = dr("AcReportFormatID").ToString
                Dim myReportTitle As String = dr("ReportTitle").ToString
                ' Both schedule dates are today's date at midnight, and the detail item copies
                ' them as its schedule date and time.
                Dim myScheduleDateFrom As Date = Today
                Dim myScheduleDateTo As Date = Today
                Dim myAcUserID As String = dr("AcUserID").ToString
                Dim myProcessBy As String = FProcessBy
                Dim myProcessDate As DateTime = Now
                Dim myEmailSubject As String = dr("EmailSubject").ToString
                Dim myEmailMessageBodyMode As String = dr("EmailMessageBodyMode").ToString
                Dim myEmailMessageBodyPlainText As String = dr("EmailMessageBodyPlainText").ToString
                Dim myEmailMessageBodyHTML As String = dr("EmailMessageBodyHTML").ToString

                lblProgress.Text = $"Process activate tasks:  {myAcEInvoiceTaskMID}...[{i.ToString}/{mC.ToString}]"
                DoAddLog(lblProgress.Text)

                ' Lists the documents of one task, using the same type, company and last-sync
                ' filters as the task query.
                Dim mySC0 As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTaskDocument @AcEInvoiceTaskMID#s, @DocumentType#s, @AcEInvoiceEmailMID#s, @AcCompanyID#s, @LastSyncDate#t")
                mySC0.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
                mySC0.SetParameter("DocumentType", FDocumentType, True)
                mySC0.SetParameter("AcEInvoiceEmailMID", myAcEInvoiceEmailMID, True)
                mySC0.SetParameter("AcCompanyID", AcCompanyID, True)
                mySC0.SetParameter("LastSyncDate", GetLastSyncDateByType)
                Dim dtTaskDocument As DataTable = mySC0.ExecuteDataTable(FmyConnection)

                Dim myRC As Integer = 0
                Dim myRT As Integer = dtTaskDocument.Rows.Count
                ' The progress bar is reset for each task and counts that task's documents.
                pbarMaster.Properties.Maximum = myRT
                pbarMaster.Position = 0
                Application.DoEvents()
                For Each drTaskDocument As DataRow In dtTaskDocument.Rows
                    myRC += 1
                    Dim myAcEInvoiceEmail_DocumentSource As String = drTaskDocument("DocumentSource").ToString
                    Dim myAcEInvoiceEmail_DocumentType As String = drTaskDocument("DocumentType").ToString
                    Dim myAcEInvoiceEmail_DocumentNumber As String = drTaskDocument("DocumentNumber").ToString
                    Dim myAcEInvoiceEmail_LocationID As String = drTaskDocument("AcLocationID").ToString
                    Dim myAcEInvoiceEmail_DocumentDate As DateTime = Convert.ToDateTime(drTaskDocument("DocumentDate"))
                    Dim myAcEInvoiceEmail_DocumentCardID As String = drTaskDocument("DocumentCardID").ToString
                    Dim myAcEInvoiceEmail_ReferenceNumber As String = drTaskDocument("ReferenceNumber").ToString
                    myEmail_TO = drTaskDocument("EInvoiceRegEmail_Buyer").ToString

                    lblProgress.Text = $"  Generate scheduled email for Document: {myAcEInvoiceEmail_DocumentNumber}...[{myRC.ToString}/{myRT.ToString}]"
                    DoAddLog(lblProgress.Text)
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    Dim myAcEInvoiceEmailScheduleM As New AcEInvoiceEmailScheduleM
                    With myAcEInvoiceEmailScheduleM
                        ' A new GUID per document, so running the sync twice for the same document
                        ' creates two separate schedules.
                        .AcEInvoiceEmailScheduleMID = Guid.NewGuid.ToString
                        .AcEInvoiceEmailMID = myAcEInvoiceEmailMID
                        .AcEInvoiceTaskMID = myAcEInvoiceTaskMID
                        .AcEInvoiceProjectMID = myAcEInvoiceProjectMID
                        .AcLocationID = myAcEInvoiceEmail_LocationID
                        .DocumentSource = myAcEInvoiceEmail_DocumentSource
                        .DocumentType = myAcEInvoiceEmail_DocumentType
                        .DocumentDate = myAcEInvoiceEmail_DocumentDate
                        .DocumentCardID = myAcEInvoiceEmail_DocumentCardID
                        .DocumentNumber = myAcEInvoiceEmail_DocumentNumber
                        .ReferenceNumber = myAcEInvoiceEmail_ReferenceNumber
                        ' New schedules are always created active.
                        .IsActive = "Y"
                        .AcCompanyID = AcCompanyID
                        .AcCompanyEmailSettingID = myAcCompanyEmailSettingID
                        .AcCompanyEmailMessageID = myAcCompanyEmailMessageID
                        .Email_TO = myEmail_TO
                        .Email_CC = myEmail_CC
                        .Email_BCC = myEmail_BCC
                        .AcObjectID = myAcObjectID
                        .AcReportFormatID = myAcReportFormatID
                        .ScheduleDateFrom = myScheduleDateFrom
                        .ScheduleDateTo = myScheduleDateTo
                        .AcUserID = myAcUserID
                        .CreateBy = myProcessBy
                        .CreateDate = myProcessDate
                        .EditBy = myProcessBy
                        .EditDate = myProcessDate
                        .Stamp = 0
                    End With

                    Dim myAcEInvoiceEmailScheduleD As New List(Of AcEInvoiceEmailScheduleD)
                    Dim myRecItem As New AcEInvoiceEmailScheduleD
                    ' Attachments go to a folder under the application's startup path, named after
                    ' the report object id.
                    Dim myEmailReportDirectory As String = $"{Application.StartupPath}\Email\Schedule\EInvoice\{FReportObjectID}"
                    Dim myEmailReportAttachmentExtension As String = ".pdf"
                    Dim myEmailReportAttachmentFileName As String = String.Empty
                    Dim mySaveTo As String = String.Empty
                    ' The attachment name comes from the task's report title, so every document of
                    ' one task gets the same file name with ".pdf".
                    myEmailReportAttachmentFileName = SmartLib.DoFileNameAutoCorrection(myReportTitle)
                    mySaveTo = $"{myEmailReportDirectory}\{myEmailReportAttachmentFileName}{myEmailReportAttachmentExtension}"
                    ' CreateDirectory also creates any missing parent folders. The check only
                    ' avoids a needless call.
                    If Not IO.Directory.Exists(myEmailReportDirectory) Then
                        IO.Directory.CreateDirectory(myEmailReportDirectory)
                    End If
                    With myRecItem
                        .AcEInvoiceEmailScheduleDID = Guid.NewGuid.ToString
                        .AcEInvoiceEmailScheduleMID = myAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                        ' Each schedule has exactly one detail item, ItemNo 1.
                        ' DoGenerate_AcEInvoiceEmailScheduleDReportQuery copies this ItemNo to
                        ' every report-query record.
                        .ItemNo = 1
                        .ItemDisplaySeq = 1
                        .AcCompanyID = myAcEInvoiceEmailScheduleM.AcCompanyID
                        .ScheduleDate = myAcEInvoiceEmailScheduleM.ScheduleDateFrom
                        .ScheduleDateTime = myAcEInvoiceEmailScheduleM.ScheduleDateFrom
                        .Report_AsAtDate = myAcEInvoiceEmail_DocumentDate
                        ' The as-at date, from date and to date are all the document date. This
                        ' range becomes the DateFrom and DateTo parameters of every report
                        ' procedure.
                        .Report_DateFrom = myAcEInvoiceEmail_DocumentDate
                        .Report_DateTo = myAcEInvoiceEmail_DocumentDate
                        .FileAttachment = Nothing
                        .FileNameAttachment = myEmailReportAttachmentFileName & myEmailReportAttachmentExtension
                        .FileIsPasswordProtected = "N"
                        .FilePassword = String.Empty
                        .EmailSubject = myEmailSubject
                        .EmailMessageBodyMode = myEmailMessageBodyMode
                        .EmailMessageBodyPlainText = myEmailMessageBodyPlainText
                        .EmailMessageBodyHTML = myEmailMessageBodyHTML
                        ' New items start as SCHEDULED with an empty process log, a retry count of
                        ' 0 and no batch id, which the sending phase later overwrites.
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
                        ' Stored as "N", which the sending phase reads as not sending when
                        ' MasterData is empty.
                        .EnableEmailSendWithEmptyData = "N"
                    End With
                    myAcEInvoiceEmailScheduleD.Add(myRecItem)

                    Dim myAcEInvoiceEmailScheduleDReportQuery As New List(Of AcEInvoiceEmailScheduleDReportQuery)
                    ' The report queries are built from the detail item and header before anything
                    ' is saved, so the first database write holds all three sets together.
                    DoGenerate_AcEInvoiceEmailScheduleDReportQuery(myAcEInvoiceEmailScheduleDReportQuery, myRecItem, myAcEInvoiceEmailScheduleM)

                    Dim myError1 As String = String.Empty
                    ' A save failure is turned into an exception. The main catch then stops all
                    ' remaining documents and tasks, and schedules already saved stay in the
                    ' database.
                    If DoSaveToDatabase(myAcEInvoiceEmailScheduleM, myAcEInvoiceEmailScheduleD, myAcEInvoiceEmailScheduleDReportQuery, myError1) = False Then
                        Throw New Exception("Failed to save to database. " & myError1)
                    Else
                        lblProgress.Text = $"    Generated scheduled email for Document saved to database."
                        DoAddLog(lblProgress.Text)
                    End If

                Next
            Next
            ' Reached only when every task and document was processed, which is the only path that
            ' sets SyncStatus to Success.
            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0
            lblProgress.Text = $"Process completed."
            Application.DoEvents()
            SyncStatus = SyncStatusEnum.Success
        Catch ex As Exception
            ' Any exception from the task or document loops ends schedule creation. The error goes
            ' to the sync log, and one task-log entry is written with the elapsed time in
            ' milliseconds; for example, a failure 1.5 seconds after the start records 1500.
            myHasError = False
            myErrorLog = ex.Message
            lblProgress.Text = $"Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()
            myEndDateTime = Now
            Dim d As TimeSpan = myEndDateTime - myStartDateTime
            AddToTaskLog(myLogID, myItemNo, myHasError, myErrorLog, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, myStartDateTime, myEndDateTime, Convert.ToInt64(d.TotalMilliseconds))
        End Try
        Try
            ' Errors while closing the connection are ignored so that the sending phase below
            ' still runs.
            FmyConnection.Close()
        Catch ex As Exception

        End Try


        ' Runs after schedule creation, so schedules saved above are already in the database when
        ' the pending-schedule query executes.
        DoSendScheduledEInvoiceEmail()
    End Sub

End Class
